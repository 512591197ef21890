Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Exception levée lorsqu'il est impossible de supprimer un document car il possède des références
''' </summary>
Public Class ReferencesFoundException
    Inherits DALException

    ''' <summary>
    ''' Inherits DALException, so a handler catching DALException also catches this; catch this type
    ''' first to tell referenced documents apart.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
''' <summary>
''' Exception levée lorsqu'il est impossible de supprimer un document car il possède des tâches associées
''' </summary>
Public Class TaskInProgressFoundException
    Inherits DALException

    ''' <summary>
    ''' Same base as ReferencesFoundException; only the type separates the open-task case from the
    ''' reference case.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
