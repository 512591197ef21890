' Two exception types derived from DALException that only forward a message, and optionally an
' inner exception, to the base constructor; they add no state, so callers tell them apart by type
' alone.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Microsoft.VisualBasic

Public Class CirculationFoundException
    Inherits DALException
    Public Sub New(ByVal message As String)
        MyBase.New(message)

    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

Public Class ChildRecordFoundException
    Inherits DALException
    Public Sub New(ByVal message As String)
        MyBase.New(message)

    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
