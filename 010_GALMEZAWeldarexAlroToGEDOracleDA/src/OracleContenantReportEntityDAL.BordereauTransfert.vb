' Builds the row list for a transfer slip (bordereau de transfert) report. It runs two Oracle
' queries in turn, a detailed pass "D" and then a summary pass "S", and appends both results to
' one list. Each query is a base SQL constant extended with optional filter clauses, and each
' parameter is added in the same order as its placeholder text. Consecutive rows with the same
' container number and administrative unit code form a group. Rows failing the document type or
' retention rule filters are dropped, and rows with another rule get an extra "Autre" row. Each
' group is padded with blank rows to a multiple of nbrItemsByPage, with the type document and
' responsable lists, held in class fields, joined onto the group's first row.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client

Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL
    Implements IContenantReportEntityDAL


#Region "Méthodes de la class IContenantReportEntityDAL"

    ''' <summary>
    ''' Obtient les informations nécessaire pour générer un bordereau de transfert
    ''' </summary>
    ''' <param name="osession">Objet session à partir duquel on effectue cette requête</param>
    ''' <param name="reportType">Type de rapport (Detailled ou Sommaired)</param>
    ''' <param name="idconvention">Identifiant unique de la convention</param>
    ''' <param name="RegleConservation">Règle de conservation choisie</param>
    ''' <param name="TypeDocument">Type de document choisie</param>
    ''' <param name="AutreRegle">Delai de disposition choisie</param>
    ''' <param name="ucDateTraitementPrevueDe">Date de traitement prévue (De)</param>
    ''' <param name="ucDateTraitementPrevueA">Date de traitement prévue (A)</param>
    ''' <param name="ucDateTraitementReelleDe">Date de traitement réelle (De)</param>
    ''' <param name="ucDateTraitementReelleA">Date de traitement réelle (A)</param>
    ''' <param name="etat">Etat du contenant : actif, semi-actif, inactif, detruit ou tous</param>
    ''' <param name="statut">Statut du contenant : en entrepôt, en transit, en entrepôt externe ou tous</param>
    ''' <param name="disposition">Liste des modes de disposition</param>
    ''' <param name="params">Collection des paramètres de l'impression</param> 
    Private Function GetBordereauTransfert(ByRef osession As DALSession,
                                          ByVal reportType As String,
                                          ByVal idconvention As Long,
                                          ByVal deNoContenant As String,
                                          ByVal aNoContenant As String,
                                          ByVal RegleConservation As String,
                                          ByVal TypeDocument As String,
                                          ByVal AutreRegle As String,
                                          ByVal ucDateTraitementPrevueDe As Date,
                                          ByVal ucDateTraitementPrevueA As Date,
                                          ByVal ucDateTraitementReelleDe As Date,
                                          ByVal ucDateTraitementReelleA As Date,
                                          ByVal etat As String(),
                                          ByVal statut As String(),
                                          ByVal disposition As String(),
                                          ByVal unitAdmList As List(Of Long),
                                          ByVal nbrItemsByPage As Short,
                                          ByRef params As Parametres) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetBordereauTransfert


        ' Holds the output of both passes in order: the D rows with their padding first, then the
        ' S rows with theirs.
        Dim myContenantReportEntitys As New List(Of ContenantReportEntity)
        ' Replaced by a new command at the start of the S pass; the Finally block disposes
        ' whichever command is current at that point.
        Dim cmdToExecute As New OracleCommand()
        Dim rdr As OracleDataReader = Nothing
        Dim i As Integer
        ' Set once any status label has been written into sql, which decides whether the STATUT
        ' clause is appended to the query.
        Dim myCheck As Boolean = False
        Dim sql As New StringBuilder
        Dim res As Boolean = False
        ' The D pass must run first. The S pass appends after the D output, and
        ' countStartPreviousPage carries the D pass's final count into the S pass.
        Dim lstReportType() As String = {"D", "S"}
        Dim isNewPage As Boolean = True
        ' NoContenantAvant and CodeUniteAdminAvant hold the key of the current group. Rows
        ' matching both belong to it, and blank padding rows are stamped with them.
        Dim NoContenantAvant As String = String.Empty
        Dim CodeUniteAdminAvant As String = String.Empty
        ' Index in the list where blank rows for the group just ended are inserted, which is just
        ' past that group's last kept row.
        Dim countStartPreviousPage As Integer = 0
        ' Rows counted in the current group, including "Autre" rows. It drives page filling, and
        ' dropped rows are taken back out of it.
        Dim cptPrevioushead As Integer = 0
        ' Index of the current group's first row. The joined type document and responsable strings
        ' are written onto it.
        Dim NrecSommaireFirstItem As Integer = 0
        Dim n As Integer = 0
        Dim pageCount As Integer = 1
        Dim numberItemsPreviousPage As Integer

        ' True when the row just read was dropped by a filter. n holds the index of the last kept
        ' data row, taken before any "Autre" row is added.
        Dim mybool As Boolean = False
        cmdToExecute.CommandType = CommandType.Text

        ' The command runs on the session's connection and joins the session's transaction, so the
        ' reads see uncommitted work from that session.
        cmdToExecute.Connection = CType(MyBase.Session.Connection, OracleConnection)
        MyBase.Session.BindToTransaction(cmdToExecute)
        cmdToExecute.CommandTimeout = Parametres.CommandTimeOutSelect

        Try

            ' Both passes share the same filter-building code below; only the base query, the
            ' convention binding and the ORDER BY differ.
            For Each sReportType As String In lstReportType
                Select Case sReportType
                    Case "D"
                        ' The D query takes the convention id under two parameter names, while the
                        ' S query takes it under one.
                        cmdToExecute.CommandText = SQLFETCHBORDEREAU_D
                        OracleCommon.AddParamToCommand(cmdToExecute, "IdConvention", OracleDbType.Int64, idconvention)
                        OracleCommon.AddParamToCommand(cmdToExecute, "IdConvention2", OracleDbType.Int64, idconvention)
                    Case "S"
                        ' A fresh command is built for the S pass. The D command's text and
                        ' parameters would otherwise carry over. The reader is disposed before the
                        ' command it came from.
                        If rdr IsNot Nothing Then
                            rdr.Dispose()
                        End If
                        cmdToExecute.Dispose()
                        cmdToExecute = New OracleCommand()
                        rdr = Nothing
                        cmdToExecute.CommandType = CommandType.Text
                        cmdToExecute.Connection = CType(MyBase.Session.Connection, OracleConnection)
                        MyBase.Session.BindToTransaction(cmdToExecute)
                        cmdToExecute.CommandText = SQLFETCHBORDEREAU_S
                        OracleCommon.AddParamToCommand(cmdToExecute, "IdConvention", OracleDbType.Int64, idconvention)
                End Select

                ' "TOUS" means no filter. The container range applies only when both bounds are
                ' given, and it compares both sides in upper case so the range ignores letter
                ' case.
                If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
                    cmdToExecute.CommandText &= " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
                    OracleCommon.AddParamToCommand(cmdToExecute, "deNoContenant", OracleDbType.Varchar2, deNoContenant)
                    OracleCommon.AddParamToCommand(cmdToExecute, "aNoContenant", OracleDbType.Varchar2, aNoContenant)
                End If

                ' The rule is filtered in SQL only when no other rule is chosen. If AutreRegle is
                ' set, rule matching is done in memory after each row is read, where a row may
                ' match either one.
                If RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
                    cmdToExecute.CommandText &= " and UPPER(REGLECONSERVATION.CODE) = UPPER(:RegleConservation) "
                    OracleCommon.AddParamToCommand(cmdToExecute, "RegleConservation", OracleDbType.Varchar2, RegleConservation)
                End If

                ' A Date left at Nothing is the default date and means no bound. Both ends must be
                ' set for the filter to apply. The upper bound is moved one day later and excluded,
                ' because the column can hold a time of day. Any value on the chosen last day is
                ' kept, and midnight of the following day is not.
                If ucDateTraitementPrevueDe <> Nothing And ucDateTraitementPrevueA <> Nothing Then
                    cmdToExecute.CommandText &= " and SYGID_CONTENANT.DISPOSITIONPREVUE >= :DateTraitementPrevueDe and SYGID_CONTENANT.DISPOSITIONPREVUE < :DateTraitementPrevueA"
                    OracleCommon.AddParamToCommand(cmdToExecute, "DateTraitementPrevueDe", OracleDbType.Date, ucDateTraitementPrevueDe)
                    OracleCommon.AddParamToCommand(cmdToExecute, "DateTraitementPrevueA", OracleDbType.Date, ucDateTraitementPrevueA.AddDays(1))
                End If

                If ucDateTraitementReelleDe <> Nothing And ucDateTraitementReelleA <> Nothing Then
                    cmdToExecute.CommandText &= " and SYGID_CONTENANT.DATEREELLE >= :DateTraitementReelleDe and SYGID_CONTENANT.DATEREELLE < :DateTraitementReelleA"
                    OracleCommon.AddParamToCommand(cmdToExecute, "DateTraitementReelleDe", OracleDbType.Date, ucDateTraitementReelleDe)
                    OracleCommon.AddParamToCommand(cmdToExecute, "DateTraitementReelleA", OracleDbType.Date, ucDateTraitementReelleA.AddDays(1))
                End If

                ' Each known state label is mapped to its stored code, so {"Inactif","Détruit"}
                ' appends " AND SYGID_CONTENANT.ETAT in (0,3) ". Blank and "Tous" entries add
                ' nothing.
                Dim isApplyEtatFilter As Boolean = False
                Dim sbEtat = New StringBuilder()
                sbEtat.Append(" AND SYGID_CONTENANT.ETAT in (")
                For Each itemEtat As String In etat
                    If itemEtat <> "" And itemEtat <> Nothing And itemEtat <> "Tous" Then
                        Select Case itemEtat
                            Case "Inactif"
                                sbEtat.Append("0")
                            Case "Semi-Actif"
                                sbEtat.Append("1")
                            Case "Détruit"
                                sbEtat.Append("3")
                            ' Any other label, "Actif" included, adds no code and does not switch
                            ' the filter on. If no label maps, no ETAT clause is added at all.
                            Case Else
                                Continue For
                        End Select
                        sbEtat.Append(",")
                        isApplyEtatFilter = True
                    End If
                Next

                If isApplyEtatFilter = True Then
                    ' Drops the trailing comma left after the last code before closing the list.
                    sbEtat.Remove(sbEtat.Length - 1, 1)
                    sbEtat.Append(") ")

                    cmdToExecute.CommandText &= sbEtat.ToString()
                End If


                ' Status labels are mapped in the same way, so {"En transit"} writes " AND
                ' SYGID_CONTENANT.STATUT in (2) ".
                sql.Append(" AND SYGID_CONTENANT.STATUT in (")
                For Each itemStatut As String In statut
                    If itemStatut <> "" And itemStatut <> Nothing And itemStatut <> "Tous" Then
                        Select Case itemStatut
                            Case "En entrepôt"
                                sql.Append("0")
                            Case "En transit"
                                sql.Append("2")
                            Case "En entrepôt externe"
                                sql.Append("1")
                        End Select
                        sql.Append(",")
                        myCheck = True
                    End If
                Next

                If myCheck = True Then
                    sql.Remove(sql.Length - 1, 1)
                    sql.Append(") ")

                    cmdToExecute.CommandText &= sql.ToString()
                End If

                ' i counts the non-blank dispositions. It numbers their parameters disposition1,
                ' disposition2 and so on, and it is reused later as a loop counter.
                i = 0

                For Each itemdisposition As String In disposition

                    If itemdisposition <> "" And itemdisposition <> Nothing And itemdisposition <> "Tous" Then
                        i += 1
                        ' When the array has more than one entry, the first kept value opens "AND
                        ' (" and each later one adds "OR". For {"A","B"} this gives AND
                        ' (…:disposition1 OR …:disposition2). A one-entry array gets a plain AND
                        ' with no parenthesis.
                        If i > 1 Then
                            cmdToExecute.CommandText &= " OR UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & i & ") "
                        ElseIf UBound(disposition) > 0 Then
                            cmdToExecute.CommandText &= " AND (UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & i & ") "
                        Else
                            cmdToExecute.CommandText &= " AND UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & i & ") "
                        End If

                        OracleCommon.AddParamToCommand(cmdToExecute, "disposition" & i, OracleDbType.Varchar2, itemdisposition)
                    End If
                Next
                ' Closes the parenthesis opened above. The condition is the same as the one that
                ' opened it: at least one value was kept and the array has more than one entry.
                If i > 0 And UBound(disposition) > 0 Then
                    cmdToExecute.CommandText &= ") "
                End If

                ' With an empty list no clause is added, so no administrative unit restriction is
                ' applied.
                If unitAdmList.Count > 0 Then
                    cmdToExecute.CommandText &= GetStringUnitAdmGrantRead(unitAdmList, "OBJET.IDUNITEADMINISTRATIVE")
                End If

                ' Sorting by container number and then administrative unit code keeps each group's
                ' rows next to each other. The grouping in the read loop depends on this order.
                Select Case sReportType
                    Case "D"
                        If (reportType = "Detailed") Then
                            cmdToExecute.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE, REGLECONSERVATION.CODE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
                        Else
                            cmdToExecute.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
                        End If
                        NrecSommaireFirstItem = 0
                    Case "S"
                        cmdToExecute.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE, REGLECONSERVATION.CODE "
                        ' Overwritten when the pass's first row is read, since isNewPage is True
                        ' at that point.
                        NrecSommaireFirstItem = myContenantReportEntitys.Count - 1
                End Select


                ' The grouping state is reset so the S pass starts its own groups.
                ' countStartPreviousPage is not reset, so S rows insert padding after the D
                ' output.
                isNewPage = True
                NoContenantAvant = String.Empty
                CodeUniteAdminAvant = String.Empty
                cptPrevioushead = 0
                n = 0
                pageCount = 1
                numberItemsPreviousPage = 0
                mybool = False
                res = False

                ' Class-level counters and lists read by InitTypesDocument and InitResponsable.
                ' They are cleared so no metadata from the previous pass leaks into this one.
                cntLstTypeDocument = 0
                cntLstResponsable = 0
                lstTypeDocument = lstVide
                lstResponsable = lstVide

                rdr = cmdToExecute.ExecuteReader
                While rdr.Read
                    ' A real row is built with False and no carried key. The padding rows below
                    ' come from the same method with True and the previous group's container and
                    ' unit.
                    myContenantReportEntitys.Add(CreateBordereauFromDataReader(osession, reportType, rdr, False, Nothing, Nothing, sReportType, params))

                    If myContenantReportEntitys.Count > 0 Then
                        ' res records that this pass read at least one row. The list may already
                        ' hold D rows during the S pass, so res alone decides whether final
                        ' padding is added.
                        res = True
                        cptPrevioushead += 1
                        ' The row extends the current group when it is the pass's first row or
                        ' when it matches the group's container and unit. Any other row starts a
                        ' new group and goes to the Else branch.
                        If isNewPage = True Or (myContenantReportEntitys(myContenantReportEntitys.Count - 1).NoContenant = NoContenantAvant And (CType(myContenantReportEntitys(myContenantReportEntitys.Count - 1), GEDObjet).CodeUniteAdministrative = CodeUniteAdminAvant)) Then
                            mybool = False

                            ' With 10 rows per page, pageCount moves on when the counted rows
                            ' reach 10, 20 and so on.
                            If cptPrevioushead Mod nbrItemsByPage = 0 Then pageCount += 1

                            If isNewPage Then 'c'est la première fois, on intialise NrecSommaireFirstItem à la position du premier item
                                ' The pass's first row becomes the group's first row. If a filter
                                ' drops it, isNewPage stays True and the next row takes this role
                                ' instead.
                                NrecSommaireFirstItem = myContenantReportEntitys.Count - 1

                                cntLstTypeDocument = 0
                                cntLstResponsable = 0

                                ' Type document metadata is always read. Responsable comes from
                                ' GetMetas in the S pass and from GetResponsable in the D pass.
                                GetMetas(myContenantReportEntitys.Item(myContenantReportEntitys.Count - 1).IdContenuSommaire, "TypeDocument")
                                If sReportType = "S" Then
                                    GetMetas(myContenantReportEntitys.Item(myContenantReportEntitys.Count - 1).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(myContenantReportEntitys.Item(myContenantReportEntitys.Count - 1).IdContenuSommaire, osession)
                                End If

                            End If

                            ' Writes the current lists, joined with ", ", onto the group's first
                            ' row. For the pass's first row, this is the row just read, so the
                            ' filter below sees its type documents.
                            myContenantReportEntitys(NrecSommaireFirstItem).TypeDocument = InitTypesDocument(NrecSommaireFirstItem)
                            myContenantReportEntitys(NrecSommaireFirstItem).Responsable = InitResponsable(NrecSommaireFirstItem)

                            'S'il y a un typeDocument==> Filtre par type de document, lors de la création du première ligne du bordereau
                            If (TypeDocument <> "TOUS") Then
                                ' The filter keeps the row only if its TypeDocument text holds the
                                ' filter value. Contains is case-sensitive, and only the filter
                                ' value is upper-cased. The last row is removed in place, so the
                                ' list is back to its length before this read.
                                If myContenantReportEntitys(myContenantReportEntitys.Count - 1).TypeDocument Is Nothing OrElse (Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).TypeDocument.Contains(TypeDocument.ToUpper)) Then
                                    myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                    mybool = True
                                End If
                            End If

                            ' When a rule or other-rule filter is set, a row is dropped only when
                            ' its RegleConservation lacks the rule and its AutreRegle also lacks
                            ' the other rule, either value being Nothing counting as a miss.
                            If mybool = False Then
                                'Dans le cas d'une Autre règle de conservation
                                If (RegleConservation = "TOUS" And AutreRegle = "TOUS") = False Then
                                    'le filtre sur la Règle de conservation prédomine l'Autre Reglge de Conservation
                                    If ((myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation.Contains(RegleConservation)) And (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle.Contains(AutreRegle))) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                ElseIf RegleConservation <> "TOUS" Then
                                    If (myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation.Contains(RegleConservation)) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                ElseIf AutreRegle <> "TOUS" Then
                                    If (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle.Contains(AutreRegle)) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                End If
                            End If

                            ' n marks the kept data row before any "Autre" row is appended, so the
                            ' metadata lookups below use the data row and not the extra one.
                            n = myContenantReportEntitys.Count - 1

                            ' In Visual Basic, a Nothing string equals String.Empty, so a row
                            ' without an other rule gets no "Autre" row. Mybool is tested first so
                            ' an emptied list is never indexed.
                            If Not mybool AndAlso (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle <> String.Empty) Then
                                'C'est le dernière élément créé à partir de la 1ere APPEL de CreateBordereauFromDataReader(osession, reportType, rdr, False)
                                Dim OthContenantReportEntity As New ContenantReportEntity

                                OthContenantReportEntity.NoContenant = myContenantReportEntitys(myContenantReportEntitys.Count - 1).NoContenant
                                CType(OthContenantReportEntity, GEDObjet).CodeUniteAdministrative = CType(myContenantReportEntitys(myContenantReportEntitys.Count - 1), GEDObjet).CodeUniteAdministrative
                                OthContenantReportEntity.RegleConservation = "Autre"
                                OthContenantReportEntity.TitreObjet = myContenantReportEntitys(myContenantReportEntitys.Count - 1).TitreObjet
                                OthContenantReportEntity.CodeClassification = myContenantReportEntitys(myContenantReportEntitys.Count - 1).CodeClassification
                                OthContenantReportEntity.NumeroSequence = myContenantReportEntitys(myContenantReportEntitys.Count - 1).NumeroSequence
                                OthContenantReportEntity.AutreRegle = myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle
                                myContenantReportEntitys.Add(OthContenantReportEntity)
                                ' The "Autre" row takes a line on the page, so it counts toward
                                ' the group's size and its padding.
                                cptPrevioushead += 1
                            End If

                            ' A dropped row must not count toward the page size, so the increment
                            ' made on reading it is undone. The metadata lists are also reset so
                            ' they do not carry over to the next row, and the flag is cleared so
                            ' the end of this group is still padded.
                            If (mybool) Then
                                cptPrevioushead -= 1
                                mybool = False
                                cntLstTypeDocument = 0
                                cntLstResponsable = 0
                                lstTypeDocument = lstVide
                                lstResponsable = lstVide
                            Else
                                ' Metadata for each kept row is read again, and the joined strings
                                ' on the group's first row are rewritten with the lists as they
                                ' stand after this row.
                                GetMetas(myContenantReportEntitys(n).IdContenuSommaire, "TypeDocument")
                                If sReportType = "S" Then
                                    GetMetas(myContenantReportEntitys(n).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(myContenantReportEntitys(n).IdContenuSommaire, osession)
                                End If

                                myContenantReportEntitys(NrecSommaireFirstItem).TypeDocument = InitTypesDocument(NrecSommaireFirstItem)
                                myContenantReportEntitys(NrecSommaireFirstItem).Responsable = InitResponsable(NrecSommaireFirstItem)

                                ' countStartPreviousPage still holds the count from before this
                                ' row, so the key is read from the row just kept. It then moves
                                ' past every kept row, including any "Autre" row.
                                NoContenantAvant = myContenantReportEntitys.Item(countStartPreviousPage).NoContenant
                                CodeUniteAdminAvant = CType(myContenantReportEntitys.Item(countStartPreviousPage), GEDObjet).CodeUniteAdministrative
                                countStartPreviousPage = myContenantReportEntitys.Count
                                isNewPage = False
                            End If
                        Else

                            ' Within this branch, mybool is True only when the previous row also
                            ' opened a new group and was dropped. That earlier step already padded
                            ' the group before it, so padding is skipped here to avoid a second
                            ' round.
                            If mybool = False Or (myContenantReportEntitys(myContenantReportEntitys.Count - 1).NoContenant = NoContenantAvant And (CType(myContenantReportEntitys(myContenantReportEntitys.Count - 1), GEDObjet).CodeUniteAdministrative = CodeUniteAdminAvant)) Then
                                Dim pageNo As Integer = CInt(cptPrevioushead / nbrItemsByPage + 1)
                                numberItemsPreviousPage = cptPrevioushead - 1
                                ' This reduces the group's row count to the rows on its last page,
                                ' never zero once the count is positive. cptPrevioushead also counts
                                ' the row that opened the new group, so that row is left out. With
                                ' 10 rows per page, 24 counted rows leave 3, so 7 blanks are added.
                                ' 21 leave 10, so none are added.
                                While numberItemsPreviousPage > nbrItemsByPage
                                    numberItemsPreviousPage -= nbrItemsByPage
                                End While

                                Dim nbItemsToAdd As Integer = nbrItemsByPage - numberItemsPreviousPage
                                i = 1
                                While i <= nbItemsToAdd
                                    ' Each blank row is inserted at countStartPreviousPage,
                                    ' between the previous group's last kept row and the new row.
                                    ' The new row stays last, so Count - 1 still points to it
                                    ' below.
                                    myContenantReportEntitys.Insert(countStartPreviousPage, CreateBordereauFromDataReader(osession, reportType, rdr, True, NoContenantAvant, CodeUniteAdminAvant, sReportType, params))
                                    i += 1
                                End While

                                ' The new group starts with its first row already counted.
                                cptPrevioushead = 1
                            End If

                            mybool = False
                            cntLstTypeDocument = 0
                            cntLstResponsable = 0

                            ' The new row opens the group, so the joined metadata strings will be
                            ' written onto it.
                            NrecSommaireFirstItem = myContenantReportEntitys.Count - 1

                            'Filtre par type de document, lors de la création du bordereau à partir de la 2eme validation 
                            If (TypeDocument <> "TOUS") Then
                                ' The same type document and rule filters as in the first branch,
                                ' applied to the row that opens this group.
                                If myContenantReportEntitys(myContenantReportEntitys.Count - 1).TypeDocument Is Nothing OrElse (Not (myContenantReportEntitys(myContenantReportEntitys.Count - 1).TypeDocument.Contains(TypeDocument.ToUpper))) Then
                                    myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                    mybool = True
                                End If
                            End If

                            If mybool = False Then
                                'Dans le cas d'une Autre règle de consersation
                                If ((RegleConservation = "TOUS" And AutreRegle = "TOUS") = False) Then
                                    'le filtre sur la Règle de conservation prédomine l'Autre Reglge de Conservation
                                    If ((myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation.Contains(RegleConservation)) And (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle.Contains(AutreRegle))) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                ElseIf RegleConservation <> "TOUS" Then
                                    If (myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).RegleConservation.Contains(RegleConservation)) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                ElseIf AutreRegle <> "TOUS" Then
                                    If (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle Is Nothing OrElse Not myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle.Contains(AutreRegle)) Then
                                        myContenantReportEntitys.RemoveAt(myContenantReportEntitys.Count - 1)
                                        mybool = True
                                    End If
                                End If
                            End If

                            ' As above, n is taken before any "Autre" row so metadata is read for
                            ' the data row.
                            n = myContenantReportEntitys.Count - 1
                            If Not mybool AndAlso (myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle <> String.Empty) Then
                                Dim OthContenantReportEntity As New ContenantReportEntity
                                OthContenantReportEntity.NoContenant = myContenantReportEntitys(myContenantReportEntitys.Count - 1).NoContenant
                                CType(OthContenantReportEntity, GEDObjet).CodeUniteAdministrative = CType(myContenantReportEntitys(myContenantReportEntitys.Count - 1), GEDObjet).CodeUniteAdministrative
                                OthContenantReportEntity.RegleConservation = "Autre"
                                OthContenantReportEntity.TitreObjet = myContenantReportEntitys(myContenantReportEntitys.Count - 1).TitreObjet
                                OthContenantReportEntity.CodeClassification = myContenantReportEntitys(myContenantReportEntitys.Count - 1).CodeClassification
                                OthContenantReportEntity.NumeroSequence = myContenantReportEntitys(myContenantReportEntitys.Count - 1).NumeroSequence
                                OthContenantReportEntity.AutreRegle = myContenantReportEntitys(myContenantReportEntitys.Count - 1).AutreRegle
                                myContenantReportEntitys.Add(OthContenantReportEntity)
                                cptPrevioushead += 1
                            End If


                            ' Unlike the first branch, mybool stays True after a drop here. The
                            ' next row that starts a group reads it at the padding test above.
                            If mybool Then
                                cptPrevioushead -= 1
                                cntLstTypeDocument = 0
                                cntLstResponsable = 0
                                lstTypeDocument = lstVide
                                lstResponsable = lstVide
                            Else
                                GetMetas(myContenantReportEntitys(n).IdContenuSommaire, "TypeDocument")
                                If sReportType = "S" Then
                                    GetMetas(myContenantReportEntitys(n).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(myContenantReportEntitys(n).IdContenuSommaire, osession)
                                End If

                                myContenantReportEntitys(NrecSommaireFirstItem).TypeDocument = InitTypesDocument(NrecSommaireFirstItem)
                                myContenantReportEntitys(NrecSommaireFirstItem).Responsable = InitResponsable(NrecSommaireFirstItem)

                                ' The group's key comes from its first row. Later rows compare
                                ' against it in the grouping test, and blank rows are stamped with
                                ' it.
                                NoContenantAvant = myContenantReportEntitys(NrecSommaireFirstItem).NoContenant
                                CodeUniteAdminAvant = CType(myContenantReportEntitys(NrecSommaireFirstItem), GEDObjet).CodeUniteAdministrative
                                countStartPreviousPage = myContenantReportEntitys.Count


                                ' pageCount restarts for each group, so its increments above count
                                ' pages within the group.
                                pageCount = 1
                            End If
                        End If

                    End If

                End While

                'Si le nombre d'items dans une page n'est pas complet alors completer la page avec des items vides
                If myContenantReportEntitys.Count > 0 And res = True Then
                    ' No new-group row is included here, so the full count is used, unlike the
                    ' cptPrevioushead - 1 above. With 10 per page, 13 counted rows leave 3 and add
                    ' 7 blanks. 10 leave 10 and add none.
                    numberItemsPreviousPage = cptPrevioushead
                    While numberItemsPreviousPage > nbrItemsByPage
                        numberItemsPreviousPage -= nbrItemsByPage
                    End While
                    ' A count of zero, as when the last group's only row was dropped, adds no
                    ' padding.
                    If (numberItemsPreviousPage > 0) Then
                        Dim nbItemsToAdd As Integer = nbrItemsByPage - numberItemsPreviousPage
                        i = 1
                        While i <= nbItemsToAdd
                            myContenantReportEntitys.Add(CreateBordereauFromDataReader(osession, reportType, rdr, True, NoContenantAvant, CodeUniteAdminAvant, sReportType, params))
                            i += 1
                        End While
                    End If

                End If


                ' The S pass's blank rows and group keys are placed after everything the D pass
                ' produced.
                countStartPreviousPage = myContenantReportEntitys.Count


            Next

        Catch ex As Exception
            ' The error is logged and rethrown as DALException with the method name and the
            ' original message. The rows built so far are not returned.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransfert'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransfert") & ex.Message, ex)
        Finally
            ' Only an open reader is closed here. The command is disposed in every case, which is
            ' the S-pass command once that pass has started.
            If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                rdr.Close()
                rdr.Dispose()
            End If
            If cmdToExecute IsNot Nothing Then
                cmdToExecute.Dispose()
            End If

        End Try

        ' Blank padding rows are part of the result, so with 10 per page each group takes a
        ' multiple of 10 rows.
        Return myContenantReportEntitys
    End Function


    ''' <summary>
    ''' Joins lstTypeDocument with ", ", so {"A","B"} gives "A, B". An empty list gives
    ''' String.Empty. The index passed in is not read.
    ''' </summary>
    Private Function InitTypesDocument(ByVal noLigne As Integer) As String
        Dim res As String = String.Empty
        If lstTypeDocument.Count > 0 Then
            Dim b As New System.Text.StringBuilder
            For Each item As String In lstTypeDocument
                b.Append(item.ToString & ", ")
            Next
            ' Removes the separator left after the last item.
            b.Remove(b.Length - 2, 2)
            res = b.ToString
        End If
        Return res
    End Function

    ''' <summary>
    ''' Like InitTypesDocument, but null or empty entries are skipped, so {"X","","Y"} gives "X, Y".
    ''' </summary>
    Private Function InitResponsable(ByVal noLigne As Integer) As String
        Dim isAppend As Boolean
        Dim res As String = String.Empty
        If lstResponsable.Count > 0 Then
            Dim b As New System.Text.StringBuilder
            For Each item As String In lstResponsable
                If (Not String.IsNullOrEmpty(item)) Then
                    b.Append(item.ToString & ", ")
                    isAppend = True
                End If
            Next
            ' If every entry was empty, nothing was appended, so the trim is skipped and
            ' String.Empty is returned.
            If (isAppend) Then
                b.Remove(b.Length - 2, 2)
                res = b.ToString
            End If
        End If
        Return res
    End Function
#End Region

End Class
