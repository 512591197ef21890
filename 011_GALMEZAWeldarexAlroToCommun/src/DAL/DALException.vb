Namespace DAL
    ''' <summary>
    ''' Failure of the data access layer. The messages shown to users for the cases the callers
    ''' single out are kept in the resource DALErrorMessages, under the name of the case.
    ''' </summary>
    <Serializable()> _
    Public Class DALException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' The message of the resource DALErrorMessages stored under key, in the current UI
        ''' culture; the key itself when the resource has no such entry.
        ''' </summary>
        Public Shared Function GetErrorMessage(ByVal key As String) As String
            Dim message As String = My.Resources.DALErrorMessages.ResourceManager.GetString(key)
            If message Is Nothing Then
                Return key
            End If
            Return message
        End Function

    End Class
End Namespace
