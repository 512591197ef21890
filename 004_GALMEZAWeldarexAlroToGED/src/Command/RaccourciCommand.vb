Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

Namespace Command

    ''' <summary>
    ''' Moves the shortcut identified by ObjectID into DossierDestinationID, using the fields
    ''' inherited from ClipboardCommandBase.
    ''' </summary>
    Public Class DéplacerRaccourciCommand
        Inherits ClipboardCommandBase

        ''' <summary>
        ''' Shared by all instances of this command and initialised once with the class.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        Public Sub New _
                (
                    ByVal raccourciID As Long,
                    ByVal dossierDestinationID As Long,
                    ByVal usager As String,
                    ByVal ConserverClassification As Boolean,
                    ByVal objsession As DALSession
                )

            ' raccourciID is passed first, so it becomes the base ObjectID that Executer reads.
            MyBase.New(raccourciID, dossierDestinationID,
                       usager, ConserverClassification, objsession)
        End Sub


        Public Overrides Sub Executer()
            Try
                ' The factory key must match a registered name. The result is converted to
                ' IRaccourciDAL implicitly, and a failed conversion ends in the general handler as
                ' a CommandException.
                Dim raccourciDAL As IRaccourciDAL =
                   DALFactory.GetDAL(Session, "raccourci")

                Dim raccourci As Raccourci = raccourciDAL.FetchRaccourci(Me.ObjectID, True)
                ' The shortcut receives the command's session, so the fetch and the move share one
                ' DALSession.
                raccourci.Deplacer(Me.DossierDestinationID, Me.Usager, Me.ConserverClassification, Me.Session)

            Catch ex As RecordInexistantException
                ' Only two exception types pass through here, fewer than in the email and link
                ' commands. A DossierGIDUnitAdmException, UnitAdmInexistantException or
                ' RegleConservationValidationException raised during this move is logged and
                ' wrapped in a CommandException.
                Throw

            Catch ex As ErreurValidationMetadonneeException
                Throw

            Catch ex As Exception
                ' Logging happens before the wrap, so the failure is recorded even if the caller
                ' swallows the CommandException.
                m_logger.Error("L'erreur suivante s'est produite à " &
                "l'exécution de la commande 'DéplacerRaccourciCommand': " & ex.Message, ex)
                Throw New CommandException("'DéplacerRaccourciCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class


    ''' <summary>
    ''' Copies the shortcut identified by ObjectID into DossierDestinationID; its exception handling
    ''' matches the move command.
    ''' </summary>
    Public Class DupliquerRaccourciCommand
        Inherits ClipboardCommandBase

        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        Public Sub New _
                (
                    ByVal raccourciID As Long,
                    ByVal dossierDestinationID As Long,
                    ByVal usager As String,
                    ByVal ConserverClassification As Boolean,
                    ByVal objSession As DALSession
                )

            MyBase.New(raccourciID, dossierDestinationID,
                       usager, ConserverClassification, objSession)
        End Sub


        Public Overrides Sub Executer()

            Try
                Dim raccourciDAL As IRaccourciDAL =
                    DALFactory.GetDAL(Session, "raccourci")

                ' If FetchRaccourci returns Nothing, the Dupliquer call raises
                ' NullReferenceException, which the general handler logs and wraps.
                Dim raccourci As Raccourci = raccourciDAL.FetchRaccourci(Me.ObjectID, True)
                ' The copy uses the same DALSession as the fetch above.
                raccourci.Dupliquer(Me.DossierDestinationID, Me.Usager, Me.ConserverClassification, Me.Session)

            Catch ex As RecordInexistantException
                ' These Catch clauses must stay above Catch ex As Exception, because VB uses the
                ' first match. The bare Throw keeps the original stack trace.
                Throw

            Catch ex As ErreurValidationMetadonneeException
                Throw

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " &
                "l'exécution de la commande 'DupliquerRaccourciCommand': " & ex.Message, ex)
                ' The message is prefixed with the command name, and the original exception is
                ' kept as InnerException.
                Throw New CommandException("'DupliquerRaccourciCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class

End Namespace
