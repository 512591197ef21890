''' <summary>
''' Defines two exception types, one for indexing failures and one for index compression failures.
''' Each takes a message and, optionally, the inner exception that caused it, and passes both
''' unchanged to ApplicationException.
''' </summary>
Public Class IndexationException

    Inherits ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

''' <summary>
''' A separate type, so callers can catch compression failures apart from other indexing failures.
''' </summary>
Public Class IndexCompressionException

    Inherits ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
