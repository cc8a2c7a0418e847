Namespace iExplorer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DLG_ImagePreview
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
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.AxQTControl1 = New AxQTOControlLib.AxQTControl()
        Me.lbl_InvalidPreviewText = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AxQTControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(484, 362)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'AxQTControl1
        '
        Me.AxQTControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AxQTControl1.Enabled = True
        Me.AxQTControl1.Location = New System.Drawing.Point(0, 0)
        Me.AxQTControl1.Name = "AxQTControl1"
        Me.AxQTControl1.Size = New System.Drawing.Size(484, 362)
        Me.AxQTControl1.TabIndex = 1
        Me.AxQTControl1.Visible = False
        '
        'lbl_InvalidPreviewText
        '
        Me.lbl_InvalidPreviewText.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_InvalidPreviewText.Location = New System.Drawing.Point(0, 0)
        Me.lbl_InvalidPreviewText.Name = "lbl_InvalidPreviewText"
        Me.lbl_InvalidPreviewText.Size = New System.Drawing.Size(484, 23)
        Me.lbl_InvalidPreviewText.TabIndex = 2
        Me.lbl_InvalidPreviewText.Text = "This file is larger than the preview size set in Preferences."
        Me.lbl_InvalidPreviewText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_InvalidPreviewText.Visible = False
        '
        'DLG_ImagePreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 362)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.AxQTControl1)
        Me.Controls.Add(Me.lbl_InvalidPreviewText)
        Me.Name = "DLG_ImagePreview"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Preview"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AxQTControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents AxQTControl1 As AxQTOControlLib.AxQTControl
    Friend WithEvents lbl_InvalidPreviewText As System.Windows.Forms.Label
End Class
End Namespace
