Namespace iExplorer
''' <summary>
''' Asks for a bookmark's name; after OK, newFolderName holds it.
''' </summary>
Public Class DLG_ChooseNewBookmarkName
    ''' <summary>
    ''' Stays empty until OK is clicked, and Cancel leaves the last accepted name in place, so
    ''' callers check DialogResult before reading it.
    ''' </summary>
    Public newFolderName As String = ""

    ''' <summary>
    ''' Clears the box and puts the caret in it once the dialog is on screen, because focus can only
    ''' move to a visible control.
    ''' </summary>
    Private Sub DLG_ChooseNewBookmarkName_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        tbox_bookmarkName.Text = ""
        tbox_bookmarkName.Focus()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        newFolderName = tbox_bookmarkName.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
End Namespace
