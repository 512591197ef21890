' Part of ConversionWithAspose that fills Word templates with merge data and converts documents
' using Aspose.Words and Aspose.Pdf. PreviewWord and PreviewWordViewer follow the same steps: load
' the template, optionally splice a schedule document in at the OrdreDuJour or Schedule merge
' field, then send each field to one handler chosen by its name. The handlers are rich text or
' image insertion, table expansion, HTML insertion, or a plain mail merge. Table expansion runs
' BuildAndSendTableToWord, which turns a JSON value into HTML with BuildHtmlFromJsonString and
' then into a DataTable before cloning Word rows. PreviewWord streams the result to the HTTP
' response and ends it, while PreviewWordViewer saves PDF or RTF to a temporary file and returns
' its path. The remaining functions convert Word to PDF, PDF to TIFF, and test whether a PDF's
' first page yields text.
#Region "Imports"

Imports Aspose.Email
Imports Aspose.Words
Imports Aspose.Words.Saving
Imports Aspose.Words.Tables
Imports Aspose.Words.Properties

Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Soft
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.NumberAndTranslation.Core

#End Region

Partial Public Class ConversionWithAspose

#Region "Constantes"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the text after the last dot, lower-cased, for example "report.Final.DOCX" gives
    ''' "docx". A null or empty name, a name with no dot, or a name ending in a dot gives "".
    ''' </summary>
    Private Function GetExtension(ByVal fileName As String) As String
        Dim extension As String = ""
        If Not String.IsNullOrEmpty(fileName) AndAlso fileName.Contains(".") Then
            extension = fileName.Substring(fileName.LastIndexOf(".") + 1, fileName.Length - (fileName.LastIndexOf(".") + 1))
        End If
        Return extension.ToLower()
    End Function

    ''' <summary>
    ''' Deletes each listed path that exists and skips missing ones. A deletion that throws stops
    ''' the loop, so later files in the list stay on disk.
    ''' </summary>
    Public Sub RemoveFileFromTemp(ByVal TmpFileList As List(Of String))

        For Each tmpFilePath As String In TmpFileList
            Dim oFile As New FileInfo(tmpFilePath)
            If oFile.Exists Then
                oFile.Delete()
            End If
        Next

    End Sub


    ''' <summary>
    ''' Rewrites the Word file at filePath in place and adds a footer table reading PAGE, pageOf,
    ''' NUMPAGES. For example, with pageOf " of " the footer shows "3 of 10". Any exception is
    ''' caught and not reported, and the file is only changed when the final Save succeeds.
    ''' </summary>
    Private Sub AddNumberPage(ByRef filePath As String, ByVal pageOf As String)
        If File.Exists(filePath) Then
            Try
                Dim doc As New Aspose.Words.Document(filePath)
                Dim build As New DocumentBuilder(doc)

                'move into the footer
                Dim sectionSetup As Aspose.Words.PageSetup = build.CurrentSection.PageSetup

                ' The page setup was taken from the builder's current section before moving, so
                ' numbering restarts at 1 in that section.
                build.MoveToHeaderFooter(HeaderFooterType.FooterPrimary)
                sectionSetup.RestartPageNumbering = True
                sectionSetup.PageStartingNumber = 1
                ' Ends the current footer paragraph so the table is placed after any existing
                ' footer content.
                build.Writeln(String.Empty)
                build.StartTable()
                build.CellFormat.ClearFormatting()
                build.InsertCell()
                build.CellFormat.PreferredWidth = Aspose.Words.Tables.PreferredWidth.FromPercent(100)
                build.Font.Name = "Arial"
                build.Font.Size = 12
                ' The PAGE field, the caller's separator text and the NUMPAGES field share one
                ' cell, so they render on a single line.
                build.InsertField("PAGE", "")
                build.Write(pageOf)
                build.InsertField("NUMPAGES", "")
                build.CellFormat.Borders.Shadow = False

                build.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Right
                build.EndRow()
                build.EndTable()

                ' Paper size and orientation apply to the section the builder is in at this point,
                ' not to every section.
                build.PageSetup.PaperSize = PaperSize.Legal
                build.PageSetup.Orientation = Orientation.Portrait
                doc.Save(filePath, SaveFormat.Docx)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds an HTML table: a header row from headerTbl, then one row per object in a JSON array
    ''' of string-to-string objects. A JSON value equal to EMPTY_VALUE produces a single blank data
    ''' row instead. The header names must already be lower-case, because keys are lower-cased
    ''' before comparison.
    ''' </summary>
    Private Function BuildHtmlFromJsonString(ByVal jsonString As String, ByVal headerTbl As List(Of String)) As String
        Dim html As String = "<table><tbody>"
        html &= "<tr>"

        For Each header As String In headerTbl
            html &= "<th>" & header & "</th>"
        Next
        html &= "</tr>"
        If (jsonString = EMPTY_VALUE) Then
            html &= "<tr><td> </td></tr>"
        Else

            Dim serialiser = New JavaScriptSerializer()
            Dim jsonList = serialiser.Deserialize(Of List(Of Dictionary(Of String, String)))(jsonString)
            Dim firstRow As Dictionary(Of String, String) = jsonList.First()



            ' Cells are placed by walking a header cursor i forward. Each key emits empty cells
            ' for the headers it skips, then its value. For headers [a,b,c], the row {a:1,c:3}
            ' gives 1, empty, 3. The row {c:3,a:1} gives empty, empty, 3 and then nothing for a,
            ' because the cursor has already passed it. Trailing headers with no key are not
            ' padded.
            For Each jsonRow As Dictionary(Of String, String) In jsonList
                Dim i As Integer = 0
                html &= "<tr>"

                For Each jsonCell As KeyValuePair(Of String, String) In jsonRow
                    Dim cellKey As String = jsonCell.Key.ToLower()
                    ' Keys are compared with both straight and curly apostrophes, so "nom de
                    ' l’élu" matches a header typed with either form.
                    Dim keyWithStraightApos As String = cellKey.Replace("’", "'")
                    Dim keyWithCurlyApos As String = cellKey.Replace("'", "’")
                    ' A key that matches no header is a configuration error and aborts the whole
                    ' table with InvalidArrayConfigException.
                    If (headerTbl.Contains(cellKey) Or headerTbl.Contains(keyWithCurlyApos) Or headerTbl.Contains(keyWithStraightApos)) Then
#Region "Build Td"
                        While (i < headerTbl.Count)
                            If (cellKey = headerTbl(i) OrElse keyWithCurlyApos = headerTbl(i) OrElse keyWithStraightApos = headerTbl(i)) Then
                                html &= "<td>" & jsonCell.Value & "</td>"
                                ' The cursor moves past the matched header before leaving the
                                ' loop, so the next key starts searching at the following column.
                                i += 1
                                Exit While
                            Else
                                html &= "<td></td>"
                            End If
                            i += 1
                        End While
#End Region
                    Else
                        Throw New InvalidArrayConfigException(DALException.GetErrorMessage("InvalidArrayConfigException"))
                    End If
                Next

                html &= "</tr>"
            Next
        End If
        html &= "</tbody></table>"
        Return html
    End Function
    ''' <summary>
    ''' Finds every template table whose second row's first cell contains "&lt;fieldname&gt;"
    ''' (case-insensitive) and expands it from the JSON in valeur. Row 0 supplies the column headers
    ''' and row 1 is the model row. Each data row with real content becomes a clone placed at the
    ''' end, and the model row is then removed. valeur is ByRef and is overwritten with the
    ''' generated HTML.
    ''' </summary>
    Private Sub BuildAndSendTableToWord(ByRef tableNodes As NodeCollection, ByRef fieldToMerge As String, ByRef valeur As String, ByRef doc As Document)
        For Each wordTable As Table In tableNodes
            ' Tables with fewer than two rows cannot hold a header plus a model row, so they are
            ' skipped.
            If wordTable.Rows IsNot Nothing AndAlso wordTable.Rows.Count > 1 Then
                Dim firstCell As Aspose.Words.Tables.Cell = wordTable.Rows(1).FirstCell
                ' Cell.GetText ends with the end-of-cell character ChrW(7), which is stripped
                ' before matching.
                Dim firstElementIntable As String = firstCell.GetText().ToLower().Replace(ChrW(7), String.Empty)
                Dim firstElementFieldToMerge As String = "<" & fieldToMerge.ToLower() & ">"
                If (firstElementIntable.Contains(firstElementFieldToMerge)) Then

                    ' Rows are deleted from the end down to index 2, so the remaining indexes stay
                    ' valid and only the header and model rows survive.
                    For rowIndex As Integer = wordTable.Rows.Count - 1 To 2 Step -1
                        wordTable.Rows.Remove(wordTable.Rows(rowIndex))
                    Next

                    Dim headerNames As New List(Of String)

                    ' Header texts are lower-cased to match the lower-cased JSON keys in
                    ' BuildHtmlFromJsonString.
                    For Each headerCell As Aspose.Words.Tables.Cell In wordTable.Rows(0)
                        Dim cellValue As String = headerCell.GetText().Replace(ChrW(7), String.Empty)
                        headerNames.Add(cellValue.ToLower())
                    Next
                    valeur = BuildHtmlFromJsonString(valeur, headerNames)
                    Dim convertedData As DataTable = ConvertHTMLTablesToDataSet(valeur)
                    ' The font is captured once, from the first appended row, and reused for every
                    ' later row and cell.
                    Dim templateFont As Aspose.Words.Font = Nothing

                    For Each currentRow As DataRow In convertedData.Rows
                        Dim builder As New StringBuilder()
                        Dim valuesToAdd As New List(Of String)

                        ' allCellsEmpty becomes False once a cell has non-empty text without "<br />".
                        ' Only such rows are appended, so rows whose cells are all empty or line
                        ' breaks are skipped.
                        Dim allCellsEmpty As Boolean = True

                        Dim index As Integer = 0
                        While index < currentRow.ItemArray.Count()
                            If (currentRow.Item(index) Is GetType(DBNull)) Then
                                index += 1
                            Else
                                Dim currentItem As String = currentRow.Item(index).ToString()
                                If (Not String.IsNullOrEmpty(currentItem)) Then
                                    ' A cell holding "<br />" is written as empty and does not
                                    ' count as content.
                                    If (currentItem.Contains("<br />")) Then
                                        valuesToAdd.Add(String.Empty)
                                    Else
                                        valuesToAdd.Add(currentRow.Item(index).ToString())
                                        allCellsEmpty = False
                                    End If
                                Else
                                    valuesToAdd.Add(currentRow.Item(index).ToString())
                                End If

                                index += 1
                            End If

                        End While


                        If (valuesToAdd.Count > 0 AndAlso Not allCellsEmpty) Then
                            ' The first clone copies the model row. Later clones copy the
                            ' previously appended row, because LastRow changes after each
                            ' AppendChild.
                            Dim newRow As Row = wordTable.LastRow.Clone(True)
                            Dim cellIndex As Integer = 0
                            For Each tableCell As Aspose.Words.Tables.Cell In newRow.Cells
                                ' The captured font is that of the first run containing the field
                                ' name in the first cell. If no run contains it, the font of the
                                ' last run is used.
                                If (templateFont Is Nothing) Then
                                    For Each currentRun As Run In tableCell.FirstParagraph.Runs
                                        templateFont = currentRun.Font
                                        If (currentRun.Text.ToLower().Contains(fieldToMerge.ToLower())) Then
                                            templateFont.Name = currentRun.Font.Name
                                            templateFont.Size = currentRun.Font.Size
                                            templateFont.Bold = currentRun.Font.Bold
                                            templateFont.Italic = currentRun.Font.Italic
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' When a paragraph has a named style, the font is written into
                                ' that document style. Every paragraph using the style anywhere in
                                ' the document changes too. Otherwise the font is set on each run
                                ' directly.
                                For Each para As Paragraph In tableCell.Paragraphs
                                    Dim currentStyle As String = para.ParagraphFormat.Style.Name
                                    If (Not String.IsNullOrEmpty(currentStyle) AndAlso templateFont IsNot Nothing) Then
                                        Dim newStyle = doc.Styles(currentStyle)
                                        newStyle.Font.Name = templateFont.Name
                                        newStyle.Font.Size = templateFont.Size
                                        newStyle.Font.Bold = templateFont.Bold
                                        newStyle.Font.Italic = templateFont.Italic
                                    Else
                                        For Each paraRun As Run In para.Runs
                                            paraRun.Font.Name = templateFont.Name
                                            paraRun.Font.Size = templateFont.Size
                                            paraRun.Font.Bold = templateFont.Bold
                                            paraRun.Font.Italic = templateFont.Italic
                                        Next
                                    End If

                                Next
                                ' The first paragraph's runs are replaced by one plain run holding
                                ' the value. The value list must therefore have at least as many
                                ' entries as the Word row has cells.
                                tableCell.FirstParagraph.Runs.Clear()
                                tableCell.FirstParagraph.AppendChild(New Run(doc, valuesToAdd(cellIndex)))
                                cellIndex += 1
                            Next

                            wordTable.AppendChild(newRow)
                        End If
                    Next

                    ' Removes the model row, leaving the header followed only by the appended
                    ' rows. If no row had content, only the header remains.
                    If Not wordTable.Rows(1).IsFirstRow Then wordTable.Rows.RemoveAt(1)
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Fills the template in streamFichier, saves it to a temporary file and sends it as an
    ''' attachment on the HTTP response, which is then ended. The input stream is closed and the
    ''' temporary file deleted on every exit path of the Try. With idFichier above 0, the saved file
    ''' is passed through InsertDocumentProperty before it is sent.
    ''' </summary>
    Public Sub PreviewWord(ByVal streamFichier As Stream, ByVal filename As String, ByVal fieldsToMergeList As List(Of String), ByVal valuesToMergeList As List(Of String), ByVal context As HttpContext, ByVal idFichier As Long, Optional ByVal byPreviewWordWithMergeField As Boolean = False, Optional byOpenForm As Boolean = False, Optional ByVal councilIdFolder As Long = 0, Optional ByVal idConvention As Long = 0, Optional ByRef objSession As DALSession = Nothing, Optional language As String = "")


        Dim fileOutput As FileStream = Nothing
        Dim filePath As String = Nothing
        Dim fileStreamDocument As Stream = Nothing
        Dim response As HttpResponse = context.Response
        Try

            filePath = Me.GetTemporaryFilePath
            fileOutput = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

            Dim doc As New Aspose.Words.Document(streamFichier)
            Dim build As New DocumentBuilder(doc)

            ' The schedule is spliced in only for a council folder and only where the template has
            ' the merge field. MoveToMergeField places the builder just after the field and
            ' removes it. Schedule is tried only when OrdreDuJour is absent.
            If councilIdFolder > 0 Then
                If build.MoveToMergeField("OrdreDuJour") OrElse build.MoveToMergeField("Schedule") Then
                    Dim fileScheduleStream As Stream = GetScheduleFile(councilIdFolder, idConvention, objSession, language)
                    If fileScheduleStream IsNot Nothing AndAlso fileScheduleStream IsNot Nothing Then
                        Dim docSchedule As New Aspose.Words.Document(fileScheduleStream)
                        Dim builderSch As DocumentBuilder = New DocumentBuilder(docSchedule)
                        ' A blank first paragraph in the schedule is dropped, so the inserted
                        ' content does not start with an empty line.
                        builderSch.MoveToDocumentStart()
                        If (builderSch.CurrentParagraph IsNot Nothing) Then
                            Dim textCurrentParagraph As String = builderSch.CurrentParagraph.GetText()
                            If (textCurrentParagraph IsNot Nothing AndAlso textCurrentParagraph.Trim = String.Empty) Then
                                builderSch.CurrentParagraph.Remove()
                            End If
                        End If

                        InsertDocument(build.CurrentParagraph, docSchedule)
                        ' The paragraph that held the merge field is removed if nothing is left in
                        ' it.
                        If (Not build.CurrentParagraph.HasChildNodes) Then
                            build.CurrentParagraph.Remove()
                        End If

                    End If

                End If
            End If
            ' Each field's value is found by the field's position in fieldsToMergeList, so the two
            ' lists must be aligned. A name listed twice always takes its first value. The order
            ' of the checks below matters: a name such as "x_tbl_img" goes to the rich text and
            ' image handler.
            If fieldsToMergeList IsNot Nothing AndAlso fieldsToMergeList.Count > 0 Then
                For Each fieldToMerge As String In fieldsToMergeList
                    Dim valeur As String = valuesToMergeList.Item(fieldsToMergeList.IndexOf(fieldToMerge))
                    ' The rich text and image handler receives the current merge field names,
                    ' which are re-read for each field because earlier steps may have consumed
                    ' some.
                    If (fieldToMerge.Contains("_rtf") OrElse fieldToMerge.Contains("_img")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        Dim fieldNames = doc.MailMerge.GetFieldNames()
                        BuildRtfAndImgHtml(fieldNames, fieldToMerge, valeur, tmpBuilder)
                    ElseIf (fieldToMerge.Contains("_tbl")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        Dim tableNodes As NodeCollection = doc.GetChildNodes(NodeType.Table, True)
                        ' Tables are collected from the whole document (deep search) each time,
                        ' because earlier fields may have added or changed tables.
                        BuildAndSendTableToWord(tableNodes, fieldToMerge, valeur, doc)
                    ElseIf (fieldToMerge.Contains("PfApproverSignature") OrElse fieldToMerge.Contains("CpSignatureApprobateur") OrElse fieldToMerge.ToLower().Contains("titredansseance") OrElse fieldToMerge.ToLower().Contains("titleincouncilsession") OrElse fieldToMerge.ToLower().Contains("titredansordredujour") OrElse fieldToMerge.ToLower().Contains("titleinschedule")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        If (tmpBuilder.MoveToMergeField(fieldToMerge)) Then
                            ' HTML replaces the merge field using its own formatting, because
                            ' useBuilderFormatting is False.
                            tmpBuilder.InsertHtml(valeur, False)
                        End If
                    ElseIf fieldToMerge.Contains("SignatureAuto") Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        tmpBuilder.MoveToDocumentEnd()
                        ' The automatic signature is always appended at the end of the document
                        ' using the builder's formatting, whether or not the template has a
                        ' matching field.
                        tmpBuilder.InsertHtml(valeur, True)
                    Else
                        ' Merges one field at a time, so each value is matched only to the field
                        ' with that name.
                        doc.MailMerge.Execute(New String() {fieldToMerge}, New Object() {valeur})
                    End If
                Next
            End If

            ' A new file that is not a merge-field preview must not carry the template's IdAlroto
            ' and FileNameAlroto properties.
            If idFichier = 0 AndAlso Not byPreviewWordWithMergeField Then
                Dim customProperties As Aspose.Words.Properties.CustomDocumentProperties = doc.CustomDocumentProperties
                If (customProperties("IdAlroto") IsNot Nothing) Then
                    customProperties.Remove("IdAlroto")
                End If

                If (customProperties("FileNameAlroto") IsNot Nothing) Then
                    customProperties.Remove("FileNameAlroto")
                End If
            End If

            ' IdDynamicForm is added when absent and replaced when its numeric value differs from
            ' idFichier. For example, a stored 12 with idFichier 15 becomes 15.
            If byOpenForm AndAlso idFichier > 0 Then
                Dim customProperties As Aspose.Words.Properties.CustomDocumentProperties = doc.CustomDocumentProperties
                If (customProperties("IdDynamicForm") Is Nothing) Then
                    customProperties.Add("IdDynamicForm", idFichier)
                ElseIf customProperties("IdDynamicForm").ToDouble() <> idFichier Then
                    customProperties.Remove("IdDynamicForm")
                    customProperties.Add("IdDynamicForm", idFichier)
                End If
            End If

            ' The format is chosen from the file name: "a.docx" is saved as DOCX, while "a.doc" or
            ' no name is saved as binary DOC.
            If filename IsNot Nothing AndAlso filename.ToUpper.Contains(".DOCX") Then
                doc.Save(fileOutput, SaveFormat.Docx)
            Else
                doc.Save(fileOutput, SaveFormat.Doc)
            End If
            ' The output is closed before it is reopened for reading. With no name supplied, the
            ' temporary file's full path becomes the download name.
            fileOutput.Close()

            If [String].IsNullOrEmpty(filename) Then
                filename = fileOutput.Name
            End If

            If idFichier > 0 Then
                fileStreamDocument = InsertDocumentProperty(Nothing, filename, idFichier, filePath, Nothing)
            Else
                fileStreamDocument = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            End If

            response.StatusCode = 200
            response.HeaderEncoding = Encoding.Default
            response.ContentType = "application/octet-stream"
            response.AddHeader("Content-Disposition", "attachment;filename=""" + filename + """")
            ' Content-Length is taken from the stream actually sent, which may be the one returned
            ' by InsertDocumentProperty rather than the temporary file.
            response.AppendHeader("Content-Length", fileStreamDocument.Length.ToString)

            ' Flushing here sends the status and headers before the body is written.
            response.Flush()

            Dim bytesComplete As Long = fileStreamDocument.Length
            Dim bytesread As Integer = 0
            ' In VB the bound 65536 gives a 65537-byte buffer. A 150000-byte file is sent in
            ' chunks of 65537, 65537 and 18926 bytes.
            Dim readBuffer As Byte() = New Byte(65536) {}
            Dim outStream As Stream = response.OutputStream

            Dim bytesToRead As Integer = 0


            While bytesComplete > 0

                ' When the client disconnects, sending stops and the rest of the file is not read.
                If (response.IsClientConnected) Then
                    If bytesComplete < readBuffer.Length Then
                        bytesToRead = Convert.ToInt32(bytesComplete)
                    Else
                        bytesToRead = readBuffer.Length
                    End If

                    bytesread = fileStreamDocument.Read(readBuffer, 0, bytesToRead)
                    outStream.Write(readBuffer, 0, bytesread)
                    outStream.Flush()

                    ' The counter drops by the bytes actually read, which may be fewer than
                    ' requested.
                    bytesComplete = bytesComplete - bytesread

                Else
                    outStream.Flush()
                    Exit While
                End If
            End While
        Catch ex As Exception
            Throw
        Finally
            If fileStreamDocument IsNot Nothing Then
                fileStreamDocument.Close()
                fileStreamDocument.Dispose()
            End If
            streamFichier.Close()
            fileOutput.Close()
            File.Delete(filePath)
        End Try
        ' Response.End runs only after the Finally block has cleaned up, and it stops the rest of
        ' the ASP.NET request.
        response.[End]()

    End Sub

    ''' <summary>
    ''' Fills the template the same way as PreviewWord and adds incremental council fields. The
    ''' result is saved to a temporary file as PDF, or as RTF when streamRTF is set, and the file's
    ''' path is returned. The temporary file is not deleted here. For RTF the stream is also left
    ''' open in TmpFile for the caller.
    ''' </summary>
    Public Function PreviewWordViewer(ByVal streamFichier As Stream, ByVal filename As String, ByVal fieldsToMergeList As List(Of String), ByVal valuesToMergeList As List(Of String), ByVal idFichier As Long, Optional ByRef TmpFile As FileStream = Nothing, Optional ByVal streamRTF As Boolean = False, Optional ByVal councilIdFolder As Long = 0, Optional ByVal idConvention As Long = 0, Optional ByRef objSession As DALSession = Nothing, Optional language As String = "", Optional councilItem As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item = Nothing, Optional council As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession = Nothing) As String
        Dim filePath As String = Nothing
        Dim fileStreamDocument As Stream = Nothing
        ' The convention and its parameters are loaded before the Try block, so a failure here
        ' happens before any temporary file is created. Its Params feed BindMyIncrementalField.
        Dim objConvention As GALMEZA.Weldarex.AlroTo.GED.Convention = GALMEZA.Weldarex.AlroTo.GED.Convention.GetConvention(idConvention, objSession)
        Dim params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres = objConvention.Params
        Try

            filePath = Me.GetTemporaryFilePath
            TmpFile = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

            Dim doc As New Aspose.Words.Document(streamFichier)
            Dim build As New DocumentBuilder(doc)
            If councilIdFolder > 0 Then
                If build.MoveToMergeField("OrdreDuJour") OrElse build.MoveToMergeField("Schedule") Then
                    Dim fileScheduleStream As Stream = GetScheduleFile(councilIdFolder, idConvention, objSession, language)
                    If fileScheduleStream IsNot Nothing AndAlso fileScheduleStream IsNot Nothing Then
                        Dim docSchedule As New Aspose.Words.Document(fileScheduleStream)
                        Dim builderSch As DocumentBuilder = New DocumentBuilder(docSchedule)
                        builderSch.MoveToDocumentStart()
                        If (builderSch.CurrentParagraph IsNot Nothing) Then
                            Dim textCurrentParagraph As String = builderSch.CurrentParagraph.GetText()
                            If (textCurrentParagraph IsNot Nothing AndAlso textCurrentParagraph.Trim = String.Empty) Then
                                builderSch.CurrentParagraph.Remove()
                            End If
                        End If

                        InsertDocument(build.CurrentParagraph, docSchedule)
                        If (Not build.CurrentParagraph.HasChildNodes) Then
                            build.CurrentParagraph.Remove()
                        End If

                    End If

                End If
            End If
            ' Collects the template's merge field names once each, leaving out any the caller
            ' already supplies values for.
            Dim lstChamps As List(Of String) = New List(Of String)
            For Each objChamp As String In doc.MailMerge.GetFieldNames
                If lstChamps.IndexOf(objChamp) = -1 AndAlso (fieldsToMergeList Is Nothing OrElse fieldsToMergeList.IndexOf(objChamp) = -1) Then
                    lstChamps.Add(objChamp)
                End If
            Next

            ' Incremental fields are bound only when both the council item and the council are
            ' given, and before the main merge loop runs.
            If councilItem IsNot Nothing AndAlso council IsNot Nothing Then
                For Each objChamp As String In lstChamps
                    If IsIncrementalField(objChamp) Then
                        BindMyIncrementalField(objChamp, councilItem, council, Nothing, fieldsToMergeList, valuesToMergeList, 0, objSession, Nothing, Nothing, params.ResolutionWording, params.ListMembersFormatResolution, 0, language, objConvention.Params)
                    End If
                Next

            End If
            If fieldsToMergeList IsNot Nothing AndAlso fieldsToMergeList.Count > 0 Then
                For Each fieldToMerge As String In fieldsToMergeList
                    Dim valeur As String = valuesToMergeList.Item(fieldsToMergeList.IndexOf(fieldToMerge))
                    If (fieldToMerge.Contains("_rtf") OrElse fieldToMerge.Contains("_img")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        Dim fieldNames = doc.MailMerge.GetFieldNames()
                        BuildRtfAndImgHtml(fieldNames, fieldToMerge, valeur, tmpBuilder)
                    ElseIf (fieldToMerge.Contains("_tbl")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        Dim tableNodes As NodeCollection = doc.GetChildNodes(NodeType.Table, True)
                        BuildAndSendTableToWord(tableNodes, fieldToMerge, valeur, doc)
                    ElseIf (fieldToMerge.Contains("PfApproverSignature") OrElse fieldToMerge.Contains("CpSignatureApprobateur") OrElse fieldToMerge.ToLower().Contains("titredansseance") OrElse fieldToMerge.ToLower().Contains("titleincouncilsession") OrElse fieldToMerge.ToLower().Contains("titredansordredujour") OrElse fieldToMerge.ToLower().Contains("titleinschedule")) Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        If (tmpBuilder.MoveToMergeField(fieldToMerge)) Then
                            tmpBuilder.InsertHtml(valeur, False)
                        End If
                    ElseIf fieldToMerge.Contains("SignatureAuto") Then
                        Dim tmpBuilder = New DocumentBuilder(doc)
                        tmpBuilder.MoveToDocumentEnd()
                        tmpBuilder.InsertHtml(valeur, True)
                    Else
                        doc.MailMerge.Execute(New String() {fieldToMerge}, New Object() {valeur})
                    End If
                Next
            End If

            If streamRTF Then
                doc.Save(TmpFile, SaveFormat.Rtf)
            Else
                doc.Save(TmpFile, SaveFormat.Pdf)
            End If


        Catch ex As Exception
            Throw
        Finally
            If fileStreamDocument IsNot Nothing Then
                fileStreamDocument.Close()
                fileStreamDocument.Dispose()
            End If
            streamFichier.Close()
            ' With RTF output, TmpFile stays open for the caller to read from and close.
            If Not streamRTF Then
                TmpFile.Close()
            End If
        End Try

        Return filePath

    End Function

    ''' <summary>
    ''' Converts a Word document stream to PDF through a temporary file and returns the PDF bytes in
    ''' a MemoryStream positioned at 0. The temporary file is removed even when conversion fails,
    ''' and the input stream is not closed.
    ''' </summary>
    Public Function DocToPdf(ByVal fileStream As Stream) As Stream

        Dim filePath As String = GetTemporaryFilePath
        Dim fileOutput As FileStream = Nothing
        Dim streamOutput As MemoryStream = Nothing
        Try
            Dim doc As New Aspose.Words.Document(fileStream)
            fileOutput = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            doc.Save(fileOutput, SaveFormat.Pdf)
            fileOutput.Close()
            streamOutput = New MemoryStream(File.ReadAllBytes(filePath))
        Catch ex As Exception
            Throw
        Finally
            ' Closing a FileStream that is already closed has no effect, so this is harmless on
            ' the success path.
            If fileOutput IsNot Nothing Then fileOutput.Close()
            If File.Exists(filePath) Then File.Delete(filePath)
        End Try
        Return streamOutput

    End Function

    ''' <summary>
    ''' Renders the PDF as a 300 dpi TIFF with CCITT4 compression, 4 bits per pixel and blank pages
    ''' skipped. DoConvert must run on the bound document before SaveAsTIFF. The returned stream is
    ''' rewound to 0. The converter passed in stays bound to pdfDocument afterwards.
    ''' </summary>
    Public Function PdfToTiffStream(ByVal pdfDocument As Aspose.Pdf.Document, ByRef pdfConverter As Aspose.Pdf.Facades.PdfConverter) As MemoryStream

        Dim pdfResolution As New Aspose.Pdf.Devices.Resolution(300)
        pdfConverter.Resolution = pdfResolution
        pdfConverter.BindPdf(pdfDocument)
        pdfConverter.DoConvert()

        Dim settings As New Aspose.Pdf.Devices.TiffSettings()

        settings.Compression = Aspose.Pdf.Devices.CompressionType.CCITT4
        settings.SkipBlankPages = True
        settings.Depth = Aspose.Pdf.Devices.ColorDepth.Format4bpp
        Dim tiffStream As New MemoryStream()
        pdfConverter.SaveAsTIFF(tiffStream, settings)
        tiffStream.Position = 0
        Return tiffStream
    End Function

    ''' <summary>
    ''' Extracts text from page 1 only and reports True when anything was produced, so text that
    ''' appears only on later pages is not detected.
    ''' </summary>
    Public Function PdfHasText(ByVal pdfFile As Aspose.Pdf.Document) As Boolean
        Dim bRes As Boolean = False

        Using textStream As New MemoryStream()
            Dim extractor As New Aspose.Pdf.Facades.PdfExtractor()
            extractor.BindPdf(pdfFile)
            extractor.StartPage = 1
            extractor.EndPage = 1
            extractor.ExtractText()
            extractor.GetText(textStream)
            bRes = textStream.Length > 0
        End Using

        Return bRes
    End Function

    ''' <summary>
    ''' Same first-page text check as PdfHasText, but it loads the file's current version itself.
    ''' The data comes from the database raw-data record when IdRawData is above 0, otherwise from
    ''' disk using the version's unique file name.
    ''' </summary>
    Public Function PdfHasText2(ByVal idFichier As Long, ByVal objSession As DALSession) As Boolean
        Dim bRes As Boolean = False
        Dim objFichier As Fichier = Fichier.GetFichier(idFichier, objSession)
        Dim objRawData As New DataFichier
        If objFichier.VersionCourrante.IdRawData > 0 Then
            objRawData = objRawData.Get(objSession, objFichier.VersionCourrante.IdRawData)
        Else
            objRawData.Data = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.ReadFileFromDisk(objFichier.VersionCourrante.NomFichierUnique)
        End If
        Dim pdfFile As New Aspose.Pdf.Document(objRawData.Data)

        Using textStream As New MemoryStream()
            Dim extractor As New Aspose.Pdf.Facades.PdfExtractor()
            extractor.BindPdf(pdfFile)
            extractor.StartPage = 1
            extractor.EndPage = 1
            extractor.ExtractText()
            extractor.GetText(textStream)
            bRes = textStream.Length > 0
        End Using

        Return bRes
    End Function

#End Region
End Class
