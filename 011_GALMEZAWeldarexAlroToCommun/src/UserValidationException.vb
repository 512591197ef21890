''' <summary>
''' A distinct GEDException type that callers can catch on its own; both constructors pass message
''' and inner exception straight to the base class.
''' </summary>
Public Class UserValidationException : Inherits GEDException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
