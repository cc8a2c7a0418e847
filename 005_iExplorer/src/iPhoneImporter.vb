' Tracks connected iPhones and wraps PodPhone2 file operations. Initialize creates the shared
' PodPhoneManager with the two handlers below. Those handlers add phones that connect successfully
' to the shared connectedDevices list, remove them on disconnect, and raise an event each time.
' The shared copy and delete helpers take a phone from that list plus a bundle. The copy helpers
' show a busy text on IPEBusyStatusController.sharedInstance during their work, so that instance
' must already be set.
Imports System.IO

Namespace iExplorer
Public Class iPhoneImporter


    ''' <summary>
    ''' Shared across all instances and read by iWipe; it holds only phones whose connection
    ''' succeeded.
    ''' </summary>
    Public Shared connectedDevices As New ArrayList()
    Public Shared podManager As PodPhone2.PodPhoneManager
    Private form1Ref As Form1
    Event iPhoneIsNowConnected(ByRef thisiPhone As PodPhone2.iPhone)
    Public iTunesDBisLoaded As Boolean = False
    Event iPhoneIsDisconnected(ByRef thisiPhone As PodPhone2.iPhone)

    ''' <summary>
    ''' If the manager cannot be created, the error is shown and Form1 is closed, leaving podManager
    ''' as Nothing.
    ''' </summary>
    Public Sub Initialize(ByRef thisFrom1 As Form1)
        EventLogger.WriteEvent("Initalizing iPhone Listener")
        form1Ref = thisFrom1
        Try
            podManager = New PodPhone2.PodPhoneManager(AddressOf iPhoneConnectedHandler, AddressOf iPhoneDisconnectedHandler)
        Catch ex As Exception
            MsgBox("Error initializing iPhone manager framework.  Please make sure that you have iTunes installed.  If problem presists, try rebooting your computer and/or reinstalling iTunes." + vbCrLf + vbCrLf + "ERROR: " + ex.ToString)
            Form1.Close()
        End Try

    End Sub
    Private Sub iPhoneConnectedHandler(ByVal sender As System.Object, ByVal args As PodPhone2.ConnectEventArgs)

        EventLogger.WriteEvent("iPhone Device Connected.")
        Dim busyText As String
        busyText = "Connecting to device.."
        IPEBusyStatusController.sharedInstance.addBusyText(busyText)

        Dim thisiPhone As New PodPhone2.iPhone
        Dim connSuccess As Boolean

        EventLogger.WriteEvent("Connecting to com.apple.afc or afc2")
        connSuccess = thisiPhone.ConnectToPhone(args, My.Settings.allowAFC2)

        ' Failed connections are neither listed nor announced, and the busy text is removed either
        ' way.
        If connSuccess Then
            connectedDevices.Add(thisiPhone)
            RaiseEvent iPhoneIsNowConnected(thisiPhone)
        End If
        IPEBusyStatusController.sharedInstance.removeBusyText(busyText)
    End Sub

    Private Sub getIPhoneDriveInfo()

    End Sub

    Private Sub iPhoneDisconnectedHandler(ByVal sender As System.Object, ByVal args As PodPhone2.ConnectEventArgs)
        Dim busyText = "Disconnecting device..."
        IPEBusyStatusController.sharedInstance.addBusyText(busyText)

        Dim thisiPhone As PodPhone2.iPhone = Nothing
        For Each loopiPhone As PodPhone2.iPhone In iPhoneImporter.connectedDevices
            If loopiPhone.eventArgsContainDeviceHandle(args) Then
                thisiPhone = loopiPhone
                Exit For
            End If
        Next
        ' A phone whose connect failed was never listed, so no match is found and the event below
        ' is raised with Nothing; handlers must accept that.
        If thisiPhone IsNot Nothing Then
            connectedDevices.Remove(thisiPhone)
        End If

        RaiseEvent iPhoneIsDisconnected(thisiPhone)

        IPEBusyStatusController.sharedInstance.removeBusyText(busyText)
    End Sub




    ''' <summary>
    ''' Connects the phone to the given bundle first, then returns the library's copy result,
    ''' showing the file name as busy text in the meantime.
    ''' </summary>
    Public Shared Function copyFromPhone(ByVal sourceOnPhone As String, ByVal destinationOnComputer As String, ByRef thisiPhone As PodPhone2.iPhone, ByVal bundleID As String) As Boolean
        Dim busyText = "Copying to computer: " + Path.GetFileName(sourceOnPhone)

        IPEBusyStatusController.sharedInstance.addBusyText(busyText)

        thisiPhone.connectToBundleIfNeeded(bundleID)
        Dim didCopy = thisiPhone.CopyFromDeviceToComputer(sourceOnPhone, destinationOnComputer)
        IPEBusyStatusController.sharedInstance.removeBusyText(busyText)
        Return didCopy

    End Function

    Public Shared Function copyFromPhoneWithOffset(ByVal sourceOnPhone As String, ByVal thisOffset As Integer, ByVal thisLength As Integer, ByRef thisiPhone As PodPhone2.iPhone, ByVal bundle As String) As Byte()
        ' The buffer is allocated before the existence check, so a missing file yields thisLength
        ' zero bytes, and any bytes Read does not fill stay zero; for example, offset 100 and
        ' length 16 return bytes 100 to 115 of the file.
        Dim copiedBytes(thisLength - 1) As Byte
        If thisiPhone.Exists(sourceOnPhone, bundle) Then

            Dim thisFile As PodPhone2.iPhoneFile = PodPhone2.iPhoneFile.OpenRead(thisiPhone, sourceOnPhone)
            Try
                thisFile.Seek(thisOffset, SeekOrigin.Begin)
                thisFile.Read(copiedBytes, 0, thisLength)
                thisFile.Flush()
            Finally
                thisFile.Close()
            End Try
        End If

        Return copiedBytes
    End Function

    Public Shared Function deleteFromPhone(ByVal targetOnPhone As String, ByRef thisiPhone As PodPhone2.iPhone, bundle As String) As Boolean
        ' Picks directory or file deletion based on IsDirectory and returns the library's result.
        If thisiPhone.IsDirectory(targetOnPhone, bundle) Then
            Return thisiPhone.DeleteDirectory(targetOnPhone, True, bundle, True)
        Else
            Return thisiPhone.DeleteFile(targetOnPhone, bundle, True)
        End If

    End Function


    ''' <summary>
    ''' Works like copyFromPhone in the other direction, with the same bundle connection and busy
    ''' text.
    ''' </summary>
    Public Shared Function copyToPhoneAt(ByVal sourceOnPC As String, ByVal destinationOnPhone As String, ByRef thisiPhone As PodPhone2.iPhone, ByVal bundle As String) As Boolean

        Dim busyText = "Copying to device: " + Path.GetFileName(sourceOnPC)

        IPEBusyStatusController.sharedInstance.addBusyText(busyText)

        thisiPhone.connectToBundleIfNeeded(bundle)

        Dim didCopy = thisiPhone.CopyFromComputerToDevice(sourceOnPC, destinationOnPhone)
        IPEBusyStatusController.sharedInstance.removeBusyText(busyText)
        Return didCopy
    End Function

End Class
End Namespace
