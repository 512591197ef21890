' Stand-in for Pri.LongPath.Directory (long-path file access on Windows), which no registry serves.
' Only the member part 012 calls; it hands on to System.IO.Directory, which on Mono has no
' 260-character limit.

Public NotInheritable Class Directory

    Private Sub New()
    End Sub

    Public Shared Function CreateDirectory(ByVal path As String) As System.IO.DirectoryInfo
        Return System.IO.Directory.CreateDirectory(path)
    End Function

End Class
