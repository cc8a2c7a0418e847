' Shows a status label and marquee progress bar on the main form while work runs, using a shared
' list of pending status texts. Callers pair addBusyText and removeBusyText with the same string.
' Each call first moves onto the form's UI thread. The label shows the newest text still pending,
' and the bar resets once none remain.
Namespace iPhoneExplorerWin
Public Class IPEBusyStatusController
    'Placeholder.  Everything here should have been moved to Form1.vb
    Friend Shared WithEvents ProgressBar1 As ToolStripProgressBar
    Friend Shared WithEvents lbl_currentStatus As ToolStripLabel


    Private Shared list_busyTextQueue As New List(Of String)

    'Tell the user what the program is doing
    Delegate Sub thisDelSub(ByVal str As String)
    Public Shared Sub addBusyText(ByVal str As String)
        If Form1.sharedInstance.InvokeRequired Then
            ' Invoke waits while this same method runs again on the UI thread, where
            ' InvokeRequired is false.
            Form1.sharedInstance.Invoke(New thisDelSub(AddressOf addBusyText), str)
        Else
            list_busyTextQueue.Add(str)
            lbl_currentStatus.Text = str

            ProgressBar1.Enabled = True
            ProgressBar1.Style = ProgressBarStyle.Marquee

            Form1.sharedInstance.Show()
        End If
    End Sub


    Public Shared Sub removeBusyText(ByVal str As String)
        If Form1.sharedInstance.InvokeRequired Then
            Form1.sharedInstance.Invoke(New thisDelSub(AddressOf removeBusyText), str)
        Else
            If list_busyTextQueue.Contains(str) Then
                ' Remove drops only the first match, so a text added twice needs two removes.
                list_busyTextQueue.Remove(str)
            End If

            ' For example, add "A", add "B", then remove "B" leaves the label showing "A".
            If list_busyTextQueue.Count > 0 Then
                'show the most recent busy text that is still going on.
                lbl_currentStatus.Text = list_busyTextQueue(list_busyTextQueue.Count - 1)
            Else
                lbl_currentStatus.Text = ""
                ProgressBar1.Style = ProgressBarStyle.Continuous
                ProgressBar1.Value = 0
                ProgressBar1.Enabled = False
            End If
            Form1.sharedInstance.Show()
        End If
    End Sub

End Class
End Namespace
