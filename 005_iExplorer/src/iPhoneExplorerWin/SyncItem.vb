' Plain record pairing a file's device and local paths with each side's modification date.
Namespace iPhoneExplorerWin
Public Class SyncItem
    Public fileName As Object
    Public iPhoneFilePath As String = ""
    Public iPhoneModDate As Date
    Public localFilePath As String = ""
    Public localModDate As Date

    Public dateComapre As Integer = -1

End Class
End Namespace
