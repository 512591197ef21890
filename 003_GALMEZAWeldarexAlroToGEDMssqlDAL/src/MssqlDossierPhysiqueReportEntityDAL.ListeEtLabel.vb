' Builds and runs filtered queries over dossiers physiques for reports and for label printing,
' turning result rows into DossierPhysiqueReportEntity objects. Both methods start from the
' SQLFETCHDOSSIERPHYSIQUE text with an @IdConvention parameter, append optional AND clauses and
' their parameters according to the arguments, add an ORDER BY, and read rows through
' CreateDossierPhysiqueFromDataReader. The report method makes one entity per row, while the label
' method can make several per row, driven by LabelPosition for the first row and by m_nbrEtiquette
' and m_nbrVC for every row. Commands run on Me.Session's connection and transaction, and any
' failure while reading is logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient

Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Constants"

#End Region

#Region "Fields"
    ''' <summary>
    ''' Shared by every instance; both methods write to it before wrapping an exception.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Functions"
#Region "IDossierPhysiqueReportEntityDAL Implementation"
    ''' <summary>
    ''' Each filter below is appended only when its argument is set, so every clause is added to the
    ''' WHERE of SQLFETCHDOSSIERPHYSIQUE with a leading AND and sent as a named parameter. The
    ''' exception is the unit list, whose ids are written into the text as numbers. The oSession
    ''' argument is only passed on to CreateDossierPhysiqueFromDataReader; the command itself uses
    ''' Me.Session.
    ''' </summary>
    Private Function GetDossierPhysiqueListeRapport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String, ByVal de As String, ByVal a As String,
                                                    ByVal seqDe As String, ByVal seqA As String, ByVal etat() As String, ByVal exemplaire As String, ByVal dateOuvDe As Date, ByVal dateOuvA As Date,
                                                    ByVal UnitAdmList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueListeRapport

        Dim oColDossierPhysique As New List(Of DossierPhysiqueReportEntity)
        Dim oCmd As New SqlCommand
        Dim oDr As SqlDataReader = Nothing
        oCmd.CommandType = CommandType.Text
        oCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(oCmd)

        oCmd.CommandText = SQLFETCHDOSSIERPHYSIQUE
        MssqlCommun.AddParamToCommand(oCmd, "IdConvention", SqlDbType.Int, idConvention)

        ' The range applies only when both bounds are given. typeRapport selects whether it
        ' applies to the title or to the classification code. Any other typeRapport adds no range.
        If de <> "TOUS" And a <> "TOUS" And typeRapport = "Alpha" Then
            oCmd.CommandText &= " and objet.titre between @de and @a"
            MssqlCommun.AddParamToCommand(oCmd, "de", SqlDbType.VarChar, de)
            MssqlCommun.AddParamToCommand(oCmd, "a", SqlDbType.VarChar, a)

        ElseIf de <> "TOUS" And a <> "TOUS" And typeRapport = "Num" Then
            ' Sequence bounds are honoured only together with a "Num" code range. With "Alpha" or
            ' with either bound "TOUS", seqDe and seqA are ignored.
            oCmd.CommandText &= " and CODECLASSIFICATION.CODE between @de and @a"
            MssqlCommun.AddParamToCommand(oCmd, "de", SqlDbType.VarChar, de)
            MssqlCommun.AddParamToCommand(oCmd, "a", SqlDbType.VarChar, a)

            ' Each bound is applied on its own; a missing bound adds no condition.
            If seqDe <> "" Then
                oCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE >= @seqde"
                MssqlCommun.AddParamToCommand(oCmd, "seqde", SqlDbType.VarChar, seqDe)
            End If
            If seqA <> "" Then
                oCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE <= @seqa"
                MssqlCommun.AddParamToCommand(oCmd, "seqa", SqlDbType.VarChar, seqA)
            End If
        End If

        Dim nbrEtat As Integer
        ' Skipped states ("", Nothing, "Tous") do not count, so the first kept state opens the
        ' parenthesis and later ones join it with OR. For {"Actif","Tous","Inactif"} the text
        ' becomes " AND (CALENDRIER.ETAT = @etat1 OR CALENDRIER.ETAT = @etat2)", with @etat1 = 0
        ' and @etat2 = 2.
        For Each Configure As String In etat
            If Configure <> "" And Configure <> Nothing And Configure <> "Tous" Then
                nbrEtat += 1
                If nbrEtat > 1 Then
                    oCmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & nbrEtat
                Else
                    oCmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & nbrEtat
                End If

                If Configure = "Actif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 0)
                ElseIf Configure = "Semi-Actif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 1)
                ElseIf Configure = "Inactif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 2)
                End If
            End If
        Next
        ' The closing parenthesis is added only when at least one state opened the group, so an
        ' all-skipped array leaves the query unchanged.
        If nbrEtat > 0 Then
            oCmd.CommandText &= ")"
        End If


        If exemplaire <> "TOUS" Then
            oCmd.CommandText &= " and Calendrier.Exemplaire = @exemplaire"
            ' "P" is sent as 2, and every other value except "TOUS" is sent as 1.
            If exemplaire = "P" Then
                MssqlCommun.AddParamToCommand(oCmd, "exemplaire", SqlDbType.Int, 2)
            Else
                MssqlCommun.AddParamToCommand(oCmd, "exemplaire", SqlDbType.Int, 1)
            End If
        End If

        ' Nothing here means the default Date, so both bounds must be set for the filter to apply.
        ' BETWEEN includes both ends as passed, with no day added.
        If dateOuvDe <> Nothing And dateOuvA <> Nothing Then
            oCmd.CommandText &= " and SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE between @dateOuvDe and @dateOuvA"
            MssqlCommun.AddParamToCommand(oCmd, "dateOuvDe", SqlDbType.DateTime, dateOuvDe)
            MssqlCommun.AddParamToCommand(oCmd, "dateOuvA", SqlDbType.DateTime, dateOuvA)
        End If

        ' The ids are Long values, so they are written into the text as literals rather than
        ' parameters. The trailing comma is removed afterwards, so {5, 12} gives " AND
        ' OBJET.IDUNITEADMINISTRATIVE IN (5,12)". An empty list adds no filter.
        If UnitAdmList.Count > 0 Then
            Dim unitAdmSelect As New System.Text.StringBuilder()
            unitAdmSelect.Append(" AND OBJET.IDUNITEADMINISTRATIVE IN (")
            For Each unitAdm As Long In UnitAdmList
                unitAdmSelect.Append(unitAdm.ToString() + ",")
            Next
            unitAdmSelect.Remove(unitAdmSelect.Length - 1, 1)
            unitAdmSelect.Append(")")
            oCmd.CommandText &= unitAdmSelect.ToString()
        End If

        ' Any tri other than 1, 2 or 3 leaves the rows unordered.
        Select Case tri
            Case 1 'Alpha
                oCmd.CommandText &= " ORDER BY OBJET.TITRE "
            Case 2 'Num
                oCmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
            Case 3 'DateOuverture
                oCmd.CommandText &= " ORDER BY SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE "
        End Select

        Try
            oDr = oCmd.ExecuteReader()
            While oDr.Read()
                ' Report rows are built with empty display options, the False flag and zero for
                ' the last two arguments, one entity per row.
                oColDossierPhysique.Add(CreateDossierPhysiqueFromDataReader(oSession, oDr, "", "", "", "", False, 0, 0))
            End While
        Catch oExcept As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListeRapport'", oExcept)
            ' The original exception is kept as the inner exception, and its message is appended
            ' to the formatted ERRORMESSAGE.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListeRapport") & oExcept.Message, oExcept)
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            If oDr IsNot Nothing AndAlso Not oDr.IsClosed Then
                oDr.Close()
            End If
        End Try

        Return oColDossierPhysique

    End Function


    ''' <summary>
    ''' Selection works in three layers: an optional explicit list chosen by Choix, then a
    ''' code/sequence range, then state, date and unit filters. The read loop then expands each row
    ''' into label entities.
    ''' </summary>
    Private Function GetDossierPhysiqueLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal deCode As String, ByVal aCode As String, ByVal seqDe As String, ByVal seqA As String, ByVal dateCreationDe As Date,
                                                ByVal dateCreationA As Date, ByVal dateModificationDe As Date, ByVal dateModificationA As Date, ByVal affVolume As String,
                                                ByVal affTitrePlan As String, ByVal affTitrePlanNiv1 As String, ByVal affTitrePlanNiv2 As String, ByVal LabelPosition As Integer,
                                                ByVal unitAdmList As List(Of Long), ByVal selectionMult As List(Of String), ByVal Choix As String, ByVal AnneeDossierRepetitif As Integer, ByVal etat() As String, ByVal sortColumn As String) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueLabel
        ' Holds the per-copy index, from 1 to m_nbrVC, that is passed to
        ' CreateDossierPhysiqueFromDataReader for each extra label.
        Dim VCnbr As Integer 'Valeur les étiquettes top/bottom
        Dim oColDossierPhysique As New List(Of DossierPhysiqueReportEntity)
        Dim oCmd As New SqlCommand
        Dim oDr As SqlDataReader = Nothing
        ' True until the first row is read, so the LabelPosition leading entries are added only
        ' once per call.
        Dim nextPrint As Boolean = True
        oCmd.CommandType = CommandType.Text
        oCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(oCmd)

        oCmd.CommandText = SQLFETCHDOSSIERPHYSIQUE
        MssqlCommun.AddParamToCommand(oCmd, "IdConvention", SqlDbType.Int, idConvention)

        Select Case Choix
            Case "No Sequentiel"
                ' Each selected value gets its own parameter @selId0, @selId1 and so on. For
                ' {"101","205"} the text is " AND (OBJET.ID in (@selId0,@selId1)) ". An empty list
                ' adds no filter.
                If selectionMult.Count > 0 Then
                    Dim nSelect As New System.Text.StringBuilder()
                    Dim idIndex As Integer = 0
                    nSelect.Append(" AND (OBJET.ID in (")
                    For Each noDossierPhysique As String In selectionMult
                        nSelect.Append("@selId" & idIndex & ",")
                        MssqlCommun.AddParamToCommand(oCmd, "selId" & idIndex, SqlDbType.VarChar, noDossierPhysique.ToString())
                        idIndex += 1
                    Next
                    nSelect.Remove(nSelect.Length - 1, 1)
                    nSelect.Append(")) ")
                    oCmd.CommandText &= nSelect.ToString()

                End If
            Case "Code Classification"
                If selectionMult.Count > 0 Then
                    Dim cSelect As New System.Text.StringBuilder()
                    Dim codeIndex As Integer = 0
                    cSelect.Append(" AND (")
                    For Each oitem As String In selectionMult
                        ' Each item is split at its first space into a code and a sequence. With
                        ' no space, Pos is -1, so the whole item is the code and no sequence test
                        ' is added. "A-100 3" gives CODE = "A-100" AND NUMEROSEQUENCE = "3", while
                        ' "A-100 " (trailing space only) gives CODE = "A-100" AND NUMEROSEQUENCE
                        ' IS Null.
                        Dim Pos As Integer = oitem.IndexOf(" ")
                        Dim code As String = Trim(If(Pos >= 0, oitem.Substring(0, Pos), oitem))
                        Dim seq As String = Trim(oitem.Substring(Pos + 1))
                        cSelect.Append(" (CODECLASSIFICATION.CODE = @selCode" & codeIndex)
                        MssqlCommun.AddParamToCommand(oCmd, "selCode" & codeIndex, SqlDbType.VarChar, code)
                        If Pos > 0 Then
                            If seq = "" Then
                                cSelect.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")
                            Else
                                cSelect.Append(" AND CALENDRIER.NUMEROSEQUENCE = @selSeq" & codeIndex)
                                MssqlCommun.AddParamToCommand(oCmd, "selSeq" & codeIndex, SqlDbType.VarChar, seq)
                            End If
                        End If
                        cSelect.Append(") OR ")
                        codeIndex += 1
                    Next
                    ' Each term ends with ") OR ". Removing 4 characters drops the last " OR " but
                    ' keeps its ")", and the appended ")" closes the group opened by " AND (".
                    cSelect.Remove(cSelect.Length - 4, 4)
                    cSelect.Append(")")

                    oCmd.CommandText &= cSelect.ToString()
                End If
        End Select

        ' When both codes and any sequence bound are given, code and sequence are compared as one
        ' concatenated string. For example, deCode "100", seqDe "1", aCode "200", seqA "" gives
        ' BETWEEN "1001" AND "200". The comparison is textual, not numeric.
        If deCode <> "TOUS" And aCode <> "TOUS" And (seqDe <> "" Or seqA <> "") Then
            Dim de As String = deCode & seqDe
            Dim a As String = aCode & seqA
            oCmd.CommandText &= " AND CODECLASSIFICATION.CODE + CALENDRIER.NUMEROSEQUENCE BETWEEN @de AND @a"
            MssqlCommun.AddParamToCommand(oCmd, "de", SqlDbType.VarChar, de)
            MssqlCommun.AddParamToCommand(oCmd, "a", SqlDbType.VarChar, a)

        ElseIf deCode <> "TOUS" And aCode <> "TOUS" Then
            oCmd.CommandText &= " AND CODECLASSIFICATION.CODE BETWEEN @de AND @a"
            MssqlCommun.AddParamToCommand(oCmd, "de", SqlDbType.VarChar, deCode)
            MssqlCommun.AddParamToCommand(oCmd, "a", SqlDbType.VarChar, aCode)

        ElseIf seqDe <> "" Or seqA <> "" Then
            If seqDe <> "" Then
                oCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE >= @seqde"
                MssqlCommun.AddParamToCommand(oCmd, "seqde", SqlDbType.VarChar, seqDe)
            End If
            If seqA <> "" Then
                oCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE <= @seqa"
                MssqlCommun.AddParamToCommand(oCmd, "seqa", SqlDbType.VarChar, seqA)
            End If
        End If

        Dim nbrEtat As Integer
        For Each Configure As String In etat
            If Configure <> "" And Configure <> Nothing And Configure <> "Tous" Then
                nbrEtat += 1
                If nbrEtat > 1 Then
                    oCmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & nbrEtat
                Else
                    oCmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & nbrEtat
                End If

                If Configure = "Actif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 0)
                ElseIf Configure = "Semi-Actif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 1)
                ElseIf Configure = "Inactif" Then
                    MssqlCommun.AddParamToCommand(oCmd, "etat" & nbrEtat, SqlDbType.Int, 2)
                End If
            End If
        Next
        If nbrEtat > 0 Then
            oCmd.CommandText &= ")"
        End If

        ' One day is added to the upper bound so that times during the last selected day still
        ' fall inside BETWEEN. A bound of midnight on day D becomes midnight on D+1.
        If dateCreationDe <> Nothing And dateCreationA <> Nothing Then
            oCmd.CommandText &= " and OBJET.CREELE between @dateCreationDe and @dateCreationA"
            MssqlCommun.AddParamToCommand(oCmd, "dateCreationDe", SqlDbType.DateTime, dateCreationDe)
            MssqlCommun.AddParamToCommand(oCmd, "dateCreationA", SqlDbType.DateTime, dateCreationA.AddDays(1))
        End If

        If dateModificationDe <> Nothing And dateModificationA <> Nothing Then
            oCmd.CommandText &= " and OBJET.MODIFIELE between @dateModificationDe and @dateModificationA"
            MssqlCommun.AddParamToCommand(oCmd, "dateModificationDe", SqlDbType.DateTime, dateModificationDe)
            MssqlCommun.AddParamToCommand(oCmd, "dateModificationA", SqlDbType.DateTime, dateModificationA.AddDays(1))
        End If

        If unitAdmList.Count > 0 Then
            Dim unitAdmSelect As New System.Text.StringBuilder()
            unitAdmSelect.Append(" AND OBJET.IDUNITEADMINISTRATIVE IN (")
            For Each unitAdm As Long In unitAdmList
                unitAdmSelect.Append(unitAdm.ToString() + ",")
            Next
            unitAdmSelect.Remove(unitAdmSelect.Length - 1, 1)
            unitAdmSelect.Append(")")
            oCmd.CommandText &= unitAdmSelect.ToString()
        End If

        ' Every ordering ends with OBJET.ID, so rows with equal leading keys keep a stable order.
        ' Any unrecognised sortColumn sorts by the unit's code.
        If sortColumn = "Classification" Then
            oCmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE, SYGID_DOSSIERPHYSIQUE.VOLUME, OBJET.ID"
        ElseIf sortColumn = "NoSeq" Then
            oCmd.CommandText &= " ORDER BY OBJET.ID"
        ElseIf sortColumn = "Titre" Then
            oCmd.CommandText &= " ORDER BY OBJET.TITRE, OBJET.ID"
        Else
            oCmd.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, OBJET.ID"
        End If

        Try
            oDr = oCmd.ExecuteReader()
            Dim nbrLabel As Integer
            Dim nbrTopBottom As Integer

            While oDr.Read()
                ' Before the first row only, LabelPosition entries of that row are added with the
                ' True flag and index 0. A LabelPosition of 0 or less adds none.
                If nextPrint Then
                    nbrLabel = LabelPosition
                    nbrTopBottom = 1
                    While nbrTopBottom <= nbrLabel
                        oColDossierPhysique.Add(CreateDossierPhysiqueFromDataReader(oSession, oDr, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, True, 0, AnneeDossierRepetitif))
                        nbrTopBottom += 1
                    End While
                    nextPrint = False
                End If

                ' This is the row's first regular label, with index 1. The loops below skip the
                ' pair (1,1) because this call already produced it.
                oColDossierPhysique.Add(CreateDossierPhysiqueFromDataReader(oSession, oDr, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, False, 1, AnneeDossierRepetitif))


                'Remplissage de toutes les étiquettes sauf la première. C'est déjà rempli.
                Dim nbrEtiquette As Integer = m_nbrEtiquette
                ' m_nbrEtiquette and m_nbrVC are read after the call above and give the label
                ' count and the copies per label. With 2 and 3, the pairs
                ' (1,2),(1,3),(2,1),(2,2),(2,3) add five entries, making six per row with VCnbr
                ' 2,3,1,2,3. With m_nbrEtiquette at 0, only the single entry remains.
                nbrTopBottom = 1
                While nbrTopBottom <= nbrEtiquette
                    VCnbr = 1
                    Dim nbrVC As Integer = m_nbrVC
                    While VCnbr <= nbrVC
                        If Not nbrTopBottom = 1 Or Not VCnbr = 1 Then
                            oColDossierPhysique.Add(CreateDossierPhysiqueFromDataReader(oSession, oDr, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, False, VCnbr, AnneeDossierRepetitif))
                        End If
                        VCnbr += 1
                    End While
                    nbrTopBottom += 1
                End While
                ' Reset after each row; unless something changes them before the next row's loops
                ' read them, that row gets only its single entry.
                m_nbrEtiquette = 0
                m_nbrVC = 1
            End While
        Catch oExcept As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueLabel'", oExcept)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueLabel") & oExcept.Message, oExcept)
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            ' The reader is closed only if it was opened and is still open, so a failure in
            ' ExecuteReader, which leaves oDr as Nothing, does not raise a second error here.
            If oDr IsNot Nothing AndAlso Not oDr.IsClosed Then
                oDr.Close()
            End If
        End Try

        Return oColDossierPhysique

    End Function

#End Region


#End Region

End Class
