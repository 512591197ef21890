Namespace DAL

#Region "Classes"

    ''' <summary>
    ''' Exception class levée lorsqu'une violation survient lors de la sauvegarde d'une clé unique
    ''' </summary>
    Public Class CodeClassificationValidationException
        Inherits ApplicationException

        ''' <summary>
        ''' No parameterless constructor exists, so every throw must supply a message.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' This overload keeps the underlying failure, such as a database error, reachable through
        ''' InnerException.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Exception class levée lorsqu'une violation survient lors de la sauvegarde d'une clé unique
    ''' </summary>
    Public Class CodeClassificationValidationCodeExistantException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Exception class levée lorsqu'une violation survient lors de la sauvegarde d'une clé unique
    ''' </summary>
    Public Class CodeClassificationContenuException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Informer que le modèle de métadonnée n'est pas valide.
    ''' </summary>
    Public Class ModeleMetadonneeValidationException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class


    ''' <summary>
    ''' Like every class in this file it derives from ApplicationException, so one catch of
    ''' ApplicationException handles all of them.
    ''' </summary>
    Public Class RegleConservationValidationException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class


    ''' <summary>
    ''' Like the other classes here, it carries only a message and an optional inner exception, with
    ''' no extra data.
    ''' </summary>
    Public Class SubdGroupConstraintException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class
#End Region

End Namespace
