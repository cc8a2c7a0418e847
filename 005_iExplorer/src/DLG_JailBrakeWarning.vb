Namespace iExplorer
''' <summary>
''' Asked before files are copied into the root directory of a jailbroken device. Cancel stops the
''' copy; once the user has ticked "don't show again" (hideJBwarning), it answers OK unseen.
''' </summary>
Public Class DLG_JailBrakeWarning

    Private Sub DLG_JailBrakeWarning_Load(sender As Object, e As EventArgs) Handles Me.Load
        If My.Settings.hideJBwarning Then Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If chkbx_doNotShowAgain.Checked Then
            My.Settings.hideJBwarning = True
            My.Settings.Save()
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
End Namespace
