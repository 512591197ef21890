#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Microsoft.Graph
Imports GALMEZA.Weldarex.AlroTo.Commun

#End Region

Namespace Command

    ''' <summary>
    ''' Classe permettant de supprimer un document
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SupprimerDocumentCommand
        Inherits AbstractCommand

#Region " Members "
        Private mObjSession As DALSession
        Private mFichierID As Long

#End Region

#Region " Methods "

        ''' <summary>
        ''' Constructeur du document à supprimer
        ''' </summary>
        ''' <param name="objFichier">Document</param>
        ''' <remarks></remarks>
        Public Sub New(objFichier As Fichier, objSession As DALSession)
            ' Only the ID is kept. The record is reloaded inside the transaction when the command
            ' runs.
            mFichierID = objFichier.ID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Constructeur du document à supprimer
        ''' </summary>
        ''' <param name="fichierID">ID du document</param>
        ''' <remarks></remarks>
        Public Sub New(fichierID As Long, objSession As DALSession)
            mFichierID = fichierID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Execute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            Dim lTransactionLocale As Boolean

            Try
                ' Entreprendre une transaction dans la base de données
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lTransactionLocale = True
                    mObjSession.BeginTransaction()
                End If


                Dim objFichier = Fichier.GetFichier(mFichierID, mObjSession)


                ' Traitement pour supprimer le document dans Office365
                If (objFichier.Microsoft365File) Then

                    Dim dataManager As GraphDataManager
                    Dim GraphClient As GraphAPIClient
                    Dim ContainerDossier As Dossier

                    ' The Microsoft 365 item is deleted with the Graph client of the containing
                    ' folder's creator, not of the current user.
                    ContainerDossier = Dossier.GetDossier(objFichier.IDParent, mObjSession)
                    dataManager = New GraphDataManager()
                    GraphClient = dataManager.GetUserGraphClient(ContainerDossier.CreerPar)

                    ' This task is not awaited. The database delete and commit go ahead without
                    ' it, and a failure in it does not roll the transaction back.
                    System.Threading.Tasks.Task.Run(Async Function()
                                 Return Await dataManager.DeleteDriveItem(GraphClient, ContainerDossier.IdDrive, objFichier.Microsoft365ID, ContainerDossier.IsOneDriveFolder).ConfigureAwait(False)
                             End Function)
                End If

                ' Supprimer le document dans la base de données
                objFichier.Delete(mObjSession)

                'Faire un commit de la transaction locale
                If lTransactionLocale Then
                    mObjSession.CommitTransaction()
                End If
            Catch ex As DeleteFromFormFolderException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If

                ' This is replaced by a new exception carrying the message stored under
                ' FormInUseInScheduleExceptionDelete. The original exception is not attached.
                Throw New DeleteFromFormFolderException(DALException.GetErrorMessage("FormInUseInScheduleExceptionDelete"))
            Catch ex As DALException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If

                ' DALException is rethrown unchanged after rollback. Any other exception is
                ' wrapped in a CommandException.
                Throw
            Catch ex As Exception
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If

                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'SupprimerDocument': " & ex.Message, ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
