Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DLG_Preferences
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.tbox_MaxPreviewSize = New System.Windows.Forms.TextBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.chkBx_allowAFC2 = New System.Windows.Forms.CheckBox
        Me.chkbx_eventLogToDesktop = New System.Windows.Forms.CheckBox
        Me.chkbx_showHiddenFilesAndFolders = New System.Windows.Forms.CheckBox
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(198, 239)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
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
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Max Allowed Preview Size (MB):"
        '
        'tbox_MaxPreviewSize
        '
        Me.tbox_MaxPreviewSize.Location = New System.Drawing.Point(189, 32)
        Me.tbox_MaxPreviewSize.Name = "tbox_MaxPreviewSize"
        Me.tbox_MaxPreviewSize.Size = New System.Drawing.Size(49, 20)
        Me.tbox_MaxPreviewSize.TabIndex = 2
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(31, 70)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(207, 17)
        Me.CheckBox1.TabIndex = 3
        Me.CheckBox1.Text = "Update preview only after double click"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'chkBx_allowAFC2
        '
        Me.chkBx_allowAFC2.Checked = True
        Me.chkBx_allowAFC2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBx_allowAFC2.Location = New System.Drawing.Point(31, 107)
        Me.chkBx_allowAFC2.Name = "chkBx_allowAFC2"
        Me.chkBx_allowAFC2.Size = New System.Drawing.Size(313, 55)
        Me.chkBx_allowAFC2.TabIndex = 4
        Me.chkBx_allowAFC2.Text = "Allow access to ""real-root"" if iPhone is jailbroken.   (Please note: in many cases" & _
            " this may also require the afc2add app installed on the device)." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.chkBx_allowAFC2.UseVisualStyleBackColor = True
        '
        'chkbx_eventLogToDesktop
        '
        Me.chkbx_eventLogToDesktop.AutoSize = True
        Me.chkbx_eventLogToDesktop.Location = New System.Drawing.Point(31, 168)
        Me.chkbx_eventLogToDesktop.Name = "chkbx_eventLogToDesktop"
        Me.chkbx_eventLogToDesktop.Size = New System.Drawing.Size(221, 17)
        Me.chkbx_eventLogToDesktop.TabIndex = 5
        Me.chkbx_eventLogToDesktop.Text = "Write Event Log file to Windows Desktop"
        Me.chkbx_eventLogToDesktop.UseVisualStyleBackColor = True
        '
        'chkbx_showHiddenFilesAndFolders
        '
        Me.chkbx_showHiddenFilesAndFolders.AutoSize = True
        Me.chkbx_showHiddenFilesAndFolders.Location = New System.Drawing.Point(31, 191)
        Me.chkbx_showHiddenFilesAndFolders.Name = "chkbx_showHiddenFilesAndFolders"
        Me.chkbx_showHiddenFilesAndFolders.Size = New System.Drawing.Size(172, 17)
        Me.chkbx_showHiddenFilesAndFolders.TabIndex = 6
        Me.chkbx_showHiddenFilesAndFolders.Text = "Show Hidden Files and Folders"
        Me.chkbx_showHiddenFilesAndFolders.UseVisualStyleBackColor = True
        '
        'DLG_Preferences
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(356, 280)
        Me.Controls.Add(Me.chkbx_showHiddenFilesAndFolders)
        Me.Controls.Add(Me.chkbx_eventLogToDesktop)
        Me.Controls.Add(Me.chkBx_allowAFC2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.tbox_MaxPreviewSize)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DLG_Preferences"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Preferences"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbox_MaxPreviewSize As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBx_allowAFC2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkbx_eventLogToDesktop As System.Windows.Forms.CheckBox
    Friend WithEvents chkbx_showHiddenFilesAndFolders As System.Windows.Forms.CheckBox

End Class
End Namespace
