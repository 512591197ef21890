' Creates dynamic-form documents and new versions of them from a template, and builds the field
' values used to fill them. SaveNewForm and SaveVersionForm follow the same path: they may bind
' localized proposer and approver labels into the Word content, store the document or version, and
' save a DynamicFormLink that holds the agenda titles and the raw field string. Both then pass
' attachments to GenerateAttachments and may send the first approval email. LoadAttachments,
' TransferFileAndAttachments and AppendAttachmentsToForm work on the two-way object references
' that tie a form to its attachments. FillValuesFields merges template controls, approval-circuit
' data and an encoded "{code=value}" string into parallel control and value lists, reading
' signatures, names and dates from the trust list through the private helpers.
Imports System.Globalization
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Resources
Imports GdPicture14
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Notification
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Form
Imports GALMEZA.ExifExtractor
Imports GALMEZA.PGOfficePropertiesExtractor
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Dynamicdocument
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Dynamicdocument
Imports GALMEZA.ConversionWithAspose
Imports GALMEZA.AntiXSSProtection


Namespace Form
Public Class FormFacade
    Implements IFormFacade

#Region "Attributes"

    ''' <summary>
    ''' Shared by every instance; SaveNewForm uses it to log the raw field values at debug level.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Placeholder shown for an empty field. FillValuesFields writes it when fillEmptyFields is
    ''' true, and GetApprovalDateTime returns it when no approved entry matches.
    ''' </summary>
    Private Const EMPTY_VALUE As String = "____________"
    ''' <summary>
    ''' Default result of GetApproverSignature and GetApproverName when no approved entry matches or
    ''' the user has no signature data. FillValuesFields treats it like EMPTY_VALUE and never
    ''' captures it as the credit certificate value.
    ''' </summary>
    Private Const EMPTY_VALUE_SIGNATURE As String = "________________________"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates a new form document from the template whose id is idObjetParent, places it in
    ''' idFolder and returns the new object id. The incoming id argument is overwritten with the id
    ''' of the added document. The order matters: the document is added first because its id keys
    ''' the DynamicFormLink, the trust-model copy and the attachment references. Any exception is
    ''' rethrown unchanged.
    ''' </summary>
    Public Function SaveNewForm(ByVal id As String, ByVal idObjetParent As String, ByVal idFolder As Long, ByVal currentConv As Convention,
                                ByVal user As String, ByVal fileStream As Stream, ByVal Attachments As Commun.SortableBindingList(Of GED.Council.Council_Attachment),
                                ByVal AbsoluteUrl As String, ByVal ordreJour As String, ByVal ordreJour2 As String, ByVal valuesFields As String,
                                ByVal generateNoResolution As Boolean, ByVal approuverFormulaire As Boolean, ByVal ResoFolderIDGD As Long,
                                ByVal IDConfidentiality As Long, ByVal includeDetailFormInDiary As Boolean, ByVal CodeClassIDCSP As Long, ByVal pathOcrFiles As String, ByVal ordreJourRtf As String, ByVal ordreJourRtf2 As String) As Long Implements Interfaces.Form.IFormFacade.SaveNewForm

        Try
            m_logger.Debug("Valeur des champs du formulaire ( " & ordreJour & " ) dans la fonction SaveNewForm de FormFacade : " & valuesFields)
            Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
            ' The parent object must be a file, which is the template. Any other type throws an
            ' exception with an empty message.
            Dim parent As ObjetSysteme = ObjetSysteme.GetParent(CLng(idObjetParent), objSession)
            If parent.Type <> GEDObjetTypes.Fichier Then
                Throw New Exception("")
            End If
            Dim templateDF As Fichier = Fichier.GetFichier(CLng(idObjetParent), objSession)
            Dim formContentType As String
            ' Square brackets are stripped from the agenda title before it becomes the file title.
            ' For example, "[Item 4] Budget" becomes "Item 4 Budget", which is then HTML-encoded.
            Dim newTitle As String = ordreJour.Replace("[", "").Replace("]", "")

            ' The Using block disposes the stream object it received at entry. If fileStream is
            ' later replaced by the bound copy, that replacement is disposed explicitly before End
            ' Using.
            Using (fileStream)

                ' The new file is a clone of the template, so it inherits the template's
                ' properties. Confidentiality is overridden only by a positive id; zero or a
                ' negative id keeps the cloned value.
                Dim newFileObject As Fichier = templateDF.Clone
                If IDConfidentiality > 0 Then
                    newFileObject.IdConfidentiality = IDConfidentiality
                End If
                ' The content type comes from the template's current file name, so the new
                ' document keeps the template's format.
                formContentType = MimeTypesUtil.GetContentType(templateDF.VersionCourrante.NomFichier, False)
                Dim instanceMetaDataList As New InstanceMetadonneeList
                ' Metadata is the template's instance list followed by the target folder's
                ' instances.
                instanceMetaDataList = templateDF.GetMetadataInstanceList
                Dim instMetadonneeList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, idFolder)

                For Each instanceMet As InstanceMetadonnee In instMetadonneeList
                    instanceMetaDataList.Add(instanceMet)
                Next

                ' Automatic-creation models for the file type are applied to the combined list.
                ' One metadata value is then updated only when both convention parameters are
                ' non-empty.
                Call ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.Fichier, instanceMetaDataList)
                If Not String.IsNullOrEmpty(currentConv.Params.TitleModelMetaCSP) AndAlso Not String.IsNullOrEmpty(currentConv.Params.ResoMetaValue) Then
                    Call InstanceMetadonneeList.UpdateMetaDataValue(objSession, currentConv.Params.TitleModelMetaCSP, currentConv.Params.ResoMetaValue, instanceMetaDataList)
                End If
                newFileObject.DateDuDocument = DateTime.Today()
                If Not String.IsNullOrEmpty(newTitle) Then
                    newFileObject.Titre = AntiXSSProtectionService.EncodeHTML(newTitle)
                End If

                ' These flags record whether proposer and seconder fields already exist. The
                ' template's stored control definitions are checked first, and the Word content is
                ' scanned only when no definition is found.
                Dim proposedByExist As Boolean = False
                Dim supportedByExist As Boolean = False
                Dim pconverter As New ConversionWithAspose.ConversionWithAspose()

                ' The DAL lookup checks both the French and English control codes against the
                ' template id.
                If CType(GEDEntite.DALFactory.GetDAL(objSession, "DynamicFormControl"), IDynamicFormControlDAL).IsDynamicFormControlPresent("ProposePar", "ProposedBy", CType(idObjetParent, Long)) Then
                    proposedByExist = True
                ElseIf pconverter.ValidateFieldsInWord(fileStream, "ProposePar", "ProposedBy") Then
                    proposedByExist = True
                End If
                If CType(GEDEntite.DALFactory.GetDAL(objSession, "DynamicFormControl"), IDynamicFormControlDAL).IsDynamicFormControlPresent("AppuyePar", "SupportedBy", CType(idObjetParent, Long)) Then
                    supportedByExist = True
                ElseIf pconverter.ValidateFieldsInWord(fileStream, "AppuyePar", "SupportedBy") Then
                    supportedByExist = True
                End If

                ' Labels are bound only when a resolution number is requested and neither field
                ' exists. The proposer label is added in the first language, and also in the
                ' second when the council is bilingual. The approver label is added the same way
                ' only when ResolutionNumberProposedBy is false. Example: a bilingual council with
                ' ResolutionNumberProposedBy false adds four controls and sets both flags; a
                ' unilingual one with it true adds one control and sets only proposedByExist.
                If generateNoResolution AndAlso proposedByExist = False AndAlso supportedByExist = False Then
                    Dim dynamicFormControlList As New Commun.SortableBindingList(Of GED.Form.DynamicFormControl)
                    Dim proposedByControl As DynamicFormControl
                    Dim rm As ResourceManager = My.Resources.ResourceGlobal.ResourceManager
                    Dim enCulture As New CultureInfo(currentConv.Params.CSP_Language_1)

                    proposedByControl = New DynamicFormControl
                    proposedByControl.Code = rm.GetString("ProposePar_Value", enCulture)
                    dynamicFormControlList.Add(proposedByControl)
                    If currentConv.Params.IsBilingualCouncil Then
                        enCulture = New CultureInfo(currentConv.Params.CSP_Language_2)

                        proposedByControl = New DynamicFormControl
                        proposedByControl.Code = rm.GetString("ProposePar_Value", enCulture)
                        dynamicFormControlList.Add(proposedByControl)
                    End If
                    proposedByExist = True

                    If Not currentConv.Params.ResolutionNumberProposedBy Then
                        enCulture = New CultureInfo(currentConv.Params.CSP_Language_1)

                        proposedByControl = New DynamicFormControl
                        proposedByControl.Code = rm.GetString("ApprouvePar_Value", enCulture)
                        dynamicFormControlList.Add(proposedByControl)
                        If currentConv.Params.IsBilingualCouncil Then
                            enCulture = New CultureInfo(currentConv.Params.CSP_Language_2)

                            proposedByControl = New DynamicFormControl
                            proposedByControl.Code = rm.GetString("ApprouvePar_Value", enCulture)
                            dynamicFormControlList.Add(proposedByControl)
                        End If
                        supportedByExist = True
                    End If

                    ' The count is always at least one here, because the proposer label is always
                    ' added. The stream is rewound so binding reads from its start. BindFields
                    ' returns an array, and its element 1 is opened as a file path; that file
                    ' becomes the stream that is stored.
                    If dynamicFormControlList.Count > 0 Then
                        fileStream.Position = 0
                        fileStream = New FileStream(pconverter.BindFields(fileStream, templateDF.VersionCourrante.NomFichier, dynamicFormControlList)(1), FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    End If

                End If

                ' Rewound before the upload. The length is converted through its string form to
                ' Int32, so a stream longer than Int32.MaxValue bytes makes Parse throw.
                fileStream.Position = 0

                Dim addDoc As New AjouterDocumentCommand(newFileObject, fileStream, Int32.Parse(fileStream.Length.ToString),
                                                 formContentType, False, templateDF.VersionCourrante.NomFichier, idFolder, user, instanceMetaDataList, objSession, "")
                addDoc.Executer()
                ' The new document's id is read from the command after Executer; every later step
                ' keys on it.
                id = addDoc.IdObjet.ToString

                ' The link ties the new document to its template. It stores the agenda titles in
                ' both languages, the RTF titles, the raw field string and the flags computed
                ' above, which SaveVersionForm later reads instead of rescanning the document.
                Dim objDynamicFormLink As New DynamicFormLink
                objDynamicFormLink.IdObjet = Long.Parse(id)
                objDynamicFormLink.DynamicFormTemplate = New DynamicFormFacade().Get(Long.Parse(idObjetParent), False, objSession)
                objDynamicFormLink.TitleItem = ordreJour
                objDynamicFormLink.TitleItem2 = ordreJour2
                objDynamicFormLink.Valuefields = valuesFields
                objDynamicFormLink.GenerateNoResolution = generateNoResolution
                objDynamicFormLink.ResoFolderIdGD = ResoFolderIDGD
                objDynamicFormLink.HasProposedBy = proposedByExist
                objDynamicFormLink.HasSupportedBy = supportedByExist
                objDynamicFormLink.IncludeDetailFormInDiary = includeDetailFormInDiary
                objDynamicFormLink.CodeClassIdCSP = CodeClassIDCSP
                objDynamicFormLink.TitreRTF = ordreJourRtf
                objDynamicFormLink.TitreRTF2 = ordreJourRtf2
                Dim dynamicFormLinkFacadeInstance = New DynamicFormLinkFacade
                dynamicFormLinkFacadeInstance.Save(objDynamicFormLink, objSession)
                ' Attachments are created in the same folder as the form. updateInfos is true, so
                ' references that already exist get their include flag and rank rewritten.
                If Attachments IsNot Nothing Then
                    Call GenerateAttachments(Attachments, newFileObject, objSession, idFolder, user, True, pathOcrFiles)
                End If

                ' Gestion circuit d approbation
                If objDynamicFormLink.DynamicFormTemplate.IdTrustModel > 0 Then
                    ' The template's trust model is copied onto the new document only when one is
                    ' set. This must happen before the approval step, because GetFirstToSendEmail
                    ' reads this document's trust list.
                    Dim fileObjectTrustModelFacadeInstance = New FileObjectTrustModelFacade()
                    fileObjectTrustModelFacadeInstance.Save(Long.Parse(id), objDynamicFormLink.DynamicFormTemplate.IdTrustModel, objSession)
                End If

                If approuverFormulaire = True Then
                    ' Returns 0 when the trust list is empty; in that case no email is sent even
                    ' if approval was requested.
                    Dim IdApprover As Long = GetFirstToSendEmail(Long.Parse(id))
                    If IdApprover > 0 Then
                        ' The URL is rewritten to point at the consultation page for the new form.
                        FormatAbsoluteUrl(AbsoluteUrl, Long.Parse(id))
                        Dim fileObjectTrustModelFacadeInstance = New FileObjectTrustModelFacade
                        fileObjectTrustModelFacadeInstance.CheckSendEmail(0, IdApprover, True, AbsoluteUrl, objSession, False, False, 0)
                    End If
                End If
                ' Disposes whatever fileStream now refers to, which is the bound FileStream after
                ' label binding. The original stream is left to the Using block.
                fileStream.Dispose()
            End Using
            Return Long.Parse(id)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Cuts AbsoluteUrl at "CreateDynamicForm" and appends the consultation page with the given id;
    ''' both callers pass the form's id. Example: "app/CreateDynamicForm.aspx?x=1" with 42 becomes
    ''' "app/consultationfichier.aspx?id=42". If the marker is absent or at position 0, the URL is
    ''' left unchanged.
    ''' </summary>
    Private Sub FormatAbsoluteUrl(ByRef AbsoluteUrl As String, ByVal idApprover As Long)
        Dim Idx As Integer = AbsoluteUrl.IndexOf("CreateDynamicForm")
        If Idx > 0 Then
            AbsoluteUrl = AbsoluteUrl.Substring(0, Idx)
            AbsoluteUrl = AbsoluteUrl + "consultationfichier.aspx?id=" + CStr(idApprover)
        End If
    End Sub

    ''' <summary>
    ''' Returns the Id of the first entry in the form's trust list, or 0 when the list is empty.
    ''' "First" means position 0 in the order GetTrustList returns. The method opens a session of
    ''' its own.
    ''' </summary>
    Private Function GetFirstToSendEmail(ID As Long) As Long
        Dim Idresult As Long = 0
        Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
        Dim listTrust As SortableBindingList(Of GED.Form.FileObjectTrustModel) = GetListFileObjectTrustModel(ID, objSession)
        If listTrust.Count > 0 Then
            Idresult = listTrust(0).Id
        Else
            Idresult = 0
        End If
        GetFirstToSendEmail = Idresult
    End Function

    ''' <summary>
    ''' Never returns Nothing; a missing list is replaced by an empty one so callers can read Count
    ''' and iterate without a null check.
    ''' </summary>
    Private Function GetListFileObjectTrustModel(idobject As Long, objSession As DALSession) As SortableBindingList(Of FileObjectTrustModel)
        Dim fileObjectTrustModelFacadeInstance = New FileObjectTrustModelFacade()
        Dim lstOfEmail = fileObjectTrustModelFacadeInstance.GetTrustList(idobject, objSession)

        If lstOfEmail Is Nothing Then
            lstOfEmail = New SortableBindingList(Of GED.Form.FileObjectTrustModel)
        End If

        Return lstOfEmail
    End Function

    ''' <summary>
    ''' Adds a new version to the existing form id and refreshes its title and DynamicFormLink.
    ''' Unlike SaveNewForm, whether proposer and seconder fields exist is read from the flags
    ''' already stored on the link, not from the template or the document. Titles, RTF titles and
    ''' the field string on the link are replaced only by non-empty values. The resolution flags,
    ''' folder id and class id are always overwritten.
    ''' </summary>
    Public Sub SaveVersionForm(ByVal id As String, ByVal user As String, ByVal fileStream As Stream, ByVal Attachments As Commun.SortableBindingList(Of GED.Council.Council_Attachment),
                               ByVal AbsoluteUrl As String, ByVal ordreJour As String, ByVal ordreJour2 As String, ByVal valuesFields As String, ByVal generateNoResolution As Boolean,
                               ByVal approuverFormulaire As Boolean, ByVal ResoFolderIDGD As Long, ByVal currentConv As Convention, ByVal includeDetailFormInDiary As Boolean,
                               ByVal CodeClassIDCSP As Long, ByVal pathOcrFiles As String, ByVal ordreJourRtf As String, ByVal ordreJourRtf2 As String) Implements Interfaces.Form.IFormFacade.SaveVersionForm
        Try
            Using fileStream
                Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
                Dim newFileObject As Fichier = Fichier.GetFichier(CLng(id), objSession)
                Dim newVersion As VersionFichier = newFileObject.VersionCourrante
                Dim newTitle As String = ordreJour.Replace("[", "").Replace("]", "")

                ' The title is saved only when a non-empty cleaned title differs from the stored
                ' one. The value stored is HTML-encoded.
                If Not String.IsNullOrEmpty(newTitle) AndAlso newFileObject.Titre <> newTitle Then
                    newFileObject.Titre = AntiXSSProtectionService.EncodeHTML(newTitle)
                    newFileObject.Save(objSession)
                End If

                ' The new version is cloned from the current one. An HTML file name is uppercased
                ' and given a ".doc" extension with a Word content type; for example,
                ' "minutes.html" becomes "MINUTES.doc".
                Dim newVersion1 As VersionFichier = newVersion.CloneVersion

                If newVersion1.NomFichier.ToUpper.Contains(".HTML") Then
                    newVersion1.ContentType = "APPLICATION/MSWORD"
                    newVersion1.NomFichier = newVersion1.NomFichier.ToUpper.Replace(".HTML", ".doc")
                End If
                newVersion1.UpdateObjProperties = True

                'update objdynamicformlink
                Dim dynamicFormLinkFacadeInstance As New DynamicFormLinkFacade

                Dim objDynamicFormLink As New DynamicFormLink
                ' The link loaded here decides whether labels still need binding, and it is
                ' updated and saved after the version is added.
                objDynamicFormLink = dynamicFormLinkFacadeInstance.Get(Long.Parse(id), objSession)

                ' Same label binding as in SaveNewForm. The flags are set on the link itself, so
                ' once it is saved, later versions skip binding. BindFields receives the current
                ' version's file name, not the renamed clone's.
                If generateNoResolution AndAlso objDynamicFormLink.HasProposedBy = False AndAlso objDynamicFormLink.HasSupportedBy = False Then
                    Dim dynamicFormControlList As New Commun.SortableBindingList(Of GED.Form.DynamicFormControl)
                    Dim pconverter As New ConversionWithAspose.ConversionWithAspose()

                    Dim rm As ResourceManager = My.Resources.ResourceGlobal.ResourceManager
                    Dim enCulture As New CultureInfo(currentConv.Params.CSP_Language_1)

                    Dim proposedByControl As New DynamicFormControl
                    proposedByControl.Code = rm.GetString("ProposePar_Value", enCulture)
                    dynamicFormControlList.Add(proposedByControl)
                    If currentConv.Params.IsBilingualCouncil Then
                        enCulture = New CultureInfo(currentConv.Params.CSP_Language_2)

                        proposedByControl = New DynamicFormControl
                        proposedByControl.Code = rm.GetString("ProposePar_Value", enCulture)
                        dynamicFormControlList.Add(proposedByControl)
                    End If

                    objDynamicFormLink.HasProposedBy = True

                    If Not currentConv.Params.ResolutionNumberProposedBy Then
                        enCulture = New CultureInfo(currentConv.Params.CSP_Language_1)

                        proposedByControl = New DynamicFormControl
                        proposedByControl.Code = rm.GetString("ApprouvePar_Value", enCulture)
                        dynamicFormControlList.Add(proposedByControl)
                        If currentConv.Params.IsBilingualCouncil Then
                            enCulture = New CultureInfo(currentConv.Params.CSP_Language_2)

                            proposedByControl = New DynamicFormControl
                            proposedByControl.Code = rm.GetString("ApprouvePar_Value", enCulture)
                            dynamicFormControlList.Add(proposedByControl)
                        End If

                        objDynamicFormLink.HasSupportedBy = True
                    End If

                    If dynamicFormControlList.Count > 0 Then
                        fileStream.Position = 0
                        fileStream = New FileStream(pconverter.BindFields(fileStream, newVersion.NomFichier, dynamicFormControlList)(1), FileMode.OpenOrCreate, FileAccess.ReadWrite)

                    End If
                End If

                fileStream.Position = 0
                ' The stream length goes through Int32.Parse, so the same size limit as in
                ' SaveNewForm applies.
                Dim addVersionCommand As New Command.AjouterVersionDocumentCommand(newVersion1, fileStream, Int32.Parse(fileStream.Length.ToString), newFileObject.ID, user, objSession, "", 0)
                addVersionCommand.Executer()

                If Not String.IsNullOrEmpty(ordreJour) Then
                    objDynamicFormLink.TitleItem = ordreJour
                End If
                If Not String.IsNullOrEmpty(ordreJour2) Then
                    objDynamicFormLink.TitleItem2 = ordreJour2
                End If

                If Not String.IsNullOrEmpty(valuesFields) Then
                    objDynamicFormLink.Valuefields = valuesFields
                End If

                objDynamicFormLink.GenerateNoResolution = generateNoResolution
                objDynamicFormLink.IncludeDetailFormInDiary = includeDetailFormInDiary
                objDynamicFormLink.ResoFolderIdGD = ResoFolderIDGD
                objDynamicFormLink.CodeClassIdCSP = CodeClassIDCSP

                If Not String.IsNullOrEmpty(ordreJourRtf) Then
                    objDynamicFormLink.TitreRTF = ordreJourRtf
                End If
                If Not String.IsNullOrEmpty(ordreJourRtf2) Then
                    objDynamicFormLink.TitreRTF2 = ordreJourRtf2
                End If

                dynamicFormLinkFacadeInstance.Save(objDynamicFormLink, objSession)

                If Attachments IsNot Nothing Then
                    ' Attachments are created in the form's parent folder, and existing references
                    ' get their rank and include flag refreshed.
                    Call GenerateAttachments(Attachments, newFileObject, objSession, newFileObject.IDParent, user, True, pathOcrFiles)
                End If

                If approuverFormulaire = True Then
                    Dim IdApprover As Long = GetFirstToSendEmail(Long.Parse(id))
                    If IdApprover > 0 Then

                        FormatAbsoluteUrl(AbsoluteUrl, Long.Parse(id))
                        Dim fileObjectTrustModelFacadeInstance = New FileObjectTrustModelFacade
                        fileObjectTrustModelFacadeInstance.CheckSendEmail(0, IdApprover, True, AbsoluteUrl, objSession, False, False, 0)

                    End If

                End If    'approuverFormulaire = True
                ' Disposes the bound FileStream when binding replaced the stream; the original
                ' stream is disposed by the Using block.
                fileStream.Dispose()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Follows the form's references in both directions and returns one attachment entry per
    ''' referenced object that is not flagged deleted ("O"). Each entry gets a fresh IdTemp GUID,
    ''' and its date comes from the object's creation date. When there are no references, the result
    ''' is an empty list. Otherwise it is sorted by Rank, then by ID.
    ''' </summary>
    Public Function LoadAttachments(ByVal id As String, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of GED.Council.Council_Attachment) Implements Interfaces.Form.IFormFacade.LoadAttachments
        Dim attachments As New Commun.SortableBindingList(Of GED.Council.Council_Attachment)
        Dim idObjet As Long
        Dim refList As ObjetRefList = ObjetRef.GetObjetRefBiDirection(objSession, System.Convert.ToInt64(id))
        If refList.Count > 0 Then
            For Each objRef As ObjetRef In refList
                ' The form can sit on either side of a reference, so the attachment is whichever
                ' end is not the form. For example, the pair (10, 25) and the pair (25, 10) both
                ' yield 25 when the form is 10.
                If objRef.IdObjet1 = System.Convert.ToInt64(id) Then
                    idObjet = objRef.IdObjet2
                Else
                    idObjet = objRef.IdObjet1
                End If
                Dim objetAttach As GEDObjet = ObjetSysteme.GetObjet(idObjet, objSession)
                If objetAttach.Supprime <> "O" Then
                    Dim attachment As New Council_Attachment
                    attachment.FileName = objetAttach.Titre
                    attachment.IdTemp = System.Guid.NewGuid()
                    attachment.Id = objetAttach.ID
                    attachment.IncludeInDiary = objRef.IsIncludeInDiary
                    attachment.Rank = objRef.Rank
                    attachment.DateDuDocument = objetAttach.CreerLe
                    attachment.CodeClassificationVolume = objetAttach.CodeClassificationVolume
                    attachments.Add(attachment)
                End If

            Next

            If attachments.Count > 0 Then
                Dim sortList As New List(Of SortCriteria)
                ' The sort is by Rank first, with ID breaking ties, which matches the contiguous
                ' ranks written by GenerateAttachments.
                sortList.Add(New SortCriteria("Rank", System.ComponentModel.ListSortDirection.Ascending))
                sortList.Add(New SortCriteria("ID", System.ComponentModel.ListSortDirection.Ascending))
                attachments.SortList(sortList)
            End If
        End If
        Return attachments
    End Function

    ''' <summary>
    ''' Moves a form and the attachments that share its current folder into idFolder. Attachments
    ''' stored in another folder stay where they are. The form itself is moved only after the loop,
    ''' and every comparison uses the folder the form had when it was fetched.
    ''' </summary>
    Public Sub TransferFileAndAttachments(ByVal idObjet As String, ByVal idFolder As Long, ByVal user As String) Implements Interfaces.Form.IFormFacade.TransferFileAndAttachments
        Try
            Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
            Dim docDAL As IDocumentDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
            Dim formObject As Fichier = docDAL.FetchDocument(CType(idObjet, Long), True, False)
            Dim attachments As Commun.SortableBindingList(Of GED.Council.Council_Attachment) = LoadAttachments(idObjet, objSession)
            Dim objDAL As IEmailDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "email"), IEmailDAL)

            For Each attachment As GED.Council.Council_Attachment In attachments
                ' The type comes from a simple object lookup. Only files and emails are moved;
                ' objects of any other type are ignored.
                Dim objType As GEDObjetTypes = GED.ObjetSysteme.GetObjetSimple(attachment.Id, objSession).Type
                Select Case objType
                    Case GEDObjetTypes.Fichier
                        Dim attachmentFichier As Fichier = docDAL.FetchDocument(attachment.Id, True, False)
                        ' A file attachment is moved when it shares the form's folder, even if
                        ' that folder is already idFolder.
                        If attachmentFichier.IDParent = formObject.IDParent Then
                            attachmentFichier.Deplacer(idFolder, user, True, objSession)
                        End If
                    Case GEDObjetTypes.Email
                        Dim attachmentEmail As Email = objDAL.FetchEmail(attachment.Id, True)
                        ' An email attachment is also skipped when it already sits in the target
                        ' folder.
                        If attachmentEmail.IDParent = formObject.IDParent AndAlso attachmentEmail.IDParent <> idFolder Then
                            attachmentEmail.Deplacer(idFolder, user, True, objSession)
                        End If
                End Select
            Next

            formObject.Deplacer(idFolder, user, True, objSession)
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when idFolder appears in the folder list that GetDossierParentList returns for
    ''' the object's parent folder. Null entries are skipped, and the search stops at the first
    ''' match.
    ''' </summary>
    Public Function IsInFormsFolder(ByVal idObjet As Long, ByVal idFolder As Long) As Boolean Implements Interfaces.Form.IFormFacade.IsInFormsFolder
        Dim isFound As Boolean = False
        Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
        Dim objet As GEDObjet = ObjetSysteme.GetObjetSimple(idObjet, objSession)
        Dim fileObjFacade As IObjectFacade = New GED.Facades.Objects.ObjectFacade
        Dim dossParentList As GED.DossierList = fileObjFacade.GetDossierParentList(objet.IDParent, objSession)

        For Each folder As GED.Dossier In dossParentList
            If folder IsNot Nothing AndAlso folder.ID = idFolder Then
                isFound = True
                Exit For
            End If
        Next

        Return isFound
    End Function

    ''' <summary>
    ''' Brings the reference table in line with the attachment list, and creates documents for new
    ''' uploads. A deleted entry with an id removes the reference in both orientations. An entry
    ''' with id 0 is uploaded as a new document and linked. An existing object marked NewAttachment
    ''' is linked. Any other live entry has its include flag and rank updated when updateInfos is
    ''' true. A deleted entry with id 0 does nothing.
    ''' </summary>
    Private Sub GenerateAttachments(ByVal attachments As Commun.SortableBindingList(Of GED.Council.Council_Attachment), ByVal newFileObject As Fichier,
                                    ByVal objSession As Commun.DAL.DALSession, ByVal idFolder As Long, ByVal user As String, ByVal updateInfos As Boolean, ByVal pathOcrFiles As String)
        Try
            ' Ranks count only entries that are not deleted, starting at 1, so they stay
            ' contiguous. For example, [A, B deleted, C] gives A rank 1 and C rank 2.
            Dim rank As Integer = 1

            For Each attachment As Council_Attachment In attachments
                ' Both orientations are deleted because LoadAttachments reads references either
                ' way round.
                If attachment.Deleted AndAlso attachment.Id <> 0 Then
                    Dim objRef As New ObjetRef(attachment.Id, newFileObject.ID)
                    Call objRef.DeleteBiDirection(objSession)
                    objRef = New ObjetRef(newFileObject.ID, attachment.Id)
                    Call objRef.DeleteBiDirection(objSession)
                ElseIf Not attachment.Deleted AndAlso attachment.Id = 0 Then
                    Dim instanceMetaDataList As InstanceMetadonneeList = Nothing
                    Dim converter As New ConversionWithAspose.ConversionWithAspose
                    Dim objectFacade As IObjectFacade = New GED.Facades.Objects.ObjectFacade
                    ' The configuration value is decrypted for each new attachment inside the
                    ' loop. Comparing it with "Utilitaire OCR-acquis" sets UtiliseOCR and decides
                    ' whether a PDF gets an OCR pass.
                    Dim ConfidentialityKey As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Utilitaire OCR", objSession))
                    ' The attachment document is cloned from the form, so it inherits the form's
                    ' properties. Its title and description become the file name, and it is marked
                    ' as not being a dynamic form. No metadata list is passed.
                    Dim newattachmentObj As Fichier = newFileObject.Clone
                    newattachmentObj.description = attachment.FileName
                    newattachmentObj.DateDuDocument = DateTime.Today()
                    newattachmentObj.Titre = attachment.FileName
                    newattachmentObj.DynamicForm = False
                    newattachmentObj.UtiliseOCR = CBool(ConfidentialityKey.Equals("Utilitaire OCR-acquis"))

                    Dim attachmentContentType = MimeTypesUtil.GetContentType(attachment.FileName, False)
                    ' The upload uses the attachment's own stream and ContentLength. The content
                    ' type comes from the file name.
                    Dim addDoc As New AjouterDocumentCommand(newattachmentObj, attachment.InputStream, attachment.ContentLength, attachmentContentType, False,
                                                             newattachmentObj.description, idFolder, user, instanceMetaDataList, objSession, "")
                    addDoc.Executer()
                    ' Only PDFs are checked, by the lowercased extension of the file name. A PDF
                    ' for which PdfHasText2 returns False gets an OCR version added.
                    If ConfidentialityKey = "Utilitaire OCR-acquis" AndAlso AlroToUtils.GetExtension(newattachmentObj.description).ToLower = "pdf" Then
                        If converter.PdfHasText2(newattachmentObj.ID, objSession) = False Then
                            objectFacade.AddOcrVersion(newattachmentObj.ID, user, pathOcrFiles)
                        End If
                    End If

                    ' The reference has type 2, with the attachment as the first object and the
                    ' form as the second, and it carries the current rank and include flag.
                    Dim objRef As New ObjetRef(newattachmentObj.ID, newFileObject.ID, 2, attachment.IncludeInDiary, rank)
                    ObjetRef.InsertObjetRef(objSession, objRef)
                ElseIf Not attachment.Deleted AndAlso attachment.Id > 0 AndAlso attachment.NewAttachment Then
                    ' Links an object that already exists without copying it.
                    Dim objRef As New ObjetRef(attachment.Id, newFileObject.ID, 2, attachment.IncludeInDiary, rank)
                    ObjetRef.InsertObjetRef(objSession, objRef)
                ElseIf updateInfos AndAlso Not attachment.Deleted AndAlso attachment.Id > 0 Then
                    ' Rewrites only the include flag and rank of an existing link.
                    ObjetRef.UpdateObjetRef(objSession, attachment.Id, newFileObject.ID, attachment.IncludeInDiary, rank)
                End If
                If Not attachment.Deleted Then
                    rank += 1
                End If

            Next
        Catch exp As Exception
            Throw exp
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a list to an existing form. New uploads go into the form's parent folder, and
    ''' existing links get their ranks refreshed. A Nothing list does nothing, but the form is still
    ''' loaded.
    ''' </summary>
    Public Sub AppendAttachmentsToForm(ByVal Attachments As Commun.SortableBindingList(Of GED.Council.Council_Attachment), ByVal formID As String, ByVal user As String, ByVal pathOcrFiles As String) Implements IFormFacade.AppendAttachmentsToForm
        Dim objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
        Dim fichForm As Fichier = Fichier.GetFichier(CType(formID, Long), objSession)
        If Attachments IsNot Nothing Then
            Call GenerateAttachments(Attachments, fichForm, objSession, fichForm.IDParent, user, True, pathOcrFiles)
        End If
    End Sub

    ''' <summary>
    ''' Fill the list of fields for the current meeting.
    ''' </summary>
    ''' <param name="dynamicFormTemplate">Template of form</param>
    ''' <param name="fieldToSplit">string of static fields and values</param>
    ''' <param name="fillEmptyFields">if true : fills the empty dynamic fields with underscore characters
    '''                                    else : ignores the empty fields</param>
    ''' <param name="controlsList">will be filled according to fillEmptyFields</param>
    ''' <param name="valuesList">will be filled according to fillEmptyFields</param>
    Public Sub FillValuesFields(ByVal dynamicFormTemplate As DynamicForm,
                                        ByVal fieldToSplit As String, ByVal fillEmptyFields As Boolean, ByVal proposePar As String, ByVal appuyePar As String, ByVal proposedBy As String, ByVal supportedBy As String, ByRef controlsList As List(Of String), ByRef valuesList As List(Of String),
                                        ByVal countFor As String, ByVal countAgainst As String, ByVal countAbstention As String, ByVal resultVote As String, ByVal resultVote2 As String, ByVal isBilingualCouncil As Boolean,
                                        ByVal paramCreditCertificateCode As String, ByRef noCreditCertificateValue As String, ByVal objectId As Long, ByVal [params] As Parametres,
                                        Optional ByVal generateSignature As Boolean = True
                                        )
        ' Positions of the current "{" and "}" while the encoded field string is parsed.
        Dim begin As Integer
        Dim [end] As Integer

        ' Both output lists are recreated on every call, so any content the caller passed in is
        ' discarded. Index i of controlsList always names the value at index i of valuesList.
        controlsList = New List(Of String)
        valuesList = New List(Of String)

        ' Non-breaking spaces are replaced before the paragraph match, so "<p>&nbsp;</p>" also
        ' becomes "<br>".
        Dim fieldToSplit0 As String = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(fieldToSplit).Replace("&nbsp;", " ")
        ' A paragraph that holds only a space becomes a line break.
        fieldToSplit0 = fieldToSplit0.Replace("<p> </p>", "<br>")
        ' An encoded opening paragraph tag right after an "_rtf=" key is removed, so the RTF value
        ' starts with its content.
        fieldToSplit0 = fieldToSplit0.Replace("_rtf=&lt;p&gt;", "_rtf=")
        Dim myString As String = String.Empty

        Dim index1 As Integer
        Dim idx As Integer
        Dim pos As Integer
        Dim ctrl As String
        Dim value As String
        Dim SignatureFound As Boolean = False
        ' This session serves only the trust-model DAL and is disposed at the end of the method.
        Dim objSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Dim fileObjectTrustModelDAL As IFileObjectTrustModelDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "fileobjecttrustmodel"), IFileObjectTrustModelDAL)
        Dim lstValueField As List(Of String)
        Dim m_count As Integer

        ' There are three modes. With a template and fillEmptyFields, every visible control is
        ' listed, plus the proposer, vote and approval codes even when hidden. With a template but
        ' without filling, only the approval signature, name and date controls are listed. Without
        ' a template, only pairs parsed from the string are listed.
        If dynamicFormTemplate IsNot Nothing AndAlso fillEmptyFields Then
            For Each dynamicFormControl As GED.Form.DynamicFormControl In dynamicFormTemplate.Controls
                ' Each control starts as the placeholder. Vote counts that are missing become an
                ' empty string, which the final pass turns back into the placeholder unless the
                ' parsed string supplies a value.
                value = EMPTY_VALUE
                If dynamicFormControl.Code = "ProposePar" AndAlso Not String.IsNullOrEmpty(proposePar) Then
                    value = proposePar
                ElseIf dynamicFormControl.Code = "AppuyePar" AndAlso Not String.IsNullOrEmpty(appuyePar) Then
                    value = appuyePar
                ElseIf dynamicFormControl.Code = "ProposedBy" AndAlso Not String.IsNullOrEmpty(proposedBy) Then
                    value = proposedBy
                ElseIf dynamicFormControl.Code = "SupportedBy" AndAlso Not String.IsNullOrEmpty(supportedBy) Then
                    value = supportedBy
                ElseIf dynamicFormControl.Code = "VotePour0" OrElse dynamicFormControl.Code = "VoteFor0" Then
                    If Not String.IsNullOrEmpty(countFor) Then
                        value = countFor
                    Else
                        value = String.Empty
                    End If
                ElseIf dynamicFormControl.Code = "VoteContre0" OrElse dynamicFormControl.Code = "VoteAgainst0" Then
                    If Not String.IsNullOrEmpty(countAgainst) Then
                        value = countAgainst
                    Else
                        value = String.Empty
                    End If
                ElseIf dynamicFormControl.Code = "VoteAbstention0" Then
                    If Not String.IsNullOrEmpty(countAbstention) Then
                        value = countAbstention
                    Else
                        value = String.Empty
                    End If
                ElseIf dynamicFormControl.Code = "DescriptifResultatVote0" AndAlso Not String.IsNullOrEmpty(resultVote) Then
                    value = resultVote
                ElseIf dynamicFormControl.Code = "ResultVoteDescription0" AndAlso Not String.IsNullOrEmpty(resultVote2) Then
                    value = resultVote2
                ElseIf (dynamicFormControl.Code.Contains("PfApproverSignature") OrElse dynamicFormControl.Code.Contains("CpSignatureApprobateur")) Then
                    ' The approval rank is the last character of the code. For example,
                    ' "PfApproverSignature2" reads rank 2. A code that does not end in a digit
                    ' makes CInt throw.
                    value = GetApproverSignature(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                    SignatureFound = True
                ElseIf (dynamicFormControl.Code.Contains("PfApprovalDate") OrElse dynamicFormControl.Code.Contains("CpDateApprobation")) Then
                    value = GetApprovalDateTime(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                ElseIf (dynamicFormControl.Code.Contains("PfApproverName") OrElse dynamicFormControl.Code.Contains("CpNomApprobateur")) Then
                    value = GetApproverName(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                End If
                ' Hidden controls are skipped unless their code is one of the proposer, vote,
                ' result or approval codes listed here.
                If Not dynamicFormControl.Hidden OrElse
                                        (dynamicFormControl.Code = "ProposePar" OrElse dynamicFormControl.Code = "ProposedBy" OrElse
                                            dynamicFormControl.Code = "AppuyePar" OrElse dynamicFormControl.Code = "SupportedBy" OrElse
                                            dynamicFormControl.Code = "VotePour0" OrElse dynamicFormControl.Code = "VoteFor0" OrElse dynamicFormControl.Code = "VoteContre0" OrElse dynamicFormControl.Code = "VoteAgainst0" OrElse dynamicFormControl.Code = "VoteAbstention0" OrElse
                                            dynamicFormControl.Code = "DescriptifResultatVote0" OrElse dynamicFormControl.Code = "ResultVoteDescription0" OrElse
                                            (dynamicFormControl.Code.Contains("PfApproverSignature") OrElse dynamicFormControl.Code.Contains("CpSignatureApprobateur")) OrElse
                                             (dynamicFormControl.Code.Contains("PfApprovalDate") OrElse dynamicFormControl.Code.Contains("CpDateApprobation")) OrElse
                                             (dynamicFormControl.Code.Contains("PfApproverName") OrElse dynamicFormControl.Code.Contains("CpNomApprobateur"))) Then
                    controlsList.Add(dynamicFormControl.Code)
                    valuesList.Add(value)
                    ' For a bilingual council, each proposer, seconder, vote and result code also
                    ' emits its counterpart in the other language. A proposer or result
                    ' counterpart takes its own argument when that is non-empty, and otherwise
                    ' copies the value just added. For example, ProposePar with proposePar "P" and
                    ' proposedBy empty gives ProposePar=P and ProposedBy=P. VoteAbstention0 has no
                    ' counterpart.
                    If isBilingualCouncil Then
                        Select Case dynamicFormControl.Code
                            Case "ProposePar"
                                controlsList.Add("ProposedBy")
                                If Not String.IsNullOrEmpty(proposedBy) Then
                                    value = proposedBy
                                End If
                                valuesList.Add(value)
                            Case "ProposedBy"
                                controlsList.Add("ProposePar")
                                If Not String.IsNullOrEmpty(proposePar) Then
                                    value = proposePar
                                End If
                                valuesList.Add(value)
                            Case "AppuyePar"
                                controlsList.Add("SupportedBy")
                                If Not String.IsNullOrEmpty(supportedBy) Then
                                    value = supportedBy
                                End If
                                valuesList.Add(value)
                            Case "SupportedBy"
                                controlsList.Add("AppuyePar")
                                If Not String.IsNullOrEmpty(appuyePar) Then
                                    value = appuyePar
                                End If
                                valuesList.Add(value)
                            Case "VotePour0"
                                controlsList.Add("VoteFor0")
                                valuesList.Add(value)
                            Case "VoteFor0"
                                controlsList.Add("VotePour0")
                                valuesList.Add(value)
                            Case "VoteContre0"
                                controlsList.Add("VoteAgainst0")
                                valuesList.Add(value)
                            Case "VoteAgainst0"
                                controlsList.Add("VoteContre0")
                                valuesList.Add(value)
                            Case "DescriptifResultatVote0"
                                controlsList.Add("ResultVoteDescription0")
                                If Not String.IsNullOrEmpty(resultVote2) Then
                                    value = resultVote2
                                End If
                                valuesList.Add(value)
                            Case "ResultVoteDescription0"
                                controlsList.Add("DescriptifResultatVote0")
                                If Not String.IsNullOrEmpty(resultVote) Then
                                    value = resultVote
                                End If
                                valuesList.Add(value)
                        End Select
                    End If
                End If
            Next


            ' The combined signature block is added under "SignatureAuto" only when all four
            ' conditions hold: signature generation is requested, automatic signatures are
            ' enabled, the template has no per-rank signature control, and the approval process
            ' has started for the object.
            If generateSignature AndAlso [params].SignatureAutomatique AndAlso Not SignatureFound AndAlso fileObjectTrustModelDAL.IsApproveProcessStarted(objectId) Then
                value = GetAllApproverSignature(objectId, [params].AfficherDate, [params].AfficherNomTexte, [params].AffichageSignature1)
                controlsList.Add("SignatureAuto")
                valuesList.Add(value)
            End If
        ElseIf dynamicFormTemplate IsNot Nothing Then
            ' In this mode only approval controls are listed, whether hidden or not, each with the
            ' value computed from the trust list.
            value = EMPTY_VALUE
            For Each dynamicFormControl As GED.Form.DynamicFormControl In dynamicFormTemplate.Controls
                If (dynamicFormControl.Code.Contains("PfApproverSignature") OrElse dynamicFormControl.Code.Contains("CpSignatureApprobateur")) Then
                    SignatureFound = True
                    value = GetApproverSignature(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                    controlsList.Add(dynamicFormControl.Code)
                    valuesList.Add(value)
                ElseIf (dynamicFormControl.Code.Contains("PfApproverName") OrElse dynamicFormControl.Code.Contains("CpNomApprobateur")) Then
                    value = GetApproverName(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                    controlsList.Add(dynamicFormControl.Code)
                    valuesList.Add(value)
                ElseIf (dynamicFormControl.Code.Contains("PfApprovalDate") OrElse dynamicFormControl.Code.Contains("CpDateApprobation")) Then
                    value = GetApprovalDateTime(objectId, CInt(dynamicFormControl.Code.Substring(dynamicFormControl.Code.Length - 1)))
                    controlsList.Add(dynamicFormControl.Code)
                    valuesList.Add(value)
                End If
            Next

            If generateSignature AndAlso [params].SignatureAutomatique AndAlso Not SignatureFound AndAlso fileObjectTrustModelDAL.IsApproveProcessStarted(objectId) Then
                value = GetAllApproverSignature(objectId, [params].AfficherDate, [params].AfficherNomTexte, [params].AffichageSignature1)
                controlsList.Add("SignatureAuto")
                valuesList.Add(value)
            End If
        End If

        ' StoreDataLists returns the data values held in the string in order. Each pair whose
        ' value is the quoted data marker takes the next one through m_count.
        lstValueField = JsonDataStringBuilder.StoreDataLists(fieldToSplit0)

        m_count = 0

        ' Each pass takes the text between the next "{" and "}" at or after index1. Example:
        ' "{A=1}{B=2}" has length 10. The first pass reads "A=1" and sets index1 to 5. The second
        ' reads "B=2" and sets index1 to 10, which is not below 9, so the loop ends. An empty
        ' string exits on the first pass because no "}" is found.
        Do
            begin = fieldToSplit0.IndexOf("{", index1)
            begin += 1
            [end] = fieldToSplit0.IndexOf("}", index1)
            If [end] < 0 Then
                Exit Do
            End If
            If [end] - begin > -1 Then
                myString = fieldToSplit0.Substring(begin, [end] - begin)
                ' Find the index of each portion.
                pos = myString.IndexOf("=")
                ' The code is the text before the first "=". A pair with no "=" makes Substring
                ' throw.
                ctrl = myString.Substring(0, pos)

                pos = pos + 1
                ' Everything after the first "=" is the value, so a value can contain further "="
                ' signs.
                value = myString.Substring(pos, myString.Length - pos)
                If value.Equals("""" & JsonDataStringBuilder.CONST_DATA_STRING & """") Then
                    value = lstValueField(m_count)
                    m_count = m_count + 1
                End If
                ' A code not yet listed is appended. A listed code takes the parsed value, except
                ' approval dates, signatures and names, which keep the values computed from the
                ' trust list.
                idx = controlsList.IndexOf(ctrl)
                If idx = -1 Then
                    controlsList.Add(ctrl)
                    valuesList.Add(value)
                Else
                    If Not (ctrl.Contains("CpDateApprobation") OrElse ctrl.Contains("PfApprovalDate")) AndAlso Not (ctrl.Contains("CpSignatureApprobateur") OrElse ctrl.Contains("PfApproverSignature")) AndAlso Not (ctrl.Contains("PfApproverName") OrElse ctrl.Contains("CpNomApprobateur")) Then
                        valuesList(idx) = value
                    End If
                End If
            End If
            ' Parsing resumes just after the closing brace, so braces are expected to come in
            ' non-nested pairs.
            index1 = [end] + 1
        Loop While index1 < fieldToSplit0.Length - 1

        If dynamicFormTemplate IsNot Nothing Then
            If fillEmptyFields Then
                For Each dynamicFormControl As GED.Form.DynamicFormControl In dynamicFormTemplate.Controls
                    ' When the template has a control such as "Desc_rtf", a listed entry named
                    ' "Desc" is renamed to "Desc_rtf" and keeps its value.
                    If dynamicFormControl.Code.Contains("_rtf") Then
                        Dim tmpStr As String = dynamicFormControl.Code.Replace("_rtf", String.Empty)
                        Dim rtfIdx As Integer = controlsList.IndexOf(tmpStr)
                        If rtfIdx > -1 Then
                            controlsList(rtfIdx) = dynamicFormControl.Code
                        End If
                    End If
                Next

                ' Empty values become the placeholder. When the code equals
                ' paramCreditCertificateCode and the value is neither placeholder, it is copied to
                ' noCreditCertificateValue; with several matches, the last one wins.
                Dim newValueList As New List(Of String)
                pos = 0
                For Each value In valuesList
                    If String.IsNullOrEmpty(value) Then
                        value = EMPTY_VALUE
                    ElseIf controlsList(pos) = paramCreditCertificateCode AndAlso value <> EMPTY_VALUE AndAlso value <> EMPTY_VALUE_SIGNATURE Then
                        noCreditCertificateValue = value
                    End If
                    newValueList.Add(value)
                    pos += 1
                Next

                valuesList = newValueList
            ElseIf Not fillEmptyFields Then
                ' The same RTF renaming is applied before empty entries are dropped.
                For Each dynamicFormControl As GED.Form.DynamicFormControl In dynamicFormTemplate.Controls
                    If dynamicFormControl.Code.Contains("_rtf") Then
                        Dim tmpStr As String = dynamicFormControl.Code.Replace("_rtf", String.Empty)
                        Dim rtfIdx As Integer = controlsList.IndexOf(tmpStr)
                        If rtfIdx > -1 Then
                            controlsList(rtfIdx) = dynamicFormControl.Code
                        End If
                    End If
                Next

                ' Empty entries are removed from both lists together so the pairs stay aligned.
                ' noCreditCertificateValue keeps its incoming value when nothing matches.
                Dim newControlList As New List(Of String)
                Dim newValueList As New List(Of String)
                pos = 0
                For Each value In valuesList
                    If Not String.IsNullOrEmpty(value) Then
                        newValueList.Add(value)
                        newControlList.Add(controlsList(pos))
                        If controlsList(pos) = paramCreditCertificateCode AndAlso value <> EMPTY_VALUE AndAlso value <> EMPTY_VALUE_SIGNATURE Then
                            noCreditCertificateValue = value
                        End If
                    End If
                    pos += 1
                Next

                valuesList = newValueList
                controlsList = newControlList
            End If
        End If
        objSession.Dispose()
    End Sub

    ''' <summary>
    ''' Picks the first trust entry whose NumberSort equals rank, that is approver-level and that
    ''' has an approval date. The signature shown is the delegate's when iDDelegateuserApproving is
    ''' positive, and otherwise that of the entry's Username. The result is an img tag, or the
    ''' signature placeholder when no entry or no signature data is found.
    ''' </summary>
    Private Function GetApproverSignature(ByVal ID As Long, ByVal rank As Integer) As String
        Dim result As String = EMPTY_VALUE_SIGNATURE
        Dim objSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Dim dalMembershipProvider As IMembershipProviderDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL)
        Dim listTrust As SortableBindingList(Of GED.Form.FileObjectTrustModel) = GetListFileObjectTrustModel(ID, objSession)
        Dim MyTrust As GED.Form.FileObjectTrustModel = Nothing
        For Each trust As GED.Form.FileObjectTrustModel In listTrust
            If trust.NumberSort = rank AndAlso trust.RankLevelApprover Then
                If trust.ApprovalDateTime.HasValue Then
                    MyTrust = trust
                    Exit For
                End If
            End If
        Next
        If MyTrust IsNot Nothing Then
            Dim MyUser As Commun.MembershipUserData = Nothing
            If MyTrust.iDDelegateuserApproving > 0 Then
                Dim username As String = UserData.GetUser(objSession, String.Empty, MyTrust.iDDelegateuserApproving, 0, False).UserName
                MyUser = dalMembershipProvider.GetUser(username)
            Else
                MyUser = dalMembershipProvider.GetUser(MyTrust.Username)
            End If
            If Not String.IsNullOrEmpty(MyUser.SignatureJson) Then
                ' The image is taken from "data:image" to the end of SignatureJson, and braces,
                ' brackets and quotes are stripped so only the data URI remains. For example, a
                ' JSON value ending in "data:image/png;base64,AAA"} yields
                ' data:image/png;base64,AAA. SignatureJson without "data:image" makes Substring
                ' throw.
                Dim base64Value As String = MyUser.SignatureJson.Substring(MyUser.SignatureJson.IndexOf("data:image"))
                base64Value = base64Value.Replace("}", String.Empty)
                base64Value = base64Value.Replace("]", String.Empty)
                base64Value = base64Value.Replace("""", String.Empty)
                result = "<img src=""" & base64Value & """ style=""height: 75px;width: 220px;"" /> "
            End If
        End If
        objSession.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Selects the entry the same way as GetApproverSignature and reads the "SignatureName" key of
    ''' the user's signature JSON. For a delegated approval, the result is the delegate's name, then
    ''' " au nom de " or " on behalf of ", then the name of the entry's own user. The English
    ''' wording is used when the delegate's Language contains "En-US". The placeholder is returned
    ''' when the delegated-for user has no signature data.
    ''' </summary>
    Private Function GetApproverName(ByVal ID As Long, ByVal rank As Integer) As String
        Dim result As String = EMPTY_VALUE_SIGNATURE
        Dim objSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Dim Language As String = ""
        Dim dalMembershipProvider As IMembershipProviderDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL)
        Dim listTrust As SortableBindingList(Of GED.Form.FileObjectTrustModel) = GetListFileObjectTrustModel(ID, objSession)
        Dim MyTrust As GED.Form.FileObjectTrustModel = Nothing
        For Each trust As GED.Form.FileObjectTrustModel In listTrust
            If trust.NumberSort = rank AndAlso trust.RankLevelApprover Then
                If trust.ApprovalDateTime.HasValue Then
                    MyTrust = trust
                    Exit For
                End If
            End If
        Next
        If MyTrust IsNot Nothing Then
            Dim MyUser As Commun.MembershipUserData = Nothing
            Dim MyUserData As Commun.UserData
            Dim UserName As String

            If MyTrust.iDDelegateuserApproving > 0 Then
                MyUserData = UserData.GetUser(objSession, String.Empty, MyTrust.iDDelegateuserApproving, 0, False)
                Language = MyUserData.Language
                UserName = MyUserData.UserName
                MyUser = dalMembershipProvider.GetUser(UserName)
            Else
                MyUser = dalMembershipProvider.GetUser(MyTrust.Username)
            End If
            If Not String.IsNullOrEmpty(MyUser.SignatureJson) Then
                Dim serializer As New JavaScriptSerializer()
                Dim shipInfo As Dictionary(Of Object, Object) = serializer.Deserialize(Of Dictionary(Of Object, Object))(MyUser.SignatureJson)
                If shipInfo IsNot Nothing Then


                    ' Language is set only in the delegate branch, so the wording choice applies
                    ' only to delegated approvals.
                    If MyTrust.iDDelegateuserApproving > 0 Then
                        Dim MyUserProxy As Commun.MembershipUserData = dalMembershipProvider.GetUser(MyTrust.Username)
                        If Not String.IsNullOrEmpty(MyUserProxy.SignatureJson) Then
                            Dim strNameProxy As String = serializer.Deserialize(Of Dictionary(Of Object, Object))(MyUserProxy.SignatureJson).Item("SignatureName").ToString
                            Dim onBehalfOf As String = " au nom de "
                            If Language.Contains("En-US") Then
                                onBehalfOf = " on behalf of "
                            End If
                            result = shipInfo.Item("SignatureName").ToString + onBehalfOf + strNameProxy
                        End If
                    Else
                        result = shipInfo.Item("SignatureName").ToString
                    End If
                End If
            End If
        End If
        objSession.Dispose()
        Return result
    End Function


    ''' <summary>
    ''' Generate in HTML format the signature (without date) for all approvers of a dynamic form.
    ''' </summary>
    ''' <param name="idObject">Dynamic form id</param>
    ''' <param name="getDate">Display date if true</param>
    ''' <param name="getNameString">Display name if true</param>
    ''' <param name="verticalDisplay">If true : generate a column HTML string layout, else generate a table HTML string layout</param>
    ''' <returns>HTML string layout</returns>
    Private Function GetAllApproverSignature(ByVal idObject As Long, ByVal getDate As Boolean, ByVal getNameString As Boolean, ByVal verticalDisplay As Boolean) As String
        ' Returns an empty string when the form has no trust entries. Otherwise it renders from
        ' index 0 in the layout chosen by verticalDisplay.
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Dim lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel) = GetListFileObjectTrustModel(idObject, objSession)
        Dim dalMembershipProvider As IMembershipProviderDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL)
        Dim signature As String = String.Empty

        If lstFileObjectTrustModel.Count > 0 Then
            If verticalDisplay Then
                signature = CreateVerticalSignatureFromList(lstFileObjectTrustModel, 0, getDate, getNameString, dalMembershipProvider)
            Else
                signature = CreateTableFromList(lstFileObjectTrustModel, 0, getDate, getNameString, dalMembershipProvider)
            End If
        Else
            signature = String.Empty
        End If
        objSession.Dispose()

        Return signature
    End Function

    ''' <summary>
    ''' Generate in HTML format the signature (without date) for all approvers of a dynamic form.
    ''' </summary>
    ''' <param name="lstFileObjectTrustModel">List of File object trust model linked to a dynamic form</param>
    ''' <param name="startIndex">Position</param>
    ''' <param name="getDate">Display date if true</param>
    ''' <param name="getNameString">Display name if true</param>
    ''' <returns>HTML string layout</returns>
    Private Function CreateVerticalSignatureFromList(ByVal lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel), ByVal startIndex As Integer,
                                                 ByVal getDate As Boolean, ByVal getNameString As Boolean, ByVal dalMembershipProvider As IMembershipProviderDAL) As String
        ' Builds one small table per approved approver-level entry, in list order. Entries that
        ' are not approver-level are skipped. The loop stops at the first approver-level entry
        ' without an approval date, so only the unbroken run of approvals from the start of the
        ' list is rendered. An approved entry whose user has no signature data adds nothing.
        Dim result As String = "<br />"
        Dim lang As String = String.Empty
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession

        For Each fileObjectTrust As FileObjectTrustModel In lstFileObjectTrustModel
            If fileObjectTrust.ApprovalDateTime.HasValue AndAlso fileObjectTrust.RankLevelApprover Then
                Dim userInfo As MembershipUserData = Nothing
                If fileObjectTrust.iDDelegateuserApproving > 0 Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, fileObjectTrust.iDDelegateuserApproving, 0, False)
                    lang = objUserData.Language
                    Dim username As String = objUserData.UserName
                    userInfo = dalMembershipProvider.GetUser(username)
                Else
                    userInfo = dalMembershipProvider.GetUser(fileObjectTrust.Username)
                End If

                If Not String.IsNullOrEmpty(userInfo.SignatureJson) Then
                    Dim base64Value As String = userInfo.SignatureJson.Substring(userInfo.SignatureJson.IndexOf("data:image"))
                    base64Value = base64Value.Replace("}", String.Empty)
                    base64Value = base64Value.Replace("]", String.Empty)
                    base64Value = base64Value.Replace("""", String.Empty)

                    result = result & "<table style=""width:100%; border:none;"">" _
                                & "<tr> " _
                                & "<td>" _
                                & " <img src=""" & base64Value & """ style=""height: 75px;width: 220px;"" />" _
                                & "</td>" & "</tr>"

                    If getNameString Then
                        'DESERIALIZE AND CAST TO Dictionary
                        Dim serializer As New JavaScriptSerializer()
                        Dim shipInfo As Dictionary(Of Object, Object) = serializer.Deserialize(Of Dictionary(Of Object, Object))(userInfo.SignatureJson)
                        If shipInfo IsNot Nothing Then
                            If fileObjectTrust.iDDelegateuserApproving > 0 Then
                                Dim MyUserProxy As Commun.MembershipUserData = dalMembershipProvider.GetUser(fileObjectTrust.Username)
                                If Not String.IsNullOrEmpty(MyUserProxy.SignatureJson) Then
                                    Dim strNameProxy As String = serializer.Deserialize(Of Dictionary(Of Object, Object))(MyUserProxy.SignatureJson).Item("SignatureName").ToString
                                    Dim onBehalfOf As String = " au nom de "
                                    ' lang keeps the value from the last delegated entry seen, and
                                    ' it starts empty, which gives the French wording.
                                    If lang.Contains("En-US") Then
                                        onBehalfOf = " on behalf of "
                                    End If
                                    result = result & "<tr><td>" & shipInfo.Item("SignatureName").ToString + onBehalfOf + strNameProxy & "</td></tr>"
                                End If
                            Else
                                result = result & "<tr><td>" & shipInfo.Item("SignatureName").ToString & "</td></tr>"
                            End If
                        End If
                    End If

                    If getDate Then
                        ' The date uses the default string form of the nullable date, seconds
                        ' included, whereas the table layout cuts it at the last colon.
                        result += "<tr><td>" & fileObjectTrust.ApprovalDateTime.ToString & "</td></tr>"
                    End If
                    result = result + "</table>"
                End If
            Else
                If fileObjectTrust.RankLevelApprover Then
                    Exit For
                End If
            End If
        Next

        If objSession IsNot Nothing Then
            objSession.Dispose()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Generate in HTML format the signature (without date) for all approvers of a dynamic form.
    ''' </summary>
    ''' <param name="lstFileObjectTrustModel">List of File object trust model linked to a dynamic form</param>
    ''' <param name="startIndex">Position</param>
    ''' <param name="getDate">Display date if true</param>
    ''' <param name="getNameString">Display name if true</param>
    ''' <returns>HTML string layout</returns>
    Private Function CreateTableFromList(ByVal lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel), ByVal startIndex As Integer, ByVal getDate As Boolean, ByVal getNameString As Boolean, ByVal dalMembershipProvider As IMembershipProviderDAL) As String
        ' Renders at most three signature columns per table, with optional rows for names and
        ' dates, then calls itself for the next batch. An approved entry whose user has no
        ' signature data adds no column but still gets a user in membershipList. As in the
        ' vertical layout, every row stops at the first approver-level entry that is not yet
        ' approved.
        Dim columnCount As Integer = 0
        Dim result As String = "<table style=""width:100%; border:none;"">"
        ' Defaults to Count, so when the loop ends without filling three columns there is no
        ' further batch.
        Dim nextIndex As Integer = lstFileObjectTrustModel.Count
        Dim membershipList As New List(Of Commun.MembershipUserData)
        Dim lang As String = String.Empty

        result = result & "<tr>"
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        For index As Integer = startIndex To lstFileObjectTrustModel.Count - 1
            ' The column check runs before an entry is examined, so nextIndex is the index of the
            ' first entry after the third rendered signature.
            If columnCount >= 3 Then
                nextIndex = index
                Exit For
            End If
            If lstFileObjectTrustModel(index).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(index).RankLevelApprover Then
                Dim userInfo As Commun.MembershipUserData = Nothing
                If lstFileObjectTrustModel(index).iDDelegateuserApproving > 0 Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, lstFileObjectTrustModel(index).iDDelegateuserApproving, 0, False)
                    lang = objUserData.Language
                    Dim username As String = objUserData.UserName
                    userInfo = dalMembershipProvider.GetUser(username)
                Else
                    userInfo = dalMembershipProvider.GetUser(lstFileObjectTrustModel(index).Username)
                End If
                ' One user is stored per approved entry, whether or not a signature is rendered
                ' for it, which keeps the names row aligned with the approved entries.
                membershipList.Add(userInfo)

                If Not String.IsNullOrEmpty(userInfo.SignatureJson) Then
                    Dim base64Value As String = userInfo.SignatureJson.Substring(userInfo.SignatureJson.IndexOf("data:image"))
                    base64Value = base64Value.Replace("}", String.Empty)
                    base64Value = base64Value.Replace("]", String.Empty)
                    base64Value = base64Value.Replace("""", String.Empty)

                    result = result & "<td> <img src=""" & base64Value & """ style=""height: 75px;width: 220px;"" /></td> "
                    columnCount += 1
                End If
            Else
                If lstFileObjectTrustModel(index).RankLevelApprover Then
                    Exit For
                End If
            End If
        Next

        result = result + "</tr>"

        If getNameString Then
            columnCount = 0
            Dim userIndex As Integer = 0
            result = result & "<tr>"
            For index As Integer = startIndex To lstFileObjectTrustModel.Count - 1
                ' The names row stops after three names, or once every stored user has been used.
                If columnCount >= 3 OrElse userIndex >= membershipList.Count Then
                    Exit For
                End If
                If lstFileObjectTrustModel(index).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(index).RankLevelApprover Then
                    ' membershipList holds one user per approved entry of the signature row, in
                    ' list order, so userIndex pairs each approved entry with its own user.
                    Dim userInfo As Commun.MembershipUserData = membershipList(userIndex)
                    userIndex += 1
                    'DESERIALIZE AND CAST TO Dictionary
                    Dim serializer As New JavaScriptSerializer()
                    Dim shipInfo As Dictionary(Of Object, Object) = Nothing
                    If Not String.IsNullOrEmpty(userInfo.SignatureJson) Then shipInfo = serializer.Deserialize(Of Dictionary(Of Object, Object))(userInfo.SignatureJson)
                    If shipInfo IsNot Nothing Then
                        If lstFileObjectTrustModel(index).iDDelegateuserApproving > 0 Then
                            Dim strNameProxy As String = Nothing
                            Dim MyUserProxy As Commun.MembershipUserData = dalMembershipProvider.GetUser(lstFileObjectTrustModel(index).Username)
                            ' A delegated entry whose own user has no signature data produces no
                            ' name cell and does not count a column.
                            If Not String.IsNullOrEmpty(MyUserProxy.SignatureJson) Then
                                strNameProxy = serializer.Deserialize(Of Dictionary(Of Object, Object))(MyUserProxy.SignatureJson).Item("SignatureName").ToString
                                Dim onBehalfOf As String = " au nom de "
                                If lang.Contains("En-US") Then
                                    onBehalfOf = " on behalf of "
                                End If
                                result = result & "<td style=""vertical-align: top;"">" + shipInfo.Item("SignatureName").ToString + onBehalfOf + strNameProxy & "</td>"
                                columnCount += 1
                            End If
                        Else
                            result = result & "<td style=""vertical-align: top;"">" & shipInfo.Item("SignatureName").ToString & "</td>"
                            columnCount += 1
                        End If
                    End If
                Else
                    If lstFileObjectTrustModel(index).RankLevelApprover Then
                        Exit For
                    End If
                End If
            Next

            result = result + "</tr>"
        End If

        If getDate Then
            columnCount = 0
            result = result & "<tr>"
            For index As Integer = startIndex To lstFileObjectTrustModel.Count - 1
                If columnCount >= 3 Then
                    Exit For
                End If
                If lstFileObjectTrustModel(index).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(index).RankLevelApprover Then
                    Dim dateValue As String = lstFileObjectTrustModel(index).ApprovalDateTime.ToString
                    ' Seconds are cut at the last colon; for example, a value ending in "14:07:33"
                    ' becomes one ending in "14:07".
                    dateValue = dateValue.Substring(0, dateValue.LastIndexOf(":"))
                    result = result & "<td>" & dateValue & "</td>"
                    columnCount += 1
                Else
                    If lstFileObjectTrustModel(index).RankLevelApprover Then
                        Exit For
                    End If
                End If
            Next
            result = result + "</tr>"
        End If

        result = result + "</table>"

        ' Nothing more is built when the last row has no columns.
        If columnCount = 0 Then
        Else
            startIndex = nextIndex
            ' Example: five approved approver entries and no stop: the first call renders indexes
            ' 0 to 2, startIndex becomes 3, the entry after the third signature, and the recursive
            ' call renders 3 and 4. The columnCount read here is that of the last row built (dates,
            ' else names, else signatures).
            If startIndex < lstFileObjectTrustModel.Count Then
                result = result & CreateTableFromList(lstFileObjectTrustModel, startIndex, getDate, getNameString, dalMembershipProvider)
            End If
        End If

        If objSession IsNot Nothing Then
            objSession.Dispose()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Finds the first entry with NumberSort equal to rank and an approval date, then returns its
    ''' date without seconds if that entry is approver-level. In every other case it returns the
    ''' placeholder. The rank comes from the last character of the control code in FillValuesFields.
    ''' </summary>
    Private Function GetApprovalDateTime(ByVal ID As Long, ByVal rank As Integer) As String
        Dim result As String = EMPTY_VALUE
        Dim objSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Dim listTrust As SortableBindingList(Of GED.Form.FileObjectTrustModel) = GetListFileObjectTrustModel(ID, objSession)
        Dim MyTrust As GED.Form.FileObjectTrustModel = Nothing
        For Each trust As GED.Form.FileObjectTrustModel In listTrust
            If trust.NumberSort = rank Then
                If trust.ApprovalDateTime.HasValue Then
                    MyTrust = trust
                    Exit For
                End If
            End If
        Next

        If MyTrust IsNot Nothing Then
            If MyTrust.ApprovalDateTime.HasValue AndAlso MyTrust.RankLevelApprover Then
                Dim dateValue As String = MyTrust.ApprovalDateTime.ToString
                ' Same cut as in the table layout: everything from the last colon onward is
                ' removed.
                dateValue = dateValue.Substring(0, dateValue.LastIndexOf(":"))
                result = dateValue
            End If
        End If
        objSession.Dispose()
        Return result
    End Function
#End Region

End Class
End Namespace
