' Echoes each message to the console. If the desktop-log setting is on, it also appends the
' message with the local time to a desktop text file.
Imports System.IO
Namespace iExplorer
Public Class EventLogger

    Public Shared Sub WriteEvent(ByVal thisString As String)

        Dim writeTextHere As StreamWriter

        Console.WriteLine(thisString)

        If My.Settings.writeEventLogToDesktop = False Then Exit Sub

        Try

            ' Passing True appends to an existing file instead of overwriting it.
            writeTextHere = New StreamWriter(Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "iPhoneExplorerLog.txt"), True)

            writeTextHere.WriteLine(DateTime.Now.ToLongTimeString() & " - " & thisString)

            writeTextHere.Close()


        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
