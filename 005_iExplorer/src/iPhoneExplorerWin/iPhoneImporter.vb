Imports System.Timers
Imports System.Threading.Thread
Namespace iPhoneExplorerWin
''' <summary>
''' Tracks connected devices and wraps device file operations with busy-text updates.
''' </summary>
Public Class iPhoneImporter

    'here is your touchy holder
    Public Shared podManager As PodPhone2.PodPhoneManager
    Private form1Ref As Form1
    Public Delegate Sub iPhoneIsNowConnectedEventHandler(ByRef thisiPhone As PodPhone2.iPhone)
    Public Event iPhoneIsNowConnected As iPhoneIsNowConnectedEventHandler
    Public iTunesDBisLoaded As Boolean = False
    Public Delegate Sub iPhoneIsDisconnectedEventHandler(ByRef thisiPhone As PodPhone2.iPhone)
    Public Event iPhoneIsDisconnected As iPhoneIsDisconnectedEventHandler

    'holds X number of connected devices...
    Public Shared connectedDevices As New ArrayList

    ''' <summary>
    ''' If the manager cannot be created, the main form is closed and podManager stays Nothing.
    ''' </summary>
    Public Sub Initialize(ByRef thisFrom1 As Form1)
        EventLogger.WriteEvent("Initalizing iPhone Listener")
        form1Ref = thisFrom1

        'listner constructor
        'add an event to your iPhoneManager so you can listen for a new connected device
        Try
            'New PhoneManager from imported libary
            'listens to com.apple.mobile.itunes.sdk
            'Just tells us if the phone is connected or not.
            podManager = New PodPhone2.PodPhoneManager(New PodPhone2.ConnectEventHandler(AddressOf iPhoneConnectedHandler), New PodPhone2.ConnectEventHandler(AddressOf iPhoneDisconnectedHandler))
        Catch ex As Exception
            'This is created when Apple Mobile Devce Support is missing from the users computer.  The user must have iTunes installed to have this installed
            'Not sure on records, but seen on XP machines, but it seems to be common on Windows 2000.
            'There is an alternate way to do this, but its beyond the scope of my current requirements.  Need to be able to check OS version.
            MsgBox("Error initializing iPhone manager framework.  Please make sure that you have iTunes installed.  If problem presists, try rebooting your computer and/or reinstalling iTunes." & vbCrLf & vbCrLf & "ERROR: " & ex.ToString)
            Form1.Close()
            Exit Sub
        End Try

    End Sub
    Private Sub iPhoneConnectedHandler(ByVal sender As Object, ByVal args As PodPhone2.ConnectEventArgs)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''' Its recommended DONT DO ERROR HANDLING HERE !'''''''''''''''''''''''''' 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        EventLogger.WriteEvent("iPhone Device Connected.")

        ' Added before the connect attempt and removed after it, whether or not the connection
        ' succeeded.
        Dim busyText As String = "Connecting to device.."
        IPEBusyStatusController.addBusyText(busyText)

        Dim newPhone As New PodPhone2.iPhone

        EventLogger.WriteEvent("Connecting to com.apple.afc or afc2")
        ' A phone is listed and announced only when ConnectToPhone returns True.
        If newPhone.ConnectToPhone(args, My.Settings.allowAFC2) Then
            connectedDevices.Add(newPhone)
            RaiseEvent iPhoneIsNowConnected(newPhone)
        End If
        IPEBusyStatusController.removeBusyText(busyText)

    End Sub

    Private Sub getIPhoneDriveInfo()

    End Sub

    ''' <summary>
    ''' The disconnected event fires even when no listed phone matches; its argument is then
    ''' Nothing, so handlers must accept Nothing.
    ''' </summary>
    Private Sub iPhoneDisconnectedHandler(ByVal sender As Object, ByVal args As PodPhone2.ConnectEventArgs)
        'found thant in this libary onDisconnect can be called although the phone is NOT connected to this computer.
        'Have to have a custom method to check if the phone was connected first, then disconnect.

        Dim busyText As String = "Disconnecting device..."
        IPEBusyStatusController.addBusyText(busyText)

        'get the disconnecting iPhone
        Dim thisOldiPhone As PodPhone2.iPhone = Nothing

        For Each iPhone As PodPhone2.iPhone In connectedDevices
            ' Devices are matched by the device handle carried in the event args, not by object
            ' identity.
            If iPhone.eventArgsContainDeviceHandle(args) Then
                thisOldiPhone = iPhone
                Exit For
            End If
        Next

        If thisOldiPhone IsNot Nothing Then connectedDevices.Remove(thisOldiPhone)

        'trigger the dissconnected phone out.
        RaiseEvent iPhoneIsDisconnected(thisOldiPhone)
        IPEBusyStatusController.removeBusyText(busyText)

    End Sub

    Public Shared Function copyFromPhone(ByVal sourceOnPhone As String, _
                                         ByVal destinationOnComputer As String, _
                                         ByRef thisiPhone As PodPhone2.iPhone, _
                                         ByVal bundleID As String) As Boolean
        'string, filename to 
        Dim busyText As String = "Copying to computer: " & IO.Path.GetFileName(sourceOnPhone)
        IPEBusyStatusController.addBusyText(busyText)

        ' The bundle connection is made before the copy so the copy runs against that bundle.
        thisiPhone.connectToBundleIfNeeded(bundleID)

        Dim returningValue As Boolean = thisiPhone.CopyFromDeviceToComputer(sourceOnPhone, destinationOnComputer)

        IPEBusyStatusController.removeBusyText(busyText)
        Return returningValue
    End Function

    Public Shared Function copyFromPhoneWithOffset(ByVal sourceOnPhone As String, _
                                         ByVal thisOffset As Integer, _
                                         ByVal thisLength As Integer, _
                                         ByRef thisiPhone As PodPhone2.iPhone, _
                                         ByVal bundle As String) As Byte()
        ' The array always has thisLength bytes, so thisLength 16 gives 16 bytes and 0 gives an
        ' empty array. If the file is missing, or Read fills fewer, the rest stays zero.
        Dim returnBytes(thisLength - 1) As Byte
        Dim thisPhoneFile As PodPhone2.iPhoneFile

        If thisiPhone.Exists(sourceOnPhone, bundle) Then
            thisPhoneFile = PodPhone2.iPhoneFile.OpenRead(thisiPhone, sourceOnPhone)
            Try
                ' The offset is counted from the start of the file.
                thisPhoneFile.Seek(thisOffset, IO.SeekOrigin.Begin)
                thisPhoneFile.Read(returnBytes, 0, thisLength)
                thisPhoneFile.Flush()
            Finally
                thisPhoneFile.Close()
            End Try
        End If

        Return returnBytes
    End Function

    ''' <summary>
    ''' Unlike the copy methods, this shows no busy text.
    ''' </summary>
    Public Shared Function deleteFromPhone(ByVal targetOnPhone As String, _
                                           ByRef thisiPhone As PodPhone2.iPhone, _
                                           bundle As String) As Boolean

        'for a folder, call DeleteDirectory
        If thisiPhone.IsDirectory(targetOnPhone, bundle) Then
            ' Folders and files need different delete calls.
            Return thisiPhone.DeleteDirectory(targetOnPhone, True, bundle, True)
        Else
            Return thisiPhone.DeleteFile(targetOnPhone, bundle, True)
        End If

    End Function

    Public Shared Function copyToPhoneAt(ByVal sourceOnPC As String, _
                                         ByVal destinationOnPhone As String, _
                                         ByRef thisiPhone As PodPhone2.iPhone, _
                                         bundle As String) As Boolean

        Dim busyText As String = "Copying to device: " & IO.Path.GetFileName(sourceOnPC)
        IPEBusyStatusController.addBusyText(busyText)

        ' The bundle connection is made before the copy so the copy runs against that bundle.
        thisiPhone.connectToBundleIfNeeded(bundle)

        Dim returningValue As Boolean = thisiPhone.CopyFromComputerToDevice(sourceOnPC, destinationOnPhone)

        IPEBusyStatusController.removeBusyText(busyText)
        Return returningValue
    End Function
End Class
End Namespace
