' Prepares Aspose.Words minutes documents whose merge fields repeat once per item. FindMergeField
' looks for the first known field name ending in 0 and puts the builder there.
' CreateContinuousTable clones the row holding a start node, and CreateNoContinuousTable clones
' the whole table. CreateIncrementalFields then renames matching fields in document order so each
' copy gets its own number, which means it only gives distinct numbers once the cloning has been
' done. BindNotIncrementalField appends to two parallel lists, a field name and its value, for
' fields that occur once.
Imports System.Globalization

Imports Aspose
Imports Aspose.Email
Imports Aspose.Words
Imports Aspose.Words.Tables
Imports Aspose.Words.Fields
Imports Aspose.Words.Saving
Imports Aspose.Words.Drawing

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Constants
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Essentials
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' Tries a fixed list of template names in order, usually a French name followed by its English
    ''' equivalent, and stops at the first one present. Only one field is handled per call: a
    ''' template holding both NoReso0 and VoteFor0 matches NoReso0 only. Returns False when no name
    ''' in the list is found.
    ''' </summary>
    Private Function FindMergeField(ByRef builder As Words.DocumentBuilder) As Boolean

        Dim mergeFieldfound = False

        '1- Texte_de_Reso
        If builder.MoveToMergeField("TexteReso0") Then
            ' Aspose's MoveToMergeField removes the field it moves to, so the same field is
            ' inserted again at the cursor. This keeps the template field in place while leaving
            ' the builder positioned on it.
            builder.InsertField(" MERGEFIELD TexteReso0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("TextReso0") Then
            builder.InsertField(" MERGEFIELD TextReso0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '2- Titre_dans_Séance
        ElseIf builder.MoveToMergeField("TitreDansSeance0") Then
            builder.InsertField(" MERGEFIELD TitreDansSeance0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("TitleInCouncilSession0") Then
            builder.InsertField(" MERGEFIELD  TitleInCouncilSession0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '3- Titre_dans_Ordre_du_jour
        ElseIf builder.MoveToMergeField("TitreDansOrdreDuJour0") Then
            builder.InsertField(" MERGEFIELD  TitreDansOrdreDuJour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("TitleInSchedule0") Then
            builder.InsertField(" MERGEFIELD TitleInSchedule0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '4- No_Reso
        ElseIf builder.MoveToMergeField("NoReso0") Then
            builder.InsertField(" MERGEFIELD NoReso0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '5- Titre_Section_Ordre_du_Jour
        ElseIf builder.MoveToMergeField("TitreSectionOrdreDuJour0") Then
            builder.InsertField(" MERGEFIELD TitreSectionOrdreDuJour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("TitleSectionSchedule0") Then
            builder.InsertField(" MERGEFIELD TitleSectionSchedule0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '6- Num_dans_Ordre_du_jour
        ElseIf builder.MoveToMergeField("NumDansOrdreDuJour0") Then
            builder.InsertField(" MERGEFIELD  NumDansOrdreDuJour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NumInSchedule0") Then
            builder.InsertField(" MERGEFIELD NumInSchedule0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '7- Num_Titre_dans_Ordre_du_jour
        ElseIf builder.MoveToMergeField("NumTitreDansOrdreDuJour0") Then
            builder.InsertField(" MERGEFIELD NumTitreDansOrdreDuJour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NumTitleInSchedule0") Then
            builder.InsertField(" MERGEFIELD NumTitleInSchedule0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '8- Num_Titre_dans_Séance
        ElseIf builder.MoveToMergeField("NumTitreDansSeance0") Then
            builder.InsertField(" MERGEFIELD  NumTitreDansSeance0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NumTitleInCouncilSession0") Then
            builder.InsertField(" MERGEFIELD NumTitleInCouncilSession0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '9- Num_Titre_Section_Ordre_du_Jour
        ElseIf builder.MoveToMergeField("NumTitreSectionOrdreDuJour0") Then
            builder.InsertField(" MERGEFIELD  NumTitreSectionOrdreDuJour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NumTitleSectionSchedule0") Then
            builder.InsertField(" MERGEFIELD NumTitleSectionSchedule0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '10- NSOJ
        ElseIf builder.MoveToMergeField("NSOJ0") Then
            builder.InsertField(" MERGEFIELD NSOJ0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '11- NSS
        ElseIf builder.MoveToMergeField("NSS0") Then
            builder.InsertField(" MERGEFIELD NSS0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '12- Description_du_vote
        ElseIf builder.MoveToMergeField("DescriptifResultatVote0") Then
            builder.InsertField(" MERGEFIELD DescriptifResultatVote0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("ResultVoteDescription0") Then
            builder.InsertField(" MERGEFIELD ResultVoteDescription0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '13- Vote_Abstention
        ElseIf builder.MoveToMergeField("VoteAbstention0") Then
            builder.InsertField(" MERGEFIELD VoteAbstention0 \* MERGEFORMAT ")
            mergeFieldfound = True
            '14- Vote_contre
        ElseIf builder.MoveToMergeField("VoteContre0") Then
            builder.InsertField(" MERGEFIELD VoteContre0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("VoteAgainst0") Then
            builder.InsertField(" MERGEFIELD VoteAgainst0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '15- Vote_pour
        ElseIf builder.MoveToMergeField("VotePour0") Then
            builder.InsertField(" MERGEFIELD VotePour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("VoteFor0") Then
            builder.InsertField(" MERGEFIELD VoteFor0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '16- Description_Unité_Administrative
        ElseIf builder.MoveToMergeField("DescUniteAdm0") Then
            builder.InsertField(" MERGEFIELD DescUniteAdm0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("AdmUnitDesc0") Then
            builder.InsertField(" MERGEFIELD AdmUnitDesc0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '17- Code_Unité_Administrative
        ElseIf builder.MoveToMergeField("CodeUniteAdm0") Then
            builder.InsertField(" MERGEFIELD CodeUniteAdm0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("AdmUnitCode0") Then
            builder.InsertField(" MERGEFIELD AdmUnitCode0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '18- Commentaire_Avant_Reso
        ElseIf builder.MoveToMergeField("CommentaireAvantReso0") Then
            builder.InsertField(" MERGEFIELD CommentaireAvantReso0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("CommentBeforeReso0") Then
            builder.InsertField(" MERGEFIELD CommentBeforeReso0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '19- Commentaire_Apres_Reso
        ElseIf builder.MoveToMergeField("CommentaireApresReso0") Then
            builder.InsertField(" MERGEFIELD CommentaireApresReso0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("CommentAfterReso0") Then
            builder.InsertField(" MERGEFIELD CommentAfterReso0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '20- Durée
        ElseIf builder.MoveToMergeField("DureeTemps0") Then
            builder.InsertField(" MERGEFIELD DureeTemps0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("DurationTime0") Then
            builder.InsertField(" MERGEFIELD DurationTime0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '21- Heure_Début
        ElseIf builder.MoveToMergeField("HeureDebut0") Then
            builder.InsertField(" MERGEFIELD HeureDebut0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("StartTime0") Then
            builder.InsertField(" MERGEFIELD StartTime0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '22- Liste_membres_abstention 
        ElseIf builder.MoveToMergeField("ListeMembresAbstention0") Then
            builder.InsertField(" MERGEFIELD ListeMembresAbstention0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("MembersListAbstention0") Then
            builder.InsertField(" MERGEFIELD MembersListAbstention0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '23- Liste_membres_contre 
        ElseIf builder.MoveToMergeField("ListeMembresContre0") Then
            builder.InsertField(" MERGEFIELD ListeMembresContre0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("MembersListAgainst0") Then
            builder.InsertField(" MERGEFIELD MembersListAgainst0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '24- Liste_membres_pour
        ElseIf builder.MoveToMergeField("ListeMembresPour0") Then
            builder.InsertField(" MERGEFIELD ListeMembresPour0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("MembersListFor0") Then
            builder.InsertField(" MERGEFIELD MembersListFor0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '25- NoDossierGD
        ElseIf builder.MoveToMergeField("NoDossierGD0") Then
            builder.InsertField(" MERGEFIELD NoDossierGD0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NumberFolderGD0") Then
            builder.InsertField(" MERGEFIELD NumberFolderGD0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '26- NotePersonnelle
        ElseIf builder.MoveToMergeField("NotePersonnelle0") Then
            builder.InsertField(" MERGEFIELD NotePersonnelle0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("PersonalNote0") Then
            builder.InsertField(" MERGEFIELD PersonalNote0 \* MERGEFORMAT ")
            mergeFieldfound = True

            '27- NoCertificatCredit
        ElseIf builder.MoveToMergeField("NoCertificatCredit0") Then
            builder.InsertField(" MERGEFIELD NoCertificatCredit0 \* MERGEFORMAT ")
            mergeFieldfound = True
        ElseIf builder.MoveToMergeField("NoCreditCertificate0") Then
            builder.InsertField(" MERGEFIELD NoCreditCertificate0 \* MERGEFORMAT ")
            mergeFieldfound = True
        End If

        ' True means the builder now sits at one of the listed fields.
        Return mergeFieldfound
    End Function

    ''' <summary>
    ''' On return, startNode is the ancestor where the climb stopped. The row stays as the caller
    ''' passed it when no enclosing Row is found, and otherwise ends on the last inserted copy.
    ''' </summary>
    Private Sub CreateContinuousTable(ByRef startNode As Words.Node, ByRef row As Words.Tables.Row, ByVal nbrResolutions As Integer, ByVal tableAjustToContent As Boolean)

        ' The loop moves to the parent before testing, so startNode itself is never checked, and
        ' the climb stops at the first Row or at the Body.
        Do
            startNode = startNode.ParentNode
        Loop While Not startNode.NodeType = Words.NodeType.Row AndAlso Not startNode.NodeType = Words.NodeType.Body

        If (startNode.NodeType = Words.NodeType.Row) Then
            row = CType(startNode, Words.Tables.Row)
        End If

        If row IsNot Nothing Then
            ' Autofit runs before the snapshot is taken, so every copy inherits the refreshed
            ' column widths.
            If tableAjustToContent Then
                '--------------------------------------------------------------------
                'Rafraichir la taille de la ligne du tableau (Ajuster à son contenu)
                '--------------------------------------------------------------------
                row.ParentTable.AutoFit(Words.Tables.AutoFitBehavior.AutoFitToContents)
            End If
            'Clonage de la premiere ligne
            Dim tempCloneRow As Words.Tables.Row = CType(CType(row, Words.Node).Clone(True), Words.Tables.Row)

            ' Adds nbrResolutions - 1 copies of the original row's snapshot. For example, 3 gives
            ' two clones and three identical rows in total, while 0 or 1 adds nothing. Each copy
            ' is a deep clone, so it carries its own cells and merge fields.
            For i As Integer = 1 To (nbrResolutions - 1)
                '------------------------------------------------------------------
                'Clonage et Insertion des nouvelles lignes dans le futur tableau 
                'pour accueillir les résolutions sur le même tableau continu.
                '------------------------------------------------------------------
                Dim cloneRow As Words.Tables.Row = CType(CType(tempCloneRow, Words.Node).Clone(True), Words.Tables.Row)
                ' The copy is inserted right after the current row in the same table.
                CType(row, Words.Node).ParentNode.InsertAfter(cloneRow, row)
                ' Advancing row to the new copy keeps the copies in insertion order rather than
                ' stacking each new one directly under the original.
                row = cloneRow
            Next
        End If

    End Sub

    ''' <summary>
    ''' Works like CreateContinuousTable but climbs to the enclosing Table and duplicates the whole
    ''' table nbrItems - 1 times. The table parameter ends on the last copy, or keeps the caller's
    ''' value when the start node is not inside a table.
    ''' </summary>
    Private Sub CreateNoContinuousTable(ByRef startNode As Words.Node, ByRef row As Words.Tables.Row, ByRef table As Words.Tables.Table, ByRef dstDoc As Words.Document, ByVal nbrItems As Integer)
        ' As in the row variant, the climb starts at the parent and stops at the first Table or at
        ' the Body.
        Do
            startNode = startNode.ParentNode
        Loop While Not startNode.NodeType = Words.NodeType.Table AndAlso Not startNode.NodeType = Words.NodeType.Body

        If (startNode.NodeType = Words.NodeType.Table) Then
            table = CType(startNode, Words.Tables.Table)
        End If

        If table IsNot Nothing Then
            'Clonage du premier tableau
            Dim tempCloneTable As Words.Tables.Table = CType(CType(table, Words.Node).Clone(True), Words.Tables.Table)

            ' With nbrItems = 3, the body ends up as table, paragraph, copy, paragraph, copy.
            For i As Integer = 1 To (nbrItems - 1)
                '------------------------------------------------------------------
                'Clonage et Insertion des nouvelles tableaux après chaque tableau 
                'pour accueillir les sujets sur le même document.
                '------------------------------------------------------------------
                Dim cloneTable = (CType(CType(tempCloneTable, Words.Node).Clone(True), Words.Tables.Table))

                ' The clone goes in first and the new paragraph second, both after the current
                ' table, so the paragraph lands between the table and its copy. This keeps the
                ' copies as separate tables instead of placing them directly next to each other.
                CType(table, Words.Node).ParentNode.InsertAfter(cloneTable, table)
                'Inserer nouveau paragraphe
                CType(table, Words.Node).ParentNode.InsertAfter(New Words.Paragraph(dstDoc), table)

                ' Later copies are inserted after this one, which preserves their order.
                table = cloneTable
            Next
        End If

    End Sub

    ''' <summary>
    ''' Renames repeated merge fields so each occurrence carries its position number. It runs only
    ''' when a row or table was found by a cloning step, and it scans the whole document rather than
    ''' just that table.
    ''' </summary>
    Private Sub CreateIncrementalFields(ByRef table As Words.Tables.Table, ByRef row As Words.Tables.Row, ByRef dstDoc As Words.Document, ByVal lstControlIncremental As List(Of String))

        Dim macroFieldToFindLower As String

        If table IsNot Nothing OrElse row IsNot Nothing Then
            macroFieldToFindLower = String.Empty
            For Each macroField As String In lstControlIncremental

                macroFieldToFindLower = macroField.ToLower()

                ' The counter restarts at 1 for each name in the list, so each field family is
                ' numbered independently.
                Dim index As Integer = 1

                ' The field starts are gathered once per name, in document order, before any
                ' renaming for that name happens.
                Dim lst As Words.NodeCollection = dstDoc.GetChildNodes(Words.NodeType.FieldStart, True)
                For Each fieldStart As Words.Fields.FieldStart In lst

                    ' MergeField wraps the field start so its Name can be read and rewritten.
                    Dim mf As New MergeField(fieldStart)


                    ' The match is case-insensitive. For names containing 0, every "0" is dropped
                    ' and the counter is appended: three NoReso0 fields become NoReso1, NoReso2
                    ' and NoReso3. A renamed field no longer matches its original list entry.
                    If mf.Name.ToLower = macroFieldToFindLower AndAlso macroField.Contains("0") Then
                        ' Replace removes all zeros in the name, not just the trailing one, and it
                        ' uses the field's own casing.
                        Dim macro As String = mf.Name.Replace("0", "")
                        mf.Name = macro & index.ToString()
                        index += 1

                    ElseIf mf.Name.ToLower = macroFieldToFindLower Then


                        ' Among names without a 0, only these four receive a numeric suffix; any
                        ' other match is left unchanged. For example, two ProposePar fields become
                        ' ProposePar1 and ProposePar2.
                        If macroFieldToFindLower = "proposepar" OrElse macroFieldToFindLower = "appuyepar" OrElse macroFieldToFindLower = "proposedby" OrElse macroFieldToFindLower = "supportedby" Then
                            mf.Name &= index.ToString()
                            index += 1
                        End If

                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each call adds at most one name/value pair, and it always adds to both lists together so
    ''' their indexes stay aligned. The original casing of tmpField is the name stored, even though
    ''' matching is done on the lowercase form.
    ''' </summary>
    Private Sub BindNotIncrementalField(ByVal tmpField As String,
                                     ByRef fieldsToMergeList As List(Of String), ByRef valuesToMergeList As List(Of String),
                                     ByVal objCouncil As CouncilSession, ByVal allMembersList As SortableBindingList(Of Councillor),
                                     ByVal listMembersFormat As String, ByVal listMemberstmpFields As List(Of String),
                                     ByVal printDate As String, ByVal language As String, ByVal params As Parametres)

        Dim macroFieldToFindLower = tmpField.ToLower()

        ' Every case lists a French name and its English equivalent, except the two mayor cases,
        ' which keep separate names because they default to different languages.
        Select Case macroFieldToFindLower
            ' This case adds nothing when the session date is null. Otherwise, the date is written
            ' as day month year, or as month day, year when language is exactly "En-US".
            Case "dateseance", "councilsessiondate"
                If objCouncil.CouncilSessionDate IsNot Nothing Then
                    Dim strFormat As String = "d MMMM yyyy"
                    If language = "En-US" Then strFormat = "MMMM d, yyyy"

                    ' CultureInfo supplies the localised month name for the chosen language code.
                    ' A code it does not recognise makes the constructor throw.
                    Dim cultureInfo = New CultureInfo(language)
                    Dim sessionDate As Date = objCouncil.CouncilSessionDate.Value
                    ' The formatted date is used as a composite format string, with the day suffix
                    ' from GetSuffixDate passed as its {0} argument.
                    Dim strSessionDate As String = String.Format(sessionDate.ToString(strFormat, cultureInfo), Weldarex.AlroTo.Commun.AlroToUtils.GetSuffixDate(sessionDate.Day.ToString(), language))

                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(strSessionDate)
                End If
            ' The second-language text replaces the primary one only when language equals the
            ' configured second language and that text is not empty. This pair is always added,
            ' even when the value is empty.
            Case "dateheureseance", "councilsessiondatetime"
                Dim tmpDateTimeMeeting As String = objCouncil.DateTimeMeeting
                If (language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(objCouncil.DateTimeMeeting2)) Then
                    tmpDateTimeMeeting = objCouncil.DateTimeMeeting2
                End If

                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(tmpDateTimeMeeting)
            Case "president"
                ' President, director general, clerk and assistant clerk are added only when they
                ' are not empty, so an empty value produces no pair for that field.
                If Not String.IsNullOrEmpty(objCouncil.SessionPresident) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(objCouncil.SessionPresident)
                End If
            Case "directeurgeneral", "generaldirector"
                If Not String.IsNullOrEmpty(objCouncil.GeneralDirector) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(objCouncil.GeneralDirector)
                End If
            Case "greffier", "clerk"
                If Not String.IsNullOrEmpty(objCouncil.Clerk) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(objCouncil.Clerk)
                End If
            Case "greffieradjoint", "assistantclerk"
                If Not String.IsNullOrEmpty(objCouncil.AssistantClerk) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(objCouncil.AssistantClerk)
                End If
            ' The language choice follows the same rule as the meeting date-time, but here the
            ' pair is skipped when the chosen text is empty.
            Case "autrespresences", "otherpresences"
                Dim tmpOtherPresences As String = objCouncil.OtherPresences
                If (language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(objCouncil.OtherPresences2)) Then
                    tmpOtherPresences = objCouncil.OtherPresences2
                End If
                If Not String.IsNullOrEmpty(tmpOtherPresences) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(tmpOtherPresences)
                End If
            ' The assembly type always adds a pair, whatever its value.
            Case "typeassemblee", "assemblytype"
                Dim tmpAssemblyTypeTitle As String = objCouncil.AssemblyTypeTitle
                If (language = params.CSP_Language_2 AndAlso Not String.IsNullOrEmpty(objCouncil.AssemblyTypeTitle2)) Then
                    tmpAssemblyTypeTitle = objCouncil.AssemblyTypeTitle2
                End If

                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(tmpAssemblyTypeTitle)
            ' All three member lists are built by ListOfCouncillors with the same format, field
            ' list, member pool and language. They differ only in the member list type and the
            ' subset passed: none for all members, or the session's present or absent list.
            Case "listemembres", "memberslist"
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncil.ListOfCouncillors(MemberListType.AllMembers,
                                                                   listMembersFormat,
                                                                   listMemberstmpFields,
                                                                   Nothing,
                                                                   False, allMembersList, language, params))
            Case "listemembrespresents", "memberslistpresent"
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncil.ListOfCouncillors(MemberListType.PresentMembers,
                                                                   listMembersFormat,
                                                                   listMemberstmpFields,
                                                                   objCouncil.MembersListPresent,
                                                                   False, allMembersList, language, params))
            Case "listemembresabsents", "memberslistabsent"
                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(objCouncil.ListOfCouncillors(MemberListType.AbsentMembers,
                                                                   listMembersFormat,
                                                                   listMemberstmpFields,
                                                                   objCouncil.MembersListAbsent,
                                                                   False, allMembersList, language, params))
            ' CDate parses printDate using the current culture and throws when the text is not a
            ' date. Date.MinValue is treated as no print date, and no pair is added in that case.
            Case "dateimpression", "printdate"
                Dim tmpPrintDate As Date = CDate(printDate)
                If tmpPrintDate <> Date.MinValue Then
                    Dim strFormat As String = "d MMMM yyyy"
                    If language = "En-US" Then strFormat = "MMMM d, yyyy"

                    Dim cultureInfo = New CultureInfo(language)
                    Dim strPrintDate As String = String.Format(tmpPrintDate.ToString(strFormat, cultureInfo), Weldarex.AlroTo.Commun.AlroToUtils.GetSuffixDate(tmpPrintDate.Day.ToString(), language))

                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(strPrintDate)
                End If
            ' This case defaults to French and switches to English only for a bilingual council
            ' with "En-US". For example, a substitute mayor becomes "substitute mayor".
            Case "maireoumairesuppleant"
                Dim tmpStrValue As String = "maire"
                If objCouncil.IsSubstituteMayor Then tmpStrValue = "maire suppléant"
                ' Because the first If may already have set the English value, the second test
                ' cannot also fire on it.
                If params.IsBilingualCouncil AndAlso language = "En-US" Then
                    If tmpStrValue = "maire" Then tmpStrValue = "mayor"
                    If tmpStrValue = "maire suppléant" Then tmpStrValue = "substitute mayor"
                End If

                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(tmpStrValue)
            ' This is the mirror of the previous case: it defaults to English and switches to
            ' French only for a bilingual council with "Fr-CA".
            Case "mayororsubstitutemayor"
                Dim tmpStrValue As String = "mayor"
                If objCouncil.IsSubstituteMayor Then tmpStrValue = "substitute mayor"
                If params.IsBilingualCouncil AndAlso language = "Fr-CA" Then
                    If tmpStrValue = "mayor" Then tmpStrValue = "maire"
                    If tmpStrValue = "substitute mayor" Then tmpStrValue = "maire suppléant"
                End If

                fieldsToMergeList.Add(tmpField)
                valuesToMergeList.Add(tmpStrValue)
            ' The session number is added only when it is not empty.
            Case "numeroseance", "sessionnumber"
                If Not String.IsNullOrEmpty(objCouncil.CouncilNumber) Then
                    fieldsToMergeList.Add(tmpField)
                    valuesToMergeList.Add(objCouncil.CouncilNumber)
                End If
            ' Names without a case leave both lists untouched, so callers can pass every template
            ' field name through this method.
            Case Else
                Exit Sub
        End Select

    End Sub

End Class
