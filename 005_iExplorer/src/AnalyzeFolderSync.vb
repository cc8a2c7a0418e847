' Builds a two-way sync plan between a folder under /DCIM on a connected iPhone and a folder on
' the PC, and shows it in a list view for the user to adjust. StartSyncAnalysis drives it: it
' walks the phone folder recursively, walks the local folder recursively, adds the files that
' exist only locally, and fills the list. Each SyncItem carries a dateComapre code that doubles as
' the image index of its row. The skip and direction buttons rewrite that code on the selected
' rows. The chosen plan is kept in syncItemsForTransfer.
Imports PodPhone2
Imports System.IO

Namespace iExplorer
Public Class AnalyzeFolderSync

#Region "vars"
    'const for comparing the date of the local file and iphone file
    Public Const UNDETERMINED As Integer = -1
    Public Const FilesAreSame As Integer = 0
    Public Const LOCALisNEWER As Integer = 1
    Public Const PHONEisNEWER As Integer = 2

    ''' <summary>
    ''' Set by StartSyncAnalysis and read later by comparePhoneSyncItmesWithLocal to build relative
    ''' paths, so it must be called first.
    ''' </summary>
    Dim folderOnIphone As String = ""
    Dim folderOnPC As String = ""
    Dim okayButtonText As String = "Start Sync"
    Dim syncItemsForTransfer() As SyncItem

    ''' <summary>
    ''' Row index handed from addGearIconToLVitem to gearIconHandler through the raised event.
    ''' </summary>
    Dim gearItemNum As Integer

#End Region

#Region "buttonStuff"
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region

#Region "Analysis of files"
    ''' <summary>
    ''' Any exception from the phone or file access skips the rest, and the form is never shown; the
    ''' user only sees the message box.
    ''' </summary>
    Public Sub StartSyncAnalysis(ByVal folderOnIPhoneInDCIM As String, ByVal folderOnComputer As String, ByRef thisiPhone As PodPhone2.iPhone, ByVal bundle As String)
        Dim syncItemsForList() As SyncItem

        folderOnIphone = "/DCIM/" & folderOnIPhoneInDCIM
        lbl_iphonePath.Text = folderOnIphone

        folderOnPC = folderOnComputer
        lbl_localPath.Text = folderOnComputer

        Try
            ' Phone items come first because local files are then matched against their computed
            ' local paths.
            syncItemsForList = loadPhoneFiles(folderOnIphone, folderOnComputer, thisiPhone, bundle)
            Dim localfiles As String() = loadLocalFiles(folderOnComputer)

            syncItemsForList = comparePhoneSyncItmesWithLocal(syncItemsForList, localfiles)
            syncItemsForTransfer = syncItemsForList
            addSyncItemsToListView(syncItemsForList, thisiPhone, bundle)

            okayButtonText = "Start Sync"
            Me.OK_Button.Text = Me.okayButtonText

            Me.Show()
            Me.Focus()
        Catch ex As Exception
            MsgBox("Could not load files from iPhone.  Make sure you have an iPhone properly connected to the computer.")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a row with columns name, size, phone path, phone date, local path and local date. The
    ''' size comes from the phone if the file exists there, otherwise from the local file.
    ''' </summary>
    Private Function getLVItemFromSyncItem(ByRef thisSyncItem As SyncItem, ByRef thisiPhone As iPhone, ByVal bundle As String)
        Dim thisLvi As ListViewItem

        ' A negative code (UNDETERMINED) would be an invalid image index, so the row is then made
        ' without an image.
        If thisSyncItem.dateComapre >= 0 Then
            thisLvi = New ListViewItem(thisSyncItem.fileName.ToString(), thisSyncItem.dateComapre)
        Else
            thisLvi = New ListViewItem(thisSyncItem.fileName.ToString())
        End If

        If thisiPhone.Exists(thisSyncItem.iPhoneFilePath, bundle) Then
            thisLvi.SubItems.Add(convertBytesToReadable(CLng(thisiPhone.FileSize(thisSyncItem.iPhoneFilePath, bundle))))

            thisLvi.SubItems.Add(thisSyncItem.iPhoneFilePath)

            ' A date that falls on today is shown as a time of day; any other date is shown
            ' without its time.
            If Date.Compare(thisSyncItem.iPhoneModDate.Date, Today) = 0 Then
                thisLvi.SubItems.Add(thisSyncItem.iPhoneModDate.TimeOfDay.ToString())
            Else
                thisLvi.SubItems.Add(thisSyncItem.iPhoneModDate.Date)
            End If
        Else
            Dim fi As FileInfo
            fi = New FileInfo(thisSyncItem.localFilePath)

            thisLvi.SubItems.Add(convertBytesToReadable(fi.Length))
            thisLvi.SubItems.Add("")
            thisLvi.SubItems.Add("")
        End If


        If (File.Exists(thisSyncItem.localFilePath)) Then
            thisLvi.SubItems.Add(thisSyncItem.localFilePath)

            If Date.Compare(thisSyncItem.localModDate.Date, Today) = 0 Then
                thisLvi.SubItems.Add(thisSyncItem.localModDate.TimeOfDay.ToString())
            Else
                thisLvi.SubItems.Add(thisSyncItem.localModDate.Date)
            End If
        Else
            thisLvi.SubItems.Add("")
            thisLvi.SubItems.Add("")
        End If

        ' The Tag links the row back to its SyncItem, which the direction buttons update through
        ' late binding.
        thisLvi.Tag = thisSyncItem

        Return thisLvi

    End Function

    Private Sub addSyncItemsToListView(ByRef itemsToSync() As SyncItem, ByRef thisiPhone As iPhone, ByVal bundle As String)
        Me.ListView1.Items.Clear()

        For itemSyncCount = 0 To itemsToSync.Length - 1
            Me.ListView1.Items.Add(getLVItemFromSyncItem(itemsToSync(itemSyncCount), thisiPhone, bundle))
        Next

    End Sub

#Region "Get Folder Size"

    ''' <summary>
    ''' Recurses into subfolders before listing files, mirroring each phone subfolder onto the same
    ''' name under the PC folder. A phone folder a/b maps to PC folder a\b, even if that does not
    ''' exist locally.
    ''' </summary>
    Public Function loadPhoneFiles(ByVal folderOnIPhone As String, ByVal folderOnComputer As String, ByRef thisiPhone As iPhone, ByVal bundle As String) As SyncItem()
        Dim syncItems As New ArrayList
        Dim dirs() As String

        Dim files() As String

        dirs = thisiPhone.GetDirectories(folderOnIPhone, bundle, My.Settings.showHiddenFiles)
        For directoryIndex = 0 To dirs.Length - 1
            syncItems.AddRange(loadPhoneFiles(folderOnIPhone & "/" & dirs(directoryIndex), folderOnComputer & "\" & dirs(directoryIndex), thisiPhone, bundle))
        Next

        files = thisiPhone.GetFiles(folderOnIPhone, bundle, My.Settings.showHiddenFiles)
        For fileIndex = 0 To files.Length - 1
            Dim thisSI As New SyncItem()

            thisSI.fileName = files(fileIndex)
            thisSI.iPhoneFilePath = folderOnIPhone & "/" & files(fileIndex)
            thisSI.iPhoneModDate = Form1.getItemDate(thisSI.iPhoneFilePath, thisiPhone, bundle)
            thisSI.localFilePath = folderOnComputer & "\" & files(fileIndex)
            'need to check if file exists as iphone files can have duplicates, due to the reload of folder apps when installing the app. Maybe not doing somthing right.
            If (File.Exists(thisSI.localFilePath)) Then
                thisSI.localModDate = File.GetLastWriteTimeUtc(thisSI.localFilePath)

                Dim thisFI As FileInfo
                thisFI = New FileInfo(thisSI.localFilePath)
                Dim localFileSize As Long = thisFI.Length

                ' Equal sizes count as the same file whatever the dates. Only a size difference
                ' falls back to the date comparison.
                If (localFileSize = thisiPhone.FileSize(thisSI.iPhoneFilePath, bundle)) Then
                    thisSI.dateComapre = 0
                Else
                    thisSI.dateComapre = dateComparer(thisSI.iPhoneModDate, thisSI.localModDate)
                End If
            Else
                ' No local copy means the file has to go to the PC.
                thisSI.dateComapre = PHONEisNEWER
            End If

            syncItems.Add(thisSI)
        Next
        Return syncItems.ToArray(GetType(SyncItem))
    End Function

    ''' <summary>
    ''' Builds each path as folder &amp; "\" &amp; name, the same shape loadPhoneFiles uses for
    ''' localFilePath, so that plain string equality can match them later.
    ''' </summary>
    Function loadLocalFiles(ByVal folderOnComputer As String) As String()
        Dim itemsOnPC As New ArrayList
        Dim files() As String
        Dim dirs() As String

        dirs = IO.Directory.GetDirectories(folderOnComputer)
        For directoryIndex = 0 To dirs.Length - 1
            itemsOnPC.AddRange(loadLocalFiles(folderOnComputer & "\" & Path.GetFileName(dirs(directoryIndex))))
        Next

        files = IO.Directory.GetFiles(folderOnComputer)
        For fileIndex = 0 To files.Length - 1
            itemsOnPC.Add(folderOnComputer & "\" & Path.GetFileName(files(fileIndex)))
        Next

        Return itemsOnPC.ToArray(GetType(String))
    End Function

#End Region

    Private Function dateComparer(ByVal phoneDateTime As Date, ByVal localDateTime As Date)
        Dim result As Integer = Date.Compare(phoneDateTime, localDateTime)
        If result > 0 Then  'phone date is newer
            Return PHONEisNEWER
        ElseIf result < 0 Then  'local date is newer
            Return LOCALisNEWER
        Else
            Return FilesAreSame
        End If
    End Function

    ''' <summary>
    ''' Keeps every phone item and appends one LOCALisNEWER item for each local file that no phone
    ''' item maps to. Matching is exact, case-sensitive string equality, and it checks every local
    ''' file against every phone item.
    ''' </summary>
    Private Function comparePhoneSyncItmesWithLocal(ByVal syncItems() As SyncItem, ByVal localItems() As String) As SyncItem()
        'create a list to only show the ones that are unique to the local machine
        Dim localItemsIndex As Integer
        Dim compareIndex As Integer
        Dim filterList As New ArrayList

        For localItemsIndex = 0 To localItems.Length - 1
            Dim isFound As Boolean = False

            For compareIndex = 0 To syncItems.Length - 1
                If syncItems(compareIndex).localFilePath = localItems(localItemsIndex) Then
                    isFound = True
                    Exit For
                End If
            Next

            If Not isFound Then filterList.Add(localItems(localItemsIndex))
        Next
        localItems = filterList.ToArray(GetType(String))

        Dim allItemsList As New ArrayList(syncItems)

        For listIndex = 0 To localItems.Length - 1

            Dim localItem As String = localItems(listIndex)

            Dim newSyncItem As New SyncItem
            newSyncItem.localFilePath = localItem
            newSyncItem.fileName = Path.GetFileName(localItem)

            ' Strips the PC root and its separator to get the relative path. For folderOnPC "C:\a"
            ' and file "C:\a\b\c.jpg", 12 - 4 - 1 = 7 rightmost characters give "b\c.jpg", which
            ' becomes "<folderOnIphone>/b/c.jpg".
            Dim localPath As String = Microsoft.VisualBasic.Right(newSyncItem.localFilePath, newSyncItem.localFilePath.Length() - folderOnPC.Length() - 1)

            newSyncItem.iPhoneFilePath = folderOnIphone & "/" & localPath.Replace("\", "/")
            newSyncItem.localModDate = IO.File.GetLastWriteTimeUtc(localItem)
            newSyncItem.dateComapre = LOCALisNEWER
            allItemsList.Add(newSyncItem)
        Next

        Return allItemsList.ToArray(GetType(SyncItem))
    End Function

#End Region

#Region "control buttons"
    ''' <summary>
    ''' Each of these three handlers sets the same code on the SyncItem and the row image, keeping
    ''' the plan and the display in step.
    ''' </summary>
    Private Sub btn_skip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_skip.Click
        If Me.ListView1.SelectedItems.Count() = 0 Then Exit Sub

        For i = 0 To Me.ListView1.SelectedItems.Count() - 1
            Me.ListView1.SelectedItems(i).Tag.dateComapre = FilesAreSame
            Me.ListView1.SelectedItems(i).ImageIndex = 0
        Next
    End Sub

    Private Sub btn_toIphone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_toIphone.Click
        If Me.ListView1.SelectedItems.Count() = 0 Then Exit Sub

        For i = 0 To Me.ListView1.SelectedItems.Count() - 1
            Me.ListView1.SelectedItems(i).Tag.dateComapre = LOCALisNEWER
            Me.ListView1.SelectedItems(i).ImageIndex = 1
        Next
    End Sub

    Private Sub btn_toPC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_toPC.Click
        If Me.ListView1.SelectedItems.Count() = 0 Then Exit Sub

        For i = 0 To Me.ListView1.SelectedItems.Count() - 1
            Me.ListView1.SelectedItems(i).Tag.dateComapre = PHONEisNEWER
            Me.ListView1.SelectedItems(i).ImageIndex = 2
        Next
    End Sub
#End Region

#Region "LocalFolderManagement"
    ''' <summary>
    ''' Locks every action button, and enableButtons unlocks the same five.
    ''' </summary>
    Private Sub disableButtons()
        Me.OK_Button.Enabled = False
        Me.Cancel_Button.Enabled = False
        Me.btn_toIphone.Enabled = False
        Me.btn_toPC.Enabled = False
        Me.btn_skip.Enabled = False
    End Sub

    Private Sub enableButtons()
        Me.OK_Button.Enabled = True
        Me.Cancel_Button.Enabled = True
        Me.btn_toIphone.Enabled = True
        Me.btn_toPC.Enabled = True
        Me.btn_skip.Enabled = True
    End Sub

#End Region


    ''' <summary>
    ''' Reads the phone's timestamp as nanoseconds counted from 1970-01-01. For example,
    ''' 1,500,000,000,000,000,000 / 1e9 adds 1.5e9 seconds. A zero value returns Nothing, the
    ''' default Date.
    ''' </summary>
    Public Function getItemDate(ByVal thisItemPath As String, ByRef thisiPhone As iPhone, bundle As String) As Date
        Dim dateInterval As UInt64 = thisiPhone.DateAsInt(thisItemPath, bundle)
        If dateInterval = 0 Then
            Return Nothing
        Else
            'first need to convert the date interval to a gregorian date time
            Dim macDateTime As New Date(1970, 1, 1, 0, 0, 0, 0)
            Return macDateTime.AddSeconds(dateInterval / 1000000000)

        End If
    End Function

    ''' <summary>
    ''' Stores the row index in a field before raising the event, because the event carries no
    ''' arguments.
    ''' </summary>
    Private Sub addGearIconToLVitem(ByVal itemNum As Integer)
        Me.gearItemNum = itemNum
        RaiseEvent gearIconEvent()
    End Sub

    Private Event gearIconEvent()

    ''' <summary>
    ''' When called from another thread, the handler re-invokes itself on the UI thread through
    ''' Invoke, and only then touches the ListView.
    ''' </summary>
    Private Sub gearIconHandler() Handles Me.gearIconEvent
        If Me.InvokeRequired Then
            Me.Invoke(New thisDelSub(AddressOf gearIconHandler))
        Else
            ' Image 3 is the gear icon, outside the range of the sync codes.
            Me.ListView1.Items(Me.gearItemNum).ImageIndex = 3
            Me.ListView1.Refresh()
        End If
    End Sub

    Private Delegate Sub thisDelSub()

    ''' <summary>
    ''' Divides by 1024 while the value is above 1024, rounding at each step, and stops at GB. For
    ''' example, 5,000,000 bytes becomes 4883 and then 5, giving "5 MB". Exactly 1024 bytes stays
    ''' "1024 B".
    ''' </summary>
    Private Function convertBytesToReadable(ByVal sizeInBytes As Int64) As String
        Dim tempVal As UInt64 = CULng(sizeInBytes)
        If tempVal > 1024 Then
            tempVal = CULng(tempVal / 1024)
        Else
            Return tempVal.ToString + " B"
        End If

        If tempVal > 1024 Then
            tempVal = CULng(tempVal / 1024)
        Else
            Return tempVal.ToString + " KB"
        End If

        If tempVal > 1024 Then
            tempVal = CULng(tempVal / 1024)
            Return tempVal.ToString + " GB"
        Else
            Return tempVal.ToString + " MB"
        End If
    End Function

End Class
End Namespace
