' Fills numbered mail-merge fields in an Aspose.Words schedule or minutes template, one group of
' fields per council session item, and inserts free-text comments at the builder's cursor. Each
' item's position in the session gives a suffix that turns template field names into concrete
' merge-field names. Most fields go to BindMyIncrementalField, while number and title fields are
' written here as HTML spans that copy the font found at the merge field. Inline tags that a line
' break would cut are closed and reopened so that each segment is valid HTML on its own. All
' writing goes through the shared DocumentBuilder, whose cursor and font state carry from one step
' to the next.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports Aspose.Cells
Imports Aspose.Cells.Drawing
Imports Aspose.Pdf
Imports Aspose.Pdf.Text
Imports Aspose.Words
Imports Aspose.Words.Fields
Imports Aspose.Words.Tables
Imports GALMEZA.AntiXSSProtection
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.BO.Convention
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Digital_container
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Partial Public Class ConversionWithAspose

#Region "INCREMENTAL FIELDS"
    ''' <summary>
    ''' Walks the session items in order and writes each item's numbered fields. Number and title
    ''' fields go straight into the document, and every other field is handed to
    ''' BindMyIncrementalField together with the fields and values lists.
    ''' </summary>
    Private Sub BindIncrementalFieldsForSchedule(ByRef fields As List(Of String), ByRef values As List(Of String), ByVal lstFieldsIncremental As List(Of String), ByRef builder As DocumentBuilder, ByRef objSession As DALSession, ByRef objCouncilSession As CouncilSession, ByVal params As Weldarex.AlroTo.GED.DAL.Parametres, ByVal allMembersList As SortableBindingList(Of Councillor), ByVal listMembersFields As List(Of String), ByVal language As String)
        Dim fieldNameSansUnderscore As String = String.Empty
        Dim convForm As DynamicFormLink = Nothing
        Dim idx As Integer = 0
        ' Font name, size and colour are read from the first title field met and kept for all
        ' later items, so every title takes the formatting of that first field. The number fields
        ' keep their own cache in fontNameNum and fontSizeNum, but both kinds share the colour
        ' variable.
        Dim fontName As String = String.Empty
        Dim fontSize As String = String.Empty
        Dim fontNameNum As String = String.Empty
        Dim fontSizeNum As String = String.Empty
        Dim color As Aspose.Pdf.Color = Nothing
        Try
            For Each membersItem As CouncilSession_Item In objCouncilSession.Items
                ' idx is the 1-based position of the item in objCouncilSession.Items and becomes
                ' the suffix of every field name built for that item.
                idx += 1
                'Récupérer les champs du formulaire de crédit avec la méthode FillValuesFields()
                convForm = Nothing
                ' The credit form is looked up only for items linked to an object and only when a
                ' credit certificate code is configured.
                If membersItem.ObjectId > 0 AndAlso Not String.IsNullOrEmpty(params.CreditCertifCode) Then
                    Try
                        ' Any failure while loading the form link is swallowed, which leaves
                        ' convForm as Nothing so the item is still processed without credit-form
                        ' values.
                        Dim dalDocumentDynamicForm As IDynamicFormLinkDAL = Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "DynamicFormLink")
                        convForm = dalDocumentDynamicForm.Get(membersItem.ObjectId)
                    Catch ex As Exception

                    End Try
                End If
                If convForm IsNot Nothing Then
                    Dim fieldscrediForm As List(Of String) = Nothing
                    Dim valuesCrediForm As List(Of String) = Nothing
                    FillValuesFields(convForm.DynamicFormTemplate, convForm.Valuefields,
                                         True, String.Empty, String.Empty, String.Empty,
                                         String.Empty, fieldscrediForm,
                                         valuesCrediForm, String.Empty, String.Empty,
                                         String.Empty, String.Empty, String.Empty, params.IsBilingualCouncil,
                                         params.CreditCertifCode,
                                         membersItem.NoCertificatCredit, membersItem.ObjectId, params, False)
                    membersItem.NoCertificatCredit = membersItem.NoCertificatCredit
                End If
                fieldNameSansUnderscore = String.Empty
                Dim incremField As String = String.Empty
                ' Every "0" is removed from the template name before the index is added. For
                ' example, an entry "NumInSchedule0" at idx 3 becomes "NumInSchedule3", and the
                ' same entry at idx 10 becomes "NumInSchedule10", because the zero of 10 is added
                ' after the removal.
                For Each incrementalField As String In lstFieldsIncremental
                    'Retirer le 0 si present pour trouver le bon champ de publipostage
                    incremField = incrementalField.Replace("0", "") & idx.ToString()

                    'Corriger la numerotation sequentielle de la minute
                    Select Case incremField.ToLower()
                        ' These number and title names have no statements under their Case, so
                        ' control leaves the Select and goes on to the merge-field insertion
                        ' below.
                        Case "numdansordredujour" & idx.ToString(), "numinschedule" & idx.ToString(), "titredansordredujour" & idx.ToString(), "titleinschedule" & idx.ToString(), "titredansseance" & idx.ToString(), "titleincouncilsession" & idx.ToString(), "numtitredansseance" & idx.ToString(), "numtitleincouncilsession" & idx.ToString(), "numtitredansordredujour" & idx.ToString(), "numtitleinschedule" & idx.ToString()
                        ' Resolution text and section number and title fields are skipped entirely
                        ' here, so this method writes nothing for them.
                        Case "textereso" & idx.ToString(), "textreso" & idx.ToString(), "nsoj" & idx.ToString(), "nss" & idx.ToString(), "numtitresectionordredujour" & idx.ToString(), "numtitlesectionschedule" & idx.ToString(), "titresectionordredujour" & idx.ToString(), "titlesectionschedule" & idx.ToString()
                            Continue For
                        Case Else
                            ' Every other field name is bound by BindMyIncrementalField, and the
                            ' loop then moves on, so the insertion code below only handles the
                            ' number and title fields.
                            BindMyIncrementalField(incremField, membersItem, objCouncilSession, builder, fields, values, idx, objSession, allMembersList, listMembersFields, params.ResolutionWordingMinutes, params.ListMembersFormat, -1, language, params)
                            Continue For
                    End Select

                    'Placer le curseur au niveau du champ de publipostage
                    If builder.MoveToMergeField(incremField) Then
                        ' This code runs only when MoveToMergeField found the field and placed the
                        ' cursor on it. If the field is missing, nothing is written for that name.
                        Select Case incremField.ToLower()
                            Case "numdansordredujour" & idx.ToString(), "numinschedule" & idx.ToString()
                                'Gérer les titres des reso
                                If String.IsNullOrEmpty(fontNameNum) Then
                                    ' The size is read from the Double Font.Size. Under a culture
                                    ' that uses a decimal comma, 10.5 gives "10,5", and the
                                    ' Replace turns it into "10.5" so the CSS pt value is valid.
                                    fontNameNum = builder.Font.Name
                                    fontSizeNum = builder.Font.Size.ToString().Replace(",", ".")
                                    color = Aspose.Pdf.Color.FromArgb(builder.Font.Color.R, builder.Font.Color.G, builder.Font.Color.B)
                                End If
                                ' When an item has no NumberLine, the number field gets no text at
                                ' all.
                                If membersItem.NumberLine IsNot Nothing Then
                                    builder.InsertHtml("<span style=""font-size: " & fontSizeNum & "pt;color: " & color.ToString() & "; font-family: " & fontNameNum & "; text-align: justify;"">" & membersItem.NumberLine & "</span>")
                                End If
                            ' Every variant of the title field writes the item text. The
                            ' "numtitle…" variants also put the item's NumberLine in front of it.
                            Case "titredansordredujour" & idx.ToString(), "titleinschedule" & idx.ToString(), "titredansseance" & idx.ToString(), "titleincouncilsession" & idx.ToString(), "numtitredansseance" & idx.ToString(), "numtitleincouncilsession" & idx.ToString(), "numtitredansordredujour" & idx.ToString(), "numtitleinschedule" & idx.ToString()
                                'Gérer les titres des reso
                                If String.IsNullOrEmpty(fontName) Then
                                    fontName = builder.Font.Name
                                    fontSize = builder.Font.Size.ToString().Replace(",", ".")
                                    color = Aspose.Pdf.Color.FromArgb(builder.Font.Color.R, builder.Font.Color.G, builder.Font.Color.B)
                                End If

                                'Si le councils'effectue en français seulement et que l'item est en anglais seulement ou le councils'effectue en francais seulement et que l'item est en fran?ais ou Bilingue
                                If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(membersItem.ItemText2) Then
                                    membersItem.ItemText = membersItem.ItemText2
                                End If

                                If membersItem.ItemText IsNot Nothing Then
                                    Dim bodyMessage As String = String.Empty
                                    Dim cleanText As String = membersItem.ItemText
                                    ' div blocks become paragraphs and bare <br> tags are
                                    ' normalised to "<br />", so the splitting below only has to
                                    ' look for one break form.
                                    cleanText = cleanText.Replace("<div", "<p")
                                    cleanText = cleanText.Replace("</div>", "</p>")
                                    cleanText = cleanText.Replace("<br>", "<br />")
                                    ' Text with line breaks is split into segments, one per
                                    ' paragraph. Text without breaks is inserted whole by the Else
                                    ' branch further down.
                                    If cleanText.Contains("<br />") Then
                                        Dim tmpListText As New List(Of String)
                                        Dim tmpDecisionText As String = cleanText
                                        ' These flags record an inline tag that was opened in an
                                        ' earlier segment and not yet closed. Once a flag is set,
                                        ' it stays set for the rest of this item's text.
                                        Dim isUnderline As Boolean = False
                                        Dim isBold As Boolean = False
                                        Dim isItalic As Boolean = False
                                        Dim isEm As Boolean = False
                                        Dim isCloseBalise As Boolean = False
                                        Dim hasRemarque As Boolean = False
                                        'If existecomment and line return at the end of the text, add <br /> to be converted to <p> 
                                        If Not membersItem.HasRemarque AndAlso cleanText.EndsWith("<br />") Then
                                            'Do Nothing
                                        Else
                                            ' hasRemarque is False only when the item has no
                                            ' remark and the text ends with a break. In that case
                                            ' the join below keeps its trailing "<br />", so the
                                            ' last segment is followed by a paragraph break.
                                            hasRemarque = True
                                        End If
                                        ' Each pass takes the text before the next "<br />",
                                        ' repairs its inline tags, stores it, and drops it
                                        ' together with the 6-character break.
                                        While tmpDecisionText.Contains("<br />")
                                            Dim tmp As Integer = tmpDecisionText.IndexOf("<br />")
                                            bodyMessage = tmpDecisionText.Substring(0, tmp)
                                            ' A segment that starts with a closing tag has that
                                            ' tag removed and sets isCloseBalise. From then on,
                                            ' tag balancing is turned off for every later segment
                                            ' of this item, including the tail.
                                            If bodyMessage.StartsWith("</i>") Then
                                                isCloseBalise = True
                                                bodyMessage = bodyMessage.Remove(0, 4)
                                            End If
                                            If bodyMessage.StartsWith("</u>") Then
                                                isCloseBalise = True
                                                bodyMessage = bodyMessage.Remove(0, 4)
                                            End If
                                            If bodyMessage.StartsWith("</b>") Then
                                                isCloseBalise = True
                                                bodyMessage = bodyMessage.Remove(0, 4)
                                            End If
                                            If bodyMessage.StartsWith("</em>") Then
                                                isCloseBalise = True
                                                bodyMessage = bodyMessage.Remove(0, 5)
                                            End If
                                            ' Balancing works like this: an opening tag with no
                                            ' closing tag is closed at the end of the segment and
                                            ' remembered. Later segments without that opening tag
                                            ' are reopened at the start, and are also closed at
                                            ' the end unless they already contain the closing tag.
                                            If Not isCloseBalise Then
                                                ' Example: "<b>A<br />B</b>" gives the first segment
                                                ' "<b>A". It opens bold without closing it, so it
                                                ' becomes "<b>A</b>" and isBold is set. The tail
                                                ' "B</b>" is then handled after the loop.
                                                If bodyMessage.Contains("<i>") Then
                                                    If Not bodyMessage.Contains("</i>") Then
                                                        isItalic = True
                                                        bodyMessage = bodyMessage & "</i>"
                                                    End If
                                                Else
                                                    If isItalic Then
                                                        If bodyMessage.Contains("</i>") Then
                                                            bodyMessage = "<i>" & bodyMessage
                                                        Else
                                                            bodyMessage = "<i>" & bodyMessage & "</i>"
                                                        End If
                                                    End If
                                                End If
                                                If bodyMessage.Contains("<em>") Then
                                                    If Not bodyMessage.Contains("</em>") Then
                                                        isEm = True
                                                        bodyMessage = bodyMessage & "</em>"
                                                    End If
                                                Else
                                                    If isEm Then
                                                        If bodyMessage.Contains("</em>") Then
                                                            bodyMessage = "<em>" & bodyMessage
                                                        Else
                                                            bodyMessage = "<em>" & bodyMessage & "</em>"
                                                        End If
                                                    End If
                                                End If
                                                If bodyMessage.Contains("<u>") Then
                                                    If Not bodyMessage.Contains("</u>") Then
                                                        isUnderline = True
                                                        bodyMessage = bodyMessage & "</u>"
                                                    End If
                                                Else
                                                    If isUnderline Then
                                                        If bodyMessage.Contains("</u>") Then
                                                            bodyMessage = "<u>" & bodyMessage
                                                        Else
                                                            bodyMessage = "<u>" & bodyMessage & "</u>"
                                                        End If
                                                    End If
                                                End If
                                                If bodyMessage.Contains("<b>") Then
                                                    If Not bodyMessage.Contains("</b>") Then
                                                        isBold = True
                                                        bodyMessage = bodyMessage & "</b>"
                                                    End If
                                                Else
                                                    If isBold Then
                                                        If bodyMessage.Contains("</b>") Then
                                                            bodyMessage = "<b>" & bodyMessage
                                                        Else
                                                            bodyMessage = "<b>" & bodyMessage & "</b>"
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            tmpListText.Add(bodyMessage)
                                            ' The Remove skips the segment plus the 6 characters
                                            ' of "<br />".
                                            tmpDecisionText = tmpDecisionText.Remove(0, tmp + 6)
                                        End While
                                        If Not String.IsNullOrEmpty(tmpDecisionText) Then
                                            ' The text after the last break is only given opening
                                            ' tags for the closing tags it contains. In the
                                            ' example above, "B</b>" becomes "<b>B</b>".
                                            If Not isCloseBalise AndAlso Not tmpDecisionText.StartsWith("</b>") AndAlso Not tmpDecisionText.StartsWith("</u>") AndAlso Not tmpDecisionText.StartsWith("</i>") AndAlso Not tmpDecisionText.StartsWith("</em>") Then
                                                If tmpDecisionText.Contains("</i>") Then
                                                    tmpDecisionText = "<i>" & tmpDecisionText
                                                End If
                                                If tmpDecisionText.Contains("</em>") Then
                                                    tmpDecisionText = "<em>" & tmpDecisionText
                                                End If
                                                If tmpDecisionText.Contains("</u>") Then
                                                    tmpDecisionText = "<u>" & tmpDecisionText
                                                End If
                                                If tmpDecisionText.Contains("</b>") Then
                                                    tmpDecisionText = "<b>" & tmpDecisionText
                                                End If
                                            End If
                                            tmpListText.Add(tmpDecisionText)
                                        End If

                                        Dim textWithoutReturnLine As String = String.Empty
                                        ' The segments are joined again with a "<br />" after each
                                        ' one, so every segment, even an empty one, later becomes
                                        ' its own paragraph.
                                        For Each txt As String In tmpListText
                                            'supprimer champs fusion de DATA dans les minutes
                                            If String.IsNullOrEmpty(AntiXSSProtectionService.DecodeHTML(Regex.Replace(txt, "<[^>]*>", String.Empty))) Then
                                                txt = String.Empty
                                            End If
                                            textWithoutReturnLine = textWithoutReturnLine & txt & "<br />"
                                        Next

                                        If Not String.IsNullOrEmpty(textWithoutReturnLine) Then
                                            ' Dropping the last "<br />" makes the final segment
                                            ' be written by the trailing insert, with no paragraph
                                            ' break after it.
                                            If hasRemarque Then
                                                textWithoutReturnLine = textWithoutReturnLine.Remove(textWithoutReturnLine.LastIndexOf("<br />"), 6)
                                            End If
                                        End If

                                        Select Case incremField.ToLower()
                                            ' The number is added only once, in front of the first
                                            ' segment, so it opens the title's first line.
                                            Case "numtitredansseance" & idx.ToString(), "numtitleincouncilsession" & idx.ToString(), "numtitredansordredujour" & idx.ToString(), "numtitleinschedule" & idx.ToString()
                                                If membersItem.NumberLine IsNot Nothing Then
                                                    textWithoutReturnLine = membersItem.NumberLine & " " & textWithoutReturnLine
                                                End If
                                        End Select
                                        ' Each segment becomes its own span in the captured title
                                        ' font and colour, followed by Writeln to start a new
                                        ' paragraph.
                                        While textWithoutReturnLine.Contains("<br />")
                                            Dim breakPos As Integer = textWithoutReturnLine.IndexOf("<br />")
                                            bodyMessage = textWithoutReturnLine.Substring(0, breakPos)
                                            builder.InsertHtml("<span style=""font-size: " & fontSize & "pt;color: " & color.ToString() & "; font-family: " & fontName & "; text-align: justify;"">" & bodyMessage & "</span>")
                                            builder.Writeln()
                                            textWithoutReturnLine = textWithoutReturnLine.Remove(0, breakPos + 6)
                                        End While
                                        ' Whatever is left after the last break is inserted only
                                        ' if it has non-whitespace content, and it gets no
                                        ' paragraph break.
                                        If Not String.IsNullOrEmpty(textWithoutReturnLine.Trim()) Then
                                            builder.InsertHtml("<span style=""font-size: " & fontSize & "pt;color: " & color.ToString() & "; font-family: " & fontName & "; text-align: justify;"">" & textWithoutReturnLine & "</span>")
                                        End If
                                    Else
                                        'customizations needed because "numtitredansseance01" case at the moment "ITEM_TEXT" not contains num element.
                                        'customizations needed because "numtitleincouncilsession01" case at the moment "ITEM_TEXT" not contains num element.
                                        'customizations needed because "numtitredansordredujour01" case at the moment "ITEM_TEXT" not contains num element.
                                        'customizations needed because "numtitleinschedule01" case at the moment "ITEM_TEXT" not contains num element.
                                        Select Case incremField.ToLower()
                                            ' Text without breaks is inserted as a single span.
                                            ' The numbered variants get the NumberLine and a space
                                            ' in front of it.
                                            Case "numtitredansseance" & idx.ToString(), "numtitleincouncilsession" & idx.ToString(), "numtitredansordredujour" & idx.ToString(), "numtitleinschedule" & idx.ToString()
                                                If membersItem.NumberLine IsNot Nothing Then
                                                    cleanText = membersItem.NumberLine & " " & cleanText
                                                End If
                                        End Select
                                        builder.InsertHtml("<span style=""font-size: " & fontSize & "pt;color: " & color.ToString() & "; font-family: " & fontName & "; text-align: justify;"">" & cleanText & "</span>")
                                    End If
                                End If
                        End Select
                    End If
                Next
            Next
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Writes comment text at the builder's current position, one paragraph per line. The text
    ''' takes the font name and size found at the cursor, and its underline, bold and italic state
    ''' is copied as HTML tags.
    ''' </summary>
    Private Sub InsertCommentInTemplate(textComment As String, ByRef builder As DocumentBuilder)
        Dim _fontName As String = String.Empty
        Dim _fontSize As String = String.Empty
        Dim _fontStyle As String = ""
        Dim bodyMessage As String = String.Empty

        ' _fontName was set to empty just above, so this block always runs. The font is read again
        ' from the cursor on every call.
        If String.IsNullOrEmpty(_fontName) Then
            _fontName = builder.Font.Name
            _fontSize = builder.Font.Size.ToString().Replace(",", ".")

            Dim resultText As New List(Of String)
            ' CRLF pairs become "<br />" so that one splitting loop handles every line break. For
            ' example, "A" CRLF "B" gives the segments "A" and "B".
            Dim decisionText As String = textComment.Replace(vbCrLf, "<br />")

            While decisionText.Contains("<br />")
                Dim breakPos As Integer = decisionText.IndexOf("<br />")
                bodyMessage = decisionText.Substring(0, breakPos)

                ' Each segment is wrapped on its own when the font at the cursor is underlined,
                ' bold or italic. The underline tag is innermost and italic is outermost.
                If builder.Font.Underline AndAlso Aspose.Words.Underline.Single Then
                    bodyMessage = "<u>" & bodyMessage & "</u>"
                End If
                If builder.Font.Bold Then
                    bodyMessage = "<b>" & bodyMessage & "</b>"
                End If
                If builder.Font.Italic Then
                    bodyMessage = "<i>" & bodyMessage & "</i>"
                End If

                resultText.Add(bodyMessage)

                decisionText = decisionText.Remove(0, breakPos + 6)
            End While

            If Not String.IsNullOrEmpty(decisionText) Then
                If builder.Font.Underline AndAlso Aspose.Words.Underline.Single Then
                    decisionText = "<u>" & decisionText & "</u>"
                End If
                If builder.Font.Bold Then
                    decisionText = "<b>" & decisionText & "</b>"
                End If
                If builder.Font.Italic Then
                    decisionText = "<i>" & decisionText & "</i>"
                End If
                ' Justified alignment is set on the builder only when text remains after the last
                ' break. The setting stays on the builder for whatever is written next.
                builder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Justify
                resultText.Add(decisionText)
            End If

            textComment = String.Empty

            ' A "<br />" is put before every segment, so the rebuilt text always begins with a
            ' break. For "A" and "B" it is "<br />A<br />B", and the loop below first writes an
            ' empty span and a paragraph break.
            For Each txt As String In resultText
                textComment = textComment & "<br />" & txt
            Next

            ' The rebuilt text is empty only when the comment had no segments, that is, when the
            ' input was empty. The method then returns before opening a database session.
            If String.IsNullOrEmpty(textComment) Then
                Exit Sub
            End If
            ' The GED session is needed only to read the line-return parameter, and the Finally
            ' below disposes of it.
            Dim sessionGed As Weldarex.AlroTo.Commun.DAL.DALSession = Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance().OpenSession()
            Try
            Dim objConvId As Long
            ' This code expects to run inside an HTTP request, because it reads
            ' HttpContext.Current.Session. When no Convention is stored under "_ged_convention_",
            ' objConvId stays 0 for the parameter lookup.
            Dim objSessionContext As HttpSessionState = HttpContext.Current.Session
            If Not objSessionContext Is Nothing AndAlso objSessionContext("_ged_convention_") IsNot Nothing AndAlso TypeOf objSessionContext("_ged_convention_") Is Convention Then
                Dim ced As Convention = CType(objSessionContext("_ged_convention_"), Convention)
                objConvId = ced.ID
            End If
            'Determinate if LineReturn is check or not in convention params
            Dim isChecked As Boolean = Weldarex.AlroTo.GED.DAL.Parametres.GetParamLineReturnCommentReso(sessionGed, objConvId)
            ' When the convention's line-return option is on, an extra break is added at the end.
            ' For "<br />A<br />B" that means "B" also ends with a paragraph break and no tail is
            ' left for the final insert.
            If isChecked Then
                textComment = textComment & "<br />"
            End If

            ' Each line is written as a span followed by Writeln. These spans carry font size and
            ' family but no colour, unlike the schedule titles.
            While textComment.Contains("<br />")
                Dim breakPos As Integer = textComment.IndexOf("<br />")
                bodyMessage = textComment.Substring(0, breakPos)

                builder.InsertHtml("<span style=""font-size: " & _fontSize & "pt; font-family: " & _fontName & "; text-align: justify;"">" & bodyMessage & "</span>")
                builder.Writeln()

                textComment = textComment.Remove(0, breakPos + 6)
            End While
            'customizations needed because if "comment" field is empty ITEM_COMMENTS contains also the CLAUSE_CODE ("/r/n" in the end)
            If Not String.IsNullOrEmpty(textComment.Trim) Then
                ' Any CRLF still left in the tail is turned into <br> so the HTML insert keeps the
                ' line break.
                If textComment.Contains(vbCrLf) Then
                    textComment = textComment.Replace(vbCrLf, "<br>")
                End If
                builder.InsertHtml("<span style=""font-size: " & _fontSize & "pt; font-family: " & _fontName & "; text-align: justify;"">" & textComment & "</span>")
            End If
            Finally
                ' The session is disposed even when an insertion throws.
                sessionGed.Dispose()
            End Try
        End If
    End Sub
#End Region

#Region "general functions"

    ''' <summary>
    ''' Loads the Word document from the stream and returns the lower-cased names of its mail-merge
    ''' fields. The lower case matches the lower-case name comparisons used in this class.
    ''' </summary>
    Public Function GetListMergeFields(ByVal streamFichier As IO.Stream) As String()
        Dim retour As New List(Of String)
        Dim tableau() As String
        Dim doc As New Aspose.Words.Document(streamFichier)

        ' GetFieldNames returns the names of the document's mail-merge fields, and each name is
        ' lower-cased as it is added to the list.
        tableau = doc.MailMerge.GetFieldNames()
        For Each champL As String In tableau
            retour.Add(champL.ToLower())
        Next

        ' The list and the loaded document are passed to SearchForTblFields before the result is
        ' turned into an array, so the returned names include whatever that method adds.
        Call SearchForTblFields(retour, doc)

        Return retour.ToArray
    End Function

#End Region
End Class
