' Produces the document and PDF pieces of a conversion: it writes PDF bookmarks from page counts,
' checks and fills Word merge fields, joins two Word files, reads a semicolon CSV into a DataTable
' and finds table placeholders. It also renders the approvals of an object's trust list as HTML
' signatures, names and dates. Each approver helper opens its own DAL session, loads the trust
' list by object ID and disposes the session before returning. List order matters: most scans stop
' at the first approver-level entry that has no approval date, so approvals after a pending rank
' are not shown.
Imports Aspose.Pdf.Facades
Imports Aspose.Pdf.Forms
Imports Aspose.Pdf
Imports System.IO
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.TypeDoc
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.TypeDoc
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.Attribute
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.Resource
Imports GALMEZA.Weldarex.AlroTo.Commun.Enumerations
Imports GALMEZA.AntiXSSProtection
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web

Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' Per-attachment record. GetPageDetailedForm reads ItemNumber, DisplayFilename and
    ''' IsDetailedForm to find the bookmark page of a detailed form.
    ''' </summary>
    Private Class AttachmentInfo

        Public ItemNumber As String

        Public Filename As String

        Public DisplayFilename As String

        Public Stream As Stream

        Public IsDetailedForm As Boolean

        Public tmpPDFPath As String

    End Class

    ''' <summary>
    ''' Methode d'insertion des signets dans le PDF
    ''' </summary>
    ''' <param name="MyFileStream">PDF</param>
    ''' <param name="bookMarkInfos">liste des signets a inserer</param>
    ''' <remarks></remarks>
    Public Sub addBookmarkToPDFPreview(MyFileStream As Stream, bookMarkInfos As List(Of String()))
        ' Running total of pages used by earlier entries. Bookmarks are 1-based, so an entry
        ' starts at currentPage + 1.
        Dim currentPage As Integer = 0

        Dim editor As PdfBookmarkEditor
        editor = New PdfBookmarkEditor
        editor.BindPdf(MyFileStream)

        ' Existing bookmarks are removed first, so the PDF ends up with exactly the bookmarks in
        ' bookMarkInfos.
        editor.DeleteBookmarks()

        ' Each entry is (0) the title, (1) its page count as text and (2) the detail flag as text.
        ' For ("A","3","False"), ("B","2","False") and ("C","0","False"), A goes to page 1 and the
        ' total becomes 3. B goes to page 4 and the total becomes 5. C keeps the default page
        ' because it has no pages.
        For Each tagLibelle As String() In bookMarkInfos
            Dim bookmark As Bookmark = New Bookmark
            Dim nbPagesAttachment As Integer = Integer.Parse(tagLibelle(1).ToString())
            Dim addTagContenu As String = tagLibelle(0)
            ' Implicit String-to-Boolean conversion: "True" and "False" work, and text that is
            ' neither a Boolean word nor a number throws.
            Dim addTagIsDetail As Boolean = tagLibelle(2)

            bookmark.Level = 1

            ' currentPage stays 0 until an entry with pages is seen, so leading zero-page entries
            ' also point at page 1.
            If currentPage = 0 Then
                bookmark.PageNumber = 1
            Else
                'Si c'est un document on attribut la page correspondante, si c'est un message on ne recupere pas le numero de page car ce type de document est vide pour un message
                If nbPagesAttachment > 0 Then
                    bookmark.PageNumber = currentPage + 1
                End If

            End If

            bookmark.Title = addTagContenu

            If nbPagesAttachment > 0 Then
                currentPage = currentPage + nbPagesAttachment
            End If

            ' Detail entries are shown bold and red with page 0, which overrides the page set
            ' above. Their page count was already added to currentPage, so following entries still
            ' shift.
            If addTagIsDetail = True Then
                bookmark.BoldFlag = True
                bookmark.TitleColor = System.Drawing.Color.Red
                bookmark.PageNumber = 0
            End If

            editor.CreateBookmarks(bookmark)
        Next


        ' The result is written back into the same stream that was bound.
        editor.Save(MyFileStream)
    End Sub

    ''' <summary>
    ''' Returns True on the first merge field whose name exactly equals either code, and the
    ''' comparison is case-sensitive. With no match, control reaches End Function and the default
    ''' False is returned. The stream is rewound because a caller may already have read it.
    ''' </summary>
    Public Function ValidateFieldsInWord(filestream As Stream, codeFr As String, CodeEn As String) As Boolean
        filestream.Position = 0
        Dim doc = New Aspose.Words.Document(filestream)
        Dim FieldNames As String() = doc.MailMerge.GetFieldNames()

        For Each fname As String In FieldNames
            'Boucler sur le nom de champs pour vérifier si fname est ===cte et ctr
            If fname = codeFr OrElse fname = CodeEn Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes a paragraph break at the end of the first document, then appends the second so that
    ''' it starts on a new page with page numbering restarted. The result goes to a new temporary
    ''' path, and the caller owns that file.
    ''' </summary>
    Public Function AppendWordDocumentsWithSectionBreak(filepath1 As String, filepath2 As String) As String
        Dim docxFilePath As String
        Dim doc As Aspose.Words.Document
        docxFilePath = GetTemporaryFilePath()

        doc = New Aspose.Words.Document(filepath1)
        Dim doc2 As New Aspose.Words.Document(filepath2)
        Dim builder2 As Aspose.Words.DocumentBuilder = New Aspose.Words.DocumentBuilder(doc)
        builder2.MoveToDocumentEnd()
        builder2.Writeln()
        doc2.FirstSection.PageSetup.SectionStart = Aspose.Words.SectionStart.NewPage
        doc2.FirstSection.PageSetup.RestartPageNumbering = True
        doc.AppendDocument(doc2, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
        doc.Save(docxFilePath, Aspose.Words.SaveFormat.Docx)

        ' Both inputs are deleted once the merged file is saved. Deletion errors are swallowed, so
        ' the caller still gets the new path even if a source stays on disk.
        Try
            If File.Exists(filepath1) Then
                File.Delete(filepath1)
            End If
        Catch ex As Exception
        End Try

        Try
            If File.Exists(filepath2) Then
                File.Delete(filepath2)
            End If
        Catch ex As Exception
        End Try

        Return docxFilePath
    End Function

    ''' <summary>
    ''' Returns the page of the first bookmark whose title equals the tag-stripped display name of a
    ''' detailed-form attachment with the given item number. pageNumber starts as Nothing, which is
    ''' 0 for Integer, so 0 means no match.
    ''' </summary>
    Private Function GetPageDetailedForm(ByVal listOfAttachments As List(Of AttachmentInfo), ByVal ListOfbookMarkAttachments As List(Of Bookmark), ByVal pointSchedule As String) As Integer
        Dim pageNumber As Integer = Nothing
        For Each attachementInfo As AttachmentInfo In listOfAttachments
            If attachementInfo.ItemNumber = pointSchedule Then
                For Each bookmark As Bookmark In ListOfbookMarkAttachments
                    ' The display name is HTML-decoded and stripped of tags before being compared
                    ' with the bookmark title: "&lt;b&gt;Form&lt;/b&gt;" becomes "Form". Only
                    ' detailed-form attachments match.
                    If Regex.Replace(HttpUtility.HtmlDecode(attachementInfo.DisplayFilename), "<.*?>", String.Empty) = bookmark.Title AndAlso (attachementInfo.IsDetailedForm = True) Then
                        Return bookmark.PageNumber
                    End If
                Next
            End If
        Next
        Return pageNumber
    End Function

    ''' <summary>
    ''' For every name in lstMergeFields that equals fieldToMerge ignoring case, moves to that merge
    ''' field and inserts valeur as HTML. All four arguments are ByRef, so the caller sees the
    ''' transformed valeur afterwards.
    ''' </summary>
    Private Sub BuildRtfAndImgHtml(ByRef lstMergeFields As String(), ByRef fieldToMerge As String, ByRef valeur As String, ByRef builder As Aspose.Words.DocumentBuilder)

        ' valeur is reused across matches. After the first _img match it already holds the img
        ' tag, and this flag stops it from being wrapped a second time.
        Dim imgntf As Boolean = False


        For Each mergeField As String In lstMergeFields

            If mergeField.ToLower() = fieldToMerge.ToLower() Then    ' If the MergeField was found in the document, proceed

                builder.MoveToMergeField(mergeField)    ' Move to the current MergeField

                ' The order matters. Existing &nbsp; become plain spaces first, and only then do
                ' the «_» placeholders, in all three encodings, become &nbsp;, so they stay
                ' non-breaking.
                valeur = valeur.Replace("&nbsp;", " ")
                valeur = valeur.Replace("&amp;laquo;_&amp;raquo;", "&nbsp;")
                valeur = valeur.Replace("&laquo;_&raquo;", "&nbsp;")
                valeur = valeur.Replace("«_»", "&nbsp;")


                If mergeField.Contains("_img") AndAlso Not imgntf Then
                    valeur = "<img src=" & Chr(34) & valeur & Chr(34) & " />"
                    imgntf = True

                ElseIf mergeField.Contains("_rtf") Then
                    valeur = AntiXSSProtectionService.DecodeHTML(valeur)
                    valeur = valeur.Replace(Aspose.Words.ControlChar.LineBreak, "<br />")
                End If

                ' The True argument makes the inserted HTML take the builder's current formatting
                ' at the merge field.
                builder.InsertHtml(valeur, True)

                ' When the insertion leaves the paragraph with no child nodes, the paragraph is
                ' removed so no empty line remains where the field was.
                If Not builder.CurrentParagraph.HasChildNodes Then   ' Existing empty paragraph with children removed
                    builder.CurrentParagraph.Remove()
                End If

            End If

        Next
    End Sub

    ''' <summary>
    ''' The first line gives the column names, split on ';'. Dots and apostrophes are dropped and
    ''' spaces become underscores, so "Part No. Qty" becomes "Part_No_Qty". Two headers that clean
    ''' to the same name make Columns.Add throw.
    ''' </summary>
    Private Function ConvertCsvToDataTable(fichiercsv As String) As DataTable
        Using rdSv As New IO.StreamReader(fichiercsv)            ' Lecture du fichier
        Dim ligneentete As String = rdSv.ReadLine      ' Lecture de la ligne d'entete
        Dim lst() As String = ligneentete.Split(";")    ' Creation d'un tableau contenant les champs
        Dim tb As New DataTable
        Dim row As DataRow                         ' Creation de la table
        For Each column As String In lst ' Insertion des colonnes dans la table
            column = column.Replace(".", "")
            column = column.Replace("'", "")
            column = column.Replace(" ", "_")
            tb.Columns.Add(column)
        Next
        ' Insertion des lignes dans la table
        While True
            ligneentete = rdSv.ReadLine()
            If ligneentete = String.Empty Then Exit While
            row = tb.NewRow()
            row.ItemArray = ligneentete.Split(";")
            tb.Rows.Add(row)  ' Ajout de la ligne dans la tables
        End While
        Return tb
        End Using
    End Function

    ''' <summary>
    ''' For each table with at least two rows, reads the lower-cased text of the second row. If that
    ''' text contains "_tbl&gt;", the text between the first "&lt;" and the first "&gt;" is added. A
    ''' row "&lt;Items_tbl&gt;" yields "items_tbl", and only one placeholder per row is taken.
    ''' </summary>
    Private Sub SearchForTblFields(ByRef lstFields As List(Of String), doc As Aspose.Words.Document)

        Dim builder As New Aspose.Words.DocumentBuilder(doc)
        Dim nodeCollection As Aspose.Words.NodeCollection = doc.GetChildNodes(Aspose.Words.NodeType.Table, True)

        For Each tbl As Aspose.Words.Tables.Table In nodeCollection

            If Not tbl.Rows Is Nothing AndAlso tbl.Rows.Count > 1 Then

                Dim str As String = tbl.Rows(1).GetText().ToLower()

                If str.Contains("_tbl>") Then
                    Dim firstPos As Integer = str.IndexOf("<")
                    Dim secondPos As Integer = (str.IndexOf(">") - (firstPos + 1))
                    Dim field As String = str.Substring(str.IndexOf("<") + 1, secondPos)
                    lstFields.Add(field)
                End If


            End If


        Next
    End Sub

    ''' <summary>
    ''' Picks the first trust entry with NumberSort equal to rank that is approver-level and has an
    ''' approval date. If no entry qualifies, the EMPTY_VALUE_SIGNATURE default is returned.
    ''' </summary>
    Private Function GetApproverSignature(ID As Long, rank As Integer) As String
        Dim Signature As String = EMPTY_VALUE_SIGNATURE
        Dim mySession = GEDEntite.DALFactory.OpenSession
        Dim dalMembershipProvider As IMembershipProviderDAL = DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "MembershipProvider"), IMembershipProviderDAL)
        Dim lstFileObjectTrustModel = (DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "fileobjecttrustmodel"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL)).GetTrustList(ID)
        Dim fileObjectTrustModel As FileObjectTrustModel = Nothing
        For Each UserRank As FileObjectTrustModel In lstFileObjectTrustModel
            If UserRank.NumberSort = rank AndAlso UserRank.RankLevelApprover Then
                If UserRank.ApprovalDateTime.HasValue Then
                    fileObjectTrustModel = UserRank
                    Exit For
                End If
            End If
        Next
        If Not fileObjectTrustModel Is Nothing Then
            Dim membershipUserData As MembershipUserData = Nothing

            ' With a delegate, the signature comes from the delegate's account, found through
            ' UserData by ID.
            If fileObjectTrustModel.iDDelegateuserApproving > 0 Then
                Dim usernameDelegate As String = UserData.GetUser(mySession, String.Empty, fileObjectTrustModel.iDDelegateuserApproving, 0, False).UserName
                membershipUserData = dalMembershipProvider.GetUser(usernameDelegate)
            Else
                ' The non-delegated user is the matched approver of record.
                membershipUserData = dalMembershipProvider.GetUser(fileObjectTrustModel.Username)
            End If


            If Not String.IsNullOrEmpty(membershipUserData.SignatureJson) Then
                ' The image is taken from "data:image" to the end of the JSON, then closing
                ' braces, brackets and quotes are removed to leave a bare data URI. For example,
                ' ...,"x":"data:image/png;base64,..."} becomes data:image/png;base64,... The JSON
                ' must contain "data:image", because IndexOf would otherwise return -1 and
                ' Substring would throw.
                Dim SignatureImage As String = membershipUserData.SignatureJson.Substring(membershipUserData.SignatureJson.IndexOf("data:image"))
                'remove all special char
                SignatureImage = SignatureImage.Replace("}", [String].Empty)
                SignatureImage = SignatureImage.Replace("]", [String].Empty)
                SignatureImage = SignatureImage.Replace("""", [String].Empty)
                Signature = "<img src=" & Chr(34) & SignatureImage & Chr(34) & " style=""height: 75px;width: 220px;"" /> "
            End If

        End If
        If Not mySession Is Nothing Then mySession.Dispose()
        Return Signature
    End Function

    ''' <summary>
    ''' Uses the same rank selection as GetApproverSignature and reads the "SignatureName" key of
    ''' the signer's signature JSON. If no entry matches or the JSON is empty, the
    ''' EMPTY_VALUE_SIGNATURE default is returned.
    ''' </summary>
    Private Function GetApproverName(ID As Long, rank As Integer) As String
        Dim name As String = EMPTY_VALUE_SIGNATURE
        Dim mySession = GEDEntite.DALFactory.OpenSession
        Dim languageCode As String = String.Empty
        Dim dalMembershipProvider As IMembershipProviderDAL = DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "MembershipProvider"), IMembershipProviderDAL)
        Dim lstFileObjectTrustModel = (DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "fileobjecttrustmodel"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL)).GetTrustList(ID)
        Dim fileObjectTrustModel As FileObjectTrustModel = Nothing
        For Each UserRank As FileObjectTrustModel In lstFileObjectTrustModel
            If UserRank.NumberSort = rank AndAlso UserRank.RankLevelApprover Then
                If UserRank.ApprovalDateTime.HasValue Then
                    fileObjectTrustModel = UserRank
                    Exit For
                End If
            End If
        Next
        If Not fileObjectTrustModel Is Nothing Then
            Dim membershipUserData As MembershipUserData = Nothing
            If fileObjectTrustModel.iDDelegateuserApproving > 0 Then
                Dim userDataDelegatant As UserData = UserData.GetUser(mySession, String.Empty, fileObjectTrustModel.iDDelegateuserApproving, 0, False)
                ' The delegate's Language decides the connecting phrase: a code containing "En-US"
                ' gives English, and anything else gives French.
                languageCode = userDataDelegatant.Language
                membershipUserData = dalMembershipProvider.GetUser(userDataDelegatant.UserName)
            Else
                membershipUserData = dalMembershipProvider.GetUser(fileObjectTrustModel.Username)
            End If
            If Not String.IsNullOrEmpty(membershipUserData.SignatureJson) Then
                Dim jss = New JavaScriptSerializer()
                Dim result As Dictionary(Of Object, Object)
                result = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserData.SignatureJson)
                If result IsNot Nothing Then

                    ' For a delegated approval, the name reads "<delegate name> on behalf of
                    ' <delegator name>". If the delegator account has no signature JSON, the
                    ' default value is kept.
                    If fileObjectTrustModel.iDDelegateuserApproving > 0 Then
                        Dim membershipUserDataDelegant As MembershipUserData = dalMembershipProvider.GetUser(fileObjectTrustModel.Username)
                        If Not String.IsNullOrEmpty(membershipUserDataDelegant.SignatureJson) Then
                            Dim resultDelegant As Dictionary(Of Object, Object)
                            resultDelegant = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserDataDelegant.SignatureJson)
                            Dim resultDelegantName As String = resultDelegant("SignatureName").ToString()
                            Dim onBehalfOf As String = " au nom de "
                            If languageCode.Contains("En-US") Then onBehalfOf = " on behalf of "
                            name = result("SignatureName").ToString() + onBehalfOf + resultDelegantName
                        End If
                    Else

                        name = result("SignatureName").ToString()
                    End If


                End If
            End If
        End If
        If Not mySession Is Nothing Then mySession.Dispose()
        Return name
    End Function

    ''' <summary>
    ''' An empty trust list gives an empty string. Otherwise the signatures are laid out either
    ''' stacked, one table each, or side by side in tables of three.
    ''' </summary>
    Private Function GetAllApproverSignature(idObject As Long, getDate As Boolean, getNameString As Boolean, verticalDisplay As Boolean) As String

        Dim mySession = GEDEntite.DALFactory.OpenSession

        Dim lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel) = (DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "fileobjecttrustmodel"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL)).GetTrustList(idObject)
        Dim dalMembershipProvider As IMembershipProviderDAL = DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "MembershipProvider"), IMembershipProviderDAL)
        Dim result As String = String.Empty
        If lstFileObjectTrustModel.Count > 0 Then
            If verticalDisplay = True Then
                result = CreateVerticalSignatureFromList(lstFileObjectTrustModel, 0, getDate, getNameString, dalMembershipProvider)
            Else
                result = CreateTableFromList(lstFileObjectTrustModel, 0, getDate, getNameString, dalMembershipProvider)
            End If

        Else
            result = String.Empty
        End If
        If Not mySession Is Nothing Then mySession.Dispose()


        Return result
    End Function

    ''' <summary>
    ''' Walks the list in order and skips entries that are not approver-level. Each approved
    ''' approver entry whose account has signature JSON gets its own table: an image row, an
    ''' optional name row and an optional date row. The first approver-level entry without an
    ''' approval date ends the walk. The full date text is shown here, seconds included.
    ''' </summary>
    Private Function CreateVerticalSignatureFromList(lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel), startIndex As Integer, getDate As Boolean, getNameString As Boolean, dalMembershipProvider As IMembershipProviderDAL) As String
        Dim result As String = "<br />"
        Dim languageCode As String = String.Empty
        Dim dataSession As DALSession = GEDEntite.DALFactory.OpenSession
        For Each fileObjectTrustModel As FileObjectTrustModel In lstFileObjectTrustModel

            If fileObjectTrustModel.ApprovalDateTime.HasValue AndAlso fileObjectTrustModel.RankLevelApprover Then
                Dim membershipUserData As MembershipUserData = Nothing


                ' languageCode is only set for delegated entries, and it carries over to later
                ' entries in the loop.
                If fileObjectTrustModel.iDDelegateuserApproving > 0 Then
                    Dim userDataDelegatant As UserData = UserData.GetUser(dataSession, String.Empty, fileObjectTrustModel.iDDelegateuserApproving, 0, False)
                    languageCode = userDataDelegatant.Language
                    membershipUserData = dalMembershipProvider.GetUser(userDataDelegatant.UserName)
                Else
                    membershipUserData = dalMembershipProvider.GetUser(fileObjectTrustModel.Username)
                End If


                If Not String.IsNullOrEmpty(membershipUserData.SignatureJson) Then
                    Dim SignatureImage As String = membershipUserData.SignatureJson.Substring(membershipUserData.SignatureJson.IndexOf("data:image"))
                    'remove all special char
                    SignatureImage = SignatureImage.Replace("}", [String].Empty)
                    SignatureImage = SignatureImage.Replace("]", [String].Empty)
                    SignatureImage = SignatureImage.Replace("""", [String].Empty)
                    result &= "<table style=""width:100%; border:none;""><tr> <td> <img src=" & Chr(34) & SignatureImage + Chr(34) + " style=""height: 75px;width: 220px;"" /></td></tr>"
                    If getNameString Then
                        Dim jss = New JavaScriptSerializer()
                        Dim signatureData As Dictionary(Of Object, Object)
                        signatureData = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserData.SignatureJson)
                        If signatureData IsNot Nothing Then
                            If fileObjectTrustModel.iDDelegateuserApproving > 0 Then
                                Dim membershipUserDataDelegant As MembershipUserData = dalMembershipProvider.GetUser(fileObjectTrustModel.Username)
                                If Not String.IsNullOrEmpty(membershipUserDataDelegant.SignatureJson) Then
                                    Dim resultDelegant As Dictionary(Of Object, Object)
                                    resultDelegant = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserDataDelegant.SignatureJson)
                                    Dim resultDelegantName As String = resultDelegant("SignatureName").ToString()
                                    Dim onBehalfOf As String = " au nom de "
                                    If languageCode.Contains("En-US") Then onBehalfOf = " on behalf of "
                                    result &= "<tr><td>" & signatureData("SignatureName").ToString() & onBehalfOf & resultDelegantName & "</td></tr>"
                                End If
                            Else
                                result &= "<tr><td>" & signatureData("SignatureName").ToString() & "</td></tr>"
                            End If

                        End If
                    End If

                    If getDate Then
                        result &= "<tr><td>" & fileObjectTrustModel.ApprovalDateTime.ToString & "</td></tr>"
                    End If

                    result &= "</table>"

                End If
            ElseIf fileObjectTrustModel.RankLevelApprover Then
                Exit For
            End If
        Next
        If Not dataSession Is Nothing Then dataSession.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Builds one table of up to three approvals starting at startIndex: a row of signature images,
    ''' then optional rows of names and dates. The fetched accounts are kept in
    ''' lstMembershipUserData so that the name row can reuse them in the same order.
    ''' </summary>
    Private Function CreateTableFromList(lstFileObjectTrustModel As SortableBindingList(Of FileObjectTrustModel), startIndex As Integer, getDate As Boolean, getNameString As Boolean, dalMembershipProvider As IMembershipProviderDAL) As String
        Dim approverCount As Integer = 0
        Dim result As String = "<table style=""width:100%; border:none;"">"
        Dim lstMembershipUserData As New List(Of MembershipUserData)
        result &= "<tr>"
        Dim languageCode As String = String.Empty
        Dim dataSession As DALSession = GEDEntite.DALFactory.OpenSession
        ' nextIndex stays at Count unless a fourth candidate entry is reached. Count means no
        ' further table is built.
        Dim nextIndex As Integer = lstFileObjectTrustModel.Count
        For j = startIndex To (lstFileObjectTrustModel.Count - 1)  ' PARSE all user ranked
            If approverCount < 3 Then


                ' Only approved approver-level entries are used, and the first approver-level
                ' entry without a date ends the scan. Non-approver entries are passed over.
                If lstFileObjectTrustModel(j).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(j).RankLevelApprover() Then

                    Dim membershipUserData As MembershipUserData = Nothing

                    If lstFileObjectTrustModel(j).iDDelegateuserApproving > 0 Then
                        Dim userDataDelegatant As UserData = UserData.GetUser(dataSession, String.Empty, lstFileObjectTrustModel(j).iDDelegateuserApproving, 0, False)
                        languageCode = userDataDelegatant.Language
                        membershipUserData = dalMembershipProvider.GetUser(userDataDelegatant.UserName)
                    Else
                        membershipUserData = dalMembershipProvider.GetUser(lstFileObjectTrustModel(j).Username)
                    End If

                    ' Added before the signature check, so this list holds one account per
                    ' approved entry even when an account has no signature and gets no image cell.
                    lstMembershipUserData.Add(membershipUserData)


                    If Not String.IsNullOrEmpty(membershipUserData.SignatureJson) Then
                        Dim SignatureImage As String = membershipUserData.SignatureJson.Substring(membershipUserData.SignatureJson.IndexOf("data:image"))
                        'remove all special char
                        SignatureImage = SignatureImage.Replace("}", [String].Empty)
                        SignatureImage = SignatureImage.Replace("]", [String].Empty)
                        SignatureImage = SignatureImage.Replace("""", [String].Empty)
                        result &= "<td> <img src=" & Chr(34) & SignatureImage & Chr(34) + " style=""height: 75px;width: 220px;"" /></td> "
                        ' Only entries that produced an image count toward the limit of three in
                        ' this row.
                        approverCount += 1
                    End If
                Else

                    If lstFileObjectTrustModel(j).RankLevelApprover Then Exit For

                End If
            Else
                nextIndex = j
                Exit For
            End If
        Next


        result &= "</tr>"
        If getNameString Then
            approverCount = 0
            Dim i As Integer = startIndex
            Dim userIndex As Integer = 0
            result &= "<tr>"
            ' Walks the list again from startIndex and pairs each approved approver entry with the
            ' next stored account. This works because the first loop appended accounts in the same
            ' order and under the same condition.
            While i < lstFileObjectTrustModel.Count AndAlso approverCount < 3 AndAlso userIndex < lstMembershipUserData.Count

                If lstFileObjectTrustModel(i).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(i).RankLevelApprover Then


                    Dim membershipUserData As MembershipUserData = lstMembershipUserData(userIndex)
                    userIndex += 1



                    Dim jss = New JavaScriptSerializer()
                    Dim signatureData As Dictionary(Of Object, Object) = Nothing
                    If Not String.IsNullOrEmpty(membershipUserData.SignatureJson) Then signatureData = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserData.SignatureJson)
                    If signatureData IsNot Nothing Then

                        If (lstFileObjectTrustModel(i).iDDelegateuserApproving > 0) Then
                            Dim membershipUserDataDelegant As MembershipUserData = dalMembershipProvider.GetUser(lstFileObjectTrustModel(i).Username)
                            If Not String.IsNullOrEmpty(membershipUserDataDelegant.SignatureJson) Then
                                Dim resultDelegant As Dictionary(Of Object, Object)
                                resultDelegant = jss.Deserialize(Of Dictionary(Of Object, Object))(membershipUserDataDelegant.SignatureJson)
                                Dim resultDelegantName As String = resultDelegant("SignatureName").ToString()
                                Dim onBehalfOf As String = " au nom de "
                                If languageCode.Contains("En-US") Then onBehalfOf = " on behalf of "
                                result &= "<td style=""vertical-align: top;"">" & signatureData("SignatureName").ToString() & onBehalfOf & resultDelegantName & "</td>"
                                approverCount += 1
                            End If
                        Else
                            result &= "<td style=""vertical-align: top;"">" & signatureData("SignatureName").ToString() & "</td>"
                            approverCount += 1
                        End If

                    End If
                ElseIf lstFileObjectTrustModel(i).RankLevelApprover Then
                    Exit While
                End If

                i += 1
            End While
            result &= "</tr>"
        End If

        If getDate Then
            approverCount = 0
            Dim i As Integer = startIndex
            result &= "<tr>"
            While i < lstFileObjectTrustModel.Count AndAlso approverCount < 3

                If lstFileObjectTrustModel(i).ApprovalDateTime.HasValue AndAlso lstFileObjectTrustModel(i).RankLevelApprover Then

                    ' The date text is cut at its last colon, which removes the seconds, so a
                    ' value ending in hh:mm:ss ends in hh:mm.
                    Dim dateString As String = lstFileObjectTrustModel(i).ApprovalDateTime.ToString()
                    dateString = dateString.Substring(0, dateString.LastIndexOf(":"))
                    result &= "<td>" & dateString & "</td>"
                    approverCount += 1
                ElseIf lstFileObjectTrustModel(i).RankLevelApprover Then
                    Exit While
                End If

                i += 1
            End While
            result &= "</tr>"
        End If


        result &= "</table>"

        ' Each further block of three goes into its own table by recursion from the next index.
        ' With seven approved approver entries at the start of the list, this gives tables of 3, 3
        ' and 1. The recursion ends when a pass adds no signature or no entry follows the third
        ' signature of this pass.
        If approverCount > 0 Then
            startIndex = nextIndex
            If startIndex < lstFileObjectTrustModel.Count Then
                result &= CreateTableFromList(lstFileObjectTrustModel, startIndex, getDate, getNameString, dalMembershipProvider)
            End If
        End If
        If Not dataSession Is Nothing Then dataSession.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Returns the approval date, without seconds, of the first entry with NumberSort equal to rank
    ''' that has a date. The loop does not check approver level, but a date is only returned if that
    ''' entry is approver-level; otherwise the EMPTY_VALUE default is kept.
    ''' </summary>
    Private Function GetApprovalDateTime(ID As Long, rank As Integer) As String
        Dim dateString As String = EMPTY_VALUE

        Dim mySession = GEDEntite.DALFactory.OpenSession
        Dim lstFileObjectTrustModel = (DirectCast(GEDEntite.DALFactory.GetDAL(mySession, "fileobjecttrustmodel"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL)).GetTrustList(ID)
        Dim fileObjectTrustModel As FileObjectTrustModel = Nothing
        For Each UserRank As FileObjectTrustModel In lstFileObjectTrustModel
            If UserRank.NumberSort = rank Then
                If UserRank.ApprovalDateTime.HasValue Then
                    fileObjectTrustModel = UserRank
                    Exit For
                End If
            End If
        Next
        If Not fileObjectTrustModel Is Nothing Then
            If fileObjectTrustModel.ApprovalDateTime.HasValue AndAlso fileObjectTrustModel.RankLevelApprover Then
                dateString = fileObjectTrustModel.ApprovalDateTime.ToString()
                dateString = dateString.Substring(0, dateString.LastIndexOf(":"))
            End If
        End If
        If Not mySession Is Nothing Then mySession.Dispose()
        Return dateString
    End Function


End Class
