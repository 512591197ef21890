' GEDException subtype carrying no extra data; both constructors forward the message and optional
' inner exception to the base.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Class VersionDeletionException
    Inherits GEDException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
End Namespace
