Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmi_AddNewFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmi_DeleteSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmi2_AddFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmi2_DeleteSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BookmarksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreferencesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IWipeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FAQxToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisitWebsiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutIPhoneExplorerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.col_Name = New System.Windows.Forms.ColumnHeader()
        Me.col_Extension = New System.Windows.Forms.ColumnHeader()
        Me.col_Size = New System.Windows.Forms.ColumnHeader()
        Me.col_DateTime = New System.Windows.Forms.ColumnHeader()
        Me.col_SizeBytes = New System.Windows.Forms.ColumnHeader()
        Me.col_DateTicks = New System.Windows.Forms.ColumnHeader()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.AxQTControl1 = New AxQTOControlLib.AxQTControl()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnPromoAF = New System.Windows.Forms.Button()
        Me.btnPromoPD = New System.Windows.Forms.Button()
        Me.btn_Refresh = New System.Windows.Forms.Button()
        Me.btn_showBookMarks = New System.Windows.Forms.Button()
        Me.btnPromoP2P = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.lbl_currentStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lbl_iPodCapacityText = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lbl_showPreviews = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cbx_path = New System.Windows.Forms.ComboBox()
        Me.btn_previousPage = New System.Windows.Forms.Button()
        Me.btn_NextPage = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.AxQTControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmi_AddNewFolder, Me.tsmi_DeleteSelected})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(160, 48)
        '
        'tsmi_AddNewFolder
        '
        Me.tsmi_AddNewFolder.Name = "tsmi_AddNewFolder"
        Me.tsmi_AddNewFolder.Size = New System.Drawing.Size(159, 22)
        Me.tsmi_AddNewFolder.Text = "Add New Folder"
        '
        'tsmi_DeleteSelected
        '
        Me.tsmi_DeleteSelected.Name = "tsmi_DeleteSelected"
        Me.tsmi_DeleteSelected.Size = New System.Drawing.Size(159, 22)
        Me.tsmi_DeleteSelected.Text = "Delete Selected"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "iphoneIcon-16x16.png")
        Me.ImageList1.Images.SetKeyName(1, "folder3.png")
        Me.ImageList1.Images.SetKeyName(2, "computerIcon-16x16.png")
        Me.ImageList1.Images.SetKeyName(3, "AppStoreIcon-16x16.png")
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmi2_AddFolder, Me.tsmi2_DeleteSelected})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(160, 48)
        '
        'tsmi2_AddFolder
        '
        Me.tsmi2_AddFolder.Name = "tsmi2_AddFolder"
        Me.tsmi2_AddFolder.Size = New System.Drawing.Size(159, 22)
        Me.tsmi2_AddFolder.Text = "Add New Folder"
        '
        'tsmi2_DeleteSelected
        '
        Me.tsmi2_DeleteSelected.Name = "tsmi2_DeleteSelected"
        Me.tsmi2_DeleteSelected.Size = New System.Drawing.Size(159, 22)
        Me.tsmi2_DeleteSelected.Text = "Delete Selected"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ExtrasToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(870, 24)
        Me.MenuStrip1.TabIndex = 4
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckForUpdatesToolStripMenuItem, Me.ExitToolStripMenuItem1})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'CheckForUpdatesToolStripMenuItem
        '
        Me.CheckForUpdatesToolStripMenuItem.Name = "CheckForUpdatesToolStripMenuItem"
        Me.CheckForUpdatesToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.CheckForUpdatesToolStripMenuItem.Text = "Check For Updates..."
        '
        'ExitToolStripMenuItem1
        '
        Me.ExitToolStripMenuItem1.Name = "ExitToolStripMenuItem1"
        Me.ExitToolStripMenuItem1.Size = New System.Drawing.Size(182, 22)
        Me.ExitToolStripMenuItem1.Text = "Exit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BookmarksToolStripMenuItem, Me.RefreshToolStripMenuItem, Me.PreferencesToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'BookmarksToolStripMenuItem
        '
        Me.BookmarksToolStripMenuItem.Name = "BookmarksToolStripMenuItem"
        Me.BookmarksToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.BookmarksToolStripMenuItem.Text = "Bookmarks"
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        '
        'PreferencesToolStripMenuItem
        '
        Me.PreferencesToolStripMenuItem.Name = "PreferencesToolStripMenuItem"
        Me.PreferencesToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.PreferencesToolStripMenuItem.Text = "Preferences"
        '
        'ExtrasToolStripMenuItem
        '
        Me.ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IWipeToolStripMenuItem})
        Me.ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        Me.ExtrasToolStripMenuItem.Size = New System.Drawing.Size(49, 20)
        Me.ExtrasToolStripMenuItem.Text = "Extras"
        '
        'IWipeToolStripMenuItem
        '
        Me.IWipeToolStripMenuItem.Name = "IWipeToolStripMenuItem"
        Me.IWipeToolStripMenuItem.Size = New System.Drawing.Size(104, 22)
        Me.IWipeToolStripMenuItem.Text = "iWipe"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FAQxToolStripMenuItem, Me.VisitWebsiteToolStripMenuItem, Me.AboutIPhoneExplorerToolStripMenuItem})
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.AboutToolStripMenuItem.Text = "Help"
        '
        'FAQxToolStripMenuItem
        '
        Me.FAQxToolStripMenuItem.Name = "FAQxToolStripMenuItem"
        Me.FAQxToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.FAQxToolStripMenuItem.Text = "Quick Reference and FAQs"
        '
        'VisitWebsiteToolStripMenuItem
        '
        Me.VisitWebsiteToolStripMenuItem.Name = "VisitWebsiteToolStripMenuItem"
        Me.VisitWebsiteToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.VisitWebsiteToolStripMenuItem.Text = "Visit Website"
        '
        'AboutIPhoneExplorerToolStripMenuItem
        '
        Me.AboutIPhoneExplorerToolStripMenuItem.Name = "AboutIPhoneExplorerToolStripMenuItem"
        Me.AboutIPhoneExplorerToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.AboutIPhoneExplorerToolStripMenuItem.Text = "About iExplorer"
        '
        'ListView1
        '
        Me.ListView1.AllowDrop = True
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.col_Name, Me.col_Extension, Me.col_Size, Me.col_DateTime, Me.col_SizeBytes, Me.col_DateTicks})
        Me.ListView1.ContextMenuStrip = Me.ContextMenuStrip2
        Me.ListView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListView1.FullRowSelect = True
        Me.ListView1.LabelEdit = True
        Me.ListView1.Location = New System.Drawing.Point(0, 0)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(641, 526)
        Me.ListView1.SmallImageList = Me.ImageList2
        Me.ListView1.TabIndex = 1
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'col_Name
        '
        Me.col_Name.Text = "Name"
        Me.col_Name.Width = 281
        '
        'col_Extension
        '
        Me.col_Extension.Text = "File Type"
        Me.col_Extension.Width = 130
        '
        'col_Size
        '
        Me.col_Size.Text = "Size"
        Me.col_Size.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.col_Size.Width = 88
        '
        'col_DateTime
        '
        Me.col_DateTime.Text = "Date Modified (UTC)"
        Me.col_DateTime.Width = 129
        '
        'col_SizeBytes
        '
        Me.col_SizeBytes.Text = "Bytes"
        Me.col_SizeBytes.Width = 0
        '
        'col_DateTicks
        '
        Me.col_DateTicks.Text = "colDateMod"
        Me.col_DateTicks.Width = 0
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "folder3.png")
        Me.ImageList2.Images.SetKeyName(1, "defaultFileIcon.png")
        '
        'TreeView1
        '
        Me.TreeView1.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.TreeView1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.TreeView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeView1.ImageIndex = 0
        Me.TreeView1.ImageList = Me.ImageList1
        Me.TreeView1.LabelEdit = True
        Me.TreeView1.Location = New System.Drawing.Point(0, 0)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.PathSeparator = "/"
        Me.TreeView1.SelectedImageIndex = 0
        Me.TreeView1.Size = New System.Drawing.Size(228, 526)
        Me.TreeView1.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 80)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeView1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.ListView1)
        Me.SplitContainer1.Size = New System.Drawing.Size(870, 526)
        Me.SplitContainer1.SplitterDistance = 228
        Me.SplitContainer1.SplitterWidth = 1
        Me.SplitContainer1.TabIndex = 2
        '
        'AxQTControl1
        '
        Me.AxQTControl1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AxQTControl1.Enabled = True
        Me.AxQTControl1.Location = New System.Drawing.Point(589, 612)
        Me.AxQTControl1.Name = "AxQTControl1"
        Me.AxQTControl1.OcxState = CType(resources.GetObject("AxQTControl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxQTControl1.Size = New System.Drawing.Size(269, 17)
        Me.AxQTControl1.TabIndex = 7
        Me.AxQTControl1.Visible = False
        '
        'btnPromoAF
        '
        Me.btnPromoAF.FlatAppearance.BorderSize = 0
        Me.btnPromoAF.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPromoAF.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPromoAF.Image = My.Resources.AF20x20
        Me.btnPromoAF.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPromoAF.Location = New System.Drawing.Point(364, 50)
        Me.btnPromoAF.Name = "btnPromoAF"
        Me.btnPromoAF.Size = New System.Drawing.Size(140, 21)
        Me.btnPromoAF.TabIndex = 11
        Me.btnPromoAF.Text = "View Files using Device"
        Me.btnPromoAF.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnPromoAF, "View Bookmarks")
        Me.btnPromoAF.UseVisualStyleBackColor = True
        '
        'btnPromoPD
        '
        Me.btnPromoPD.FlatAppearance.BorderSize = 0
        Me.btnPromoPD.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPromoPD.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPromoPD.Image = My.Resources.phoneDisk20x20
        Me.btnPromoPD.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPromoPD.Location = New System.Drawing.Point(264, 50)
        Me.btnPromoPD.Name = "btnPromoPD"
        Me.btnPromoPD.Size = New System.Drawing.Size(94, 21)
        Me.btnPromoPD.TabIndex = 10
        Me.btnPromoPD.Text = "Mount iDevice"
        Me.btnPromoPD.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnPromoPD, "View Bookmarks")
        Me.btnPromoPD.UseVisualStyleBackColor = True
        '
        'btn_Refresh
        '
        Me.btn_Refresh.FlatAppearance.BorderSize = 0
        Me.btn_Refresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_Refresh.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Refresh.Image = CType(resources.GetObject("btn_Refresh.Image"), System.Drawing.Image)
        Me.btn_Refresh.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_Refresh.Location = New System.Drawing.Point(9, 50)
        Me.btn_Refresh.Margin = New System.Windows.Forms.Padding(0)
        Me.btn_Refresh.Name = "btn_Refresh"
        Me.btn_Refresh.Size = New System.Drawing.Size(72, 21)
        Me.btn_Refresh.TabIndex = 7
        Me.btn_Refresh.Text = "Refresh"
        Me.btn_Refresh.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btn_Refresh, "Refresh")
        Me.btn_Refresh.UseVisualStyleBackColor = True
        '
        'btn_showBookMarks
        '
        Me.btn_showBookMarks.FlatAppearance.BorderSize = 0
        Me.btn_showBookMarks.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_showBookMarks.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_showBookMarks.Image = CType(resources.GetObject("btn_showBookMarks.Image"), System.Drawing.Image)
        Me.btn_showBookMarks.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_showBookMarks.Location = New System.Drawing.Point(84, 50)
        Me.btn_showBookMarks.Name = "btn_showBookMarks"
        Me.btn_showBookMarks.Size = New System.Drawing.Size(79, 21)
        Me.btn_showBookMarks.TabIndex = 6
        Me.btn_showBookMarks.Text = "Favorites"
        Me.btn_showBookMarks.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btn_showBookMarks, "View Bookmarks")
        Me.btn_showBookMarks.UseVisualStyleBackColor = True
        '
        'btnPromoP2P
        '
        Me.btnPromoP2P.FlatAppearance.BorderSize = 0
        Me.btnPromoP2P.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPromoP2P.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPromoP2P.Image = My.Resources.p2p20x20
        Me.btnPromoP2P.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPromoP2P.Location = New System.Drawing.Point(169, 50)
        Me.btnPromoP2P.Name = "btnPromoP2P"
        Me.btnPromoP2P.Size = New System.Drawing.Size(89, 21)
        Me.btnPromoP2P.TabIndex = 9
        Me.btnPromoP2P.Text = "Copy Music"
        Me.btnPromoP2P.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnPromoP2P, "View Bookmarks")
        Me.btnPromoP2P.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProgressBar1, Me.lbl_currentStatus, Me.ToolStripStatusLabel1, Me.lbl_iPodCapacityText, Me.ToolStripStatusLabel2, Me.lbl_showPreviews, Me.ToolStripStatusLabel4})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 609)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(870, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Enabled = False
        Me.ProgressBar1.MarqueeAnimationSpeed = 10
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(100, 16)
        '
        'lbl_currentStatus
        '
        Me.lbl_currentStatus.AutoSize = False
        Me.lbl_currentStatus.Name = "lbl_currentStatus"
        Me.lbl_currentStatus.Size = New System.Drawing.Size(200, 17)
        Me.lbl_currentStatus.Text = "Connect an iOS device"
        Me.lbl_currentStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(28, 17)
        Me.ToolStripStatusLabel1.Spring = True
        '
        'lbl_iPodCapacityText
        '
        Me.lbl_iPodCapacityText.Name = "lbl_iPodCapacityText"
        Me.lbl_iPodCapacityText.Size = New System.Drawing.Size(91, 17)
        Me.lbl_iPodCapacityText.Text = "Device Capacity"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(28, 17)
        Me.ToolStripStatusLabel2.Spring = True
        '
        'lbl_showPreviews
        '
        Me.lbl_showPreviews.BackColor = System.Drawing.SystemColors.Control
        Me.lbl_showPreviews.Image = My.Resources.checkIcon_16x162
        Me.lbl_showPreviews.Name = "lbl_showPreviews"
        Me.lbl_showPreviews.Size = New System.Drawing.Size(136, 17)
        Me.lbl_showPreviews.Text = "Enable Auto Previews"
        '
        'ToolStripStatusLabel4
        '
        Me.ToolStripStatusLabel4.AutoSize = False
        Me.ToolStripStatusLabel4.Name = "ToolStripStatusLabel4"
        Me.ToolStripStatusLabel4.Size = New System.Drawing.Size(269, 17)
        '
        'cbx_path
        '
        Me.cbx_path.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbx_path.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbx_path.FormattingEnabled = True
        Me.cbx_path.Location = New System.Drawing.Point(70, 26)
        Me.cbx_path.Name = "cbx_path"
        Me.cbx_path.Size = New System.Drawing.Size(788, 21)
        Me.cbx_path.TabIndex = 8
        '
        'btn_previousPage
        '
        Me.btn_previousPage.FlatAppearance.BorderSize = 0
        Me.btn_previousPage.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_previousPage.Image = My.Resources.backIcon_30x30
        Me.btn_previousPage.Location = New System.Drawing.Point(7, 22)
        Me.btn_previousPage.Name = "btn_previousPage"
        Me.btn_previousPage.Size = New System.Drawing.Size(28, 27)
        Me.btn_previousPage.TabIndex = 6
        Me.btn_previousPage.UseVisualStyleBackColor = True
        '
        'btn_NextPage
        '
        Me.btn_NextPage.FlatAppearance.BorderSize = 0
        Me.btn_NextPage.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_NextPage.Image = My.Resources.forwardIcon_30x30
        Me.btn_NextPage.Location = New System.Drawing.Point(37, 22)
        Me.btn_NextPage.Name = "btn_NextPage"
        Me.btn_NextPage.Size = New System.Drawing.Size(27, 27)
        Me.btn_NextPage.TabIndex = 7
        Me.btn_NextPage.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(870, 631)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.AxQTControl1)
        Me.Controls.Add(Me.cbx_path)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.btn_previousPage)
        Me.Controls.Add(Me.btnPromoAF)
        Me.Controls.Add(Me.btnPromoPD)
        Me.Controls.Add(Me.btn_NextPage)
        Me.Controls.Add(Me.btn_Refresh)
        Me.Controls.Add(Me.btn_showBookMarks)
        Me.Controls.Add(Me.btnPromoP2P)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "iExplorer"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.AxQTControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmi_AddNewFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmi_DeleteSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmi2_AddFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmi2_DeleteSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutIPhoneExplorerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents col_Name As System.Windows.Forms.ColumnHeader
    Friend WithEvents col_Size As System.Windows.Forms.ColumnHeader
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents VisitWebsiteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btn_showBookMarks As System.Windows.Forms.Button
    Friend WithEvents AxQTControl1 As AxQTOControlLib.AxQTControl
    Friend WithEvents btn_Refresh As System.Windows.Forms.Button
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreferencesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents col_Extension As System.Windows.Forms.ColumnHeader
    Friend WithEvents FAQxToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BookmarksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents col_SizeBytes As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents col_DateTicks As System.Windows.Forms.ColumnHeader
    Friend WithEvents col_DateTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents lbl_currentStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btn_previousPage As System.Windows.Forms.Button
    Friend WithEvents btn_NextPage As System.Windows.Forms.Button
    Friend WithEvents lbl_iPodCapacityText As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cbx_path As System.Windows.Forms.ComboBox
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbl_showPreviews As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnPromoP2P As System.Windows.Forms.Button
    Friend WithEvents btnPromoPD As System.Windows.Forms.Button
    Friend WithEvents btnPromoAF As System.Windows.Forms.Button
    Friend WithEvents CheckForUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtrasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IWipeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
