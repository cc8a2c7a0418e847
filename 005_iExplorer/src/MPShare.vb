' Shows a dialog that asks the user to share the program. Each share button opens a web address in
' the default handler and then restarts a countdown timer. When the timer ticks, it enables the
' "do not show again" checkbox. Closing the dialog saves that preference and returns OK. The
' shared shouldDisplayDialog reads the saved preference so callers can decide whether to open the
' form.
Namespace iExplorer
Public Class MPShare
#Region " Properties "
#End Region

    ''' <summary>
    ''' Returns the negation of the saved flag, boxed as Object, so it stays True until the dialog
    ''' has been closed with the checkbox ticked.
    ''' </summary>
    Public Shared Function shouldDisplayDialog() As Object
        Return Not My.Settings.doNotShowShareiExplorerWindow
    End Function 'shouldDisplayDialog

#Region " Click handlers "
    ''' <summary>
    ''' Passes the address to the shell. Any failure is shown with the exception text instead of
    ''' being raised, so the calling handler still starts the countdown.
    ''' </summary>
    Private Sub launchURL(ByVal urlPath As String)
        Try
            System.Diagnostics.Process.Start(urlPath)
        Catch ex As Exception
            MsgBox("Couldn't open URL" & vbCrLf & urlPath & vbCrLf & vbCrLf & ex.ToString)
        End Try
    End Sub
    Private Sub btnVisitIExplorerWebpage_Click(sender As System.Object, e As System.EventArgs) Handles btnVisitIExplorerWebpage.Click
        MsgBox("Once the iExplorer webpage finishes loading, please share the page by clicking on one of the Facebook, Twitter or Share buttons." + vbCrLf + vbCrLf + "Your support is greatly appreciated.  Thank you!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly)
        launchURL("http://www.selmelin.com/iexplorer")
        startCountdownToEnableChkBx()
    End Sub

    Private Sub btnFacebookShare_Click(sender As System.Object, e As System.EventArgs) Handles btnFacebookShare.Click
        launchURL("http://www.facebook.com/sharer/sharer.php?u=http%3A%2F%2Fwww.selmelin.com%2Fiexplorer%2F")
        startCountdownToEnableChkBx()
    End Sub

    Private Sub btnTwitterShare_Click(sender As System.Object, e As System.EventArgs) Handles btnTwitterShare.Click
        launchURL("http://twitter.com/home?status=iExplorer, formerly iPhone Explorer, is freeware and lets you access the files on any iPhone, iPad or iPod Touch.  http://www.selmelin.com/iexplorer/")
        startCountdownToEnableChkBx()
    End Sub

    Private Sub btnGPlus_Click(sender As System.Object, e As System.EventArgs) Handles btnGPlus.Click
        MsgBox("Once the Google search finishes loading, please click the +1 button next to the iExplorer webpage.  " & _
               " You may also need to login to your Google+ account for this feature to appear." + vbCrLf + vbCrLf + _
               "Your support is greatly appreciated.  Thank you!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly)
        launchURL("http://www.google.com/#q=www.selmelin.com/iexplorer")
        startCountdownToEnableChkBx()
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        ' Only a ticked box is written, so closing with it unticked never clears a preference
        ' saved earlier.
        If chkbx_doNotShowAgain.Checked Then
            My.Settings.doNotShowShareiExplorerWindow = chkbx_doNotShowAgain.Checked
            My.Settings.Save()
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' The timer exists only after a share button was clicked. Stopping it here keeps Tick from
        ' firing on a closed form.
        If t Is Nothing = False Then
            t.Stop()
        End If
        Me.Close()
    End Sub
#End Region

    Friend WithEvents t As Timer
    ''' <summary>
    ''' Each click discards any running timer and starts a new one, so the checkbox is enabled 8000
    ''' ms (8 seconds) after the most recent click.
    ''' </summary>
    Private Sub startCountdownToEnableChkBx()
        If t Is Nothing = False Then
            t.Stop()
            t.Dispose()
        End If
        t = New Timer()
        t.Interval = 8000
        t.Start()
    End Sub

    Private Sub EnableDontShowAgainCheckBox() Handles t.Tick
        ' Stopping the timer on its first tick makes the countdown fire once.
        t.Stop()
        chkbx_doNotShowAgain.Enabled = True
    End Sub

    Private Sub MPShare_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Gives the webpage button the initial focus when the form first appears.
        btnVisitIExplorerWebpage.Select()
    End Sub

End Class
End Namespace
