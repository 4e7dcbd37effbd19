' Stand-in for System.Security.Permissions.FileIOPermission, compiled into cdwscl where the OS is
' not Windows: Mono's own refuses the installer's Windows paths ("C:\...") as not absolute. Like
' the Windows one, it takes a path that is rooted, with or without a drive letter, and throws
' ArgumentException for any other. The installer never demands it.
Namespace Global.System.Security.Permissions

    Friend Class FileIOPermission

        Public Sub New(ByVal access As FileIOPermissionAccess, ByVal path As String)
            AddPathList(access, path)
        End Sub

        Public Sub AddPathList(ByVal access As FileIOPermissionAccess, ByVal path As String)
            If Not (IO.Path.IsPathRooted(path) OrElse path Like "[A-Za-z]:\*") Then
                Throw New ArgumentException("Absolute path information is required.", "path")
            End If
        End Sub

    End Class

End Namespace
