' Dialog for choosing a device-side app folder name and a local computer folder to sync it with.
' The caller sets the three public fields before showing it, and the Shown handler copies them
' into the controls, filling in a default sync path under My Documents when none is given. On OK
' the control values are copied back into the same fields, which the caller reads after the dialog
' returns OK.
Namespace iExplorer
Public Class DLG_EditCustomAppDir
    ''' <summary>
    ''' These three fields are both the dialog's input and its result: they are read into the
    ''' controls on Shown and overwritten from them on OK.
    ''' </summary>
    Public selectedDirectory As String = ""
    ''' <summary>
    ''' An empty string makes the Shown handler substitute My Documents plus "\iExplorer Sync".
    ''' </summary>
    Public selectedLocalSyncPath As String = ""
    Public syncingEnabled As Boolean = False

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The local folder is created only when syncing is on, so an unchecked box never touches
        ' the disk. If creation throws, the fields below stay unchanged and the dialog stays open.
        If CheckBox1.Checked Then
            If Not System.IO.Directory.Exists(lbl_computerSyncPath.Text) Then
                System.IO.Directory.CreateDirectory(lbl_computerSyncPath.Text)
            End If
        End If
        selectedDirectory = tbox_CustomDir.Text
        selectedLocalSyncPath = lbl_computerSyncPath.Text
        syncingEnabled = CheckBox1.Checked
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DLG_EditCustomAppDir_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            tbox_CustomDir.Text = selectedDirectory
            CheckBox1.Checked = syncingEnabled
            ' A saved sync path takes priority over the built-in default folder.
            If Not selectedLocalSyncPath = "" Then
                lbl_computerSyncPath.Text = selectedLocalSyncPath
            Else
                lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\iExplorer Sync"
            End If
        Catch ex As Exception
            ' If anything above throws, the label falls back to the raw saved path, even when that
            ' path is empty.
            lbl_computerSyncPath.Text = selectedLocalSyncPath
        End Try
        ' This runs after the saved path is applied, so the GoodReaderUSB folder name always
        ' forces the Documents\GoodReaderUSB sync path, overriding any saved one.
        If selectedDirectory = "GoodReaderUSB" Then
            lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\GoodReaderUSB"
        End If
        ' The picture is enabled only while syncing is on, and CheckedChanged keeps it in step
        ' afterwards.
        PictureBox1.Enabled = CheckBox1.Checked
    End Sub

    ''' <summary>
    ''' Each preset handler pairs a device folder name with a same-named folder under My Documents;
    ''' for example, ComicZeal gives Documents\ComicZeal.
    ''' </summary>
    Private Sub btn_GRusb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\GoodReaderUSB"
        tbox_CustomDir.Text = "GoodReaderUSB"
    End Sub

    Private Sub btn_DocsToGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\DocsToGo"
        tbox_CustomDir.Text = "DocsToGo"
    End Sub

    Private Sub btn_Stanza_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\Stanza"
        tbox_CustomDir.Text = "Stanza"
    End Sub

    Private Sub btn_EzShare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\EzShare"
        tbox_CustomDir.Text = "EzShare"
    End Sub

    Private Sub btn_ServersMan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\ServersMan"
        tbox_CustomDir.Text = "ServersMan"
    End Sub

    Private Sub btn_ComicZeal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\ComicZeal"
        tbox_CustomDir.Text = "ComicZeal"
    End Sub

    Private Sub btn_ioLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\ioLibrary"
        tbox_CustomDir.Text = "ioLibrary"
    End Sub

    Private Sub btn_BtBx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\BtBx"
        tbox_CustomDir.Text = "BtBx"
    End Sub

    Private Sub btn_iRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbl_computerSyncPath.Text = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\iRec"
        tbox_CustomDir.Text = "iRec"
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ' The browser opens at the current sync path, and the label changes only when the chosen
        ' folder still exists.
        FolderBrowserDialog1.SelectedPath = lbl_computerSyncPath.Text
        Dim folderResult As System.Windows.Forms.DialogResult = FolderBrowserDialog1.ShowDialog
        If folderResult = System.Windows.Forms.DialogResult.OK Then
            If System.IO.Directory.Exists(FolderBrowserDialog1.SelectedPath) Then
                lbl_computerSyncPath.Text = FolderBrowserDialog1.SelectedPath
            Else
                MsgBox("The selected path was not found.  Please try again.")
            End If
        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        PictureBox1.Enabled = CheckBox1.Checked
    End Sub

End Class
End Namespace
