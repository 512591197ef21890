' Moves a URL record into a destination folder as a clipboard command. The base class holds the
' URL's ID, destination folder, user, classification flag and session. Executer loads the URL
' through the "url" DAL and hands the move to the URL object. Known domain exceptions pass through
' unchanged, and anything else is logged and wrapped in a CommandException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

Namespace Command

    Public Class DéplacerURLCommand
        Inherits ClipboardCommandBase

        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        Public Sub New _
            (
                ByVal urlID As Long,
                ByVal dossierDestinationID As Long,
                ByVal usager As String,
                ByVal ConserverClassification As Boolean,
                ByVal objSession As DALSession
            )

            MyBase.New(urlID, dossierDestinationID,
                usager, ConserverClassification, objSession)
        End Sub

        Public Overrides Sub Executer()
            Try
                Dim urlDAL As IURLDAL = _
                    DALFactory.GetDAL(Session, "url")

                Dim url As [URL] = urlDAL.FetchURL(Me.ObjectID, True)
                url.Deplacer(DossierDestinationID, Usager, ConserverClassification, Session)

            Catch ex As DossierGIDUnitAdmException
                ' Bare Throw keeps the original type and stack trace so callers can catch specific
                ' failures. Catch clauses are tested in order, so these must stay above the
                ' general Exception clause or they would be wrapped.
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
                ' The original exception is kept as the inner exception, both in the log entry and
                ' in the CommandException.
                m_logger.Error("L'erreur suivante s'est produite à " &
                "l'exécution de la commande 'DéplacerURLCommand': " & ex.Message, ex)
                Throw New CommandException("'DéplacerURLCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class

End Namespace
