' Saves changes to an existing document version within a DAL transaction, then optionally updates
' the parent object and logs a modification event. The command reuses the caller's transaction
' when one is open and otherwise starts its own. It commits or rolls back only a transaction it
' started itself.
#Region " Imports " 
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

#End Region


Namespace Command

    ''' --------------------------------------------------------------------------
    ''' <summary>
    '''   Cette classe représente une commande visant à modifier une version d'un document.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Public Class ModifierVersionDocumentCommand
        Inherits AbstractCommand
        Private mObjVersionFichier As VersionFichier
        Private mUser As String
        Private mObjSession As DALSession
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Instancie la commande à vide en précisant les paramètres d'appel du
        '''   constructeurs de la classe de base.
        ''' </summary>
        ''' <param name="objVersionFichier">Version du fichier à modifier.</param>
        ''' <param name="user">Nom de l'utilisateur.</param>
        ''' <param name="objSession">Session principale.</param>
        ''' --------------------------------------------------------------------------
        Public Sub New(ByVal objVersionFichier As VersionFichier, ByVal user As String, ByVal objSession As DALSession)
            MyBase.New()
            mObjVersionFichier = objVersionFichier
            mUser = user
            mObjSession = objSession
        End Sub

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Exécute la commande.
        ''' </summary>
        ''' --------------------------------------------------------------------------
        Public Overrides Sub Executer()
            Dim lNewTransaction As Boolean
            Try
                ' lNewTransaction stays False when an outer transaction exists, leaving commit and
                ' rollback to that caller.
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lNewTransaction = True
                    mObjSession.BeginTransaction()
                End If
                ' No content stream is passed here, unlike the add command, which hands the file
                ' content to Save.
                mObjVersionFichier.Save(mObjSession, Nothing)

                ' When UpdateObjProperties is set, the parent object is loaded by IDParent,
                ' written back and given a Modifier event, all within the same transaction.
                If mObjVersionFichier.UpdateObjProperties Then
                    Dim lObjet As GEDObjet = ObjetSysteme.GetObjet(mObjVersionFichier.IDParent, mObjSession)
                    CType(GEDEntite.DALFactory.GetDAL(mObjSession, "Objet"), GED.DAL.IObjetDAL).UpdateObjet(lObjet, True)

                    GestionnaireEvenements.LoguerEvenement(TypeEvenement.Modifier, lObjet.ID, GEDEntiteTypes.Document, lObjet.Titre, mObjSession)
                End If

                If lNewTransaction Then mObjSession.CommitTransaction()
            Catch ex As Exception
                ' Rolls back only when this call began the transaction and it is still open; every
                ' error, whatever its type, is wrapped in a CommandException.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierVersionDocument': " & ex.Message _
                                           , ex)
            End Try
        End Sub
    End Class

End Namespace
