' Wraps Aspose.Pdf, Aspose.Words and Aspose.Cells for several document jobs: converting PDFs to
' PDF/A and reading their metadata, inserting merge fields into Word files, building the final
' resolution document, and reading Excel sheets into DataTables. Most methods write their result
' to a new path from GetTemporaryFilePath and return that path, so the caller owns the file and
' must delete it. Some methods close the stream they are given, so callers must not reuse it.
' SaveResolutionTo is the central flow: it clones a template, inserts the resolution body and the
' schedule, binds every merge field, adds the comments before and after, then saves as Doc, Docx
' or PDF.
Imports System.Collections.ObjectModel
Imports GALMEZA.Weldarex.AlroTo.GED
Imports Aspose
Imports Aspose.Words
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text
Imports Aspose.Words.Tables
Imports Aspose.Words.Markup
Imports Aspose.Words.Fields
Imports Aspose.Words.MailMerging
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Partial Public Class ConversionWithAspose

#Region "PDF Management"

    ''' <summary>
    ''' Content is loaded from filePath, but when streamFichier is given, Title, Author, Subject,
    ''' Keywords and the dates are copied from the stream's document instead. The Finally block
    ''' always deletes filePath and closes the stream, on success and on failure. The caller
    ''' receives a temp path and must delete it.
    ''' </summary>
    Public Function ConvertPdfToPdfA(ByVal filePath As String, ByVal conversionType As String, Optional ByVal streamFichier As Stream = Nothing) As String
        Dim temporaryFileName_Convert As String = GetTemporaryFilePath()
        ' Only this path is returned; temporaryFileName_Convert only receives the conversion log
        ' and is deleted in Finally.
        Dim temporaryFileName_Fusion As String = GetTemporaryFilePath()
        Dim pdfDocument As New Aspose.Pdf.Document()

        Try
            If Not streamFichier Is Nothing Then
                Dim pdfTempDocument As Aspose.Pdf.Document = New Aspose.Pdf.Document(streamFichier)
                ' The stream is rewound after Aspose reads it, so its position is back at 0 when
                ' the metadata is read.
                streamFichier.Position = 0
                Dim docInfo As New Aspose.Pdf.DocumentInfo(pdfTempDocument)
                pdfDocument = New Aspose.Pdf.Document(filePath)

                pdfDocument.Info.Title = docInfo.Title
                pdfDocument.Info.Author = docInfo.Author
                pdfDocument.Info.Subject = docInfo.Subject
                pdfDocument.Info.Keywords = docInfo.Keywords

                ' If a stored date cannot be read or assigned, the current time is used so that
                ' the conversion can go on.
                Try
                    pdfDocument.Info.CreationDate = docInfo.CreationDate
                Catch ex As Exception
                    pdfDocument.Info.CreationDate = DateTime.Now
                End Try

                Try
                    pdfDocument.Info.ModDate = docInfo.ModDate
                Catch ex As Exception
                    pdfDocument.Info.ModDate = DateTime.Now
                End Try
            Else
                pdfDocument = New Aspose.Pdf.Document(filePath)
            End If

            ' An unrecognised conversionType, for example "3A", matches no case, so the document
            ' is saved unchanged as a plain PDF.
            Select Case conversionType
                Case "1A"
                    ' Convert changes pdfDocument in memory and writes its report to the first
                    ' path; ConvertErrorAction.Delete drops objects that break the target profile
                    ' instead of failing.
                    pdfDocument.Convert(temporaryFileName_Convert, Aspose.Pdf.PdfFormat.PDF_A_1A, Aspose.Pdf.ConvertErrorAction.Delete)
                Case "1B"
                    pdfDocument.Convert(temporaryFileName_Convert, Aspose.Pdf.PdfFormat.PDF_A_1B, Aspose.Pdf.ConvertErrorAction.Delete)
                Case "2A"
                    pdfDocument.Convert(temporaryFileName_Convert, Aspose.Pdf.PdfFormat.PDF_A_2A, Aspose.Pdf.ConvertErrorAction.Delete)
                Case "2B"
                    pdfDocument.Convert(temporaryFileName_Convert, Aspose.Pdf.PdfFormat.PDF_A_2B, Aspose.Pdf.ConvertErrorAction.Delete)
            End Select

            pdfDocument.Save(temporaryFileName_Fusion)
        Catch ex As Exception
            ' On failure a partly written output is removed before the exception is rethrown, so
            ' the caller never receives a path to a broken file.
            If System.IO.File.Exists(temporaryFileName_Fusion) Then
                System.IO.File.Delete(temporaryFileName_Fusion)
            End If
            Throw
        Finally
            If System.IO.File.Exists(filePath) Then
                System.IO.File.Delete(filePath)
            End If

            If (System.IO.File.Exists(temporaryFileName_Convert)) Then
                System.IO.File.Delete(temporaryFileName_Convert)
            End If

            If Not streamFichier Is Nothing Then
                streamFichier.Close()
            End If
        End Try
        Return temporaryFileName_Fusion
    End Function

#Region "Conversion PDF metadata to Collection"

    ''' <summary>
    ''' Returns name/value pairs for the metadata the PDF actually holds. A null stream gives an
    ''' empty list. A property is left out when its text is empty, so with only a Title set, the
    ''' list has one entry, "Title".
    ''' </summary>
    Public Function GetPdfMetadaInstances(ByVal streamFichier As Stream) As List(Of PdfProperty)
        Dim result As List(Of PdfProperty) = New List(Of PdfProperty)
        If Not streamFichier Is Nothing Then
            Dim pdfTempDocument As Aspose.Pdf.Document = New Aspose.Pdf.Document(streamFichier)
            ' The stream is rewound so the caller can read it again from the start.
            streamFichier.Position = 0
            Dim docInfo As New Aspose.Pdf.DocumentInfo(pdfTempDocument)

            If (Not String.IsNullOrEmpty(docInfo.Title)) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "Title"
                pdfProp.Value = docInfo.Title
                result.Add(pdfProp)
            End If

            If (Not String.IsNullOrEmpty(docInfo.Author)) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "Author"
                pdfProp.Value = docInfo.Author
                result.Add(pdfProp)
            End If

            If (Not String.IsNullOrEmpty(docInfo.Subject)) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "Subject"
                pdfProp.Value = docInfo.Subject
                result.Add(pdfProp)
            End If

            If (Not String.IsNullOrEmpty(docInfo.Keywords)) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "Keywords"
                pdfProp.Value = docInfo.Keywords
                result.Add(pdfProp)
            End If

            ' Dates are tested through their string form and stored with ToString, so their text
            ' follows the current culture.
            If (Not String.IsNullOrEmpty(CStr(docInfo.CreationDate))) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "CreationDate"
                pdfProp.Value = docInfo.CreationDate.ToString
                result.Add(pdfProp)
            End If

            If (Not String.IsNullOrEmpty(CStr(docInfo.ModDate))) Then
                Dim pdfProp As New PdfProperty()
                pdfProp.Name = "ModificationDate"
                pdfProp.Value = docInfo.ModDate.ToString
                result.Add(pdfProp)
            End If

        End If
        Return result
    End Function
#End Region

#End Region

#Region "FonctionalitiesForParams"

#Region "Binding Field"
    ''' <summary>
    ''' Adds merge fields for a single control at the start of the document and writes the file back
    ''' over filePath. The result is always the pair nomfichier, filePath, in that order.
    ''' </summary>
    Public Function bindField(ByVal filePath As String, ByVal nomfichier As String, ByVal dfc As DynamicFormControl) As List(Of String)

        Dim doc As Aspose.Words.Document = New Aspose.Words.Document(filePath)

        Dim documentBuilder As DocumentBuilder = New DocumentBuilder(doc)

        Dim docstream As FileStream = Nothing
        Dim strList As New List(Of String)

        ' A new DocumentBuilder starts at the document start, so the field goes before any
        ' existing content. The space keeps two inserted fields from touching.
        documentBuilder.InsertField("MERGEFIELD " & dfc.Code).Update()
        documentBuilder.Write(" ")
        ' Code2 gets its own field only when it is set and differs from Code, so no name is
        ' inserted twice.
        If String.IsNullOrEmpty(dfc.Code2) = False AndAlso dfc.Code2 <> dfc.Code Then
            documentBuilder.InsertField("MERGEFIELD " & dfc.Code2).Update()
            documentBuilder.Write(" ")
        End If

        ' FileMode.Create truncates the source file, so the original content is replaced by the
        ' saved document.
        docstream = New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite)
        ' The format comes from the name's extension: "report.docx" is saved as Docx, while
        ' "report.doc" or any other extension is saved as Doc.
        If GetExtension(nomfichier).ToLower.Contains("docx") Then
            doc.Save(docstream, SaveFormat.Docx)
        Else
            doc.Save(docstream, SaveFormat.Doc)
        End If

        strList.Add(nomfichier)
        strList.Add(filePath)
        docstream.Close()

        Return strList
    End Function

#End Region

#End Region

#Region "BindFields"

    ''' <summary>
    ''' Inserts one or two merge fields per control in list order and saves to a new temp file,
    ''' leaving the input stream open and unchanged. Returns nomFichier and the temp path.
    ''' </summary>
    Public Function BindFields(ByVal inputStream As Stream, ByVal nomFichier As String, ByRef ctrlList As SortableBindingList(Of DynamicFormControl)) As List(Of String)

        Dim doc As Aspose.Words.Document = New Aspose.Words.Document(inputStream)
        Dim documentBuilder As DocumentBuilder = New DocumentBuilder(doc)

        Dim temporaryFileName As String = GetTemporaryFilePath()
        Dim docstream As FileStream = Nothing
        Dim strList As New List(Of String)

        For Each ctrl As DynamicFormControl In ctrlList
            ' The builder's cursor moves past each insertion, so the fields appear in the same
            ' order as the list. For example, controls A and B with B.Code2 = C give A, B, C.
            documentBuilder.InsertField("MERGEFIELD " & ctrl.Code).Update()
            documentBuilder.Write(" ")
            If String.IsNullOrEmpty(ctrl.Code2) = False AndAlso ctrl.Code2 <> ctrl.Code Then
                documentBuilder.InsertField("MERGEFIELD " & ctrl.Code2).Update()
                documentBuilder.Write(" ")
            End If
        Next

        docstream = New FileStream(temporaryFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        If GetExtension(nomFichier).ToLower.Contains("docx") Then
            doc.Save(docstream, SaveFormat.Docx)
        Else
            doc.Save(docstream, SaveFormat.Doc)
        End If

        strList.Add(nomFichier)
        strList.Add(temporaryFileName)
        docstream.Close()

        Return strList

    End Function

    ''' <summary>
    ''' Same as the stream overload, except that the result overwrites filePath and that path is
    ''' returned in place of a temp path.
    ''' </summary>
    Public Function BindFields(ByVal filePath As String, ByVal nomFichier As String, ByRef ctrlList As SortableBindingList(Of DynamicFormControl)) As List(Of String)

        Dim doc As Aspose.Words.Document = New Aspose.Words.Document(filePath)
        Dim documentBuilder As DocumentBuilder = New DocumentBuilder(doc)

        Dim docstream As FileStream = Nothing
        Dim strList As New List(Of String)

        For Each ctrl As DynamicFormControl In ctrlList
            documentBuilder.InsertField("MERGEFIELD " & ctrl.Code).Update()
            documentBuilder.Write(" ")
            If String.IsNullOrEmpty(ctrl.Code2) = False AndAlso ctrl.Code2 <> ctrl.Code Then
                documentBuilder.InsertField("MERGEFIELD " & ctrl.Code2).Update()
                documentBuilder.Write(" ")
            End If
        Next

        docstream = New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite)
        If GetExtension(nomFichier).ToLower.Contains("docx") Then
            doc.Save(docstream, SaveFormat.Docx)
        Else
            doc.Save(docstream, SaveFormat.Doc)
        End If

        strList.Add(nomFichier)
        strList.Add(filePath)
        docstream.Close()

        Return strList

    End Function

    ''' <summary>
    ''' Re-saves the stream as Doc or Docx in a temp file without changing its content. The stream
    ''' is rewound first, so it can be passed in after it has been read.
    ''' </summary>
    Public Function EnregisterFichierTemp(ByVal inputStream As Stream, ByVal nomFichier As String) As List(Of String)

        inputStream.Position = 0
        Dim doc As Aspose.Words.Document = New Aspose.Words.Document(inputStream)

        Dim temporaryFileName As String = GetTemporaryFilePath()
        Dim docstream As FileStream = Nothing

        Dim strList As New List(Of String)

        docstream = New FileStream(temporaryFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        If GetExtension(nomFichier).ToLower.Contains("docx") Then
            doc.Save(docstream, SaveFormat.Docx)
        Else
            doc.Save(docstream, SaveFormat.Doc)
        End If

        strList.Add(nomFichier)
        strList.Add(temporaryFileName)
        docstream.Close()

        Return strList

    End Function

    ''' <summary>
    ''' Converts the stream to RTF in a temp file. Its path goes back through the ByRef filePath.
    ''' The returned stream is a new handle on that file that the caller must close before deleting
    ''' the file.
    ''' </summary>
    Public Function EnregisterFichierRtfTemp(ByVal inputStream As Stream, ByRef filePath As String) As Stream

        inputStream.Position = 0
        Dim doc As Aspose.Words.Document = New Aspose.Words.Document(inputStream)

        filePath = GetTemporaryFilePath()
        Dim docstream As FileStream = Nothing

        docstream = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        doc.Save(docstream, SaveFormat.Rtf)
        docstream.Close()

        Return New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite)
    End Function
#End Region

#Region "Save Resolution As Definitive"
    ''' <summary>
    ''' Builds the resolution file. If a template is given it is the base, and the resolution body
    ''' is placed at TexteReso0/TextReso0. Then the remaining fields are bound, the explicit values
    ''' merged, the schedule and comments inserted, and unused fields cleaned. Returns a temp path
    ''' in Docx, Doc or PDF format.
    ''' </summary>
    Public Function SaveResolutionTo(ByVal objStreamFichier As Stream, _
                                     ByVal fieldsToMergeList As List(Of String), _
                                     ByVal valuesToMergeList As List(Of String), _
                                     ByVal saveToPDF As Boolean, _
                                     ByVal resolutionNumber As String, _
                                     ByVal currentConv As Convention, _
                                     ByVal item As Council.CouncilSession_Item, _
                                     ByVal objTemplateStream As Stream, _
                                     ByVal objCouncilSession As CouncilSession, _
                                     ByVal objScheduleStream As Stream, _
                                     ByVal listMembersFields As List(Of String), _
                                     ByVal generateLastVersion As Boolean, _
                                     ByVal generateCustomReportOrMinutes As Boolean, _
                                     ByVal allMembersList As SortableBindingList(Of Councillor), _
                                     ByVal ResoFolderIdGD As Long, _
                                     ByVal printDate As String, _
                                     ByVal language As String, _
                                     ByVal UseRtfTitle As Boolean,
                                     ByVal extension As String) As String

        Dim docstream As FileStream = Nothing
        Dim temporaryFileName As String = Nothing
        Dim temporaryFileName2 As String = Nothing

        Dim params As Parametres = currentConv.Params
        Try
            temporaryFileName = GetTemporaryFilePath()

            docstream = New FileStream(temporaryFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)

            Dim doc As Aspose.Words.Document
            Dim doc2 As Aspose.Words.Document

            ' When a template is given, objStreamFichier is read only later, as the body to
            ' insert; without one, the resolution file itself is the base.
            If Not objTemplateStream Is Nothing Then
                doc = New Aspose.Words.Document(objTemplateStream)
            Else
                doc = New Aspose.Words.Document(objStreamFichier)
            End If

            Dim docBuilder As DocumentBuilder

            ' All edits go to the deep clone doc2; doc is kept only to list the template's field
            ' names.
            doc2 = CType(doc.Clone(True), Aspose.Words.Document)
            docBuilder = New DocumentBuilder(doc2)
            docBuilder.PageSetup.Orientation = Orientation.Portrait
            Dim docbuilder2 As DocumentBuilder = Nothing
            Dim preambuleContent As String = String.Empty

            'On recupère les champs à merger laissés à null
            'Ceux fusionnés explicitement ont déjà été créés valuer dans fieldsToMerge
            If fieldsToMergeList Is Nothing Then
                fieldsToMergeList = New List(Of String)() 'dans le cas où l'on aurait pas accès à la BDD
            End If
            ' Collects the distinct field names that no explicit value covers. For example,
            ' template fields A, B, A with fieldsToMergeList = {B} give otherFieldNames = {A}.
            Dim otherFieldNames As List(Of String) = New List(Of String)()
            For Each fieldName As String In doc.MailMerge.GetFieldNames()
                If otherFieldNames.IndexOf(fieldName) = -1 AndAlso fieldsToMergeList.IndexOf(fieldName) = -1 Then
                    otherFieldNames.Add(fieldName)
                End If
            Next

            docBuilder.MoveToDocumentStart()

            Dim recap As Boolean = False
            ' MoveToMergeField places the cursor at the field and removes it, so the body goes
            ' where the field was. The English name is tried only if the French one is absent.
            If docBuilder.MoveToMergeField("TexteReso0") Then
                recap = True
            ElseIf docBuilder.MoveToMergeField("TextReso0") Then
                recap = True
            End If

            If recap = True Then
                ' The body is inserted only with a template; without one, doc already is the
                ' resolution file.
                If Not objTemplateStream Is Nothing Then
                    Dim doc1 As Aspose.Words.Document
                    ' For the last version the body's headers and footers are stripped into
                    ' temporaryFileName2, which the Finally block deletes. The stream is rewound
                    ' after RemoveHeaderFooter has read it.
                    If generateLastVersion = True Then
                        temporaryFileName2 = RemoveHeaderFooter(objStreamFichier)
                        objStreamFichier.Position = 0
                        doc1 = New Aspose.Words.Document(temporaryFileName2)
                    Else
                        objStreamFichier.Position = 0
                        doc1 = New Aspose.Words.Document(objStreamFichier)
                    End If

                    'On recupère les champs à merger laissés à null
                    'Ceux fusionnés explicitement ont déjà été créés valuer dans fieldsToMerge
                    For Each fieldName As String In doc1.MailMerge.GetFieldNames()
                        ' The body's own merge fields join the list, so they are bound along with
                        ' the template's.
                        If otherFieldNames.IndexOf(fieldName) = -1 AndAlso fieldsToMergeList.IndexOf(fieldName) = -1 Then
                            otherFieldNames.Add(fieldName)
                        End If
                    Next

                    docbuilder2 = New DocumentBuilder(doc1)
                    docbuilder2.MoveToDocumentStart()

                    ' A blank first paragraph of the body is dropped so that the insertion does
                    ' not start with an empty line.
                    If Not docbuilder2.CurrentParagraph Is Nothing Then
                        preambuleContent = docbuilder2.CurrentParagraph.GetText()

                        If Not preambuleContent Is Nothing AndAlso preambuleContent.Trim = String.Empty Then
                            docbuilder2.CurrentParagraph.Remove()
                        End If
                    End If

                    ' The body's blocks are placed after the cursor's paragraph; that paragraph is
                    ' then removed if it is left empty once the field is gone.
                    InsertDocument(docBuilder.CurrentParagraph, doc1)

                    If Not docBuilder.CurrentParagraph.HasChildNodes Then
                        docBuilder.CurrentParagraph.Remove()
                    End If
                End If
            End If
            If valuesToMergeList Is Nothing Then
                valuesToMergeList = New List(Of String)() 'dans le cas où l'on aurait pas accès à la BDD
            End If
            ' The DAL session is disposed by the Using block once every field has been bound. Each
            ' field in otherFieldNames goes to the incremental or the non-incremental binder, and
            ' both receive the two lists that the loop below reads.
            Dim dalS As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance().OpenSession()

            Using dalS
                For Each fieldName As String In otherFieldNames
                    If IsIncrementalField(fieldName) Then
                        BindMyIncrementalField(fieldName, item, objCouncilSession, docBuilder, fieldsToMergeList, valuesToMergeList, 0, dalS, allMembersList, listMembersFields, params.ResolutionWording, params.ListMembersFormatResolution, ResoFolderIdGD, language, currentConv.Params)
                    Else
                        BindNotIncrementalField(fieldName, fieldsToMergeList, valuesToMergeList, objCouncilSession, allMembersList, params.ListMembersFormatResolution, listMembersFields, printDate, language, params)
                    End If
                Next 'otherFieldNames
            End Using

            docBuilder.MoveToDocumentStart()

            If Not fieldsToMergeList Is Nothing AndAlso fieldsToMergeList.Count > 0 Then

                For Each fieldName As String In fieldsToMergeList

                    ' The two lists are parallel, and a value is found through the first index of
                    ' its name. If a name appears twice, for example {X, X} with values {"1","2"},
                    ' both passes use "1".
                    Dim fieldValue As String = valuesToMergeList(fieldsToMergeList.IndexOf(fieldName))

                    'Replace value and bookmark when field contains image
                    If fieldName.Contains("_rtf") OrElse fieldName.Contains("_img") Then
                        Dim fields() As String = doc2.MailMerge.GetFieldNames()
                        BuildRtfAndImgHtml(fields, fieldName, fieldValue, docBuilder)
                    Else
                        If fieldName.Contains("_tbl") Then
                            Dim nodes = doc2.GetChildNodes(NodeType.Table, True)
                            BuildAndSendTableToWord(nodes, fieldName, fieldValue, doc2)
                        Else
                            If fieldName.Contains("PfApproverSignature") OrElse fieldName.Contains("CpSignatureApprobateur") Then
                                Dim docBuilder1 = New DocumentBuilder(doc2)
                                If docBuilder1.MoveToMergeField(fieldName) Then
                                    ' The signature is HTML-decoded and inserted where the field
                                    ' stood; False makes the HTML keep its own formatting instead
                                    ' of the builder's.
                                    fieldValue = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(fieldValue)
                                    docBuilder1.InsertHtml(fieldValue, False)
                                End If
                            Else
                                ' Title fields are matched without regard to case, by their French
                                ' or English name for session, schedule and schedule section.
                                If fieldName.ToLower.Contains("titredansseance") OrElse fieldName.ToLower.Contains("titleincouncilsession") _
                                     OrElse fieldName.ToLower.Contains("titredansordredujour") OrElse fieldName.ToLower.Contains("titleinschedule") _
                                     OrElse fieldName.ToLower.Contains("titresectionordredujour") OrElse fieldName.ToLower.Contains("titlesectionschedule") Then
                                    If UseRtfTitle Then
                                        Dim docBuilder1 = New DocumentBuilder(doc2)
                                        If docBuilder1.MoveToMergeField(fieldName) Then
                                            fieldValue = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(fieldValue)
                                            docBuilder1.InsertHtml(fieldValue, False)
                                        End If
                                    Else
                                        fieldValue = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(fieldValue)
                                        ' Without RTF titles, tags are stripped after decoding:
                                        ' "<b>Budget</b> 2024" becomes "Budget 2024", merged as
                                        ' plain text.
                                        fieldValue = Regex.Replace(fieldValue, "<[^>]*>", String.Empty)
                                        doc2.MailMerge.Execute({fieldName}, New Object() {fieldValue})
                                    End If

                                ElseIf fieldName.Contains("SignatureAuto") Then
                                    Dim docBuilder1 As DocumentBuilder = New DocumentBuilder(doc2)
                                    docBuilder1.MoveToDocumentEnd()
                                    ' The automatic signature is added at the end of the document,
                                    ' not at a field, using the builder's formatting, and its
                                    ' value is not decoded.
                                    docBuilder1.InsertHtml(fieldValue, True)
                                Else
                                    doc2.MailMerge.Execute({fieldName}, New Object() {fieldValue})
                                End If
                            End If
                        End If
                    End If

                Next
            End If

            docBuilder.MoveToDocumentStart()
            Dim scheduleReso As Boolean = False

            ' As with the body, the first schedule field found is removed, and the schedule
            ' document is inserted at that spot.
            If docBuilder.MoveToMergeField("OrdreDuJour") Then
                scheduleReso = True
            ElseIf docBuilder.MoveToMergeField("Schedule") Then
                scheduleReso = True
            End If

            If scheduleReso = True Then
                If Not objScheduleStream Is Nothing AndAlso Not objScheduleStream Is Nothing Then
                    Dim doc1 As New Aspose.Words.Document(objScheduleStream)
                    docbuilder2 = New DocumentBuilder(doc1)
                    docbuilder2.MoveToDocumentStart()

                    ' A blank leading paragraph of the schedule is removed before insertion for
                    ' the same reason as for the body.
                    If Not docbuilder2.CurrentParagraph Is Nothing Then
                        preambuleContent = docbuilder2.CurrentParagraph.GetText()

                        If Not preambuleContent Is Nothing AndAlso preambuleContent.Trim = String.Empty Then
                            docbuilder2.CurrentParagraph.Remove()
                        End If
                    End If

                    InsertDocument(docBuilder.CurrentParagraph, doc1)

                    If Not docBuilder.CurrentParagraph.HasChildNodes Then
                        docBuilder.CurrentParagraph.Remove()
                    End If
                End If
            End If

            Dim commentBefore As String = String.Empty
            ' The first-language comment is used only when language equals CSP_Language_1; any
            ' other value selects the second-language comment.
            If language = params.CSP_Language_1 Then
                commentBefore = item.CommentBefore
            Else
                commentBefore = item.CommentBefore2
            End If

            ' Searching removes the field even when the comment is empty; in that case the
            ' condition fails, the English name is still searched, and no text is inserted.
            If docBuilder.MoveToMergeField("CommentaireAvantReso0") AndAlso Not String.IsNullOrEmpty(commentBefore) Then
                InsertCommentInTemplate(commentBefore, docBuilder)
            ElseIf docBuilder.MoveToMergeField("CommentBeforeReso0") AndAlso Not String.IsNullOrEmpty(commentBefore) Then
                InsertCommentInTemplate(commentBefore, docBuilder)
            End If

            Dim commentAfter As String = String.Empty
            If language = params.CSP_Language_1 Then
                commentAfter = item.CommentAfter
            Else
                commentAfter = item.CommentAfter2
            End If

            If docBuilder.MoveToMergeField("CommentaireApresReso0") AndAlso Not String.IsNullOrEmpty(commentAfter) Then
                InsertCommentInTemplate(commentAfter, docBuilder)
            ElseIf docBuilder.MoveToMergeField("CommentAfterReso0") AndAlso Not String.IsNullOrEmpty(commentAfter) Then
                InsertCommentInTemplate(commentAfter, docBuilder)
            End If

            ' Executing with empty arrays under RemoveUnusedFields removes the fields left in the
            ' document. Custom reports and minutes skip this so that their fields stay for a later
            ' merge.
            If Not generateCustomReportOrMinutes Then
                doc2.MailMerge.CleanupOptions = MailMergeCleanupOptions.RemoveUnusedFields
                fieldsToMergeList = New List(Of String)()
                valuesToMergeList = New List(Of String)()
                doc2.MailMerge.Execute(fieldsToMergeList.ToArray(), valuesToMergeList.ToArray())
            End If

            Dim tmpSaveFormat As SaveFormat
            If extension.ToLower.Contains("docx") Then
                tmpSaveFormat = SaveFormat.Docx
            Else
                tmpSaveFormat = SaveFormat.Doc
            End If

            ' PDF output overrides the Doc/Docx choice made from extension.
            If saveToPDF Then
                tmpSaveFormat = SaveFormat.Pdf
            End If
            doc2.Save(docstream, tmpSaveFormat)
            docstream.Close()

            Return temporaryFileName
        Catch ex As Exception
            Throw
        Finally
            ' The input stream is closed in every case, so the caller cannot reuse it. The body
            ' temp file is removed; File.Exists returns False for a Nothing path.
            objStreamFichier.Close()
            docstream.Close()
            If File.Exists(temporaryFileName2) Then
                File.Delete(temporaryFileName2)
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' sectionToRemove is 1-based, and the section at that position is removed, not kept. For
    ''' example, 2 on a three-section document leaves sections 1 and 3. A single-section document,
    ''' or an out-of-range number, is saved unchanged. The output is always Docx.
    ''' </summary>
    Public Function ExtractSectionFromDocumentWord(ByVal streamFichier As Stream, ByVal sectionToRemove As Integer) As String
        Dim doc As New Aspose.Words.Document(streamFichier)
        Dim temporaryFileName As String = GetTemporaryFilePath()

        Dim docStream As FileStream = Nothing

        ' Converts to the 0-based index that the counter i is compared with.
        sectionToRemove = sectionToRemove - 1

        Dim i As Integer

        If doc.Sections.Count > 1 Then
            For Each sect As Aspose.Words.Section In doc.Sections
                If i = sectionToRemove Then
                    sect.Remove()
                    Exit For
                End If

                i += 1
            Next
        End If

        docStream = New FileStream(temporaryFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        doc.Save(docStream, SaveFormat.Docx)

        docStream.Close()
        Return temporaryFileName
    End Function

    ''' <summary>
    ''' Clears headers and footers in every section and saves a Docx copy to a temp path, leaving
    ''' the stream open. The caller must delete the file.
    ''' </summary>
    Public Function RemoveHeaderFooter(ByVal streamFichier As Stream) As String
        Dim doc As New Aspose.Words.Document(streamFichier)
        Dim temporaryFileName As String = GetTemporaryFilePath()

        Dim docStream As FileStream = Nothing

        For Each sect As Aspose.Words.Section In doc.Sections
            Dim sectionIndex As Integer = doc.Sections.IndexOf(sect)
            sect.ClearHeadersFooters()
        Next

        docStream = New FileStream(temporaryFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        doc.Save(docStream, SaveFormat.Docx)

        docStream.Close()
        Return temporaryFileName
    End Function

#Region "GET DataTable from Excel"

    ''' <summary>
    ''' Exports the 1-based worksheet from row 0 to MaxRow, taking nbrColumns columns from column A.
    ''' With MaxRow 9 and nbrColumns 3, the result is 10 rows by 3 columns, and the header row stays
    ''' as data. The stream is closed and disposed.
    ''' </summary>
    Public Function GetDataFromExcelFile(ByVal fstream As Stream, ByVal workSheetNumber As Integer, ByVal nbrColumns As Integer) As DataTable
        fstream.Position = 0

        Dim workbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(fstream)

        'Récupération du worksheet
        Dim idx As Integer
        Try
            ' workSheetNumber is 1-based; 1 selects Worksheets(0).
            idx = workSheetNumber - 1
        Catch ex As Exception
        End Try

        Dim worksheet As Aspose.Cells.Worksheet = workbook.Worksheets(idx)

        Dim sheetTable As New DataTable

        sheetTable = worksheet.Cells.ExportDataTable(0, 0, worksheet.Cells.MaxRow + 1, nbrColumns)

        fstream.Close()
        fstream.Dispose()

        Return sheetTable
    End Function

    ''' <summary>
    ''' Like GetDataFromExcelFile, but the width runs up to the last column holding data, and the
    ''' first row gives the DataTable column names. For example, data in A1:D5 gives 4 columns and 4
    ''' rows.
    ''' </summary>
    Public Function GetDataFromExcelFileForObjectCreation(ByVal fstream As Stream, ByVal workSheetNumber As Integer) As DataTable
        fstream.Position = 0

        Dim workbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(fstream)

        'Récupération du worksheet
        Dim idx As Integer
        Try
            idx = workSheetNumber - 1
        Catch ex As Exception
        End Try

        Dim worksheet As Aspose.Cells.Worksheet = workbook.Worksheets(idx)

        Dim sheetTable As New DataTable

        sheetTable = worksheet.Cells.ExportDataTable(0, 0, worksheet.Cells.MaxRow + 1, worksheet.Cells.MaxDataColumn + 1, True)

        fstream.Close()
        fstream.Dispose()

        Return sheetTable
    End Function

    ''' <summary>
    ''' Copies the body blocks of srcDoc, section by section, into the story that holds
    ''' insertAfterNode, placing them directly after it. The styles of the destination document are
    ''' applied.
    ''' </summary>
    Private Shared Sub InsertDocument(ByVal insertAfterNode As Node, ByVal srcDoc As Aspose.Words.Document)
        ' Make sure that the node is either a paragraph or table.
        If insertAfterNode.NodeType <> NodeType.Paragraph And insertAfterNode.NodeType <> NodeType.Table Then
            Throw New ArgumentException("The destination node should be either a paragraph Or table.")
        End If

        ' We will be inserting into the parent of the destination paragraph.
        Dim dstStory As CompositeNode = insertAfterNode.ParentNode

        ' This object will be translating our nodes by importing into the destination document.
        Dim importer As New NodeImporter(srcDoc, insertAfterNode.Document, ImportFormatMode.UseDestinationStyles)

        srcDoc.AutomaticallyUpdateSyles = False
        ' Loop through all sections in the source document.
        For Each srcSection As Aspose.Words.Section In srcDoc.Sections
            ' Loop through all block level nodes (paragraphs and tables) in the body of the section.
            For Each srcNode As Node In srcSection.Body
                ' Let's skip the node if it is a last empty paragraph in a section.pas d'import des fichiers vides
                If srcNode.NodeType = NodeType.Paragraph Then
                    Dim para As Paragraph = CType(srcNode, Paragraph)
                    ' Only an empty final paragraph is skipped, so a section's blank closing
                    ' paragraph does not add a line.
                    If para.IsEndOfSection AndAlso Not para.HasChildNodes Then
                        Continue For
                    End If
                ElseIf srcNode.NodeType = NodeType.Table Then
                    If Not CType(srcNode, Table).HasChildNodes Then
                        Continue For
                    End If
                End If

                ' This creates a clone of the node, suitable for insertion into the destination document.
                Dim newNode As Node = importer.ImportNode(srcNode, True)

                ' Insert new node after the reference node.
                dstStory.InsertAfter(newNode, insertAfterNode)
                ' The anchor advances to each inserted node so that the order of the blocks is
                ' kept: source blocks P1, T1, P2 end up as anchor, P1, T1, P2.
                insertAfterNode = newNode
            Next
        Next
    End Sub

#End Region


End Class
