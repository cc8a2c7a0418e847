' Shows the stored preferences in the dialog's controls when it opens. OK writes them back to
' My.Settings and reconnects each connected device. Cancel closes without saving, so any edits are
' dropped.
Namespace iExplorer
Public Class DLG_Preferences

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        My.Settings.previewsOnlyOnDoubleClick = Me.CheckBox1.Checked

        ' If the text is not a valid integer, Integer.Parse throws. The exception is swallowed, so
        ' the previous size setting stays and the dialog still closes.
        Try
            My.Settings.maxPreviewMBFileSize = Integer.Parse(Me.tbox_MaxPreviewSize.Text)
        Catch ex As Exception

        End Try

        My.Settings.allowAFC2 = Me.chkBx_allowAFC2.Checked

        My.Settings.writeEventLogToDesktop = Me.chkbx_eventLogToDesktop.Checked

        My.Settings.showHiddenFiles = Me.chkbx_showHiddenFilesAndFolders.Checked

        ' This runs after allowAFC2 is stored, so each device reconnects with the value just
        ' chosen.
        For Each thisDevice As PodPhone2.iPhone In iPhoneImporter.connectedDevices
            thisDevice.ReConnect(My.Settings.allowAFC2)
        Next

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    
    Private Sub DLG_Preferences_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.CheckBox1.Checked = My.Settings.previewsOnlyOnDoubleClick
        Me.tbox_MaxPreviewSize.Text = My.Settings.maxPreviewMBFileSize
        Me.chkBx_allowAFC2.Checked = My.Settings.allowAFC2
        Me.chkbx_eventLogToDesktop.Checked = My.Settings.writeEventLogToDesktop
        Me.chkbx_showHiddenFilesAndFolders.Checked = My.Settings.showHiddenFiles

    End Sub

    
End Class
End Namespace
