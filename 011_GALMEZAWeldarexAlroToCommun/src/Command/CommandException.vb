Namespace Command
    ''' <summary>
    ''' Failure of a command (AbstractCommand.Executer).
    ''' </summary>
    <Serializable()> _
    Public Class CommandException
        Inherits Exception

        ''' <summary>
        ''' The message becomes Exception.Message unchanged, and InnerException stays Nothing.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Keeps the underlying failure as InnerException, so its type and stack trace survive the
        ''' wrap.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class
End Namespace
