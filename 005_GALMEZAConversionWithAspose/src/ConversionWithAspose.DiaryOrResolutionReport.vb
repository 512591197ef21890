' Builds one PDF for a council session by putting the schedule first, then a rendered form or
' resolution for each agenda item, then detailed forms and attachments, and finally adding an
' outline of bookmarks and optional page numbers. Content is gathered either in one Word document
' that flows from item to item (continuous mode) or in a PDF file that each item is concatenated
' onto (PDF mode). Start pages are recorded per item in parallel lists, and attachment pages are
' counted from running totals so that bookmarks can point at them. Attachments are converted to
' PDF, stamped with a header and merged. The method returns a temporary PDF path, and the Finally
' block deletes the intermediate files held in local paths and lists.
Imports System.Configuration.ConfigurationManager
Imports Aspose.Pdf
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports Aspose.Pdf.Facades
Imports Aspose.Words
Imports System.Web
Imports Aspose.Cells
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports Aspose.Slides
Imports Aspose.Words.Drawing
Imports Aspose.Email
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Aspose.Words.Rendering
Imports System.Linq
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.ConversionWithAspose.WebUtility
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council


Partial Public Class ConversionWithAspose
    ''' <summary>
    ''' Returns the path of a temporary PDF; it is left in place on success and deleted here on
    ''' failure. IDScheduleFile, and IDFileAtBeginnig when the beginning document is requested, go
    ''' through Long.Parse, so they must be numeric strings. An empty TemplateResolutionID or "0"
    ''' means no template. language is compared with the convention's configured languages to choose
    ''' between ItemText and ItemText2 and the other paired fields. When an item fails, fileInError
    ''' receives its object id and item text before the wrapped exception is raised.
    ''' </summary>
    Public Function GenerateDiaryOrResolutionReport(objCouncilSession As CouncilSession, currentConv As Convention, generateInContinuous As Boolean, includeScheduleIntoBeginningDocument As Boolean, objSession As DALSession, includeProjectResolution As Boolean, TemplateResolutionID As String, typeOfGeneration As GenerateResolutionByEnum, listMembersFields As List(Of String), generateAttachments As Boolean, generateResolutions As Boolean, scheduleTitle As String, pageOf As String, generatePageNumber As Boolean, ByRef tmpFileInError As List(Of String), ByRef fileInError() As String, printDate As String,
                                           IDFileAtBeginnig As String, IDScheduleFile As String, language As String, UseRtfTitle As Boolean) As String
        ' These are defaults only. They are overwritten from the template's last section and then
        ' imposed on the schedule document, so the merged output starts with one page size,
        ' orientation and paper size.
        Dim widthPage As Double = 0
        Dim heightPage As Double = 0
        Dim firstOrientation As Aspose.Words.Orientation = Aspose.Words.Orientation.Portrait
        Dim firstPaperSize As Aspose.Words.PaperSize = Aspose.Words.PaperSize.Legal
        Dim mergedDocSchedule As Aspose.Words.Document = Nothing
        ' arrSectionTitle and arrayStartPage grow together. Index 0 is the schedule at page 1, and
        ' each item that reaches the render step adds its normalized number and its start page.
        ' The bookmark pass finds an item with IndexOf on its number, so two items with the same
        ' number resolve to the first one's page.
        Dim arrSectionTitle As New List(Of String)
        Dim arrayStartPage As New List(Of Integer)
        Dim buildContinuous As Aspose.Words.DocumentBuilder = Nothing
        'bypass the error when an document with bookmarks was created 
        Dim mergedDocxPath As String = GetTemporaryFilePath()


        ' In PDF mode this is the growing PDF that the schedule, each item, each detailed form and
        ' the attachments are appended to. After an attachment merge it points to a new temporary
        ' file, and the previous file is queued in tmpDiskPdfList for the Finally block to delete.
        Dim mergeOutputFile As String = GetTemporaryFilePath()
        Dim formBuilder As DynamicFormLink = Nothing
        Dim formdal As IDynamicFormLinkDAL = GEDEntite.DALFactory.GetDAL(objSession, "dynamicFormLink")

        Dim attachmentItem As AttachmentInfo
        Dim listAttachements As New List(Of AttachmentInfo)
        Dim numAttach As Integer
        Dim convertedDocument As Aspose.Words.Document
        Dim numLine As String = String.Empty
        Dim docPageCount As Integer
        Dim mergedPageCount As Integer
        ' The final output path returned to the caller. It is deleted only in the Catch block.
        Dim outputPdfPath As String = GetTemporaryFilePath()
        Dim pageForm As String = String.Empty
        Dim pdfFileEd As New Aspose.Pdf.Facades.PdfFileEditor
        Dim stampResult As Boolean
        Dim fileResolution As String = String.Empty
        Dim itemVoteDal As ICouncilSessionItemVoteDAL = GEDEntite.DALFactory.GetDAL(objSession, "councilsessionitemvote")
        Dim docdal As IDocumentDAL = GEDEntite.DALFactory.GetDAL(objSession, "document")
        Dim docExampleDetailedForm As Aspose.Words.Document = Nothing
        Dim formText As String = String.Empty
        ' Both lists get one entry for every item, whatever the flags, so the same index in
        ' arrSectionNumero and arrTitleLineItem refers to the same item. The bookmark pass walks
        ' them together using detailledFormLinkCounter as the index.
        Dim arrSectionNumero As New SortableBindingList(Of String)
        Dim arrTitleLineItem As New SortableBindingList(Of String)
        Dim councillorDal As ICouncillorDAL = GEDEntite.DALFactory.GetDAL(objSession, "councillor")
        Dim acceptedFields As New List(Of String)
        Dim fieldsValue As New List(Of String)

        Dim proposed As String = String.Empty
        Dim seconded As String = String.Empty
        Dim proposedBil As String = String.Empty
        Dim secondedBil As String = String.Empty
        Dim numFor As String = String.Empty
        Dim numAgainst As String = String.Empty
        Dim numAbs As String = String.Empty
        Dim res As String = String.Empty
        Dim resBil As String = String.Empty

        Dim currentCouncillor As Councillor = Nothing

        Dim saveAsStreamTemplate As System.IO.Stream = Nothing
        Dim tmpFolderTextResult As String = String.Empty
        ' A scratch .docx path reused by every item for the save-and-reload step. It is
        ' overwritten each time and removed in the Finally block.
        Dim resoTemplateText As String = GetTemporaryFilePath()
        ' extractForm comes from the convention parameters. It makes form items use only their
        ' bookmarked text and decides whether an item is rendered at all in modes other than
        ' Council.
        Dim extractForm As Boolean = currentConv.Params.ExtractContentForm

        ' Holds one bookmark per detailed form or attachment, with its display title and its start
        ' page (0 when the file could not be merged). Each bookmark is later attached under its
        ' item by comparing titles.
        Dim pagesDetailedForm As New List(Of Aspose.Pdf.Facades.Bookmark)
        ' The running page number where the next appended PDF will begin. For example, 12 merged
        ' pages give 13, and a following 3-page attachment moves it to 16.
        Dim bookmarkDetaillCount As Integer = 0
        ' The index of the last stamped entry in a list of merged PDF files, where -1 means none
        ' yet. At the end it is reset to 0 and reused as the index into the parallel item-title
        ' lists.
        Dim detailledFormLinkCounter As Integer
        Dim diaryTableOfMerge As Integer
        ' Intermediate PDF files that the Finally block deletes, including each mergeOutputFile
        ' that has been replaced.
        Dim tmpDiskPdfList As New List(Of String)
        Dim bookmarkDetaillForm As Aspose.Pdf.Facades.Bookmark
        Dim streamScheduleFile As System.IO.Stream = Nothing
        Dim streamScheduleFileAtBeginning As System.IO.Stream = Nothing

        Try
            'si premiere fois, ajoute le document avant de commencer
            Dim isFirstTime As Boolean = False
            ' A session with no councillors yet is treated as a first generation. It gets an empty
            ' list, every active councillor from the database is listed as present, nobody is
            ' absent, and per-item votes are not read.
            If objCouncilSession.Councillors Is Nothing OrElse objCouncilSession.Councillors.Count = 0 Then
                objCouncilSession.Councillors = New SortableBindingList(Of Councillor)
                isFirstTime = True
            End If

            ' The template is loaded into memory only for a non-empty id other than "0";
            ' Long.Parse throws on any other non-numeric value. Both branches read the current
            ' version the same way, one chosen by its raw-data id and one by its unique file name.
            ' If neither is set, the stream stays empty.
            If Not String.IsNullOrEmpty(TemplateResolutionID) AndAlso TemplateResolutionID <> "0" Then
                saveAsStreamTemplate = New MemoryStream
                Dim templateFile As Fichier = Fichier.GetFichier(Long.Parse(TemplateResolutionID), objSession)
                If templateFile.VersionCourrante.IdRawData > 0 Then
                    GetData(templateFile.VersionCourrante, objSession, saveAsStreamTemplate)
                ElseIf Not String.IsNullOrEmpty(templateFile.VersionCourrante.NomFichierUnique) Then
                    GetData(templateFile.VersionCourrante, objSession, saveAsStreamTemplate)
                End If
            End If

            ' Without a template, a blank Word document is used. Its default page setup then
            ' supplies the page size, orientation and paper size copied below, and each form item
            ' is rendered onto a clone of it.
            If saveAsStreamTemplate Is Nothing Then
                docExampleDetailedForm = New Aspose.Words.Document()
            Else
                docExampleDetailedForm = New Aspose.Words.Document(saveAsStreamTemplate)
            End If

            'récupere les info de pages 
            widthPage = docExampleDetailedForm.LastSection.PageSetup.PageWidth
            heightPage = docExampleDetailedForm.LastSection.PageSetup.PageHeight
            firstOrientation = docExampleDetailedForm.LastSection.PageSetup.Orientation
            firstPaperSize = docExampleDetailedForm.LastSection.PageSetup.PaperSize
            'ajoutes la section du calendrier 
            arrSectionTitle.Add(scheduleTitle)
            ' The schedule entry gets start page 1, which matches the schedule bookmark created at
            ' the end.
            arrayStartPage.Add(1)
            Dim isThereScheduleFile As Boolean = False
            Dim isThereScheduleFileAtBegining As Boolean = False


            ' Both branches resolve the schedule file the same way: by id when the id is positive,
            ' otherwise by looking for ordrejour.pdf in the session folder of this convention.
            ' Only when the beginning-document id differs from the schedule id is that document
            ' fetched separately. When the two ids are equal, the schedule stream itself later
            ' serves as the beginning document.
            If (IDFileAtBeginnig = IDScheduleFile) Then
                Dim scheduleFile As Fichier = Nothing
                If Long.Parse(IDScheduleFile) > 0 Then
                    scheduleFile = Fichier.GetFichier(Long.Parse(IDScheduleFile), objSession)
                End If
                If Not scheduleFile Is Nothing AndAlso Not scheduleFile.VersionCourrante Is Nothing Then
                    isThereScheduleFile = True
                    streamScheduleFile = GetStream(scheduleFile, objSession)
                Else
                    'faire une recherche par son nom 
                    scheduleFile = Fichier.GetFichierByFileName("ordrejour.pdf", objCouncilSession.IdFolder, currentConv.ID, objSession)
                    If Not scheduleFile Is Nothing AndAlso Not scheduleFile.VersionCourrante Is Nothing Then
                        isThereScheduleFile = True
                        streamScheduleFile = GetStream(scheduleFile, objSession)
                    End If
                End If
            Else

                Dim scheduleFile As Fichier = Nothing
                If Long.Parse(IDScheduleFile) > 0 Then
                    scheduleFile = Fichier.GetFichier(Long.Parse(IDScheduleFile), objSession)
                End If
                If Not scheduleFile Is Nothing AndAlso Not scheduleFile.VersionCourrante Is Nothing Then
                    isThereScheduleFile = True
                    streamScheduleFile = GetStream(scheduleFile, objSession)
                Else
                    'faire une recherche par son nom 
                    scheduleFile = Fichier.GetFichierByFileName("ordrejour.pdf", objCouncilSession.IdFolder, currentConv.ID, objSession)
                    If Not scheduleFile Is Nothing AndAlso Not scheduleFile.VersionCourrante Is Nothing Then
                        isThereScheduleFile = True
                        streamScheduleFile = GetStream(scheduleFile, objSession)
                    End If
                End If
                ' The beginning document is loaded only when it is to be included and its id is
                ' positive. Finding it also sets isThereScheduleFile, so the beginning document
                ' can open the output even when no schedule file was found.
                If includeScheduleIntoBeginningDocument Then
                    Dim scheduleFileAtBeginning As Fichier = Nothing
                    If Long.Parse(IDFileAtBeginnig) > 0 Then
                        scheduleFileAtBeginning = Fichier.GetFichier(Long.Parse(IDFileAtBeginnig), objSession)
                    End If
                    If Not scheduleFileAtBeginning Is Nothing AndAlso Not scheduleFileAtBeginning.VersionCourrante Is Nothing Then
                        isThereScheduleFile = True
                        isThereScheduleFileAtBegining = True
                        streamScheduleFileAtBeginning = GetStream(scheduleFileAtBeginning, objSession)
                    End If
                End If
            End If


            ' When a schedule is to go first, the beginning document takes precedence over the
            ' schedule file as the opening content. For example, with beginning id 12 and schedule
            ' id 10, both found, the output opens with document 12. Only the last section gets the
            ' template page format, so any earlier sections keep their own.
            If isThereScheduleFile AndAlso includeScheduleIntoBeginningDocument Then
                If isThereScheduleFileAtBegining Then
                    mergedDocSchedule = New Aspose.Words.Document(streamScheduleFileAtBeginning)
                Else
                    mergedDocSchedule = New Aspose.Words.Document(streamScheduleFile)
                End If
                mergedDocSchedule.LastSection.PageSetup.PageWidth = widthPage
                mergedDocSchedule.LastSection.PageSetup.PageHeight = heightPage
                mergedDocSchedule.LastSection.PageSetup.Orientation = firstOrientation
                mergedDocSchedule.LastSection.PageSetup.PaperSize = firstPaperSize
                If generateInContinuous Then
                    buildContinuous = New Aspose.Words.DocumentBuilder(mergedDocSchedule)
                    ' In continuous mode the schedule's PAGE and NUMPAGES fields are removed,
                    ' because the schedule becomes the first part of one flowing document.
                    ' Optional numbering is stamped on the final PDF instead.
                    Dim fieldStartNodes As Aspose.Words.NodeCollection = mergedDocSchedule.GetChildNodes(Aspose.Words.NodeType.FieldStart, True)
                    For Each fieldStartNode As Aspose.Words.Fields.FieldStart In fieldStartNodes
                        If fieldStartNode.FieldType = Aspose.Words.Fields.FieldType.FieldNumPages Then
                            fieldStartNode.GetField().Remove()
                        End If
                        If fieldStartNode.FieldType = Aspose.Words.Fields.FieldType.FieldPage Then
                            fieldStartNode.GetField().Remove()
                        End If
                    Next
                    ' Two empty paragraphs separate the schedule from the first appended item.
                    buildContinuous.MoveToDocumentEnd()
                    buildContinuous.Writeln()
                    buildContinuous.Writeln()
                Else
                    ' In PDF mode the schedule becomes the first pages of mergeOutputFile, which
                    ' every later item is concatenated onto.
                    mergedDocSchedule.Save(mergeOutputFile, Aspose.Words.SaveFormat.Pdf)
                    Dim pdf As New Aspose.Pdf.Document(mergeOutputFile)
                End If

            Else

                ' Without an opening document, continuous mode starts from a blank Word document
                ' with the template page format. Its blank first section is removed when the first
                ' item is appended.
                If generateInContinuous Then
                    mergedDocSchedule = New Aspose.Words.Document
                    mergedDocSchedule.LastSection.PageSetup.PageWidth = widthPage
                    mergedDocSchedule.LastSection.PageSetup.PageHeight = heightPage
                    mergedDocSchedule.LastSection.PageSetup.Orientation = firstOrientation
                    mergedDocSchedule.LastSection.PageSetup.PaperSize = firstPaperSize

                Else
                    ' PDF mode starts from an empty PDF saved to mergeOutputFile, so the first
                    ' concatenation has a file to append to.
                    Dim pdf As New Aspose.Pdf.Document()
                    pdf.Save(mergeOutputFile)
                    pdf = New Aspose.Pdf.Document(mergeOutputFile)
                End If
            End If

            'generate commentaire
            Dim allNotesBeforeDic As Dictionary(Of String, CouncilSession_ItemNote) = GenerateComment(objCouncilSession, NoteTypeEnum.ByItemBefore)
            Dim allNotesAfterDic As Dictionary(Of String, CouncilSession_ItemNote) = GenerateComment(objCouncilSession, NoteTypeEnum.ByItemAfter)
            'Liste des conseillers
            Dim listMembersPresent As New SortableBindingList(Of Councillor)
            ' Councillors of this convention for the session date and session, sorted by
            ' CouncillorNumber with inactive ones removed. This list is the reference for the
            ' present, absent and per-item vote lists.
            Dim listMembersFromBD As SortableBindingList(Of Councillor) = councillorDal.GetAll(Nothing, Nothing, currentConv.ID, True, objCouncilSession.CouncilSessionDate, objCouncilSession.Id)
            listMembersFromBD.SortList("CouncillorNumber", 0)
            Councillor.RemoveInactiveConcillors(listMembersFromBD)

            If isFirstTime Then
                listMembersPresent = listMembersFromBD
            Else
                listMembersPresent = objCouncilSession.Councillors
            End If
            ' When the session's own list is used, listMembersPresent is the same object as
            ' objCouncilSession.Councillors, so inactive councillors are also removed from the
            ' session's list.
            Councillor.RemoveInactiveConcillors(listMembersPresent)

            ' Absent members are database councillors that IndexOf cannot find in the session's
            ' list. On a first generation nobody is absent.
            Dim listMembersAbsent As New SortableBindingList(Of Councillor)
            If Not isFirstTime Then
                For Each item As Councillor In listMembersFromBD
                    If objCouncilSession.Councillors.IndexOf(item) = -1 Then
                        listMembersAbsent.Add(item)
                    End If
                Next
            End If
            ' These are passed to ApplyComment for the first and second language. This method does
            ' not assign them itself.
            Dim parentNumId As String = String.Empty
            Dim parentNumIdBil As String = String.Empty

            Dim parentTitle As String = String.Empty
            Dim parentTitleBil As String = String.Empty

            Dim lastParentId As Long = 0
            Dim lastParentNumber As String = String.Empty

            Dim lastParentTitle As String = String.Empty
            ' counter counts rendered items. Only the value 1 is tested, to clean up the blank
            ' start of the continuous document.
            Dim counter As Integer = 0
            'loop through items
            For Each item As CouncilSession_Item In objCouncilSession.Items
                ' A fresh document for each item, replaced below by the rendered form or
                ' resolution.
                convertedDocument = New Aspose.Words.Document
                numLine = item.NumberLine
                ' The item number is normalized and given a trailing dot when it has none. For
                ' example, "3" becomes "3." while "3.2" is kept. This same form is the key for
                ' attachment numbering and bookmark lookups, and the second pass below repeats it.
                numLine = RemoveZerosToNumber(numLine)
                If Not numLine.Contains(".") Then
                    numLine = String.Concat(numLine, ".")
                End If

                Dim tmpItemText As String
                ' The first configured language reads ItemText, with Nothing taken as empty. Any
                ' other language reads ItemText2.
                If language = currentConv.Params.CSP_Language_1 Then
                    tmpItemText = If(item.ItemText, String.Empty)
                Else
                    tmpItemText = item.ItemText2
                End If


                ' The three spellings of an HTML line break become CR LF. The result is written
                ' back to the item, so ApplyComment and the later rendering calls see the
                ' converted text.
                If tmpItemText.Contains("<br />") Then
                    tmpItemText = tmpItemText.Replace("<br />", Chr(13) + Chr(10))
                End If
                If tmpItemText.Contains("<br/>") Then
                    tmpItemText = tmpItemText.Replace("<br/>", Chr(13) + Chr(10))
                End If
                If tmpItemText.Contains("<br>") Then
                    tmpItemText = tmpItemText.Replace("<br>", Chr(13) + Chr(10))
                End If

                If language = currentConv.Params.CSP_Language_1 Then
                    item.ItemText = tmpItemText
                Else
                    item.ItemText2 = tmpItemText
                End If


                ' This tracks the item that starts each run of items sharing an IDParent. When
                ' IDParent changes, that item's number and text become lastParentNumber and
                ' lastParentTitle. For example, consecutive items with IDParent 5, 5, 7 numbered
                ' 1., 2., 3. give parent number 1. for the first two items and 3. for the third.
                If item.IDParent <> lastParentId Then
                    lastParentId = item.IDParent
                    lastParentNumber = numLine
                    If language = currentConv.Params.CSP_Language_1 Then
                        lastParentTitle = item.ItemText
                    Else
                        lastParentTitle = item.ItemText2
                    End If
                End If

                'save the title for future bookmark 
                Dim stripedStr As String = Regex.Replace(tmpItemText, "<[^>]*>", String.Empty)
                stripedStr = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(stripedStr)

                arrTitleLineItem.Add(stripedStr)
                arrSectionNumero.Add(numLine)
                ' Items are rendered only when resolutions or project resolutions are requested.
                ' Otherwise the loop just records titles and numbers, and the content comes from
                ' the schedule and the attachments.
                If generateResolutions OrElse includeProjectResolution Then
                    Dim reportTempStream As System.IO.Stream = New MemoryStream


                    If language = currentConv.Params.CSP_Language_1 Then
                        ApplyComment(item, parentNumId, parentTitle, item.CommentBefore, item.CommentAfter, allNotesBeforeDic, allNotesAfterDic, language, currentConv.Params)
                    Else
                        ApplyComment(item, parentNumIdBil, parentTitleBil, item.CommentBefore2, item.CommentAfter2, allNotesBeforeDic, allNotesAfterDic, language, currentConv.Params)
                    End If


                    numAttach = 0
                    ' Only items linked to an object that is neither from the classification plan
                    ' nor a none-row are rendered. Of those, only files stored directly in the
                    ' session folder get a start page entry; other items are bookmarked without
                    ' one.
                    If item.FromClassificationPlan = False AndAlso item.ObjectId <> 0 AndAlso item.IsNoneRow = False Then
                        Try
                            Dim currentFile As Fichier
                            Dim versionFile As VersionFichier = Nothing

                            currentFile = Fichier.GetFichier(item.ObjectId, objSession)

                            Dim appendixStream As System.IO.Stream = Nothing

                            If currentFile.IDParent = objCouncilSession.IdFolder Then
                                versionFile = currentFile.VersionCourrante
                                'Necessaire pour extraire de la form ou de la resolution
                                item.NumTitleSectionSchedule = String.Concat(lastParentNumber, " ", lastParentTitle)
                                ' Together with the previous line, this gives the later rendering
                                ' the heading of the run this item belongs to. For example,
                                ' lastParentNumber "1." and title "Administration" give "1.
                                ' Administration" and "1. ".
                                item.NumSectionSchedule = String.Concat(lastParentNumber, " ")


                                'generate message using form 
                                Dim generateResFormNotPDF As Boolean = False

                                ' The present and absent lists are rebuilt for each item from its
                                ' votes, replacing the ones left by the previous item.
                                objCouncilSession.MembersListPresent = New SortableBindingList(Of Councillor)
                                objCouncilSession.MembersListAbsent = New SortableBindingList(Of Councillor)
                                Dim scheduleExtracted As Boolean = False

                                ' The shared schedule and template streams are rewound before each
                                ' consumer reads them, because the same streams are reused across
                                ' items and calls.
                                If Not streamScheduleFile Is Nothing Then
                                    streamScheduleFile.Position = 0
                                End If

                                If Not saveAsStreamTemplate Is Nothing Then
                                    saveAsStreamTemplate.Position = 0
                                End If

                                ' Non-PDF versions not yet turned into a resolution are treated as
                                ' forms and rendered through the template and field values. PDFs,
                                ' versions already generated as a resolution, and a missing
                                ' version take the else branch and are loaded as they are.
                                If Not versionFile Is Nothing AndAlso (versionFile.ResolutionGenerated = False) AndAlso versionFile.GetExtension().ToUpper <> "PDF" Then
                                    'form or Standardrresolustion
                                    convertedDocument = docExampleDetailedForm.Clone(True)

                                    formBuilder = formdal.Get(item.ObjectId)
                                    ' The field lists and vote strings are cleared so nothing from
                                    ' the previous item carries into this one.
                                    acceptedFields = Nothing
                                    fieldsValue = Nothing
                                    proposed = String.Empty
                                    seconded = String.Empty
                                    proposedBil = String.Empty
                                    secondedBil = String.Empty
                                    numFor = String.Empty
                                    numAgainst = String.Empty
                                    numAbs = String.Empty
                                    res = String.Empty
                                    resBil = String.Empty

                                    If Not String.IsNullOrEmpty(formBuilder.TitreRTF) Then
                                        If language = currentConv.Params.CSP_Language_1 Then
                                            If UseRtfTitle Then
                                                'le titre est ajouté dans WriteContentResolutionForm, sinon il serait ajouté deux fois
                                            End If
                                        Else
                                            If Not String.IsNullOrEmpty(formBuilder.TitreRTF2) Then
                                                'le titre est ajouté dans WriteContentResolutionForm, sinon il serait ajouté deux fois
                                            End If
                                        End If
                                        item.NumTitleSectionSchedule = String.Concat(lastParentNumber, " ", lastParentTitle)
                                        item.NumSectionSchedule = String.Concat(lastParentNumber, " ")
                                    End If

                                    ' When the form template is set to replace the section title,
                                    ' TitleSectionSchedule is emptied. Otherwise it carries the
                                    ' run's title.
                                    If formBuilder.DynamicFormTemplate.ReplaceSectionTitleByForm = False Then
                                        item.TitleSectionSchedule = lastParentTitle
                                    Else
                                        item.TitleSectionSchedule = String.Empty
                                    End If
                                    ' The proposer and seconder become "denomination name" strings
                                    ' for each language, with the denomination left out when it is
                                    ' empty; for example, "Mr." and "N" give "Mr. N". On a council
                                    ' that is not bilingual, the second-language denomination is
                                    ' overwritten with the first on the fetched councillor object,
                                    ' so both strings come out equal.
                                    If item.ProposedById <> 0 Then
                                        currentCouncillor = councillorDal.Get(item.ProposedById)
                                        If currentConv.Params.IsBilingualCouncil = False Then
                                            currentCouncillor.CouncillorDenomination2 = currentCouncillor.CouncillorDenomination
                                        End If

                                        If String.IsNullOrEmpty(currentCouncillor.CouncillorDenomination) = False Then
                                            proposed = String.Concat(currentCouncillor.CouncillorDenomination, " ")
                                        End If
                                        proposed += currentCouncillor.CouncillorName

                                        If String.IsNullOrEmpty(currentCouncillor.CouncillorDenomination2) = False Then
                                            proposedBil = String.Concat(currentCouncillor.CouncillorDenomination2, " ")
                                        End If
                                        proposedBil += currentCouncillor.CouncillorName

                                    End If
                                    If item.SupportedById <> 0 Then
                                        currentCouncillor = councillorDal.Get(item.SupportedById)

                                        If currentConv.Params.IsBilingualCouncil = False Then
                                            currentCouncillor.CouncillorDenomination2 = currentCouncillor.CouncillorDenomination
                                        End If

                                        If String.IsNullOrEmpty(currentCouncillor.CouncillorDenomination) = False Then
                                            seconded = String.Concat(currentCouncillor.CouncillorDenomination, " ")
                                        End If
                                        seconded += currentCouncillor.CouncillorName

                                        If String.IsNullOrEmpty(currentCouncillor.CouncillorDenomination2) = False Then
                                            secondedBil = String.Concat(currentCouncillor.CouncillorDenomination2, " ")
                                        End If
                                        secondedBil += currentCouncillor.CouncillorName

                                    End If

                                    ' When all three counts are zero they are blanked, so the
                                    ' fields show nothing instead of 0. For example, 0/0/0 gives
                                    ' three empty strings, while 5/0/1 gives "5", "0", "1".
                                    numFor = item.CountFor.ToString
                                    numAgainst = item.CountAgainst.ToString
                                    numAbs = item.CountAbstention.ToString
                                    If numFor = "0" AndAlso numAgainst = "0" AndAlso numAbs = "0" Then
                                        numFor = String.Empty
                                        numAgainst = String.Empty
                                        numAbs = String.Empty
                                    End If
                                    ' The second-language result falls back to the first-language
                                    ' result when it is empty.
                                    res = item.ResultVote
                                    If String.IsNullOrEmpty(item.ResultVote2) Then
                                        resBil = item.ResultVote
                                    Else
                                        resBil = item.ResultVote2
                                    End If

                                    ' Council mode fills the fields with the final argument False,
                                    ' and Schedule mode with True. For any other generation type
                                    ' no fill happens, and the field lists stay Nothing until they
                                    ' are replaced by empty lists below.
                                    If formBuilder IsNot Nothing Then
                                        If typeOfGeneration = GenerateResolutionByEnum.Council Then


                                            FillValuesFields(formBuilder.DynamicFormTemplate, formBuilder.Valuefields, True, proposed, seconded,
                             proposedBil, secondedBil, acceptedFields, fieldsValue, numFor, numAgainst, numAbs, res, resBil, currentConv.Params.IsBilingualCouncil, currentConv.Params.CreditCertifCode, item.NoCertificatCredit, item.ObjectId, currentConv.Params, False)

                                        ElseIf typeOfGeneration = GenerateResolutionByEnum.Schedule Then

                                            FillValuesFields(formBuilder.DynamicFormTemplate, formBuilder.Valuefields, True, proposed, seconded,
                             proposedBil, secondedBil, acceptedFields, fieldsValue, numFor, numAgainst, numAbs, res, resBil, currentConv.Params.IsBilingualCouncil, currentConv.Params.CreditCertifCode, item.NoCertificatCredit, item.ObjectId, currentConv.Params, typeOfGeneration = GenerateResolutionByEnum.Schedule)
                                        End If
                                    End If
                                    ' The form version's raw data. It is the input both for
                                    ' bookmark extraction and for SaveResolutionTo.
                                    GetData(versionFile, objSession, reportTempStream)
                                    ' For later generations, the present, for, against, abstention
                                    ' and absent lists come from this item's votes. Example:
                                    ' database councillors 1, 2 and 3, with 1 voting for, 2 voting
                                    ' against and 3 not participating, give present {1, 2}, for
                                    ' {1}, against {2}, abstention {3} unless 3 is president, and
                                    ' absent {3}.
                                    If Not isFirstTime Then
                                        'look if there is someone that vote for or note against this item to generate the list of present/absent members
                                        item.LstItemVote = itemVoteDal.GetAllByCouncilItem(item.Id)
                                        Dim idMembersPresent As New List(Of Long)
                                        If Not item.LstItemVote Is Nothing AndAlso item.LstItemVote.Count > 0 Then
                                            For Each itemVote As CouncilSession_ItemVote In item.LstItemVote
                                                Dim voteCouncillor As Councillor = councillorDal.Get(itemVote.CouncillorID)
                                                If itemVote.ParticipateVote Then
                                                    Dim iscouncillorInDal = listMembersFromBD.Any(Function(x) x.Id = voteCouncillor.Id)
                                                    ' A participating voter whose InactiveDate equals
                                                    ' the session date, or who is not in the database
                                                    ' list, is left out of the present, for and against
                                                    ' lists, and is therefore counted absent below.
                                                    If (voteCouncillor.InactiveDate.HasValue AndAlso voteCouncillor.InactiveDate = objCouncilSession.CouncilSessionDate) OrElse iscouncillorInDal = False Then
                                                        'conseiller inactif à la date de la séance ou absent de la liste : il n'est pas compté
                                                    Else
                                                        objCouncilSession.MembersListPresent.Add(voteCouncillor) 'councillor participate in vote 
                                                        If itemVote.IsFor Then
                                                            item.MembersListFor.Add(voteCouncillor)
                                                        Else
                                                            item.MembersListAgainst.Add(voteCouncillor)
                                                        End If
                                                        idMembersPresent.Add(voteCouncillor.Id)
                                                    End If
                                                Else
                                                    If voteCouncillor.President = False Then
                                                        item.MembersListAbstention.Add(voteCouncillor) 'councillor dont participate in vote 
                                                    End If
                                                End If
                                            Next
                                            item.MembersListFor.SortList("CouncillorNumber", 0)
                                            item.MembersListAgainst.SortList("CouncillorNumber", 0)
                                            item.MembersListAbstention.SortList("CouncillorNumber", 0)
                                        Else
                                            ' With no votes recorded, the session-wide lists are
                                            ' used, and the jump skips the vote-based absent
                                            ' computation.
                                            objCouncilSession.MembersListPresent = listMembersPresent
                                            objCouncilSession.MembersListAbsent = listMembersAbsent
                                            GoTo nextStep
                                        End If

                                        ' Absent means not recorded as a participating, counted
                                        ' voter. Non-participating councillors and the voters
                                        ' skipped above end up here too.
                                        For Each itemMember As Councillor In listMembersFromBD
                                            If idMembersPresent.IndexOf(itemMember.Id) = -1 Then
                                                objCouncilSession.MembersListAbsent.Add(itemMember)
                                            End If
                                        Next

                                    Else
                                        objCouncilSession.MembersListPresent = listMembersPresent
                                        objCouncilSession.MembersListAbsent = listMembersAbsent
                                    End If

nextStep:
                                    ' Both lists are sorted by CouncillorNumber on every path
                                    ' before the rendering reads them.
                                    objCouncilSession.MembersListPresent.SortList("CouncillorNumber", 0)
                                    objCouncilSession.MembersListAbsent.SortList("CouncillorNumber", 0)

                                    'TRES IMPORTANT: ce code implique que la première version de la FICHE est TOUJOURS transformée en resolution selon les propriétés de la fiche, donc pas la bonne version s'il y a eu remplacement manuel lors de la conversion en resolution.
                                    reportTempStream.Position = 0
                                    Dim fileToTreat As String = item.ResolutionNumber
                                    Dim sectionLine As IO.Stream = New MemoryStream
                                    ' With form extraction on and bookmarks in the form, only
                                    ' the bookmarked text is used as content. In modes other
                                    ' than Council without project resolutions, the
                                    ' item is marked scheduleExtracted: it adds no body pages,
                                    ' gets start page 0, and its bookmark page is resolved
                                    ' later from the detailed-form bookmarks.
                                    If extractForm Then
                                        ' A fresh scratch path for the bookmark extraction,
                                        ' deleted at the end of the item.
                                        tmpFolderTextResult = GetTemporaryFilePath()

                                        ' HasBookmark and ExtractTextBookmark both read
                                        ' reportTempStream. When ExtractTextBookmark returns a
                                        ' stream, that stream replaces the form data further down,
                                        ' so the later rendering uses only the bookmarked text.
                                        Dim bookmarkFound As Boolean = HasBookmark(reportTempStream)
                                        Dim streamTemplateText As Stream = Nothing
                                        If bookmarkFound Then
                                            If typeOfGeneration = GenerateResolutionByEnum.Council Then
                                                streamTemplateText = ExtractTextBookmark(reportTempStream, tmpFolderTextResult, language, currentConv.Params)
                                            Else
                                                If includeProjectResolution Then
                                                    streamTemplateText = ExtractTextBookmark(reportTempStream, tmpFolderTextResult, language, currentConv.Params)
                                                Else
                                                    scheduleExtracted = True
                                                    formText = String.Empty
                                                End If

                                                ' sectionLine is the same stream object as
                                                ' reportTempStream. Its position is therefore reset
                                                ' before SaveResolutionTo reads the whole form again
                                                ' after HasBookmark, and possibly
                                                ' ExtractTextBookmark, have read it.
                                                sectionLine = reportTempStream
                                                If Not sectionLine Is Nothing Then
                                                    If generateResolutions Then
                                                        ' The full detailed form is rendered with its own
                                                        ' field lists and no template stream, then read back
                                                        ' as an appendix and flagged IsDetailedForm. In PDF
                                                        ' mode it is appended after the item. In continuous
                                                        ' mode its entry in listAttachements is merged
                                                        ' together with the other attachments at the end.
                                                        If formBuilder.IncludeDetailFormInDiary Then
                                                            Dim tmpAcceptedFields As New List(Of String)
                                                            Dim tmpFieldsValue As New List(Of String)
                                                            FillValuesFields(formBuilder.DynamicFormTemplate, formBuilder.Valuefields, True, proposed, seconded,
                                 proposedBil, secondedBil, tmpAcceptedFields, tmpFieldsValue, numFor, numAgainst, numAbs, res, resBil, currentConv.Params.IsBilingualCouncil, currentConv.Params.CreditCertifCode, item.NoCertificatCredit, item.ObjectId, currentConv.Params, typeOfGeneration = GenerateResolutionByEnum.Schedule)
                                                            sectionLine.Position = 0
                                                            Dim newFile As String = SaveResolutionTo(sectionLine, tmpAcceptedFields, tmpFieldsValue, False, numLine, currentConv, item, Nothing, objCouncilSession, streamScheduleFile, listMembersFields,
                                                                                            False, False, listMembersFromBD, formBuilder.ResoFolderIdGD, printDate, language, UseRtfTitle, versionFile.GetExtension().ToLower)


                                                            'generate the attachement
                                                            appendixStream = New MemoryStream(System.IO.File.ReadAllBytes(newFile))
                                                            ' The appendix takes the next number for this item,
                                                            ' so the first one becomes (1); later attachments of
                                                            ' the item continue from there.
                                                            numAttach += 1
                                                            attachmentItem = New AttachmentInfo
                                                            attachmentItem.ItemNumber = numLine
                                                            attachmentItem.Filename = currentFile.VersionCourrante.NomFichier
                                                            attachmentItem.Stream = appendixStream
                                                            Dim itemTitle As String = item.ItemText
                                                            If language = currentConv.Params.CSP_Language_2 Then
                                                                itemTitle = item.ItemText2
                                                            End If
                                                            attachmentItem.DisplayFilename = numLine & " (" & numAttach.ToString & ") " & itemTitle
                                                            attachmentItem.IsDetailedForm = True
                                                            listAttachements.Add(attachmentItem)

                                                            'delete the temp file 
                                                            System.IO.File.Delete(newFile)
                                                        End If
                                                    End If
                                                End If
                                            End If


                                        End If
                                        ' Only when extraction produced a stream does it replace
                                        ' the form data for rendering.
                                        If Not streamTemplateText Is Nothing Then
                                            reportTempStream = streamTemplateText
                                        End If

                                    End If


                                Else
                                    ' The stored file is loaded directly and is not filled from
                                    ' the template.
                                    generateResFormNotPDF = True
                                    reportTempStream = New MemoryStream
                                    GetData(versionFile, objSession, reportTempStream)
                                    'bilingue 
                                    If currentConv.Params.IsBilingualCouncil Then
                                        ' On a bilingual council one language section of the Word
                                        ' document is extracted: index 2 for the first language
                                        ' and 1 for the second, so a language equal to
                                        ' CSP_Language_2 gives 1. The extracted file is opened as
                                        ' reportTempStream, which is closed before that file is
                                        ' deleted at the end of the item.
                                        Dim langfileindice As Integer = 2
                                        If language = currentConv.Params.CSP_Language_2 Then
                                            langfileindice = 1
                                        End If
                                        tmpFolderTextResult = ExtractSectionFromDocumentWord(reportTempStream, langfileindice)
                                        reportTempStream.Close()
                                        reportTempStream.Dispose()
                                        reportTempStream = New System.IO.FileStream(tmpFolderTextResult, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192)
                                    End If

                                    convertedDocument = New Aspose.Words.Document(reportTempStream)
                                End If
                                ' SaveResolutionTo gets empty lists rather than Nothing when no
                                ' fill happened.
                                If acceptedFields Is Nothing Then acceptedFields = New List(Of String)
                                If fieldsValue Is Nothing Then fieldsValue = New List(Of String)

                                ' The streams are rewound again because the detailed-form
                                ' rendering above may have read both of them.
                                If Not streamScheduleFile Is Nothing Then
                                    streamScheduleFile.Position = 0
                                End If
                                If Not saveAsStreamTemplate Is Nothing Then
                                    saveAsStreamTemplate.Position = 0
                                End If
                                If scheduleExtracted = False Then

                                    ' Forms go through SaveResolutionTo with the template stream.
                                    ' The result file is read into memory and deleted before the
                                    ' Word document is built from the bytes. Directly loaded
                                    ' versions skip this step and keep the document loaded above.
                                    If generateResFormNotPDF = False Then
                                        reportTempStream.Position = 0
                                        Dim newFile As String = String.Empty
                                        newFile = SaveResolutionTo(reportTempStream, acceptedFields, fieldsValue, False, numLine, currentConv, item, saveAsStreamTemplate, objCouncilSession, streamScheduleFile, listMembersFields,
                                                                                         False, False, listMembersFromBD, formBuilder.ResoFolderIdGD, printDate, language, UseRtfTitle, versionFile.GetExtension().ToLower)

                                        Dim reportTempStream2 As MemoryStream = New MemoryStream(System.IO.File.ReadAllBytes(newFile))
                                        If System.IO.File.Exists(newFile) Then
                                            System.IO.File.Delete(newFile)
                                        End If

                                        convertedDocument = New Aspose.Words.Document(reportTempStream2)
                                        If Not reportTempStream2 Is Nothing Then
                                            reportTempStream2.Dispose()
                                            reportTempStream2.Close()
                                        End If
                                    End If

                                    ' In continuous mode each item's headers and footers are
                                    ' cleared, so they do not repeat inside the single flowing
                                    ' document.
                                    If generateInContinuous Then
                                        For Each sect As Aspose.Words.Section In convertedDocument.Sections
                                            ' Remove all the headers and footers in this section.
                                            sect.ClearHeadersFooters()
                                        Next
                                    End If

                                    ' Saved to the shared scratch path and loaded back before the
                                    ' document is appended and its page count is read.
                                    convertedDocument.Save(resoTemplateText, Aspose.Words.SaveFormat.Docx)
                                    'reloader convertedDocument pour que le PageCount
                                    convertedDocument = New Aspose.Words.Document(resoTemplateText)


                                    'Configurer SectionStart
                                    If generateInContinuous Then
                                        ' A continuous first section makes the item flow straight
                                        ' after the previous content instead of starting a new
                                        ' page.
                                        convertedDocument.FirstSection.PageSetup.SectionStart = Aspose.Words.SectionStart.Continuous
                                    End If

                                    ' Unlinking keeps the appended item from inheriting the
                                    ' previous section's headers and footers.
                                    convertedDocument.FirstSection.HeadersFooters.LinkToPrevious(False)

                                    ' Ajouter un espace entre les sections

                                    If generateInContinuous Then
                                        ' Two empty paragraphs with cleared formatting are added
                                        ' at the end of the item to separate it from the next one.
                                        buildContinuous = New Aspose.Words.DocumentBuilder(convertedDocument)
                                        buildContinuous.MoveToDocumentEnd()

                                        Dim nouveauParagraph As Aspose.Words.Paragraph = buildContinuous.InsertParagraph()
                                        buildContinuous.MoveTo(nouveauParagraph)
                                        buildContinuous.ParagraphFormat.ClearFormatting()
                                        buildContinuous.Writeln()
                                        buildContinuous.Writeln()
                                    End If
                                    ' Every paragraph is kept with the next and kept together. An
                                    ' item shorter than a page is therefore moved whole to the
                                    ' next page rather than split, while an item longer than a
                                    ' page still has to break.
                                    For Each para As Aspose.Words.Paragraph In convertedDocument.GetChildNodes(Aspose.Words.NodeType.Paragraph, True)
                                        para.ParagraphFormat.KeepWithNext = True 'prevents page break
                                        para.ParagraphFormat.KeepTogether = True
                                    Next
                                End If

                                ' The item's page count, used below to turn the merged total into
                                ' this item's start page.
                                docPageCount = convertedDocument.PageCount
                                counter += 1
                                If generateInContinuous Then
                                    If scheduleExtracted = False Then
                                        ' Appending keeps the item's own formatting. For the first
                                        ' appended item, when the document did not begin with a
                                        ' schedule, the builder checks the very first paragraph.
                                        ' If that paragraph's text is only a section break, the
                                        ' blank starting section is removed so the output does not
                                        ' open on an empty page.
                                        mergedDocSchedule.AppendDocument(convertedDocument, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
                                        If counter = 1 Then
                                            If Not isThereScheduleFile OrElse Not includeScheduleIntoBeginningDocument Then
                                                buildContinuous = New Aspose.Words.DocumentBuilder(mergedDocSchedule)
                                                buildContinuous.MoveToDocumentStart()
                                                If Not buildContinuous.CurrentParagraph Is Nothing Then
                                                    Dim paragraphText As String = buildContinuous.CurrentParagraph.GetText()
                                                    If Not paragraphText Is Nothing AndAlso paragraphText = ControlChar.SectionBreak Then
                                                        buildContinuous.CurrentSection.Remove()

                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The merged document is saved and reloaded from the
                                        ' scratch path before its page count is read. Later
                                        ' builders are created fresh, so none of them refers to
                                        ' the replaced object.
                                        mergedDocSchedule.Save(mergedDocxPath, Aspose.Words.SaveFormat.Docx)
                                        mergedDocSchedule = New Aspose.Words.Document(mergedDocxPath)
                                        mergedPageCount = mergedDocSchedule.PageCount
                                    End If
                                Else
                                    If scheduleExtracted = False Then
                                        ' In PDF mode the item is saved as a PDF and concatenated
                                        ' onto mergeOutputFile, and the merged page count is read
                                        ' back from that file.
                                        fileResolution = GetTemporaryFilePath()
                                        convertedDocument.Save(fileResolution, Aspose.Words.SaveFormat.Pdf)
                                        ConcatenateTwoFilesStream(tmpDiskPdfList, mergeOutputFile, fileResolution, pdfFileEd, stampResult)
                                        mergedPageCount = New Aspose.Pdf.Facades.PdfFileInfo(mergeOutputFile).NumberOfPages
                                    End If


                                    'generation message list of detail form 

                                    If extractForm AndAlso Not appendixStream Is Nothing Then
                                        bookmarkDetaillCount = New Aspose.Pdf.Facades.PdfFileInfo(mergeOutputFile).NumberOfPages + 1
                                        Dim temporaryDetailledForm As String = GetTemporaryFilePath()
                                        Dim detaillDocConversion As Aspose.Words.Document = New Aspose.Words.Document(appendixStream)
                                        detaillDocConversion.Save(temporaryDetailledForm, Aspose.Words.SaveFormat.Pdf)
                                        Dim titleForm As String = Regex.Replace(tmpItemText, "<[^>]*>", String.Empty)
                                        titleForm = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(titleForm)

                                        Dim stampsFileStamp As New PdfFileStamp()
                                        stampsFileStamp.BindPdf(temporaryDetailledForm)
                                        stampsFileStamp.AddHeader(New FormattedText(numLine & " (" & numAttach.ToString & ") " & titleForm, System.Drawing.Color.Black, System.Drawing.Color.Transparent, (Aspose.Pdf.Facades.FontStyle.TimesBold).ToString, Aspose.Pdf.Facades.EncodingType.Identity_h, False, 11), 1)
                                        stampsFileStamp.Save(temporaryDetailledForm)
                                        stampsFileStamp.Close()


                                        ConcatenateTwoFilesStream(tmpDiskPdfList, mergeOutputFile, temporaryDetailledForm, pdfFileEd, stampResult)

                                        bookmarkDetaillForm = New Aspose.Pdf.Facades.Bookmark
                                        bookmarkDetaillForm.Title = numLine & " (" & numAttach.ToString & ") " & titleForm
                                        bookmarkDetaillForm.PageNumber = bookmarkDetaillCount
                                        pagesDetailedForm.Add(bookmarkDetaillForm)

                                        IO.File.Delete(temporaryDetailledForm)
                                        appendixStream.Dispose()
                                        appendixStream.Close()

                                    End If

                                    ' The attachments of this item are collected into their own
                                    ' file list, stamped, merged once after the loop, and then
                                    ' appended to mergeOutputFile.
                                    If generateAttachments Then
                                        Dim tmpDiskPdfListAttachment As New List(Of String)
                                        Dim lstAttachment As SortableBindingList(Of Council_Attachment) = LoadAttachments(item.ObjectId.ToString, objSession)

                                        Dim firstTimeAmHere As Boolean = False
                                        detailledFormLinkCounter = -1

                                        ' The first attachment's bookmark page is the page after
                                        ' the current merged total.
                                        bookmarkDetaillCount = New Aspose.Pdf.Facades.PdfFileInfo(mergeOutputFile).NumberOfPages + 1
                                        For Each objAttachment In lstAttachment
                                            If objAttachment.IncludeInDiary Then
                                                'voir si c'est un document ou un email 
                                                Dim ObjectS As ObjetSysteme = ObjetSysteme.GetObjet(objAttachment.Id, objSession)

                                                Dim attachmentStream As Stream = Nothing
                                                ' Only attachments that are files or emails are
                                                ' merged. Other object types are skipped with no
                                                ' number and no bookmark.
                                                If ObjectS.Type = GEDObjetTypes.Fichier OrElse ObjectS.Type = GEDObjetTypes.Email Then
                                                    Dim tmpAttachDiaryFolder As String = GetTemporaryFilePath()

                                                    Dim tempDocument As Fichier = Nothing
                                                    Dim tempEmail As Email = Nothing

                                                    Dim nomFichier As String = String.Empty

                                                    If ObjectS.Type = GEDObjetTypes.Fichier Then
                                                        'code fichier
                                                        tempDocument = Fichier.GetFichierSimple(objAttachment.Id, objSession)
                                                        attachmentStream = GetStream(tempDocument, objSession)
                                                        nomFichier = tempDocument.VersionCourrante.NomFichier
                                                    ElseIf ObjectS.Type = GEDObjetTypes.Email Then
                                                        'code email 
                                                        tempEmail = GALMEZA.Weldarex.AlroTo.GED.Email.GetEmail(objAttachment.Id, objSession)
                                                        attachmentStream = GetStream(tempEmail, objSession)
                                                        nomFichier = tempEmail.Filename
                                                    End If

                                                    ' Numbering continues after a detailed form. If
                                                    ' listAttachements already has an entry for this
                                                    ' item number, the count is set to 1 so the first
                                                    ' attachment becomes (2); otherwise it goes on from
                                                    ' 0 and the first attachment becomes (1).
                                                    If Not firstTimeAmHere Then
                                                        For Each attachM In listAttachements
                                                            If attachM.ItemNumber = numLine Then
                                                                numAttach = 1
                                                                Exit For
                                                            End If
                                                        Next
                                                        firstTimeAmHere = True
                                                    End If
                                                    numAttach += 1
                                                    attachmentStream.Position = 0
                                                    ' PDF attachments have their bookmarks removed
                                                    ' through a temporary copy, so their own outlines do
                                                    ' not mix with the outline built at the end. The
                                                    ' stream is then reopened on that copy.
                                                    If ObjectS.Type = GEDObjetTypes.Fichier Then
                                                        If GetExtension(nomFichier) = "pdf" Then
                                                            Dim bookEditorAttach As New PdfBookmarkEditor()
                                                            bookEditorAttach.BindPdf(attachmentStream)
                                                            bookEditorAttach.DeleteBookmarks()
                                                            bookEditorAttach.Save(tmpAttachDiaryFolder)
                                                            attachmentStream.Dispose()
                                                            attachmentStream.Close()
                                                            attachmentStream = New FileStream(tmpAttachDiaryFolder, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                                                            attachmentStream.Position = 0
                                                        End If
                                                    End If

                                                    Dim diaryAttachPageCounterNb As Integer = 0
                                                    Dim diaryGenSucceed As Boolean = False

                                                    ' Only file names accepted by IsValidViewerFile are
                                                    ' merged, and diaryAttachPageCounterNb carries the
                                                    ' pages added. A password-locked file is logged and
                                                    ' skipped entirely, with no list entry and no
                                                    ' bookmark.
                                                    Try
                                                        If AlroToUtils.IsValidViewerFile(nomFichier) Then
                                                            MergeDiskFilePDF(tmpDiskPdfListAttachment, nomFichier, attachmentStream, diaryAttachPageCounterNb, tmpFileInError, True)
                                                            diaryGenSucceed = True
                                                        End If
                                                    Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.FileLockedByPassword
                                                        If Not item Is Nothing Then
                                                            LoggingManager.GetLogger().Error("L'erreur suivante est survenue à cause du formulaire « " + tmpItemText + " », No séq : " + item.ObjectId.ToString, ex)
                                                        End If
                                                        Continue For
                                                    End Try
                                                    attachmentItem = New AttachmentInfo
                                                    attachmentItem.ItemNumber = numLine
                                                    attachmentItem.Filename = nomFichier
                                                    ' A failed conversion keeps its place in the
                                                    ' numbering, but its display name gets an
                                                    ' invalid-format suffix in fr-ca or en-us.
                                                    If diaryGenSucceed Then
                                                        attachmentItem.DisplayFilename = numLine & " (" & numAttach.ToString & ") " & objAttachment.FileName
                                                    ElseIf language.ToLower = "fr-ca" Then
                                                        attachmentItem.DisplayFilename = numLine & " (" & numAttach.ToString & ") " & objAttachment.FileName & " (Le format du fichier est invalide)"
                                                    ElseIf language.ToLower = "en-us" Then
                                                        attachmentItem.DisplayFilename = numLine & " (" & numAttach.ToString & ") " & objAttachment.FileName & " (The file format is invalid)"
                                                    End If
                                                    listAttachements.Add(attachmentItem)
                                                    bookmarkDetaillForm = New Aspose.Pdf.Facades.Bookmark
                                                    bookmarkDetaillForm.Title = attachmentItem.DisplayFilename
                                                    bookmarkDetaillForm.PageNumber = bookmarkDetaillCount
                                                    ' A failed attachment's bookmark points to page 0
                                                    ' and is shown in red. The page counter then
                                                    ' advances by the pages actually added, which is
                                                    ' zero for a failure.
                                                    If diaryGenSucceed = False Then
                                                        bookmarkDetaillForm.PageNumber = 0
                                                        bookmarkDetaillForm.TitleColor = System.Drawing.Color.Red
                                                    End If

                                                    pagesDetailedForm.Add(bookmarkDetaillForm)

                                                    diaryTableOfMerge = diaryAttachPageCounterNb
                                                    bookmarkDetaillCount += diaryTableOfMerge

                                                    ' Every file added to the attachment list since the
                                                    ' previous attachment is stamped with this
                                                    ' attachment's display name. The loop ends when
                                                    ' indexing past the end throws, and the decrement
                                                    ' leaves the index on the last stamped file. Trace:
                                                    ' with index 0 already stamped, the next attachment
                                                    ' moves to 1, stamps it, tries 2, fails and returns
                                                    ' to 1. A failed conversion instead tries 1, fails
                                                    ' and returns to 0.
                                                    detailledFormLinkCounter += 1
                                                    Dim continueDoWhile As Boolean = True
                                                    Do While continueDoWhile
                                                        Try
                                                            Dim newtmpFolderInfo As PdfFileInfo = New PdfFileInfo(tmpDiskPdfListAttachment.Item(detailledFormLinkCounter))
                                                            Dim stampsConversionPDF As New PdfFileStamp()
                                                            stampsConversionPDF.BindPdf(tmpDiskPdfListAttachment.Item(detailledFormLinkCounter))
                                                            stampsConversionPDF.AddHeader(New FormattedText(attachmentItem.DisplayFilename, System.Drawing.Color.Black, System.Drawing.Color.Transparent, (Aspose.Pdf.Facades.FontStyle.TimesBold).ToString, Aspose.Pdf.Facades.EncodingType.Identity_h, False, 11), 1)
                                                            stampsConversionPDF.Save(tmpDiskPdfListAttachment.Item(detailledFormLinkCounter))
                                                            stampsConversionPDF.Close()
                                                            detailledFormLinkCounter += 1
                                                        Catch tmpDirectoryError As Exception
                                                            continueDoWhile = False
                                                            detailledFormLinkCounter -= 1
                                                        End Try
                                                    Loop

                                                    attachmentStream.Dispose()
                                                    attachmentStream.Close()
                                                    System.IO.File.Delete(tmpAttachDiaryFolder)
                                                End If

                                            End If
                                        Next

                                        ' The attachment PDFs are concatenated into one file. A
                                        ' copy of the current output and that file are then
                                        ' concatenated into a new temporary file, which becomes
                                        ' mergeOutputFile, and the previous output is queued in
                                        ' tmpDiskPdfList for the Finally block.
                                        If tmpDiskPdfListAttachment IsNot Nothing AndAlso tmpDiskPdfListAttachment.Count > 0 Then

                                            Dim tempDiskFileArray As String() = tmpDiskPdfListAttachment.ToArray
                                            Dim mergeOAttachOutputFile As String = GetTemporaryFilePath()
                                            stampResult = pdfFileEd.Concatenate(tempDiskFileArray, mergeOAttachOutputFile)

                                            Dim uniqTmpFolder As String = GetTemporaryFilePath()
                                            tmpDiskPdfList.Add(mergeOutputFile)
                                            IO.File.Copy(mergeOutputFile, uniqTmpFolder, True)
                                            Using fs1 As New IO.FileStream(uniqTmpFolder, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), fs2 As New IO.FileStream(mergeOAttachOutputFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                                                Dim folderwithcreated As String = GetTemporaryFilePath()

                                                Using BackofileMerge As New IO.FileStream(folderwithcreated, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                                                    stampResult = pdfFileEd.Concatenate(fs1, fs2, BackofileMerge)
                                                End Using
                                                ' Forces a collection and waits for finalizers
                                                ' before the temporary files below are deleted.
                                                GC.Collect()
                                                GC.WaitForPendingFinalizers()
                                                mergeOutputFile = folderwithcreated
                                            End Using


                                            ' Failures to delete these scratch copies are ignored.
                                            If System.IO.File.Exists(uniqTmpFolder) Then
                                                Try
                                                    System.IO.File.Delete(uniqTmpFolder)
                                                Catch
                                                End Try
                                            End If
                                            If System.IO.File.Exists(mergeOAttachOutputFile) Then
                                                Try
                                                    System.IO.File.Delete(mergeOAttachOutputFile)
                                                Catch
                                                End Try
                                            End If

                                            If System.IO.File.Exists(mergeOAttachOutputFile) Then
                                                System.IO.File.Delete(mergeOAttachOutputFile)
                                            End If

                                            ' The converted attachment PDFs are deleted only when
                                            ' the last concatenation reported success.
                                            If stampResult Then
                                                For Each itemOfTmpDiskPdfList In tmpDiskPdfListAttachment
                                                    If System.IO.File.Exists(itemOfTmpDiskPdfList) Then
                                                        System.IO.File.Delete(itemOfTmpDiskPdfList)
                                                    End If
                                                Next

                                            End If
                                        End If

                                    End If
                                End If

                                ' Turns the merged total after the item into the item's first
                                ' page. For example, 15 merged pages after a 4-page item give 15 -
                                ' 4 + 1 = 12, while a one-page item's start page is the total
                                ' itself.
                                If docPageCount > 1 Then
                                    mergedPageCount = mergedPageCount - docPageCount + 1
                                End If


                                ' An extracted item with no body gets start page 0. Its page is
                                ' then looked up from the detailed-form bookmarks when the outline
                                ' is built.
                                If scheduleExtracted Then
                                    arrayStartPage.Add(0)
                                Else
                                    arrayStartPage.Add(mergedPageCount)
                                End If

                                arrSectionTitle.Add(numLine)
                            End If
                        Catch ex As Exception
                            If Not item Is Nothing Then
                                fileInError = {item.ObjectId.ToString, tmpItemText}
                                Throw New Exception("L'erreur suivante est survenue à cause du formulaire « " + tmpItemText + " », No séq : " + item.ObjectId.ToString, ex)
                            End If
                        End Try
                    End If

                    ' The item's stream is closed before its temporary files are deleted, because
                    ' reportTempStream may be a FileStream that is open on tmpFolderTextResult.
                    If Not reportTempStream Is Nothing Then
                        reportTempStream.Close()
                        reportTempStream.Dispose()
                    End If
                    If IO.File.Exists(fileResolution) Then
                        IO.File.Delete(fileResolution)
                    End If
                    If IO.File.Exists(tmpFolderTextResult) Then
                        IO.File.Delete(tmpFolderTextResult)
                    End If
                    'clean temp file 
                End If
            Next

            ' A second pass over all items, run in continuous mode or when no resolutions are
            ' rendered. Attachments marked for the diary are gathered into listAttachements with
            ' open streams, to be merged after the main content in item order.
            If generateInContinuous OrElse (Not includeProjectResolution AndAlso Not generateResolutions) Then
                For Each itemforAttach In objCouncilSession.Items
                    numAttach = 0
                    If generateAttachments Then
                        ' The same number normalization as the first pass, so these entries match
                        ' the detailed forms and the bookmark lookup by number.
                        numLine = itemforAttach.NumberLine
                        numLine = RemoveZerosToNumber(numLine)
                        If Not numLine.Contains(".") Then
                            numLine = String.Concat(numLine, ".")
                        End If
                        'Vefification si le document a des annexes
                        Dim lstAttachment As SortableBindingList(Of Council_Attachment) = LoadAttachments(itemforAttach.ObjectId.ToString, objSession)

                        Dim firstTimeAmHere As Boolean = False
                        For Each objAttachment In lstAttachment
                            If objAttachment.IncludeInDiary Then
                                'voir si c'est un document ou un email 
                                Dim ObjectS As ObjetSysteme = ObjetSysteme.GetObjet(objAttachment.Id, objSession)

                                Dim attachmentStream As Stream = Nothing
                                If ObjectS.Type = GEDObjetTypes.Fichier OrElse ObjectS.Type = GEDObjetTypes.Email Then
                                    Dim tmpAttachDiaryFolder As String = GetTemporaryFilePath()

                                    Dim tempDocument As Fichier = Nothing
                                    Dim tempEmail As Email = Nothing

                                    Dim nomFichier As String = String.Empty

                                    If ObjectS.Type = GEDObjetTypes.Fichier Then
                                        'code fichier
                                        tempDocument = Fichier.GetFichierSimple(objAttachment.Id, objSession)
                                        attachmentStream = GetStream(tempDocument, objSession)
                                        nomFichier = tempDocument.VersionCourrante.NomFichier
                                    ElseIf ObjectS.Type = GEDObjetTypes.Email Then
                                        'code email 
                                        tempEmail = GALMEZA.Weldarex.AlroTo.GED.Email.GetEmail(objAttachment.Id, objSession)
                                        attachmentStream = GetStream(tempEmail, objSession)
                                        nomFichier = tempEmail.Filename
                                    End If
                                    If ObjectS.Type = GEDObjetTypes.Fichier AndAlso GetExtension(nomFichier) = "pdf" Then
                                        Dim bookEditorAttach As New PdfBookmarkEditor()
                                        bookEditorAttach.BindPdf(attachmentStream)
                                        bookEditorAttach.DeleteBookmarks()
                                        bookEditorAttach.Save(tmpAttachDiaryFolder)
                                        attachmentStream.Dispose()
                                        attachmentStream.Close()
                                        attachmentStream = New FileStream(tmpAttachDiaryFolder, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                                        attachmentStream.Position = 0
                                    End If

                                    ' Numbering continues after a detailed form stored for this
                                    ' item in the first pass, as in the per-item attachment loop.
                                    If Not firstTimeAmHere Then
                                        For Each attachM In listAttachements
                                            If attachM.ItemNumber = numLine Then
                                                numAttach = 1
                                            End If
                                        Next
                                        firstTimeAmHere = True
                                    End If
                                    numAttach += 1

                                    attachmentItem = New AttachmentInfo
                                    attachmentItem.ItemNumber = numLine
                                    attachmentItem.Filename = nomFichier
                                    attachmentItem.DisplayFilename = numLine & " (" & numAttach.ToString & ") " & objAttachment.FileName
                                    ' The stream stays open in the entry until it is merged.
                                    ' tmpPDFPath records the bookmark-free copy, which is deleted
                                    ' after stamping.
                                    attachmentItem.Stream = attachmentStream
                                    attachmentItem.tmpPDFPath = tmpAttachDiaryFolder
                                    listAttachements.Add(attachmentItem)
                                End If

                            End If
                        Next

                    End If
                Next
            End If


            ' Continuous mode renders the flowing document to mergeOutputFile after a
            ' save-and-reload through the scratch .docx. Attachments then start on the page after
            ' it.
            If generateInContinuous Then
                mergedDocSchedule.Save(mergedDocxPath, Aspose.Words.SaveFormat.Docx)
                mergedDocSchedule = New Aspose.Words.Document(mergedDocxPath)
                mergedDocSchedule.Save(mergeOutputFile, Aspose.Words.SaveFormat.Pdf)
                bookmarkDetaillCount = mergedDocSchedule.PageCount + 1
            Else
                ' In PDF mode the attachment start page is recomputed from the merged file. The
                ' one exception is form extraction with rendered resolutions, where the value left
                ' by the item loop is kept.
                If extractForm = False OrElse (includeProjectResolution = False AndAlso generateResolutions = False) Then
                    bookmarkDetaillCount = New Aspose.Pdf.Facades.PdfFileInfo(mergeOutputFile).NumberOfPages + 1
                End If
            End If

            Dim tmpDiskPdfList2 As New List(Of String)
            ' In continuous mode with no rendered resolutions and no schedule at the start, the
            ' merged document is left out of the final concatenation, so the output holds only the
            ' attachments. Bookmarks then count from page 1, and stamping indexes start at 0 after
            ' the first increment.
            Dim usebookmark As Boolean = True
            If generateInContinuous Then
                If generateResolutions = False Then

                    If isThereScheduleFile = False OrElse includeScheduleIntoBeginningDocument = False Then
                        usebookmark = False
                        detailledFormLinkCounter = -1
                        bookmarkDetaillCount = 1
                    End If
                End If
            End If
            ' When the merged content is included, it is entry 0. On the paths where the merge
            ' loop below runs, detailledFormLinkCounter is still 0 here and is incremented before
            ' use, so stamping starts at index 1.
            If usebookmark Then
                tmpDiskPdfList2.Add(mergeOutputFile)
            End If
            If generateInContinuous OrElse (Not includeProjectResolution AndAlso Not generateResolutions) Then

                ' Each collected attachment is converted and appended to tmpDiskPdfList2. A
                ' password-locked attachment is skipped with no bookmark. One that fails
                ' validation gets a red bookmark at page 0 and an invalid-format suffix in fr-ca
                ' or en-us.
                For Each attachmentInfoListItem As AttachmentInfo In listAttachements

                    attachmentInfoListItem.Stream.Position = 0
                    Dim pdfPageCounter As Integer = 0
                    Dim diaryGenSucceed As Boolean = False

                    Try
                        If AlroToUtils.IsValidViewerFile(attachmentInfoListItem.Filename) Then
                            MergeDiskFilePDF(tmpDiskPdfList2, attachmentInfoListItem.Filename, attachmentInfoListItem.Stream, pdfPageCounter, tmpFileInError, True)
                            diaryGenSucceed = True
                        End If

                    Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.FileLockedByPassword

                        Continue For

                    End Try
                    bookmarkDetaillForm = New Aspose.Pdf.Facades.Bookmark
                    bookmarkDetaillForm.Title = attachmentInfoListItem.DisplayFilename
                    bookmarkDetaillForm.PageNumber = bookmarkDetaillCount
                    If diaryGenSucceed = False Then
                        If language.ToLower = "fr-ca" Then
                            attachmentInfoListItem.DisplayFilename += " (Le format du fichier est invalide)"
                            bookmarkDetaillForm.Title = attachmentInfoListItem.DisplayFilename
                            bookmarkDetaillForm.TitleColor = System.Drawing.Color.Red

                        ElseIf language.ToLower = "en-us" Then
                            attachmentInfoListItem.DisplayFilename += " (The file format is invalid)"
                            bookmarkDetaillForm.Title = attachmentInfoListItem.DisplayFilename
                            bookmarkDetaillForm.TitleColor = System.Drawing.Color.Red
                        End If
                        bookmarkDetaillForm.PageNumber = 0
                    End If

                    pagesDetailedForm.Add(bookmarkDetaillForm)

                    ' Bookmark pages advance by the pages each attachment added. For example, a
                    ' start page of 9 and a 2-page attachment make the next attachment start at
                    ' 11.
                    diaryTableOfMerge = pdfPageCounter

                    bookmarkDetaillCount += diaryTableOfMerge
                    ' The index moves only on success, so the header is stamped on the entry at
                    ' the position reached for this attachment. Its stream is then released and
                    ' its bookmark-free copy removed.
                    If diaryGenSucceed Then detailledFormLinkCounter += 1

                    If diaryGenSucceed Then
                        Dim stampsConversionPDF As New PdfFileStamp()
                        stampsConversionPDF.BindPdf(tmpDiskPdfList2.Item(detailledFormLinkCounter))
                        stampsConversionPDF.AddHeader(New FormattedText(attachmentInfoListItem.DisplayFilename, System.Drawing.Color.Black, System.Drawing.Color.Transparent, (Aspose.Pdf.Facades.FontStyle.TimesBold).ToString, Aspose.Pdf.Facades.EncodingType.Identity_h, False, 11), 1)
                        stampsConversionPDF.Save(tmpDiskPdfList2(detailledFormLinkCounter))
                        stampsConversionPDF.Close()
                        attachmentInfoListItem.Stream.Dispose()
                        attachmentInfoListItem.Stream.Close()
                        If IO.File.Exists(attachmentInfoListItem.tmpPDFPath) Then IO.File.Delete(attachmentInfoListItem.tmpPDFPath)
                    End If
                Next
            End If


            ' All parts are concatenated into the output file, which is then reopened read-write
            ' so the outline can be written into it.
            stampResult = pdfFileEd.Concatenate(tmpDiskPdfList2.ToArray, outputPdfPath)
            Dim tableOfContentStream As New IO.FileStream(outputPdfPath, IO.FileMode.Open, IO.FileAccess.ReadWrite)
            Dim bookmarktableOfContent As New PdfBookmarkEditor()
            bookmarktableOfContent.BindPdf(tableOfContentStream)

            detailledFormLinkCounter = 0
            ' With GenerateSubSectionBookmark, the outline is one tree created once at the end:
            ' the schedule at page 1, the items as its children and their attachments below them.
            ' Without it, the schedule, each item and each attachment become top-level bookmarks,
            ' created as they are met.
            Dim scheduleFileBook As Aspose.Pdf.Facades.Bookmark = New Aspose.Pdf.Facades.Bookmark()
            scheduleFileBook.Title = scheduleTitle
            scheduleFileBook.PageNumber = 1
            If currentConv.Params.GenerateSubSectionBookmark = False Then
                bookmarktableOfContent.CreateBookmarks(scheduleFileBook)
            End If

            For Each aTitle As String In arrSectionNumero
                bookmarkDetaillForm = New Aspose.Pdf.Facades.Bookmark()
                bookmarkDetaillForm.Title = aTitle
                ' The item number is stripped of tags and compared with the item's plain title,
                ' which is appended when the two differ. For example, "3." and "Budget" give "3. -
                ' Budget".
                Dim strNewNumId As String = System.Text.RegularExpressions.Regex.Replace(bookmarkDetaillForm.Title, "<.*?>", String.Empty)

                If strNewNumId <> arrTitleLineItem(detailledFormLinkCounter) Then
                    bookmarkDetaillForm.Title += " - " + arrTitleLineItem(detailledFormLinkCounter)
                End If

                Dim pageNumberTestException As Integer = 0

                ' The start page comes from the number's position in arrSectionTitle. A page of 0
                ' marks extracted content with no body; with form extraction and no project
                ' resolution, it is replaced by the detailed form's page from GetPageDetailedForm.
                Dim pageIndex As Integer = arrSectionTitle.IndexOf(aTitle)
                If pageIndex <> -1 Then
                    bookmarkDetaillForm.PageNumber = arrayStartPage(pageIndex)

                    If bookmarkDetaillForm.PageNumber = 0 Then

                        If includeProjectResolution = False Then
                            If extractForm Then
                                pageNumberTestException = GetPageDetailedForm(listAttachements, pagesDetailedForm, aTitle)
                            End If
                        End If
                    End If

                End If

                If currentConv.Params.GenerateSubSectionBookmark Then
                    If pageNumberTestException <> 0 Then
                        bookmarkDetaillForm.PageNumber = pageNumberTestException
                    End If
                    scheduleFileBook.ChildItems.Add(bookmarkDetaillForm)
                Else

                    If pageNumberTestException <> 0 Then
                        bookmarkDetaillForm.PageNumber = pageNumberTestException
                    End If
                    scheduleFileBook = bookmarkDetaillForm
                    bookmarktableOfContent.CreateBookmarks(bookmarkDetaillForm)
                End If

                ' Each attachment of this item is matched to its stored bookmark by comparing its
                ' HTML-decoded, tag-free display name with the decoded bookmark title. The first
                ' match is either nested under the item or added at top level.
                For Each attach In listAttachements
                    If attach.ItemNumber = aTitle Then

                        For Each itemPdf In pagesDetailedForm
                            Dim decodedDisplayName As String = System.Web.HttpUtility.HtmlDecode(attach.DisplayFilename)
                            Dim plainDisplayName As String = System.Text.RegularExpressions.Regex.Replace(decodedDisplayName, "<.*?>", String.Empty)

                            Dim decodedBookmarkTitle As String = System.Web.HttpUtility.HtmlDecode(itemPdf.Title)
                            If plainDisplayName = decodedBookmarkTitle Then
                                If currentConv.Params.GenerateSubSectionBookmark Then
                                    bookmarkDetaillForm.ChildItems.Add(itemPdf)
                                    Exit For
                                Else
                                    scheduleFileBook = itemPdf
                                    bookmarktableOfContent.CreateBookmarks(scheduleFileBook)
                                    Exit For
                                End If
                            End If
                        Next

                    End If
                Next
                ' Kept in step with arrSectionNumero, so arrTitleLineItem gives the title of the
                ' same item.
                detailledFormLinkCounter += 1
            Next
            If currentConv.Params.GenerateSubSectionBookmark Then
                bookmarktableOfContent.CreateBookmarks(scheduleFileBook)
            End If
            ' The outline is saved back into the same open stream.
            bookmarktableOfContent.Save(tableOfContentStream)

            tableOfContentStream.Dispose()
            tableOfContentStream.Close()
            ' The concatenated inputs are deleted, including mergeOutputFile when it was used.
            ' Failures are ignored.
            For Each tmpFolder As String In tmpDiskPdfList2
                Try
                    If IO.File.Exists(tmpFolder) Then IO.File.Delete(tmpFolder)
                Catch ex As Exception

                End Try
            Next


            ' Page numbers are stamped starting from 1, with pageOf followed by the total page
            ' count. For example, 40 pages give pageOf & "40".
            If generatePageNumber Then

                Dim stampSection As New PdfFileStamp()
                Dim tableOfContent As New IO.FileStream(outputPdfPath, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                stampSection.BindPdf(tableOfContent)

                Dim pageCounter As Integer = New PdfFileInfo(tableOfContent).NumberOfPages
                Dim pageNumber As String = pageOf & pageCounter
                stampSection.StartingNumber = 1
                stampSection.AddPageNumber(New FormattedText(pageNumber, System.Drawing.Color.Black, System.Drawing.Color.Transparent, (Aspose.Pdf.Facades.FontStyle.Courier).ToString, Aspose.Pdf.Facades.EncodingType.Identity_h, False, 12), 0)
                stampSection.Save(tableOfContent)
                tableOfContent.Dispose()
                tableOfContent.Close()

            End If

            Return outputPdfPath

        Catch ex As Exception
            ' On failure the partial output is deleted and the original exception is rethrown
            ' unchanged.
            If IO.File.Exists(outputPdfPath) Then
                IO.File.Delete(outputPdfPath)
            End If
            Throw
        Finally
            ' Shared streams and scratch files are released whether the method returns or throws.
            ' Cleanup errors are swallowed, so they cannot replace the result or the original
            ' exception.
            Try
                If Not streamScheduleFile Is Nothing Then streamScheduleFile.Dispose()
                If Not saveAsStreamTemplate Is Nothing Then saveAsStreamTemplate.Dispose()
                If Not streamScheduleFileAtBeginning Is Nothing Then streamScheduleFileAtBeginning.Dispose()
                If IO.File.Exists(mergedDocxPath) Then IO.File.Delete(mergedDocxPath)
                If IO.File.Exists(mergeOutputFile) Then IO.File.Delete(mergeOutputFile)
                If IO.File.Exists(resoTemplateText) Then IO.File.Delete(resoTemplateText)

                For Each itemOfTmpDiskPdfList In tmpDiskPdfList
                    If IO.File.Exists(itemOfTmpDiskPdfList) Then IO.File.Delete(itemOfTmpDiskPdfList)
                Next

            Catch ex As Exception

            End Try

        End Try
    End Function

End Class
