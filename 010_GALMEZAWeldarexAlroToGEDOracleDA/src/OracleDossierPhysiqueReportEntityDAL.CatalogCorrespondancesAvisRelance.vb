' Builds, runs and maps three Oracle report queries: a catalog list of physical files, a
' correspondence report and a reminder-notice report. Each method starts from a SQL constant,
' appends optional filter clauses and an ORDER BY, binds parameters, then turns each row into a
' DossierPhysiqueReportEntity through a Create… helper. The correspondence and reminder methods
' run one query per object type in a fixed order and append every result to a single list, so rows
' come out grouped by type. All commands use the shared Session connection and join its current
' transaction. Any failure is logged and rethrown as a DALException that wraps the original
' exception.
Imports System.Data
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

    ''' <summary>
    ''' Returns catalog rows for one convention, optionally narrowed by title, author, year and
    ''' call-number ranges and sorted by typeTri. A range is applied only when both of its bounds
    ''' differ from "TOUS". The other bounds are ignored.
    ''' </summary>
    Public Function GetDossiersCatalographiques(
      ByVal osession As DALSession,
      ByVal idconvention As Long,
      ByVal typeTri As Long,
      ByVal DeTitre As String,
      ByVal ATitre As String,
      ByVal DeAuteur As String,
      ByVal AAuteur As String,
      ByVal DeAnAcquisPubli As String,
      ByVal AAnAcquisPubli As String,
      ByVal DeCote As String,
      ByVal ACote As String
      ) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossiersCatalographiques

        ' Stays empty when no row matches, so callers get an empty list rather than Nothing.
        Dim retval As New List(Of DossierPhysiqueReportEntity)

        Dim cmd As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        ' The connection comes from the class's Session, while osession is only handed on to the
        ' row-mapping helper.
        cmd.Connection = CType(Session.Connection, OracleConnection)
        ' Enlists the command in the session's open transaction, if any, so the read sees that
        ' transaction's uncommitted changes.
        Session.BindToTransaction(cmd)

        ' The filter fragments below all start with " AND ", so the base query must already end
        ' inside a WHERE clause that uses the :IdConvention bind.
        cmd.CommandText = SQLFETCHDOSSIERSCATALOGR
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

        ' If only one bound is "TOUS", the whole filter is skipped. BETWEEN is inclusive and
        ' compares upper-cased strings, so with "b" to "d" a title "Dz" is excluded while "D" is
        ' kept.
        If DeTitre <> "TOUS" And ATitre <> "TOUS" Then
            cmd.CommandText += " AND UPPER(OBJET.TITRE) BETWEEN UPPER(:DeTitre) AND UPPER(:ATitre) "
            OracleCommon.AddParamToCommand(cmd, "DeTitre", OracleDbType.Varchar2, DeTitre)
            OracleCommon.AddParamToCommand(cmd, "ATitre", OracleDbType.Varchar2, ATitre)
        End If

        ' The author is read from the GED_INSTANCEMETADONNEE1 join, so the range compares text,
        ' not names split into parts.
        If DeAuteur <> "TOUS" And AAuteur <> "TOUS" Then
            cmd.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:DeAuteur) AND UPPER(:AAuteur) "
            OracleCommon.AddParamToCommand(cmd, "DeAuteur", OracleDbType.Varchar2, DeAuteur)
            OracleCommon.AddParamToCommand(cmd, "AAuteur", OracleDbType.Varchar2, AAuteur)
        End If

        ' The year range is compared as text. "2015" falls between "2010" and "2020", but years of
        ' different lengths do not sort numerically.
        If DeAnAcquisPubli <> "TOUS" And AAnAcquisPubli <> "TOUS" Then
            cmd.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE2.VALEURE) BETWEEN UPPER(:DeAnAcquisPubli) AND UPPER(:AAnAcquisPubli) "
            OracleCommon.AddParamToCommand(cmd, "DeAnAcquisPubli", OracleDbType.Varchar2, DeAnAcquisPubli)
            OracleCommon.AddParamToCommand(cmd, "AAnAcquisPubli", OracleDbType.Varchar2, AAnAcquisPubli)
        End If

        ' The call-number range uses the GED_INSTANCEMETADONNEE3 join. Like the other ranges, it
        ' is inclusive and ignores case.
        If DeCote <> "TOUS" And ACote <> "TOUS" Then
            cmd.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE3.VALEURE) BETWEEN UPPER(:DeCote) AND UPPER(:ACote) "
            OracleCommon.AddParamToCommand(cmd, "DeCote", OracleDbType.Varchar2, DeCote)
            OracleCommon.AddParamToCommand(cmd, "ACote", OracleDbType.Varchar2, ACote)
        End If

        'ordonner le CommandText selon le Critère de Tri choisi
        Select Case typeTri
            ' typeTri 1 to 4 picks title, author, year or call number. Any other value adds no
            ' ORDER BY, so rows arrive in whatever order the database returns them.
            Case 1
                cmd.CommandText += " ORDER BY OBJET.TITRE "
            Case 2
                cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE1.VALEURE "
            Case 3
                cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE2.VALEURE "
            Case 4
                cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE3.VALEURE "
        End Select

        ' Appending SQL above must finish before ExecuteReader runs, because the command text
        ' cannot change after the query starts.
        Try
            reader = cmd.ExecuteReader()

            While reader.Read()
                retval.Add(CreateDossiersCatalographiques(osession, reader))
            End While
        Catch ex As Exception
            ' The error is logged here and then rethrown, so callers see only a DALException whose
            ' message is ERRORMESSAGE, formatted with the method name and followed by the original
            ' message.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersCatalographiques'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossiersCatalographiques") & ex.Message, ex)
        Finally
            ' Runs on success and on failure, so the reader and command are released even when
            ' reading throws.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Collects correspondence rows for physical files, then files, then e-mails, each from its own
    ''' query. In task mode, rows are limited to the IDs that GetIds derives from IdsTaches.
    ''' Otherwise they are filtered by convention, title, class code, sequence, state, copy type and
    ''' administrative units.
    ''' </summary>
    Public Function GetCorrespondances(ByVal osession As DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal idconvention As Long, ByVal deTitre As String, ByVal aTitre As String, ByVal deCodeClass As String, ByVal aCodeClass As String, ByVal deSeq As String, ByVal aSeq As String, ByVal etat() As String, ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long), ByVal tri As Long, ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetCorrespondances
        Dim retval As New List(Of DossierPhysiqueReportEntity)
        Dim cmd As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing
        Dim i As Integer
        Dim lbIdsFound As Boolean
        Dim MyTypeObjet As Integer

        ' The order of this array sets the order of rows in the result: all physical-file rows
        ' come first, then file rows, then e-mail rows.
        Dim TypeObjet() As Integer = {GEDObjetTypes.DossierPhysique, GEDObjetTypes.Fichier, GEDObjetTypes.Email}

        Try
            ' Each pass builds a new command from scratch, so parameters and SQL from one type
            ' never carry over to the next.
            For Each MyTypeObjet In TypeObjet
                ' Reset on every pass. If it stays True, the query for this type runs. It turns
                ' False only when task mode yields no IDs.
                lbIdsFound = True
                i = 0
                cmd = New OracleCommand()
                reader = Nothing

                cmd.CommandType = CommandType.Text

                m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances avant cmd.Connection")
                cmd.Connection = CType(Session.Connection, OracleConnection)
                Session.BindToTransaction(cmd)
                cmd.CommandTimeout = Parametres.CommandTimeOutSelect
                m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : CommandTimeout = " & Parametres.CommandTimeOutSelect.ToString)

                ' Each type has its own base query. The filters below refer to the aliases OBJET1,
                ' OBJET2, CALENDRIER and CODECLASSIFICATION, so every base query must expose them.
                Select Case MyTypeObjet
                    Case GEDObjetTypes.DossierPhysique
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : MyTypeObjet = " & GEDObjetTypes.DossierPhysique)
                        cmd.CommandText = SQLFETCHCORRESPONDANCES
                    Case GEDObjetTypes.Fichier
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : MyTypeObjet = " & GEDObjetTypes.Fichier)
                        cmd.CommandText = SQLFETCHCORRESPONDANCES_Fichier
                    Case GEDObjetTypes.Email
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : MyTypeObjet = " & GEDObjetTypes.Email)
                        cmd.CommandText = SQLFETCHCORRESPONDANCES_Courriel
                End Select

                ' Task mode replaces every other filter with the ID list. Convention, title,
                ' state, copy type and unit filters apply only outside task mode.
                If TraitementParGestionTaches = True Then
                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances avant GetIds")
                    ' The returned IDs are pasted directly into the SQL text as an IN list instead
                    ' of being bound as parameters.
                    Dim str As String = GetIds(IdsTaches, GEDObjetTypes.Email)
                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances après GetIds")
                    ' An empty ID string means no query runs for this type, which avoids an
                    ' invalid "IN ()" clause.
                    If Not String.IsNullOrEmpty(str) Then
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : IDS = " & str.ToString)
                        cmd.CommandText += " AND OBJET1.ID in (" & str & ")"
                    Else
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : lbIdsFound = FALSE")
                        lbIdsFound = False
                    End If
                Else
                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances pas à partir TraitementParGestionTaches")
                    ' Outside task mode, rows are always restricted to one convention before the
                    ' optional filters are added.
                    cmd.CommandText += " AND OBJET1.IDCONVENTION = :IdConvention "
                    OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

                    ' Physical files filter on the parent OBJET2 title, while files and e-mails
                    ' filter on their own OBJET1 title.
                    If deTitre <> "TOUS" And aTitre <> "TOUS" Then
                        Select Case MyTypeObjet
                            Case GEDObjetTypes.DossierPhysique
                                cmd.CommandText += " AND UPPER(OBJET2.TITRE) BETWEEN UPPER(:de) AND UPPER(:a) "
                            Case GEDObjetTypes.Fichier
                                cmd.CommandText += " AND UPPER(OBJET1.TITRE) BETWEEN UPPER(:de) AND UPPER(:a) "
                            Case GEDObjetTypes.Email
                                cmd.CommandText += " AND UPPER(OBJET1.TITRE) BETWEEN UPPER(:de) AND UPPER(:a) "
                        End Select
                        OracleCommon.AddParamToCommand(cmd, "de", OracleDbType.Varchar2, deTitre)
                        OracleCommon.AddParamToCommand(cmd, "a", OracleDbType.Varchar2, aTitre)
                    End If

                    ' The class-code range uses the same :de and :a placeholder names as the title
                    ' range. Each filter adds its own pair of parameters in order.
                    If deCodeClass <> "TOUS" And aCodeClass <> "TOUS" Then
                        cmd.CommandText += " AND UPPER(CODECLASSIFICATION.CODE) BETWEEN UPPER(:de) AND UPPER(:a)"
                        OracleCommon.AddParamToCommand(cmd, "de", OracleDbType.Varchar2, deCodeClass)
                        OracleCommon.AddParamToCommand(cmd, "a", OracleDbType.Varchar2, aCodeClass)

                        ' The sequence range is considered only when a class code range is
                        ' also set. Each non-empty sequence bound is applied on its own.
                        If deSeq <> "" Then
                            cmd.CommandText += " AND UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                            OracleCommon.AddParamToCommand(cmd, "seqde", OracleDbType.Varchar2, deSeq)
                        End If
                        If aSeq <> "" Then
                            cmd.CommandText += " AND UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                            OracleCommon.AddParamToCommand(cmd, "seqa", OracleDbType.Varchar2, aSeq)
                        End If
                    End If

                    ' Builds the state filter from every entry that is not empty and not "Tous".
                    ' For {"Actif","Inactif"} it emits " AND (CALENDRIER.ETAT = :etat1 OR
                    ' CALENDRIER.ETAT = :etat2" and binds 0 and 2, and the closing ")" is added
                    ' after the loop. For {"Actif"} it emits no parentheses.
                    For Each MyEtat In etat
                        If MyEtat <> "" And MyEtat <> Nothing And MyEtat <> "Tous" Then
                            i = i + 1
                            If i > 1 Then
                                cmd.CommandText += " OR CALENDRIER.ETAT = :etat" & i
                            Else
                                ' Parentheses are decided from the array size, not from the number
                                ' of accepted entries. So {"Tous","Actif"} opens one and the check
                                ' after the loop closes it, keeping the SQL balanced.
                                If UBound(etat) > 0 Then
                                    cmd.CommandText += " AND (CALENDRIER.ETAT = :etat" & i
                                Else
                                    cmd.CommandText += " AND CALENDRIER.ETAT = :etat" & i
                                End If
                            End If

                            ' Maps state labels to stored codes: Actif is 0, Semi-Actif is 1 and
                            ' Inactif is 2.
                            If MyEtat = "Actif" Then
                                OracleCommon.AddParamToCommand(cmd, "etat" & i, OracleDbType.Int64, 0)
                            ElseIf MyEtat = "Semi-Actif" Then
                                OracleCommon.AddParamToCommand(cmd, "etat" & i, OracleDbType.Int64, 1)
                            ElseIf MyEtat = "Inactif" Then
                                OracleCommon.AddParamToCommand(cmd, "etat" & i, OracleDbType.Int64, 2)
                            End If
                        End If
                    Next
                    ' Closes the group opened for the first accepted state. Both checks must match
                    ' the opening condition, or the SQL would end up with an unmatched
                    ' parenthesis.
                    If i > 0 AndAlso UBound(etat) > 0 Then cmd.CommandText += ")"

                    ' "P" filters on copy code 2. Any other value except "TOUS" filters on code 1.
                    If exemplaire <> "TOUS" Then
                        cmd.CommandText += " AND CALENDRIER.EXEMPLAIRE = :exemplaire"
                        If exemplaire = "P" Then
                            OracleCommon.AddParamToCommand(cmd, "exemplaire", OracleDbType.Int64, 2)
                        Else
                            OracleCommon.AddParamToCommand(cmd, "exemplaire", OracleDbType.Int64, 1)
                        End If
                    End If

                    ' UnitAdmList must not be Nothing here, because Count is read before any
                    ' check. An empty list adds no unit restriction.
                    If UnitAdmList.Count > 0 Then
                        Dim AliasTable As String = "OBJET1.IDUNITEADMINISTRATIVE"
                        ' Physical files are secured through their parent OBJET2 unit, while files
                        ' and e-mails use their own OBJET1 unit.
                        If MyTypeObjet = GEDObjetTypes.DossierPhysique Then
                            AliasTable = "OBJET2.IDUNITEADMINISTRATIVE"
                        End If
                        cmd.CommandText += GetStringUnitAdmGrantRead(UnitAdmList, AliasTable)
                    End If
                End If

                ' When this is False, the pass only disposes its command and adds nothing for this
                ' type.
                If lbIdsFound = True Then
                    Select Case MyTypeObjet
                        Case GEDObjetTypes.DossierPhysique
                            ' The sort runs on title and then on task, task type, rank and
                            ' assignee fields, so the rows for one object and task arrive next to
                            ' each other for the mapper.
                            cmd.CommandText += " ORDER BY OBJET2.TITRE, OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                        Case GEDObjetTypes.Fichier
                            cmd.CommandText += " ORDER BY OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                        Case GEDObjetTypes.Email
                            cmd.CommandText += " ORDER BY OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                    End Select

                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances : cmd.CommandText = " & cmd.CommandText.ToString)
                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances avant cmd.ExecuteReader()")
                    reader = cmd.ExecuteReader()
                    m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances après cmd.ExecuteReader()")

                    Dim tmpCAFromDR As DossierPhysiqueReportEntity = Nothing
                    While reader.Read()
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances avant retVal.Add")
                        ' The mapper may return Nothing for a row. That row is then skipped, so
                        ' the result can hold fewer entries than rows read.
                        tmpCAFromDR = CreateCorrespondancesFromDataReader(osession, reader, MyTypeObjet, taskNumberActivate)
                        If tmpCAFromDR IsNot Nothing Then retval.Add(tmpCAFromDR)
                        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetCorrespondances après retVal.Add")
                    End While
                End If

                ' Cleans up each pass inside the loop. The Finally block handles only the command
                ' and reader still held when the loop ends or throws.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            Next
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetCorrespondances'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCorrespondances") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        ' Holds rows from all three types, in type order.
        Return retval
    End Function

    ''' <summary>
    ''' Collects reminder-notice rows for files, physical documents and e-mails from the tasks in
    ''' IdsTaches. Outside task mode, that list is first rebuilt by GetIdsTaches from the user,
    ''' task-type and date criteria.
    ''' </summary>
    Public Function GetAvisRelance(
        ByVal osession As DALSession,
        ByVal TraitementParGestionTaches As Boolean,
        ByVal IdsTaches As List(Of Long),
        ByVal idconvention As Long,
        ByVal usagerDeA As String,
        ByVal IdUsager As Long,
        ByVal IdUsagerFonction As Long,
        ByVal typeTache As String,
        ByVal dateDe As Date,
        ByVal dateA As Date,
        ByVal idUniteAdm As Long,
        ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetAvisRelance
        Dim retval As New List(Of DossierPhysiqueReportEntity)
        Dim cmd As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing
        Dim str As String = String.Empty
        Dim lbIdsFound As Boolean = False
        Dim MyTypeObjet As Integer
        ' Runs the queries in this order, so the result lists file rows first, then
        ' physical-document rows, then e-mail rows.
        Dim TypeObjet() As Integer = {GEDObjetTypes.Fichier, GEDObjetTypes.DocumentPhysique, GEDObjetTypes.Email}

        ' Outside task mode, the caller's IdsTaches is replaced, so only the search criteria
        ' matter.
        If Not TraitementParGestionTaches Then
            IdsTaches = GetIdsTaches(idconvention, usagerDeA, IdUsager, IdUsagerFonction, typeTache, dateDe, dateA)
        End If

        ' IdsTaches must not be Nothing in task mode. An empty list or an empty ID string leaves
        ' lbIdsFound False, and the method returns an empty list without querying.
        If IdsTaches.Count > 0 Then
            ' The type argument is the two type codes joined by a comma into text, and one ID
            ' string serves all three queries, including physical documents.
            str = GetIds(IdsTaches, GEDObjetTypes.Fichier & "," & GEDObjetTypes.Email)

            If Not String.IsNullOrEmpty(str) Then
                lbIdsFound = True
            End If
        End If

        ' The database is touched only when at least one ID was found.
        If lbIdsFound = True Then
            Try
                For Each MyTypeObjet In TypeObjet
                    ' Builds a new command for each type, on the shared connection and
                    ' transaction, with the select timeout.
                    cmd = New OracleCommand()
                    reader = Nothing
                    cmd.CommandType = CommandType.Text
                    cmd.Connection = CType(Session.Connection, OracleConnection)
                    Session.BindToTransaction(cmd)
                    cmd.CommandTimeout = Parametres.CommandTimeOutSelect

                    Select Case MyTypeObjet
                        Case GEDObjetTypes.Fichier
                            cmd.CommandText = SQLFETCHAVIS_Fichier
                        Case GEDObjetTypes.DocumentPhysique
                            cmd.CommandText = SQLFETCHAVIS_DocumentPhysique
                        Case GEDObjetTypes.Email
                            cmd.CommandText = SQLFETCHAVIS_Courriel
                    End Select

                    ' Every query is limited to the same ID list, which is pasted into the SQL
                    ' text.
                    cmd.CommandText += " AND OBJET1.ID in (" & str & ")"

                    ' The unit filter applies only outside task mode and when a non-zero unit is
                    ' given. usagerDeA "De" filters the _de unit alias and "A" filters the _a
                    ' alias.
                    If Not TraitementParGestionTaches And idUniteAdm <> 0 Then
                        Select Case usagerDeA
                            Case "De"
                                cmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE_de.IDUNITEADMINISTRATIVE = :idUniteAdm "
                            Case "A"
                                cmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE_a.IDUNITEADMINISTRATIVE = :idUniteAdm "
                        End Select

                        OracleCommon.AddParamToCommand(cmd, "idUniteAdm", OracleDbType.Int64, idUniteAdm)
                    End If

                    ' Each query sorts by object ID and then by task, task type and rank, so all
                    ' rows for one object and task arrive consecutively.
                    Select Case MyTypeObjet
                        Case GEDObjetTypes.Fichier
                            cmd.CommandText += " ORDER BY OBJET1.ID, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                        Case GEDObjetTypes.DocumentPhysique
                            cmd.CommandText += " ORDER BY SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                        Case GEDObjetTypes.Email
                            cmd.CommandText += " ORDER BY OBJET1.ID, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                    End Select

                    Dim tmpAvisFromDR As DossierPhysiqueReportEntity = Nothing
                    reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' usagerDeA is also passed to the mapper, and rows for which it returns
                        ' Nothing are left out.
                        tmpAvisFromDR = CreateAvisRelanceFromDataReader(osession, reader, MyTypeObjet, usagerDeA, taskNumberActivate)
                        If tmpAvisFromDR IsNot Nothing Then retval.Add(tmpAvisFromDR)
                    End While

                    ' Releases this pass's command and reader before the next type builds its own.
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                        reader.Close()
                    End If
                Next
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAvisRelance'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAvisRelance") & ex.Message, ex)
            Finally
                ' Releases whatever the last pass still holds, whether the loop finished or threw.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If

        ' Returns an empty list when no task IDs were found or no query returned a row.
        Return retval
    End Function

End Class
