' Keeps a list of busy messages for a toolstrip label and marquee progress bar, so that
' overlapping operations can each add and later remove their own text. Both methods first move
' onto Form1.sharedInstance's UI thread. Each add is meant to be paired with a remove of the same
' string.
Namespace iExplorer
Public Class IPEBusyStatusController
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents lbl_currentStatus As System.Windows.Forms.ToolStripLabel
    Dim list_busyTextQueue As New List(Of String)
    Public Shared sharedInstance As IPEBusyStatusController

    Delegate Sub thisDelSub(ByVal str As String)
    Public Sub addBusyText(ByVal str As String)

        If Form1.sharedInstance.InvokeRequired Then
            Form1.sharedInstance.Invoke(New thisDelSub(AddressOf addBusyText), str)
            Exit Sub
        End If
        ' Duplicates are kept, so text added twice needs two removals before the bar stops.
        Me.list_busyTextQueue.Add(str)
        lbl_currentStatus.Text = str
        ProgressBar1.Enabled = True
        ProgressBar1.Style = ProgressBarStyle.Marquee
        Form1.sharedInstance.Show()
    End Sub

    Public Sub removeBusyText(ByVal str As String)
        If Form1.sharedInstance.InvokeRequired Then
            Form1.sharedInstance.Invoke(New thisDelSub(AddressOf removeBusyText), str)
            Exit Sub
        End If
        If list_busyTextQueue.Contains(str) Then
            list_busyTextQueue.Remove(str)
        End If
        ' The newest remaining message is shown, and only an empty list resets the bar.
        If list_busyTextQueue.Count > 0 Then
            lbl_currentStatus.Text = list_busyTextQueue.Item(list_busyTextQueue.Count - 1)
        Else
            lbl_currentStatus.Text = ""
            ProgressBar1.Style = ProgressBarStyle.Continuous
            ProgressBar1.Value = 0
            ProgressBar1.Enabled = False
        End If


        Form1.sharedInstance.Show()
    End Sub

End Class
End Namespace
