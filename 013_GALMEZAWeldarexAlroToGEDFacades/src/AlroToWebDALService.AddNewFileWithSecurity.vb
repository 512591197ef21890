Imports System.IO
Imports System.Reflection
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Parameters

Partial Public Class AlroToWebDALService

#Region "Surcharge AddNewFile obsolete ajoute le usename"

    ''' <summary>
    ''' Permet d'ajouter un nouveau fichier.
    ''' </summary>
    ''' <param name="userID">Nom de l'utilisateur connecte</param>
    ''' <param name="conventionID">ID de de la convention</param>
    ''' <param name="folderId">ID du dossier parent.</param>
    ''' <param name="filename">Nom du fichier original.</param>
    ''' <param name="description">Description du fichier.</param>
    ''' <param name="MIMEType">MIME type du fichier.</param>
    ''' <param name="fileData">Contenu du fichier.</param>
    ''' <param name="UACode">Code de l'unite administrative.</param>
    ''' <param name="rulerCode">Code de la regle de conservation.</param>
    ''' <param name="confidentialityLevel">Code du niveau de confidentialite.</param>
    ''' <param name="documentDate">Date du document.</param>
    ''' <returns>ID du document si l'appel a fonctionne, sinon un code d'erreur</returns>
    Public Function AddNewFileWithSecurity(ByVal userID As String,
                                          ByVal conventionID As Long,
                                          ByVal folderId As Long,
                                          ByVal filename As String,
                                          ByVal description As String,
                                          ByVal MIMEType As String,
                                          ByVal fileData As Byte(),
                                          ByVal UACode As String,
                                          ByVal rulerCode As String,
                                          ByVal confidentialityLevel As String,
                                          ByVal documentDate As String,
                                          ByVal state As String,
                                          ByVal copy As String,
                                          ByVal verifSecurity As Boolean,
                                          ByVal fileTitle As String) As Long
        ' Returns the new document's ID or a negative code: -62 for a rejected extension, -7 for
        ' no convention, -6 for no user, -8 for no add permission on the folder, -2 when the
        ' file's administrative unit differs from that of the GID folder, -1 for any other caught
        ' exception, or any non-zero code returned by ValidCodesExist.
        m_logger.Debug("Début de la fonction " + MethodBase.GetCurrentMethod.Name + " (AlroToWebDALService)")

        ' result starts at 0 and every later stage is guarded by result = 0, so the first stage
        ' that sets a code skips the rest, and the ID only replaces 0 once the document is
        ' written.
        Dim result As Long
        Dim UaId As Long
        Dim confidentialityLevelId As Long
        Dim ruleId As Long
        ' username, listeOfficeParam and initDate stay Nothing until GetInfoParentFolder runs; the
        ' username test right after that call is the only check that the call produced anything.
        Dim username As String = Nothing
        Dim listeOfficeParam As InstanceMetadonneeList = Nothing
        Dim initDate As Calendrier = Nothing
        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + " : Avant OpenSession")
        ' The session is opened outside the Try, so a failure here is not turned into an error
        ' code; the Using below disposes it after the Finally has released the other objects.
        Dim sqlSession As DalSession = GEDEntite.DALFactory.OpenSession()
        Dim currentConvention As Convention = Nothing
        Dim parentFolder As Dossier = Nothing
        Dim ruleConser As RegleConservation = Nothing
        Dim currentAlrotoPrincipal As AlrotoPrincipal = Nothing
        Dim tempFile As Fichier = Nothing
        Dim fileContent As MemoryStream = Nothing
        Using transaction As DalSession = sqlSession
            Try
                ' active stays False if loading the convention or reading its parameters throws,
                ' because that exception is swallowed; a failed GetConvention then surfaces as -7
                ' through the Nothing check below.
                Dim active As Boolean
                Try
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + " : Avant GetConvention")

                    currentConvention = Convention.GetConvention(conventionID, sqlSession)
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + " : Avant currentConvention.Params.IsActivationNoSeqFichier")
                    active = currentConvention.Params.IsActivationNoSeqFichier
                Catch ex As Exception

                End Try
                ' This does not end the checks: if the convention is also missing, -7 overwrites
                ' -62, so a bad extension with an unknown convention ID returns -7.
                If Not AlroToUtils.IsValidExtension(filename) Then
                    result = -62
                End If

                ' Verifier que la convention existe.

                If currentConvention Is Nothing Then
                    result = -7
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + " : Pas de convention trouvé l'id suivant : " + conventionID.ToString)
                End If

                ' Verifier que le dossier parent existe et obtenir le calendrier de conservation.
                If result = 0 Then
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant GetInfoParentFolder, userID : " + userID + " FolderID : " + folderId.ToString())
                    ' Besides the user name, this call supplies the metadata list that extracted
                    ' file metadata is appended to and the conservation calendar that becomes the
                    ' file's calendar.
                    GetInfoParentFolder(userID, folderId, sqlSession, GEDObjetTypes.Dossier, listeOfficeParam, initDate, username, False, True)

                    If String.IsNullOrEmpty(username) Then
                        result = -6
                        m_logger.Debug("Fonction AddNewFolderWithSecurity : Pas d'utilisateur pour le UserID " + userID.ToString)
                    End If
                End If

                ' Obtenir le sygedprincipal de l'utilisateur.

                If result = 0 Then
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant GetGetAlrotoPrincipal pour le username : " + username.ToString)
                    ' The principal is used for the permission check, for ValidCodesExist and as
                    ' the thread principal, so it is obtained before any of them.
                    currentAlrotoPrincipal = GetAlrotoPrincipal(username, currentConvention, sqlSession)
                End If

                ' verifier les permissions ecriture pour le dossier parent.
                If result = 0 Then
                    ' With verifSecurity False no permission check is made and parentFolder stays
                    ' Nothing; it is then loaded further down, after the calendar is prepared.
                    If verifSecurity Then
                        Try
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant GetDossier1 pour le folderID : " + folderId.ToString)
                            parentFolder = Dossier.GetDossier(folderId, sqlSession)

                            If Not currentAlrotoPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, parentFolder, True) Then
                                result = -8
                                m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", pas les autorisations pour le folderID : " + folderId.ToString)
                            End If
                        Catch ex As Exception
                            ' Any failure while loading the folder or checking the permission
                            ' becomes -1 here instead of reaching the outer catch, so no rollback
                            ' is attempted; none is needed, since no transaction has been started
                            ' yet.
                            result = -1
                            m_logger.Error("Erreur dans la fonction " + MethodBase.GetCurrentMethod.Name + " dans le GetDossier1 pour la raison suivante : " + ex.Message)
                        End Try
                    End If
                End If
                ' Verifier si les codes envoyes existent.
                If result = 0 Then
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant ValidCodesExist pour l'unité adm : " + UACode + ", la règle : " + rulerCode + " et le niveau de confidentialité : " + confidentialityLevel)
                    ' Besides its return code, ValidCodesExist provides UaId, ruleId,
                    ' confidentialityLevelId and ruleConser, which are all read later when the
                    ' calendar and file are filled.
                    result = ValidCodesExist(conventionID, UACode, rulerCode, confidentialityLevel, UaId, ruleId, confidentialityLevelId, ruleConser, sqlSession, currentAlrotoPrincipal)
                End If

                ' Setter le converntion courant du principal.

                If result = 0 Then
                    ' Code running later on this thread, including the add command, sees this
                    ' principal, and nothing in this method restores the previous one.
                    System.Threading.Thread.CurrentPrincipal = currentAlrotoPrincipal

                    If currentAlrotoPrincipal.CurrentConvention.Params.IsGenSecurOnState Then
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant SetStateInSecurityOnState")
                        SetStateInSecurityOnState(currentAlrotoPrincipal, initDate)
                    End If

                    tempFile = New Fichier
                    Dim alrotoObjectFacade As IObjectFacade
                    Dim officePropertiesParametersFacade As OfficePropertiesParametersFacade
                    Dim pdfPropertiesParametersFacade As PdfPropertiesParametersFacade
                    Dim msg As String = String.Empty

                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant prendre action selon la règle : " + ruleId.ToString)

                    With initDate
                        ' A positive ruleId puts the rule from ValidCodesExist on the calendar;
                        ' ruleId 0 with the code "aucune" in any case (ToUpper gives "AUCUNE")
                        ' puts a new, empty rule; any other case keeps the rule the calendar
                        ' already has.
                        If ruleId > 0 Then
                            .CalendrierRegleConservation = ruleConser
                        ElseIf ruleId = 0 AndAlso rulerCode IsNot Nothing AndAlso rulerCode.ToUpper() = "AUCUNE" Then
                            .CalendrierRegleConservation = New RegleConservation()
                        End If


                        ' state is trimmed and upper-cased first, so " sa " maps to SEMI_ACTIF;
                        ' any value other than A, SA or INA leaves Etat as it came from
                        ' GetInfoParentFolder. Reassigning the ByVal parameter does not affect the
                        ' caller.
                        If Not String.IsNullOrEmpty(state) Then
                            state = state.Trim.ToUpper
                            If state = "A" OrElse state = "SA" OrElse state = "INA" Then
                                If state = "A" Then
                                    .Etat = EtatsCalendrier.Actif
                                ElseIf state = "SA" Then
                                    .Etat = EtatsCalendrier.SEMI_ACTIF
                                Else
                                    .Etat = EtatsCalendrier.Inactif
                                End If
                            End If
                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFolder.Etat : " + state)

                        ' copy is upper-cased but not trimmed, so "p" matches but " P" does not;
                        ' values other than P and S leave TypeExemplaire unchanged.
                        If Not String.IsNullOrEmpty(copy) Then
                            If copy.ToUpper = "P" Then  'Numerique primaire
                                If currentConvention.Params.ManageNumericCopy Then
                                    If currentConvention.Params.ManageNumericCopy Then
                                        ' The numeric variant is chosen only when the rule now on
                                        ' the calendar has an active delay for its primary numeric
                                        ' copy (IDDelaisActif > 0); otherwise the plain primary
                                        ' copy type is used.
                                        If initDate.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
                                            .TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                                        Else
                                            .TypeExemplaire = ExemplaireTypes.PRIMAIRE
                                        End If
                                    Else
                                        .TypeExemplaire = ExemplaireTypes.PRIMAIRE
                                    End If
                                Else
                                    .TypeExemplaire = ExemplaireTypes.PRIMAIRE
                                End If

                            ElseIf copy.ToUpper = "S" Then ' Sommaire
                                If currentConvention.Params.ManageNumericCopy Then
                                    ' Same rule as for P, using the rule's secondary numeric copy:
                                    ' a positive IDDelaisActif gives SECONDAIRE_NUMERIQUE,
                                    ' otherwise SECONDAIRE.
                                    If initDate.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif > 0 Then
                                        .TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE
                                    Else
                                        .TypeExemplaire = ExemplaireTypes.SECONDAIRE
                                    End If
                                Else
                                    .TypeExemplaire = ExemplaireTypes.SECONDAIRE
                                End If
                            End If
                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFolder.TypeExemplaire : " + copy)

                    End With

                    ' Obtenir le dossier dans laquelle le fichier est ajoute
                    If parentFolder Is Nothing Then
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant GetDossier2 pour le folderID : " + folderId.ToString)
                        ' Reached only when the security check was skipped or left no folder, so
                        ' the folder is always loaded before its type and calendar are read below.
                        parentFolder = Dossier.GetDossier(folderId, sqlSession)
                    End If

                    ' Vérifier si la gestion est activé et récupérer la séquence du dossier aprés s'être assuré que le dossier ne porte pas un n° de séquence
                    '-----------------------------------------------------------------------------------------
                    If active AndAlso parentFolder.Type = GEDObjetTypes.DossierGID AndAlso parentFolder.CalendrierConservation IsNot Nothing AndAlso Not String.IsNullOrEmpty(parentFolder.CalendrierConservation.NumeroSequence.Trim) Then
                        active = False
                    End If
                    With tempFile
                        .IDParent = folderId
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.IDParent : " + folderId.ToString())
                        .IdConvention = conventionID
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.IdConvention : " + .IdConvention.ToString())
                        ' The title comes from fileTitle, not from filename; filename is only used
                        ' for the extension checks and is passed to the add command.
                        .Titre = fileTitle
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.Titre : " + .Titre)
                        .description = description
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.description : " + .description)
                        .CreerPar = username
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.CreerPar : " + .CreerPar)
                        .ModifiePar = username
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.ModifiePar : " + .ModifiePar)
                        .IdUniteAdministrative = UaId
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.IdUniteAdministrative : " + .IdUniteAdministrative.ToString)
                        ' The document date is set only when the string parses as a date and is
                        ' not the default Date value; otherwise DateDuDocument keeps whatever
                        ' value Fichier gives it.
                        If IsDate(documentDate) Then
                            If CDate(documentDate) <> CDate(Nothing) Then .DateDuDocument = CDate(documentDate)
                        End If
                        ' A confidentiality ID of 0 or less leaves the file's own value untouched.
                        If confidentialityLevelId > 0 Then .IdConfidentiality = confidentialityLevelId
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.IdConfidentiality : " + .IdConfidentiality.ToString)

                        ' The calendar adjusted above (rule, state, copy type) becomes the file's
                        ' calendar, so those choices travel with the file into the add command.
                        .CalendrierConservation = initDate

                        ' A sequence number is generated only when numbering is still active and
                        ' the calendar has a classification code (ID > 0); it uses the
                        ' convention's sequence mask and global-numbering setting and is obtained
                        ' before the write transaction is opened.
                        If active AndAlso .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                            Dim calendarDAL As ICalendrierDAL = CType(GEDEntite.DALFactory.GetDAL(sqlSession, "Calendrier"), ICalendrierDAL)
                            .CalendrierConservation.NumeroSequence = calendarDAL.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID, -1, -1, -1, currentConvention.Params.MasqueSequence, currentConvention.Params.OpNoSequenceGlobal)

                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", objFichier.CalendrierConservation.NumeroSequence : " + .CalendrierConservation.NumeroSequence.ToString)

                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant compléter info du calendrier")

                        ' This runs after the sequence number is set and before the transaction
                        ' begins, receiving the fully filled file.
                        .CalendrierConservation.CompleterInfoCalendrier(tempFile, conventionID, sqlSession)
                    End With

                    ' A transaction is started only when none is open; together with the
                    ' InTransaction test before commit and in the catches, this keeps begin,
                    ' commit and rollback matched on the same session.
                    If sqlSession.TransactionState = DalSession.TransactionStates.NoTransaction Then
                        sqlSession.BeginTransaction()
                    End If

                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'écrire le fichier.")

                    ' The bytes are copied into a stream and rewound; a Nothing fileData throws
                    ' here and the outer catch returns -1 after rolling back the transaction just
                    ' opened.
                    fileContent = New MemoryStream()
                    fileContent.Write(fileData, 0, fileData.Length)
                    fileContent.Position = 0

                    alrotoObjectFacade = New ObjectFacade()
                    officePropertiesParametersFacade = New OfficePropertiesParametersFacade()
                    pdfPropertiesParametersFacade = New PdfPropertiesParametersFacade()

                    ' At most one extraction runs, in the order Office, then image (EXIF), then
                    ' PDF, and each runs only when at least one matching metadata parameter is
                    ' active; results are appended to the list from GetInfoParentFolder.
                    If officePropertiesParametersFacade.IsOfficeFile(filename) AndAlso officePropertiesParametersFacade.GetNbrActiveMetadataOfficeParameters(sqlSession) > 0 Then

                        ' Each branch rewinds before reading, since the stream position is
                        ' wherever the previous write or read left it.
                        fileContent.Seek(0, SeekOrigin.Begin)
                        Dim officeMetadataInstances As InstanceMetadonneeList = New InstanceMetadonneeList()
                        Try
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'obtenir les métadonnées Office.")
                            officeMetadataInstances = officePropertiesParametersFacade.GetOfficeMetadataInstances(sqlSession, fileContent, filename)

                        Catch ex As FileLockedByPassword
                            ' A password-locked file keeps the empty list, so no Office metadata
                            ' is added, but the file is still stored; the message is logged as an
                            ' error once the file has an ID.
                            msg = ex.ToString()
                        End Try

                        If officeMetadataInstances IsNot Nothing Then
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", count du listeOfficeParam : " + officeMetadataInstances.Count.ToString)
                        Else
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", listeOfficeParam est vide")
                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant la boucle pour le métadonné Office.")

                        For Each objOfficeParam As InstanceMetadonnee In officeMetadataInstances
                            listeOfficeParam.Add(objOfficeParam)
                        Next
                    ElseIf alrotoObjectFacade.IsImageFile(filename) AndAlso ExifMetadataParameter.GetNbrActiveMetadataExifParameters(sqlSession) > 0 Then
                        fileContent.Seek(0, SeekOrigin.Begin)
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'obtenir les métadonnées Exif.")

                        Dim exifMetadataInstances As List(Of InstanceMetadonnee) = alrotoObjectFacade.GetExifMetadataInstances(sqlSession, fileContent)

                        If exifMetadataInstances IsNot Nothing Then
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", count du exifMetadataInstances : " + exifMetadataInstances.Count.ToString)
                        Else
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", exifMetadataInstances est vide")
                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant la boucle pour le métadonné Exif.")

                        For Each objExifMetadataParameterSet As InstanceMetadonnee In exifMetadataInstances
                            listeOfficeParam.Add(objExifMetadataParameterSet)
                        Next
                    ElseIf GetExtension(filename).ToLower() = "pdf" AndAlso pdfPropertiesParametersFacade.GetNbrActiveMetadataPdfParameters(sqlSession) > 0 Then
                        Dim m_asposeConversion As GALMEZA.ConversionWithAspose.ConversionWithAspose
                        m_asposeConversion = New GALMEZA.ConversionWithAspose.ConversionWithAspose
                        fileContent.Seek(0, SeekOrigin.Begin)
                        Dim listePdfMetadata As InstanceMetadonneeList = New InstanceMetadonneeList()
                        Try
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'obtenir les métadonnées PDF.")
                            listePdfMetadata = pdfPropertiesParametersFacade.GetPdfMetadataInstances(sqlSession, fileContent, filename)
                        Catch ex As FileLockedByPassword
                            ' As for Office files, a locked PDF still gets stored, with no PDF
                            ' metadata, and the message is logged once the file has an ID.
                            msg = ex.ToString()
                        End Try

                        If listePdfMetadata IsNot Nothing Then
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", count du listePdfMetadata : " + listePdfMetadata.Count.ToString)
                        Else
                            m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", listePdfMetadata est vide")
                        End If

                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant la boucle pour les métadonnées PDF.")

                        For Each objPdfMetadataParameterSet As InstanceMetadonnee In listePdfMetadata
                            listeOfficeParam.Add(objPdfMetadataParameterSet)
                        Next
                    End If
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant de remettre la position a zéro apres les métadonnées Exif et Office.")

                    ' The add command receives this stream, so it must start at position 0
                    ' regardless of which extraction branch read it.
                    fileContent.Seek(0, SeekOrigin.Begin)

                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'ajouter le fichier dans la BD.")

                    ' The list passed here already holds the extracted metadata; the command
                    ' writes the file and its content inside the open transaction.
                    Dim addDoc As Command.AjouterDocumentCommand = New Command.AjouterDocumentCommand(tempFile, fileContent, fileData.Length, MIMEType, False, filename, folderId, username, listeOfficeParam, sqlSession, "")
                    addDoc.Executer()
                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", après avoir ajouté le fichier dans la BD.")

                    ' The lock message is logged only here because the new file ID is needed to
                    ' identify it.
                    If Not String.IsNullOrEmpty(msg) Then
                        m_logger.Error(msg + ", Pour le fichier : " + tempFile.ID.ToString())
                    End If

                    m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", le fichier suivant à été ajouté a AlroTo : " + tempFile.ID.ToString())

                    ' The ID read from tempFile after the command becomes the return value, but if
                    ' saving metadata or committing throws, the catch below replaces it with -1
                    ' and rolls back.
                    result = tempFile.ID

                    If listeOfficeParam IsNot Nothing Then
                        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", avant d'ajouter les métadonnées au fichier.")
                        ' The metadata set is tied to both the new file ID and its creation event
                        ' ID, and is saved inside the same transaction so it commits or rolls back
                        ' with the file.
                        listeOfficeParam.SaveListAsMetadataSet(sqlSession, tempFile.ID, tempFile.IdCreatedEvent)
                    End If

                    If sqlSession.TransactionState = DalSession.TransactionStates.InTransaction Then
                        sqlSession.CommitTransaction()
                    End If
                End If
            Catch ex As DossierGIDUnitAdmException
                m_logger.Error("Fonction " + MethodBase.GetCurrentMethod.Name + ", le fichier n'a pas la même unité administrative que le dossier GID dans laquelle vous ajouter le fichier.")
                If sqlSession.TransactionState = DalSession.TransactionStates.InTransaction Then
                    sqlSession.RollbackTransaction()
                End If
                result = -2

            Catch ex As Exception
                m_logger.Error("Fonction " + MethodBase.GetCurrentMethod.Name + ", l'erreur suivante est survenu : " + ex.Message)
                ' Errors raised before the transaction began arrive with no transaction open, so
                ' only a transaction that was actually started is rolled back.
                If sqlSession.TransactionState = DalSession.TransactionStates.InTransaction Then
                    sqlSession.RollbackTransaction()
                End If
                result = -1

            Finally
                ' These releases run on success and on every failure; each object is tested first
                ' because a stage that failed or was skipped leaves its variables Nothing.
                If fileContent IsNot Nothing Then
                    fileContent.Close()
                    fileContent.Dispose()
                End If
                If parentFolder IsNot Nothing Then
                    parentFolder.Dispose()
                End If
                If tempFile IsNot Nothing Then
                    tempFile.Dispose()
                End If
                If ruleConser IsNot Nothing Then
                    ruleConser.Dispose()
                End If
                If currentConvention IsNot Nothing Then
                    currentConvention.Dispose()
                End If
                If initDate IsNot Nothing Then
                    initDate.Dispose()
                End If
                If listeOfficeParam IsNot Nothing Then
                    listeOfficeParam.Dispose()
                End If
            End Try
        End Using
        ' Logs the final code or ID; a code set before the Try, such as -62, -7 or -6, reaches
        ' this point without any transaction having been opened.
        m_logger.Debug("Fonction " + MethodBase.GetCurrentMethod.Name + ", le resultat est : " + result.ToString)
        Return result
    End Function



#End Region

End Class
