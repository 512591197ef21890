Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Commun

Partial Public Class MssqlContenantReportEntityDAL : Inherits MssqlObjetDAL : Implements IContenantReportEntityDAL



#Region "Méthode(s):"


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupère les données pour le rapport Bordereau de Transfert
    ''' </summary>
    ''' <param name="oSession"></param>
    ''' <param name="reportType"></param>
    ''' <param name="idConvention"></param>
    ''' <param name="deNoContenant"></param>
    ''' <param name="aNoContenant"></param>
    ''' <param name="RegleConservation"></param>
    ''' <param name="ucDateTraitementPrevueDe"></param>
    ''' <param name="ucDateTraitementPrevueA"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Private Function GetBordereauTransfert(ByRef oSession As DALSession, _
                                   ByVal reportType As String, _
                                   ByVal idConvention As Long, _
                                   ByVal deNoContenant As String, _
                                   ByVal aNoContenant As String, _
                                   ByVal RegleConservation As String, _
                                   ByVal TypeDocument As String, _
                                   ByVal AutreRegle As String, _
                                   ByVal ucDateTraitementPrevueDe As Date, _
                                   ByVal ucDateTraitementPrevueA As Date, _
                                   ByVal ucDateTraitementReelleDe As Date, _
                                   ByVal ucDateTraitementReelleA As Date, _
                                   ByVal etat() As String, _
                                   ByVal statut() As String, _
                                   ByVal disposition() As String, _
                                   unitAdmList As List(Of Long), _
                                   ByVal nbrItemsByPage As Int16, _
                                   ByRef params As Parametres) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetBordereauTransfert


        'Déclaration des variables
        Dim oReturnValue As New List(Of ContenantReportEntity)
        Dim oCommand As New SqlCommand
        Dim oReader As SqlDataReader = Nothing
        Dim i As Integer
        Dim liaisonDeclee As Boolean = False
        Dim SQLString As New StringBuilder
        'Initialisation des variables pour le suivi des totaux par page
        Dim previousPreviousNoCont As Integer = 0 'Index de la ligne où insérer les lignes de padding du contenant précédent
        Dim totalNbrEnreg As Integer = 0   'Variable pour compter le nombre de lignes à l'écran
        Dim nbrEnreg As Integer = 0        'Variable pour compter le nombre de lignes à l'écran
        Dim firstPageEnreg As Integer = 0  'Variable pour le calcul du nombre d'enreg à la première page
        Dim nbrEnregFirstPage As Integer = 0  'Variable pour le calcul du nombre d'enreg à la première page
        Dim nbrPage As Integer = 1         'Variable pour le suivi du nombre de pages 
        Dim modRest As Integer            'Variable pour le suivi du modulo de la division d'enregistrement
        Dim addForResp As Boolean = False

        Dim lastIndexInsertForPaddingLinesDetailed As Integer 'Index de la dernière ligne du contenant/série afin d'insérer les lignes de padding

        Dim sDispositions As String() = {"D", "S"}
        Dim booFirstRead As Boolean = True
        Dim duplIpPrevContNoCont As String = String.Empty
        Dim duplIpPrevContUnitAdm As String = String.Empty


        'Configuration de la commande
        oCommand.CommandType = CommandType.Text
        oCommand.Connection = CType(Session.Connection, SqlConnection)
        '2016-05-06 Utilisation du timeout pour les select
        oCommand.CommandTimeout = Parametres.CommandTimeOutSelect
        Session.BindToTransaction(oCommand)

        Try

            ' Runs the detailed query ("D") and then the summary query ("S"), appending both
            ' results to one list. Each pass pads its own boxes so that every box fills whole
            ' pages.
            For Each reportDisposition As String In sDispositions
                Select Case reportDisposition
                    Case "D"
                        oCommand.CommandText = SQLFETCHBORDEREAU_D
                        MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idConvention)
                        MssqlCommun.AddParamToCommand(oCommand, "IdConvention2", SqlDbType.Int, idConvention)
                    Case "S"
                        ' The summary pass uses a fresh command, so its parameter collection
                        ' starts empty. The filter parameters below can then be added again
                        ' under the same names. It needs its own connection and transaction
                        ' binding too.
                        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                            oReader.Close()
                        End If
                        oCommand.Dispose()
                        oCommand = New SqlClient.SqlCommand
                        oReader = Nothing
                        oCommand.CommandType = CommandType.Text
                        oCommand.CommandTimeout = Parametres.CommandTimeOutSelect
                        oCommand.Connection = CType(Session.Connection, SqlConnection)
                        Session.BindToTransaction(oCommand)
                        oCommand.CommandText = SQLFETCHBORDEREAU_S
                        MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idConvention)
                End Select

                'Gestion de la plage de numéros de contenant
                If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
                    oCommand.CommandText += " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant "
                    MssqlCommun.AddParamToCommand(oCommand, "deNoContenant", SqlDbType.VarChar, deNoContenant)
                    MssqlCommun.AddParamToCommand(oCommand, "aNoContenant", SqlDbType.VarChar, aNoContenant)
                End If

                'Gestion de la règle de conservation
                If RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
                    oCommand.CommandText += " AND REGLECONSERVATION.CODE = @RegleConservation "
                    MssqlCommun.AddParamToCommand(oCommand, "RegleConservation", SqlDbType.VarChar, RegleConservation)
                End If

                'Gestion de la date de disposition
                If ucDateTraitementPrevueDe <> Nothing And ucDateTraitementPrevueA <> Nothing Then
                    oCommand.CommandText += " AND SYGID_CONTENANT.DISPOSITIONPREVUE >= @DateTraitementPrevueDe AND SYGID_CONTENANT.DISPOSITIONPREVUE < @DateTraitementPrevueA "
                    MssqlCommun.AddParamToCommand(oCommand, "DateTraitementPrevueDe", SqlDbType.DateTime, ucDateTraitementPrevueDe)
                    ' One day is added so rows stamped at any time on the last selected day
                    ' are included. An end date of March 31 becomes April 1 at midnight, which
                    ' the upper bound excludes.
                    MssqlCommun.AddParamToCommand(oCommand, "DateTraitementPrevueA", SqlDbType.DateTime, CDate(ucDateTraitementPrevueA).AddDays(1))
                End If

                'Gestion de la date réelle
                If ucDateTraitementReelleDe <> Nothing And ucDateTraitementReelleA <> Nothing Then
                    oCommand.CommandText += " AND SYGID_CONTENANT.DATEREELLE >= @DateTraitementReelleDe AND SYGID_CONTENANT.DATEREELLE < @DateTraitementReelleA "
                    MssqlCommun.AddParamToCommand(oCommand, "DateTraitementReelleDe", SqlDbType.DateTime, ucDateTraitementReelleDe)
                    MssqlCommun.AddParamToCommand(oCommand, "DateTraitementReelleA", SqlDbType.DateTime, CDate(ucDateTraitementReelleA).AddDays(1))
                End If

                'Gestion des états
                Dim firstPassEtat As Boolean = False
                Dim sbEtat As New StringBuilder
                sbEtat.Append(" AND SYGID_CONTENANT.ETAT in (")
                For Each valeur As String In etat
                    ' Array filters skip empty entries and "Tous", while range and rule
                    ' parameters use "TOUS". Selected labels are translated to the codes
                    ' stored in the column.
                    If valeur <> "" And valeur <> Nothing And valeur <> "Tous" Then
                        Select Case valeur
                            Case "Inactif"
                                sbEtat.Append("0")
                            Case "Semi-Actif"
                                sbEtat.Append("1")
                            Case "Détruit"
                                sbEtat.Append("3")
                            Case Else
                                Continue For
                        End Select
                        sbEtat.Append(",")
                        firstPassEtat = True
                    End If
                Next
                'S'il y a eu au moins un état sélectionné, alors on modifie le sql à la volée
                If firstPassEtat Then
                    ' Removes the trailing comma. When nothing is selected the clause is left
                    ' out, so every state is returned.
                    sbEtat.Remove(sbEtat.Length - 1, 1)
                    sbEtat.Append(") ")
                    oCommand.CommandText += sbEtat.ToString
                End If

                'Gestion des statuts
                Dim firstPassStatut As Boolean = False
                SQLString.Append(" AND SYGID_CONTENANT.STATUT in (")
                For Each valeur As String In statut
                    If valeur <> "" And valeur <> Nothing And valeur <> "Tous" Then
                        Select Case valeur
                            Case "En entrepôt"
                                SQLString.Append("0")
                            Case "En transit"
                                SQLString.Append("2")
                            Case "En entrepôt externe"
                                SQLString.Append("1")
                        End Select
                        SQLString.Append(",")
                        firstPassStatut = True
                    End If
                Next
                'S'il y a eu au moins un statut sélectionné, alors on modifie le sql à la volée
                If firstPassStatut Then
                    ' Removes the trailing comma. When nothing is selected the clause is left
                    ' out, so every status is returned.
                    SQLString.Remove(SQLString.Length - 1, 1)
                    SQLString.Append(") ")
                    oCommand.CommandText += SQLString.ToString
                End If

                'Gestion des dispositions
                i = 0
                For Each valeur As String In disposition
                    If valeur <> "" And valeur <> Nothing And valeur <> "Tous" Then
                        i += 1
                        If i > 1 Then
                            oCommand.CommandText += " OR DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                        Else
                            ' UBound > 0 means the array has more than one element, whatever
                            ' number is selected. The opening and closing parentheses use the
                            ' same test, so they always pair and keep the OR terms grouped
                            ' under one AND.
                            If UBound(disposition) > 0 Then
                                oCommand.CommandText += " AND (DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                            Else
                                oCommand.CommandText += " AND DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                            End If
                        End If
                        ' Each selected value gets its own numbered parameter: @disposition1,
                        ' @disposition2 and so on.
                        MssqlCommun.AddParamToCommand(oCommand, "disposition" & i, SqlDbType.VarChar, valeur)
                    End If
                Next
                If i > 0 And UBound(disposition) > 0 Then
                    oCommand.CommandText += ") "
                End If
                ' Gestion de la liste des unités administratives   
                If unitAdmList.Count > 0 Then
                    Dim strBuilder As New StringBuilder
                    strBuilder.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN (")
                    ' Ids are Long values, so only their numeric text is concatenated into the
                    ' query. Rows without an administrative unit are always kept. An empty
                    ' list adds no filter, and the list must not be Nothing.
                    For Each idUniteAdm As Long In unitAdmList
                        strBuilder.Append(idUniteAdm.ToString & ",")
                    Next
                    strBuilder.Remove(strBuilder.Length - 1, 1)
                    strBuilder.Append("))")

                    oCommand.CommandText += strBuilder.ToString

                End If

                Select Case reportDisposition
                    Case "D"
                        ' The sort keys must match the break logic in the read loop, with box
                        ' number and unit code leading.
                        If reportType = "Detailed" Then
                            'Ajoute l'ordre de tri de la requete (Correspond au mode de rupture)
                            oCommand.CommandText += " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE, REGLECONSERVATION.CODE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
                        Else
                            oCommand.CommandText += " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE,CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
                        End If
                        ' The detailed pass fills the list from the top.
                        lastIndexInsertForPaddingLinesDetailed = 0
                    Case "S"
                        oCommand.CommandText += " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_UNITEADMINISTRATIVE2.CODE, REGLECONSERVATION.CODE "
                        ' The summary pass appends after the detailed rows. This index points
                        ' at the last of them until the first summary row is read.
                        lastIndexInsertForPaddingLinesDetailed = oReturnValue.Count - 1
                End Select

                'Initialisation des variables pour le suivi des totaux par page
                booFirstRead = True
                ' Counters, break keys and collected lists are reset for each pass, since each
                ' pass pads its own boxes.
                duplIpPrevContNoCont = String.Empty
                duplIpPrevContUnitAdm = String.Empty
                totalNbrEnreg = 0
                nbrEnreg = 0
                nbrPage = 1
                modRest = 0
                addForResp = False
                liaisonDeclee = False

                cntLstTypeDocument = 0
                cntLstResponsable = 0
                lstTypeDocument = lstVide
                lstResponsable = lstVide

                oReader = oCommand.ExecuteReader()

                'Structure de la boucle de remplissage et de ruptures conditionnelles ============================================

                'Boucle pour chaque ligne du reader
                While oReader.Read()

                    'Appel de la fonction pour alimenter un objet suivant les enregistrements
                    oReturnValue.Add(CreateBordereauFromDataReader(oSession, reportType, oReader, False, Nothing, Nothing, reportDisposition, params))

                    'Si le premier enreg du resultset n'est pas rencontré
                    If oReturnValue.Count > 0 Then

                        ' Marks that this pass read at least one row. The closing padding
                        ' depends on it, because the list may already hold rows from the
                        ' earlier pass.
                        liaisonDeclee = True
                        nbrEnreg += 1

                        ' Relies on the ORDER BY: rows of one box and unit arrive together, so
                        ' a change of either ends the previous box. booFirstRead stays True
                        ' until a row survives the filters, so if the first row is dropped,
                        ' the next row starts the box again.
                        If booFirstRead Or (oReturnValue(oReturnValue.Count - 1).NoContenant = duplIpPrevContNoCont And DirectCast(oReturnValue(oReturnValue.Count - 1), GEDObjet).CodeUniteAdministrative = duplIpPrevContUnitAdm) Then
                            addForResp = False

                            ' nbrItemsByPage must be positive; Mod by zero throws.
                            If nbrEnreg Mod nbrItemsByPage = 0 Then
                                nbrPage += 1
                            End If

                            If booFirstRead Then
                                lastIndexInsertForPaddingLinesDetailed = oReturnValue.Count - 1
                                cntLstTypeDocument = 0
                                cntLstResponsable = 0
                                GetMetas(oReturnValue(oReturnValue.Count - 1).IdContenuSommaire, "TypeDocument")
                                If reportDisposition = "S" Then
                                    GetMetas(oReturnValue(oReturnValue.Count - 1).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(oReturnValue(oReturnValue.Count - 1).IdContenuSommaire, oSession)
                                End If

                            End If

                            ' Document types and managers collected for the box are joined and
                            ' written onto the box's first row only, not onto every row.
                            oReturnValue(lastIndexInsertForPaddingLinesDetailed).TypeDocument = InitTypesDocument(lastIndexInsertForPaddingLinesDetailed)
                            oReturnValue(lastIndexInsertForPaddingLinesDetailed).Responsable = InitResponsable(lastIndexInsertForPaddingLinesDetailed)

                            'Liste des types de document multivalué
                            If TypeDocument <> "TOUS" Then
                                'rapport par type de doc
                                If oReturnValue(oReturnValue.Count - 1).TypeDocument Is Nothing Then
                                    ' The row is dropped when it has no document type or lacks
                                    ' the selected one; Contains is a substring test on the
                                    ' joined text. addForResp records the drop so the line
                                    ' count and lists are rolled back below.
                                    oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                    addForResp = True
                                ElseIf Not oReturnValue(oReturnValue.Count - 1).TypeDocument.Contains(TypeDocument) Then
                                    oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                    addForResp = True
                                End If
                            End If

                            If Not addForResp Then 'Gestion des règles
                                ' A row is kept when its rule contains the selected rule or
                                ' its other rule contains the selected other rule. It is
                                ' dropped only when both tests fail.
                                If RegleConservation = "TOUS" And AutreRegle = "TOUS" Then
                                    'rien à vérifier
                                Else
                                    'si une règle qui fitte avec le paramètre ou une autre règle alors on affiche
                                    If (oReturnValue(oReturnValue.Count - 1).RegleConservation Is Nothing OrElse Not oReturnValue(oReturnValue.Count - 1).RegleConservation.Contains(RegleConservation)) _
                                    And (oReturnValue(oReturnValue.Count - 1).AutreRegle Is Nothing OrElse Not oReturnValue(oReturnValue.Count - 1).AutreRegle.Contains(AutreRegle)) Then
                                        oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                        addForResp = True
                                    End If
                                End If
                            End If
                            ' Index of the last kept row, taken before a possible "Autre" line
                            ' is appended, so the metadata below is read for the real row and
                            ' not the added one. After a drop this can be -1; it is then not
                            ' used.
                            totalNbrEnreg = oReturnValue.Count - 1

                            ' In Visual Basic a Nothing string equals String.Empty, so only a
                            ' non-empty other rule adds the extra "Autre" line. That line
                            ' takes a place on the page, hence the extra count.
                            If Not addForResp AndAlso Not oReturnValue(oReturnValue.Count - 1).AutreRegle = String.Empty Then
                                ' 20110425 Auparavant s'il y'avait une autre regle, elle n'apparaissait jamais au rapport car  elle ne faisait pas de lignes de détails (comprend une autre regle qui est dans RegleConservation)
                                'rajouter une 2ème ligne du contenant avec la rgr autre regle dans règle
                                Dim oGedObjet As New ContenantReportEntity
                                oGedObjet.NoContenant = oReturnValue(oReturnValue.Count - 1).NoContenant
                                DirectCast(oGedObjet, GEDObjet).CodeUniteAdministrative = DirectCast(oReturnValue(oReturnValue.Count - 1), GEDObjet).CodeUniteAdministrative
                                oGedObjet.RegleConservation = "Autre"
                                ' le titre de l'objet n'était pas passé (la copie de la ligne se faisait dans une autre ligne de code)
                                oGedObjet.TitreObjet = oReturnValue(oReturnValue.Count - 1).TitreObjet
                                oGedObjet.CodeClassification = oReturnValue(oReturnValue.Count - 1).CodeClassification
                                oGedObjet.NumeroSequence = oReturnValue(oReturnValue.Count - 1).NumeroSequence
                                oGedObjet.AutreRegle = oReturnValue(oReturnValue.Count - 1).AutreRegle
                                oReturnValue.Add(oGedObjet)
                                nbrEnreg += 1
                            End If

                            If addForResp Then
                                ' Undoes the count of the dropped row and resets the collected
                                ' lists to lstVide, so they do not carry over to the next row.
                                ' The flag is cleared so the end of this box is still padded.
                                nbrEnreg -= 1
                                addForResp = False
                                cntLstTypeDocument = 0
                                cntLstResponsable = 0
                                lstTypeDocument = lstVide
                                lstResponsable = lstVide
                            Else
                                ' Metadata is read for the kept row and merged again onto the
                                ' box's first row.
                                GetMetas(oReturnValue(totalNbrEnreg).IdContenuSommaire, "TypeDocument")
                                If reportDisposition = "S" Then
                                    GetMetas(oReturnValue(totalNbrEnreg).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(oReturnValue(totalNbrEnreg).IdContenuSommaire, oSession)
                                End If
                                oReturnValue(lastIndexInsertForPaddingLinesDetailed).TypeDocument = InitTypesDocument(lastIndexInsertForPaddingLinesDetailed)
                                oReturnValue(lastIndexInsertForPaddingLinesDetailed).Responsable = InitResponsable(lastIndexInsertForPaddingLinesDetailed)

                                ' previousPreviousNoCont still holds an index inside the
                                ' current box, so the break keys come from this box. It then
                                ' moves past the last row, where padding for this box will go.
                                duplIpPrevContNoCont = oReturnValue(previousPreviousNoCont).NoContenant
                                duplIpPrevContUnitAdm = DirectCast(oReturnValue(previousPreviousNoCont), GEDObjet).CodeUniteAdministrative
                                previousPreviousNoCont = oReturnValue.Count

                                booFirstRead = False
                            End If


                        Else

                            ' Reached when the row just read starts a new box or
                            ' administrative unit. The previous box is padded up to a whole
                            ' page. Padding goes in at previousPreviousNoCont, which points
                            ' just past that box's last row, so it lands before the new row
                            ' already added.
                            If Not addForResp Or (oReturnValue(oReturnValue.Count - 1).NoContenant = duplIpPrevContNoCont And DirectCast(oReturnValue(oReturnValue.Count - 1), GEDObjet).CodeUniteAdministrative = duplIpPrevContUnitAdm) Then
                                modRest = (nbrEnreg / nbrItemsByPage) + 1
                                firstPageEnreg = nbrEnreg - 1
                                ' Reduces the count to the lines on the box's last page, in
                                ' the range 1 to nbrItemsByPage. Here nbrEnreg also counts the
                                ' row that opened the new box, so that row is left out. With 20
                                ' lines per page, 27 counted lines leave 6, so 14 padding lines
                                ' are inserted; 41 leave 20, so none are.
                                While firstPageEnreg > nbrItemsByPage
                                    firstPageEnreg = firstPageEnreg - nbrItemsByPage
                                End While
                                nbrEnregFirstPage = nbrItemsByPage - firstPageEnreg
                                For i = 1 To nbrEnregFirstPage
                                    ' Padding lines carry the previous box and unit values, so
                                    ' they group with that box rather than with the new one.
                                    oReturnValue.Insert(previousPreviousNoCont, CreateBordereauFromDataReader(oSession, reportType, oReader, True, duplIpPrevContNoCont, duplIpPrevContUnitAdm, reportDisposition, params))
                                Next
                                ' Restarts the line count at the new row, which is already in
                                ' the list.
                                nbrEnreg = 1
                            End If

                            addForResp = False

                            'Liste des types de document multivalué
                            cntLstTypeDocument = 0
                            cntLstResponsable = 0

                            ' The new box's first row now sits after the inserted padding. Its
                            ' joined document types and managers are written at this index.
                            lastIndexInsertForPaddingLinesDetailed = oReturnValue.Count - 1


                            If TypeDocument <> "TOUS" Then
                                'rapport par type de doc
                                If oReturnValue(oReturnValue.Count - 1).TypeDocument Is Nothing Then
                                    oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                    addForResp = True
                                ElseIf Not oReturnValue(oReturnValue.Count - 1).TypeDocument.Contains(TypeDocument) Then
                                    oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                    addForResp = True
                                End If
                            End If

                            If Not addForResp Then 'Gestion des règles
                                If RegleConservation = "TOUS" And AutreRegle = "TOUS" Then
                                    'rien à vérifier
                                Else
                                    'si une règle qui fitte avec le paramètre ou une autre règle alors on affiche
                                    If (oReturnValue(oReturnValue.Count - 1).RegleConservation Is Nothing OrElse Not oReturnValue(oReturnValue.Count - 1).RegleConservation.Contains(RegleConservation)) _
                                    And (oReturnValue(oReturnValue.Count - 1).AutreRegle Is Nothing OrElse Not oReturnValue(oReturnValue.Count - 1).AutreRegle.Contains(AutreRegle)) Then
                                        oReturnValue.RemoveAt(oReturnValue.Count - 1)
                                        addForResp = True
                                    End If
                                End If
                            End If

                            totalNbrEnreg = oReturnValue.Count - 1

                            If Not addForResp AndAlso Not oReturnValue(oReturnValue.Count - 1).AutreRegle = String.Empty Then
                                ' 20110425 Auparavant s'il y'avait une autre regle, elle n'apparaissait jamais au rapport car  elle ne faisait pas de lignes de détails (comprend une autre regle qui est dans RegleConservation)
                                'rajouter une 2ème ligne du contenant avec la rgr autre regle dans règle
                                Dim oGedObjet As New ContenantReportEntity
                                oGedObjet.NoContenant = oReturnValue(oReturnValue.Count - 1).NoContenant
                                DirectCast(oGedObjet, GEDObjet).CodeUniteAdministrative = DirectCast(oReturnValue(oReturnValue.Count - 1), GEDObjet).CodeUniteAdministrative
                                oGedObjet.RegleConservation = "Autre"
                                ' le titre de l'objet n'était pas passé (la copie de la ligne se faisait dans une autre ligne de code)
                                oGedObjet.TitreObjet = oReturnValue(oReturnValue.Count - 1).TitreObjet
                                oGedObjet.CodeClassification = oReturnValue(oReturnValue.Count - 1).CodeClassification
                                oGedObjet.NumeroSequence = oReturnValue(oReturnValue.Count - 1).NumeroSequence
                                oGedObjet.AutreRegle = oReturnValue(oReturnValue.Count - 1).AutreRegle
                                oReturnValue.Add(oGedObjet)
                                nbrEnreg += 1
                            End If

                            If addForResp Then
                                nbrEnreg -= 1
                                cntLstTypeDocument = 0
                                cntLstResponsable = 0
                                lstTypeDocument = lstVide
                                lstResponsable = lstVide
                            Else
                                GetMetas(oReturnValue(totalNbrEnreg).IdContenuSommaire, "TypeDocument")
                                If reportDisposition = "S" Then
                                    GetMetas(oReturnValue(totalNbrEnreg).IdContenuSommaire, "Responsable")
                                Else
                                    GetResponsable(oReturnValue(totalNbrEnreg).IdContenuSommaire, oSession)
                                End If
                                oReturnValue(lastIndexInsertForPaddingLinesDetailed).TypeDocument = InitTypesDocument(lastIndexInsertForPaddingLinesDetailed)
                                oReturnValue(lastIndexInsertForPaddingLinesDetailed).Responsable = InitResponsable(lastIndexInsertForPaddingLinesDetailed)

                                ' The new box's first row becomes the reference for later box
                                ' and unit comparisons.
                                duplIpPrevContNoCont = oReturnValue(lastIndexInsertForPaddingLinesDetailed).NoContenant
                                duplIpPrevContUnitAdm = DirectCast(oReturnValue(lastIndexInsertForPaddingLinesDetailed), GEDObjet).CodeUniteAdministrative
                                previousPreviousNoCont = oReturnValue.Count

                                nbrPage = 1
                            End If

                        End If

                    End If

                End While

                'Fin de la boucle des lignes ------------------------------------------------------------------------------

                'Si le resultset possède des lignes et il y a eu de la liaison
                If (oReturnValue.Count > 0) And (liaisonDeclee) Then

                    'Gestion du padding de la dernière page avec des lignes de padding
                    firstPageEnreg = nbrEnreg
                    ' Pads the last box of the pass the same way as within the loop.
                    While firstPageEnreg > nbrItemsByPage
                        firstPageEnreg = firstPageEnreg - nbrItemsByPage
                    End While
                    ' A count of zero adds no padding, and a full last page gives zero padding
                    ' lines.
                    If firstPageEnreg > 0 Then
                        nbrEnregFirstPage = nbrItemsByPage - firstPageEnreg
                        For i = 1 To nbrEnregFirstPage
                            oReturnValue.Add(CreateBordereauFromDataReader(oSession, reportType, oReader, True, duplIpPrevContNoCont, duplIpPrevContUnitAdm, reportDisposition, params))
                        Next
                    End If

                End If

                ' Moves the next pass's padding insertion point to the end of the rows already
                ' produced.
                previousPreviousNoCont = oReturnValue.Count

            Next  'Loop sur les dispositions

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransfert'", ex)
            ' Failures are logged, then rethrown as DALException with the original message
            ' appended and the original exception kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransfert") & ex.Message, ex)


        Finally
            ' The reader is closed only if it is still open.
            If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If
            If Not oCommand Is Nothing Then oCommand.Dispose()
        End Try

        Return oReturnValue

    End Function

    ''' <summary>
    ''' Joins the collected document types with ", " and trims the last separator, so A and B
    ''' give "A, B". An empty list gives an empty string.
    ''' </summary>
    Private Function InitTypesDocument(ByVal noLigne As Integer) As String
        Dim typesDocument As String = String.Empty
        If lstTypeDocument.Count > 0 Then
            Dim sb As New StringBuilder
            For Each item As String In lstTypeDocument
                sb.Append(item.ToString & ", ")
            Next
            sb.Remove(sb.Length - 2, 2)
            typesDocument = sb.ToString
        End If
        Return typesDocument
    End Function

    ''' <summary>
    ''' Empty names are skipped. gotMeta guards the trim, so a list holding only empty entries
    ''' returns an empty string instead of trimming an empty builder.
    ''' </summary>
    Private Function InitResponsable(ByVal noLigne As Integer) As String
        Dim gotMeta As Boolean
        Dim resp As String = String.Empty
        If lstResponsable.Count > 0 Then
            Dim sb As New StringBuilder
            For Each item As String In lstResponsable
                If Not String.IsNullOrEmpty(item) Then
                    sb.Append(item.ToString & ", ")
                    gotMeta = True
                End If
            Next
            If gotMeta Then
                sb.Remove(sb.Length - 2, 2)
                resp = sb.ToString
            End If

        End If

        Return resp
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Récupère les données pour le rapport Contrats à échéance
    ''' </summary>
    ''' <param name="osession"></param>
    ''' <param name="idconvention"></param>
    ''' <param name="deNoContenant"></param>
    ''' <param name="aNoContenant"></param>
    ''' <param name="deAdr"></param>
    ''' <param name="aAdr"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Function GetContratsAEcheance(ByVal osession As DALSession, _
                                  ByVal idconvention As Long, _
                                  ByVal deNoContenant As String, _
                                  ByVal aNoContenant As String, _
                                  ByVal deAdr As String, _
                                  ByVal aAdr As String, _
                                  ByVal statut() As String) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContratsAEcheance


        'Déclaration des variables
        Dim oReturnValue As New List(Of ContenantReportEntity)
        Dim oCommand As New SqlCommand
        Dim oReader As SqlClient.SqlDataReader = Nothing
        Dim liaisonDeclee As Boolean = False
        Dim SQLString As New StringBuilder

        'Configuration de la commande
        oCommand.CommandType = CommandType.Text
        oCommand.Connection = CType(Session.Connection, SqlConnection)
        '2016-05-06 Utilisation du timeout pour les select
        oCommand.CommandTimeout = Parametres.CommandTimeOutSelect
        Session.BindToTransaction(oCommand)

        ' Builds the expiring-contracts query from the base text plus optional filters, then
        ' maps each row with no paging or padding.
        oCommand.CommandText = SQLFETCHCONTRATSAECHEANCE
        MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idconvention)

        'Gestion de la plage de numéros de contenant
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            oCommand.CommandText += " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant"
            MssqlCommun.AddParamToCommand(oCommand, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            MssqlCommun.AddParamToCommand(oCommand, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        'Gestion de la plage d'allées
        If deAdr <> "TOUS" And aAdr <> "TOUS" Then
            oCommand.CommandText += " AND SYGID_LOCALISATIONETENDUE.CODE BETWEEN @deAdr AND @aAdr"
            MssqlCommun.AddParamToCommand(oCommand, "deAdr", SqlDbType.VarChar, deAdr)
            MssqlCommun.AddParamToCommand(oCommand, "aAdr", SqlDbType.VarChar, aAdr)
        End If

        'Gestion des statuts
        Dim firstPassStatut As Boolean = False
        SQLString.Append(" AND SYGID_CONTENANT.STATUT in (")
        ' statut must not be Nothing. The query text is built outside the Try, so errors here
        ' are not logged or wrapped; only execution and reading are.
        For Each valeur As String In statut
            If valeur <> "" And valeur <> Nothing And valeur <> "Tous" Then
                Select Case valeur
                    Case "En entrepôt"
                        SQLString.Append("0")
                    Case "En transit"
                        SQLString.Append("2")
                    Case "En entrepôt externe"
                        SQLString.Append("1")
                End Select
                SQLString.Append(",")
                firstPassStatut = True
            End If
        Next
        'S'il y a eu au moins un statut sélectionné, alors on modifie le sql à la volée
        If firstPassStatut Then
            ' Removes the trailing comma. When nothing is selected the clause is left out, so
            ' every status is returned.
            SQLString.Remove(SQLString.Length - 1, 1)
            SQLString.Append(") ")
            oCommand.CommandText += SQLString.ToString
        End If

        Try
            oReader = oCommand.ExecuteReader()

            'Structure de la boucle de remplissage et de ruptures conditionnelles ============================================

            'Boucle pour chaque ligne du reader
            While oReader.Read()
                'Appel de la fonction pour alimenter un objet suivant les enregistrements
                oReturnValue.Add(CreateContratsAEcheanceFromDataReader(osession, oReader))
            End While

            'Fin de la boucle des lignes ------------------------------------------------------------------------------

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetContratsAEcheance'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContratsAEcheance") & ex.Message, ex)


        Finally
            If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If
            If Not oCommand Is Nothing Then oCommand.Dispose()
        End Try

        Return oReturnValue

    End Function

#End Region

End Class
