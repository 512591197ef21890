' Saves changes to an existing document and then its metadata through one DALSession. It opens and
' commits a transaction only when the session has none. Before Save, a blank title is filled from
' the current version's file name, and a missing document date from the creation date. Metadata
' errors and folder errors are logged and rethrown with their type after the rollback. Other
' errors are wrapped in CommandException.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

#End Region

Namespace Command

    ''' <summary>
    ''' Permet de modifier un document
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ModifierDocumentCommand
        Inherits AbstractCommand

#Region " Members "

        Private mObjSession As DALSession
        Private mObjFichier As Fichier
        ''' <summary>
        ''' When Nothing, the document's metadata are left untouched.
        ''' </summary>
        Private mObjInstanceMetadonneeList As InstanceMetadonneeList

        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#End Region

#Region " Constructors "

        Public Sub New(objFichier As Fichier, objInstanceMetadonneeList As InstanceMetadonneeList, objSession As DALSession)
            mObjFichier = objFichier
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
            mObjSession = objSession
        End Sub

#End Region

#Region " Methodes "

        Public Overrides Sub Executer()
            ' True only when this method opened the transaction, which it then alone commits or
            ' rolls back.
            Dim lTransactionLocale As Boolean

            Try
                ' Entreprendre une transaction dans la base de données
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lTransactionLocale = True
                    mObjSession.BeginTransaction()
                End If

                ' A blank title falls back to VersionCourrante.NomFichier. For example, Titre ""
                ' with a current version named "devis.xlsx" becomes "devis.xlsx".
                If mObjFichier.Titre = Nothing OrElse mObjFichier.Titre = String.Empty OrElse mObjFichier.Titre.Trim() = "" Then
                    mObjFichier.Titre = mObjFichier.VersionCourrante.NomFichier
                End If

                ' The default date (Nothing) is replaced by the creation date CreerLe.
                If mObjFichier.DateDuDocument = Nothing Then
                    mObjFichier.DateDuDocument = mObjFichier.CreerLe
                End If

                ' Saved before the metadata, which are keyed on mObjFichier.ID.
                mObjFichier.Save(mObjSession)

                ' Sauvegarde des métadonnees pour X fichier a partir du client
                If mObjInstanceMetadonneeList IsNot Nothing Then
                    ' A setting that is missing, empty or "TRUE" runs the history validation. Any
                    ' other value skips it.
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                        mObjInstanceMetadonneeList.ValiderModificationsMetadonnees(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent)
                    End If

                    ' The metadata are saved whatever the setting says, as long as a list was
                    ' given.
                    mObjInstanceMetadonneeList.SaveListAsMetadataSet(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent)
                End If

                'Faire un commit de la transaction locale
                If lTransactionLocale Then
                    mObjSession.CommitTransaction()
                End If
            Catch ex As ErreurValidationMetadonneeException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    ' Rolls back only a local transaction still open, then logs and rethrows with
                    ' the exception type kept.
                    mObjSession.RollbackTransaction()
                End If

                'Log personnalisé d'exception
                m_logger.Error(ex.Message, ex)

                'Propager l'erreur
                Throw
            Catch ex As DossierGIDUnitAdmException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If

                'Log personnalisé d'exception
                m_logger.Error(ex.Message, ex)

                'Propager l'erreur
                Throw
            Catch ex As Exception
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If

                ' Other errors are not logged here; they are wrapped with the original as inner
                ' exception after the rollback.
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierDocument': " & ex.Message, ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
