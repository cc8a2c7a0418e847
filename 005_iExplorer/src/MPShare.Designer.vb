Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MPShare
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MPShare))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnFacebookShare = New System.Windows.Forms.Button()
        Me.btnTwitterShare = New System.Windows.Forms.Button()
        Me.btnGPlus = New System.Windows.Forms.Button()
        Me.btnVisitIExplorerWebpage = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.chkbx_doNotShowAgain = New System.Windows.Forms.CheckBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(622, 507)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'btnFacebookShare
        '
        Me.btnFacebookShare.Location = New System.Drawing.Point(290, 565)
        Me.btnFacebookShare.Name = "btnFacebookShare"
        Me.btnFacebookShare.Size = New System.Drawing.Size(75, 37)
        Me.btnFacebookShare.TabIndex = 1
        Me.btnFacebookShare.Text = "Share on " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Facebook"
        Me.btnFacebookShare.UseVisualStyleBackColor = True
        '
        'btnTwitterShare
        '
        Me.btnTwitterShare.Location = New System.Drawing.Point(371, 565)
        Me.btnTwitterShare.Name = "btnTwitterShare"
        Me.btnTwitterShare.Size = New System.Drawing.Size(73, 37)
        Me.btnTwitterShare.TabIndex = 2
        Me.btnTwitterShare.Text = "Share on " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Twitter"
        Me.btnTwitterShare.UseVisualStyleBackColor = True
        '
        'btnGPlus
        '
        Me.btnGPlus.Location = New System.Drawing.Point(450, 565)
        Me.btnGPlus.Name = "btnGPlus"
        Me.btnGPlus.Size = New System.Drawing.Size(84, 37)
        Me.btnGPlus.TabIndex = 3
        Me.btnGPlus.Text = "+1 it with" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Google+"
        Me.btnGPlus.UseVisualStyleBackColor = True
        '
        'btnVisitIExplorerWebpage
        '
        Me.btnVisitIExplorerWebpage.Location = New System.Drawing.Point(106, 565)
        Me.btnVisitIExplorerWebpage.Name = "btnVisitIExplorerWebpage"
        Me.btnVisitIExplorerWebpage.Size = New System.Drawing.Size(178, 37)
        Me.btnVisitIExplorerWebpage.TabIndex = 4
        Me.btnVisitIExplorerWebpage.Text = "Share from iExplorer's Webpage" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(recommended)"
        Me.btnVisitIExplorerWebpage.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox1.Image = My.Resources.Resources.shareIE
        Me.PictureBox1.Location = New System.Drawing.Point(140, 219)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(344, 67)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'chkbx_doNotShowAgain
        '
        Me.chkbx_doNotShowAgain.AutoSize = True
        Me.chkbx_doNotShowAgain.Enabled = False
        Me.chkbx_doNotShowAgain.Location = New System.Drawing.Point(20, 655)
        Me.chkbx_doNotShowAgain.Name = "chkbx_doNotShowAgain"
        Me.chkbx_doNotShowAgain.Size = New System.Drawing.Size(188, 17)
        Me.chkbx_doNotShowAgain.TabIndex = 6
        Me.chkbx_doNotShowAgain.Text = "Do not show this message again.  "
        Me.chkbx_doNotShowAgain.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(564, 661)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 672)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(379, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Share iExplorer with one or more of the above buttons to enable this checkbox."
        '
        'MPShare
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(651, 696)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.chkbx_doNotShowAgain)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnVisitIExplorerWebpage)
        Me.Controls.Add(Me.btnGPlus)
        Me.Controls.Add(Me.btnTwitterShare)
        Me.Controls.Add(Me.btnFacebookShare)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "MPShare"
        Me.Text = "Its now called ""iExplorer.""  Help Spread the Word!"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnFacebookShare As System.Windows.Forms.Button
    Friend WithEvents btnTwitterShare As System.Windows.Forms.Button
    Friend WithEvents btnGPlus As System.Windows.Forms.Button
    Friend WithEvents btnVisitIExplorerWebpage As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents chkbx_doNotShowAgain As System.Windows.Forms.CheckBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
End Namespace
