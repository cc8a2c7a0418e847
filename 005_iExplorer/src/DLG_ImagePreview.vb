Imports System.IO

Namespace iExplorer
Public Class DLG_ImagePreview
    ''' <summary>
    ''' The copy on this computer of the file being previewed.
    ''' </summary>
    Public copiedFileName As String

    ''' <summary>
    ''' Previews a device file given by its tree path ("Phone/Media/DCIM/a.jpg"): it is copied to a
    ''' temporary file unless it is larger than maxPreviewMBFileSize, then shown as a picture, or
    ''' played in the QuickTime control when it is no picture.
    ''' </summary>
    Public Sub updatePreview(ByVal thisFullPath As String)
        Dim thisiPhone As PodPhone2.iPhone = Form1.iphoneFromFullPath(thisFullPath)
        If thisiPhone Is Nothing Then Exit Sub
        Dim remotePath As String = Form1.getPathStringWithoutRootNodes(thisFullPath)
        Dim bundle As String = Form1.bundleIDFromFullPath(thisFullPath)
        lbl_InvalidPreviewText.Visible = thisiPhone.FileSize(remotePath, bundle) / 1024 / 1024 > My.Settings.maxPreviewMBFileSize
        If lbl_InvalidPreviewText.Visible Then Exit Sub
        Dim pcPath As String = Path.GetTempFileName & Path.GetExtension(thisFullPath)
        If Not iPhoneImporter.copyFromPhone(remotePath, pcPath, thisiPhone, bundle) Then Exit Sub
        copiedFileName = pcPath
        Try
            PictureBox1.Image = New Bitmap(pcPath)
            PictureBox1.Visible = True
            AxQTControl1.Visible = False
        Catch ex As ArgumentException
            PictureBox1.Visible = False
            AxQTControl1.Visible = True
            AxQTControl1.URL = pcPath
            AxQTControl1.AutoPlay = True
        End Try
    End Sub
End Class
End Namespace
