' Creates a new document under a target folder and its first version, then stores its metadata.
' When the document's convention asks for it, it also copies the folder's permissive security
' entries onto the document. The constructors only capture the Fichier, stream, content type, file
' name and metadata, and work out the file extension; the first two also fill a blank title.
' Executer or ExecuterSharepoint then does all the writing through the shared DALSession. Each run
' opens a transaction only when the session has none, and commits or rolls back only that local
' one, so a caller's own transaction stays under the caller's control. The content of the version
' is handed to AjouterVersionDocumentCommand on the same session, so its writes join the same
' transaction.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports PGOfficePropertiesExtractor
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Configuration

#End Region

Namespace Command

    ''' <summary>
    ''' Permet de créer un document
    ''' </summary>
    ''' <remarks></remarks>
    Public Class AjouterDocumentCommand
        Inherits AbstractCommand

#Region " Members "

        ''' <summary>
        ''' Document being created. The run methods fill in its parent, icon, version count and
        ''' date, then persist it through its own Save or Savesharepoint.
        ''' </summary>
        Private mObjFichier As Fichier
        ''' <summary>
        ''' Content of the first version, passed as is to AjouterVersionDocumentCommand.
        ''' SetInputStream can replace it after construction.
        ''' </summary>
        Private mInputStream As System.IO.Stream
        ''' <summary>
        ''' Size in bytes, stored as the version's TailleOctet and passed to the version command.
        ''' </summary>
        Private mStreamLength As Integer
        ' Use the Content-Type provided by the Browser
        Private mContentType As String = "application/octet-stream"
        ''' <summary>
        ''' Folder that becomes the document's IDParent. Its permissive security entries are the
        ''' ones copied in Executer.
        ''' </summary>
        Private mDossierID As Long
        ''' <summary>
        ''' User passed on to the version command.
        ''' </summary>
        Private mUser As String
        ''' <summary>
        ''' Source of the title fallback, of the derived extension and of the version's NomFichier.
        ''' </summary>
        Private mFilename As String
        ''' <summary>
        ''' Stored on the version as Verrouille.
        ''' </summary>
        Private mLocked As Boolean
        ''' <summary>
        ''' Metadata to save with the document. When Nothing, the history step and the metadata save
        ''' are both skipped.
        ''' </summary>
        Private mObjInstanceMetadonneeList As InstanceMetadonneeList
        ''' <summary>
        ''' Objet de la classe DalSession. Contient l'instance de Transaction courante.
        ''' </summary>
        ''' <remarks></remarks>
        Private mObjSession As DALSession
        ''' <summary>
        ''' Recuperation de l'extension pour la recherche de l'icone
        ''' </summary>
        ''' <remarks></remarks>
        Private mExtensionFile As String

        ''' <summary>
        ''' Optional metadata values. When set, the values are saved through
        ''' SaveListAsMetadataSetWithValue instead of SaveListAsMetadataSet. Only the second
        ''' constructor sets it.
        ''' </summary>
        Private mMetadataListValue As List(Of String())

        ''' <summary>
        ''' Shared by all instances of the command.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Properties "

        ''' <summary>
        ''' instancie une Id du document créé
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IdObjet As Long
            Get
                ' With no Fichier there is no ID to report, so 0 is returned.
                If mObjFichier Is Nothing Then
                    Return 0
                Else
                    Return mObjFichier.ID
                End If
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' An extension passed in wins over the one derived from fileName. For example, fileName
        ''' "rapport" with extension "pdf" gives mExtensionFile "pdf", which later drives the icon
        ''' and the version name "rapport.pdf".
        ''' </summary>
        Public Sub New(objFichier As Fichier,
                       inputStream As System.IO.Stream,
                       streamLength As Integer,
                       contentType As String,
                       locked As Boolean,
                       fileName As String,
                       dossierID As Long,
                       user As String,
                       objInstanceMetadonneeList As InstanceMetadonneeList,
                       objSession As DALSession,
                       Optional extension As String = "")
            mObjFichier = objFichier
            mInputStream = inputStream
            mStreamLength = streamLength
            ' An empty or Nothing content type keeps the "application/octet-stream" default.
            If Not String.IsNullOrEmpty(contentType) Then
                mContentType = contentType
            End If
            mDossierID = dossierID
            mUser = user
            mFilename = fileName
            mLocked = locked

            ' A blank or whitespace-only title is replaced by the file name: Titre "  " with
            ' fileName "plan.dwg" becomes "plan.dwg". This needs mFilename, assigned just above.
            If mObjFichier.Titre.Trim() = "" OrElse mObjFichier.Titre = String.Empty OrElse mObjFichier.Titre = Nothing Then
                mObjFichier.Titre = mFilename
            End If
            If (Not String.IsNullOrEmpty(extension)) Then
                mExtensionFile = extension
            Else
                ' GetExtension reads mFilename, so this must stay after mFilename is assigned.
                mExtensionFile = Me.GetExtension()
            End If
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
            ' Left Nothing so that the run methods take the SaveListAsMetadataSet path.
            mMetadataListValue = Nothing
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Same as the first constructor, but takes metadata values and always derives the
        ''' extension from the file name.
        ''' </summary>
        Public Sub New(objFichier As Fichier,
                       inputStream As System.IO.Stream,
                       streamLength As Integer,
                       contentType As String,
                       locked As Boolean,
                       fileName As String,
                       dossierID As Long,
                       user As String,
                       objInstanceMetadonneeList As InstanceMetadonneeList,
                       metadataListValue As List(Of String()),
                       objSession As DALSession)
            mObjFichier = objFichier
            mInputStream = inputStream
            mStreamLength = streamLength
            If Not String.IsNullOrEmpty(contentType) Then
                mContentType = contentType
            End If
            mDossierID = dossierID
            mUser = user
            mFilename = fileName
            mLocked = locked

            If mObjFichier.Titre.Trim() = "" OrElse mObjFichier.Titre = String.Empty OrElse mObjFichier.Titre = Nothing Then
                mObjFichier.Titre = mFilename
            End If
            ' Derived from mFilename, set above: "plan.dwg" gives "dwg", and a name without a dot
            ' gives "".
            mExtensionFile = Me.GetExtension()
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
            mMetadataListValue = metadataListValue
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Constructeur de la commande pour la création sur Sharepoint
        ''' </summary>
        ''' <param name="objFichier">Fichier</param>
        ''' <param name="fileName">Nom du fichier</param>
        ''' <param name="dossierID">ID du dossier dans lequel on veut le déposer</param>
        ''' <param name="user">Creer par</param>
        ''' <param name="objSession">Session</param>
        ''' <remarks></remarks>
        Public Sub New(objFichier As Fichier,
                       fileName As String,
                       dossierID As Long,
                       user As String,
                       objSession As DALSession,
                       contentType As String)
            ' Constructor used with ExecuterSharepoint. It sets no stream, length, lock flag or
            ' metadata, so they keep their defaults (Nothing, 0, False, Nothing) unless
            ' SetInputStream or SetInstanceMetadata is called. The title is not filled from the
            ' file name here.
            mDossierID = dossierID
            mObjFichier = objFichier
            mUser = user
            mFilename = fileName
            ' Must follow the assignment of mFilename, which GetExtension reads.
            mExtensionFile = Me.GetExtension()
            If Not String.IsNullOrEmpty(contentType) Then
                mContentType = contentType
            End If
            mObjSession = objSession
        End Sub

#End Region

#Region " Methods "
        ''' <summary>
        ''' Methode pour ajouter un fichier
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            ' True only when this method opened the transaction. Only then does it commit or roll
            ' back.
            Dim lTransactionLocale As Boolean

            Try
                ' Entreprendre une transaction dans la base de données
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    ' Opening a transaction only when none exists lets the command run inside a
                    ' caller's transaction without committing it early.
                    lTransactionLocale = True
                    mObjSession.BeginTransaction()
                End If

                Dim lDocumentDAL As IDocumentDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(mObjSession, "document"), IDocumentDAL)

                ' Parent du document à créer
                mObjFichier.IDParent = mDossierID
                ' The icon depends only on the extension kept in the constructor. An empty
                ' extension is passed when the name has no dot and none was supplied.
                mObjFichier.NumeroIcone = AlroToUtils.GetFileIconNumber(mExtensionFile)
                ' A count of 0 is treated as unset and filled with the convention's nbVersionMax.
                If mObjFichier.CountVersion = 0 Then
                    mObjFichier.CountVersion = Convention.GetConvention(mObjFichier.IdConvention, mObjSession).nbVersionMax
                End If

                ' A DateDuDocument equal to Nothing, the default date, falls back to the creation
                ' date CreerLe.
                If mObjFichier.DateDuDocument = Nothing Then
                    mObjFichier.DateDuDocument = mObjFichier.CreerLe
                End If

                Try
                    ' The flag is set only when the key exists and converts to True. A value CBool
                    ' cannot convert, such as "oui", throws inside this Try and is ignored,
                    ' leaving the flag as it was.
                    If System.Configuration.ConfigurationManager.AppSettings.AllKeys.Contains("StoreFileIntoAzureStorage") AndAlso CBool(System.Configuration.ConfigurationManager.AppSettings("StoreFileIntoAzureStorage")) Then
                        mObjFichier.AzureStorageFile = True
                    End If
                Catch ex As Exception
                End Try

                ' Save must come before the version is built, because the version, the metadata
                ' and the security copies all use mObjFichier.ID.
                mObjFichier.Save(mObjSession)

                m_logger.Debug("Création de la version du fichier")

                ' Builds the first version. It points to the document both as IdFichier and
                ' IDParent, and inherits its convention and description.
                Dim lVersionFichier As New VersionFichier
                With lVersionFichier
                    .IdFichier = mObjFichier.ID
                    .IDParent = mObjFichier.ID
                    .IdConvention = mObjFichier.IdConvention
                    .NumeroIcone = "fichier"
                    .ContentType = mContentType
                    .TailleOctet = mStreamLength
                    .NomFichier = mFilename
                    ' The extension is appended only when the file name has none of its own.
                    ' "contrat" with extension "pdf" gives NomFichier "contrat.pdf", while
                    ' "contrat.pdf" is left unchanged.
                    If String.IsNullOrEmpty(Me.GetExtension()) AndAlso Not String.IsNullOrEmpty(mExtensionFile) Then
                        .NomFichier = .NomFichier & "." & mExtensionFile
                    End If
                    .Verrouille = mLocked
                    .description = mObjFichier.description

                    ' The version gets a Microsoft 365 link only when the document carries a
                    ' NavigateUrl.
                    If (Not String.IsNullOrEmpty(mObjFichier.NavigateUrl)) Then
                        .UrlMicrosoft365 = mObjFichier.NavigateUrl
                    End If
                End With

                ' NoLienGED becomes the version ID passed to the version command. If CInt cannot
                ' convert it, the exception is ignored and 0 is passed.
                Dim lVersionID As Integer = 0
                Try
                    lVersionID = CInt(mObjFichier.NoLienGED)
                Catch ex As Exception
                End Try
                ' The version command receives the same session, so its writes commit or roll back
                ' with the document.
                Dim lAjouterVersionDocumentCommand As New AjouterVersionDocumentCommand(lVersionFichier, mInputStream, mStreamLength, mObjFichier.ID, mUser, mObjSession, "", lVersionID)
                lAjouterVersionDocumentCommand.Executer()

                ' Sauvegarde des métadonnees pour X fichier a partir du client
                If mObjInstanceMetadonneeList IsNot Nothing Then
                    ' VB compares a String to Nothing as an empty string, so the history is kept
                    ' when the setting is missing, empty or "TRUE". Any other value, such as
                    ' "FALSE", skips it.
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                        mObjInstanceMetadonneeList.ConserverHistoriqueMetaDonneeCreation(mObjSession, mObjFichier.IdCreatedEvent)
                    End If

                    ' Sauvegarde des métadonnees pour X fichier a partir du client
                    If mMetadataListValue Is Nothing Then
                        ' Without explicit values, the list is saved as is against the new
                        ' document and its creation event.
                        mObjInstanceMetadonneeList.SaveListAsMetadataSet(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent)
                    Else
                        mObjInstanceMetadonneeList.SaveListAsMetadataSetWithValue(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent, mMetadataListValue)
                    End If
                End If

                ' Security is copied only when the convention's PropagatePermissiveSecurity is on
                ' and the file is not a Microsoft 365 one.
                If Convention.GetConvention(mObjFichier.IdConvention, mObjSession).Params.PropagatePermissiveSecurity AndAlso Not mObjFichier.Microsoft365File Then
                    Dim lSecurites As PermissiveSecurityList = PermissiveSecurity.GetAllPermissiveSecurity(mObjSession, mObjFichier.IDParent, True)
                    If lSecurites.Count > 0 Then
                        ' Sauvegarder les droit dus au dossier
                        For Each sec As PermissiveSecurity In lSecurites
                            ' Each folder entry is copied grant for grant into a new entry whose
                            ' ObjectId is the new document. The folder's entries themselves are
                            ' not changed.
                            Dim newPermissiveSecurity As New PermissiveSecurity
                            newPermissiveSecurity.ObjectId = mObjFichier.ID
                            newPermissiveSecurity.Identite = sec.Identite
                            newPermissiveSecurity.TypeIdentite = sec.TypeIdentite
                            newPermissiveSecurity.IsGrantRead = sec.IsGrantRead
                            newPermissiveSecurity.IsGrantWrite = sec.IsGrantWrite
                            newPermissiveSecurity.IsGrantDelete = sec.IsGrantDelete
                            newPermissiveSecurity.IdUser = sec.IdUser
                            newPermissiveSecurity.IdGroup = sec.IdGroup
                            newPermissiveSecurity.Save(mObjSession)
                        Next
                    End If
                End If

                'Faire un commit de la transaction locale
                If lTransactionLocale Then
                    ' Only a transaction opened here is committed; a caller's transaction is left
                    ' open for the caller.
                    mObjSession.CommitTransaction()
                End If
            Catch ex As ErreurValidationMetadonneeException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    ' Rolls back only a local transaction that is still open, then logs and
                    ' rethrows the validation error with its type kept, so callers can catch it.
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
            Catch ex As OutOfMemoryException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    ' Out-of-memory errors are rethrown unwrapped after the rollback and log.
                    mObjSession.RollbackTransaction()
                End If

                'Log personnalisé d'exception
                m_logger.Error(ex.Message, ex)

                'Propager l'erreur
                Throw
            Catch ex As Exception
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    ' Any other error rolls back the local transaction, is not logged here, and is
                    ' wrapped in CommandException with the original as inner exception.
                    mObjSession.RollbackTransaction()
                End If

                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterDocument': " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Ajouter un document dans Sharepoint
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ExecuterSharepoint()
            ' Follows the same flow as Executer, with five differences. It saves with
            ' Savesharepoint and never sets the Azure storage flag. It always passes version ID 0,
            ' does not add the extension to the version name, and copies no permissive security.
            Dim lTransactionLocale As Boolean

            Try
                ' Entreprendre une transaction dans la base de données
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lTransactionLocale = True
                    ' As in Executer, a transaction is opened only when the session has none.
                    mObjSession.BeginTransaction()
                End If

                Dim lDocumentDAL As IDocumentDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(mObjSession, "document"), IDocumentDAL)

                ' Parent du document à créer
                mObjFichier.IDParent = mDossierID
                mObjFichier.NumeroIcone = AlroToUtils.GetFileIconNumber(mExtensionFile)
                If mObjFichier.CountVersion = 0 Then
                    mObjFichier.CountVersion = Convention.GetConvention(mObjFichier.IdConvention, mObjSession).nbVersionMax
                End If


                If mObjFichier.DateDuDocument = Nothing Then
                    mObjFichier.DateDuDocument = mObjFichier.CreerLe
                End If

                ' Savesharepoint must run before the version is built, which reads mObjFichier.ID.
                mObjFichier.Savesharepoint(mObjSession)

                ' The version uses mFilename exactly as given. With the short constructor, the
                ' stream is Nothing and the length 0 unless SetInputStream was called.
                Dim lAjouterVersionDocumentCommand As New AjouterVersionDocumentCommand(New VersionFichier With {.IdFichier = mObjFichier.ID, .IDParent = mObjFichier.ID, .IdConvention = mObjFichier.IdConvention, .NumeroIcone = "fichier", .ContentType = mContentType, .TailleOctet = mStreamLength, .NomFichier = mFilename, .Verrouille = mLocked, .description = mObjFichier.description}, mInputStream, mStreamLength, mObjFichier.ID, mUser, mObjSession, "", 0)
                lAjouterVersionDocumentCommand.Executer()

                ' Sauvegarde des métadonnees pour X fichier a partir du client
                If mObjInstanceMetadonneeList IsNot Nothing Then
                    ' Same setting rule as Executer: a missing, empty or "TRUE" value keeps the
                    ' creation history.
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                        mObjInstanceMetadonneeList.ConserverHistoriqueMetaDonneeCreation(mObjSession, mObjFichier.IdCreatedEvent)
                    End If

                    ' Sauvegarde des métadonnees pour X fichier a partir du client
                    If mMetadataListValue Is Nothing Then
                        mObjInstanceMetadonneeList.SaveListAsMetadataSet(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent)
                    Else
                        mObjInstanceMetadonneeList.SaveListAsMetadataSetWithValue(mObjSession, mObjFichier.ID, mObjFichier.IdCreatedEvent, mMetadataListValue)
                    End If
                End If

                'Faire un commit de la transaction locale
                If lTransactionLocale Then
                    ' Commits only a transaction this method opened.
                    mObjSession.CommitTransaction()
                End If
            Catch ex As ErreurValidationMetadonneeException
                ' Finaliser les transactions locales
                If lTransactionLocale And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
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
            Catch ex As OutOfMemoryException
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
                    ' Rolls back only a local transaction still open, then wraps the error in
                    ' CommandException.
                    mObjSession.RollbackTransaction()
                End If

                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterDocument': " + ex.Message, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Assigner les métadonnees au fichier
        ''' </summary>
        ''' <param name="objInstanceMetadonneeList">Liste des métadonnees du fichier</param>
        ''' <remarks></remarks>
        Public Sub SetInstanceMetadata(objInstanceMetadonneeList As InstanceMetadonneeList)
            ' Takes effect only when called before a run method.
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
        End Sub

        Public Sub SetInputStream(inputStream As System.IO.Stream)
            ' Provides the content stream, notably for the short constructor, which sets none.
            mInputStream = inputStream
        End Sub

        ''' <summary>
        ''' Returns the text after the last dot of mFilename. "a.b.pdf" gives "pdf", while "rapport"
        ''' and "rapport." both give "", as does an empty or Nothing name.
        ''' </summary>
        Private Function GetExtension() As String
            Dim FileExtension As String = ""

            If (Not String.IsNullOrEmpty(mFilename) AndAlso mFilename.Contains(".")) Then
                FileExtension = Me.mFilename.Substring(mFilename.LastIndexOf(".") + 1, mFilename.Length - (mFilename.LastIndexOf(".") + 1))
            End If

            Return FileExtension
        End Function

#End Region

    End Class

End Namespace
