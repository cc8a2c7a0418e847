' Declares an empty class visible only within its own assembly.
Namespace iExplorer
Friend Class DLG_ChangeRootDirectory

End Class
End Namespace
