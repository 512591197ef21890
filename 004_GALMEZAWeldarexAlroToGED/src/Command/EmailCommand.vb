Option Explicit On 
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

Namespace Command

    ''' <summary>
    ''' Moves the email identified by ObjectID into DossierDestinationID, passing the user, the
    ''' classification choice and the session on to the email object.
    ''' </summary>
    Public Class DéplacerEmailCommand
        Inherits ClipboardCommandBase

        ''' <summary>
        ''' Shared, so one logger serves every instance of this class and is obtained once, when the
        ''' class is first used.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        Public Sub New _
            (
                ByVal EmailID As Long,
                ByVal dossierDestinationID As Long,
                ByVal usager As String,
                ByVal ConserverClassification As Boolean,
                ByVal objSession As DALSession
            )

            ' The base constructor stores these values, and Executer later reads them back as
            ' ObjectID, DossierDestinationID, Usager, ConserverClassification and Session.
            MyBase.New(EmailID, dossierDestinationID,
                usager, ConserverClassification, objSession)
        End Sub

        Public Overrides Sub Executer()
            Try
                ' The key must match the name registered with the factory. The result is assigned
                ' without a cast, so if it does not implement IEmailDAL the conversion fails at
                ' run time and the general handler wraps it in a CommandException.
                Dim emailDAL As IEmailDAL = _
                DALFactory.GetDAL(Session, "Email")

                ' If the fetch returns Nothing, the next call throws NullReferenceException, which
                ' the general handler logs and wraps.
                Dim Email As Email = emailDAL.FetchEmail(Me.ObjectID, True)
                ' The email receives the command's session, so the fetch and the move use the same
                ' DALSession.
                Email.Deplacer(DossierDestinationID, Usager, ConserverClassification, Session)

            Catch ex As DossierGIDUnitAdmException
                ' VB tries each Catch in order and uses the first match, so these specific
                ' handlers must stay above Catch ex As Exception. A bare Throw rethrows with the
                ' original stack trace.
                Throw

            Catch ex As RecordInexistantException
                Throw

            Catch ex As UnitAdmInexistantException
                Throw

            Catch ex As RegleConservationValidationException
                Throw

            Catch ex As ErreurValidationMetadonneeException
                Throw

            Catch ex As Exception
                ' Only wrapped exceptions are logged here. The five rethrown types leave this
                ' command without a log entry.
                m_logger.Error("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'DéplacerEmailCommand': " & ex.Message, ex)
                Throw New CommandException("'DéplacerEmailCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class
    ''' <summary>
    ''' Copies the email identified by ObjectID into DossierDestinationID; its exception handling
    ''' matches the move command.
    ''' </summary>
    Public Class DupliquerEmailCommand
        Inherits ClipboardCommandBase

        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        Public Sub New _
                (
                    ByVal EmailID As Long,
                    ByVal dossierDestinationID As Long,
                    ByVal usager As String,
                    ByVal ConserverClassification As Boolean,
                    ByVal objSession As DALSession
                )

            MyBase.New(EmailID, dossierDestinationID,
                       usager, ConserverClassification, objSession)
        End Sub

        Public Overrides Sub Executer()
            Try
                Dim emailDAL As IEmailDAL = _
                    DALFactory.GetDAL(Session, "Email")

                Dim Email As Email = emailDAL.FetchEmail(Me.ObjectID, True)
                ' The copy goes through the same DALSession as the fetch above.
                Email.Dupliquer(DossierDestinationID, Usager, ConserverClassification, Session)

            Catch ex As DossierGIDUnitAdmException
                ' The same ordering rule as the move command applies: these handlers must come
                ' before the general Catch.
                Throw

            Catch ex As RecordInexistantException
                Throw

            Catch ex As UnitAdmInexistantException
                Throw

            Catch ex As RegleConservationValidationException
                Throw

            Catch ex As ErreurValidationMetadonneeException
                Throw

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'DupliquerEmailCommand': " & ex.Message, ex)
                ' The original exception is kept as InnerException, so callers can still reach its
                ' type and stack trace.
                Throw New CommandException("'DupliquerEmailCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class

End Namespace
