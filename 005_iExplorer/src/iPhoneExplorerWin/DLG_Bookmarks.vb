' Lets the user view, open, add and delete folder bookmarks, kept in application settings as two
' parallel string collections (names and paths) matched by index. The list is rebuilt from
' settings whenever the dialog is shown and after each add. Activating an entry asks the main form
' to navigate to its path. When no bookmarks are saved yet, a DCIM entry is seeded from the root
' of the main tree's selected node.
Namespace iPhoneExplorerWin
Public Class DLG_Bookmarks
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub addBookmark(ByVal name As String, ByVal path As String)
        My.Settings.bookMarkNames.Add(name)
        My.Settings.bookMarkPaths.Add(path)
    End Sub
    Private Sub addDefaultBookmarks()
        ' Both collections are replaced together so they start the same length; they stay empty if
        ' the tree has no selection.
        My.Settings.bookMarkNames = New System.Collections.Specialized.StringCollection
        My.Settings.bookMarkPaths = New System.Collections.Specialized.StringCollection


        If Form1.TreeView1.SelectedNode Is Nothing = False Then
            ' For example, FullPath "/Dev1/Media" trims to "Dev1/Media", so element 0 is "Dev1"
            ' and the bookmark path becomes "/Dev1/Media/DCIM".
            Dim pathArray As Array = Form1.TreeView1.SelectedNode.FullPath.Trim("/").Split("/")

            If pathArray.Length > 0 Then
                Me.addBookmark("DCIM", "/" + pathArray(0) + "/Media/DCIM")

            End If

        End If

    End Sub
    Private Sub refreshBookMarks()
        ListView1.Items.Clear()
        If My.Settings.bookMarkNames Is Nothing Then
            addDefaultBookmarks()
        End If

        For i As Integer = 0 To My.Settings.bookMarkNames.Count - 1
            Dim item As ListViewItem = New ListViewItem(My.Settings.bookMarkNames(i).ToString())
            ' Relies on the paths collection holding the matching entry at the same index as the
            ' names collection.
            item.SubItems.Add(My.Settings.bookMarkPaths(i).ToString())
            Me.ListView1.Items.Add(item)
        Next

    End Sub
    Private Sub DLG_Bookmarks_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        refreshBookMarks()
    End Sub

    Private Sub ListView1_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.ItemActivate
        If ListView1.SelectedItems.Count > 0 Then
            ' The second column holds the stored path.
            Form1.gotoFolderPath(ListView1.SelectedItems(0).SubItems(1).Text)
        End If
    End Sub

    Private Sub btn_addCurrentFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_addCurrentFolder.Click

        If DLG_ChooseNewBookmarkName.ShowDialog = Windows.Forms.DialogResult.OK Then

            If Form1.currentFolderPath Is Nothing = False Then
                addBookmark(DLG_ChooseNewBookmarkName.newFolderName, Form1.currentFolderPath)
            Else
                MsgBox("No device connected or target folder is invalid.  Can't create bookmark.")
            End If
        End If

        refreshBookMarks()
    End Sub

    Private Sub DeleteBookmarkToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteBookmarkToolStripMenuItem.Click

        ' Selected indices are copied first because removing items changes the SelectedItems
        ' collection.
        Dim index As Integer() = New Integer(ListView1.SelectedItems.Count - 1) {}

        For i = 0 To index.Length - 1
            index(i) = ListView1.SelectedItems(i).Index
        Next

        ' Removing from the highest index down keeps the lower indices valid, and removing the
        ' same index from both collections keeps names and paths aligned.
        For i As Integer = index.Length - 1 To 0 Step -1
            ListView1.Items(index(i)).Remove()
            My.Settings.bookMarkNames.RemoveAt(index(i))
            My.Settings.bookMarkPaths.RemoveAt(index(i))
        Next
    End Sub
End Class
End Namespace
