' Turns a GED link number and a JSON list of structure levels into a chain of folders under a
' classification root folder, then stores a new file in the deepest folder, lists the files found
' there, or deletes those files. The add path validates the link, creates any missing folder
' level, builds the file record from the parent folder's retention calendar and metadata, adds
' metadata read from Office or image content, and writes everything in one session transaction.
' The list path checks the posted levels against the levels stored for the link and only follows
' folders that already exist. The delete path reuses the list path and removes each returned file.
' Failures come back as zero or negative return codes rather than exceptions.
Imports System.IO
Imports System.IO.Path
Imports System.Web.Script.Serialization
Imports Ionic.Zip
Imports System.Configuration.ConfigurationManager
Imports System.Web.HttpServerUtility
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Web.Security.AntiXss
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.FileTools.PdfPasswordRemover
Imports GALMEZA.ExifExtractor
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Parameters
Imports GALMEZA.FileTools.OfficePropertiesExtractor
Imports GALMEZA.ReportGenerator.ActiveReports.Models
Imports GALMEZA.OCR.OCRDatasPropertie
Imports GALMEZA.OCR.OCRAnalyzer
Imports GALMEZA.Weldarex.AlroTo.Commun.AlroToConfig
Imports GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects

Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' Returns the new file ID on success. Returns the validation code unchanged when
    ''' ValidateGedLinkInfos gives anything but 0, or -1 when any later step throws.
    ''' titleMetadataError is passed straight through to ValidateGedLinkInfos.
    ''' </summary>
    Public Function AddNewFileWithLienGED(ByVal userID As String, ByVal conventionID As Long,
                                          ByVal filename As String, ByVal description As String,
                                          ByVal MIMEType As String, ByVal fileData As Byte(),
                                          ByVal documentDate As String, ByVal fileTitle As String,
                                          ByVal lienGED As String, ByVal structures As String,
                                          ByVal lstMetadonnes As String, ByRef titleMetadataError As String) As Long

        Dim result As Long = 0
        Dim confidentialityID As Long
        ' Stays False when the convention cannot be loaded, so no file sequence number is
        ' requested in that case.
        Dim activationNoSeqFichier As Boolean
        Dim useParentSequence As Boolean
        Dim noSequence As String
        Dim managerId As Long
        Dim managerFullname As String = Nothing
        Dim infosParentMetadonnees As InstanceMetadonneeList = Nothing
        Dim infosParentCalendrier As Calendrier = Nothing
        Dim newCalendrierCodeClassificationID As Long = 0
        ' Reused across the method. It first holds the classification code ID used for the root
        ' lookup, then the ID of the current folder as the structure levels are walked, and
        ' finally the parent folder of the new file.
        Dim newCodeClassificationID As Long = 0
        ' This default title is passed to both ValidateGedLinkInfos and AddNewFolderWithSecurity.
        Dim newCodeClassificationTitle As String = "Aucune"
        Dim currentConvention As Convention = Nothing
        Dim parentDossier As Dossier = Nothing
        Dim regleConservation As RegleConservation = Nothing
        Dim newFichier As Fichier = Nothing
        Dim streamData As MemoryStream = Nothing
        Dim auroraAlroToStructureArray As List(Of JsonAuroraAlroToStrutucture) = Nothing
        Dim auroraAlroToMetadonneeArray As List(Of JsonAuroraAlroToMetadonnee) = Nothing
        ' The Using block disposes the session after the Finally below has run, including on the
        ' early Return statements.
        Using sess As DALSession = GEDEntite.DALFactory.OpenSession()
            Try
                ' A failed convention lookup is swallowed on purpose. currentConvention then stays
                ' Nothing, and the check further down returns -7.
                Try
                    currentConvention = Convention.GetConvention(conventionID, sess)
                    activationNoSeqFichier = currentConvention.Params.IsActivationNoSeqFichier
                Catch ex As Exception
                    ' Nothing
                End Try

                ' The extension check runs before the convention check, so a bad extension returns
                ' -62 even when the convention is also missing.
                If (AlroToUtils.IsValidExtension(filename) = False) Then
                    Return -62
                End If

                If currentConvention Is Nothing Then
                    Return -7
                End If

                Try
                    ' Any result other than 0 skips the whole creation block and is returned as
                    ' the function result. An exception from the validation is mapped to -1.
                    result = ValidateGedLinkInfos(sess, lienGED, structures, lstMetadonnes, titleMetadataError, newCodeClassificationID, newCodeClassificationTitle,
                                                  auroraAlroToStructureArray, auroraAlroToMetadonneeArray)
                Catch ex As Exception
                    result = -1
                End Try

                If result = 0 Then

                    ' The root folder title is built as "Code - Titre" and looked up with parent
                    ' 0. For example, code "100" and title "Admin" give the title "100 - Admin".
                    Dim newCodeClassification = CodeClassification.GetCodeClassification(sess, newCodeClassificationID)
                    newCodeClassificationID = GetFolderByTitle(userID, conventionID, 0, newCodeClassification.Code & " - " & newCodeClassification.Titre)

                    Dim listStructAlroTo As New List(Of String)

                    ' Each structure level becomes one folder title: the fixed text, a space, then
                    ' the variable value. For example, "Projet" with "42" gives "Projet 42", a
                    ' value alone gives "42", and both empty gives an empty title.
                    For Each item As JsonAuroraAlroToStrutucture In auroraAlroToStructureArray
                        Dim strStructAlroTo = String.Empty
                        If Not String.IsNullOrEmpty(item.TexteFixe) Then
                            strStructAlroTo = item.TexteFixe
                            If Not String.IsNullOrEmpty(item.ValeurVariable) Then
                                strStructAlroTo = strStructAlroTo & " " & item.ValeurVariable
                            End If
                        Else
                            If Not String.IsNullOrEmpty(item.ValeurVariable) Then
                                strStructAlroTo = item.ValeurVariable
                            End If
                        End If

                        listStructAlroTo.Add(strStructAlroTo)
                    Next

                    ' Levels are walked in list order, and each title is looked up under the
                    ' folder found or created for the previous level, so the list order fixes the
                    ' nesting depth.
                    For Each item As String In listStructAlroTo
                        Dim IDfolder = GetFolderByTitle(userID, conventionID, newCodeClassificationID, item)

                        ' A lookup result of 0 is treated as "not found". The folder is created
                        ' under the current one, and its returned ID becomes the parent for the
                        ' next level.
                        If IDfolder = 0 Then
                            'Création du dossier
                            newCodeClassificationID = AddNewFolderWithSecurity(userID, conventionID, newCodeClassificationID, CStr(13), item, String.Empty,
                                                                                String.Empty, newCodeClassificationTitle, String.Empty, Date.Now, String.Empty, String.Empty, "A", "P", False, False)
                        Else
                            newCodeClassificationID = IDfolder
                        End If
                    Next
                    'Creation du fichier
                    newFichier = New Fichier()

                    'La  manager est créateur du fichier  :)
                    GetInfoParentFolder(userID, newCodeClassificationID, sess, GEDObjetTypes.Fichier, infosParentMetadonnees, infosParentCalendrier, managerFullname, False, True)
                    ' The calendar, metadata list and manager name used below are the values held
                    ' after the GetInfoParentFolder call on the deepest folder. The manager is
                    ' therefore recorded as both creator and modifier.
                    With newFichier
                        .IDParent = newCodeClassificationID
                        .IdConvention = conventionID
                        .Titre = fileTitle
                        .description = description
                        .CreerPar = managerFullname
                        .ModifiePar = managerFullname
                        .NoLienGED = lienGED
                        ' Only a string that parses as a date and differs from Date.MinValue is
                        ' stored. Otherwise DateDuDocument keeps its default value.
                        If IsDate(documentDate) AndAlso documentDate <> Date.MinValue Then
                            .DateDuDocument = documentDate
                        End If
                        If confidentialityID > 0 Then
                            .IdConfidentiality = confidentialityID
                        End If
                        .CalendrierConservation = infosParentCalendrier
                        ' A sequence number is requested only when the convention enables file
                        ' sequences and the calendar has a classification ID. If
                        ' CalendrierConservation is Nothing, the exception lands in the outer
                        ' Catch and the method returns -1.
                        If activationNoSeqFichier AndAlso .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                            Dim calendrierDAL As ICalendrierDAL = CType(GEDEntite.DALFactory.GetDAL(sess, "Calendrier"), ICalendrierDAL)
                            .CalendrierConservation.NumeroSequence = calendrierDAL.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID,
                                                                                                         -1, -1, -1, currentConvention.Params.MasqueSequence,
                                                                                                         currentConvention.Params.OpNoSequenceGlobal)
                        End If
                        ' Runs after the sequence number is set, so the calendar is completed with
                        ' that number already in place.
                        .CalendrierConservation.CompleterInfoCalendrier(newFichier, conventionID, sess)
                    End With

                    ' A transaction is opened only when none is active. The document insert, the
                    ' metadata save and the commit below then form one unit that the outer Catch
                    ' can roll back.
                    If sess.TransactionState = DALSession.TransactionStates.NoTransaction Then
                        sess.BeginTransaction()
                    End If

                    ' The bytes are copied into a stream whose position is reset before each
                    ' reader, because every reader and the insert command read from the current
                    ' position.
                    streamData = New MemoryStream
                    streamData.Write(fileData, 0, fileData.Length)
                    streamData.Position = 0

                    'Récupération des metadonnées via le métadonné Office si le fichier est de type Office 
                    Dim objectFacades As IObjectFacade = New ObjectFacade
                    Dim officeParam As New OfficePropertiesParametersFacade
                    Dim pdfParam As New PdfPropertiesParametersFacade
                    Dim exceptionPdfMetadata As String = String.Empty
                    ' Only the first matching branch runs, in this order: Office, then image. Each
                    ' branch also requires at least one active parameter in the metadata
                    ' catalogue.
                    If officeParam.IsOfficeFile(filename) AndAlso officeParam.GetNbrActiveMetadataOfficeParameters(sess) > 0 Then 'Si le fichier est de type Office et il y a des paramètres actifs dans le catalogue
                        streamData.Seek(0, SeekOrigin.Begin) ' on remet la position du stream à zéro avant de commencer la lecture
                        Dim listeOfficeMetadata As InstanceMetadonneeList = New InstanceMetadonneeList()
                        ' A password-locked file does not stop the upload. The exception text is
                        ' kept and logged once the file has an ID, and the metadata list stays the
                        ' empty one created above.
                        Try
                            listeOfficeMetadata = officeParam.GetOfficeMetadataInstances(sess, streamData, filename)
                        Catch ex As FileLockedByPassword
                            exceptionPdfMetadata = CType(ex, Exception).ToString()
                        End Try

                        If listeOfficeMetadata IsNot Nothing Then
                            m_logger.Debug("Fonction AddNewFileWithLienGED, count du listeOfficeParam : " + listeOfficeMetadata.Count.ToString())
                        Else
                            m_logger.Debug("Fonction AddNewFileWithLienGED, listeOfficeParam est vide")
                        End If

                        'Ajout des métadonnées au fichier
                        m_logger.Debug("Fonction AddNewFileWithLienGED, avant la boucle pour le métadonné Office.")
                        ' Extracted values are appended to the parent's metadata list, so one list
                        ' carries both inherited and extracted metadata into the insert command
                        ' and the later save.
                        For Each iter In listeOfficeMetadata
                            infosParentMetadonnees.Add(iter)
                        Next

                    ElseIf objectFacades.IsImageFile(filename) AndAlso ExifMetadataParameter.GetNbrActiveMetadataExifParameters(sess) > 0 Then 'Si le fichier est de type image et il y a des paramètres actifs dans le catalogue
                        streamData.Seek(0, SeekOrigin.Begin) ' on remet la position du stream à zéro avant de commencer la lecture
                        m_logger.Debug("Fonction AddNewFileWithLienGED, avant d'obtenir les métadonnées Exif.")
                        ' No local Try surrounds the Exif read. Any failure here reaches the outer
                        ' Catch, which rolls back and returns -1.
                        Dim exifMetadataInstances As List(Of InstanceMetadonnee) = objectFacades.GetExifMetadataInstances(sess, streamData)

                        If exifMetadataInstances IsNot Nothing Then
                            m_logger.Debug("Fonction AddNewFileWithLienGED, count du exifMetadataInstances : " + exifMetadataInstances.Count.ToString())
                        Else
                            m_logger.Debug("Fonction AddNewFileWithLienGED, exifMetadataInstances est vide")
                        End If

                        m_logger.Debug("Fonction AddNewFileWithLienGED, avant la boucle pour le métadonné Exif.")
                        'Ajout des métadonnées au fichier
                        For Each iter In exifMetadataInstances
                            infosParentMetadonnees.Add(iter)
                        Next

                    ElseIf GetExtension(filename).ToLower = "pdf" AndAlso pdfParam.GetNbrActiveMetadataPdfParameters(sess) > 0 Then 'Si le fichier est de type PDF et il y a des paramètres actifs dans le catalogue
                        Dim conversionAsp As New GALMEZA.ConversionWithAspose.ConversionWithAspose
                        Dim listePdfMetadata As InstanceMetadonneeList
                        streamData.Seek(0, SeekOrigin.Begin) ' on remet la position du stream à zéro avant de commencer la lecture
                        listePdfMetadata = New InstanceMetadonneeList()

                        ' A password-locked file is handled the same way as in the Office branch:
                        ' the exception text is kept and the upload continues.
                        Try
                            m_logger.Debug("Fonction AddNewFileWithLienGED, avant d'obtenir les métadonnées PDF.")
                            listePdfMetadata = pdfParam.GetPdfMetadataInstances(sess, streamData, filename)
                        Catch ex As FileLockedByPassword
                            exceptionPdfMetadata = CType(ex, Exception).ToString()
                        End Try

                        If listePdfMetadata IsNot Nothing Then
                            m_logger.Debug("Fonction AddNewFileWithLienGED, count du listePdfMetadata : " + listePdfMetadata.Count.ToString())
                        Else
                            m_logger.Debug("Fonction AddNewFileWithLienGED, listePdfMetadata est vide")
                        End If

                        'Ajout des métadonnées au fichier
                        m_logger.Debug("Fonction AddNewFileWithLienGED, avant la boucle pour les métadonnées PDF.")
                        For Each iter In listePdfMetadata
                            infosParentMetadonnees.Add(iter)
                        Next
                    End If

                    m_logger.Debug("Fonction AddNewFileWithLienGED, avant de remettre la position a zéro apres les métadonnées Exif et Office.")
                    ' The position is rewound after whichever reader ran, so the insert command
                    ' stores the full content. The length is passed from fileData, not from the
                    ' stream.
                    streamData.Seek(0, SeekOrigin.Begin)

                    m_logger.Debug("Fonction AddNewFileWithLienGED, avant d'ajouter le fichier dans la BD.")
                    Call New AjouterDocumentCommand(newFichier, streamData, fileData.Length, MIMEType, False,
                                                    filename, newCodeClassificationID, managerFullname, infosParentMetadonnees, sess, "").Executer()

                    m_logger.Debug("Fonction AddNewFileWithLienGED, après avoir ajouté le fichier dans la BD.")
                    ' The locked-file error is logged only after the insert, because the file ID
                    ' is not known before that point.
                    If Not String.IsNullOrEmpty(exceptionPdfMetadata) Then
                        m_logger.Error(exceptionPdfMetadata & ", Pour le fichier : " & newFichier.ID.ToString())
                    End If

                    m_logger.Debug("Fonction AddNewFileWithLienGED, le fichier suivant à été ajouté a AlroTo : " & newFichier.ID.ToString())

                    ' Holds the new ID from here on. If a later metadata step throws, the Catch
                    ' still replaces it with -1 and rolls back the insert.
                    result = newFichier.ID
                    If infosParentMetadonnees IsNot Nothing Then
                        m_logger.Debug("Fonction AddNewFileWithLienGED, avant d'ajouter les métadonnées au fichier.")
                        ' The combined metadata set is saved against the new file and the event ID
                        ' recorded by the insert.
                        infosParentMetadonnees.SaveListAsMetadataSet(sess, newFichier.ID, newFichier.IdCreatedEvent)
                    End If

                    ' Each title/value pair in auroraAlroToMetadonneeArray is then attached to the
                    ' new file by title.
                    For Each item In auroraAlroToMetadonneeArray
                        AddMetadataToObject(userID, newFichier.ID, item.TitreMetadonnee, item.ValeurMetadonnee)
                    Next

                    If sess.TransactionState = DALSession.TransactionStates.InTransaction Then
                        sess.CommitTransaction()
                    End If
                End If
            Catch ex As Exception
                ' Catches failures from every step, including the commit. A rollback happens only
                ' when a transaction is still open.
                m_logger.Error("Fonction AddNewFileWithLienGED, l'erreur suivante est survenu : " + ex.Message)

                If sess.TransactionState = DALSession.TransactionStates.InTransaction Then
                    'Si le commit a échoué, on annule tout
                    sess.RollbackTransaction()
                End If
                result = -1
            Finally
                ' Disposes the objects this method holds. It also runs on the early returns for an
                ' invalid extension or a missing convention.
                If Not streamData Is Nothing Then
                    streamData.Close()
                    streamData.Dispose()
                End If
                If Not parentDossier Is Nothing Then
                    parentDossier.Dispose()
                End If
                If Not newFichier Is Nothing Then
                    newFichier.Dispose()
                End If
                If Not regleConservation Is Nothing Then
                    regleConservation.Dispose()
                End If
                If Not currentConvention Is Nothing Then
                    currentConvention.Dispose()
                End If
                If Not infosParentCalendrier Is Nothing Then
                    infosParentCalendrier.Dispose()
                End If
                If Not infosParentMetadonnees Is Nothing Then
                    infosParentMetadonnees.Dispose()
                End If
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the code from GetListOfFilesFromFolder3 for the deepest folder, or 0 when one of the
    ''' structure folders does not exist. It returns -7 for a missing convention, -6 for an unknown
    ''' user name, -2 for an unknown link, -3 for a structure mismatch and -1 on an exception. The
    ''' first four output arrays are reset to Nothing first.
    ''' </summary>
    Public Function GetListOfFilesFromLienGED(ByVal userID As String, ByVal conventionID As Long, ByVal lienGED As String, ByVal strStructure As String, ByRef filesID As Long(), ByRef filenames As String(), ByRef filesSizeKo As Decimal(), ByRef documentDates As Date(),
                                              ByRef datesCreation As Date(), ByRef usagersCreation As String(), ByRef usagersPrenomNomCreation As String()) As Integer
        m_logger.Debug("Début de la fonction GetListOfFilesFromLienGED (AlroToWebDALService)")
        m_logger.Debug("Paramètres de la fonction reçus: userID=" & userID & ", conventionID=" & conventionID & ", noLien=" & lienGED & ", structure=" & strStructure)

        Dim result As Integer
        Dim currentConvention As Convention = Nothing
        Dim parentID As Long = 0
        Dim newCodeClassificationID As Long = 0
        filesID = Nothing
        filenames = Nothing
        filesSizeKo = Nothing
        documentDates = Nothing
        ' The session is opened before the Using block, and the Using block still disposes it on
        ' every exit path.
        Dim sess As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim currentLien As AuroraAlroToLien = Nothing
        Dim auroraAlroToStrutucture As List(Of JsonAuroraAlroToStrutucture) = Nothing
        Dim dbAuroraAlroToStructure As SortableBindingList(Of AuroraAlroToStructure) = Nothing
        Dim serializer As New JavaScriptSerializer

        Using sess
            Try
                Try
                    currentConvention = Convention.GetConvention(conventionID, sess)
                Catch ex As Exception
                    'Nothing
                End Try
                If currentConvention Is Nothing Then
                    result = -7
                End If
                Dim managerFullname As String = Nothing
                Dim lienGEDParent As String = String.Empty
                ' result starts at 0, and each later stage runs only while it is still 0, so the
                ' first failure code found is the one returned.
                If result = 0 Then
                    managerFullname = GetAlrotoUserName(userID, False, sess)
                    If String.IsNullOrEmpty(managerFullname) Then
                        result = -6
                    End If
                End If

                If result = 0 Then
                    Try
                        ' A missing link, or a lookup that throws, leaves currentLien as Nothing,
                        ' and the next check turns that into -2.
                        currentLien = AuroraAlroToLien.FetchAuroraAlroToLienByNumber(sess, lienGED)
                        newCodeClassificationID = currentLien.IdCodeClass
                    Catch ex As Exception
                        'nothing
                    End Try
                    If currentLien Is Nothing Then
                        result = -2
                    End If
                End If

                If result = 0 Then
                    ' Malformed JSON throws and ends as -1. An empty level list gives -3.
                    auroraAlroToStrutucture = serializer.Deserialize(Of List(Of JsonAuroraAlroToStrutucture))(strStructure)

                    dbAuroraAlroToStructure = AuroraAlroToStructure.FetchAuroraAlroToStructureListByLien(sess, currentLien.Id)
                    If auroraAlroToStrutucture.Count = 0 Then
                        result = -3
                    End If
                End If

                If result = 0 Then
                    ' Each posted level is compared with every stored level that has the same
                    ' Niveau. The fixed texts must match. When both sides have a variable, the
                    ' posted value must be filled; when neither has one, the posted value must be
                    ' empty. A variable on only one side gives -3. Exit For leaves only the inner
                    ' loop, so the remaining posted levels are still checked, but result stays
                    ' non-zero.
                    For Each item As JsonAuroraAlroToStrutucture In auroraAlroToStrutucture
                        For Each val As AuroraAlroToStructure In dbAuroraAlroToStructure
                            If item.Niveau = val.Niveau Then
                                If item.TexteFixe = val.TexteFixe Then
                                    If Not String.IsNullOrEmpty(item.Variable) AndAlso Not String.IsNullOrEmpty(val.Variable) Then
                                        If String.IsNullOrEmpty(item.ValeurVariable) Then
                                            result = -3
                                            Exit For
                                        End If
                                    ElseIf String.IsNullOrEmpty(item.Variable) AndAlso String.IsNullOrEmpty(val.Variable) Then
                                        If Not String.IsNullOrEmpty(item.ValeurVariable) Then
                                            result = -3
                                            Exit For
                                        End If
                                    Else
                                        result = -3
                                        Exit For
                                    End If
                                Else
                                    result = -3
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If

                If result = 0 Then
                    Dim newCodeClassification = CodeClassification.GetCodeClassification(sess, newCodeClassificationID)
                    ' The root title is built the same way as in AddNewFileWithLienGED, so both
                    ' methods resolve the same folders.
                    parentID = GetFolderByTitle(userID, conventionID, 0, newCodeClassification.Code & " - " & newCodeClassification.Titre)

                    Dim listStructAlroTo As New List(Of String)

                    ' The title rule must stay identical to the one used when adding files, or the
                    ' lookups below will miss folders that were created by the add path.
                    For Each item As JsonAuroraAlroToStrutucture In auroraAlroToStrutucture
                        Dim strStructAlroTo = String.Empty
                        If Not String.IsNullOrEmpty(item.TexteFixe) Then
                            strStructAlroTo = item.TexteFixe
                            If Not String.IsNullOrEmpty(item.ValeurVariable) Then
                                strStructAlroTo = strStructAlroTo & " " & item.ValeurVariable
                            End If
                        Else
                            If Not String.IsNullOrEmpty(item.ValeurVariable) Then
                                strStructAlroTo = item.ValeurVariable
                            End If
                        End If

                        listStructAlroTo.Add(strStructAlroTo)
                    Next

                    For Each item As String In listStructAlroTo
                        Dim IDfolder = GetFolderByTitle(userID, conventionID, parentID, item)

                        ' Unlike the add path, nothing is created here. A missing level returns 0
                        ' at once, the output arrays stay Nothing, and the closing debug log is
                        ' skipped.
                        If IDfolder = 0 Then
                            Return 0
                        Else
                            parentID = IDfolder
                        End If
                    Next
                End If
                If result = 0 Then
                    ' Runs only after every level resolved, with parentID holding the deepest
                    ' folder of the chain.
                    result = GetListOfFilesFromFolder3(userID, conventionID, parentID, False, Nothing, False, filesID, filenames, filesSizeKo, documentDates, datesCreation, usagersCreation, usagersPrenomNomCreation)
                End If

            Catch ex As Exception
                ' Any exception, including one from deserialisation or from the folder lookups, is
                ' logged and reported as -1.
                m_logger.Error("Fonction GetListOfFilesFromLienGED (AlroToWebDALService), l'erreur suivante est survenu : " + ex.Message)

                result = -1
            End Try
        End Using

        m_logger.Debug("Fin de la fonction GetListOfFilesFromLienGED (AlroToWebDALService) avec comme retour: " & result.ToString())

        Return result
    End Function

    ''' <summary>
    ''' Returns 1 when every listed file is deleted or the list is empty, and returns the listing
    ''' code unchanged when it is 0 or negative. When a delete fails, it returns that failure code
    ''' minus 100. It returns -1 on an exception.
    ''' </summary>
    Public Function DeleteFilesFromLienGED(ByVal userID As String, ByVal conventionID As Long, ByVal noLien As String, ByVal strStrucuture As String) As Integer
        Dim res As Integer = 1
        Dim result As Integer
        'Appel de la fonction GetListOfFilesFromLienGED afin de récupérer la liste des fichiers à supprimer
        Dim filesID As Long()
        Dim filenames As String()
        Dim filesSizeKo As Decimal()
        ' These arrays are filled by the ByRef outputs of GetListOfFilesFromLienGED.
        Dim documentDates As Date(), datesCreation As Date(), usagersCreation As String(), usagersPrenomNomCreation As String()

        Try
            result = GetListOfFilesFromLienGED(userID, conventionID, noLien, strStrucuture, filesID, filenames, filesSizeKo, documentDates, datesCreation, usagersCreation, usagersPrenomNomCreation)

            ' Only a positive listing result leads to deletion. The 0 returned for a missing
            ' folder level is passed back as is.
            If result > 0 Then
                'Si la fonction GetListOfFilesFromLienGED retourne un résultat sans erreur on procéde à la suppression des fichiers
                For Each ID As Long In filesID
                    'Suppression du fichier
                    res = CleanupObjectWithSecurity(userID, ID, True, True, True)
                    'Si la suppression du fichier ne se passe pas correctement, on arrete la boucle.
                    If res <> 1 Then
                        ' Files deleted before this point stay deleted, because the loop is not
                        ' wrapped in any transaction.
                        m_logger.Error("Fonction DeleteFilesFromLienGED (lien: " & noLien & "), erreur lors de la syppression du fichier ID " & ID.ToString())
                        ' The offset separates delete failures from the listing codes. For
                        ' example, a delete result of -5 becomes -105, and 0 becomes -100.
                        res = res - 100
                        Exit For
                    End If
                Next
            Else
                Return result
            End If
            'Erreur inconnue (ex)
        Catch ex As Exception
            m_logger.Error("Fonction DeleteFilesFromLienGED (lien: " & noLien & "), l'erreur suivante est survenu : " + ex.Message)
            ' The exception is logged and the function returns -1 instead of a delete result.
            res = -1
        End Try
        Return res
    End Function

End Class
