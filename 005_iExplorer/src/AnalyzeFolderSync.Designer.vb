Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalyzeFolderSync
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalyzeFolderSync))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.fileName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.fileSize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.iphonePath = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.iphoneModtime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.localPath = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.localModTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbl_iphonePath = New System.Windows.Forms.Label()
        Me.lbl_localPath = New System.Windows.Forms.Label()
        Me.btn_toPC = New System.Windows.Forms.Button()
        Me.btn_toIphone = New System.Windows.Forms.Button()
        Me.btn_skip = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(431, 463)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Start Sync"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.fileName, Me.fileSize, Me.iphonePath, Me.iphoneModtime, Me.localPath, Me.localModTime})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(12, 126)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(563, 322)
        Me.ListView1.SmallImageList = Me.ImageList1
        Me.ListView1.TabIndex = 1
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'fileName
        '
        Me.fileName.Text = "File Name"
        Me.fileName.Width = 118
        '
        'fileSize
        '
        Me.fileSize.Text = "File Size"
        Me.fileSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'iphonePath
        '
        Me.iphonePath.Text = "iPhone Path"
        Me.iphonePath.Width = 93
        '
        'iphoneModtime
        '
        Me.iphoneModtime.Text = "iPhone Modified Date"
        Me.iphoneModtime.Width = 108
        '
        'localPath
        '
        Me.localPath.Text = "Local Path"
        Me.localPath.Width = 99
        '
        'localModTime
        '
        Me.localModTime.Text = "Local Modified Date"
        Me.localModTime.Width = 95
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "blueDot.png")
        Me.ImageList1.Images.SetKeyName(1, "arrow_red.png")
        Me.ImageList1.Images.SetKeyName(2, "arrow_green.png")
        Me.ImageList1.Images.SetKeyName(3, "gear.png")
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 500)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(563, 20)
        Me.ProgressBar1.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(91, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "iPhone Path:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(91, 71)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Local (PC) Path:"
        '
        'lbl_iphonePath
        '
        Me.lbl_iphonePath.Location = New System.Drawing.Point(109, 41)
        Me.lbl_iphonePath.Name = "lbl_iphonePath"
        Me.lbl_iphonePath.Size = New System.Drawing.Size(346, 30)
        Me.lbl_iphonePath.TabIndex = 6
        Me.lbl_iphonePath.Text = "Label3"
        '
        'lbl_localPath
        '
        Me.lbl_localPath.Location = New System.Drawing.Point(109, 87)
        Me.lbl_localPath.Name = "lbl_localPath"
        Me.lbl_localPath.Size = New System.Drawing.Size(346, 27)
        Me.lbl_localPath.TabIndex = 7
        Me.lbl_localPath.Text = "Label4"
        '
        'btn_toPC
        '
        Me.btn_toPC.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_toPC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_toPC.Image = My.Resources.Resources.arrow_green
        Me.btn_toPC.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn_toPC.Location = New System.Drawing.Point(162, 460)
        Me.btn_toPC.Name = "btn_toPC"
        Me.btn_toPC.Size = New System.Drawing.Size(64, 23)
        Me.btn_toPC.TabIndex = 10
        Me.btn_toPC.Text = "To PC"
        Me.btn_toPC.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_toPC.UseVisualStyleBackColor = True
        '
        'btn_toIphone
        '
        Me.btn_toIphone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_toIphone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_toIphone.Image = My.Resources.Resources.arrow_red
        Me.btn_toIphone.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_toIphone.Location = New System.Drawing.Point(12, 460)
        Me.btn_toIphone.Name = "btn_toIphone"
        Me.btn_toIphone.Size = New System.Drawing.Size(85, 23)
        Me.btn_toIphone.TabIndex = 9
        Me.btn_toIphone.Text = "To iPhone"
        Me.btn_toIphone.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn_toIphone.UseVisualStyleBackColor = True
        '
        'btn_skip
        '
        Me.btn_skip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_skip.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_skip.Image = My.Resources.Resources.blueDot
        Me.btn_skip.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_skip.Location = New System.Drawing.Point(103, 460)
        Me.btn_skip.Name = "btn_skip"
        Me.btn_skip.Size = New System.Drawing.Size(53, 23)
        Me.btn_skip.TabIndex = 8
        Me.btn_skip.Text = "Skip"
        Me.btn_skip.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn_skip.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(15, 31)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(71, 63)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Yellow
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label3.Location = New System.Drawing.Point(15, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(562, 16)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "This feature is still in its beta release and will be updated soon."
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'AnalyzeFolderSync
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(590, 530)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btn_toPC)
        Me.Controls.Add(Me.btn_toIphone)
        Me.Controls.Add(Me.btn_skip)
        Me.Controls.Add(Me.lbl_localPath)
        Me.Controls.Add(Me.lbl_iphonePath)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AnalyzeFolderSync"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "iPhone App Folder Sync"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents fileName As System.Windows.Forms.ColumnHeader
    Friend WithEvents iphonePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents iphoneModtime As System.Windows.Forms.ColumnHeader
    Friend WithEvents localPath As System.Windows.Forms.ColumnHeader
    Friend WithEvents localModTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl_iphonePath As System.Windows.Forms.Label
    Friend WithEvents lbl_localPath As System.Windows.Forms.Label
    Friend WithEvents btn_skip As System.Windows.Forms.Button
    Friend WithEvents btn_toIphone As System.Windows.Forms.Button
    Friend WithEvents btn_toPC As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents fileSize As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
End Namespace
