Imports System.IO
Imports System.Text

Namespace iExplorer
Public Class Utils

    ''' <summary>
    ''' The last part of a device path as a file name for this computer: device names come
    ''' decomposed (NFD), so they are composed again, and characters the computer does not allow
    ''' in a file name become "_". "Phone/Media/DCIM/Cafe&#769;.jpg" gives "Café.jpg".
    ''' </summary>
    Public Shared Function getInternationalFileName(ByVal devicePath As String) As String
        Dim fileName As String = devicePath.Substring(devicePath.LastIndexOf("/") + 1).Normalize(NormalizationForm.FormC)
        For Each c As Char In Path.GetInvalidFileNameChars
            fileName = fileName.Replace(c, "_"c)
        Next
        Return fileName
    End Function

    ''' <summary>
    ''' Returns the path unchanged when nothing is there; else the first of "name 1.ext",
    ''' "name 2.ext", ... that is free.
    ''' </summary>
    Public Shared Function incrementPathIfItExists(ByVal thisPath As String) As String
        Dim folder As String = Path.GetDirectoryName(thisPath)
        Dim name As String = Path.GetFileNameWithoutExtension(thisPath)
        Dim ext As String = Path.GetExtension(thisPath)
        Dim newPath As String = thisPath
        Dim counter As Integer = 0
        Do While File.Exists(newPath) Or Directory.Exists(newPath)
            counter += 1
            newPath = Path.Combine(folder, name + " " + CStr(counter) + ext)
        Loop
        Return newPath
    End Function

    ''' <summary>
    ''' The query string that tells the website a visit came from this program and its version.
    ''' </summary>
    Public Shared Function utmString() As String
        Return "?utm_source=" + Uri.EscapeDataString(My.Application.Info.ProductName) + "&utm_medium=software&utm_campaign=" + Uri.EscapeDataString(My.Application.Info.Version.ToString)
    End Function

    ''' <summary>
    ''' Opens the address in the browser. Mono's shell execute can't open an address, so on Unix
    ''' the desktop's opener (xdg-open) is asked.
    ''' </summary>
    Public Shared Sub launchWebsite(ByVal url As String)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                System.Diagnostics.Process.Start("xdg-open", url)
            Else
                System.Diagnostics.Process.Start(url)
            End If
        Catch ex As Exception
            MsgBox("Couldn't open URL" & vbCrLf & url & vbCrLf & vbCrLf & ex.ToString)
        End Try
    End Sub

End Class
End Namespace
