' Fills Word templates through Aspose merge fields and handles several PDF tasks. FillValuesFields
' turns a form template and submitted "{name=value}" text into two lists of field codes and
' values. ReplaceMergeFields takes such lists, with a title, a description and metadata, writes
' them into the merge fields, tables or document end of a .docx, and saves it over itself. In both
' methods the two lists grow and shrink together, so a value's index always matches its code's
' index. The other members stand alone: trials on fixed files, reading a bookmarked Word table,
' merging temporary PDFs, and rebuilding a PDF's bookmarks from title and page-count pairs.
Imports System.IO
Imports Aspose.Words
Imports Aspose.Words.Tables
Imports Aspose.Words.MailMerging
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Drawing
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.AntiXSSProtection

Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' Both ByRef lists are replaced with new lists, so anything the caller put in them is lost.
    ''' The method works in three passes: seed values from the template's controls, overlay the
    ''' pairs parsed from fieldToSplit, then rename "_rtf" fields and either pad or drop empty
    ''' values. noCreditCertificateValue is written only when an entry's code equals
    ''' paramCreditCertificateCode and its value is real; otherwise it keeps the caller's value.
    ''' </summary>
    Public Sub FillValuesFields(ByVal dynamicFormTemplate As DynamicForm, ByVal fieldToSplit As String, ByVal fillEmptyFields As Boolean, ByVal proposePar As String, ByVal appuyePar As String, ByVal proposedBy As String, ByVal supportedBy As String, ByRef controlsList As List(Of String), ByRef valuesList As List(Of String), ByVal countFor As String, ByVal countAgainst As String, ByVal countAbstention As String, ByVal resultVote As String, ByVal resultVote2 As String, ByVal isBilingualCouncil As Boolean, ByVal paramCreditCertificateCode As String, ByRef noCreditCertificateValue As String, ByVal objectId As Long, ByVal params As Parametres, Optional ByVal generateSignature As Boolean = True)
        Dim aIndex As Integer = 0
        Dim controlStartIndex As Integer = 0
        Dim controlEndIndex As Integer = 0
        Dim controlToInsert As String = String.Empty
        Dim controlName As String
        Dim valueToReplace As String
        Dim controlIndex As Integer
        Dim valuesListIdx As Integer = 0
        Dim jsonList As List(Of String)
        Dim dataStringIdx As Integer = 0
        controlsList = New List(Of String)()
        valuesList = New List(Of String)()
        Dim newContent As String = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(fieldToSplit)
        ' The non-breaking space is replaced first so that "<p>&nbsp;</p>" becomes "<p> </p>",
        ' which the next line turns into a line break.
        newContent = newContent.Replace("&nbsp;", " ")
        newContent = newContent.Replace("<p> </p>", "<br>")
        ' Removes the escaped opening paragraph tag that follows an rtf field's "=", so the parsed
        ' value starts directly with its content.
        newContent = newContent.Replace("_rtf=&lt;p&gt;", "_rtf=")
        Dim approverSignatureVerif As Boolean = False

        ' The session is opened before the Try so that the Finally can always dispose it. Its only
        ' use is the IsApproveProcessStarted check.
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim dalFileObjectTrustModel As IFileObjectTrustModelDAL = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "fileobjecttrustmodel"), IFileObjectTrustModelDAL)
        Try

        ' With no template nothing is parsed, both lists come back empty and
        ' noCreditCertificateValue is untouched.
        If Not dynamicFormTemplate Is Nothing Then
            If fillEmptyFields Then
                For Each ctrl As DynamicFormControl In dynamicFormTemplate.Controls
                    ' Every control starts from EMPTY_VALUE. The three vote counts fall back to
                    ' String.Empty instead, and the final padding pass turns that into EMPTY_VALUE
                    ' as well.
                    valueToReplace = EMPTY_VALUE

                    If ctrl.Code = "ProposePar" AndAlso Not String.IsNullOrEmpty(proposePar) Then
                        valueToReplace = proposePar

                    ElseIf ctrl.Code = "AppuyePar" AndAlso Not String.IsNullOrEmpty(appuyePar) Then
                        valueToReplace = appuyePar

                    ElseIf ctrl.Code = "ProposedBy" AndAlso Not String.IsNullOrEmpty(proposedBy) Then
                        valueToReplace = proposedBy

                    ElseIf ctrl.Code = "SupportedBy" AndAlso Not String.IsNullOrEmpty(supportedBy) Then
                        valueToReplace = supportedBy

                    ElseIf ((ctrl.Code = "VotePour0") OrElse (ctrl.Code = "VoteFor0")) Then
                        If Not String.IsNullOrEmpty(countFor) Then
                            valueToReplace = countFor
                        Else
                            valueToReplace = String.Empty
                        End If
                    ElseIf ((ctrl.Code = "VoteContre0") OrElse (ctrl.Code = "VoteAgainst0")) Then
                        If Not String.IsNullOrEmpty(countAgainst) Then
                            valueToReplace = countAgainst
                        Else
                            valueToReplace = String.Empty
                        End If
                    ElseIf ctrl.Code = "VoteAbstention0" Then
                        If Not String.IsNullOrEmpty(countAbstention) Then
                            valueToReplace = countAbstention
                        Else
                            valueToReplace = String.Empty
                        End If
                    ElseIf ctrl.Code = "DescriptifResultatVote0" AndAlso Not String.IsNullOrEmpty(resultVote) Then
                        valueToReplace = resultVote
                    ElseIf ctrl.Code = "ResultVoteDescription0" AndAlso Not String.IsNullOrEmpty(resultVote2) Then
                        valueToReplace = resultVote2
                    ElseIf ctrl.Code.Contains("PfApproverSignature") OrElse ctrl.Code.Contains("CpSignatureApprobateur") Then
                        ' The last character of the code is taken as the approver's rank, so
                        ' "PfApproverSignature2" asks for approver 2. A code that does not end in
                        ' a digit makes CInt throw.
                        valueToReplace = GetApproverSignature(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                        ' Seeing any approver-signature control blocks the SignatureAuto entry
                        ' added after the loop.
                        approverSignatureVerif = True
                    ElseIf ctrl.Code.Contains("PfApproverName") OrElse ctrl.Code.Contains("CpNomApprobateur") Then
                        valueToReplace = GetApproverName(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                    ElseIf ctrl.Code.Contains("PfApprovalDate") OrElse ctrl.Code.Contains("CpDateApprobation") Then
                        valueToReplace = GetApprovalDateTime(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                    End If

                    ' A hidden control is kept only if its code is one of the listed council or
                    ' approval codes; every visible control is kept.
                    If (ctrl.Hidden = False OrElse ctrl.Code = "ProposePar" OrElse ctrl.Code = "ProposedBy" OrElse ctrl.Code = "AppuyePar" OrElse ctrl.Code = "SupportedBy" OrElse ctrl.Code = "VotePour0" OrElse ctrl.Code = "VoteFor0" OrElse ctrl.Code = "VoteContre0" OrElse ctrl.Code = "VoteAgainst0" OrElse ctrl.Code = "VoteAbstention0" OrElse ctrl.Code = "DescriptifResultatVote0" OrElse ctrl.Code = "ResultVoteDescription0" OrElse ctrl.Code.Contains("PfApproverSignature") OrElse ctrl.Code.Contains("CpSignatureApprobateur") OrElse ctrl.Code.Contains("PfApprovalDate") OrElse ctrl.Code.Contains("CpDateApprobation") OrElse ctrl.Code.Contains("PfApproverName") OrElse ctrl.Code.Contains("CpNomApprobateur")) Then
                        controlsList.Add(ctrl.Code)
                        valuesList.Add(valueToReplace)
                        ' Each French or English code is followed by its counterpart. The
                        ' counterpart takes its own argument when that is non-empty and otherwise
                        ' copies the first value. For example, ProposePar "A" with proposedBy
                        ' empty adds ProposedBy = "A". A template that holds both codes adds each
                        ' one twice, and later lookups find only the first entry.
                        If isBilingualCouncil Then
                            Select Case ctrl.Code
                                Case "ProposePar"
                                    controlsList.Add("ProposedBy")
                                    If Not String.IsNullOrEmpty(proposedBy) Then
                                        valueToReplace = proposedBy
                                    End If
                                    valuesList.Add(valueToReplace)
                                Case "ProposedBy"
                                    controlsList.Add("ProposePar")
                                    If Not String.IsNullOrEmpty(proposePar) Then
                                        valueToReplace = proposePar
                                    End If
                                    valuesList.Add(valueToReplace)
                                Case "AppuyePar"
                                    controlsList.Add("SupportedBy")
                                    If Not String.IsNullOrEmpty(supportedBy) Then
                                        valueToReplace = supportedBy
                                    End If
                                    valuesList.Add(valueToReplace)
                                Case "SupportedBy"
                                    controlsList.Add("AppuyePar")
                                    If Not String.IsNullOrEmpty(appuyePar) Then
                                        valueToReplace = appuyePar
                                    End If
                                    valuesList.Add(valueToReplace)
                                ' Both vote codes of a pair read the same count argument, so the
                                ' counterpart simply repeats the value. VoteAbstention0 has no
                                ' counterpart.
                                Case "VotePour0"
                                    controlsList.Add("VoteFor0")
                                    valuesList.Add(valueToReplace)
                                Case "VoteFor0"
                                    controlsList.Add("VotePour0")
                                    valuesList.Add(valueToReplace)
                                Case "VoteContre0"
                                    controlsList.Add("VoteAgainst0")
                                    valuesList.Add(valueToReplace)
                                Case "VoteAgainst0"
                                    controlsList.Add("VoteContre0")
                                    valuesList.Add(valueToReplace)
                                Case "DescriptifResultatVote0"
                                    controlsList.Add("ResultVoteDescription0")
                                    'Pas touche à l'anglais sauf si c'est vraiment vide
                                    If Not String.IsNullOrEmpty(resultVote2) Then
                                        valueToReplace = resultVote2
                                    End If
                                    valuesList.Add(valueToReplace)
                                Case "ResultVoteDescription0"
                                    controlsList.Add("DescriptifResultatVote0")
                                    If Not String.IsNullOrEmpty(resultVote) Then
                                        valueToReplace = resultVote
                                    End If
                                    valuesList.Add(valueToReplace)
                            End Select
                        End If
                    End If
                Next

                'Fill the SignatureAuto field when automatic signature is enabled and the approval process has started
                If generateSignature AndAlso params.SignatureAutomatique AndAlso Not approverSignatureVerif AndAlso dalFileObjectTrustModel.IsApproveProcessStarted(objectId) Then
                    ' AndAlso stops at the first false test, so the database check runs only when
                    ' the other three conditions hold.
                    valueToReplace = GetAllApproverSignature(objectId, params.AfficherDate, params.AfficherNomTexte, params.AffichageSignature1)
                    controlsList.Add("SignatureAuto")
                    valuesList.Add(valueToReplace)
                End If
            Else
                ' Without padding, only approver fields are seeded. Everything else comes from the
                ' parsed content.
                valueToReplace = EMPTY_VALUE
                For Each ctrl As DynamicFormControl In dynamicFormTemplate.Controls
                    If ctrl.Code.Contains("PfApproverSignature") OrElse ctrl.Code.Contains("CpSignatureApprobateur") Then
                        approverSignatureVerif = True
                        valueToReplace = GetApproverSignature(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                        controlsList.Add(ctrl.Code)
                        valuesList.Add(valueToReplace)
                    ElseIf ctrl.Code.Contains("PfApproverName") OrElse ctrl.Code.Contains("CpNomApprobateur") Then
                        valueToReplace = GetApproverName(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                        controlsList.Add(ctrl.Code)
                        valuesList.Add(valueToReplace)
                    ElseIf ctrl.Code.Contains("ApprovalDate") OrElse ctrl.Code.Contains("DateApprobation") Then
                        valueToReplace = GetApprovalDateTime(objectId, CInt(ctrl.Code.Substring(ctrl.Code.Length - 1)))
                        controlsList.Add(ctrl.Code)
                        valuesList.Add(valueToReplace)
                    End If
                Next

                'Fill the SignatureAuto field when automatic signature is enabled and the approval process has started
                If generateSignature AndAlso params.SignatureAutomatique AndAlso Not approverSignatureVerif AndAlso dalFileObjectTrustModel.IsApproveProcessStarted(objectId) Then
                    valueToReplace = GetAllApproverSignature(objectId, params.AfficherDate, params.AfficherNomTexte, params.AffichageSignature1)
                    controlsList.Add("SignatureAuto")
                    valuesList.Add(valueToReplace)
                End If
            End If

            ' Holds the JSON data of the dynamic tables in the order they appear. Each placeholder
            ' met in the loop below takes the next entry through dataStringIdx.
            jsonList = JsonDataStringBuilder.StoreDataLists(newContent)

            ' Reads each "{name=value}" pair from the submitted content. The loop always runs at
            ' least once, and it ends when no "}" is left or the position after the last "}"
            ' reaches the final character.
            Do
                ' Worked example: for "{a=1}{b=2}" the first pass gives start 1 and end 4, so it
                ' reads "a=1". The next pass starts at 5, gives start 6 and end 9, and reads
                ' "b=2". aIndex then becomes 10, which is not below 9, so the loop stops.
                controlStartIndex = newContent.IndexOf("{", aIndex)
                controlStartIndex += 1
                controlEndIndex = newContent.IndexOf("}", aIndex)
                If controlEndIndex < 0 Then
                    Exit Do
                End If
                Dim dataLength As Integer = controlEndIndex - controlStartIndex
                ' When the next "{" comes after the "}", the length comes out negative, so the
                ' pair is skipped.
                If dataLength > -1 Then
                    controlToInsert = newContent.Substring(controlStartIndex, dataLength)
                    ' The split happens at the first "=", so a value may itself contain "=". A
                    ' pair with no "=" at all makes the Substring throw.
                    Dim index As Integer = controlToInsert.IndexOf("=")
                    controlName = controlToInsert.Substring(0, index)
                    index = index + 1
                    valueToReplace = controlToInsert.Substring(index, controlToInsert.Length - index)

                    'This portion of code allow to replace the JSON string data of a dynamic table by its corresponding json string data
                    ' The purpose is to avoid that something appear like that : {tberd456=undefined} 
                    ' which is an illegal character for the parsing of object.
                    If valueToReplace.Equals("""" + JsonDataStringBuilder.CONST_DATA_STRING + """") Then
                        valueToReplace = jsonList(dataStringIdx)
                        dataStringIdx = dataStringIdx + 1
                    End If

                    ' IndexOf finds only the first entry with this name, so only that one is
                    ' overwritten.
                    controlIndex = controlsList.IndexOf(controlName)

                    ' Names the template did not seed are appended. Approver fields keep the
                    ' values computed in the first pass whatever the content says; every other
                    ' existing entry is overwritten.
                    If controlIndex = -1 Then
                        controlsList.Add(controlName)
                        valuesList.Add(valueToReplace)
                    ElseIf Not controlName.Contains("CpDateApprobation") AndAlso
                    Not controlName.Contains("PfApprovalDate") AndAlso
                    Not controlName.Contains("CpSignatureApprobateur") AndAlso
                    Not controlName.Contains("PfApproverSignature") AndAlso
                    Not controlName.Contains("PfApproverName") AndAlso
                    Not controlName.Contains("CpNomApprobateur") Then
                        valuesList(controlIndex) = valueToReplace
                    End If
                End If

                aIndex = controlEndIndex + 1
            Loop While aIndex < newContent.Length - 1

            Dim tmpValuesList As List(Of String) = Nothing

            If Not dynamicFormTemplate Is Nothing AndAlso fillEmptyFields Then
                For Each ctrl As DynamicFormControl In dynamicFormTemplate.Controls
                    ' A template code such as "X_rtf" renames the first plain "X" entry to
                    ' "X_rtf". ReplaceMergeFields then inserts it as HTML rather than merging it
                    ' as plain text.
                    If ctrl.Code.Contains("_rtf") Then
                        Dim field As String = ctrl.Code.Replace("_rtf", String.Empty)
                        Dim index As Integer = controlsList.IndexOf(field)

                        If index > -1 Then
                            controlsList(index) = ctrl.Code
                        End If
                    End If
                Next

                ' valuesListIdx follows the loop position, so controlsList(valuesListIdx) is the
                ' code that belongs to flVal. Because the check sits in an ElseIf, empty values
                ' never reach the credit-certificate test. If several entries match, the last one
                ' wins.
                tmpValuesList = New List(Of String)
                For Each flVal As String In valuesList
                    If String.IsNullOrEmpty(flVal) Then
                        flVal = EMPTY_VALUE
                    ElseIf controlsList(valuesListIdx) = paramCreditCertificateCode AndAlso (Not flVal = EMPTY_VALUE AndAlso Not flVal = EMPTY_VALUE_SIGNATURE) Then
                        noCreditCertificateValue = flVal
                    End If

                    tmpValuesList.Add(flVal)
                    valuesListIdx = valuesListIdx + 1
                Next

                valuesList = tmpValuesList

            ElseIf dynamicFormTemplate IsNot Nothing AndAlso fillEmptyFields = False Then
                For Each ctrl As DynamicFormControl In dynamicFormTemplate.Controls
                    If ctrl.Code.Contains("_rtf") Then
                        Dim field As String = ctrl.Code.Replace("_rtf", String.Empty)
                        Dim index As Integer = controlsList.IndexOf(field)

                        If index > -1 Then
                            controlsList(index) = ctrl.Code
                        End If
                    End If
                Next

                'List to delete the amovible controls not filled
                Dim newControlList As List(Of String) = New List(Of String)()
                tmpValuesList = New List(Of String)

                For Each flVal As String In valuesList
                    'Add the controls value impacted by Amovible to the list
                    If Not String.IsNullOrEmpty(flVal) Then
                        tmpValuesList.Add(flVal)
                        newControlList.Add(controlsList(valuesListIdx))

                        If controlsList(valuesListIdx) = paramCreditCertificateCode AndAlso (Not flVal = EMPTY_VALUE AndAlso Not flVal = EMPTY_VALUE_SIGNATURE) Then
                            noCreditCertificateValue = flVal
                        End If
                    End If

                    valuesListIdx = valuesListIdx + 1
                Next

                valuesList = tmpValuesList
                controlsList = newControlList
            End If
        End If
        Finally
            ' Runs even if parsing throws, for example on a pair with no "=".
            session.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the .docx at filePath, applies every code/value pair, and saves the result as Docx
    ''' over the same path. CSPvaluesList is read at each position of CSPcontrolsList, so it must be
    ''' at least as long.
    ''' </summary>
    Public Sub ReplaceMergeFields(ByVal filePath As String, ByVal title As String, ByVal description As String, ByVal instanceMetaList As InstanceMetadonneeList, ByVal CSPcontrolsList As List(Of String), ByVal CSPvaluesList As List(Of String))
        Dim controlsList As New List(Of String)
        Dim valuesList As New List(Of String)
        Dim index As Integer = 0
        Dim doc As Document = New Document(filePath)
        ' The title is placed under all six codes and the description under both languages' codes.
        ' These are not added to existingControlNames, so a metadata entry with the same name
        ' lands later in the list and loses to them at the IndexOf lookup.
        controlsList.Add("TitreObjet")
        valuesList.Add(title)
        controlsList.Add("TitleObject")
        valuesList.Add(title)
        controlsList.Add("TitreDansOrdreDuJour0")
        valuesList.Add(title)
        controlsList.Add("TitleInSchedule0")
        valuesList.Add(title)
        controlsList.Add("TitreDansSeance0")
        valuesList.Add(title)
        controlsList.Add("TitleInCouncilSession0")
        valuesList.Add(title)
        controlsList.Add("DescriptionObjet")
        valuesList.Add(description)
        controlsList.Add("DescriptionObject")
        valuesList.Add(description)

        ' Only metadata and CSP names are tracked, so the first metadata entry with a given name
        ' wins over later metadata and over a CSP entry of the same name. Entries with empty
        ' values are skipped and do not reserve their name.
        Dim existingControlNames As List(Of String) = New List(Of String)

        For Each meta As InstanceMetadonnee In instanceMetaList
            If Not String.IsNullOrEmpty(meta.Valeur) AndAlso existingControlNames.IndexOf(meta.Nom) = -1 Then
                controlsList.Add(meta.Nom)
                valuesList.Add(meta.Valeur)
                existingControlNames.Add(meta.Nom)
            End If
        Next

        For Each ctrl As String In CSPcontrolsList
            If Not String.IsNullOrEmpty(CSPvaluesList.Item(index)) AndAlso
               existingControlNames.IndexOf(ctrl) = -1 Then
                controlsList.Add(ctrl)
                valuesList.Add(CSPvaluesList.Item(index))
                existingControlNames.Add(ctrl)
            End If
            index = index + 1
        Next

        If Not controlsList Is Nothing AndAlso controlsList.Count > 0 Then
            For Each valueItem In valuesList
                If valueItem Is Nothing Then
                    valueItem = String.Empty
                End If
            Next

            ' Each key is routed by the text it contains. Because the value comes from the key's
            ' first index, a duplicated key is applied again with that same first value.
            For Each key As String In controlsList
                Dim theValue As String = valuesList(controlsList.IndexOf(key))
                If key.Contains("_rtf") OrElse key.Contains("_img") Then
                    ' A new builder and a fresh list of field names are made for each key, since
                    ' earlier insertions may already have replaced fields.
                    Dim builder As DocumentBuilder = New DocumentBuilder(doc)
                    Dim fieldNameList() As String = doc.MailMerge.GetFieldNames()
                    BuildRtfAndImgHtml(fieldNameList, key, theValue, builder)

                ElseIf key.Contains("_tbl") Then
                    ' All tables, including nested ones, are collected again for each key, so
                    ' tables inserted for earlier keys are included.
                    Dim allTables As NodeCollection = doc.GetChildNodes(NodeType.Table, True)
                    BuildAndSendTableToWord(allTables, key, theValue, doc)

                ElseIf key.Contains("PfApproverSignature") OrElse key.Contains("CpSignatureApprobateur") OrElse key.ToLower.Contains("titredansseance") OrElse key.ToLower.Contains("titleincouncilsession") OrElse key.ToLower.Contains("titredansordredujour") OrElse key.ToLower.Contains("titleinschedule") Then
                    Dim builder As DocumentBuilder = New DocumentBuilder(doc)
                    If builder.MoveToMergeField(key) Then
                        builder.InsertHtml(theValue, False)
                    End If

                ElseIf key.Contains("SignatureAuto") Then
                    ' The automatic signature block needs no merge field. It is always appended at
                    ' the end of the document, using the builder's formatting.
                    Dim builder As DocumentBuilder = New DocumentBuilder(doc)
                    builder.MoveToDocumentEnd()
                    builder.InsertHtml(theValue, True)
                Else
                    ' Any other key is merged as plain text into every merge field with that name.
                    doc.MailMerge.Execute(New String() {key}, New Object() {theValue})
                End If
            Next
        End If

        ' Running the merge once more with empty arrays applies RemoveUnusedFields, which strips
        ' the merge fields that no key filled before the save.
        doc.MailMerge.CleanupOptions = MailMergeCleanupOptions.RemoveUnusedFields
        controlsList = New List(Of String)
        valuesList = New List(Of String)

        doc.MailMerge.Execute(controlsList.ToArray, valuesList.ToArray)
        doc.Save(filePath, Aspose.Words.SaveFormat.Docx)
    End Sub

    ''' <summary>
    ''' Trial routine that inserts HTML at the "RichText" merge field of a fixed document, then
    ''' saves the result under a new name.
    ''' </summary>
    Public Sub InsertRichText(ByVal richText As String)
        Dim doc As Document = New Document("D:\Expérimentation Aspose.docx")
        Dim builder As DocumentBuilder = New DocumentBuilder(doc)
        builder.MoveToMergeField("RichText")
        builder.InsertHtml(richText, True)
        doc.MailMerge.Execute(New String() {"RichText"}, New Object() {richText})
        doc.Save("D:\Expérimentation Aspose with texte riche.docx", Aspose.Words.SaveFormat.Docx)
    End Sub

    ''' <summary>
    ''' Trial routine that builds a bordered nbLignes by nbColonnes table at the "InsertTableau"
    ''' merge field. The DataTable's columns and empty rows only set how many cells are written.
    ''' </summary>
    Public Sub InsertTableau(ByVal nbLignes As Long, ByVal nbColonnes As Long)
        Dim doc As Document = New Document("D:\Expérimentation Aspose.docx")
        Dim candidatesTable As DataTable = New DataTable("candidatelist")
        Dim builder As DocumentBuilder = New DocumentBuilder(doc)
        Dim nbTmpColonnes As Long = nbColonnes
        Dim nbTmpLignes As Long = nbLignes
        Dim index As Integer = 0

        'Creating Table Columns
        While nbTmpColonnes > 0
            candidatesTable.Columns.Add("Column" + index.ToString)
            index = index + 1
            nbTmpColonnes = nbTmpColonnes - 1
        End While

        'Creating Table Rows
        While nbTmpLignes > 0
            candidatesTable.Rows.Add()
            nbTmpLignes = nbTmpLignes - 1
        End While

        builder.MoveToMergeField("InsertTableau")
        builder.StartTable()

        builder.CellFormat.Borders.Color = Color.Black
        builder.CellFormat.Borders.LineStyle = LineStyle.Single
        index = 0

        For Each row As DataRow In candidatesTable.Rows
            For Each column As DataColumn In candidatesTable.Columns

                builder.InsertCell()
                ' The counter is never reset between rows, so the cell texts run on continuously.
                ' For 2 rows and 3 columns the first row reads Valeur0 to Valeur2 and the second
                ' row Valeur3 to Valeur5.
                builder.Write("Valeur" + index.ToString)
                index = index + 1
            Next

            builder.EndRow()
        Next

        builder.EndTable()

        doc.MailMerge.Execute(New String() {"candidatelist"}, New Object() {candidatesTable})

        doc.Save("D:\Expérimentation Aspose avec tableau.docx", Aspose.Words.SaveFormat.Docx)
    End Sub

    Public Sub ModifierTableau()
        Dim Doc As Document = New Document("D:\Expérimentation Aspose avec tableau.docx")
    End Sub

    ''' <summary>
    ''' Trial routine that signs page 1 of a fixed PDF with a PKCS#7 signature read from a .pfx
    ''' file, shows an image as its visible appearance, and writes the signed copy to a new file.
    ''' </summary>
    Public Sub AjouterSignature()
        Dim doc As Aspose.Pdf.Document = New Aspose.Pdf.Document("D:\pdfSansSignature.pdf")

        Using pdfDoc As Aspose.Pdf.Document = New Aspose.Pdf.Document("D:\pdfSansSignature.pdf")
            Using pdfSign As Aspose.Pdf.Facades.PdfFileSignature = New Aspose.Pdf.Facades.PdfFileSignature(pdfDoc)
                Dim pk7 As Aspose.Pdf.Forms.PKCS7 = New Aspose.Pdf.Forms.PKCS7("D:\Signature\SignataireTest.pfx", "<PFX_PASSWORD>")
                'Add signature to first page
                pdfSign.SignatureAppearance = "D:\Signature\Signature.jpg"
                ' The System.Drawing rectangle places the visible signature at x 300, y 100, 400
                ' wide and 200 high.
                pdfSign.Sign(1, True, New Rectangle(300, 100, 400, 200), pk7)
                pdfSign.Save("D:\pdfAvecSignature.pdf")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Trial routine that places the image from the stream at the "InsertImage" merge field, sized
    ''' 200 by 200 points.
    ''' </summary>
    Public Sub InsertImage(ByVal file As Stream)
        Dim doc As Document = New Document("D:\Expérimentation Aspose.docx")
        Dim builder As DocumentBuilder = New DocumentBuilder(doc)
        builder.MoveToMergeField("InsertImage")
        ' The stream is rewound so that a stream the caller has already read is still inserted
        ' from its first byte.
        file.Position = 0
        builder.InsertImage(file, 200, 200)
        doc.Save("D:\Expérimentation Aspose avec image.docx", Aspose.Words.SaveFormat.Docx)
    End Sub

    ''' <summary>
    ''' Appends every row of a Word table to tblWord, header row included, so tblWord must already
    ''' have at least as many columns as the widest row.
    ''' </summary>
    Public Sub GetTableFromWord(ByVal file As Stream, ByVal code As String, ByRef tblWord As DataTable)
        Dim document As New Document(file)

        ' Drops the last "_" and everything after it: "Costs_tbl" looks up the bookmark "Costs". A
        ' code with no "_" makes Substring throw, and a missing bookmark leaves nothing to look
        ' up.
        code = code.Substring(0, code.LastIndexOf("_"))
        Dim table As Table = CType(document.Range.Bookmarks(code).BookmarkStart.GetAncestor(NodeType.Table), Table)

        For Each row As Row In table.Rows
            Dim newRow As DataRow = tblWord.NewRow()
            Dim index As Integer = 0

            For Each cell As Cell In row.Cells
                ' A cell's range text ends with the cell-end mark, so its last character is
                ' removed.
                newRow(index) = cell.Range.Text.Substring(0, cell.Range.Text.Length - 1)
                index = index + 1
            Next

            tblWord.Rows.Add(newRow)
        Next
    End Sub

    ''' <summary>
    ''' Joins the temporary PDFs, in list order, into a new temporary file and returns that file's
    ''' path. It then deletes the inputs, ignoring any deletion error so that one locked file does
    ''' not stop the others from being removed.
    ''' </summary>
    Function concatenateTempPDF(ByVal tmpFileList As List(Of String)) As String
        Dim newFilePath As String = GetTemporaryFilePath()
        Dim fileEditor As Aspose.Pdf.Facades.PdfFileEditor = New Aspose.Pdf.Facades.PdfFileEditor()
        fileEditor.Concatenate(tmpFileList.ToArray(), newFilePath)

        For Each tmpFile In tmpFileList
            Try
                If File.Exists(tmpFile) Then
                    File.Delete(tmpFile)
                End If
            Catch ex As Exception
            End Try
        Next

        Return newFilePath
    End Function

    ''' <summary>
    ''' Sert lors d'exportation pdf pour créer les bookmark d'allant dans le menu gauche de la visionneuse de pdf.
    ''' </summary>
    ''' <param name="MyFileStream">Fichier pdf à ajouter le bookmark.</param>
    ''' <param name="bookMarkInfos">LIste de fichiers (titre, nombre de pages).</param>
    Sub addBookmarkToSearchPDF(ByVal MyFileStream As Stream, ByVal bookMarkInfos As List(Of String()))
        ' Holds the last page covered by the bookmarks created so far. The next bookmark points
        ' just past it.
        Dim pageBoundaryValue As Integer = 0
        Dim bookmarksEditor As Aspose.Pdf.Facades.PdfBookmarkEditor = New Aspose.Pdf.Facades.PdfBookmarkEditor()

        bookmarksEditor.BindPdf(MyFileStream)
        ' Existing bookmarks are removed first, so the PDF ends up with only the bookmarks built
        ' here, all at level 1.
        bookmarksEditor.DeleteBookmarks()

        For Each bkInfo As String() In bookMarkInfos
            Dim bk As Aspose.Pdf.Facades.Bookmark = New Aspose.Pdf.Facades.Bookmark()
            ' Integer.Parse throws when the page count is not an integer. Worked example: ("A",3),
            ' ("B",2), ("C",0), ("D",1) gives A on page 1, B on page 4 and D on page 6. C gets no
            ' page set and leaves the boundary at 5.
            Dim numberPage As Integer = Integer.Parse(bkInfo(1).ToString())
            Dim bkTitle As String = bkInfo(0)

            bk.Level = 1

            'If it's the first bookmark, then set its page to 1.
            If pageBoundaryValue = 0 Then
                bk.PageNumber = 1
            ElseIf numberPage > 0 Then
                'Else, if at least 1 page need to be added, we set the page number to upper limit + 1.
                bk.PageNumber = pageBoundaryValue + 1
            End If

            bk.Title = bkTitle

            'Increase the value of the boundary page for the next bookmark.
            If numberPage > 0 Then
                pageBoundaryValue = pageBoundaryValue + numberPage
            End If

            bookmarksEditor.CreateBookmarks(bk)
        Next

        ' Saves into the same stream it was bound to, so the caller's stream must be writable.
        bookmarksEditor.Save(MyFileStream)
    End Sub

End Class
