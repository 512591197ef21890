' GEDException subtype that adds only a distinct type; both constructors pass the message and
' optional inner exception unchanged.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Class LockException
    Inherits GEDException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
End Namespace
