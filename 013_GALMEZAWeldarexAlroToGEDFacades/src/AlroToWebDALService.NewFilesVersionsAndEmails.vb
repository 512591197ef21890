Imports System.IO
Imports System.Threading
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleConfidenntialityMode
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleConvention
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleFolder
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleGedObjet
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleGroup
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleLoanHistoric
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleMetadonnee.Type
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleReservation
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleUser
Imports GALMEZA.Weldarex.AlroTo.Commun.SimpleVirtualFile
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Parameters

Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' Adds a new file under folderID inside one transaction and returns the new file's ID on
    ''' success. It returns -62 for a rejected extension, -3 for a metadata validation error, -2 for
    ''' a missing administrative unit and -1 for any other exception. Each failure rolls back
    ''' whatever the transaction already wrote. listMetadata and ocrIMG are optional inputs that
    ''' change how the add command is built and how the OCR flag is set.
    ''' </summary>
    Public Function CreateNewFileWithMetadataValue(ByVal userID As String,
                                             ByVal conventionID As Integer,
                                             ByVal folderID As Integer,
                                             ByVal fileName As String,
                                             ByVal fileMIMEType As String,
                                             ByVal file As Byte(),
                                             ByVal listMetadata As List(Of String()),
                                             ByVal dateDocument As Date,
                                             Optional ByVal ocrIMG As Boolean = False) As Integer
        m_logger.Debug("Début de la fonction CreateNewFile (AlroToWebDALService)")

        Dim mstm As MemoryStream = Nothing
        ' Stays 1 only until the Try block ends, because either the success path or a catch block
        ' overwrites it.
        Dim idCreateFile As Integer = 1

        Dim AddDocToCorrectUnitOu As Boolean
        Dim LstUniteAssociated As List(Of UniteAdministrative)

        Using over As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim userName As String = Nothing
            Dim InstanceMetadonneeList As InstanceMetadonneeList = Nothing
            Dim Calendrier As Calendrier = Nothing

            ' The code below reads Calendrier, InstanceMetadonneeList and userName after this
            ' call, so this call must supply them from the parent folder and the user.
            GetInfoParentFolder(userID, folderID, over, GEDObjetTypes.Fichier, InstanceMetadonneeList, Calendrier, userName, True, True)

            Dim objConvention As Convention = Convention.GetConvention(conventionID, over)
            Dim objAlrotoPrincipal As AlrotoPrincipal = GetAlrotoPrincipal(userName, objConvention, over)
            ' Sets the thread principal to the resolved user, so code run later on this thread,
            ' including the add command, sees this principal.
            Thread.CurrentPrincipal = objAlrotoPrincipal

            If objAlrotoPrincipal.CurrentConvention.Params.IsGenSecurOnState Then SetStateInSecurityOnState(objAlrotoPrincipal, Calendrier)

            'Test the file extension to Verify if it is excludedExtensions
            Try
                ' The extension check runs before any transaction is opened. A rejected name
                ' therefore reaches the InvalidFileException handler with no transaction to roll
                ' back, and the method returns -62.
                If AlroToUtils.IsValidExtension(fileName) = False Then
                    Throw New InvalidFileException("Invalid file Format: ." & GetExtension(fileName))
                End If

                ' Opens a transaction only when the session has none. Every catch block rolls back
                ' only while the session reports InTransaction.
                If over.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    over.BeginTransaction()
                End If

                'Chargement du fichier
                Dim fichier As New Fichier 'Traitement de la capture

                ' The module setting is stored encrypted, so it is decrypted before being compared
                ' with the literal here and again in the OCR step after the add.
                Dim UtiliseOCR = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Utilitaire OCR", over))

                ' When the OCR module value matches, image files follow the caller's ocrIMG flag
                ' and every other file type is always flagged for OCR. For example, "scan.png"
                ' with ocrIMG False gets False, while "report.docx" gets True whatever ocrIMG is.
                ' Any other module value turns OCR off.
                If UtiliseOCR = "Utilitaire OCR-acquis" Then
                    fichier.UtiliseOCR = (If(AlroToUtils.IsImageFile(fileName), ocrIMG, True))
                Else
                    fichier.UtiliseOCR = False
                End If

                fichier.Titre = fileName
                fichier.description = fileName
                fichier.IdConvention = conventionID
                fichier.CalendrierConservation = Calendrier

                ' The copy type becomes PRIMAIRE_NUMERIQUE only when the convention manages
                ' digital copies and the rule's digital primary copy has an active delay ID above
                ' zero. In every other case it is PRIMAIRE.
                If objAlrotoPrincipal.CurrentConvention.Params.ManageNumericCopy = True Then

                    If fichier.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
                        fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                    Else
                        fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                    End If

                Else
                    fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                End If

                ' The default administrative unit of the principal decides below whether the copy
                ' stays primary.
                fichier.IdUniteAdministrative = GetUniteAdministrativeDefault(objAlrotoPrincipal, objConvention)

                ' Both lookups are keyed on the retention rule ID of the folder's calendar.
                Dim _uniteAdmGroupeList As UniteAdmGroupeList = New UniteAdmGroupeContexte(over).ObtenirListeAdmGroupeSelon(fichier.CalendrierConservation.CalendrierRegleConservation.ID)

                LstUniteAssociated = New UniteAdministrative().ObtenirListeUniteAdministrativesPourRegle(fichier.CalendrierConservation.CalendrierRegleConservation.ID)

                ' Sets AddDocToCorrectUnitOu when the default unit is one of the units associated
                ' with the rule. An empty list leaves the flag False.
                For Each uaAssociated In LstUniteAssociated
                    If uaAssociated.Id = fichier.IdUniteAdministrative Then
                        AddDocToCorrectUnitOu = True
                        Exit For
                    End If
                Next

                ' Demotion happens only when groups exist for the rule and the first group's
                ' IsDetOuvert is False. In that case, a default unit that is not associated with
                ' the rule turns a primary copy into its secondary counterpart. For example, unit
                ' 12 against associated units {4, 7} turns PRIMAIRE_NUMERIQUE into
                ' SECONDAIRE_NUMERIQUE. When groups are empty or open, the type stays as set
                ' above.
                If _uniteAdmGroupeList.Count > 0 AndAlso _uniteAdmGroupeList(0).IsDetOuvert = False Then

                    If AddDocToCorrectUnitOu Then

                        If fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                            fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                        ElseIf fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                            fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                        End If

                    Else
                        If fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                            fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE
                        ElseIf fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                            fichier.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE
                        End If

                    End If

                End If

                ' A confidentiality level is applied only when the convention uses confidentiality
                ' and the principal's default level is positive. Otherwise the file keeps the
                ' level Fichier gives it.
                If objAlrotoPrincipal.CurrentConvention.Params.IsGenSecurWithConfidentiality AndAlso objAlrotoPrincipal.ConfidentialityDefault > 0 Then fichier.IdConfidentiality = Integer.Parse(objAlrotoPrincipal.ConfidentialityDefault.ToString)

                fichier.DateDuDocument = dateDocument
                ' Copies the uploaded bytes into a memory stream that the metadata readers and the
                ' add command share. The Finally block closes it.
                mstm = New MemoryStream
                mstm.Write(file, 0, file.Length)
                mstm.Position = 0

                'Lecture des métadonnées
                Dim objectFacade As IObjectFacade = New ObjectFacade
                Dim officePropertiesParamsF As New OfficePropertiesParametersFacade
                Dim pdfPropertiesParamsF As New PdfPropertiesParametersFacade
                Dim aspose As New GALMEZA.ConversionWithAspose.ConversionWithAspose
                Dim passwordProtectedMessage As String = String.Empty
                ' At most one extractor runs, tested in this order: Office, then image (EXIF),
                ' then PDF. Each one runs only when at least one metadata parameter of its kind is
                ' active. Extracted instances are appended to the folder-derived list that goes to
                ' the add command.
                If officePropertiesParamsF.IsOfficeFile(fileName) AndAlso
                   officePropertiesParamsF.GetNbrActiveMetadataOfficeParameters(over) > 0 Then
                    mstm.Seek(0, SeekOrigin.Begin)
                    Dim instances As New InstanceMetadonneeList
                    ' A password-protected file does not stop the upload. The exception text is
                    ' kept, the instances stay empty, and the message is logged as an error once
                    ' the file has an ID.
                    Try
                        instances = officePropertiesParamsF.GetOfficeMetadataInstances(over, mstm, fileName)
                    Catch oExc As GALMEZA.Weldarex.AlroTo.Commun.DAL.FileLockedByPassword
                        passwordProtectedMessage = oExc.ToString
                    End Try

                    For Each instance In instances
                        InstanceMetadonneeList.Add(instance)
                    Next instance
                ElseIf objectFacade.IsImageFile(fileName) AndAlso
                        ExifMetadataParameter.GetNbrActiveMetadataExifParameters(over) > 0 Then
                    mstm.Seek(0, SeekOrigin.Begin)
                    Dim instances = objectFacade.GetExifMetadataInstances(over, mstm)
                    For Each instance In instances
                        InstanceMetadonneeList.Add(instance)
                    Next instance
                ElseIf GetExtension(fileName).ToLower = "pdf" AndAlso
                       pdfPropertiesParamsF.GetNbrActiveMetadataPdfParameters(over) > 0 Then
                    mstm.Seek(0, SeekOrigin.Begin)
                    Dim instances As New InstanceMetadonneeList
                    Try
                        instances = pdfPropertiesParamsF.GetPdfMetadataInstances(over, mstm, fileName)
                    Catch ex As FileLockedByPassword
                        passwordProtectedMessage = ex.ToString
                    End Try


                    For Each instance In instances
                        InstanceMetadonneeList.Add(instance)
                    Next instance
                End If


                ' Rewinds the stream, because the extractors above may have moved its position
                ' before the add command reads the content.
                mstm.Seek(0, SeekOrigin.Begin)
                ' Without caller metadata, the command uses the overload that ends with an empty
                ' string. With caller metadata, the overload that receives listMetadata is used
                ' instead.
                If listMetadata Is Nothing Then
                    Dim cmd As New Command.AjouterDocumentCommand(fichier, mstm, file.Length, fileMIMEType, False,
                                                              fileName, folderID, userName, InstanceMetadonneeList,
                                                              over, "")

                    cmd.Executer()
                Else
                    Dim cmd As New Command.AjouterDocumentCommand(fichier, mstm, file.Length, fileMIMEType, False,
                                                              fileName, folderID, userName, InstanceMetadonneeList,
                                                              listMetadata, over)

                    cmd.Executer()
                End If


                ' This step runs after the add command because it needs fichier.ID, which is read
                ' after Executer. A PDF that has no text gets an extra OCR version built using the
                ' IndexRootDirectory app setting.
                If (UtiliseOCR = "Utilitaire OCR-acquis") Then
                    If AlroToUtils.GetExtension(fileName).ToLower = "pdf" AndAlso Not aspose.PdfHasText2(fichier.ID, over) Then
                        'traiter ici le cas d'un pdf sans couche ocr
                        Dim directoryIndex = System.Configuration.ConfigurationManager.AppSettings("IndexRootDirectory")
                        objectFacade.AddOcrVersion(fichier.ID, userName, directoryIndex)
                    End If
                End If

                If Not String.IsNullOrEmpty(passwordProtectedMessage) Then m_logger.Error(passwordProtectedMessage & ", Pour le fichier : " & fichier.ID.ToString)
                ' The ID returned here is the file ID, converted to Integer.
                idCreateFile = CInt(fichier.ID)

                ' The commit is the last step, so a failure in the OCR step or anywhere earlier
                ' still falls into a catch block and rolls back.
                over.CommitTransaction()
            Catch ErrValidationMetaDonneeException As ErreurValidationMetadonneeException
                If over.TransactionState = DALSession.TransactionStates.InTransaction Then
                    over.RollbackTransaction()
                End If

                idCreateFile = -3
                m_logger.Debug(ErrValidationMetaDonneeException.Message)
            Catch DossierGIDNoUnitOUEx As DossierGIDUnitAdmException
                If over.TransactionState = DALSession.TransactionStates.InTransaction Then
                    over.RollbackTransaction()
                End If


                idCreateFile = -2
                m_logger.Debug(DossierGIDNoUnitOUEx.Message)
            Catch ctrlerr As InvalidFileException
                If over.TransactionState = DALSession.TransactionStates.InTransaction Then
                    over.RollbackTransaction()
                End If

                idCreateFile = -62
                m_logger.Debug(ctrlerr.Message)
            Catch ex As Exception
                If over.TransactionState = DALSession.TransactionStates.InTransaction Then
                    over.RollbackTransaction()
                End If

                idCreateFile = -1
                m_logger.Debug(ex.Message)
            Finally
                ' Runs on success and on failure. mstm is still Nothing if the code failed before
                ' the stream was created.
                If Not mstm Is Nothing Then
                    mstm.Close()
                    mstm.Dispose()
                End If
            End Try
        End Using

        m_logger.Debug("Fin de la fonction CreateNewFileWithMetadataValue" & idCreateFile.ToString)
        Return idCreateFile
    End Function

    ''' <summary>
    ''' Adds a new version to the existing file idObjet. It returns the new version's ID on success,
    ''' -8 when the user lacks modification permission, -3 when another user holds a lock, -1 when
    ''' the document refuses a new version, and -2 on any exception. Unlike file creation, this path
    ''' opens no explicit transaction.
    ''' </summary>
    Public Function CreateFileVersion(ByVal userID As String, ByVal idObjet As Integer, ByVal file As Byte(), ByVal dateDocument As Date, ByVal fileName As String, ByVal unlock As Boolean) As Integer
        m_logger.Debug("Début de la fonction CreateFileVersion (AlroToWebDALService)")

        Dim iResultat As Integer = 0

        Dim objSession As DALSession = Nothing
        Dim objVersionFichier As New VersionFichier
        Dim mstm As MemoryStream = Nothing
        objSession = GEDEntite.DALFactory.OpenSession
        Using objSession
            Try
                Dim dao As IDocumentDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
                ' Passes True to GetAlrotoUserName, whereas SearchFolderId passes False.
                Dim unAlrotoUser As String = GetAlrotoUserName(userID, True, objSession)
                'Récupération du fichier 
                Dim objFichier As Fichier = dao.FetchDocument(CType(idObjet, Long), True, True)
                Dim objConvention As Convention = Convention.GetConvention(objFichier.IdConvention, objSession)
                Dim objAlrotoPrincipal As AlrotoPrincipal = GetAlrotoPrincipal(unAlrotoUser, objConvention, objSession)

                ' The permission check runs first. A failure leaves iResultat at -8 and skips
                ' every later step.
                If objAlrotoPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, CType(objFichier, GEDObjet), True) = False Then
                    iResultat = -8
                    m_logger.Debug(iResultat.ToString)
                End If


                'si le statutVerrou est  Verouillé le fichier ne peut pas etre versionné par une autre personne differente de l utilisateur courant 
                If iResultat = 0 Then
                    ' Two lock sources are checked: the file's own lock flag and owner, then a
                    ' separate lock record for the object. Either one held by a different user
                    ' name gives -3.
                    If objFichier.EstVerrouille AndAlso objFichier.VerrouillePar <> objAlrotoPrincipal.Identity.Name Then
                        iResultat = -3
                        m_logger.Debug(iResultat.ToString)
                    End If

                    If iResultat = 0 Then
                        Dim objObjetVerrou As ObjetVerrou = GEDObjet.IsObjetVerrouille(CType(objFichier, GEDObjet).ID, objAlrotoPrincipal.Identity.Name)
                        If objObjetVerrou IsNot Nothing Then
                            If objObjetVerrou.VerrouillePar <> objAlrotoPrincipal.Identity.Name Then
                                iResultat = -3
                                m_logger.Debug(iResultat.ToString)
                            End If
                        End If
                    End If


                End If

                If iResultat = 0 Then
                    ' Runs only after the permission and lock checks have left iResultat at 0.
                    If dao.CanAddVersionToDocument(Long.Parse(idObjet.ToString)) Then


                        Dim cmd As Command.AjouterVersionDocumentCommand

                        'Traitement de la version
                        TransmettreInfosVersionFichier(objVersionFichier, objFichier)

                        'Definition de l'utilisateur courant
                        Thread.CurrentPrincipal = objAlrotoPrincipal


                        objVersionFichier.DateDuDocument = dateDocument
                        objVersionFichier.NomFichier = fileName
                        objVersionFichier.UpdateObjProperties = True
                        objVersionFichier.ModifiePar = unAlrotoUser
                        objVersionFichier.description = "Ajout d'une version"

                        'Création d'un flux de traitement à partir du tableau de byte
                        mstm = New MemoryStream
                        ' The write leaves the stream positioned at its end. Each metadata branch
                        ' seeks back to the start, and the position is reset again before the
                        ' version command.
                        mstm.Write(file, 0, file.Length)

                        'Lecture des métadonnées
                        Dim officePropertiesParamsF As New OfficePropertiesParametersFacade
                        Dim PdfPropertiesParamsF As New PdfPropertiesParametersFacade

                        Dim passwordProtectedMessage As String = String.Empty
                        ' The metadata read from the new content is merged into the document's
                        ' stored metadata list and saved with ModifierDocumentCommand before the
                        ' version is added. Only Office and PDF files are handled here, and only
                        ' when parameters of that kind are active.
                        If officePropertiesParamsF.IsOfficeFile(objVersionFichier.NomFichier) AndAlso
                           officePropertiesParamsF.GetNbrActiveMetadataOfficeParameters(objSession) > 0 Then
                            mstm.Seek(0, SeekOrigin.Begin)
                            Dim instancesToUpdate As New InstanceMetadonneeList
                            Try
                                instancesToUpdate = officePropertiesParamsF.GetOfficeMetadataInstances(objSession, mstm,
                                                                                                       objVersionFichier.NomFichier)
                            Catch ex As FileLockedByPassword
                                passwordProtectedMessage = ex.ToString
                            End Try

                            Dim version = Fichier.GetFichier(idObjet, objSession)
                            Dim instancesFromDB = CType(version, GEDObjet).GetMetadataInstanceList
                            instancesFromDB = officePropertiesParamsF.MergeAndUpdateMetadataList(instancesFromDB,
                                                                                                 instancesToUpdate)

                            Dim cmdd As New Command.ModifierDocumentCommand(version, instancesFromDB, objSession)
                            cmdd.Executer()
                        ElseIf GetExtension(objVersionFichier.NomFichier).ToLower = "pdf" AndAlso
                               PdfPropertiesParamsF.GetNbrActiveMetadataPdfParameters(objSession) > 0 Then
                            Dim aspose As New GALMEZA.ConversionWithAspose.ConversionWithAspose
                            mstm.Seek(0, SeekOrigin.Begin)
                            Dim instancesToUpdate As New InstanceMetadonneeList
                            Try
                                instancesToUpdate = PdfPropertiesParamsF.GetPdfMetadataInstances(objSession, mstm,
                                                                                                 objVersionFichier.NomFichier)
                            Catch ex As FileLockedByPassword
                                passwordProtectedMessage = ex.ToString
                            End Try


                            Dim version = Fichier.GetFichier(idObjet, objSession)
                            Dim instancesFromDB = CType(version, GEDObjet).GetMetadataInstanceList
                            instancesFromDB = PdfPropertiesParamsF.MergeAndUpdateMetadataList(instancesFromDB,
                                                                                              instancesToUpdate)

                            Dim cmdd As New Command.ModifierDocumentCommand(version, instancesFromDB, objSession)
                            cmdd.Executer()
                        End If

                        ' Rewinds the stream after any extraction, so the version command stores
                        ' the full content.
                        mstm.Position = 0
                        ' Integer.Parse(file.Length.ToString) yields the same number as
                        ' file.Length.
                        cmd = New Command.AjouterVersionDocumentCommand(objVersionFichier, mstm,
                                                                        Integer.Parse(file.Length.ToString),
                                                                        idObjet, unAlrotoUser, objSession, "", 0)

                        cmd.Executer()
                        If Not String.IsNullOrEmpty(passwordProtectedMessage) Then _
                            m_logger.Error(passwordProtectedMessage & ", Pour le fichier : " &
                                           CType(objFichier, GEDObjet).ID.ToString)
                        ' The version command supplies the version's ID. A positive value counts
                        ' as success.
                        iResultat = CInt(CType(objVersionFichier, GEDObjet).ID)

                        If iResultat > 0 Then
                            ' Unlocks only when the caller asked for it and the version was
                            ' created. The principal's administrator flag is passed to
                            ' Deverrouiller.
                            If unlock Then objFichier.Deverrouiller(objAlrotoPrincipal.Identity.Name, objAlrotoPrincipal.IsAdministrator)
                        End If
                    Else
                        iResultat = -1
                        m_logger.Debug(iResultat.ToString)
                    End If
                End If


            Catch ex As Exception
                m_logger.Debug(ex.Message)
                iResultat = -2
            Finally
                If Not mstm Is Nothing Then
                    mstm.Close()
                    mstm.Dispose()
                End If
            End Try
        End Using

        Return iResultat
    End Function

    ''' <summary>
    ''' Copies onto the version only the convention ID and the content type of the current version.
    ''' The date, name and author are set by the caller.
    ''' </summary>
    Private Sub TransmettreInfosVersionFichier(ByRef objVersionFichier As VersionFichier, ByVal objFichier As Fichier)
        m_logger.Debug("Début de la sub TransmettreInfosVersionFichier (AlroToWebDALService)")

        objVersionFichier.IdConvention = objFichier.IdConvention
        objVersionFichier.ContentType = objFichier.VersionCourrante.ContentType
    End Sub

    ''' <summary>
    ''' Fills the ByRef parameters from the stored email. It returns 1 on success and -1 on any
    ''' exception, in which case parameters assigned before the failure keep their new values.
    ''' </summary>
    Public Function GetEmailProperties(ByVal AlroToEmailID As Integer, ByRef subject As String, ByRef bodyText As String, ByRef deliveredDate As Date,
                                 ByRef from As String, ByRef sentTo As String, ByRef copyTo As String, ByRef blindCopyTo As String, ByRef principal As String, ByRef form As String,
                                 ByRef attachedFilesID As Long(), ByRef postedDate As Date, ByRef bodyRTFBytes As Byte()) As Integer
        Dim i As Integer
        m_logger.Debug("Début de la fonction GetEmailProperties (AlroToWebDALService)")
        Dim iResultat As Integer = 1
        ' Reset up front, so a mail with no attachments returns Nothing rather than an empty
        ' array.
        attachedFilesID = Nothing
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession
            Try
                Dim mail As Email = Email.GetEmail(AlroToEmailID, objSession)
                subject = mail.Subject
                bodyText = mail.Message
                deliveredDate = mail.DeliveredDate
                from = mail.From
                sentTo = mail.SentTo
                copyTo = mail.CopyTo
                blindCopyTo = mail.BlindCopyTo
                principal = mail.Principal
                form = mail.Form
                postedDate = mail.PostedDate
                If Not mail.AttachedFileLst Is Nothing Then
                    For Each attFile As AttachedFile In mail.AttachedFileLst
                        ' Grows the array by one slot for each attachment. With two attachments,
                        ' the array holds one element after the first pass and two after the
                        ' second.
                        ReDim Preserve attachedFilesID(i)
                        attachedFilesID(i) = CInt(attFile.ID)
                        i += 1
                    Next
                End If

                Dim bodyRTFStream As Stream = Nothing
                ' The RTF body is read from stored data when IdBodyRTF is nonzero. Otherwise it
                ' comes from the file on disk named by UniqueFileNameBodyRTF. When neither is set,
                ' no stream is opened and bodyRTFBytes is not assigned.
                If mail.IdBodyRTF <> 0 Then
                    bodyRTFStream = New DataFichier().Get(objSession, mail.IdBodyRTF).Data
                ElseIf Not mail.UniqueFileNameBodyRTF Is Nothing Then
                    bodyRTFStream = AlroToUtils.ReadFileFromDisk(mail.UniqueFileNameBodyRTF)
                End If

                If Not bodyRTFStream Is Nothing Then
                    bodyRTFBytes = AlroToUtils.BuildByteArray(bodyRTFStream)
                End If
                mail = Nothing

            Catch ex As Exception
                iResultat = -1
            End Try
        End Using
        Return iResultat
    End Function


    ''' <summary>
    ''' Returns an attachment's name and bytes. The result is 1 on success and -1 on any exception,
    ''' and filename may already be set when a later read fails.
    ''' </summary>
    Public Function GetEmailAttachedFile(ByVal attachedFileID As Integer, ByRef fileByte As Byte(), ByRef filename As String) As Integer
        m_logger.Debug("Début de la fonction GetEmailAttachedFile (AlroToWebDALService)")
        ' Both outputs are cleared first, so a failed lookup never hands back the caller's earlier
        ' values.
        fileByte = Nothing
        filename = Nothing
        Dim iResultat As Integer = 1
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession
            Try
                Dim attFile As AttachedFile = Email.GetAttachedFile(attachedFileID, objSession)
                filename = attFile.FileName
                Dim attachedFileStream As Stream = Nothing
                ' A nonzero RawDataID means the content is stored as data. Otherwise it is read
                ' from disk by UniqueFileName.
                If attFile.RawDataID <> 0 Then
                    attachedFileStream = New DataFichier().Get(objSession, attFile.RawDataID).Data
                Else
                    attachedFileStream = AlroToUtils.ReadFileFromDisk(attFile.UniqueFileName)
                End If

                fileByte = AlroToUtils.BuildByteArray(attachedFileStream)
            Catch ex As Exception
                iResultat = -1
            End Try
        End Using
        Return iResultat
    End Function

    ''' <summary>
    ''' Searches for a folder ID within a convention and returns whatever
    ''' Dossier.GetFolderIdToSearch gives. It returns -7 when the convention is missing, -6 when the
    ''' user is unknown and -1 on any other exception.
    ''' </summary>
    Public Function SearchFolderId(ByVal userID As String, ByVal conventionID As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long) As Long
        m_logger.Debug("Début de la fonction SearchFolderId (AlroToWebDALService)")

        ' Starts at 0. The search runs only if both validation checks below leave it at 0.
        Dim iResult As Long

        m_logger.Debug("Fonction SearchFolderId : Avant OpenSession")
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Dim objConvention As Convention = Nothing

        Using objSession
            Try
                ' An error while loading the convention is only logged. objConvention then stays
                ' Nothing and the result becomes -7.
                Try
                    m_logger.Debug("Fonction SearchFolderId : Avant GetConvention")
                    objConvention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction SearchFolderId, erreur lors de GetConvention : " & ex.ToString)
                End Try

                If objConvention Is Nothing Then
                    iResult = -7
                    m_logger.Debug("Fonction SearchFolderId : Pas de convention trouvé l'id suivant : " & conventionID.ToString)
                End If

                m_logger.Debug("Fonction SearchFolderId : Avant GetAlrotoUserName username : " & userID)
                ' The user check runs even when the convention is missing, so an unknown user
                ' replaces -7 with -6.
                If String.IsNullOrEmpty(GetAlrotoUserName(userID, False, objSession)) Then
                    iResult = -6
                    m_logger.Debug("Fonction SearchFolderId : Pas de user trouvé")
                End If


                If iResult = 0 Then
                    m_logger.Debug("Fonction SearchFolderId : Avant Dossier.GetFolderIdToSearch, ConventionID : " & conventionID.ToString & ", searchType : " & searchType & ", valueToSearch : " & valueToSearch & ", metaName : " & metaName & ", fromFolderId : " & fromFolderId.ToString)
                    ' The caller's search type, value, metadata name and starting folder are
                    ' passed through unchanged, and this method does not validate them.
                    iResult = Dossier.GetFolderIdToSearch(conventionID, searchType, valueToSearch, metaName, fromFolderId, objSession)
                End If

            Catch ex As Exception
                m_logger.Error("Fonction SearchFolderId, l'erreur suivante est survenu : " & ex.Message)
                iResult = -1
            End Try
        End Using

        m_logger.Debug("Fonction SearchFolderId, le resultat est : " & iResult.ToString)
        Return iResult
    End Function

End Class
