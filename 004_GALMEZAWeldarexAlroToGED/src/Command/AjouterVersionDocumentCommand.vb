' Adds a new version to an existing document inside one DAL transaction. Application settings
' choose where the content goes: the file system, Azure blob storage, or database tables through
' DataFichier rows. Executer checks the version limit and stores the content and an optional image
' thumbnail. It then fills the VersionFichier with the resulting identifiers, saves it, prunes the
' document's versions and, when asked, refreshes the parent object's icon and logs the event. The
' constructor resolves the file extension once, and the thumbnail checks and icon lookup read that
' stored value.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Drawing.Imaging
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports System.Configuration

#End Region

Namespace Command

    ''' --------------------------------------------------------------------------
    ''' <summary>
    '''   Cette classe représente une commande visant à ajouter une version d'un document.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Public Class AjouterVersionDocumentCommand
        Inherits AbstractCommand
        ''' <summary>
        ''' ID of the document receiving the version; it is written to both IdFichier and IDParent
        ''' before saving.
        ''' </summary>
        Private mDocumentID As Long
        Private mObjVersionFichier As VersionFichier
        Private mInputStream As IO.Stream
        ''' <summary>
        ''' Byte length as given by the caller, stored as TailleOctet without being compared to the
        ''' stream.
        ''' </summary>
        Private mStreamLength As Integer
        Private mUser As String
        Private mObjSession As DALSession
        ''' <summary>
        ''' Extension with or without a leading dot; the thumbnail checks strip the dot, so both
        ''' forms behave the same there.
        ''' </summary>
        Private mExtensionFile As String
        ''' <summary>
        ''' Link number passed to the Azure configuration and upload handler; 0 unless the caller
        ''' supplies one.
        ''' </summary>
        Private mLinkNo As Integer = 0

        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Instancie la commande à vide en précisant les paramètres d'appel du
        '''   constructeurs de la classe de base.
        ''' </summary>
        ''' <param name="objVersionFichier">Version du fichier à ajouter.</param>
        ''' <param name="inputStream">Contenu du fichier.</param>
        ''' <param name="streamLength">Longueur du contenu du fichier.</param>
        ''' <param name="documentID">ID du document parent.</param>
        ''' <param name="user">Nom de l'utilisateur.</param>
        ''' <param name="objSession">Session principale.</param>
        ''' <param name="extension">Extension du fichier (avec point "."), si non fournie mExtensionFile sera égal a "" ou a l'extension du fichier</param>
        ''' --------------------------------------------------------------------------
        Public Sub New(ByVal objVersionFichier As VersionFichier, ByVal inputStream As IO.Stream, ByVal streamLength As Integer,
                       ByVal documentID As Long, ByVal user As String, ByVal objSession As DALSession, Optional ByVal extension As String = "", Optional linkNo As Integer = 0)
            MyBase.New()
            mObjVersionFichier = objVersionFichier
            mInputStream = inputStream
            mStreamLength = streamLength
            mDocumentID = documentID
            mUser = user
            mObjSession = objSession

            ' An explicit extension wins; otherwise it is taken from the version's file name,
            ' which works only because mObjVersionFichier is assigned above before GetExtension
            ' reads it.
            If Not String.IsNullOrEmpty(extension) Then
                mExtensionFile = extension
            Else
                mExtensionFile = GetExtension()
            End If
            mLinkNo = linkNo
        End Sub

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Exécute la commande.
        ''' </summary>
        ''' --------------------------------------------------------------------------
        Public Overrides Sub Executer()
            Dim lNewTransaction As Boolean
            Dim lData As IO.Stream = Nothing
            Dim lMiniature As IO.Stream = Nothing
            Dim lIdData, lIdMiniature As Long
            Dim lNomMiniatureUnique As String = Nothing

            lIdData = 0
            lIdMiniature = 0

            Dim lNomUnique As String = String.Empty

            Try

                ' A transaction is opened only when none is active, and lNewTransaction records
                ' that, so commit and rollback below apply only to a transaction this call
                ' started; an outer caller's transaction is left for that caller to finish.
                If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    lNewTransaction = True
                    mObjSession.BeginTransaction()
                End If

                Dim dalDocument As GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL = CType(GEDEntite.DALFactory.GetDAL(mObjSession, "document"), GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL)

                ' The limit is checked before anything is stored, so a refused version leaves
                ' nothing written by this command.
                If Not dalDocument.CanAddVersionToDocument(mDocumentID) Then
                    Throw New GED.DAL.MaxVersionsException("La limite de versions a été atteinte pour le document traité.")
                End If

                ' === Miniature ===

                If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") Then

                    If Not mInputStream Is Nothing Then
                        If GED.DAL.Parametres.GetParamAffichageMiniature(mObjSession) Then
                            ' Thumbnails are made only for these raster extensions, compared
                            ' without the dot and in lower case (".JPG" becomes "jpg"). They also
                            ' require the thumbnail display parameter to be on and
                            ' AlroToUtils.ExclureFichier to return True for the dotted extension.
                            Select Case mExtensionFile.TrimStart("."c).ToLower()
                                Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                                    If AlroToUtils.ExclureFichier("." + mExtensionFile.TrimStart("."c)) Then
                                        lData = mInputStream

                                        lMiniature = mObjVersionFichier.MiniaturiserImage(lData)
                                        ' Rewound so WriteFileToDisk reads the thumbnail from its
                                        ' first byte.
                                        lMiniature.Position = 0
                                        lNomMiniatureUnique = AlroToUtils.WriteFileToDisk(lMiniature)

                                    End If
                            End Select
                        End If
                    End If
                ElseIf System.Linq.Enumerable.Contains(ConfigurationManager.AppSettings.AllKeys, "StoreFileIntoAzureStorage") AndAlso ConfigurationManager.AppSettings("StoreFileIntoAzureStorage") Then
                    If Not mInputStream Is Nothing Then
                        ' The blob name is a new GUID, prefixed with the tenant ID and a slash
                        ' when a tenant context exists, giving "<tenant>/<guid>".
                        lNomUnique = Guid.NewGuid().ToString()
                        If Not (TenantContextService.Current Is Nothing) Then
                            lNomUnique = TenantContextService.Current.GetTenantID & "/" & lNomUnique
                        End If
                        m_logger.Debug("Base de données utilisée : " + mObjSession.Connection.Database)
                        Dim sc As AzureStorageConfig = AzureStorageConfig.GetAzureStorageConfig(mObjSession, mLinkNo)
                        m_logger.Debug("Container d'azure : " + sc.Container)
                        Dim handler = New AzureStorageHandler(mObjSession, mLinkNo)
                        ' The async upload runs on a pool thread and Wait blocks until it
                        ' finishes; an upload failure surfaces as an AggregateException, which the
                        ' general handler below rolls back and wraps.
                        System.Threading.Tasks.Task.Run(Async Function()
                                                            Await handler.UploadStream(lNomUnique, Me.mInputStream)
                                                        End Function).Wait()
                        ' Only the blob name is recorded; IdRawData and IdMiniature stay 0 and no
                        ' thumbnail is made in this mode.
                        mObjVersionFichier.NomFichierUnique = lNomUnique
                    End If

                Else ' Nouvelle méthode où on sauvegarde dans des tables 
                    If Not mInputStream Is Nothing Then

                        ' A version carrying a Microsoft 365 URL gets no DataFichier row, so its
                        ' IdRawData stays 0.
                        If String.IsNullOrEmpty(mObjVersionFichier.UrlMicrosoft365) Then
                            Dim lDataFichier As New DataFichier With {.Data = mInputStream}
                            lDataFichier.Save(mObjSession)
                            lIdData = lDataFichier.Id
                        End If
                        If GED.DAL.Parametres.GetParamAffichageMiniature(mObjSession) Then
                            Select Case mExtensionFile.TrimStart("."c).ToLower()
                                Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                                    If AlroToUtils.ExclureFichier("." + mExtensionFile.TrimStart("."c)) Then
                                        lData = mInputStream

                                        lMiniature = mObjVersionFichier.MiniaturiserImage(lData)

                                        ' The thumbnail gets its own DataFichier row, whose Id
                                        ' becomes IdMiniature.
                                        Dim lDataFichier As New DataFichier With {.Data = lMiniature}
                                        lDataFichier.Save(mObjSession)
                                        lIdMiniature = lDataFichier.Id


                                    End If
                            End Select
                        End If
                    End If
                End If

                ' Each storage branch leaves the fields it did not use at their initial values: 0
                ' for the IDs and Nothing for the thumbnail name.
                With mObjVersionFichier
                    .IdRawData = lIdData
                    .IdMiniature = lIdMiniature
                    .NomMiniatureUnique = lNomMiniatureUnique
                    .IdFichier = mDocumentID
                    .IDParent = mDocumentID
                    .TailleOctet = mStreamLength

                    'Étant donné que la version courrante sera obsolète lors de la sauvegarde de cette nouvelle version, il faut copier l'état des résolutions sur cette version
                    If GED.DAL.Parametres.GetParamIsCspConv(mObjSession, mObjVersionFichier.IdConvention) AndAlso Not .ResolutionGenerated Then
                        Try
                            If dalDocument.FetchVersionFichierCourrante(mDocumentID, False, False).ResolutionGenerated Then .ResolutionGenerated = True
                        Catch
                        End Try
                    End If

                    ' Save runs after every field above is set, and it is the only call here that
                    ' receives the content stream in file-system mode.
                    .Save(mObjSession, mInputStream)
                End With

                ' Called after Save, so the new version already exists when the document's
                ' versions are processed.
                dalDocument.DeleteUnneededVersions(mDocumentID)


                ' The parent object is read by IDParent, which was just set to the document ID.
                ' Its icon number is recomputed from the new extension before the update and the
                ' VersionAjout event.
                If mObjVersionFichier.UpdateObjProperties Then


                    Dim lObjet As GEDObjet = ObjetSysteme.GetObjet(mObjVersionFichier.IDParent, mObjSession)

                    lObjet.NumeroIcone = AlroToUtils.GetFileIconNumber(mExtensionFile)
                    CType(GEDEntite.DALFactory.GetDAL(mObjSession, "Objet"), GED.DAL.IObjetDAL).UpdateObjet(lObjet, True)

                    GestionnaireEvenements.LoguerEvenement(TypeEvenement.VersionAjout, lObjet.ID, GEDEntiteTypes.Document, lObjet.Titre, mObjSession)
                End If

                ' Committed only if this call opened the transaction.
                If lNewTransaction Then mObjSession.CommitTransaction()


            Catch ex1 As GED.DAL.MaxVersionsException

                ' The version-limit error is rethrown unchanged after rollback, so callers can
                ' catch MaxVersionsException directly.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw

            Catch ex3 As System.OutOfMemoryException

                ' Out-of-memory errors are likewise rolled back and rethrown unwrapped.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw

            Catch ex As Exception

                ' Any other failure is rolled back and wrapped in a CommandException whose message
                ' carries the original one.
                If lNewTransaction And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then mObjSession.RollbackTransaction()
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterVersionDocument': " & ex.Message _
                                           , ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the text after the last dot, without the dot: "plan.v2.PDF" gives "PDF". A name
        ''' that is empty, Nothing, dotless or ends in a dot gives "".
        ''' </summary>
        Private Function GetExtension() As String
            Dim stringExtension As String = ""
            If Not String.IsNullOrEmpty(mObjVersionFichier.NomFichier) AndAlso mObjVersionFichier.NomFichier.Contains(".") Then
                stringExtension = mObjVersionFichier.NomFichier.Substring(mObjVersionFichier.NomFichier.LastIndexOf(".") + 1, mObjVersionFichier.NomFichier.Length - (mObjVersionFichier.NomFichier.LastIndexOf(".") + 1))
            End If
            Return stringExtension
        End Function

        ''' --------------------------------------------------------------------------
        ''' <summary>
        '''   Miniaturise une image pour limiter les dimensions à 160 x 120.
        ''' </summary>
        ''' <param name="stream">Stream du fichier à miniaturiser.</param>
        ''' <param name="objSession">Session principale.</param>
        ''' <returns>Un <see cref="System.IO.MemoryStream">MemoryStream</see> de la miniature.</returns>
        ''' --------------------------------------------------------------------------
        Private Function MiniaturiserImage(ByVal stream As IO.Stream, ByVal objSession As DALSession) As IO.MemoryStream
            ' Width is first set to 160 and height scaled to keep the ratio; if that height
            ' exceeds 120, both are scaled to fit 120. For example, 800x600 gives 160x120, 400x800
            ' gives height 320 then 60x120, and 80x60 is enlarged to 160x120; "/" divides in
            ' floating point and CType rounds to the nearest integer.
            Dim lImage As Drawing.Image = Drawing.Image.FromStream(stream)

            Dim lHauteurInit As Integer = lImage.Height
            Dim lLargeurInit As Integer = lImage.Width

            Dim lHauteur As Integer = 120
            Dim lLargeur As Integer = 160

            lHauteurInit = CType((lHauteurInit * lLargeur) / lLargeurInit, Integer)
            lLargeurInit = lLargeur

            If lHauteurInit > lHauteur Then
                lLargeurInit = CType((lLargeurInit * lHauteur) / lHauteurInit, Integer)
                lHauteurInit = lHauteur
            End If

            Dim lBitmap As New Drawing.Bitmap(lImage, lLargeurInit, lHauteurInit)
            Dim lTempStream As New IO.MemoryStream

            ' Encoded as JPEG whatever the source format, then rewound so the caller reads from
            ' the start.
            lBitmap.Save(lTempStream, ImageFormat.Jpeg)

            lTempStream.Position = 0

            Return lTempStream
        End Function

    End Class


End Namespace
