' Fills a connected iPhone's free space with random files of about 1 MiB each under /DCIM/iWipe/,
' then deletes that directory. updateIWipeStatus snapshots iPhoneImporter.connectedDevices into
' the combo box and a parallel list, and enables wiping only when registered. The wipe button
' starts beginWipe on a worker thread, which writes progress into shared fields and raises
' updateStatusEvent; its handler marshals onto the UI thread to show them.
Imports System.IO

Namespace iExplorer
Public Class iWipe
    Private deviceList As List(Of PodPhone2.iPhone)
    ''' <summary>
    ''' 1024 × 1024; each random file is about this size, and free space is counted in these units.
    ''' </summary>
    Dim MB_BYTES As Integer = 1048576
    Dim selectedDevice As PodPhone2.iPhone
    Private totalFilesToCreate As Integer = 0
    Private currentFile As Integer = 0
    Private statusStr As String = "Busy..."
    Delegate Sub thisDelSub()
    Private Sub iWipe_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        updateIWipeStatus()

    End Sub


    Public Sub updateIWipeStatus()
        deviceList = New List(Of PodPhone2.iPhone)
        ComboBox1.Items.Clear()

        For Each iphone As PodPhone2.iPhone In iPhoneImporter.connectedDevices
            ComboBox1.Items.Add(iphone.deviceName)
            deviceList.Add(iphone)
        Next
        If ComboBox1.Items.Count > 0 Then
            ComboBox1.SelectedIndex = 0
        End If
        enableIWipe(iWipeRegisterDLG.isIWipeRegistered())
    End Sub

    Public Sub enableIWipe(ByVal enable As Boolean)
        If enable Then
            Me.Text = "iWipe"
            btn_Wipe.Enabled = True
            btn_unlockIWipe.Visible = False

        Else
            btn_Wipe.Enabled = False
            btn_unlockIWipe.Visible = True
            Me.Text = "iWipe - UNREGISTERED"
        End If


    End Sub


    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Done.Click
        Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Wipe.Click
        If deviceList.Count <= 0 Then
            MsgBox("No devices connected.")
            Exit Sub
        End If
        ' deviceList is filled in the same order as the combo box items, so the selected index
        ' picks the matching phone.
        selectedDevice = deviceList(ComboBox1.SelectedIndex)
        lbl_status.Text = "Filling device with random bytes..."
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100
        ProgressBar1.Value = 0
        btn_Wipe.Enabled = False
        ' The wipe runs off the UI thread, and the button stays disabled until updateStatus sees
        ' "Done!".
        Dim iwipeThread As New System.Threading.Thread(AddressOf beginWipe)
        iwipeThread.Start()


    End Sub
    Private Sub beginWipe()

        selectedDevice.CreateDirectory("/DCIM/iWipe/")
        ' CInt rounds to whole MiB, and the loop stops at count - 3: with 10 MiB free, files 0 to
        ' 7 are written, and with under 3 MiB none are.
        Dim iterateFileCount As Integer = CInt(selectedDevice.getFreeDeviceCapacity() / MB_BYTES)
        totalFilesToCreate = iterateFileCount
        Dim iteratedFileCount As Integer = 0
        For i As Integer = 0 To iterateFileCount - 3
            statusStr = "Filling device with random bytes..." + currentFile.ToString + " of " + totalFilesToCreate.ToString

            currentFile = i
            ' Groups files into directories of about 100; CInt rounds half to even, so i = 0..49
            ' go to F1 and i = 50 goes to F2.
            iteratedFileCount = CInt((i / 100) + 1)
            RaiseEvent updateStatusEvent()

            Dim tmpFile As String = makeLocalRandomFile()
            Dim baseDir As String = "/DCIM/iWipe/F" + iteratedFileCount.ToString
            selectedDevice.CreateDirectory(baseDir)
            Dim didCopy As Boolean = selectedDevice.CopyFromComputerToDevice(tmpFile, baseDir + "/tempFile" + i.ToString)
            File.Delete(tmpFile)

            ' A failed copy always ends the loop, but the error box appears only when more than 30
            ' MiB is still free, so a failure on a nearly full device ends silently.
            If Not didCopy Then
                If selectedDevice.getFreeDeviceCapacity / MB_BYTES > 30 Then
                    If True Then
                        MsgBox("Error copying temp file")
                    End If
                    Exit For
                Else
                    Exit For

                End If
            End If
        Next
        statusStr = "Cleaning up..."

        RaiseEvent updateStatusEvent()
        selectedDevice.DeleteDirectory("/DCIM/iWipe/", True, "com.apple.afc", False)

        statusStr = "Done!"
        currentFile = totalFilesToCreate
        RaiseEvent updateStatusEvent()




    End Sub
    Private Event updateStatusEvent()
    Private Sub updateStatus() Handles Me.updateStatusEvent
        If lbl_status.InvokeRequired Then
            lbl_status.Invoke(New thisDelSub(AddressOf updateStatus))
            Exit Sub
        End If
        lbl_status.Text = statusStr
        If totalFilesToCreate > 0 Then
            ' The Double is stored in the Integer Value, so file 25 of 200 gives 12.5, rounded to
            ' 12; a zero total skips this and avoids dividing by zero.
            ProgressBar1.Value = currentFile / totalFilesToCreate * 100
        End If
        If statusStr = "Done!" Then
            btn_Wipe.Enabled = True
        End If
        lbl_status.Refresh()
        ProgressBar1.Refresh()
    End Sub
    Private Function makeLocalRandomFile() As String
        Dim rng As New Random()
        Dim tempFile As String = System.IO.Path.GetTempFileName()
        Dim stream As New FileStream(tempFile, FileMode.Create)
        Dim bytes As Byte()
        ' An upper bound of 64 gives 65 bytes, and writing stops once the stream reaches 1 MiB, so
        ' the file ends at 1048580 bytes after 16132 chunks.
        ReDim bytes(64)
        Try
            While stream.Length < MB_BYTES

                rng.NextBytes(bytes)

                stream.Write(bytes, 0, bytes.Length)
            End While
        Catch
            stream.Close()
            File.Delete(tempFile)
            Throw
        End Try
        stream.Close()
        Return tempFile
    End Function

    Private Sub btn_unlockIWipe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_unlockIWipe.Click
        Dim registerDLG As New iWipeRegisterDLG
        registerDLG.parentDLG = Me
        registerDLG.ShowDialog()
    End Sub
End Class
End Namespace
