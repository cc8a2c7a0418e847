' Holds one file's device and local paths and modification times for comparison.
Imports System
Namespace iExplorer
Public Class SyncItem
    Public fileName
    Public iPhoneFilePath As String = ""
    Public iPhoneModDate As DateTime
    Public localFilePath As String = ""
    Public localModDate As DateTime
    Public dateComapre As Integer = -1
End Class
End Namespace
