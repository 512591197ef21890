' Deletes one version of a document, by its ID, within a DAL transaction. It then refreshes the
' document object's icon from whichever version is current afterwards and logs a modification
' event. Executer reads the version and the current version's ID before deleting. It refuses the
' deletion when the DAL says the document cannot lose a version or the version is locked. When the
' deleted version was the current one, it sends an indexing request. Version-deletion errors reach
' the caller unchanged, while other errors are wrapped.
#Region " Imports "
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

#End Region

Namespace Command

    ''' --------------------------------------------------------------------------
    ''' <summary>
    '''   Cette classe représente une commande visant à supprimer une version d'un document.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Public Class SupprimerVersionDocumentCommand
        Inherits AbstractCommand


        Private mObjSession As DALSession
        Private mVersionFichierID As Long


        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Instancie la commande à vide en précisant les paramètres d'appel du
        '''   constructeurs de la classe de base.
        ''' </summary>
        ''' <param name="objVersionFichier">La version du document à supprimer.</param>
        ''' <param name="objSession">Session principale.</param>
        ''' --------------------------------------------------------------------------
        Public Sub New(ByVal objVersionFichier As VersionFichier, ByVal objSession As DALSession)
            ' Only the version's ID is kept; Executer reloads the version from the DAL.
            MyBase.New()
            mVersionFichierID = objVersionFichier.ID
            mObjSession = objSession
        End Sub

        Public Sub New(ByVal versionFichierID As Long, ByVal objSession As DALSession)
            MyBase.New()
            mVersionFichierID = versionFichierID
            mObjSession = objSession
        End Sub

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Exécute l'opération de suppression.
        ''' </summary>
        ''' --------------------------------------------------------------------------
        Public Overrides Sub Executer()
            Dim lNewTransaction As Boolean
            Dim lVersionFichier As VersionFichier = Nothing
            Dim lDocumentID As Long
            Dim lConventionID As Long
            Dim lVersionFichierCouranteID As Long
            Try
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lNewTransaction = True
                    mObjSession.BeginTransaction()
                End If

                Dim lDALDocument As GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL = CType(Commun.Command.AbstractCommand.DALFactory.GetDAL(mObjSession, "document"), GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL)

                ' The document and convention IDs are copied out before deletion because they are
                ' still needed afterwards.
                lVersionFichier = lDALDocument.FetchVersionFichier(mVersionFichierID, True)
                lDocumentID = lVersionFichier.IdFichier
                lConventionID = lVersionFichier.IdConvention
                ' The current version's ID is captured now because the deletion below can change
                ' which version is current; comparing it with mVersionFichierID decides whether
                ' reindexing runs.
                lVersionFichierCouranteID = lDALDocument.FetchVersionFichierCourrante(lDocumentID, True, False).ID

                ' This check comes before the lock test, so when the DAL refuses deletion that
                ' message is reported even for a locked version.
                If Not lDALDocument.CanDeleteVersionFromDocument(lDocumentID) Then
                    Throw New GED.DAL.VersionDeletionException("Il doit toujours y avoir au moins une version d'un document dans le système, de même qu'il est impossible de supprimer une version non-verrouillée.")
                End If

                If lVersionFichier.Verrouille Then
                    Throw New GED.DAL.VersionDeletionException("Il est impossible de supprimer une version verrouillée.")
                End If

                ' Deletion happens only after both checks pass.
                lDALDocument.DeleteVersionFichier(lVersionFichier)
                If lVersionFichierCouranteID = mVersionFichierID Then
                    ' The indexing request runs with the same session, before this command
                    ' commits.
                    Dim sendIndexingRequestCommand As New SendIndexingRequestCommand(lDocumentID, lConventionID, mObjSession)
                    sendIndexingRequestCommand.Executer()
                End If


                '--- Gestion des propriétés objet
                Dim lObjet As GEDObjet = ObjetSysteme.GetObjet(lDocumentID, mObjSession)
                Dim lDAOObjet As GED.DAL.IObjetDAL = CType(GEDEntite.DALFactory.GetDAL(mObjSession, "Objet"), GED.DAL.IObjetDAL)
                'On utilise la version courrante
                lObjet.NumeroIcone = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetFileIconNumber(GetExtension(lDALDocument.FetchVersionFichierCourrante(lDocumentID, True, False).NomFichier))
                lDAOObjet.UpdateObjet(lObjet, True)

                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Modifier, lObjet.ID, GEDEntiteTypes.Document, lObjet.Titre, mObjSession)

                If lNewTransaction Then mObjSession.CommitTransaction()
            Catch ex1 As GED.DAL.VersionDeletionException
                ' A refused deletion is rolled back and rethrown as VersionDeletionException, not
                ' wrapped.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw
            Catch ex As Exception
                ' Other errors are rolled back and wrapped in a CommandException carrying the
                ' original message.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'SupprimerVersionDocument': " & ex.Message _
                                           , ex)
            End Try
        End Sub

        ''' <summary>
        ''' Same extension rule as the add command: "a.b.txt" gives "txt", and a name that is empty,
        ''' Nothing or dotless gives "".
        ''' </summary>
        Private Function GetExtension(ByVal fileName As String) As String
            Dim stringExtension As String = ""
            If Not String.IsNullOrEmpty(fileName) AndAlso fileName.Contains(".") Then
                stringExtension = fileName.Substring(fileName.LastIndexOf(".") + 1, fileName.Length - (fileName.LastIndexOf(".") + 1))
            End If
            Return stringExtension
        End Function

    End Class

End Namespace
