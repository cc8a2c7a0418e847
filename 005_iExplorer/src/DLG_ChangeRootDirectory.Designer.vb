Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DLG_ChangeRootDirectory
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DLG_ChangeRootDirectory))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lbl_editApp2 = New System.Windows.Forms.Label()
        Me.lbl_editApp3 = New System.Windows.Forms.Label()
        Me.lbl_editApp1 = New System.Windows.Forms.Label()
        Me.rbtn_Custom3 = New System.Windows.Forms.RadioButton()
        Me.rbtn_Custom2 = New System.Windows.Forms.RadioButton()
        Me.rbtn_Custom1 = New System.Windows.Forms.RadioButton()
        Me.rbtn_DCIMRoot = New System.Windows.Forms.RadioButton()
        Me.rbtn_standardRoot = New System.Windows.Forms.RadioButton()
        Me.rbtn_realRoot = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(492, 294)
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
        Me.OK_Button.Text = "OK"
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
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(616, 32)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Please select the directory that you would like to view as the root directory.  Pl" & _
    "ease use caution when editing files in the Real or Standard Roots as these direct" & _
    "ories contain system files.  "
        '
        'lbl_editApp2
        '
        Me.lbl_editApp2.AutoSize = True
        Me.lbl_editApp2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_editApp2.ForeColor = System.Drawing.Color.Blue
        Me.lbl_editApp2.Location = New System.Drawing.Point(477, 183)
        Me.lbl_editApp2.Name = "lbl_editApp2"
        Me.lbl_editApp2.Size = New System.Drawing.Size(37, 13)
        Me.lbl_editApp2.TabIndex = 9
        Me.lbl_editApp2.Text = "-Edit-"
        '
        'lbl_editApp3
        '
        Me.lbl_editApp3.AutoSize = True
        Me.lbl_editApp3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_editApp3.ForeColor = System.Drawing.Color.Blue
        Me.lbl_editApp3.Location = New System.Drawing.Point(477, 258)
        Me.lbl_editApp3.Name = "lbl_editApp3"
        Me.lbl_editApp3.Size = New System.Drawing.Size(37, 13)
        Me.lbl_editApp3.TabIndex = 11
        Me.lbl_editApp3.Text = "-Edit-"
        '
        'lbl_editApp1
        '
        Me.lbl_editApp1.AutoSize = True
        Me.lbl_editApp1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_editApp1.ForeColor = System.Drawing.Color.Blue
        Me.lbl_editApp1.Location = New System.Drawing.Point(477, 107)
        Me.lbl_editApp1.Name = "lbl_editApp1"
        Me.lbl_editApp1.Size = New System.Drawing.Size(37, 13)
        Me.lbl_editApp1.TabIndex = 12
        Me.lbl_editApp1.Text = "-Edit-"
        '
        'rbtn_Custom3
        '
        Me.rbtn_Custom3.Image = CType(resources.GetObject("rbtn_Custom3.Image"), System.Drawing.Image)
        Me.rbtn_Custom3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbtn_Custom3.Location = New System.Drawing.Point(349, 202)
        Me.rbtn_Custom3.Name = "rbtn_Custom3"
        Me.rbtn_Custom3.Size = New System.Drawing.Size(301, 53)
        Me.rbtn_Custom3.TabIndex = 10
        Me.rbtn_Custom3.Text = """/var/mobile/Media/DCIM/__?___""" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Custom iPhone App Root Directory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        Me.rbtn_Custom3.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_Custom3.UseVisualStyleBackColor = True
        '
        'rbtn_Custom2
        '
        Me.rbtn_Custom2.Image = CType(resources.GetObject("rbtn_Custom2.Image"), System.Drawing.Image)
        Me.rbtn_Custom2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbtn_Custom2.Location = New System.Drawing.Point(349, 135)
        Me.rbtn_Custom2.Name = "rbtn_Custom2"
        Me.rbtn_Custom2.Size = New System.Drawing.Size(301, 53)
        Me.rbtn_Custom2.TabIndex = 8
        Me.rbtn_Custom2.Text = """/var/mobile/Media/DCIM/__?___""" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Custom iPhone App Root Directory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        Me.rbtn_Custom2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_Custom2.UseVisualStyleBackColor = True
        '
        'rbtn_Custom1
        '
        Me.rbtn_Custom1.Image = Global.My.Resources.Resources.customRoot_48x48
        Me.rbtn_Custom1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbtn_Custom1.Location = New System.Drawing.Point(349, 55)
        Me.rbtn_Custom1.Name = "rbtn_Custom1"
        Me.rbtn_Custom1.Size = New System.Drawing.Size(301, 65)
        Me.rbtn_Custom1.TabIndex = 4
        Me.rbtn_Custom1.Text = """/var/mobile/Media/DCIM/__?___""" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Custom iPhone App Root Directory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        Me.rbtn_Custom1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_Custom1.UseVisualStyleBackColor = True
        '
        'rbtn_DCIMRoot
        '
        Me.rbtn_DCIMRoot.Image = CType(resources.GetObject("rbtn_DCIMRoot.Image"), System.Drawing.Image)
        Me.rbtn_DCIMRoot.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbtn_DCIMRoot.Location = New System.Drawing.Point(16, 226)
        Me.rbtn_DCIMRoot.Name = "rbtn_DCIMRoot"
        Me.rbtn_DCIMRoot.Size = New System.Drawing.Size(315, 63)
        Me.rbtn_DCIMRoot.TabIndex = 3
        Me.rbtn_DCIMRoot.Text = """/var/mobile/Media/DCIM/""" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "DCIM Folder:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "-The folder location f" & _
    "or images taken with the iPhone's digital camera"
        Me.rbtn_DCIMRoot.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_DCIMRoot.UseVisualStyleBackColor = True
        '
        'rbtn_standardRoot
        '
        Me.rbtn_standardRoot.Image = Global.My.Resources.Resources.defaultRoot
        Me.rbtn_standardRoot.Location = New System.Drawing.Point(15, 159)
        Me.rbtn_standardRoot.Name = "rbtn_standardRoot"
        Me.rbtn_standardRoot.Size = New System.Drawing.Size(315, 61)
        Me.rbtn_standardRoot.TabIndex = 2
        Me.rbtn_standardRoot.Text = """/var/mobile/Media/""" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Standard iPhone Root Directory:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "-Provides ac" & _
    "cess to the iPhone's saved images and other iTunes media files"
        Me.rbtn_standardRoot.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_standardRoot.UseVisualStyleBackColor = True
        '
        'rbtn_realRoot
        '
        Me.rbtn_realRoot.Image = Global.My.Resources.Resources.jbRoot
        Me.rbtn_realRoot.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbtn_realRoot.Location = New System.Drawing.Point(15, 46)
        Me.rbtn_realRoot.Name = "rbtn_realRoot"
        Me.rbtn_realRoot.Size = New System.Drawing.Size(315, 90)
        Me.rbtn_realRoot.TabIndex = 1
        Me.rbtn_realRoot.Text = resources.GetString("rbtn_realRoot.Text")
        Me.rbtn_realRoot.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbtn_realRoot.UseVisualStyleBackColor = True
        '
        'DLG_ChangeRootDirectory
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(650, 335)
        Me.Controls.Add(Me.lbl_editApp1)
        Me.Controls.Add(Me.lbl_editApp3)
        Me.Controls.Add(Me.rbtn_Custom3)
        Me.Controls.Add(Me.lbl_editApp2)
        Me.Controls.Add(Me.rbtn_Custom2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.rbtn_Custom1)
        Me.Controls.Add(Me.rbtn_DCIMRoot)
        Me.Controls.Add(Me.rbtn_standardRoot)
        Me.Controls.Add(Me.rbtn_realRoot)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DLG_ChangeRootDirectory"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Root Directory"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents rbtn_realRoot As System.Windows.Forms.RadioButton
    Friend WithEvents rbtn_standardRoot As System.Windows.Forms.RadioButton
    Friend WithEvents rbtn_DCIMRoot As System.Windows.Forms.RadioButton
    Friend WithEvents rbtn_Custom1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbtn_Custom2 As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_editApp2 As System.Windows.Forms.Label
    Friend WithEvents lbl_editApp3 As System.Windows.Forms.Label
    Friend WithEvents rbtn_Custom3 As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_editApp1 As System.Windows.Forms.Label
End Class
End Namespace
