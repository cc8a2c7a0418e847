' Shows the files of connected iOS devices as a folder tree and a file list, and previews,
' renames, deletes and copies them in both directions. The iPhoneImporter raises connect and
' disconnect events that add or remove a device root node. Selecting a node runs updateListView,
' which turns the node's tree path into a device, a bundle ID and a device-side path through
' getPathStringWithoutRootNodes, iphoneFromFullPath and bundleIDFromFullPath. Copying to the PC
' works through a marker file: ListView1_ItemDrag drags a hidden list file ending in FSMExtension,
' the watchers from setupFSMs see where the drop put it, and copyToPCthreadStart copies the listed
' items into that folder. Copies to the device run on a worker thread that raises
' copyToIPhoneFinished, and calls from worker threads reach controls through Invoke.
Imports System.IO
Imports System.Threading
Imports PodPhone2
Imports System.Runtime.InteropServices

Namespace iExplorer
Public Class Form1
#Region " Globals "
    ''' <summary>
    ''' Temp folder shared by the icon placeholders, the drag marker and the preview copies.
    ''' handleFSMHit ignores markers created directly in it, so it must remain the folder that
    ''' ListView1_ItemDrag stages the marker in.
    ''' </summary>
    Private Shared tempDirectory As String = Path.GetTempPath
    ''' <summary>
    ''' Node texts under each device root. The second segment of a tree path is compared with these
    ''' to pick the bundle ID and the depth at which the device path starts.
    ''' </summary>
    Const DeviceFolder_Media As String = "Media"
    Const DeviceFolder_Root As String = "Root Directory"
    Const DeviceFolder_Apps As String = "Apps"
    ''' <summary>
    ''' Raises the connect and disconnect events handled below. It is created in Form1_Shown only
    ''' after the busy-status controller exists.
    ''' </summary>
    Private WithEvents myIPhoneImporter As iPhoneImporter
    Dim imagePreviewDLG As DLG_ImagePreview
    Dim bookmarksDLG As DLG_Bookmarks
    ''' <summary>
    ''' Flipped by the Show Previews label; while False, updatePreviewWithSelected does nothing.
    ''' </summary>
    Public b_previewEnabled As Boolean = True
    ''' <summary>
    ''' Full tree path, with "/" separators, of the folder shown in ListView1. Drops, new folders,
    ''' renames and refreshes all act on it, and clearListView sets it to Nothing.
    ''' </summary>
    Public currentFolderPath As String = ""
    ''' <summary>
    ''' Set in Form1_Shown to the instance being shown.
    ''' </summary>
    Public Shared sharedInstance As Form1
#End Region
#Region " FileTypes "
    ''' <summary>
    ''' Win32 shell calls: SHGetFileInfo fetches the icon for a file's type, and SHChangeNotify
    ''' tells the shell that files changed so its windows refresh.
    ''' </summary>
    Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfo" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Private Declare Function SHChangeNotify Lib "Shell32.dll" Alias "SHChangeNotify" (ByVal wEventID As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer) As Integer
    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_SMALLICON As Integer = &H1
    Private Const SHGFI_LARGEICON As Integer = &H0
    Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Layout that SHGetFileInfo fills. Both strings are marshalled inline at fixed sizes of
    ''' MAX_PATH and 80 characters.
    ''' </summary>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Int32
        Public dwAttributes As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> _
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public szTypeName As String
    End Structure
    ''' <summary>
    ''' Writes a one-byte file so SHGetFileInfo has a real file to look up, then sends
    ''' SHChangeNotify with the SHCNE_ASSOCCHANGED event. Failures are swallowed; the icon lookup
    ''' that follows then fails and falls back to index 1.
    ''' </summary>
    Private Sub createFileIconPlaceHolder(ByVal thisFullPath As String)
        Try
            Dim fakeData(0) As Byte
            fakeData(0) = 1
            File.WriteAllBytes(thisFullPath, fakeData)
            SHChangeNotify(&H8000000, 0, 0, 0)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the ImageList2 index of the small shell icon for a file name's type, caching one
    ''' entry per extension. The name is upper-cased first, so "a.jpg" and "B.JPG" share the key
    ''' ".JPG". A name with no extension, bad characters, a path outside the temp folder or a failed
    ''' icon lookup gets index 1.
    ''' </summary>
    Private Function getTypeIconToImageList2(ByVal filePath As String) As Integer
        filePath = filePath.ToUpper
        Dim fileExt As String = Nothing
        Try
            fileExt = Path.GetExtension(filePath)
        Catch ex As ArgumentException
            Return 1
        End Try
        If fileExt Is Nothing Then Return 1
        If fileExt.Length = 0 Then Return 1
        ' On the first sight of an extension, a placeholder with the same file name is made in the
        ' temp folder, its shell icon is stored under the extension, and the placeholder is
        ' removed.
        If ImageList2.Images.ContainsKey(fileExt) = False Then
            Dim fullPath As String
            Try
                ' Only the file-name part is joined to the temp folder. isPathInsideFolder then
                ' refuses anything that does not resolve to a direct child of that folder; ".."
                ' resolves to its parent and is refused.
                fullPath = Path.GetFullPath(Path.Combine(Path.GetTempPath, Path.GetFileName(filePath)))
                If Not isPathInsideFolder(fullPath, Path.GetTempPath) Then Return 1
            Catch pathEx As Exception
                Return 1
            End Try
            createFileIconPlaceHolder(fullPath)
            Dim iconBitmap As Bitmap
            Dim iconHandle As IntPtr
            Dim fi As New SHFILEINFO()
            ' Filled to the fixed lengths that the marshalling attributes declare.
            fi.szDisplayName = New String(Chr(0), MAX_PATH)
            fi.szTypeName = New String(Chr(0), 80)
            Try
                iconHandle = SHGetFileInfo(fullPath, 0, fi, Marshal.SizeOf(fi), SHGFI_ICON Or SHGFI_SMALLICON)
            Catch shellEx As Exception
                Return 1
            End Try
            ' SHGetFileInfo returns zero on failure when asked for an icon, so nothing is cached
            ' and the default index is returned.
            If iconHandle = 0 Then Return 1
            iconBitmap = Icon.FromHandle(fi.hIcon).ToBitmap
            Me.ImageList2.Images.Add(fileExt, iconBitmap)
            Try
                File.Delete(fullPath)
            Catch fileEx As Exception
                EventLogger.WriteEvent("error deleting icon temp file: " + fileEx.ToString)
            End Try
        End If
        ' The key is the same upper-cased extension used when the icon was added.
        Return Me.ImageList2.Images.IndexOfKey(fileExt)
    End Function
    ''' <summary>
    ''' True only when fullPath resolves to a file directly inside baseFolder, and the prefix test
    ''' ignores case. With base C:\Temp, "C:\Temp\A.JPG" passes. "C:\Temp\sub\A.JPG" fails because a
    ''' separator follows the base. "C:\Temp" itself fails because it is no longer than the base
    ''' with its added separator.
    ''' </summary>
    Private Function isPathInsideFolder(ByVal fullPath As String, ByVal baseFolder As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder)
        ' The trailing separator keeps a sibling such as C:\Temp2 from matching C:\Temp as a
        ' prefix.
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString) Then basePath += Path.DirectorySeparatorChar
        Dim targetPath As String = Path.GetFullPath(fullPath)
        Return targetPath.Length > basePath.Length AndAlso targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) AndAlso targetPath.IndexOf(Path.DirectorySeparatorChar, basePath.Length) = -1
    End Function
#End Region
    ''' <summary>
    ''' One of the two handlers registered in Form1_Load, together with Application_ThreadException:
    ''' this one handles exceptions no thread caught, the other handles exceptions on the UI thread.
    ''' Each shows the crash-report dialog with the exception and then closes this form.
    ''' </summary>
    Public Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim MPX As New TorriVo.CrashReporter(e.ExceptionObject)
        MPX.ShowDialog()
        Me.Close()
    End Sub
    Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Dim MPX As New TorriVo.CrashReporter(e.Exception)
        MPX.ShowDialog()
        Me.Close()
    End Sub
    ''' <summary>
    ''' The report target is set before the handlers are hooked, so a report raised from either
    ''' handler already has it.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        TorriVo.CrashReporter.BugReportURI = My.Settings.crashReportURL
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
    End Sub
    ''' <summary>
    ''' Order matters here. The busy-status controller must exist and hold the status label and
    ''' progress bar before the importer is initialized, because a connect event runs
    ''' addIPhoneRootNode, which adds busy text. The drop watchers are also set up before the
    ''' importer is created.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Form1.sharedInstance = Me
        IPEBusyStatusController.sharedInstance = New IPEBusyStatusController
        Dim MPU As New BriviTor.Updater
        If MPU.shouldCheckForUpdatesOnStart Then
            MPU.checkUrlForUpdate(My.Settings.updateCheckURL)
            If MPU.shouldCloseProgram Then Application.Exit()
        End If
        ' The first-run flag is cleared and saved on each show, after the update check.
        My.Settings.isFirstRun = False
        My.Settings.Save()
        IPEBusyStatusController.sharedInstance.lbl_currentStatus = Me.lbl_currentStatus
        IPEBusyStatusController.sharedInstance.ProgressBar1 = ProgressBar1
        Me.setupFSMs()
        myIPhoneImporter = New iPhoneImporter
        myIPhoneImporter.Initialize(Me)
        If MPShare.shouldDisplayDialog Then
            Dim newMPSdlg As New MPShare
            newMPSdlg.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Importer events may arrive off the UI thread; the methods called here marshal themselves
    ''' through Invoke.
    ''' </summary>
    Private Sub handle_iPhoneConnect(ByRef thisiPhone As iPhone) Handles myIPhoneImporter.iPhoneIsNowConnected
        addIPhoneRootNode(thisiPhone)
    End Sub
    Private Sub handle_iPhoneDisconnect(ByRef thisiPhone As iPhone) Handles myIPhoneImporter.iPhoneIsDisconnected
        safelyRemoveNodeForDevice(thisiPhone)
    End Sub
    ''' <summary>
    ''' Removes the root node whose Tag equals the device, then clears the list. Called from another
    ''' thread, it re-invokes itself on TreeView1's thread through thisDelSub3, whose ByRef
    ''' parameter matches this signature.
    ''' </summary>
    Private Sub safelyRemoveNodeForDevice(ByRef thisiPhone As iPhone)
        If TreeView1.InvokeRequired Then
            TreeView1.Invoke(New thisDelSub3(AddressOf safelyRemoveNodeForDevice), New Object() {thisiPhone})
            Return
        End If
        For Each thisNode As TreeNode In TreeView1.Nodes
            Dim otheriPod As iPhone = thisNode.Tag
            ' Exiting right after the removal keeps the loop from advancing over the changed
            ' collection; only the first matching root is removed.
            If otheriPod.Equals(thisiPhone) Then
                TreeView1.Nodes.Remove(thisNode)
                Exit For
            End If
        Next
        ' Passing Nothing clears ListView1 and adds a blank history entry, so the list never keeps
        ' showing a removed device.
        Me.updateListView(Nothing)
    End Sub
    ''' <summary>
    ''' Fills the capacity label, with used space computed as total minus free. For a total of
    ''' 17179869184 bytes with 4294967296 free, the label reads "12 GB used of 16 GB". Nothing is
    ''' ignored.
    ''' </summary>
    Private Sub refreshIPhoneCapacity(ByRef thisiPhone As iPhone)
        If thisiPhone Is Nothing Then Return
        Dim ipodCapacity As Long = thisiPhone.getTotalDeviceCapacity
        Dim ipodUsed As Long = ipodCapacity - thisiPhone.getFreeDeviceCapacity
        lbl_iPodCapacityText.Text = convertBytesToReadable(ipodUsed.ToString) + " used of " + convertBytesToReadable(ipodCapacity.ToString)
    End Sub
    ''' <summary>
    ''' Adds a top-level node, marshalling to TreeView1's thread when called from another thread.
    ''' </summary>
    Private Sub safelyAddNodeToTreeView1(ByVal thisNode As TreeNode)
        If Me.TreeView1.InvokeRequired Then
            TreeView1.Invoke(New thisDelSub1(AddressOf safelyAddNodeToTreeView1), New Object() {thisNode})
            Return
        End If
        Me.TreeView1.Nodes.Add(thisNode)
    End Sub
    ''' <summary>
    ''' Builds the first-level node for the device's file area. On an AFC2 device the node is
    ''' labelled DeviceFolder_Root, otherwise DeviceFolder_Media, and bundleIDFromFullPath later
    ''' reads that label from the tree path to choose com.apple.afc2 or com.apple.afc. Its Name is
    ''' DeviceFolder_Media in both cases. Errors show a message and return Nothing.
    ''' </summary>
    Private Function getMediaNodeForDevice(ByRef thisiPhone As iPhone) As TreeNode
        Dim returnNode As TreeNode = Nothing
        Try
            EventLogger.WriteEvent("thisiPhone is using AFC2 = " + thisiPhone.IsUsingAFC2.ToString)
            Dim thisMediaFolderBundle As String
            If thisiPhone.IsUsingAFC2 Then
                returnNode = New TreeNode(Form1.DeviceFolder_Root, 2, 2)
                thisMediaFolderBundle = "com.apple.afc2"
                If thisiPhone.Exists("/", thisMediaFolderBundle) = False Then thisMediaFolderBundle = "com.apple.afc"
            Else
                returnNode = New TreeNode(Form1.DeviceFolder_Media, 2, 2)
                thisMediaFolderBundle = "com.apple.afc"
            End If
            returnNode.Name = Form1.DeviceFolder_Media
        Catch ex As Exception
            MsgBox("Error loading Media folder.  Error code = " + ex.ToString)
        End Try
        Return returnNode
    End Function
    ''' <summary>
    ''' Builds the Apps node with one child per key of the device's AppBundles dictionary; each
    ''' child's Tag holds that key's value. An entry that fails to add is skipped and logged. Any
    ''' other failure shows a message and returns what was built so far.
    ''' </summary>
    Private Function getAppNodeForDevice(ByRef thisiPhone As iPhone) As TreeNode
        Dim returnNode As TreeNode = Nothing
        Try
            returnNode = New TreeNode(Form1.DeviceFolder_Apps, 3, 3)
            returnNode.Name = Form1.DeviceFolder_Apps
            EventLogger.WriteEvent("Getting Available App Bundles")
            Dim avaliableAppBundles As Dictionary(Of String, Object) = thisiPhone.AppBundles
            EventLogger.WriteEvent("Successfully loaded App Bundles")
            If avaliableAppBundles IsNot Nothing Then
                For Each thisBundleFolderName As String In avaliableAppBundles.Keys
                    Try
                        Dim thisAppNode As New TreeNode(thisBundleFolderName, 0, 0)
                        thisAppNode.Tag = avaliableAppBundles(thisBundleFolderName)
                        returnNode.Nodes.Add(thisAppNode)
                    Catch addEx As Exception
                        System.Console.WriteLine("couldn't load app directory: " + addEx.ToString)
                    End Try
                Next
            End If
        Catch newex As Exception
            MsgBox("Error loading App nodes: " + newex.ToString)
        End Try
        Return returnNode
    End Function
    ''' <summary>
    ''' Adds a device's root node, whose Tag is the iPhone object that iphoneFromNode reads back.
    ''' Under it go the Media or Root Directory node, prefilled two levels deep, and the Apps node.
    ''' Runs on the UI thread, re-invoking itself when called elsewhere, and shows busy text for the
    ''' whole load.
    ''' </summary>
    Private Sub addIPhoneRootNode(ByRef thisiPhone As iPhone)
        If Me.InvokeRequired Then
            Me.Invoke(New thisDelSub3(AddressOf addIPhoneRootNode), New Object() {thisiPhone})
            Exit Sub
        End If
        EventLogger.WriteEvent("Adding iPhone as root node.")
        Dim thisBusyStatusTextDirs As String = "Loading directories..."
        IPEBusyStatusController.sharedInstance.addBusyText(thisBusyStatusTextDirs)
        EventLogger.WriteEvent("Getting device name")
        Dim thisRoot As New TreeNode(thisiPhone.deviceName, 0, 0)
        EventLogger.WriteEvent("Device name = " + thisiPhone.deviceName)
        thisRoot.Tag = thisiPhone
        ' The root goes into the tree before any child's FullPath is read, because
        ' TreeNode.FullPath throws for a node that is not in a TreeView.
        Me.TreeView1.Nodes.Add(thisRoot)
        Dim newAppNode As TreeNode = getAppNodeForDevice(thisiPhone)
        Dim mediaNode As TreeNode = Me.getMediaNodeForDevice(thisiPhone)
        If mediaNode IsNot Nothing Then
            ' Added before mediaNode.FullPath is used below, for the same reason.
            thisRoot.Nodes.Add(mediaNode)
            Try
                EventLogger.WriteEvent("Getting directories from root")
                Dim rootFolderNodes As String() = thisiPhone.GetDirectories("/", My.Settings.showHiddenFiles)
                EventLogger.WriteEvent("Getting Sub Directories")
                For Each thisDir As String In rootFolderNodes
                    ' With maxLevel 2 and level 0, each top folder is read with its direct
                    ' subfolders only. For "DCIM" under "iPhone/Media", the device path "DCIM" is
                    ' listed, and its children get no children of their own. Deeper levels are
                    ' loaded by updateListView when a node is selected.
                    mediaNode.Nodes.Add(getNodeWithChildren(thisDir, mediaNode.FullPath, 2, 0, thisiPhone, Nothing))
                Next
            Catch ex As Exception
                System.Console.WriteLine(ex.ToString)
                MsgBox(ex.ToString)
            End Try
        End If
        ' The Apps node is built before the media node but added after it, so the device root
        ' lists the file area first.
        If newAppNode IsNot Nothing Then
            thisRoot.Nodes.Add(newAppNode)
            newAppNode.Expand()
        End If
        thisRoot.Expand()
        mediaNode.Expand()
        IPEBusyStatusController.sharedInstance.removeBusyText(thisBusyStatusTextDirs)
    End Sub
    ''Creates a tree node with all child nodes down to maxLevel
    Private Function getNodeWithChildren(ByVal thisNodeStr As String, ByRef parentNodePath As String, ByVal maxLevel As Integer, ByVal currentLevel As Integer, ByRef thisiPhone As iPhone, ByVal bundle As String) As TreeNode
        ' Recursion continues only while currentLevel + 1 is below maxLevel: at level 0 with
        ' maxLevel 2 this node gets one level of children, and those children get none. Each
        ' child's device path is the stripped path of this node plus the child's name.
        Dim workingNode As New TreeNode(thisNodeStr, 1, 1)
        If currentLevel + 1 < maxLevel Then
            Dim newPath As String = getPathStringWithoutRootNodes(parentNodePath + "/" + workingNode.Text)
            Dim newDirs() As String = thisiPhone.GetDirectories(newPath, bundle, My.Settings.showHiddenFiles)
            For i As Integer = 0 To newDirs.Length - 1
                workingNode.Nodes.Add(getNodeWithChildren(newDirs(i), newPath, maxLevel, currentLevel + 1, thisiPhone, bundle))
            Next
        End If
        Return workingNode
    End Function
    ''' <summary>
    ''' Turns a tree path into the device-side path by dropping the device name, the Media or Root
    ''' Directory segment, and under Apps also the app folder. "iPhone/Media/DCIM/100APPLE" gives
    ''' "DCIM/100APPLE", "iPhone/Apps/MyApp/Documents" gives "Documents", "iPhone/Media" gives "/",
    ''' and a one-segment path gives Nothing.
    ''' </summary>
    Function getPathStringWithoutRootNodes(ByVal thisNodeStr As String) As String
        If thisNodeStr Is Nothing Then Return Nothing
        Dim nodeParts As String() = thisNodeStr.Trim("/").Split("/")
        Dim returnPath As String = Nothing
        ' Two leading segments (device and area) are skipped; under Apps the app folder is skipped
        ' as a third.
        Dim depthOfFirstVisibleNode As Integer = 2
        If nodeParts.Length < 1 Then Return Nothing
        If nodeParts.Length = 1 Then Return Nothing
        If nodeParts(1) = DeviceFolder_Apps Then
            depthOfFirstVisibleNode = 3
        End If
        returnPath = "/"
        For i As Integer = depthOfFirstVisibleNode To nodeParts.Length - 1
            returnPath = returnPath + nodeParts(i)
            returnPath += "/"
        Next
        ' When the input has no trailing slash, Trim removes both the leading and the trailing
        ' slash. The bare "/" of an area root is kept as is.
        If thisNodeStr.EndsWith("/") = False And returnPath.Length > 1 Then
            returnPath = returnPath.Trim("/")
        End If
        Return returnPath
    End Function
    ''' <summary>
    ''' Finds the connected device whose name equals the first path segment. When none matches but
    ''' exactly one device is connected, that device is returned anyway; with several devices the
    ''' result is Nothing.
    ''' </summary>
    Function iphoneFromFullPath(ByVal thisNodeStr As String) As iPhone
        If thisNodeStr Is Nothing Then Return Nothing
        Dim nodeParts As String() = thisNodeStr.Trim("/").Split("/")
        If nodeParts.Length < 1 Then Return Nothing
        For Each thisPhone As iPhone In iPhoneImporter.connectedDevices
            If thisPhone.deviceName = nodeParts(0) Then Return thisPhone
        Next
        If iPhoneImporter.connectedDevices.Count = 1 Then
            Return iPhoneImporter.connectedDevices(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Picks the bundle ID from the second path segment. Media gives com.apple.afc and Root
    ''' Directory gives com.apple.afc2. Under Apps, the third segment (the app folder name) is the
    ''' bundle, or "APPS_DIR" for the Apps node itself. Any other path, or one with fewer than two
    ''' segments, gives Nothing.
    ''' </summary>
    Function bundleIDFromFullPath(ByVal thisNodeStr As String) As String
        If thisNodeStr Is Nothing Then Return Nothing
        Dim nodeParts As String() = thisNodeStr.Trim("/").Split("/")
        If nodeParts.Length < 2 Then Return Nothing
        If nodeParts(1) = Form1.DeviceFolder_Media Then
            Return "com.apple.afc"
        ElseIf nodeParts(1) = Form1.DeviceFolder_Root Then
            Return "com.apple.afc2"
        ElseIf nodeParts(1) = Form1.DeviceFolder_Apps Then
            If nodeParts.Length < 3 Then Return "APPS_DIR"
            Dim thisiPhone As iPhone = iphoneFromFullPath(thisNodeStr)
            Dim thisAppBundles As Dictionary(Of String, Object) = thisiPhone.AppBundles
            Return nodeParts(2)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists the selected node first. When the selection came from gotoFolderPath
    ''' (b_pathSelectedFromPathCbx), the handler stops there and previouslySelectedTreeNode is left
    ''' unchanged. Otherwise the capacity label is refreshed on the first selection, or when the
    ''' selection moved to another device.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        If e IsNot Nothing Then updateListView(e.Node)
        If b_pathSelectedFromPathCbx Then Exit Sub
        If e.Node Is Nothing Then
            lbl_iPodCapacityText.Text = "Please connect a device."
            Exit Sub
        End If
        If e.Node.TreeView Is Nothing Then Exit Sub
        Dim thisiPhone As iPhone = iphoneFromFullPath(e.Node.FullPath)
        If thisiPhone IsNot Nothing Then
            If previouslySelectedTreeNode IsNot Nothing Then
                ' A previous node that has since left the tree, so that its TreeView is Nothing,
                ' causes no refresh.
                If previouslySelectedTreeNode.TreeView IsNot Nothing Then
                    If thisiPhone.Equals(iphoneFromFullPath(previouslySelectedTreeNode.FullPath)) = False Then
                        refreshIPhoneCapacity(thisiPhone)
                    End If
                End If
            Else
                refreshIPhoneCapacity(thisiPhone)
            End If
        End If
        previouslySelectedTreeNode = e.Node
    End Sub
    ''' <summary>
    ''' Formats a byte count with at most one decimal, dividing by 1024 up to three times. 1536
    ''' gives "1.5 KB". Exactly 1024 stays "1024 B" because each test is strictly greater. Anything
    ''' past 1024 MB is shown in GB however large, and zero or negative gives "0 B".
    ''' </summary>
    Private Function convertBytesToReadable(ByVal sizeInBytes As Long) As String
        If sizeInBytes <= 0 Then Return "0 B"
        Dim sizeReadable As Double = sizeInBytes
        If (sizeReadable > 1024) Then
            sizeReadable = sizeReadable / 1024
        Else
            Return sizeReadable.ToString("#.#") + " B"
        End If
        If (sizeReadable > 1024) Then
            sizeReadable = sizeReadable / 1024
        Else
            Return sizeReadable.ToString("#.#") + " KB"
        End If
        If (sizeReadable > 1024) Then
            sizeReadable = sizeReadable / 1024
            Return sizeReadable.ToString("#.#") + " GB"
        End If
        Return sizeReadable.ToString("#.#") + " MB"
    End Function
    Private Function getItemSize(ByVal thisItemPath As String, ByRef thisiPhone As iPhone, ByVal bundle As String) As ULong
        Return thisiPhone.FileSize(thisItemPath, bundle)
    End Function
    Public Function getItemDate(ByVal thisItemPath As String, ByRef thisiPhone As iPhone, ByVal bundle As String) As Date
        'Returns the date/time the specified item was last modified.
        Dim unixDate As ULong = thisiPhone.DateAsInt(thisItemPath, bundle)
        ' The device value counts nanoseconds from the Unix epoch; "/" yields a Double, so
        ' dividing by 10^9 keeps fractions: 1500000000 becomes 1.5 seconds after the base. Zero
        ' returns Nothing, Date's default, which lvItemWithFilename checks for.
        If unixDate = Nothing Then Return Nothing
        Dim LocalDate As Date = New Date(1970, 1, 1, 0, 0, 0, 0)
        Return LocalDate.AddSeconds(unixDate / 1000000000)
    End Function
    ''' <summary>
    ''' Empties the list and pushes a blank history entry. b_updatingListView is raised around the
    ''' selection change so that cbx_path_SelectedIndexChanged does not navigate to the blank entry.
    ''' </summary>
    Private Sub clearListView()
        currentFolderPath = Nothing
        Me.ListView1.Items.Clear()
        cbx_path.Items.Add("")
        b_updatingListView = True
        cbx_path.SelectedIndex = cbx_path.Items.Count - 1
        b_updatingListView = False
    End Sub
    ''' <summary>
    ''' Builds one file row: the name with its type icon, the upper-case extension without the dot,
    ''' the readable size, the modified date text, then two hidden sort keys that
    ''' ListView1_ColumnClick sorts on in place of the size and date columns. Size and date are
    ''' fetched from the device for each file.
    ''' </summary>
    Private Function lvItemWithFilename(ByVal filename As String, ByVal folderPath As String, ByRef thisiPhone As iPhone, ByVal thisBundleID As String, ByRef thisNode As TreeNode)
        Dim thisItem As New ListViewItem(filename, getTypeIconToImageList2(filename))
        '------ Tag holds the full file path to this file, used to copy it from the iPhone when it's dragged off app
        thisItem.Tag = thisNode.FullPath.Replace("\", "/") + "/" + filename
        Dim fileExt As String
        Try
            fileExt = Path.GetExtension(filename).ToUpper.Trim(".")
        Catch ex As Exception
            fileExt = ""
        End Try
        thisItem.SubItems.Add(fileExt)
        ' folderPath is the device-side path, whereas the Tag above uses the tree path.
        Dim fileSize As ULong = getItemSize(folderPath + "/" + filename, thisiPhone, thisBundleID)
        Dim fileDate As Date = getItemDate(folderPath + "/" + filename, thisiPhone, thisBundleID)
        thisItem.SubItems.Add(convertBytesToReadable(fileSize))
        If fileDate <> Nothing Then
            thisItem.SubItems.Add(fileDate.ToShortDateString + " " + fileDate.ToShortTimeString)
            ' Zero padding to 20 digits (the most a size or a date's ticks has) lets a text compare
            ' order sizes and dates numerically; 1536 becomes "00000000000000001536".
            thisItem.SubItems.Add(Microsoft.VisualBasic.Right("00000000000000000000" & fileSize.ToString, 20))
            thisItem.SubItems.Add(Microsoft.VisualBasic.Right("00000000000000000000" & fileDate.Ticks.ToString, 20))
        Else
            thisItem.SubItems.Add("")
            thisItem.SubItems.Add(Microsoft.VisualBasic.Right("00000000000000000000" & fileSize.ToString, 20))
            ' With no date the sort key is all zeros, so undated files sort before dated ones in
            ' ascending order.
            thisItem.SubItems.Add(Microsoft.VisualBasic.Right("00000000000000000000", 20))
        End If
        Return thisItem
    End Function
    ''' <summary>
    ''' Set while navigation comes from history, refresh or gotoFolderPath. updateListView then adds
    ''' no history entry, and TreeView1_AfterSelect skips the capacity refresh.
    ''' </summary>
    Private b_pathSelectedFromPathCbx As Boolean = False
    ''' <summary>
    ''' Last node handled by TreeView1_AfterSelect, used to tell whether the selected device
    ''' changed.
    ''' </summary>
    Private previouslySelectedTreeNode As TreeNode
    ''' <summary>
    ''' Raised while code itself moves cbx_path's selection, so cbx_path_SelectedIndexChanged does
    ''' not navigate.
    ''' </summary>
    Private b_updatingListView As Boolean = False
    Private b_hasShownAppsFolderMessage As Boolean = False
    ''' <summary>
    ''' Shows the folder for a tree node. It resolves the device, bundle and device path from
    ''' FullPath, checks that the folder exists, records history, then lists subfolders and files
    ''' and rebuilds the node's children one level deep. Nothing clears the list; a device root,
    ''' which has fewer than two path segments, or an unresolved device is ignored.
    ''' </summary>
    Private Sub updateListView(ByRef thisNode As TreeNode)
        If thisNode Is Nothing Then
            clearListView()
            Exit Sub
        End If
        If thisNode.FullPath Is Nothing Then Exit Sub
        Dim folderPath As String = getPathStringWithoutRootNodes(thisNode.FullPath)
        Dim thisiPhone As iPhone = iphoneFromFullPath(thisNode.FullPath)
        If thisiPhone Is Nothing Then Exit Sub
        Dim thisBundleID As String = bundleIDFromFullPath(thisNode.FullPath)
        Dim pathSplit As System.Array = thisNode.FullPath.Split("/")
        If pathSplit.Length < 2 Then Exit Sub
        If b_hasShownAppsFolderMessage = False Then
            If pathSplit(1) = Form1.DeviceFolder_Apps Then b_hasShownAppsFolderMessage = True
        End If
        If thisNode Is Nothing Then
            cbx_path.Items.Add("")
            cbx_path.SelectedIndex = cbx_path.Items.Count - 1
            Exit Sub
        End If
        ' A missing folder under an app bundle gets the app-directory-limit message, while one
        ' under Media or Root Directory gets a plain not-found message. Either way the list is
        ' left as it was.
        If thisiPhone.Exists(folderPath, thisBundleID) = False Then
            If thisBundleID <> "com.apple.afc" And thisBundleID <> "com.apple.afc2" Then
                MsgBox("This iOS device appears to have reached its limit of connecting to 5 app directories for this session.  Please reconnect the device or restart iExplorer to access this directory.", MsgBoxStyle.Exclamation, "App Directory Limit Reached.")
                Exit Sub
            End If
            MsgBox("File or directory not found.")
            Exit Sub
        Else
            ' History gets the path only for user-driven selections, and the guarded selection
            ' change does not navigate a second time.
            If b_pathSelectedFromPathCbx = False Then
                cbx_path.Items.Add(thisNode.FullPath)
                b_updatingListView = True
                cbx_path.SelectedIndex = cbx_path.Items.Count - 1
                b_updatingListView = False
            End If
        End If
        Dim foundDirs As String() = Nothing
        Try
            foundDirs = thisiPhone.GetDirectories(folderPath, thisBundleID, My.Settings.showHiddenFiles)
        Catch ex As Exception
            MsgBox("This iOS device appears to have reached its limit of connecting to 5 app directories for this session.  Please reconnect the device or restart iExplorer to access this directory.", MsgBoxStyle.Exclamation, "App Directory Limit Reached.")
            Exit Sub
        End Try
        ' From here on the old listing is replaced. The path is stored with backslashes turned
        ' into "/", the separator every path helper here splits on.
        currentFolderPath = thisNode.FullPath.Replace("\", "/")
        ListView1.Items.Clear()
        ' The node's children are rebuilt from this listing one level deep, dropping any
        ' grandchildren loaded earlier.
        thisNode.Nodes.Clear()
        Try
            For Each newDir As String In foundDirs
                ' Image index 0 marks a folder, and ListView1_ItemActivate relies on it to
                ' navigate instead of previewing. The Tag is the folder's full tree path.
                Dim newItem As New ListViewItem(newDir, 0)
                newItem.Tag = thisNode.FullPath.Replace("\", "/") + "/" + newDir
                ListView1.Items.Add(newItem)
                Dim newNode As New TreeNode(newDir, 1, 1)
                If newNode IsNot Nothing Then
                    thisNode.Nodes.Add(newNode)
                End If
            Next
        Catch ex As Exception
            MsgBox("This iOS device appears to have reached its limit of connecting to 5 app directories for this session.  Please reconnect the device or restart iExplorer to access this directory.", MsgBoxStyle.Exclamation, "App Directory Limit Reached.")
            Exit Sub
        End Try
        Dim foundFiles As String() = thisiPhone.GetFiles(folderPath, thisBundleID, My.Settings.showHiddenFiles)
        For Each newFile As String In foundFiles
            Dim newItem As ListViewItem = lvItemWithFilename(newFile, folderPath, thisiPhone, thisBundleID, thisNode)
            ListView1.Items.Add(newItem)
        Next
        ListView1.Refresh()
    End Sub
    ''' <summary>
    ''' On Enter or double-click, a folder row navigates to its Tag path. Any other row closes the
    ''' old preview dialog and opens a new one showing the item.
    ''' </summary>
    Private Sub ListView1_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.ItemActivate
        If ListView1.SelectedItems Is Nothing Then Exit Sub
        If ListView1.SelectedItems.Count = 0 Then Exit Sub
        Try
            If ListView1.SelectedItems(0).ImageIndex = 0 Then
                gotoFolderPath(ListView1.SelectedItems(0).Tag)
            Else
                If imagePreviewDLG IsNot Nothing Then
                    Try
                        imagePreviewDLG.Close()
                    Catch ex As Exception
                    End Try
                End If
                imagePreviewDLG = New DLG_ImagePreview
                imagePreviewDLG.Show()
                If ListView1.SelectedItems.Count > 0 Then
                    imagePreviewDLG.updatePreview(ListView1.SelectedItems(0).Tag)
                End If
            End If
        Catch ex As Exception
            MsgBox("Unable to load preview of item.  Error Code = " + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Expanding a node selects it, which lists it through TreeView1_AfterSelect, except while
    ''' gotoFolderPath holds b_doNotExpandNodeUponSelection during its own selection.
    ''' </summary>
    Private Sub TreeView1_AfterExpand(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand
        If Not b_doNotExpandNodeUponSelection Then
            TreeView1.SelectedNode = e.Node
        End If
    End Sub
    ''' <summary>
    ''' Walks up to the root and returns its Tag, the iPhone stored by addIPhoneRootNode. Because tn
    ''' is ByRef, the caller's variable is left pointing at the root.
    ''' </summary>
    Function iphoneFromNode(ByRef tn As TreeNode) As iPhone
        If tn Is Nothing Then Return Nothing
        While tn.Parent IsNot Nothing
            tn = tn.Parent
        End While
        Return tn.Tag
    End Function
    ''' <summary>
    ''' Returns the device of the selected tree node, read on TreeView1's thread; callers on worker
    ''' threads get the result through Invoke.
    ''' </summary>
    Function currentlySelectedIPhone() As iPhone
        If Me.TreeView1.InvokeRequired Then Return DirectCast(Me.TreeView1.Invoke(New thisDelFunc(AddressOf currentlySelectedIPhone)), iPhone)
        Dim selectedNode As TreeNode = Me.TreeView1.SelectedNode
        Return iphoneFromNode(selectedNode)
    End Function
#Region " Copy to PC in Background "
    ''' <summary>
    ''' Path of the latest marker the watchers saw outside the temp folder. handleFSMHit writes it
    ''' and the copy thread reads it, both under SyncLock Me.
    ''' </summary>
    Private targetFileForTransferFromIPhoneToPC As String
    ''' <summary>
    ''' Extension of the drag marker; the watchers match "*." followed by this.
    ''' </summary>
    Public Const FSMExtension As String = "ipe_tempfile"
    ''' <summary>
    ''' Grown one element at a time by addToArray, and Nothing until the first watcher is added.
    ''' </summary>
    Public FSMonitors() As FileSystemWatcher
    ''' <summary>
    ''' Reads the marker's lines, which are the full tree paths written by ListView1_ItemDrag, then
    ''' deletes the marker and notifies the shell. An unreadable marker gives an empty list but is
    ''' still deleted.
    ''' </summary>
    Private Function getFilesListForTransferToPC() As List(Of String)
        Dim result As New List(Of String)
        If targetFileForTransferFromIPhoneToPC IsNot Nothing Then
            Try
                Dim theStream As New StreamReader(targetFileForTransferFromIPhoneToPC)
                If theStream IsNot Nothing Then
                    Dim thisLine As String = theStream.ReadLine()
                    Do While thisLine IsNot Nothing
                        result.Add(thisLine)
                        thisLine = theStream.ReadLine
                    Loop
                    theStream.Close()
                End If
            Catch fileex As Exception
            End Try
        End If
        Try
            System.IO.File.Delete(targetFileForTransferFromIPhoneToPC)
        Catch deleteEx As Exception
            System.Console.WriteLine(deleteEx.ToString)
        End Try
        Try
            SHChangeNotify(&H8000000, 0, 0, 0)
        Catch chgex As Exception
            System.Console.WriteLine(chgex.ToString)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Copy thread started by handleFSMHit. For each listed path it resolves the device, bundle and
    ''' device path, and skips paths with no device or that no longer exist. Each item is copied
    ''' into the marker's folder, named by Utils.getInternationalFileName and passed through
    ''' Utils.incrementPathIfItExists. The lock serializes overlapping drops; a failed copy shows a
    ''' message and the loop goes on.
    ''' </summary>
    Private Sub copyToPCthreadStart()
        If targetFileForTransferFromIPhoneToPC Is Nothing Then Exit Sub
        SyncLock Me
            Dim filesToTransfer As List(Of String) = getFilesListForTransferToPC()
            If filesToTransfer.Count > 0 Then
                For Each filePath As String In filesToTransfer
                    Dim rootiPhoneDirectory As String = getPathStringWithoutRootNodes(filePath)
                    Dim thisiPhone As iPhone = iphoneFromFullPath(filePath)
                    If thisiPhone Is Nothing Then
                    Else
                        Dim thisBundle As String = bundleIDFromFullPath(filePath)
                        ' The destination is the folder where the dropped marker landed.
                        Dim filePCDir As String = System.IO.Path.GetDirectoryName(targetFileForTransferFromIPhoneToPC)
                        If Not thisiPhone.Exists(rootiPhoneDirectory, thisBundle) Then Continue For
                        Dim fileName As String = Utils.getInternationalFileName(filePath)
                        Dim filePCPath As String = System.IO.Path.Combine(filePCDir, fileName)
                        filePCPath = Utils.incrementPathIfItExists(filePCPath)
                        Try
                            iPhoneImporter.copyFromPhone(rootiPhoneDirectory, filePCPath, thisiPhone, thisBundle)
                        Catch ex As Exception
                            MsgBox("Source file on iPhone may be corrupt and could not be transferred.")
                        End Try
                        Try
                            SHChangeNotify(&H8000000, 0, 0, 0)
                        Catch chgex As Exception
                            System.Console.WriteLine(chgex.ToString)
                        End Try
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Callable from any thread; the handler below moves to the UI thread before showing the
    ''' dialog.
    ''' </summary>
    Public Sub displayCopyErrFromAnyThread()
        RaiseEvent showCopyError()
    End Sub
    Private Event showCopyError()
    Private Sub showEventHandle() Handles Me.showCopyError
        If Me.InvokeRequired Then
            Me.Invoke(New thisDelSub(AddressOf showEventHandle))
            Exit Sub
        End If
        DLG_CopyFromPhoneFailed2.Show()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Drags files off the device. Instead of the files, a hidden list of the selected Tags, named
    ''' listOfFilesToCopy with FSMExtension, is offered as a FileDrop. Wherever the drop target
    ''' creates it, the watchers catch it and copyToPCthreadStart copies the listed items next to
    ''' it.
    ''' </summary>
    Private Sub ListView1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles ListView1.ItemDrag
        If cbx_path.SelectedItem Is Nothing Then
            MsgBox("Unidentified path error.  Files could not be coppied.")
            Exit Sub
        End If
        ' Path.GetTempFileName creates the empty file and returns a rooted path, so Combine yields
        ' that path unchanged.
        Dim actualTempDir As String = Path.Combine(tempDirectory, Path.GetTempFileName)
        ' The marker is staged in the temp folder itself, which handleFSMHit ignores, so only the
        ' dropped copy starts a transfer.
        Dim dragFilePath As String = Utils.incrementPathIfItExists(Path.Combine(tempDirectory, "listOfFilesToCopy." + FSMExtension))
        Dim d As System.Windows.Forms.DragDropEffects
        SyncLock Me
            Dim objWriter As StreamWriter = Nothing
            Dim er As String = Nothing
            Try
                objWriter = File.CreateText(actualTempDir)
            Catch ex As Exception
                er = ex.ToString
            End Try
            If (er IsNot Nothing) Or (objWriter Is Nothing) Then
                If er Is Nothing Then er = "Unknown Error."
                MsgBox("Unable to copy files.  Error code = " + er)
                Exit Sub
            End If
            For Each lvItem As ListViewItem In Me.ListView1.SelectedItems
                Dim dirItemPath As String = lvItem.Tag
                objWriter.WriteLine(dirItemPath)
            Next
            objWriter.Close()
        End SyncLock
        ' The list is hidden and moved to the marker name only after it has been fully written and
        ' closed.
        System.IO.File.SetAttributes(actualTempDir, IO.FileAttributes.Hidden)
        File.Move(actualTempDir, dragFilePath)
        Dim dataObject As New DataObject(DataFormats.FileDrop, New String() {dragFilePath})
        ' Drops onto the list are refused during the drag, so releasing over the list itself does
        ' not run ListView1_DragDrop with the marker.
        Me.ListView1.AllowDrop = False
        System.Console.WriteLine("dragging " + dragFilePath)
        ' DoDragDrop blocks until the drag ends; the copy itself happens later on a thread started
        ' from a watcher event.
        d = Me.ListView1.DoDragDrop(dataObject, DragDropEffects.Copy Or DragDropEffects.Move)
        System.Console.WriteLine("done dragging " + dragFilePath)
        Me.ListView1.AllowDrop = True
    End Sub
#End Region
    ''' <summary>
    ''' Watches every fixed, ready drive, subfolders included, for files ending in FSMExtension, so
    ''' a marker dropped anywhere on a local disk is noticed. The watchers are kept in FSMonitors so
    ''' they stay reachable for the life of the form. A drive that fails to set up is logged, and
    ''' the home and temp folders are watched in its place.
    ''' </summary>
    Sub setupFSMs()
        Dim allDrives As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives()
        ' GetDrives returns its drives as an array; isArraySafe skips the loop when it is Nothing
        ' or empty, leaving no watchers.
        If Me.isArraySafe(allDrives) Then
            For currIndex As Integer = 0 To allDrives.Length - 1
                If allDrives(currIndex).DriveType = IO.DriveType.Fixed Then
                    If allDrives(currIndex).IsReady Then
                        Try
                            Dim rootDirectory As String = allDrives(currIndex).RootDirectory.FullName
                            If Directory.Exists(rootDirectory) Then
                                Dim thisFSM As New FileSystemWatcher(rootDirectory, "*." + FSMExtension)
                                AddHandler thisFSM.Created, AddressOf handleFSMHit
                                thisFSM.IncludeSubdirectories = True
                                thisFSM.EnableRaisingEvents = True
                                addToArray(FSMonitors, thisFSM)
                            End If
                        Catch setupEx As Exception
                            System.Console.WriteLine(setupEx.ToString)
                            ' A drive root that can't be watched whole (under Mono "/" holds /proc) leaves
                            ' the home and temp folders watched, so drops there are still seen.
                            For Each fallbackFolder As String In {Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), tempDirectory}
                                Try
                                    Dim fallbackFSM As New FileSystemWatcher(fallbackFolder, "*." + FSMExtension)
                                    AddHandler fallbackFSM.Created, AddressOf handleFSMHit
                                    fallbackFSM.IncludeSubdirectories = True
                                    fallbackFSM.EnableRaisingEvents = True
                                    addToArray(FSMonitors, fallbackFSM)
                                Catch fallbackEx As Exception
                                    System.Console.WriteLine(fallbackEx.ToString)
                                End Try
                            Next
                        End Try
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs on a watcher thread. A marker created in the temp directory is the staging copy from
    ''' ListView1_ItemDrag and is ignored. Any other creation is a drop target: its path is stored
    ''' under the lock and the copy runs on a new thread. The compare is case-sensitive after
    ''' trimming path separators.
    ''' </summary>
    Private Sub handleFSMHit(sender As Object, e As System.IO.FileSystemEventArgs)
        If e.ChangeType = WatcherChangeTypes.Created Then
            Dim directoryPath As String = Path.GetDirectoryName(e.FullPath)
            ' For example, a marker created as C:\Drop\listOfFilesToCopy.ipe_tempfile has
            ' directory C:\Drop, which differs from the temp folder, so a copy thread starts. The
            ' staging file inside the temp folder matches and is skipped.
            If String.Compare(directoryPath.Trim(Path.DirectorySeparatorChar), Form1.tempDirectory.Trim(Path.DirectorySeparatorChar)) = 0 Then
            Else
                Dim thisThread1 As Thread
                SyncLock Me
                    targetFileForTransferFromIPhoneToPC = e.FullPath
                End SyncLock
                ' Each hit gets its own thread, and copyToPCthreadStart uses whichever path is
                ' stored when it takes the lock.
                thisThread1 = New Thread(AddressOf copyToPCthreadStart)
                thisThread1.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Grows the array by one and stores Item last; Nothing becomes a one-element array. ReDim
    ''' Preserve copies every element, so n calls copy about n²/2 elements in total.
    ''' </summary>
    Sub addToArray(Of T)(ByRef Arr As T(), ByRef Item As T)
        If Arr Is Nothing Then
            ReDim Arr(0)
        Else
            ReDim Preserve Arr(Arr.Length)
        End If
        Arr(Arr.Length - 1) = Item
    End Sub
    ''' <summary>
    ''' False for Nothing or an empty array.
    ''' </summary>
    Function isArraySafe(ByRef Arr As System.Array) As Boolean
        If Arr Is Nothing Then Return False
        If Arr.Length < 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Converts the text with getBytesFromRealString. An empty string gives no byte array, so the
    ''' write then ends in the "Unable to write file." exception.
    ''' </summary>
    Sub writeFile(ByVal Path As String, ByRef Data As String, Optional ByVal Overwrite As Boolean = True)
        writeFile(Path, getBytesFromRealString(Data), Overwrite)
    End Sub
    Sub writeFile(ByVal Path As String, ByRef Data() As Byte, Optional ByVal Overwrite As Boolean = True)
        ''If Overwrite = False and the file already exists, this function will immediately error out.  If there are any errors, it will throw an error.
        If Overwrite = False And System.IO.File.Exists(Path) Then Throw New Exception("File already exists and Overwrite is set to false.")
        ' Any existing file is deleted first so that CreateNew can make a fresh one. Every
        ' failure, including a file that cannot be deleted, becomes the generic exception without
        ' the original error.
        Try
            If System.IO.File.Exists(Path) Then
                System.IO.File.Delete(Path)
            End If
            Dim fs As New IO.FileStream(Path, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
            fs.Write(Data, 0, Data.Length)
            fs.Close()
        Catch ex As Exception
            Throw New Exception("Unable to write file.")
        End Try
    End Sub
    Function getPathOnly(ByVal FullPath As String) As String
        Return Path.GetDirectoryName(FullPath)
    End Function
    ''' <summary>
    ''' Returns a value from Min up to but not including Max: the first eight random bytes as a
    ''' ULong, taken mod the range width. With Min 5 and Max 10 the width is 5, so the remainder is
    ''' 0 to 4 and the result 5 to 9. The width is computed in Long so a full Integer range cannot
    ''' overflow. When Max is not above Min, System.Random returns Min for equal bounds and throws
    ''' when Max is lower.
    ''' </summary>
    Function getTrueRandom(ByVal Min As Integer, ByVal Max As Integer)
        Dim rng As New Security.Cryptography.RNGCryptoServiceProvider()
        Dim randomBytes(2047) As Byte
        rng.GetBytes(randomBytes)
        If Max <= Min Then Return New Random().Next(Min, Max)
        Dim randomValue As ULong = BitConverter.ToUInt64(randomBytes, 0)
        Return CInt(Min + CLng(randomValue Mod CULng(CLng(Max) - Min)))
    End Function
    ''' <summary>
    ''' Makes one byte per character from Asc, the character's code in the system ANSI code page; a
    ''' code outside 0 to 255 makes CByte throw OverflowException. Empty input returns Nothing.
    ''' </summary>
    Function getBytesFromRealString(ByRef Input As String) As Byte()
        If Input.Length = 0 Then Return Nothing
        Dim returnArr(Input.Length - 1) As Byte
        Dim cs As Char() = Input.ToCharArray
        Dim i As Integer
        For i = 0 To cs.Length - 1
            returnArr(i) = CByte(Asc(cs(i)))
        Next
        Return returnArr
    End Function
    Private Sub ExitToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub
    Private Sub AboutIPhoneExplorerToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutIPhoneExplorerToolStripMenuItem.Click
        My.Forms.AboutBox1.Show()
    End Sub
    Private Sub ChangeRootDirectoryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        My.Forms.DLG_ChangeRootDirectory.Show()
    End Sub
    ''' <summary>
    ''' Delegate used to marshal copyToIphoneFinishedHandler; the event has its own delegate type.
    ''' </summary>
    Private Delegate Sub delSub_copyToDeviceFinish()
    Private Delegate Sub copyToIPhoneFinishedEventHandler()
    Private Event copyToIPhoneFinished As copyToIPhoneFinishedEventHandler
    ''' <summary>
    ''' Runs when a copy to the device ends or is cancelled, possibly on the copy thread. On the UI
    ''' thread it reloads the current folder without adding history and refreshes the capacity
    ''' label, ignoring capacity errors.
    ''' </summary>
    Private Sub copyToIphoneFinishedHandler() Handles Me.copyToIPhoneFinished
        If Me.InvokeRequired Then
            Me.Invoke(New delSub_copyToDeviceFinish(AddressOf copyToIphoneFinishedHandler))
            Exit Sub
        End If
        b_pathSelectedFromPathCbx = True
        gotoFolderPath(currentFolderPath)
        b_pathSelectedFromPathCbx = False
        Try
            refreshIPhoneCapacity(currentlySelectedIPhone)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Worker-thread body started by ListView1_DragDrop with the tree path of the folder shown at
    ''' drop time. Each path in copyToIPhoneTargets is copied into that folder under its own file
    ''' name, then copyToIPhoneFinished is raised. On an AFC2 device, a target path longer than 17
    ''' characters first asks for confirmation, and Cancel copies nothing.
    ''' </summary>
    Private Sub copyToIPhoneThreadStart(ByVal targetDirOnIPhone As String)
        If copyToIPhoneTargets Is Nothing Or targetDirOnIPhone Is Nothing Then
            MsgBox("Invalid file selector or destination directory")
            Exit Sub
        End If
        Dim folderPath As String = getPathStringWithoutRootNodes(targetDirOnIPhone)
        ' A target with no device-side path becomes "", so files land at "/name".
        If folderPath Is Nothing Then folderPath = ""
        Dim targetiPhone As iPhone = iphoneFromFullPath(targetDirOnIPhone)
        Dim targetBundleID As String = bundleIDFromFullPath(targetDirOnIPhone)
        If targetiPhone.IsUsingAFC2 AndAlso targetDirOnIPhone.Length > 17 AndAlso DLG_JailBrakeWarning.ShowDialog = System.Windows.Forms.DialogResult.Cancel Then
            RaiseEvent copyToIPhoneFinished()
            Exit Sub
        Else
            Dim workingFilePath As String
            For Each workingFilePath In copyToIPhoneTargets
                iPhoneImporter.copyToPhoneAt(workingFilePath, folderPath + "/" + IO.Path.GetFileName(workingFilePath), targetiPhone, targetBundleID)
            Next
            RaiseEvent copyToIPhoneFinished()
        End If
    End Sub
    ''' <summary>
    ''' Files from the latest drop, replaced on every drop and read by the copy thread.
    ''' </summary>
    Private copyToIPhoneTargets As System.Collections.ArrayList
    ''' <summary>
    ''' Handles a drop from outside onto the list and needs at least one connected device. Dropped
    ''' paths are collected, except those with the one extension named below, and copied on a new
    ''' thread to currentFolderPath. The refresh at the end runs at once without waiting;
    ''' copyToIphoneFinishedHandler reloads the folder when the copy ends.
    ''' </summary>
    Private Sub ListView1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListView1.DragDrop
        If iPhoneImporter.connectedDevices.Count = 0 Then Exit Sub
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim F As String() = e.Data.GetData(DataFormats.FileDrop)
            copyToIPhoneTargets = New System.Collections.ArrayList
            For Each thisPath As String In e.Data.GetData(DataFormats.FileDrop)
                If Path.GetExtension(thisPath) <> ".blahblahblah3167dshsh" Then
                    copyToIPhoneTargets.Add(thisPath)
                End If
            Next
            Dim thisCopyToIPhoneThread As New Thread(AddressOf copyToIPhoneThreadStart)
            thisCopyToIPhoneThread.Start(currentFolderPath)
        End If
        refreshDirectoriesFromNode(TreeView1.SelectedNode)
    End Sub
    ''' <summary>
    ''' Accepts only file drops; any other data leaves the effect at None, so no drop happens.
    ''' </summary>
    Private Sub ListView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListView1.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        End If
    End Sub
    ''' <summary>
    ''' Collapses each child before its parent collapses, so re-expanding the parent shows only one
    ''' level open.
    ''' </summary>
    Private Sub TreeView1_BeforeCollapse(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCollapse
        For i As Integer = 0 To e.Node.Nodes.Count - 1
            e.Node.Nodes(i).Collapse()
        Next
    End Sub
    ''' <summary>
    ''' Deletes each selected row's item from the selected device and reloads the folder after each
    ''' delete. Tags are copied to a list first because gotoFolderPath rebuilds ListView1, which
    ''' would change SelectedItems mid-loop. A row whose device path resolves to Nothing is not
    ''' deleted.
    ''' </summary>
    Private Sub deleteItemsSelectedInListView()
        If Me.ListView1.SelectedItems.Count <= 0 Then Return
        Dim selectedList As New List(Of String)
        For Each selectedLVI As ListViewItem In Me.ListView1.SelectedItems
            selectedList.Add(selectedLVI.Tag)
        Next
        For Each selectedItemFullPath As String In selectedList
            Dim selectedItemPath As String = getPathStringWithoutRootNodes(selectedItemFullPath)
            If selectedItemPath IsNot Nothing Then
                Dim thisBundle As String = bundleIDFromFullPath(selectedItemFullPath)
                iPhoneImporter.deleteFromPhone(selectedItemPath, currentlySelectedIPhone, thisBundle)
            End If
            gotoFolderPath(currentFolderPath)
        Next
    End Sub
    Private Sub tsmi2_DeleteSelected_Click(sender As System.Object, e As System.EventArgs) Handles tsmi2_DeleteSelected.Click
        deleteItemsSelectedInListView()
    End Sub
    ''' <summary>
    ''' Deletes the folder selected in the tree, then reloads its parent. The context menu enables
    ''' this only below level 1, so device roots and the area nodes cannot be deleted this way.
    ''' </summary>
    Private Sub tsmi_DeleteSelected_Click(sender As System.Object, e As System.EventArgs) Handles tsmi_DeleteSelected.Click
        If Me.TreeView1.SelectedNode Is Nothing Then Return
        Dim bundleID As String = bundleIDFromFullPath(Me.TreeView1.SelectedNode.FullPath)
        iPhoneImporter.deleteFromPhone(getPathStringWithoutRootNodes(Me.TreeView1.SelectedNode.FullPath), currentlySelectedIPhone, bundleID)
        refreshDirectoriesFromNode(Me.TreeView1.SelectedNode.Parent)
    End Sub
    ''' <summary>
    ''' Reselects and reloads currentNode, defaulting to the first device root when it is Nothing;
    ''' with no devices it does nothing. Clearing SelectedNode first makes the reassignment raise
    ''' AfterSelect even for the same node. A root-level node is not reselected, so nothing stays
    ''' selected. Because currentNode is ByRef, a caller passing the writable TreeView1.SelectedNode
    ''' property gets it assigned currentNode's final value on return.
    ''' </summary>
    Private Sub refreshDirectoriesFromNode(ByRef currentNode As TreeNode)
        If currentNode Is Nothing Then
            If TreeView1.Nodes.Count > 0 Then
                currentNode = TreeView1.Nodes(0)
            Else
                GoTo jump2
            End If
        End If
        TreeView1.SelectedNode = Nothing
        If currentNode.Parent Is Nothing Then
        Else
            TreeView1.SelectedNode = currentNode
            updateListView(currentNode)
        End If
        Me.refreshIPhoneCapacity(currentlySelectedIPhone)
        Me.TreeView1.Focus()
jump2:
    End Sub
    ''' <summary>
    ''' Allows new items in any folder below a device area, but not on a device root or directly
    ''' under Apps. "iPhone" and "iPhone/Apps" give False; "iPhone/Media" and "iPhone/Apps/MyApp"
    ''' give True.
    ''' </summary>
    Private Function isValidNodeForCreatingFiles(ByRef path As String) As Boolean
        Dim pathArr As String() = path.Split("/")
        If pathArr.Length <= 1 Then
            Return False
        End If
        If pathArr.Length = 2 Then
            If pathArr(1) = Form1.DeviceFolder_Apps Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Creates "Untitled Folder" in the shown folder, or, when that name is taken, the first free
    ''' "Untitled Folder 1", "Untitled Folder 2" and so on, then reloads the folder.
    ''' </summary>
    Private Sub createFolderOnIPhoneInSelectedFolder()
        If Me.isValidNodeForCreatingFiles(currentFolderPath) = False Then
            MsgBox("You can't make new files or folders here!")
            Exit Sub
        End If
        Dim folderPath As String = getPathStringWithoutRootNodes(currentFolderPath)
        Dim device As iPhone = iphoneFromFullPath(currentFolderPath)
        Dim bundleID As String = bundleIDFromFullPath(currentFolderPath)
        Dim targetCreateFolerPath As String = folderPath + "/" + "Untitled Folder"
        Dim counter As Integer = 0
        Do While device.Exists(targetCreateFolerPath, bundleID)
            counter += 1
            targetCreateFolerPath = getPathStringWithoutRootNodes(currentFolderPath) + "/" + "Untitled Folder " + CStr(counter)
        Loop
        device.CreateDirectory(targetCreateFolerPath, bundleID)
        gotoFolderPath(currentFolderPath)
    End Sub
    Private Sub tsmi2_AddFolder_Click(sender As System.Object, e As System.EventArgs) Handles tsmi2_AddFolder.Click
        createFolderOnIPhoneInSelectedFolder()
    End Sub
    Private Sub tsmi_AddNewFolder_Click(sender As System.Object, e As System.EventArgs) Handles tsmi_AddNewFolder.Click
        createFolderOnIPhoneInSelectedFolder()
    End Sub
    ''' <summary>
    ''' Old label text captured by the BeforeLabelEdit handlers; the AfterLabelEdit handlers rename
    ''' from it and clear it.
    ''' </summary>
    Private thisPreLabelText As String
    ''' <summary>
    ''' Device path of the edited tree node's parent with a trailing slash: for 100APPLE under DCIM
    ''' it is "DCIM/", so the rename goes from "DCIM/100APPLE" to "DCIM/" plus the new label.
    ''' </summary>
    Private thisPreLabelParentNode As String
    ''' <summary>
    ''' A null Label means the edit was cancelled or left unchanged, so nothing is renamed.
    ''' Otherwise the item is renamed inside the shown folder and the folder reloaded; errors are
    ''' only logged.
    ''' </summary>
    Private Sub ListView1_AfterLabelEdit(sender As Object, e As System.Windows.Forms.LabelEditEventArgs) Handles ListView1.AfterLabelEdit
        If thisPreLabelText = Nothing Or e Is Nothing Then Exit Sub
        If e.Label Is Nothing Then Exit Sub
        Try
            Dim folderPath As String = getPathStringWithoutRootNodes(currentFolderPath)
            Dim device As iPhone = iphoneFromFullPath(currentFolderPath)
            Dim bundleID As String = bundleIDFromFullPath(currentFolderPath)
            device.Rename(folderPath + "/" + thisPreLabelText, folderPath + "/" + e.Label, bundleID)
            gotoFolderPath(currentFolderPath)
            thisPreLabelText = Nothing
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Renames the edited tree folder using the parent path captured before the edit. The device
    ''' and bundle come from currentFolderPath, the folder being shown.
    ''' </summary>
    Private Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        If thisPreLabelText = Nothing Or e.Label Is Nothing Then Exit Sub
        Dim currentNode As String = currentFolderPath
        Dim folderPath As String = getPathStringWithoutRootNodes(currentNode)
        Dim device As iPhone = iphoneFromFullPath(currentNode)
        Dim bundleID As String = bundleIDFromFullPath(currentNode)
        device.Rename(thisPreLabelParentNode + thisPreLabelText, thisPreLabelParentNode + e.Label, bundleID)
        ' The list and currentFolderPath follow the folder to its new name (drops went to the old path).
        e.Node.Text = e.Label
        updateListView(e.Node)
        thisPreLabelText = Nothing
        thisPreLabelParentNode = Nothing
    End Sub
    Private Sub ListView1_BeforeLabelEdit(sender As Object, e As System.Windows.Forms.LabelEditEventArgs) Handles ListView1.BeforeLabelEdit
        If ListView1.SelectedItems.Count >= 1 Then
            thisPreLabelText = Me.ListView1.SelectedItems(0).Text
        End If
    End Sub
    ''' <summary>
    ''' Device roots are not renamed. For other nodes, the selected node's text and the parent's
    ''' device path are captured.
    ''' </summary>
    Private Sub TreeView1_BeforeLabelEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.BeforeLabelEdit
        If e.Node.Parent Is Nothing Then
            Exit Sub
        Else
            If Me.TreeView1.SelectedNode IsNot Nothing Then
                thisPreLabelText = Me.TreeView1.SelectedNode.Text
            End If
            thisPreLabelParentNode = getPathStringWithoutRootNodes(e.Node.Parent.FullPath) + "/"
        End If
    End Sub
    Private Sub ExitToolStripMenuItem1_Click_1(sender As System.Object, e As System.EventArgs) Handles ExitToolStripMenuItem1.Click
        Me.Close()
    End Sub
    Private Sub VisitWebsiteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles VisitWebsiteToolStripMenuItem.Click
        Try
            Utils.launchWebsite("http://www.vendor.example/iphoneexplorer" + Utils.utmString)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Previews follow the selection unless the setting limits them to double-clicks, which the
    ''' next handler covers.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        If My.Settings.previewsOnlyOnDoubleClick = False Then updatePreviewWithSelected()
    End Sub
    Private Sub ListView1_DoubleClick(sender As Object, e As System.EventArgs) Handles ListView1.DoubleClick
        If My.Settings.previewsOnlyOnDoubleClick Then updatePreviewWithSelected()
    End Sub
    ''' <summary>
    ''' Preview kinds returned by getPreviewType; 0 means no preview.
    ''' </summary>
    Private Const previewTypeInvalid As Integer = 0
    Private Const previewTypeAudio As Integer = 1
    Private Const previewTypeVideo As Integer = 2
    Private Const previewTypeImage As Integer = 3
    ''' <summary>
    ''' Classifies by lower-cased extension, checking the audio list, then video, then image.
    ''' "IMG_1.JPG" gives previewTypeImage, and an unknown or missing extension gives
    ''' previewTypeInvalid.
    ''' </summary>
    Private Function getPreviewType(ByVal thisPath As String) As Integer
        If thisPath Is Nothing Then Return previewTypeInvalid
        Dim thisFileExt As String
        Try
            thisFileExt = System.IO.Path.GetExtension(thisPath).ToLower
        Catch newException As Exception
            System.Console.WriteLine(newException.ToString)
            Return previewTypeInvalid
        End Try
        Dim audioTypes As String() = {".mp3", ".m4p", ".caf", ".wav", ".au", ".midi", ".mid", ".m4b", ".m4a", ".m4v", ".m4a"}
        Dim videoTypes As String() = {".mp4", ".mov", ".avi"}
        Dim imageTypes As String() = {".jpg", ".thm", ".png", ".gif", ".bmp", ".jpeg", ".tiff"}
        If Array.IndexOf(audioTypes, thisFileExt) <> -1 Then
            Return previewTypeAudio
        ElseIf Array.IndexOf(videoTypes, thisFileExt) <> -1 Then
            Return previewTypeVideo
        ElseIf Array.IndexOf(imageTypes, thisFileExt) <> -1 Then
            Return previewTypeImage
        End If
        Return previewTypeInvalid
    End Function
    ''' <summary>
    ''' Audio plays from the local copy in AxQTControl1 on this form.
    ''' </summary>
    Private Sub startAudioPreview(ByVal thisPath As String)
        Me.AxQTControl1.Visible = True
        Me.ToolStripStatusLabel4.Visible = True
        Me.AxQTControl1.URL = thisPath
        Me.AxQTControl1.AutoPlay = True
    End Sub
    ''' <summary>
    ''' Video plays in the preview dialog's player with the picture box hidden; a closed dialog is
    ''' replaced first. Errors while setting up the player are ignored, and the dialog still shows.
    ''' </summary>
    Private Sub startVideoPreview(ByVal thisPath As String)
        If imagePreviewDLG Is Nothing Then
            imagePreviewDLG = New DLG_ImagePreview
        End If
        If imagePreviewDLG.IsDisposed Then
            imagePreviewDLG = New DLG_ImagePreview
        End If
        Try
            imagePreviewDLG.PictureBox1.Visible = False
            imagePreviewDLG.AxQTControl1.Visible = True
            imagePreviewDLG.AxQTControl1.URL = thisPath
            imagePreviewDLG.AxQTControl1.AutoPlay = True
            imagePreviewDLG.copiedFileName = thisPath
        Catch ex As Exception
        End Try
        imagePreviewDLG.Show()
    End Sub
    ''' <summary>
    ''' Images load into the dialog's picture box from the local copy; a file that will not load
    ''' leaves the box empty.
    ''' </summary>
    Private Sub startImagePreview(ByVal thisPath As String)
        If imagePreviewDLG Is Nothing Then
            imagePreviewDLG = New DLG_ImagePreview
        End If
        If imagePreviewDLG.IsDisposed Then
            imagePreviewDLG = New DLG_ImagePreview
        End If
        imagePreviewDLG.PictureBox1.Visible = True
        imagePreviewDLG.AxQTControl1.Visible = False
        Try
            imagePreviewDLG.PictureBox1.Image = New Bitmap(thisPath)
            imagePreviewDLG.copiedFileName = thisPath
        Catch ex As Exception
        End Try
        imagePreviewDLG.Show()
    End Sub
    ''' <summary>
    ''' Copies the device file to a local temp file for previewing and returns its path. It returns
    ''' Nothing for a folder, for a file above maxPreviewMBFileSize, or when the copy fails. A
    ''' 5242880-byte file counts as 5 MB in the test, and the dialog's too-large label is shown or
    ''' hidden to match.
    ''' </summary>
    Private Function copyPreviewFile(ByVal thisFullPath As String) As String
        Dim thisRemoteFilePath As String = getPathStringWithoutRootNodes(thisFullPath)
        Dim thisiPhone As iPhone = iphoneFromFullPath(thisFullPath)
        Dim thisBundle As String = bundleIDFromFullPath(thisFullPath)
        Dim extAdd As String = IO.Path.GetExtension(thisFullPath)
        ' Only the exact upper-case ".THM" is given a ".jpg" name.
        If extAdd = ".THM" Then extAdd = ".jpg"
        ' GetTempFileName creates its own file, and appending the extension makes a second,
        ' distinct name.
        Dim pcPath As String = IO.Path.GetTempFileName & extAdd
        If thisiPhone.IsDirectory(thisRemoteFilePath, thisBundle) Then Return Nothing
        If thisiPhone.FileSize(thisRemoteFilePath, thisBundle) / 1024 / 1024 > My.Settings.maxPreviewMBFileSize Then
            If imagePreviewDLG IsNot Nothing AndAlso imagePreviewDLG.IsDisposed = False Then imagePreviewDLG.lbl_InvalidPreviewText.Visible = True
            Return Nothing
        Else
            If imagePreviewDLG IsNot Nothing AndAlso imagePreviewDLG.IsDisposed = False Then imagePreviewDLG.lbl_InvalidPreviewText.Visible = False
        End If
        ' An existing name is deleted; when deletion fails, a "1" is added before the extension
        ' and the new name is tried, so the loop ends on a free name.
        Do While IO.File.Exists(pcPath)
            Try
                System.IO.File.Delete(pcPath)
            Catch ex As Exception
                EventLogger.WriteEvent("Error deleting preview file: " + ex.ToString)
            End Try
            pcPath = Path.GetDirectoryName(pcPath) & "\" & Path.GetFileNameWithoutExtension(pcPath) & 1 & Path.GetExtension(pcPath)
        Loop
        Dim thisBusyStatusText As String = "Loading preview..."
        IPEBusyStatusController.sharedInstance.addBusyText(thisBusyStatusText)
        Dim result As Boolean = iPhoneImporter.copyFromPhone(thisRemoteFilePath, pcPath, thisiPhone, thisBundle)
        If result = False Then pcPath = Nothing
        IPEBusyStatusController.sharedInstance.removeBusyText(thisBusyStatusText)
        Return pcPath
    End Function
    ''' <summary>
    ''' Previews the first selected row when previews are on. It pauses whatever is playing, then
    ''' copies the item and shows it by type. Folders and unsupported types just stop the current
    ''' preview.
    ''' </summary>
    Private Sub updatePreviewWithSelected()
        If ListView1.SelectedItems.Count <= 0 Then Exit Sub
        Dim thisFullPath As String = ListView1.SelectedItems(0).Tag
        If thisFullPath Is Nothing Then Exit Sub
        If b_previewEnabled Then
            Dim thisBusyStatusText As String = "Loading preview..."
            IPEBusyStatusController.sharedInstance.addBusyText(thisBusyStatusText)
            Dim previewType As Integer = getPreviewType(thisFullPath)
            pauseCurrentPreviews()
            If previewType <> previewTypeInvalid Then
                Dim pcPath As String = copyPreviewFile(thisFullPath)
                If pcPath IsNot Nothing Then
                    Select Case previewType
                        Case previewTypeAudio
                            startAudioPreview(pcPath)
                        Case previewTypeVideo
                            startVideoPreview(pcPath)
                        Case previewTypeImage
                            startImagePreview(pcPath)
                    End Select
                End If
            End If
            IPEBusyStatusController.sharedInstance.removeBusyText(thisBusyStatusText)
        End If
    End Sub
    ''' <summary>
    ''' Stops both players and clears the dialog's picture. Errors are ignored, so a closed or empty
    ''' player cannot break the next preview.
    ''' </summary>
    Private Sub pauseCurrentPreviews()
        Try
            If AxQTControl1.Movie IsNot Nothing Then AxQTControl1.Movie.Stop()
        Catch ex As Exception
        End Try
        Try
            If imagePreviewDLG IsNot Nothing AndAlso imagePreviewDLG.IsDisposed = False Then
                If imagePreviewDLG.AxQTControl1.Movie IsNot Nothing Then
                    imagePreviewDLG.AxQTControl1.Movie.Stop()
                End If
                imagePreviewDLG.PictureBox1.Image = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stops playback in both players but leaves the picture in place.
    ''' </summary>
    Private Sub disablePreviews()
        If imagePreviewDLG IsNot Nothing AndAlso imagePreviewDLG.IsDisposed = False AndAlso imagePreviewDLG.AxQTControl1.Movie IsNot Nothing Then imagePreviewDLG.AxQTControl1.Movie.Stop()
        If AxQTControl1.Movie IsNot Nothing Then AxQTControl1.Movie.Stop()
    End Sub
    Private Sub chkbx_ShowPreviews_CheckedChanged(sender As Object, e As System.EventArgs)
        ' The on or off state is read from the label's Tag text "checked".
        b_previewEnabled = lbl_showPreviews.Tag.Equals("checked")
        If Not b_previewEnabled Then
            disablePreviews()
        Else
            updatePreviewWithSelected()
        End If
    End Sub
    Private Sub PreferencesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles PreferencesToolStripMenuItem.Click
        DLG_Preferences.Show()
    End Sub
    ''' <summary>
    ''' Reuses the bookmarks window, making a new one when none was made or the last one has been
    ''' closed.
    ''' </summary>
    Private Sub btn_showBookMarks_Click(sender As System.Object, e As System.EventArgs) Handles btn_showBookMarks.Click
        If bookmarksDLG Is Nothing Then bookmarksDLG = New DLG_Bookmarks
        If bookmarksDLG.IsDisposed Then bookmarksDLG = New DLG_Bookmarks
        bookmarksDLG.Show()
        bookmarksDLG.Focus()
    End Sub
    Private Sub btn_ChangeRoot_Click(sender As System.Object, e As System.EventArgs)
        DLG_ChangeRootDirectory.Show()
    End Sub
    ''' <summary>
    ''' Reloads the current folder and the capacity label on TreeView1's thread.
    ''' </summary>
    Private Sub refreshIphoneData()
        If Me.TreeView1.InvokeRequired Then
            Me.TreeView1.Invoke(New thisDelSub(AddressOf refreshIphoneData))
            Exit Sub
        End If
        Me.gotoFolderPath(Me.currentFolderPath)
        Me.refreshIPhoneCapacity(currentlySelectedIPhone)
    End Sub
    ''' <summary>
    ''' Reloads the shown folder without adding a history entry.
    ''' </summary>
    Private Sub btn_Refresh_Click(sender As System.Object, e As System.EventArgs) Handles btn_Refresh.Click
        b_pathSelectedFromPathCbx = True
        gotoFolderPath(currentFolderPath)
        b_pathSelectedFromPathCbx = False
    End Sub
    Private Sub FAQxToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles FAQxToolStripMenuItem.Click
        DLG_QuickReference.Show()
    End Sub
    Private Sub RefreshToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RefreshToolStripMenuItem.Click
        Me.refreshIphoneData()
    End Sub
    Private Sub BookmarksToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles BookmarksToolStripMenuItem.Click
        If bookmarksDLG Is Nothing Then bookmarksDLG = New DLG_Bookmarks
        If bookmarksDLG.IsDisposed Then bookmarksDLG = New DLG_Bookmarks
        bookmarksDLG.Show()
        bookmarksDLG.Focus()
    End Sub
    ''' <summary>
    ''' Column last sorted on and its direction. Clicking that column again flips the direction; a
    ''' new column starts ascending.
    ''' </summary>
    Private m_SortingColumn As ColumnHeader
    Private sort_order As SortOrder
    Private Sub ListView1_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        Dim new_sorting_column As ColumnHeader
        Dim thisSortColumn As Integer
        ' The visible size and date columns, 2 and 3, sort on the zero-padded keys in columns 4
        ' and 5 that lvItemWithFilename adds. Compared as text, "900 B" and "1.5 KB" would not
        ' sort by size, but their padded keys do.
        If e.Column = 2 Then
            thisSortColumn = 4
        ElseIf e.Column = 3 Then
            thisSortColumn = 5
        Else
            thisSortColumn = e.Column
        End If
        new_sorting_column = Me.ListView1.Columns(thisSortColumn)
        If (Me.m_SortingColumn Is Nothing) Then
            sort_order = SortOrder.Ascending
        ElseIf new_sorting_column.Equals(Me.m_SortingColumn) Then
            If sort_order = SortOrder.Ascending Then
                sort_order = SortOrder.Descending
            Else
                sort_order = SortOrder.Ascending
            End If
        Else
            sort_order = SortOrder.Ascending
        End If
        Me.m_SortingColumn = new_sorting_column
        ' The sorter is removed right after sorting, so rows added later are not sorted on insert.
        Me.ListView1.ListViewItemSorter = New ListViewComparer(thisSortColumn, sort_order)
        Me.ListView1.Sort()
        Me.ListView1.ListViewItemSorter = Nothing
    End Sub
    ''' <summary>
    ''' Selects the tree node whose texts match the "/"-separated path, segment by segment from the
    ''' device root. A missing segment shows a message and stops the walk, and the deepest match
    ''' found is still selected. Selecting raises AfterSelect, which lists the node; a node that is
    ''' already selected is listed directly, since selecting it again raises nothing. No history
    ''' entry is added.
    ''' </summary>
    Public Sub gotoFolderPath(ByVal thisFullPath As String)
        If thisFullPath Is Nothing Then Exit Sub
        Dim targetPath As System.Array = thisFullPath.Trim("/").Split("/")
        Dim lastNode As TreeNode = Nothing
        Dim currentNodeCollection As TreeNodeCollection = Me.TreeView1.Nodes
        Dim pathPart As String
        For Each pathPart In targetPath
            Dim foundCorrectNode As Boolean = False
            For Each thisNode As TreeNode In currentNodeCollection
                If thisNode.Text = pathPart Then
                    lastNode = thisNode
                    foundCorrectNode = True
                    currentNodeCollection = thisNode.Nodes
                    Exit For
                End If
            Next
            If foundCorrectNode = False Then
                MsgBox("Unable to open target directory")
                Exit For
            End If
        Next
        If lastNode Is Nothing Then
            MsgBox("Error opening path:  " + thisFullPath)
            Exit Sub
        End If
        If lastNode.TreeView IsNot Nothing Then
            b_pathSelectedFromPathCbx = True
            Dim b_ThisNodeNotCurrentlySelected As Boolean = True
            If Me.TreeView1.SelectedNode IsNot Nothing And lastNode IsNot Nothing Then b_ThisNodeNotCurrentlySelected = Not (Me.TreeView1.SelectedNode.Equals(lastNode))
            If b_ThisNodeNotCurrentlySelected Then
                ' Selecting a node may expand its ancestors to show it; the flag keeps
                ' TreeView1_AfterExpand from then selecting those ancestors instead.
                b_doNotExpandNodeUponSelection = True
                Me.TreeView1.SelectedNode = lastNode
                b_doNotExpandNodeUponSelection = False
            Else
                updateListView(lastNode)
            End If
            b_pathSelectedFromPathCbx = False
        End If
    End Sub
    Private b_doNotExpandNodeUponSelection = False
    ''' <summary>
    ''' F2 renames the first selected row, and Delete removes the selected rows.
    ''' </summary>
    Private Sub ListView1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ListView1.KeyDown
        If e.KeyCode = Keys.F2 AndAlso Me.ListView1.SelectedItems.Count > 0 Then Me.ListView1.SelectedItems(0).BeginEdit()
        If e.KeyCode = Keys.Delete Then deleteItemsSelectedInListView()
    End Sub
    ''' <summary>
    ''' F2 renames the selected node unless it is a device root.
    ''' </summary>
    Private Sub TreeView1_KeyDown(sender As Object, e As KeyEventArgs) Handles TreeView1.KeyDown
        If e.KeyCode = Keys.F2 AndAlso Me.TreeView1.SelectedNode IsNot Nothing AndAlso Me.TreeView1.SelectedNode.Parent IsNot Nothing Then Me.TreeView1.SelectedNode.BeginEdit()
    End Sub
    Private Sub lbl_showPreviews_Click(sender As Object, e As System.EventArgs) Handles lbl_showPreviews.Click
        ' Toggles previews and swaps the check image to match.
        b_previewEnabled = Not b_previewEnabled
        If b_previewEnabled Then
            Me.lbl_showPreviews.Image = My.Resources.checkIcon_16x162
        Else
            Me.lbl_showPreviews.Image = My.Resources.checkIcon_16x16_unchecked
        End If
    End Sub
    ''' <summary>
    ''' Choosing a history entry navigates to it; selection changes made by code are skipped through
    ''' b_updatingListView.
    ''' </summary>
    Private Sub cbx_path_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cbx_path.SelectedIndexChanged
        If Me.b_updatingListView = False Then
            Me.gotoFolderPath(Me.cbx_path.SelectedItem.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Back and forward step through cbx_path's history, and the resulting selection change
    ''' navigates.
    ''' </summary>
    Private Sub btn_NextPage_Click(sender As System.Object, e As System.EventArgs) Handles btn_NextPage.Click
        If Me.cbx_path.SelectedIndex < Me.cbx_path.Items.Count - 1 Then Me.cbx_path.SelectedIndex += 1
    End Sub
    Private Sub btn_previousPage_Click(sender As System.Object, e As System.EventArgs) Handles btn_previousPage.Click
        If Me.cbx_path.SelectedIndex > 0 Then Me.cbx_path.SelectedIndex -= 1
    End Sub
    Private Sub btnPromoP2P_Click(sender As System.Object, e As System.EventArgs) Handles btnPromoP2P.Click
        My.Forms.PromoP2P.Show()
    End Sub
    Private Sub btnPromoPD_Click(sender As System.Object, e As System.EventArgs) Handles btnPromoPD.Click
        My.Forms.PromoPD.Show()
    End Sub
    Private Sub btnPromoAF_Click(sender As System.Object, e As System.EventArgs) Handles btnPromoAF.Click
        My.Forms.PromoAF.Show()
    End Sub
    ''' <summary>
    ''' Manual update check against the URL in the settings.
    ''' </summary>
    Private Sub CheckForUpdatesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click
        Dim myUpdater As New BriviTor.Updater
        myUpdater.manualUpdateCheck(My.Settings.updateCheckURL)
    End Sub
    Private Sub IWipeToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles IWipeToolStripMenuItem.Click
        Dim IW As New iWipe
        IW.ShowDialog()
    End Sub
    ''' <summary>
    ''' Tree menu rules: with no selection or a device root selected, neither action is allowed. An
    ''' area node, at level 1, allows only new folders, and deeper folders allow both.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        If Me.TreeView1.SelectedNode Is Nothing Then
            Me.tsmi_AddNewFolder.Enabled = False
            Me.tsmi_DeleteSelected.Enabled = False
            Exit Sub
        ElseIf Me.TreeView1.SelectedNode.Level = 0 Then
            Me.tsmi_AddNewFolder.Enabled = False
            Me.tsmi_DeleteSelected.Enabled = False
        ElseIf Me.TreeView1.SelectedNode.Level = 1 Then
            Me.tsmi_AddNewFolder.Enabled = True
            Me.tsmi_DeleteSelected.Enabled = False
        Else
            Me.tsmi_AddNewFolder.Enabled = True
            Me.tsmi_DeleteSelected.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' The same rules apply to the list's menu, still judged by the tree selection.
    ''' </summary>
    Private Sub ContextMenuStrip2_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip2.Opening
        If Me.TreeView1.SelectedNode Is Nothing Then
            Me.tsmi2_AddFolder.Enabled = False
            Me.tsmi2_DeleteSelected.Enabled = False
            Exit Sub
        ElseIf Me.TreeView1.SelectedNode.Level = 0 Then
            Me.tsmi2_AddFolder.Enabled = False
            Me.tsmi2_DeleteSelected.Enabled = False
        ElseIf Me.TreeView1.SelectedNode.Level = 1 Then
            Me.tsmi2_AddFolder.Enabled = True
            Me.tsmi2_DeleteSelected.Enabled = False
        Else
            Me.tsmi2_AddFolder.Enabled = True
            Me.tsmi2_DeleteSelected.Enabled = True
        End If
    End Sub
    Private Sub TreeView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseDown
        ' A right-click selects the node under the pointer so the context menu acts on it;
        ' clicking empty space selects Nothing.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            'Node where clicked 
            Dim ClickedNode As TreeNode = Me.TreeView1.GetNodeAt(e.Location)

            If ClickedNode IsNot Me.TreeView1.SelectedNode Then
                Me.TreeView1.SelectedNode = ClickedNode
            End If

        End If
    End Sub
    ''' <summary>
    ''' Delegates used with Invoke; thisDelSub3 has a ByRef parameter to match the device handlers
    ''' it wraps.
    ''' </summary>
    Public Delegate Function thisDelFunc() As iPhone
    Private Delegate Sub thisDelSub()
    Public Delegate Sub thisDelSub1(ByVal thisNode As TreeNode)
    Public Delegate Sub thisDelSub3(ByRef thisiPhone As iPhone)
End Class
End Namespace
