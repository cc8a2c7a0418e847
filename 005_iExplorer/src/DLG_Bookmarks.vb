' Shows and edits bookmarks stored in application settings as two parallel string collections,
' where names and paths share the same index. Showing the dialog or adding a bookmark rebuilds the
' list view from those collections, and activating an item sends the main form to that bookmark's
' path. Adding, seeding and deleting bookmarks must change both collections together, so that row
' n in the list matches entry n in each collection.
Namespace iExplorer
Public Class DLG_Bookmarks

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub addBookmark(ByVal name As String, ByVal path As String)
        My.Settings.bookMarkNames.Add(name)
        My.Settings.bookMarkPaths.Add(path)
    End Sub

    ''' <summary>
    ''' Replaces both collections with empty ones, then adds a DCIM bookmark under the first segment
    ''' of the tree's selected path; for example, "/Dev/Apps" trims and splits to "Dev", giving
    ''' "/Dev/Media/DCIM".
    ''' </summary>
    Private Sub addDefaultBookmarks()
        My.Settings.bookMarkNames = New System.Collections.Specialized.StringCollection
        My.Settings.bookMarkPaths = New System.Collections.Specialized.StringCollection

        If Not Form1.TreeView1.SelectedNode Is Nothing Then
            Dim path As String = Form1.TreeView1.SelectedNode.FullPath
            Dim parts As Array = path.Trim(CChar("/")).Split(CChar("/"))
            If parts.Length > 0 Then
                addBookmark("DCIM", "/" + parts(0) + "/Media/DCIM")
            End If
        End If
    End Sub

    Private Sub refreshBookMarks()
        ListView1.Items.Clear()
        ' Nothing stored yet, so default collections are created before the loop reads Count.
        If My.Settings.bookMarkNames Is Nothing Then
            addDefaultBookmarks()
        End If

        For n As Integer = 0 To My.Settings.bookMarkNames.Count - 1
            Dim item As New ListViewItem(My.Settings.bookMarkNames(n).ToString)
            ' The path goes in the second column, which ItemActivate reads back as SubItems(1).
            item.SubItems.Add(My.Settings.bookMarkPaths(n).ToString)
            Me.ListView1.Items.Add(item)
        Next

    End Sub

    Private Sub DLG_Bookmarks_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        refreshBookMarks()
    End Sub

    Private Sub ListView1_ItemActivate(sender As Object, e As EventArgs) Handles ListView1.ItemActivate
        If ListView1.SelectedItems.Count > 0 Then
            Form1.gotoFolderPath(ListView1.SelectedItems(0).SubItems(1).Text)
        End If
    End Sub

    Private Sub btn_addCurrentFolder_Click(sender As Object, e As EventArgs) Handles btn_addCurrentFolder.Click
        If DLG_ChooseNewBookmarkName.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            If Form1.currentFolderPath IsNot Nothing Then
                addBookmark(DLG_ChooseNewBookmarkName.newFolderName, Form1.currentFolderPath)
            Else
                MsgBox("No device connected or target folder is invalid.  Can't create bookmark.")
            End If
        End If
        refreshBookMarks()
    End Sub

    Private Sub DeleteBookmarkToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteBookmarkToolStripMenuItem.Click
        ' Indexes are copied first because removing list items changes SelectedItems.
        Dim selectedList(ListView1.SelectedItems.Count - 1) As Integer
        For n As Integer = 0 To selectedList.Length - 1
            selectedList(n) = ListView1.SelectedItems(n).Index
        Next
        ' Removing from the last captured index back keeps earlier indexes valid, and each index
        ' is removed from the list and both collections.
        For n As Integer = selectedList.Length - 1 To 0 Step -1
            ListView1.Items(selectedList(n)).Remove()
            My.Settings.bookMarkNames.RemoveAt(selectedList(n))
            My.Settings.bookMarkPaths.RemoveAt(selectedList(n))
        Next
    End Sub
End Class
End Namespace
