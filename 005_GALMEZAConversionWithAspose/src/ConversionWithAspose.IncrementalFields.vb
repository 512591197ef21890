' Fills the per-item ("incremental") merge fields of a council document through Aspose.Words, then
' offers a lookup for the schedule document. BindIncrementalFields walks the session items,
' numbering them from 1, and turns each template field name into an item-specific name by
' stripping its zeros and appending that number. Resolution-text fields get a whole Word document
' inserted at the field. Every other field goes to BindMyIncrementalField, which either appends a
' name/value pair to the shared fields and values lists or writes a comment directly at the field
' through the builder. GetScheduleFile returns the schedule document stream for a folder, reading
' it from stored raw data or from disk.
Imports System.IO
Imports Aspose.Words
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.GED

Partial Public Class ConversionWithAspose

#Region "Declarations"

#End Region

#Region "Constructors"

#End Region

#Region "Methods"


#Region "Private"

    ''' <summary>
    ''' Each entry of listItemsToDisplay is bound in list order, and its position is the suffix its
    ''' fields must carry. The builder is moved around the target document, so field lookups for
    ''' later items start from wherever earlier insertions left it. An entry of lstFileCouncilTmp is
    ''' removed once it has been used, so each temporary file is consumed at most once. An exception
    ''' from the per-field work of an item is handled by the outer Catch.
    ''' </summary>
    Private Sub BindIncrementalFields(ByVal lstFieldsIncremental As List(Of String), ByRef params As Parametres, ByVal builder As DocumentBuilder, ByVal objSession As DALSession, ByVal generateCustomReport As Boolean, lstFileCouncilTmp As List(Of String()), ByRef fileInError() As String, ByRef fields As List(Of String), ByRef values As List(Of String), ByRef listItemsToDisplay As List(Of CouncilSession_Item), ByRef objCouncilSession As CouncilSession, allMembersList As SortableBindingList(Of Councillor), listMembersFields As List(Of String), language As String)
        ' doc, builder2 and firstParagraphText are reused across items and are overwritten each
        ' time a resolution document is loaded.
        Dim doc As Document = Nothing
        Dim builder2 As DocumentBuilder = Nothing
        Dim firstParagraphText As String = String.Empty
        Dim logger As Logger = LoggingManager.GetLogger()
        ' The counter is incremented at the top of each iteration, so the first item gets 1, the
        ' second gets 2, and so on, matching the numbering the template uses.
        Dim index As Integer = 0
        For Each item As CouncilSession_Item In listItemsToDisplay
            Try
                index = index + 1
                Dim pathFileMerged As String = String.Empty
                Dim pathFileConvert As String = String.Empty
                Dim data As Stream = Nothing

                For Each fld As String In lstFieldsIncremental
                    ' Every "0" character is removed, not only a trailing one, before the item
                    ' number is appended. For the third item, "TexteReso0" becomes "TexteReso3"
                    ' and "noreso0" becomes "noreso3".
                    Dim tmpField As String = fld.Replace("0", "") + index.ToString()
                    ' The comparison is on the lower-cased name, so any casing of the template
                    ' field matches. The two spellings lead to the same document insertion.
                    If tmpField.ToLower() = "textereso" + index.ToString() OrElse tmpField.ToLower() = "textreso" + index.ToString() Then
                        ' When the template has no merge field of that name, MoveToMergeField
                        ' returns False and nothing is inserted for this item.
                        If builder.MoveToMergeField(tmpField) Then
                            ' The path is cleared so that the Finally block deletes only a file
                            ' produced by this attempt.
                            pathFileMerged = String.Empty
                            Try
                                Dim fic As Weldarex.AlroTo.GED.Fichier = Fichier.GetFichier(item.ObjectId, objSession)
                                ' A generated resolution is read from its current version, from
                                ' stored raw data when IdRawData is positive and otherwise from
                                ' disk by its unique file name. A resolution that was not
                                ' generated comes from the temporary file list instead.
                                If fic.VersionCourrante.ResolutionGenerated Then
                                    If fic.VersionCourrante.IdRawData > 0 Then
                                        data = New DataFichier().Get(objSession, fic.VersionCourrante.IdRawData).Data
                                    Else
                                        data = AlroToUtils.ReadFileFromDisk(fic.VersionCourrante.NomFichierUnique)
                                    End If
                                    ' In a bilingual council one section of the resolution
                                    ' document is extracted. Section 2 is the default, and section
                                    ' 1 is used when the output language equals CSP_Language_2.
                                    If params.IsBilingualCouncil = True Then
                                        Dim indexText = 2
                                        If language = params.CSP_Language_2 Then
                                            indexText = 1
                                        End If
                                        pathFileMerged = ExtractSectionFromDocumentWord(data, indexText)
                                        ' The original stream is closed before it is replaced by a
                                        ' read stream on the extracted file. That extracted file
                                        ' is the one the Finally block later deletes.
                                        data.Close()
                                        data.Dispose()
                                        data = New FileStream(pathFileMerged, FileMode.Open, FileAccess.Read, FileShare.Read, &H2000)
                                    End If
                                Else
                                    ' Entries hold the file path at index 0 and the item's object
                                    ' id as text at index 1. Exit For follows Remove at once,
                                    ' because continuing to enumerate a List after modifying it
                                    ' throws.
                                    For Each arrayFic As String() In lstFileCouncilTmp
                                        If arrayFic(1) = item.ObjectId.ToString() Then
                                            pathFileMerged = arrayFic(0)
                                            lstFileCouncilTmp.Remove(arrayFic)
                                            Exit For
                                        End If
                                    Next
                                    ' When no entry matched, pathFileMerged is still empty and the
                                    ' FileStream constructor throws. That exception lands in the
                                    ' inner Catch, so the item simply gets no text.
                                    data = New FileStream(pathFileMerged, FileMode.Open, FileAccess.Read, FileShare.Read, &H2000)
                                End If
                                ' RemoveHeaderFooter returns the path of a converted file, which
                                ' is loaded and later deleted in Finally.
                                pathFileConvert = RemoveHeaderFooter(data)
                                doc = New Document(pathFileConvert)
                                builder2 = New DocumentBuilder(doc)
                                'supprimer le premier paragraphe s'il est vide
                                builder2.MoveToDocumentStart()
                                ' GetText includes the paragraph's own end mark, which Trim drops,
                                ' so a paragraph holding only that mark or blanks counts as empty.
                                If builder2.CurrentParagraph IsNot Nothing Then
                                    firstParagraphText = builder2.CurrentParagraph.GetText()
                                    If firstParagraphText IsNot Nothing AndAlso firstParagraphText.Trim() = String.Empty Then
                                        builder2.CurrentParagraph.Remove()
                                    End If
                                End If
                                ' Insert a document before the cursor position and merge the styles.
                                InsertDocument(builder.CurrentParagraph, doc)
                                ' Once the document has been inserted, the host paragraph can be
                                ' left without children. It is removed then, so no blank line
                                ' stays where the field was.
                                If Not builder.CurrentParagraph.HasChildNodes Then
                                    builder.CurrentParagraph.Remove()
                                End If
                            Catch ex As Exception
                                'en erreur
                            Finally
                                ' This runs on success and on failure. Disposing the stream
                                ' releases the temporary file before it is deleted. File.Exists
                                ' returns False for an empty path, so paths that were never set
                                ' are skipped.
                                If data IsNot Nothing Then
                                    data.Dispose()
                                End If
                                If File.Exists(pathFileConvert) Then
                                    System.IO.File.Delete(pathFileConvert)
                                End If
                                If File.Exists(pathFileMerged) Then
                                    System.IO.File.Delete(pathFileMerged)
                                End If
                            End Try
                        End If
                    Else
                        'utiliser la syntaxe indexX ou X (X : numero ligne)
                        BindMyIncrementalField(tmpField, item, objCouncilSession, builder, fields, values, index, objSession, allMembersList, listMembersFields, params.ResolutionWordingMinutes, params.ListMembersFormat, -1, language, params)
                    End If
                Next
            Catch ex As Exception
                ' The item's id and its plain-text title go back through fileInError, and the
                ' error is rethrown. The title is tag-stripped and decoded once. The &lt; and
                ' &gt; replacements that follow handle entities that remain after that single
                ' decode.
                If Not item Is Nothing Then
                    Dim text As String = System.Text.RegularExpressions.Regex.Replace(item.ItemText, "<[^>]*>", String.Empty)
                    text = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(text)
                    If text.Contains("&nbsp;") Then
                        text = text.Replace("&nbsp;", "")
                    End If
                    If text.Contains("&lt;") Then
                        text = text.Replace("&lt;", "<")
                    End If
                    If text.Contains("&gt;") Then
                        text = text.Replace("&gt;", ">")
                    End If
                    fileInError = New String() {item.ObjectId.ToString, text}
                    ' The log entry names the form's plain-text title and its object id along with
                    ' the exception.
                    logger.[Error]("Error in sub BindIncrementalFields: " & "L'erreur suivante est survenue à cause du formulaire « " & text & " », No séq : " & item.ObjectId.ToString, ex)
                    ' The rethrow stops binding of all remaining items. When item is Nothing the
                    ' exception is not rethrown and the loop continues.
                    Throw
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each case that merges by value appends to fieldsToMergeList and valuesToMergeList together,
    ''' so the two lists stay aligned by index. Case labels are lowercase literals joined to cnt, so
    ''' a field only matches when its suffix equals the item's number. A name with no matching case,
    ''' or a case whose guard fails, adds nothing.
    ''' </summary>
    Private Sub BindMyIncrementalField(tmpField As String, ByRef item As CouncilSession_Item, ByRef objCouncilSession As CouncilSession, ByRef builder As DocumentBuilder, ByRef fieldsToMergeList As List(Of String), ByRef valuesToMergeList As List(Of String), cnt As Integer, ByRef objSession As DALSession, allMembersList As SortableBindingList(Of Councillor), listMembersFields As List(Of String), resolutionWording As String, listMembersFormat As String, resoFolderIdGD As Long, language As String, params As Parametres)

        Select Case tmpField.ToLower()
            ' The wording is prefixed with a space. With wording "Res." and number "15" the value
            ' is "Res. 15". With no wording it is just "15".
            Case "noreso" + cnt.ToString()
                If Not item.ResolutionNumber Is Nothing Then
                    Dim value As String = item.ResolutionNumber
                    If Not String.IsNullOrEmpty(resolutionWording) Then
                        value = resolutionWording & " " & value
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(value)
                End If
            ' After RemoveZerosToNumber, a period is appended unless the number already contains
            ' one, so "3" gives "3." and "3.1" is left as is. An empty NumberLine is still merged,
            ' as an empty value.
            Case "numdansordredujour" + cnt.ToString(), "numinschedule" + cnt.ToString() 'Minutes
                If Not item.NumberLine Is Nothing Then
                    Dim value As String = item.NumberLine
                    If value.Length > 0 Then
                        value = RemoveZerosToNumber(value)
                        If Not value.Contains(".") Then
                            value = value & "."
                        End If
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(value)
                End If
            ' The value is the formatted number, a space and the plain-text title. The title comes
            ' from ItemText2 for the second language when that text is not empty, and from
            ' ItemText otherwise.
            Case "numtitredansseance" + cnt.ToString(), "numtitleincouncilsession" + cnt.ToString(), "numtitredansordredujour" + cnt.ToString(), "numtitleinschedule" + cnt.ToString()
                If Not item.NumberLine Is Nothing Then
                    Dim value As String = item.NumberLine
                    If value.Length > 0 Then
                        value = RemoveZerosToNumber(value)
                        If Not value.Contains(".") Then
                            value = value & "."
                        End If
                    End If
                    Dim titleText = If(item.ItemText, String.Empty)
                    If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.ItemText2) Then
                        titleText = item.ItemText2
                    End If
                    ' Line-break tags become CRLF before the tag-stripping regex runs. Otherwise
                    ' the regex would delete them and the title would lose its line breaks.
                    If titleText.Contains("<br />") Then
                        titleText = titleText.Replace("<br />", Microsoft.VisualBasic.vbCrLf)
                    End If
                    If titleText.Contains("<br/>") Then
                        titleText = titleText.Replace("<br/>", Microsoft.VisualBasic.vbCrLf)
                    End If
                    If titleText.Contains("<br>") Then
                        titleText = titleText.Replace("<br>", Microsoft.VisualBasic.vbCrLf)
                    End If
                    titleText = Regex.Replace(titleText, "<[^>]*>", String.Empty)
                    ' The decode runs once. Any &nbsp; left after it is dropped, and any &lt; or
                    ' &gt; left after it is turned into a bracket.
                    titleText = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(titleText)
                    If titleText.Contains("&nbsp;") Then
                        titleText = titleText.Replace("&nbsp;", "")
                    End If
                    If titleText.Contains("&lt;") Then
                        titleText = titleText.Replace("&lt;", "<")
                    End If
                    If titleText.Contains("&gt;") Then
                        titleText = titleText.Replace("&gt;", ">")
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(value & " " & titleText)
                End If
            ' Only the three line-break spellings are converted here. Other markup and entities in
            ' the title are merged unchanged, unlike the numbered-title case above.
            Case "titredansseance" + cnt.ToString(), "titleincouncilsession" + cnt.ToString(), "titredansordredujour" + cnt.ToString(), "titleinschedule" + cnt.ToString()
                If Not item.ItemText Is Nothing Then
                    Dim value As String = item.ItemText
                    If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.ItemText2) Then
                        value = item.ItemText2
                    End If
                    If value.Contains("<br />") Then
                        value = value.Replace("<br />", Microsoft.VisualBasic.vbCrLf)
                    End If
                    If value.Contains("<br/>") Then
                        value = value.Replace("<br/>", Microsoft.VisualBasic.vbCrLf)
                    End If
                    If value.Contains("<br>") Then
                        value = value.Replace("<br>", Microsoft.VisualBasic.vbCrLf)
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(value)
                End If
            ' The section number goes through the same zero handling as the line number, but no
            ' trailing period is added.
            Case "numtitresectionordredujour" + cnt.ToString(), "numtitlesectionschedule" + cnt.ToString()
                If Not item.NumTitleSectionSchedule Is Nothing Then
                    Dim numTitleSection = item.NumTitleSectionSchedule
                    If numTitleSection.Length > 0 Then
                        numTitleSection = RemoveZerosToNumber(numTitleSection)
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(numTitleSection)
                End If
            Case "titresectionordredujour" + cnt.ToString(), "titlesectionschedule" + cnt.ToString()
                If Not item.TitleSectionSchedule Is Nothing Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(item.TitleSectionSchedule)
                End If
            Case "nsoj" + cnt.ToString(), "nss" + cnt.ToString()
                If Not item.NumSectionSchedule Is Nothing Then
                    Dim value As String = item.NumSectionSchedule
                    If value.Length > 0 Then
                        value = RemoveZerosToNumber(value)
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(value)
                End If
            Case "votepour" + cnt.ToString(), "votefor" + cnt.ToString()
                ' The vote counts are merged only when at least one of the three counts is
                ' positive. For 0/0/0 none of the vote fields is filled. For 5/0/0 the for field
                ' gets "5" and the against field gets "0".
                If item.CountFor > 0 OrElse item.CountAgainst > 0 OrElse item.CountAbstention > 0 Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(item.CountFor.ToString())
                End If
            Case "votecontre" + cnt.ToString(), "voteagainst" + cnt.ToString()
                If item.CountFor > 0 OrElse item.CountAgainst > 0 OrElse item.CountAbstention > 0 Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(item.CountAgainst.ToString())
                End If
            Case "voteabstention" + cnt.ToString()
                If item.CountFor > 0 OrElse item.CountAgainst > 0 OrElse item.CountAbstention > 0 Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(item.CountAbstention.ToString())
                End If
            Case "descriptifresultatvote" + cnt.ToString(), "resultvotedescription" + cnt.ToString()
                Dim result = item.ResultVote
                If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.ResultVote2) Then
                    result = item.ResultVote2
                End If
                ' When the chosen result text is null or empty, the field is left unmerged.
                If Not String.IsNullOrEmpty(result) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(result)
                End If
            Case "commentaireavantreso" + cnt.ToString(), "commentbeforereso" + cnt.ToString()
                Dim commentBefore = item.CommentBefore
                If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.CommentBefore2) Then
                    commentBefore = item.CommentBefore2
                End If

                ' Comments do not go through the merge lists. The builder is moved to the field
                ' and the text is inserted there. When the field is absent, Exit Select skips the
                ' insertion.
                If Not String.IsNullOrEmpty(commentBefore) Then
                    If Not builder.MoveToMergeField(tmpField) Then
                        Exit Select
                    End If
                    InsertCommentInTemplate(commentBefore, builder)
                End If
            Case "commentaireapresreso" + cnt.ToString(), "commentafterreso" + cnt.ToString()
                Dim commentAfter = item.CommentAfter
                If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.CommentAfter2) Then
                    commentAfter = item.CommentAfter2
                End If
                If Not String.IsNullOrEmpty(commentAfter) Then
                    If Not builder.MoveToMergeField(tmpField) Then
                        Exit Select
                    End If
                    InsertCommentInTemplate(commentAfter, builder)
                End If
            Case "notepersonnelle" + cnt.ToString(), "personalnote" + cnt.ToString()
                ' Only the first note in LstNotes is used. Note2 replaces it for the second
                ' language when Note2 is not empty.
                If Not item.LstNotes Is Nothing AndAlso item.LstNotes.Count > 0 Then
                    Dim note = item.LstNotes(0).Note
                    If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(item.LstNotes(0).Note2) Then
                        note = item.LstNotes(0).Note2
                    End If
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(note)
                End If
            Case "listemembrespour" + cnt.ToString(), "memberslistfor" + cnt.ToString()
                ' The member lists are merged unconditionally. Whatever ListOfCouncillors returns,
                ' even an empty result, fills the field.
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncilSession.ListOfCouncillors(MemberListType.MembersFor, listMembersFormat, listMembersFields, item.MembersListFor, True, allMembersList, language, params))
            Case "listemembrescontre" + cnt.ToString(), "memberslistagainst" + cnt.ToString()
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncilSession.ListOfCouncillors(MemberListType.MembersAgainst, listMembersFormat, listMembersFields, item.MembersListAgainst, True, allMembersList, language, params))
            Case "listemembresabstention" + cnt.ToString(), "memberslistabstention" + cnt.ToString()
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncilSession.ListOfCouncillors(MemberListType.MembersAbstention, listMembersFormat, listMembersFields, item.MembersListAbstention, True, allMembersList, language, params))
            Case "nodossiergd" + cnt.ToString, "numberfoldergd" + cnt.ToString
                ' The parameter is passed by value, so the lookup happens on each call that
                ' arrives with -1. It is set to 0 before the lookup, so a failed lookup, whose
                ' exception is ignored, leaves 0 and nothing is merged.
                If resoFolderIdGD = -1 AndAlso item.ObjectId > 0 Then
                    resoFolderIdGD = 0
                    Dim dalFormLink As IDynamicFormLinkDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(DynamicFormLink).Name), IDynamicFormLinkDAL)
                    Try
                        resoFolderIdGD = dalFormLink.Get(item.ObjectId, False).ResoFolderIdGD
                    Catch ex1 As Exception
                    End Try
                End If

                If resoFolderIdGD > 0 Then
                    Dim objFolder As GEDObjet = ObjetSysteme.GetObjet(resoFolderIdGD, objSession)
                    ' Only a folder whose Supprime flag is "N" contributes its full classification
                    ' code.
                    If Not objFolder Is Nothing AndAlso objFolder.Supprime = "N" Then
                        fieldsToMergeList.Add(tmpField)
                        valuesToMergeList.Add(objFolder.CalendrierConservation.CalendrierCodeClassComplet)
                    End If
                End If
                Return
            Case "codeuniteadm" + cnt.ToString(), "admunitcode" + cnt.ToString()
                If Not item.ObjectForm Is Nothing AndAlso item.ObjectForm.IdUniteAdministrative > 0 Then
                    Dim adminUnit As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, item.ObjectForm.IdUniteAdministrative)
                    If Not adminUnit Is Nothing Then
                        fieldsToMergeList.Add(tmpField)
                        valuesToMergeList.Add(adminUnit.Code)
                    End If
                End If
            Case "descuniteadm" + cnt.ToString(), "admunitdesc" + cnt.ToString()
                If Not item.ObjectForm Is Nothing AndAlso item.ObjectForm.IdUniteAdministrative > 0 Then
                    Dim adminUnit As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, item.ObjectForm.IdUniteAdministrative)
                    If Not adminUnit Is Nothing Then
                        Dim desc = adminUnit.Description
                        If language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(adminUnit.Description2) Then
                            desc = adminUnit.Description2
                        End If

                        fieldsToMergeList.Add(tmpField)
                        valuesToMergeList.Add(desc)
                    End If
                End If

            Case "dureetemps" + cnt.ToString(), "durationtime" + cnt.ToString()
                ' The duration is merged only when a start time is present and MinutesDuration is
                ' positive. For example, 45 minutes gives "45 min".
                If item.StartTime IsNot Nothing AndAlso item.StartTime <> Nothing AndAlso item.MinutesDuration > 0 Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(item.MinutesDuration.ToString() + " min")
                End If
            Case "heuredebut" + cnt.ToString(), "starttime" + cnt.ToString()
                If item.StartTime IsNot Nothing AndAlso item.StartTime <> Nothing Then
                    Dim tmpHour As DateTime = item.StartTime
                    fieldsToMergeList.Add(tmpField)
                    ' ToShortTimeString formats the hour with the current culture's short time
                    ' pattern.
                    valuesToMergeList.Add(tmpHour.ToShortTimeString())
                End If
            ' The unsuffixed labels match only when the name passed in carries no item number.
            ' Names built by BindIncrementalFields always end with one.
            Case "proposepar" + cnt.ToString(), "proposedby" + cnt.ToString(), "proposepar", "proposedby"
                If item.ProposedById > 0 Then
                    Dim councillorName As String = String.Empty
                    ' The councillor is fetched by id through the DAL factory, and only its name
                    ' is merged.
                    Dim Conseiller As Councillor = CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(Councillor).Name), ICouncillorDAL).Get(item.ProposedById)
                    councillorName = councillorName + Conseiller.CouncillorName
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(councillorName)
                End If
            Case "appuyepar" + cnt.ToString(), "supportedby" + cnt.ToString(), "appuyepar", "supportedby"
                If item.SupportedById > 0 Then
                    Dim councillorName As String = String.Empty
                    Dim Conseiller As Councillor = CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(Councillor).Name), ICouncillorDAL).Get(item.SupportedById)
                    councillorName = councillorName + Conseiller.CouncillorName
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(councillorName)
                End If
            ' The wording is trimmed and prefixed with a single space. With wording "Cert." and
            ' number "12" the value is "Cert. 12".
            Case "nocertificatcredit" + cnt.ToString(), "nocreditcertificate" + cnt.ToString(), "nocertificatcredit0", "nocreditcertificate0"
                If Not String.IsNullOrEmpty(item.NoCertificatCredit) Then
                    fieldsToMergeList.Add(tmpField)
                    Dim noCertificatCredit = item.NoCertificatCredit
                    If Not String.IsNullOrEmpty(params.CreditCertificateWording) Then
                        noCertificatCredit = params.CreditCertificateWording.Trim() & " " & noCertificatCredit
                    End If
                    valuesToMergeList.Add(noCertificatCredit)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Get ordrejour file.
    ''' </summary>
    Public Function GetScheduleFile(idScheduleFolder As Long, idconvention As Long, objsession As DALSession, language As String) As Stream
        Dim fileOutput As Stream = Nothing
        Dim fileName As String = "ordrejour.docx"
        ' The comparison is exact and case-sensitive. Only "En-US" selects schedule.docx, and any
        ' other value, including "en-US", selects ordrejour.docx.
        If language = "En-US" Then
            fileName = "schedule.docx"
        End If
        Dim objFichier As Fichier = Fichier.GetFichierByFileName(fileName, idScheduleFolder, idconvention, objsession)
        ' The stream is returned only when a file with a positive ID is found. Otherwise the
        ' result is Nothing, and the caller owns and must dispose any stream returned.
        If objFichier.ID > 0 Then
            If objFichier.VersionCourrante.IdRawData > 0 Then
                fileOutput = New DataFichier().Get(objsession, objFichier.VersionCourrante.IdRawData).Data
            Else
                fileOutput = AlroToUtils.ReadFileFromDisk(objFichier.VersionCourrante.NomFichierUnique)
            End If
        End If
        Return fileOutput
    End Function

#End Region

#Region "Public"

#End Region

#End Region

End Class
