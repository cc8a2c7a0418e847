Imports System.IO
Imports System.Threading
Imports iExplorer
Imports Xunit

''' <summary>
''' The jobs of the main window, each through the program's own handlers, against the device
''' stand-in's folders.
''' </summary>
Public Class ExplorerTests
    Implements IClassFixture(Of ExplorerFixture)
    ''' <summary>
    ''' One fixture, and so one Form1 and one set of devices, serves every test here; tests run one
    ''' at a time, and each keeps to its own folders or puts back what it changes.
    ''' </summary>
    Private ReadOnly fx As ExplorerFixture

    Public Sub New(fixture As ExplorerFixture)
        fx = fixture
    End Sub

    <Fact>
    Public Sub DeviceAppearsInTreeOnConnectAndGoesOnDisconnect()
        ' A new folder under the devices folder is picked up as a device named NewPhone while the
        ' form keeps running.
        Dim folder As String = Path.Combine(fx.Devices, "NewPhone")
        Directory.CreateDirectory(Path.Combine(folder, "Media", "Books"))
        fx.WaitFor(Function() fx.Form.TreeView1.Nodes.Cast(Of TreeNode).Any(Function(n) n.Text = "NewPhone"), "NewPhone connected")
        ' The device's first tree child is Media, and Media's first child is the Books folder made
        ' above.
        Assert.Equal({"Media", "Books"}, fx.Ui(Function()
                                                   Dim media As TreeNode = fx.Form.TreeView1.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "NewPhone").Nodes(0)
                                                   Return {media.Text, media.Nodes(0).Text}
                                               End Function))
        ' Removing the folder disconnects the device; afterwards only Phone and JBPhone remain,
        ' hence the count of 2.
        Directory.Delete(folder, True)
        fx.WaitFor(Function() Not fx.Form.TreeView1.Nodes.Cast(Of TreeNode).Any(Function(n) n.Text = "NewPhone"), "NewPhone disconnected")
        Assert.Equal(2, iPhoneImporter.connectedDevices.Count)
    End Sub

    <Fact>
    Public Sub BrowseListsSizesAndDates_SortsByColumn_AndGoesBackAndForward()
        fx.Go("Phone/Media/Docs")
        ' Folders come first, then files by name; ".hidden" sorts before "a.txt" because '.' comes
        ' before 'a'.
        Assert.Equal({"Inner", ".hidden", "a.txt", "big.bin"}, fx.Names())
        Dim written As New Date(2020, 5, 17, 8, 30, 0)
        ' Name, the extension upper-cased as the type, 1536 / 1024 = 1.5 KB, then the write time
        ' as a short date and time.
        Assert.Equal({"big.bin", "BIN", "1.5 KB", written.ToShortDateString + " " + written.ToShortTimeString}, fx.Row("big.bin").Take(4).ToArray())
        Assert.Equal("10 B", fx.Row("a.txt")(2))
        ' 16000000000 / 1024³ ≈ 14.90, shown as 14.9 GB.
        Assert.EndsWith("used of 14.9 GB", fx.Ui(Function() fx.Form.lbl_iPodCapacityText.Text))

        ' The first click on the size column sorts ascending: Inner, then 1, 10 and 1536 bytes,
        ' which here matches the order already shown.
        fx.Handler("ListView1_ColumnClick", fx.Form.ListView1, New ColumnClickEventArgs(2))
        Assert.Equal({"Inner", ".hidden", "a.txt", "big.bin"}, fx.Names())
        ' A second click on the same column reverses the order.
        fx.Handler("ListView1_ColumnClick", fx.Form.ListView1, New ColumnClickEventArgs(2))
        Assert.Equal({"big.bin", "a.txt", ".hidden", "Inner"}, fx.Names())

        ' Dates and sizes sort by their whole value, not by their last digits.
        Directory.CreateDirectory(fx.OnPhone("Sorted"))
        ' new.txt is 10 bytes; old.bin is 200,000,000 bytes and a year older, yet its seconds
        ' digit (9) is larger than new.txt's (1).
        File.WriteAllText(fx.OnPhone("Sorted/new.txt"), "0123456789")
        ' SetLength gives the file its 200,000,000-byte length without writing any data.
        Using big As New FileStream(fx.OnPhone("Sorted/old.bin"), FileMode.Create)
            big.SetLength(200000000)
        End Using
        File.SetLastWriteTimeUtc(fx.OnPhone("Sorted/old.bin"), New Date(2019, 1, 1, 0, 0, 9))
        File.SetLastWriteTimeUtc(fx.OnPhone("Sorted/new.txt"), New Date(2020, 1, 1, 0, 0, 1))
        fx.Go("Phone/Media/Sorted")
        ' Date column: old.bin comes first by its whole value, although its seconds digit is the
        ' larger.
        fx.Handler("ListView1_ColumnClick", fx.Form.ListView1, New ColumnClickEventArgs(3))
        Assert.Equal({"old.bin", "new.txt"}, fx.Names())
        ' Size column after the date column: ascending, 10 bytes before 200,000,000.
        fx.Handler("ListView1_ColumnClick", fx.Form.ListView1, New ColumnClickEventArgs(2))
        Assert.Equal({"new.txt", "old.bin"}, fx.Names())

        ' The jailbroken device's root folder and an app's Documents folder list like any other
        ' folder.
        fx.Go("JBPhone/Root Directory")
        Assert.Equal({"var"}, fx.Names())
        fx.Go("Phone/Apps/com.example.notes/Documents")
        Assert.Equal({"readme.txt"}, fx.Names())

        ' Go selected each node on the way, so the previous page is the app's folder and the next
        ' page leads back to Documents.
        fx.Handler("btn_previousPage_Click", Nothing, EventArgs.Empty)
        Assert.Equal("Phone/Apps/com.example.notes", fx.Ui(Function() fx.Form.currentFolderPath))
        fx.Handler("btn_NextPage_Click", Nothing, EventArgs.Empty)
        Assert.Equal({"readme.txt"}, fx.Names())
    End Sub

    <Fact>
    Public Sub CopyToPC_MarkerDroppedInFolderCopiesListedFilesThere()
        Dim drop As String = Path.Combine(fx.Root, "drop")
        File.WriteAllText(Path.Combine(drop, "song.mp3"), "an older copy")
        ' The extension marks the file as a copy request; each of its lines is a tree path,
        ' separated by LF.
        Dim marker As String = Path.Combine(drop, "list." + Form1.FSMExtension)
        File.WriteAllText(marker, "Phone/Media/Music/song.mp3" & vbLf & "Phone/Media/DCIM/100APPLE/IMG_0001.JPG" & vbLf)
        ' The program takes the marker (reads and deletes it) and copies while it holds the form's lock:
        ' once the marker is gone, the lock is free again when the copy has ended.
        fx.WaitFor(Function() Not File.Exists(marker), "marker taken")
        SyncLock fx.Form
        End SyncLock
        ' The same bytes, named after the last part of the tree path.
        Assert.Equal(File.ReadAllBytes(fx.OnPhone("DCIM/100APPLE/IMG_0001.JPG")), File.ReadAllBytes(Path.Combine(drop, "IMG_0001.JPG")))
        ' song.mp3 already existed, so the 3000-byte copy becomes "song 1.mp3" and the older file
        ' is left untouched.
        Assert.Equal(3000, New FileInfo(Path.Combine(drop, "song 1.mp3")).Length)
        Assert.Equal("an older copy", File.ReadAllText(Path.Combine(drop, "song.mp3")))
    End Sub

    <Fact>
    Public Sub CopyToDevice_FilesDroppedOnListAreCopiedIntoCurrentFolder()
        fx.Go("Phone/Media/Upload")
        Dim pcFile As String = Path.Combine(fx.Root, "notes.txt")
        File.WriteAllText(pcFile, "from the PC")
        ' The same FileDrop data that a drag from the desktop carries: an array of full paths.
        Dim data As New DataObject(DataFormats.FileDrop, New String() {pcFile})
        ' No key state, at point 0,0, with Copy both allowed and chosen.
        fx.Handler("ListView1_DragDrop", fx.Form.ListView1, New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        ' The list is polled rather than checked once, as the copy may end after the handler
        ' returns.
        fx.WaitFor(Function() fx.Form.ListView1.Items.Cast(Of ListViewItem).Any(Function(i) i.Text = "notes.txt"), "copied file listed")
        Assert.Equal("from the PC", File.ReadAllText(fx.OnPhone("Upload/notes.txt")))
    End Sub

    <Fact>
    Public Sub Delete_ByDeleteKeyAndByMenu()
        fx.Go("Phone/Media/Trash")
        fx.SelectOnly("x.txt")
        ' The Delete key removes the selected file from the device and from the list, with no
        ' dialog to answer.
        fx.Handler("ListView1_KeyDown", fx.Form.ListView1, New KeyEventArgs(Keys.Delete))
        Assert.False(File.Exists(fx.OnPhone("Trash/x.txt")))
        Assert.Equal({"y.txt"}, fx.Names())
        fx.SelectOnly("y.txt")
        ' The menu's Delete does the same for y.txt, which leaves the folder empty.
        fx.Handler("tsmi2_DeleteSelected_Click", Nothing, EventArgs.Empty)
        Assert.False(File.Exists(fx.OnPhone("Trash/y.txt")))
        Assert.Empty(fx.Names())
    End Sub

    <Fact>
    Public Sub NewFolder_TakesTheNextFreeUntitledName()
        fx.Go("Phone/Media/Make")
        ' Two different Add Folder menu items; the second finds Untitled Folder taken and appends
        ' " 1".
        fx.Handler("tsmi2_AddFolder_Click", Nothing, EventArgs.Empty)
        fx.Handler("tsmi_AddNewFolder_Click", Nothing, EventArgs.Empty)
        Assert.True(Directory.Exists(fx.OnPhone("Make/Untitled Folder")))
        Assert.True(Directory.Exists(fx.OnPhone("Make/Untitled Folder 1")))
        Assert.Equal({"Untitled Folder", "Untitled Folder 1"}, fx.Names())
    End Sub

    <Fact>
    Public Sub Rename_ListItemAndTreeNode()
        fx.Go("Phone/Media/Names")
        fx.SelectOnly("old.txt")
        ' LabelEditEventArgs take the item's index in the list.
        Dim index As Integer = Array.IndexOf(fx.Names(), "old.txt")
        fx.Handler("ListView1_BeforeLabelEdit", fx.Form.ListView1, New LabelEditEventArgs(index))
        ' A label given after the edit renames the file on the device to new.txt.
        fx.Handler("ListView1_AfterLabelEdit", fx.Form.ListView1, New LabelEditEventArgs(index, "new.txt"))
        Assert.True(File.Exists(fx.OnPhone("Names/new.txt")))
        Assert.Contains("new.txt", fx.Names())

        fx.Go("Phone/Media/Names/OldDir")
        Dim node As TreeNode = fx.Ui(Function() fx.Form.TreeView1.SelectedNode)
        fx.Handler("TreeView1_BeforeLabelEdit", fx.Form.TreeView1, New NodeLabelEditEventArgs(node))
        ' No label means the edit was cancelled, so the folder keeps its name.
        fx.Handler("TreeView1_AfterLabelEdit", fx.Form.TreeView1, New NodeLabelEditEventArgs(node))
        Assert.True(Directory.Exists(fx.OnPhone("Names/OldDir")))
        fx.Handler("TreeView1_BeforeLabelEdit", fx.Form.TreeView1, New NodeLabelEditEventArgs(node))
        ' With a label the folder is renamed, and the current folder path follows the new name.
        fx.Handler("TreeView1_AfterLabelEdit", fx.Form.TreeView1, New NodeLabelEditEventArgs(node, "NewDir"))
        Assert.True(Directory.Exists(fx.OnPhone("Names/NewDir")))
        Assert.False(Directory.Exists(fx.OnPhone("Names/OldDir")))
        Assert.Equal("Phone/Media/Names/NewDir", fx.Ui(Function() fx.Form.currentFolderPath))
    End Sub

    <Fact>
    Public Sub Previews_ImageInPreviewWindow_AudioAndVideoThroughQuickTimeControl()
        fx.Go("Phone/Media/DCIM/100APPLE")
        ' Selection alone opens the preview, as previewsOnlyOnDoubleClick is off; the 64×48 size
        ' shows the copied JPEG was decoded.
        fx.SelectOnly("IMG_0001.JPG")
        Assert.Equal(New Size(64, 48), fx.Ui(Function() fx.Field(Of DLG_ImagePreview)("imagePreviewDLG").PictureBox1.Image.Size))
        ' Activating the item (double-click or Enter) shows the same picture again.
        fx.Handler("ListView1_ItemActivate", fx.Form.ListView1, EventArgs.Empty)
        Assert.Equal(New Size(64, 48), fx.Ui(Function() fx.Field(Of DLG_ImagePreview)("imagePreviewDLG").PictureBox1.Image.Size))

        fx.Go("Phone/Media/Music")
        fx.SelectOnly("song.mp3")
        ' Audio plays in the main window's player, which gets the temporary copy whose name keeps
        ' the .mp3 extension.
        Assert.True(fx.Ui(Function() fx.Form.AxQTControl1.Visible AndAlso fx.Form.AxQTControl1.Movie.IsPlaying))
        Assert.EndsWith(".mp3", fx.Ui(Function() fx.Form.AxQTControl1.URL))
        ' clip.mov's 100 zero bytes fail to load as a Bitmap, so the preview dialog switches to
        ' its own player while the main player stops.
        fx.SelectOnly("clip.mov")
        Assert.False(fx.Ui(Function() fx.Form.AxQTControl1.Movie.IsPlaying))
        Dim video As AxQTOControlLib.AxQTControl = fx.Ui(Function() fx.Field(Of DLG_ImagePreview)("imagePreviewDLG").AxQTControl1)
        Assert.True(fx.Ui(Function() video.Visible AndAlso video.Movie.IsPlaying AndAlso video.URL.EndsWith(".mov")))
    End Sub

    <Fact>
    Public Sub Bookmarks_AddCurrentFolderWithName_GoTo_Delete()
        fx.Go("Phone/Media/Docs")
        ' The bookmarks window stays open after the handler returns, and its field gives the test
        ' that same instance.
        fx.Handler("btn_showBookMarks_Click", Nothing, EventArgs.Empty)
        Dim bookmarks As DLG_Bookmarks = fx.Field(Of DLG_Bookmarks)("bookmarksDLG")
        ' Started before the click, because adding asks for a name in a modal dialog and the click
        ' blocks until that dialog closes.
        Dim named As Task = ExplorerFixture.Answer(Of DLG_ChooseNewBookmarkName)(Sub(d)
                                                                                    d.tbox_bookmarkName.Text = "My docs"
                                                                                    d.OK_Button.PerformClick()
                                                                                End Sub)
        bookmarks.Invoke(Sub() bookmarks.btn_addCurrentFolder.PerformClick())
        named.Wait()
        ' Names and paths are parallel lists: the name's index finds its path.
        Assert.Equal("Phone/Media/Docs", My.Settings.bookMarkPaths(My.Settings.bookMarkNames.IndexOf("My docs")))

        fx.Go("Phone/Media/Music")
        bookmarks.Invoke(Sub()
                             For Each item As ListViewItem In bookmarks.ListView1.Items
                                 item.Selected = (item.Text = "My docs")
                             Next
                         End Sub)
        ' Activating the bookmark leaves Music for the saved folder.
        bookmarks.Invoke(Sub() GetType(DLG_Bookmarks).GetMethod("ListView1_ItemActivate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(bookmarks, {Nothing, EventArgs.Empty}))
        Assert.Equal("Phone/Media/Docs", fx.Ui(Function() fx.Form.currentFolderPath))

        ' Deletes the still-selected My docs bookmark; both lists must shrink together.
        bookmarks.Invoke(Sub() bookmarks.DeleteBookmarkToolStripMenuItem.PerformClick())
        Assert.DoesNotContain("My docs", My.Settings.bookMarkNames.Cast(Of String))
        Assert.Equal(My.Settings.bookMarkNames.Count, My.Settings.bookMarkPaths.Count)
        bookmarks.Invoke(Sub() bookmarks.Close())
    End Sub

    <Fact>
    Public Sub Preferences_SavedAndApplied()
        ' The handler returns with the dialog still open, so Answer can start after it.
        fx.Handler("PreferencesToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        Dim prefs As Task = ExplorerFixture.Answer(Of DLG_Preferences)(Sub(d)
                                                                           ' 0 MB makes every non-empty file too large to
                                                                           ' preview.
                                                                           d.tbox_MaxPreviewSize.Text = "0"
                                                                           d.chkbx_showHiddenFilesAndFolders.Checked = False
                                                                           d.chkBx_allowAFC2.Checked = False
                                                                           d.OK_Button.PerformClick()
                                                                       End Sub)
        prefs.Wait()
        Try
            Assert.Equal(0, My.Settings.maxPreviewMBFileSize)
            Assert.False(My.Settings.showHiddenFiles)
            Dim shownAgain As String = Nothing
            ' Reads what the reopened dialog shows; Checked values join as "False".
            Dim reopened As Task = ExplorerFixture.Answer(Of DLG_Preferences)(Sub(d) shownAgain = d.tbox_MaxPreviewSize.Text & " " & d.chkbx_showHiddenFilesAndFolders.Checked & " " & d.chkBx_allowAFC2.Checked)
            fx.Handler("PreferencesToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            reopened.Wait()
            Assert.Equal("0 False False", shownAgain)
            ' Refresh so the listing applies the hidden-files setting.
            fx.Handler("btn_Refresh_Click", Nothing, EventArgs.Empty)
            fx.Go("Phone/Media/Docs")
            Assert.DoesNotContain(".hidden", fx.Names())
            fx.Go("Phone/Media/DCIM/100APPLE")
            fx.SelectOnly("IMG_0001.JPG")
            fx.Handler("ListView1_ItemActivate", fx.Form.ListView1, EventArgs.Empty)
            ' The JPEG is over 0 MB, so the too-large label shows and no picture is loaded.
            Assert.True(fx.Ui(Function() fx.Field(Of DLG_ImagePreview)("imagePreviewDLG").lbl_InvalidPreviewText.Visible))
            Assert.Null(fx.Ui(Function() fx.Field(Of DLG_ImagePreview)("imagePreviewDLG").PictureBox1.Image))
        Finally
            My.Settings.maxPreviewMBFileSize = 10
            My.Settings.showHiddenFiles = True
            My.Settings.allowAFC2 = True
            For Each device As PodPhone2.iPhone In iPhoneImporter.connectedDevices
                device.ReConnect(True)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub HelpMenu_QuickReferenceAndAbout()
        ' Each Answer starts before its handler so the dialog is found as soon as it appears.
        Dim faq As Task = ExplorerFixture.Answer(Of DLG_QuickReference)(Sub(d) d.OK_Button.PerformClick())
        fx.Handler("FAQxToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        faq.Wait()
        Dim version As String = Nothing
        Dim about As Task = ExplorerFixture.Answer(Of AboutBox1)(Sub(d) version = d.LabelVersion.Text)
        fx.Handler("AboutIPhoneExplorerToolStripMenuItem_Click_1", Nothing, EventArgs.Empty)
        about.Wait()
        ' AboutBox1 builds "Version " plus the assembly version when it loads.
        Assert.Equal("Version " + GetType(Form1).Assembly.GetName().Version.ToString, version)
    End Sub

    <Fact>
    Public Sub CheckForUpdates_ShowsNewerVersionFromLocalUpdateFile()
        ' A version high enough to be newer than the program's, so the updater window opens with
        ' the notes.
        fx.Server.Content = "99.0.0.0" & vbLf & vbLf & "- Faster browsing."
        Dim before As Integer = fx.Server.Requests
        Dim notes As String = Nothing
        ' Collects the text of both updater text boxes, wherever they are nested.
        Dim shown As Task = ExplorerFixture.Answer(Of BriviTor.Updater)(Sub(d) notes = String.Join("|", d.Controls.Find("TextBox1", True).Select(Function(c) c.Text).Concat(d.Controls.Find("TextBox2", True).Select(Function(c) c.Text))))
        Try
            fx.Handler("CheckForUpdatesToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            shown.Wait()
        Finally
            ' Put back even on failure, so later checks read "nothing new" again.
            fx.Server.Content = "0.0.0.1" & vbLf & vbLf & "nothing new"
        End Try
        ' Exactly one more request: the menu item fetched the update file once.
        Assert.Equal(before + 1, fx.Server.Requests)
        Assert.Contains("- Faster browsing.", notes)
        Assert.Contains("99.0.0.0", notes)
    End Sub

    <Fact>
    Public Sub VisitWebsite_OpensTheSiteWithTheCampaignString()
        Dim bin As String = Path.Combine(fx.Root, "bin")
        Directory.CreateDirectory(bin)
        Dim opened As String = Path.Combine(fx.Root, "opened.txt")
        ' A script named xdg-open that writes its first argument to opened.txt; put first on PATH,
        ' it receives the call that launchWebsite makes on Unix.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """").WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & oldPath)
        Try
            fx.Handler("VisitWebsiteToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            ExplorerFixture.WaitForFile(opened)
        Finally
            ' PATH is restored in Finally so processes started later find the real tools.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        ' The site's address followed by the campaign query string.
        Assert.Equal("http://www.vendor.example/iphoneexplorer" + Utils.utmString, File.ReadAllText(opened).Trim())
        ' ProductName is iExplorer, escaped into utm_source.
        Assert.StartsWith("?utm_source=iExplorer&", Utils.utmString)
    End Sub

    <Fact>
    Public Sub IWipe_OpensLockedAndStaysLockedWithMadeUpCode()
        Dim refused As String = Nothing
        Dim locked As Boolean
        ' The register dialog is answered inside the iWipe act on that dialog's thread, and its
        ' Answer starts before the unlock click that opens it.
        Dim wipe As Task = ExplorerFixture.Answer(Of iWipe)(Sub(d)
                                                                 Dim register As Task = ExplorerFixture.Answer(Of iWipeRegisterDLG)(Sub(r)
                                                                                                                                      ' A made-up code in the expected shape, which must
                                                                                                                                      ' be refused.
                                                                                                                                      r.TextBox1.Text = "ABCDE-FGHIJ-KLMNP-QRSTU"
                                                                                                                                      r.Button1.PerformClick()
                                                                                                                                      refused = r.lbl_regKeyError.Text
                                                                                                                                  End Sub)
                                                                 d.btn_unlockIWipe.PerformClick()
                                                                 register.Wait()
                                                                 ' Still locked: Wipe is disabled and the title ends
                                                                 ' in UNREGISTERED.
                                                                 locked = Not d.btn_Wipe.Enabled AndAlso d.Text.EndsWith("UNREGISTERED")
                                                             End Sub)
        fx.Handler("IWipeToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        wipe.Wait()
        Assert.Equal("Code not recognized.", refused)
        Assert.True(locked)
        ' The refused code leaves no registration behind.
        Assert.False(iWipeRegisterDLG.isIWipeRegistered())
    End Sub

    <Fact>
    Public Sub TreePathsMapToDevicePathsAndServices()
        ' Each case is tree path, device path, then service or bundle id: Media and Apps map to
        ' "/", Root Directory uses the afc2 service and an app folder uses its bundle id.
        Dim cases As String()() = {
            New String() {"Phone/Media/DCIM/100APPLE", "DCIM/100APPLE", "com.apple.afc"},
            New String() {"Phone/Media", "/", "com.apple.afc"},
            New String() {"JBPhone/Root Directory/var", "var", "com.apple.afc2"},
            New String() {"Phone/Apps/com.example.notes/Documents", "Documents", "com.example.notes"},
            New String() {"Phone/Apps", "/", "APPS_DIR"}}
        For Each c As String() In cases
            Assert.Equal(c(1), fx.Ui(Function() fx.Form.getPathStringWithoutRootNodes(c(0))))
            Assert.Equal(c(2), fx.Ui(Function() fx.Form.bundleIDFromFullPath(c(0))))
        Next
        ' A device node alone has no device path.
        Assert.Null(fx.Ui(Function() fx.Form.getPathStringWithoutRootNodes("Phone")))
        ' The device is found from the first part of the tree path.
        Assert.Equal("JBPhone", fx.Ui(Function() fx.Form.iphoneFromFullPath("JBPhone/Root Directory").deviceName))
    End Sub

    <Fact>
    Public Sub UnhandledErrorShowsCrashReporterWithTheException()
        Dim shownText As String = Nothing
        Dim answered As Task = ExplorerFixture.Answer(Of TorriVo.CrashReporter)(Sub(d) shownText = String.Join("|", d.Controls.Find("lv_Exception", True).Cast(Of ListView).SelectMany(Function(l) l.Items.Cast(Of ListViewItem)).Select(Function(i) String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))))
        ' A second Form1, not the default instance, created on the UI thread only to call its
        ' handler.
        Dim main As Form1 = fx.Ui(Function() New Form1)
        ' Calls the unhandled-exception handler directly with a made-up error.
        fx.Ui(Sub() main.Application_ThreadException(Nothing, New ThreadExceptionEventArgs(New InvalidOperationException("device went away"))))
        answered.Wait()
        Assert.Contains("device went away", shownText)
        ' The report address is the crashReportURL that the fixture set.
        Assert.Equal(fx.Server.Url.Replace("upgrade.txt", "report"), TorriVo.CrashReporter.BugReportURI)
    End Sub
End Class
