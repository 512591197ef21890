' Duplicates a stored URL entry into another folder. Executer loads the URL by ObjectID through
' the url DAL and calls its Dupliquer method with the destination folder, user and classification
' choice kept by ClipboardCommandBase. Unlike the version commands, it opens no transaction of its
' own and works on the base class's Session.
#Region " Imports "
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

#End Region

Namespace Command

    Public Class DupliquerURLCommand
        Inherits ClipboardCommandBase

        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Constructeur.
        ''' </summary>
        ''' <param name="urlID">ID du document à dupliquer.</param>
        ''' <param name="dossierDestinationID">ID du dossier destination.</param>
        ''' <param name="usager">Usager effectuant l'action.</param>
        ''' <param name="objSession">Session principale.</param>
        ''' --------------------------------------------------------------------------
        Public Sub New(ByVal urlID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, _
                        ByVal objSession As DALSession)
            ' All arguments, including whether to keep the classification, go to
            ' ClipboardCommandBase and are read back in Executer through its ObjectID,
            ' DossierDestinationID, Usager, ConserverClassification and Session members.
            MyBase.New(urlID, dossierDestinationID, usager, ConserverClassification, objSession)
        End Sub

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Exécute la commande.
        ''' </summary>
        ''' --------------------------------------------------------------------------
        Public Overrides Sub Executer()
            Dim lUrlDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IURLDAL = CType(Commun.Command.AbstractCommand.DALFactory.GetDAL(Session, "url"), GALMEZA.Weldarex.AlroTo.GED.DAL.IURLDAL)

            Try
                Dim lUrl As URL = lUrlDAL.FetchURL(ObjectID, True)
                lUrl.Dupliquer(DossierDestinationID, Usager, ConserverClassification, Session)
            Catch tEx As DossierGIDUnitAdmException
                ' These domain exceptions pass through unlogged and unwrapped so callers can
                ' handle each type; their catches must stay ahead of the general Exception
                ' handler.
                Throw
            Catch rEx As RecordInexistantException
                Throw
            Catch uEx As UnitAdmInexistantException
                Throw
            Catch ec As GALMEZA.Weldarex.AlroTo.GED.DAL.RegleConservationValidationException
                Throw
            Catch ev As Commun.DAL.ErreurValidationMetadonneeException
                Throw
            Catch ex As Exception
                ' Only unexpected errors are logged, then wrapped in a CommandException.
                m_logger.Error("L'erreur suivante s'est produite à l'exécution de la commande 'DupliquerURLCommand': " + ex.Message, ex)
                Throw New Commun.Command.CommandException("'DupliquerURLCommand': " + ex.Message, ex)
            End Try
        End Sub
    End Class
End Namespace
