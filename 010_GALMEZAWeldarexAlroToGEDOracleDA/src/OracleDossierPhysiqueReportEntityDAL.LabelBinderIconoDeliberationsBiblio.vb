' Builds and runs parameterized Oracle queries that feed four reports: labels for physical
' dossiers, iconographic dossiers, deliberation and minutes dossiers, and bibliographic
' references. Each method starts from a base SQL text held in a member and binds the convention
' id. It then appends optional AND conditions for each "from/to" pair and, where given, an ORDER
' BY clause. Finally it turns every row into a DossierPhysiqueReportEntity through a matching
' Create helper. Commands run on the session's connection inside its transaction, failures are
' logged and rethrown as DALException, and the reader and command are released in Finally. The
' label method also reads the m_nbrEtiquette and m_nbrVC members to decide how many entries each
' row yields, and resets them after every row.
Imports System.Collections.Generic
Imports System.Text
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Implémentation de la couche DAL: OracleDossierPhysiqueReportEntityDAL"

    ''' <summary>
    ''' Récupère les données permettant le remplissage des étiquette de dossier physique
    ''' </summary>
    ''' <param name="oSession">Objet de description de la session</param>
    ''' <param name="idConvention">Id de la convention liée aux objets</param>
    ''' <param name="affVolume">Texte à afficher à la place du volume</param>
    ''' <returns>Liste d'objets de type DossierPhysiqueReportEntity</returns>
    ''' <remarks></remarks>
    Public Function GetDossierPhysiqueLabelBinder(ByVal oSession As DALSession, ByVal idConvention As Long, _
                                                ByVal Codede As String, ByVal Codea As String, _
                                                    ByVal seqDe As String, ByVal seqA As String, ByVal affVolume As String, ByVal UnitAdmList As List(Of Long), ByVal selectionMult As List(Of String), ByVal Choix As String, ByVal etat() As String, ByVal LabelPosition As Integer) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueLabelBinder
        Dim listeReturn As New List(Of DossierPhysiqueReportEntity)

        'Référence 49287
        Dim tmpcomm As OracleCommand = New OracleCommand()
        Dim tmpreader As OracleDataReader = Nothing
        ' Stays True until the first row has been read, so the leading entries driven by
        ' LabelPosition are added once per call and not once per row.
        Dim etatoptionDebut As Boolean = True
        tmpcomm.CommandType = System.Data.CommandType.Text
        tmpcomm.Connection = CType(Me.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        ' Enlists the command in the session's current transaction before it runs, so the query
        ' sees the same transactional context as other work in the session.
        Me.Session.BindToTransaction(tmpcomm)


        ' Every clause appended below begins with AND or OR, so it extends the condition of this
        ' base query; the :IdConvention bind variable in that text is supplied next.
        tmpcomm.CommandText = Me.SQLFETCHDOSSIERPHYSIQUE
        OracleCommon.AddParamToCommand(tmpcomm, "IdConvention", OracleDbType.Int64, idConvention)
        ' Starts at zero and counts only the state values that produce a clause; it numbers the
        ' :etatN parameters and decides whether a clause opens with AND ( or continues with OR.
        Dim etatOK As Integer

        ' Choix decides how selectionMult is read: as object ids or as "code sequence" pairs. Any
        ' other value ignores selectionMult entirely.
        Select Case Choix
            Case "No Sequentiel"
                ' An empty selection adds no filter, so every object of the convention is kept.
                If selectionMult.Count > 0 Then

                    Dim selectionFilter As New StringBuilder
                    Dim idxSel As Integer = 0

                    selectionFilter.Append(" AND (OBJET.ID in (")
                    For Each selectedId As String In selectionMult
                        idxSel += 1
                        ' One bind variable per selected id keeps the values out of the SQL text;
                        ' three ids build "OBJET.ID in (:selId1,:selId2,:selId3," before the
                        ' trailing comma is removed.
                        selectionFilter.Append(":selId" & CStr(idxSel) & ",")
                        OracleCommon.AddParamToCommand(tmpcomm, "selId" & CStr(idxSel), OracleDbType.Varchar2, selectedId.ToString)
                    Next
                    ' Drops the comma left by the last id, which is why the loop can append a
                    ' comma after every entry without a special case.
                    selectionFilter.Remove(selectionFilter.Length - 1, 1)
                    selectionFilter.Append(")) ")


                    tmpcomm.CommandText &= selectionFilter.ToString

                End If
            ' Each entry holds a classification code and an optional sequence number, separated by
            ' the first space.
            Case "Code Classification"
                If selectionMult.Count > 0 Then

                    Dim codeClassFilter As New StringBuilder
                    Dim idxCode As Integer = 0

                    codeClassFilter.Append(" AND (")
                    For Each codeSequence As String In selectionMult
                        Dim noSeqAvec As Integer
                        ' The split uses the first space only. "A12 3" gives code "A12" and
                        ' sequence "3", while "A12 " gives code "A12" and an empty sequence.
                        noSeqAvec = codeSequence.IndexOf(" ")
                        Dim tabCode As String
                        Dim tabSeq As String
                        tabCode = Trim(codeSequence.Substring(0, noSeqAvec))
                        tabSeq = Trim(codeSequence.Substring(noSeqAvec + 1))
                        idxCode += 1
                        codeClassFilter.Append(" (CODECLASSIFICATION.CODE = ")
                        codeClassFilter.Append(":codeCl" & CStr(idxCode))
                        OracleCommon.AddParamToCommand(tmpcomm, "codeCl" & CStr(idxCode), OracleDbType.Varchar2, tabCode)

                        ' A sequence condition is added only when a space follows at least one
                        ' character. An empty sequence part matches rows whose sequence is NULL
                        ' rather than an empty string.
                        If noSeqAvec > 0 Then
                            If tabSeq = "" Then
                                codeClassFilter.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")
                            Else
                                codeClassFilter.Append(" AND CALENDRIER.NUMEROSEQUENCE = :seqCl" & CStr(idxCode))
                                OracleCommon.AddParamToCommand(tmpcomm, "seqCl" & CStr(idxCode), OracleDbType.Varchar2, tabSeq)
                            End If
                        End If
                        ' Each entry's group is closed and joined with OR. Two entries produce "
                        ' AND ( (CODE = :codeCl1 AND NUMEROSEQUENCE = :seqCl1) OR  (CODE =
                        ' :codeCl2)) " once the tail is trimmed.
                        codeClassFilter.Append(") OR ")
                    Next
                    ' Removing four characters strips the final " OR " but keeps the ")" that
                    ' closes the last entry; the next Append closes the outer "AND (".
                    codeClassFilter.Remove(codeClassFilter.Length - 4, 4)
                    codeClassFilter.Append(")")

                    tmpcomm.CommandText &= codeClassFilter.ToString

                End If
        End Select


        ' pour les codes classifications
        If ((Codede <> "TOUS") And (Codea <> "TOUS") And ((seqDe <> "") Or (seqA <> ""))) Then
            ' Both code bounds are set and at least one sequence bound is given, so each bound
            ' becomes code plus sequence. Codede "A1", seqDe "05", Codea "B2", seqA "" compare
            ' against the range 'A105' to 'B2'.
            Dim de As String = Codede & seqDe
            Dim a As String = Codea & seqA

            ' The comparison is a case-insensitive string ordering of the concatenated column
            ' values. In Oracle, concatenating a NULL sequence yields the code alone, so such rows
            ' are compared on their code.
            tmpcomm.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) || UPPER(CALENDRIER.NUMEROSEQUENCE) BETWEEN UPPER(:de) AND UPPER(:a)"
            OracleCommon.AddParamToCommand(tmpcomm, "de", OracleDbType.Varchar2, de)
            OracleCommon.AddParamToCommand(tmpcomm, "a", OracleDbType.Varchar2, a)
        Else
            If (Codede <> "TOUS") And (Codea <> "TOUS") Then

                ' Reached when both code bounds are set but neither sequence bound is given, so
                ' only the classification code is range-filtered.
                tmpcomm.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) BETWEEN UPPER(:de) AND UPPER(:a)"
                OracleCommon.AddParamToCommand(tmpcomm, "de", OracleDbType.Varchar2, Codede)
                OracleCommon.AddParamToCommand(tmpcomm, "a", OracleDbType.Varchar2, Codea)
            Else
                ' The sequence range is used alone when the code range is disabled. Each
                ' bound is applied on its own.
                If (seqDe <> "") Then

                    ' The sequence bounds are compared as upper-cased strings, so ordering is
                    ' lexical: "10" sorts before "9".
                    tmpcomm.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                    OracleCommon.AddParamToCommand(tmpcomm, "seqde", OracleDbType.Varchar2, seqDe)
                End If
                If (seqA <> "") Then
                    tmpcomm.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                    OracleCommon.AddParamToCommand(tmpcomm, "seqa", OracleDbType.Varchar2, seqA)
                End If
            End If
        End If
        'Référence 49287 - Fin

        'état
        For Each selectedEtat As String In etat
            ' Empty entries, Nothing and "Tous" add no clause, so an array holding only such
            ' values leaves the state unfiltered.
            If selectedEtat <> "" And selectedEtat <> Nothing And selectedEtat <> "Tous" Then
                etatOK = etatOK + 1
                If etatOK > 1 Then
                    ' The first kept state opens " AND (" and every later one continues with " OR
                    ' ". Two states give "AND (ETAT = :etat1 OR ETAT = :etat2", closed after the
                    ' loop.
                    tmpcomm.CommandText &= " OR CALENDRIER.ETAT = :etat" & CStr(etatOK)
                Else
                    tmpcomm.CommandText &= " AND (CALENDRIER.ETAT = :etat" & CStr(etatOK)
                End If
                ' Maps the state labels to the stored numeric codes 0, 1 and 2, bound as Int16.
                Select Case selectedEtat
                    Case "Actif"
                        OracleCommon.AddParamToCommand(tmpcomm, "etat" & CStr(etatOK), OracleDbType.Int16, 0)
                    Case "Semi-Actif"
                        OracleCommon.AddParamToCommand(tmpcomm, "etat" & CStr(etatOK), OracleDbType.Int16, 1)
                    Case "Inactif"
                        OracleCommon.AddParamToCommand(tmpcomm, "etat" & CStr(etatOK), OracleDbType.Int16, 2)
                End Select

            End If
        Next
        ' The parenthesis is closed only when a state clause was actually opened.
        If etatOK > 0 Then
            tmpcomm.CommandText &= ")"
        End If


        If UnitAdmList.Count > 0 Then

            ' GetStringUnitAdmGrantRead supplies the SQL text that restricts rows by the
            ' administrative unit column named here. An empty list applies no unit restriction.
            tmpcomm.CommandText &= GetStringUnitAdmGrantRead(UnitAdmList, "OBJET.IDUNITEADMINISTRATIVE")

        End If


        ' Rows come back ordered by code then sequence, and the label entries are appended in this
        ' same order.
        tmpcomm.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE"

        Try
            tmpreader = tmpcomm.ExecuteReader()

            Dim i As Integer
            Dim j As Integer
            Dim debutEtiquette As Integer
            ' On the first row, LabelPosition entries are built with the flag argument True and
            ' counters 0 before the row's own entries. A value of 3 puts three such entries at the
            ' head of the list, while 0 or less adds none.
            debutEtiquette = LabelPosition

            While tmpreader.Read()
                If etatoptionDebut = True Then

                    For j = 1 To debutEtiquette
                        listeReturn.Add(CreateDossierPhysiqueFromDataReader(oSession, tmpreader, affVolume, "", "", "", True, 0, 0))
                    Next

                    etatoptionDebut = False
                End If

                ' Every row yields at least this entry, built with counter 1.
                listeReturn.Add(CreateDossierPhysiqueFromDataReader(oSession, tmpreader, affVolume, "", "", "", False, 1, 0))

                ' The two loops cover m_nbrEtiquette × m_nbrVC positions and skip (1,1), which was
                ' added just above. With values 2 and 3, five more entries follow with counters
                ' 2,3,1,2,3. When m_nbrEtiquette is 0 the row yields one entry.
                For j = 1 To Me.m_nbrEtiquette
                    For i = 1 To Me.m_nbrVC

                        If (j <> 1) Or (i <> 1) Then
                            listeReturn.Add(CreateDossierPhysiqueFromDataReader(oSession, tmpreader, affVolume, "", "", "", False, i, 0))
                        End If

                    Next

                Next
                ' Restores the defaults after each row. Unless the values change before the loops
                ' run for the next row, that row yields a single entry.
                Me.m_nbrEtiquette = 0
                Me.m_nbrVC = 1
            End While

        Catch ex As Exception
            ' Any failure while executing or building entries is logged, then rethrown as
            ' DALException with the original message appended and the original as inner exception.
            ' Entries built so far are discarded.
            Me.m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueLabelReportBinder'", ex)
            Throw New DALException(String.Format(Me.ERRORMESSAGE, "GetDossierPhysiqueLabelReportBinder") & ex.Message, ex)
        Finally
            ' The reader is released only if it was opened and is still open, while the command is
            ' disposed whether or not execution succeeded.
            If Not tmpreader Is Nothing Then
                If Not tmpreader.IsClosed Then
                    tmpreader.Close()
                    tmpreader.Dispose()
                End If
            End If
            If Not tmpcomm Is Nothing Then
                tmpcomm.Dispose()
            End If
        End Try

        ' Returns an empty list, never Nothing, when no row matches.
        Return listeReturn
    End Function

    ''' <summary>
    ''' Renvoi la liste des dossiers iconographiques
    ''' </summary>
    ''' <param name="osession"></param>
    ''' <param name="idconvention"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDossiersIconographiques(ByVal osession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idconvention As Long, ByVal deCote As String, ByVal aCote As String, ByVal UnitAdmList As List(Of Long)) As System.Collections.Generic.List(Of GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossiersIconographiques
        Dim listeReturn As New List(Of DossierPhysiqueReportEntity)
        Dim tmpcomm As OracleCommand = New OracleCommand()
        Dim tmpreader As OracleDataReader = Nothing
        tmpcomm.CommandType = System.Data.CommandType.Text
        tmpcomm.Connection = CType(Me.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        Me.Session.BindToTransaction(tmpcomm)
        'Chargement de la query SQL de récupération des informations des objets
        tmpcomm.CommandText = Me.SQLFETCHDOSSIERSICONOGR
        ' Select queries take their timeout from the shared Parametres setting.
        tmpcomm.CommandTimeout = Parametres.CommandTimeOutSelect
        OracleCommon.AddParamToCommand(tmpcomm, "IdConvention", OracleDbType.Int64, idconvention)
        ' The call range applies only when neither bound is "TOUS", so a single bound on its own
        ' filters nothing. The comparison is case-insensitive and lexical on metadata value 1.
        If (deCote <> "TOUS") And (aCote <> "TOUS") Then
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:deCote) AND UPPER(:aCote) "
            OracleCommon.AddParamToCommand(tmpcomm, "deCote", OracleDbType.Varchar2, deCote)
            OracleCommon.AddParamToCommand(tmpcomm, "aCote", OracleDbType.Varchar2, aCote)

        End If

        If UnitAdmList.Count > 0 Then

            ' Same administrative unit restriction as the label query, skipped for an empty list.
            tmpcomm.CommandText &= GetStringUnitAdmGrantRead(UnitAdmList, "OBJET.IDUNITEADMINISTRATIVE")

        End If

        Try
            tmpreader = tmpcomm.ExecuteReader()
            While tmpreader.Read()
                ' No ORDER BY is appended, so row order depends on the base query text alone.
                listeReturn.Add(CreateDossiersIconographiques(osession, tmpreader))
            End While
        Catch ex As Exception
            Me.m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersIconographiques'", ex)
            Throw New DALException(String.Format(Me.ERRORMESSAGE, "GetDossiersIconographiques") & ex.Message, ex)
        Finally
            If Not tmpreader Is Nothing Then
                If Not tmpreader.IsClosed Then
                    tmpreader.Close()
                    tmpreader.Dispose()
                End If
            End If
            If Not tmpcomm Is Nothing Then
                tmpcomm.Dispose()
            End If
        End Try

        Return listeReturn
    End Function

    ''' <summary>
    ''' Renvoi la liste pour le rapport pour les délibérations et les proces verbaux
    ''' </summary>
    ''' <param name="oSession"></param>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDossiersDeliberationProcesVerbaux(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idConvention As Long, ByVal deUA As String, ByVal aUA As String, ByVal deCote As String, ByVal aCote As String, ByVal deAvis As String, ByVal aAvis As String, ByVal deDescripteur As String, ByVal aDescripteur As String, ByVal deDateDeliberation As String, ByVal aDateDeliberation As String, ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal tri As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossiersDeliberationProcesVerbaux
        Dim listeReturn As New List(Of DossierPhysiqueReportEntity)

        Dim tmpcomm As OracleCommand = New OracleCommand()
        Dim tmpreader As OracleDataReader = Nothing
        tmpcomm.CommandType = System.Data.CommandType.Text
        tmpcomm.Connection = CType(Me.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        Me.Session.BindToTransaction(tmpcomm)

        tmpcomm.CommandText = Me.SQLFETCHDOSSIERPROCESVERBAUX
        tmpcomm.CommandTimeout = Parametres.CommandTimeOutSelect
        OracleCommon.AddParamToCommand(tmpcomm, "IdConvention", OracleDbType.Int64, idConvention)

        ' Each from/to pair below is independent and applies only when both of its bounds differ
        ' from "TOUS". The first pair filters on the administrative unit code.
        If (deUA <> "TOUS") And (aUA <> "TOUS") Then
            tmpcomm.CommandText &= " AND UPPER(SYGID_UNITEADMINISTRATIVE.CODE) BETWEEN UPPER(:deUA) AND UPPER(:aUA) "
            OracleCommon.AddParamToCommand(tmpcomm, "deUA", OracleDbType.Varchar2, deUA)
            OracleCommon.AddParamToCommand(tmpcomm, "aUA", OracleDbType.Varchar2, aUA)
        End If

        If (deCote <> "TOUS") And (aCote <> "TOUS") Then
            ' Metadata values 1 to 5 each hold a different criterion, and the alias number must
            ' match the join in the base query text.
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:deCote) AND UPPER(:aCote) "
            OracleCommon.AddParamToCommand(tmpcomm, "deCote", OracleDbType.Varchar2, deCote)
            OracleCommon.AddParamToCommand(tmpcomm, "aCote", OracleDbType.Varchar2, aCote)
        End If

        If (deAvis <> "TOUS") And (aAvis <> "TOUS") Then
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE2.VALEURE) BETWEEN UPPER(:deAvis) AND UPPER(:aAvis) "
            OracleCommon.AddParamToCommand(tmpcomm, "deAvis", OracleDbType.Varchar2, deAvis)
            OracleCommon.AddParamToCommand(tmpcomm, "aAvis", OracleDbType.Varchar2, aAvis)
        End If

        If (deDescripteur <> "TOUS") And (aDescripteur <> "TOUS") Then
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE3.VALEURE) BETWEEN UPPER(:deDescripteur) AND UPPER(:aDescripteur) "
            OracleCommon.AddParamToCommand(tmpcomm, "deDescripteur", OracleDbType.Varchar2, deDescripteur)
            OracleCommon.AddParamToCommand(tmpcomm, "aDescripteur", OracleDbType.Varchar2, aDescripteur)
        End If

        If (deDateDeliberation <> "TOUS") And (aDateDeliberation <> "TOUS") Then
            ' Unlike the other criteria, the deliberation dates are compared as raw strings
            ' without UPPER. The range follows chronological order only if the stored values and
            ' the bounds share a fixed-width, year-first format.
            tmpcomm.CommandText &= " AND GED_INSTANCEMETADONNEE5.VALEURE BETWEEN :deDateDeliberation AND :aDateDeliberation "
            OracleCommon.AddParamToCommand(tmpcomm, "deDateDeliberation", OracleDbType.Varchar2, deDateDeliberation)
            OracleCommon.AddParamToCommand(tmpcomm, "aDateDeliberation", OracleDbType.Varchar2, aDateDeliberation)
        End If

        If (deIdentificateur <> "TOUS") And (aIdentificateur <> "TOUS") Then
            ' The identifier range uses metadata value 4, numbered out of order relative to the
            ' date on value 5.
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE4.VALEURE) BETWEEN UPPER(:deIdentificateur) AND UPPER(:aIdentificateur) "
            OracleCommon.AddParamToCommand(tmpcomm, "deIdentificateur", OracleDbType.Varchar2, deIdentificateur)
            OracleCommon.AddParamToCommand(tmpcomm, "aIdentificateur", OracleDbType.Varchar2, aIdentificateur)
        End If

        'tri par Date Deliberation
        If tri = 1 Then
            ' tri 1 sorts by deliberation date, and tri 2 sorts by unit code then date. Any other
            ' value appends no ORDER BY. DATEDELIBERATION is unqualified, so the base query must
            ' expose that name.
            tmpcomm.CommandText &= " order by DATEDELIBERATION "
        ElseIf tri = 2 Then
            'tri par U.A puis par Date
            tmpcomm.CommandText &= " order by SYGID_UNITEADMINISTRATIVE.CODE, DATEDELIBERATION "
        End If

        Try
            tmpreader = tmpcomm.ExecuteReader()
            While tmpreader.Read()
                ' Each row becomes one entry through the helper dedicated to the deliberation
                ' report.
                listeReturn.Add(CreateDossiersDeliberationProcesVerbauxFromDataReader(oSession, tmpreader))
            End While
        Catch ex As Exception
            Me.m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersDeliberationProcesVerbaux'", ex)
            Throw New DALException(String.Format(Me.ERRORMESSAGE, "GetDossiersDeliberationProcesVerbaux") & ex.Message, ex)
        Finally
            If Not tmpreader Is Nothing Then
                If Not tmpreader.IsClosed Then
                    tmpreader.Close()
                    tmpreader.Dispose()
                End If
            End If
            If Not tmpcomm Is Nothing Then
                tmpcomm.Dispose()
            End If
        End Try

        Return listeReturn
    End Function

    ''' <summary>
    ''' Renvoi la liste pour le rapport des références bibliographiques
    ''' </summary>
    ''' <param name="osession"></param>
    ''' <param name="idconvention"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReferencesBibliographiques(ByVal osession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idconvention As Long, ByVal typeTri As Long, ByVal deAuteur As String, ByVal aAuteur As String, ByVal DeTitre As String, ByVal ATitre As String, ByVal DeAdrBiblio As String, ByVal AAdrBiblio As String) As System.Collections.Generic.List(Of GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetReferencesBibliographiques
        Dim listeReturn As New List(Of DossierPhysiqueReportEntity)

        Dim tmpcomm As OracleCommand = New OracleCommand()
        Dim tmpreader As OracleDataReader = Nothing
        tmpcomm.CommandType = System.Data.CommandType.Text
        tmpcomm.Connection = CType(Me.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        Me.Session.BindToTransaction(tmpcomm)
        'Chargement de la query SQL de récupération des informations des objets
        tmpcomm.CommandText = Me.SQLFETCHREFBIBLIO
        ' Uses the same configured select timeout as the other report queries.
        tmpcomm.CommandTimeout = Parametres.CommandTimeOutSelect
        OracleCommon.AddParamToCommand(tmpcomm, "IdConvention", OracleDbType.Int64, idconvention)


        ' The author range applies only when both bounds differ from "TOUS", comparing upper-cased
        ' values of metadata value 1.
        If (deAuteur <> "TOUS") And (aAuteur <> "TOUS") Then
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:deAuteur) AND UPPER(:aAuteur) "
            OracleCommon.AddParamToCommand(tmpcomm, "deAuteur", OracleDbType.Varchar2, deAuteur)
            OracleCommon.AddParamToCommand(tmpcomm, "aAuteur", OracleDbType.Varchar2, aAuteur)

        End If

        If (DeTitre <> "TOUS") And (ATitre <> "TOUS") Then
            ' The title range compares the object's own title column, not a metadata value, with
            ' the same case-insensitive lexical ordering.
            tmpcomm.CommandText &= " AND UPPER(OBJET.TITRE) BETWEEN UPPER(:DeTitre) AND UPPER(:ATitre) "
            OracleCommon.AddParamToCommand(tmpcomm, "DeTitre", OracleDbType.Varchar2, DeTitre)
            OracleCommon.AddParamToCommand(tmpcomm, "ATitre", OracleDbType.Varchar2, ATitre)

        End If

        If (DeAdrBiblio <> "TOUS") And (AAdrBiblio <> "TOUS") Then
            ' The library address range uses metadata value 2. The bind names are spelled in lower
            ' case here, independent of the VB parameter names.
            tmpcomm.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE2.VALEURE) BETWEEN UPPER(:deAdrBiblio) AND UPPER(:aAdrBiblio) "
            OracleCommon.AddParamToCommand(tmpcomm, "deAdrBiblio", OracleDbType.Varchar2, DeAdrBiblio)
            OracleCommon.AddParamToCommand(tmpcomm, "aAdrBiblio", OracleDbType.Varchar2, AAdrBiblio)

        End If

        ' typeTri 1, 2 and 3 sort by author, title and library address respectively. Any other
        ' value leaves the order to the base query.
        Select Case typeTri
            Case 1 'tri par auteur
                tmpcomm.CommandText &= " ORDER BY GED_INSTANCEMETADONNEE1.VALEURE "
            Case 2 'tri par titre
                tmpcomm.CommandText &= " ORDER BY OBJET.TITRE "
            Case 3 'Adresse de Bibliotheque
                tmpcomm.CommandText &= " ORDER BY GED_INSTANCEMETADONNEE2.VALEURE "
        End Select

        Try
            tmpreader = tmpcomm.ExecuteReader()
            While tmpreader.Read()
                ' Each row is turned into one entry by the bibliographic helper, and the list
                ' keeps the reader's order.
                listeReturn.Add(CreateReferencesBibliographiquesFromDataReader(osession, tmpreader))
            End While
        Catch ex As Exception
            Me.m_logger.Error("Erreur à l'exécution de la fonction 'GetReferencesBibliographiques'", ex)
            Throw New DALException(String.Format(Me.ERRORMESSAGE, "GetReferencesBibliographiques") & ex.Message, ex)
        Finally
            If Not tmpreader Is Nothing Then
                If Not tmpreader.IsClosed Then
                    tmpreader.Close()
                    tmpreader.Dispose()
                End If
            End If
            If Not tmpcomm Is Nothing Then
                tmpcomm.Dispose()
            End If
        End Try

        Return listeReturn
    End Function


#End Region
End Class
