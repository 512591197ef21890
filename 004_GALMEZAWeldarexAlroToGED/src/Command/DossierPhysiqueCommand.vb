Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Command

Namespace Command
    ''' <summary>
    ''' Groups the clipboard commands that copy or move one physical folder into another folder.
    ''' </summary>
    Public Class DossierPhysiqueCommand

#Region "DupliquerDossierPhysiqueCommand"

        ''' <summary>
        ''' Copies the physical folder identified by ObjectID into DossierDestinationID; the
        ''' constructor only forwards its arguments to ClipboardCommandBase.
        ''' </summary>
        Public Class DupliquerDossierPhysiqueCommand
            Inherits ClipboardCommandBase

            ''' <summary>
            ''' Shared by every instance of this nested class, and only the general Catch in
            ''' Executer writes to it. The move command keeps a separate logger of its own.
            ''' </summary>
            Private Shared m_logger As Logger = LoggingManager.GetLogger()

            Public Sub New _
            (
                ByVal dossierPhysID As Long,
                ByVal dossierPhysDestinationID As Long,
                ByVal usager As String,
                ByVal ConserverClassification As Boolean,
                ByVal objSession As DALSession
            )

                MyBase.New(dossierPhysID, dossierPhysDestinationID,
                           usager, ConserverClassification, objSession)
            End Sub

            Public Overrides Sub Executer()
                Try
                    ' The DAL is resolved on each call to Executer rather than cached, so each run
                    ' builds it from the Session that the base class holds at that moment.
                    Dim dossierPhysiqueDAL As IDossierPhysiqueDAL = _
                        DALFactory.GetDAL(Session, "dossierPhysique")

                    ' If the fetch or the copy fails with one of the five exception types caught
                    ' below, that exception reaches the caller unchanged. Any other failure is
                    ' wrapped in a CommandException.
                    Dim dossierPhys As DossierPhysique = dossierPhysiqueDAL.GetDossierPhysique(Me.ObjectID, True)
                    ' The fetched folder performs the copy itself and receives the command's
                    ' session, so the fetch and the copy go through the same DALSession.
                    dossierPhys.Dupliquer(DossierDestinationID, Usager, ConserverClassification, Session)

                Catch ex As DossierGIDUnitAdmException
                    ' A bare Throw rethrows the exception with its original type and stack trace,
                    ' so callers can react to specific business errors. These clauses must stay
                    ' above the Exception clause, because VB runs the first Catch whose type
                    ' matches.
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
                    ' Any other failure is logged with this fixed French message and rethrown as a
                    ' CommandException. Its message is the inner message prefixed with the command
                    ' name, so "Timeout" becomes "'DupliquerDossierPhysiqueCommand': Timeout", and
                    ' the original is kept as InnerException.
                    Dim errorMsg As String = "L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'DupliquerDossierPhysiqueCommand'"

                    m_logger.Error(errorMsg, ex)
                    Throw New CommandException("'DupliquerDossierPhysiqueCommand': " & ex.Message, ex)
                End Try
            End Sub

        End Class

#End Region

#Region "DeplacerDossierPhysiqueCommand"

        ''' <summary>
        ''' Moves the physical folder identified by ObjectID into DossierDestinationID; apart from
        ''' calling Deplacer instead of Dupliquer, it behaves exactly like the copy command.
        ''' </summary>
        Public Class DeplacerDossierPhysiqueCommand
            Inherits ClipboardCommandBase

            ''' <summary>
            ''' This logger is independent of the copy command's logger, though both come from
            ''' LoggingManager.GetLogger().
            ''' </summary>
            Private Shared m_logger As Logger = LoggingManager.GetLogger()

            Public Sub New _
            (
                ByVal dossierPhysID As Long,
                ByVal dossierPhysDestinationID As Long,
                ByVal usager As String,
                ByVal ConserverClassification As Boolean,
                ByVal objSession As DALSession
            )

                MyBase.New(dossierPhysID, dossierPhysDestinationID,
                           usager, ConserverClassification, objSession)
            End Sub

            Public Overrides Sub Executer()
                Try
                    ' The DAL and the folder come from this command's Session, which is then
                    ' passed on to Deplacer, so the fetch and the move use the same DALSession.
                    Dim dossierPhysiqueDAL As IDossierPhysiqueDAL =
                        DALFactory.GetDAL(Session, "dossierPhysique")

                    Dim dossierPhys As DossierPhysique =
                        dossierPhysiqueDAL.GetDossierPhysique(Me.ObjectID, True)
                    ' Deplacer receives the same four arguments as Dupliquer, in the same order.
                    dossierPhys.Deplacer(DossierDestinationID, Usager, ConserverClassification, Session)

                Catch ex As DossierGIDUnitAdmException
                    ' This is the same pass-through list as in the copy command. Adding a business
                    ' exception type to one command but not the other would make the two commands
                    ' report that error differently.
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
                    Dim errorMsg As String = "L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'DéplacerDossierPhysiqueCommand'"

                    m_logger.Error(errorMsg, ex)
                    ' The prefix here uses the accented name, so an inner message "Timeout"
                    ' becomes "'DéplacerDossierPhysiqueCommand': Timeout".
                    Throw New CommandException("'DéplacerDossierPhysiqueCommand': " & ex.Message, ex)
                End Try
            End Sub

        End Class

#End Region


    End Class


End Namespace
