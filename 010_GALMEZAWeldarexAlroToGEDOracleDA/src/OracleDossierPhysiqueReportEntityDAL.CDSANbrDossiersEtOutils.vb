' Reads report data about physical files from Oracle: transfer-slip rows, per-box file counts with
' date ranges, a user's default administrative unit, open workflow reference ids, task ids and a
' classification title path. Each method builds an OracleCommand on the session connection and
' binds it to the session transaction. It then assembles SQL text by appending optional filter
' clauses, adding each clause's named parameters alongside it, and reads the rows. Finally blocks
' close any open reader and dispose the command, and errors are logged through m_logger and
' rethrown as DALException. The private helpers return plain strings or id lists, and GetIds
' accepts a list of Long task ids of the kind GetIdsTaches returns.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Entities
Imports GALMEZA.Weldarex.AlroTo.GED.Common
Imports OracleClient = Oracle.DataAccess.Client


Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL


    ''' <summary>
    ''' Builds the transfer-slip query from SQLFETCHTRANSFERTDOCUMENTS plus optional box, state and
    ''' unit filters, then maps each row through CreateBordereauTransfertCDSAFromDataReader, passing
    ''' etat, idUniteAdm and params along unchanged. Filters are appended with a leading AND, so the
    ''' base text has to end inside a WHERE clause. ORDER BY is appended last, after every filter.
    ''' </summary>
    Public Function GetBordereauTransfertCDSA(ByVal oSession As DALSession, ByVal idconvention As Long, ByVal deNoBoite As String, ByVal aNoBoite As String, ByVal etat() As String, ByVal idUniteAdm As Long, ByVal params As Parametres) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetBordereauTransfertCDSA
        Dim moCmd As New OracleClient.OracleCommand
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim oList As New List(Of DossierPhysiqueReportEntity)
        Dim indiceEtat As Integer

        moCmd.CommandType = Data.CommandType.Text
        moCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(moCmd)

        moCmd.CommandText = SQLFETCHTRANSFERTDOCUMENTS

        GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "Idconvention", OracleClient.OracleDbType.Int64, idconvention)

        ' The range filter applies only when neither bound is the sentinel "TOUS"; if just one
        ' bound is "TOUS", no box filter is added at all. UPPER on both sides makes the comparison
        ' case-insensitive, and BETWEEN includes both bounds.
        If deNoBoite <> "TOUS" And aNoBoite <> "TOUS" Then
            moCmd.CommandText += " AND UPPER(SYGID_LOCALISATIONDEBASE.BOITE) BETWEEN UPPER(:deNoBoite) AND UPPER(:aNoBoite) "
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "deNoBoite", OracleClient.OracleDbType.Varchar2, deNoBoite)
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "aNoBoite", OracleClient.OracleDbType.Varchar2, aNoBoite)
        End If

        ' States become OR'ed equality tests. Blank, Nothing and "Tous" entries are skipped, and
        ' indiceEtat numbers only the kept ones, so parameter names stay consecutive (etat1,
        ' etat2, ...). For example, {"Actif","Inactif"} yields " AND (CALENDRIER.ETAT = :etat1 OR
        ' CALENDRIER.ETAT = :etat2".
        For Each strEtat As String In etat
            If strEtat <> "" And strEtat <> Nothing And strEtat <> "Tous" Then
                indiceEtat += 1

                ' Only the first kept state starts the clause with AND; later ones join with OR
                ' inside the group it opened.
                If indiceEtat > 1 Then
                    moCmd.CommandText += " OR CALENDRIER.ETAT = :etat" & indiceEtat
                ElseIf UBound(etat) > 0 Then
                    moCmd.CommandText += " AND (CALENDRIER.ETAT = :etat" & indiceEtat
                Else
                    moCmd.CommandText += " AND CALENDRIER.ETAT = :etat" & indiceEtat
                End If

                ' The labels map to stored codes Actif 0, Semi-Actif 1 and Inactif 2, and the
                ' match is case-sensitive.
                If strEtat = "Actif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 0)
                ElseIf strEtat = "Semi-Actif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 1)
                ElseIf strEtat = "Inactif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 2)
                End If

            End If
        Next
        ' Closes the group under the same two conditions that opened it: at least one state was
        ' kept and the array has more than one slot. When every entry is skipped, neither a clause
        ' nor a parenthesis is added.
        If indiceEtat > 0 AndAlso UBound(etat) > 0 Then moCmd.CommandText += ")"

        ' Zero means no unit filter.
        If idUniteAdm <> 0 Then
            moCmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = :idUniteAdm "
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "idUniteAdm", OracleClient.OracleDbType.Int64, idUniteAdm)
        End If

        ' Rows come back sorted by box, then classification code, then calendar sequence number.
        moCmd.CommandText += " ORDER BY SYGID_LOCALISATIONDEBASE.BOITE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "


        Try

            ' Each row read is mapped and added; a query matching nothing returns an empty list.
            moReader = moCmd.ExecuteReader
            While moReader.Read
                oList.Add(CreateBordereauTransfertCDSAFromDataReader(oSession, moReader, etat, idUniteAdm, params))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransfertCDSA'", ex)
            ' The DALException carries the formatted ERRORMESSAGE followed by the original
            ' message, and keeps the original as inner exception.
            Throw (New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransfertCDSA") & ex.Message, ex))
        Finally
            ' This cleanup runs on success and failure alike; the command is disposed even if
            ' execution never started.
            If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                moReader.Close()
                moReader.Dispose()
            End If
            If moCmd IsNot Nothing Then moCmd.Dispose()
        End Try

        Return oList

    End Function


    ''' <summary>
    ''' Returns one entity per box, built by CreateNbrDossiersPhysiquesFromDataReader, with filters
    ''' applied before the GROUP BY that ends the text. Without NoBoite, the base
    ''' SQLFETCHNBRDOSSIERSPHYSIQUES text is used. With NoBoite, the text is replaced by an inline
    ''' query that counts files and takes the earliest opening and latest closing date for that one
    ''' box.
    ''' </summary>
    Public Function GetNbrDossiersPhysiques(ByVal oSession As DALSession, ByVal idconvention As Long, ByVal NoBoite As String, ByVal etat() As String, ByVal idUniteAdm As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetNbrDossiersPhysiques
        Dim moCmd As New OracleClient.OracleCommand
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim oList As New List(Of DossierPhysiqueReportEntity)
        Dim indiceEtat As Integer

        moCmd.CommandType = Data.CommandType.Text
        moCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(moCmd)

        moCmd.CommandText = Me.SQLFETCHNBRDOSSIERSPHYSIQUES

        ' IdConvention is added before CommandText may be replaced, and the inline query reuses
        ' the same :IdConvention placeholder.
        GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "IdConvention", OracleClient.OracleDbType.Int64, idconvention)

        ' The unit parameter is added only when nonzero; for zero, the placeholder is rewritten
        ' away just before execution, so text and parameters stay in step.
        If idUniteAdm <> 0 Then
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "idUniteAdm", OracleClient.OracleDbType.Int64, idUniteAdm)
        End If

        ' The inline query keeps only OBJET.TYPE = 8 and objects not marked deleted, and matches
        ' the box exactly (case-insensitively) rather than by range.
        If (NoBoite IsNot Nothing) Then
            moCmd.CommandText = " SELECT" & vbTab & "COUNT(*), MIN(DATEOUVERTURE), MAX(DATEFERMETURE)" &
                                " FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" &
                                "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" &
                                "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" &
                                "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE" &
                                "        LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE" &
                                "        LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT" &
                                " WHERE" & vbTab & "OBJET.IDCONVENTION = :IdConvention AND" &
                                "        OBJET.TYPE = 8 AND" &
                                "        OBJET.SUPPRIME <> 'O' AND " &
                                "        SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = :idUniteAdm " &
                                " AND UPPER(SYGID_LOCALISATIONDEBASE.BOITE) = UPPER(:NoBoite)"

            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "NoBoite", OracleClient.OracleDbType.Varchar2, NoBoite)
        End If

        ' Same state-filter construction as in GetBordereauTransfertCDSA, producing :etat1,
        ' :etat2, ... inside parentheses when the array has more than one slot.
        For Each strEtat As String In etat
            If strEtat <> "" And strEtat <> Nothing And strEtat <> "Tous" Then
                indiceEtat += 1

                If indiceEtat > 1 Then
                    moCmd.CommandText += " OR CALENDRIER.ETAT = :etat" & indiceEtat
                ElseIf UBound(etat) > 0 Then
                    moCmd.CommandText += " AND (CALENDRIER.ETAT = :etat" & indiceEtat
                Else
                    moCmd.CommandText += " AND CALENDRIER.ETAT = :etat" & indiceEtat
                End If

                If strEtat = "Actif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 0)
                ElseIf strEtat = "Semi-Actif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 1)
                ElseIf strEtat = "Inactif" Then
                    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "etat" & indiceEtat, OracleClient.OracleDbType.Int16, 2)
                End If
            End If
        Next
        If indiceEtat > 0 AndAlso UBound(etat) > 0 Then moCmd.CommandText += ")"

        ' In the inline query, files with no location row reach the LEFT OUTER JOIN with a null
        ' box and fall into a single group of their own.
        moCmd.CommandText += " GROUP BY SYGID_LOCALISATIONDEBASE.BOITE"
        ' With idUniteAdm = 0, the comparison becomes the column equal to itself, which keeps
        ' every row with a non-null unit id and so removes the filter. For example, " =
        ' :idUniteAdm " becomes " = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE ". The Replace
        ' runs after all appends so it sees the whole text.
        If idUniteAdm = 0 Then moCmd.CommandText = moCmd.CommandText.Replace(" = :idUniteAdm", " = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE")

        Try

            moReader = moCmd.ExecuteReader
            While moReader.Read
                oList.Add(CreateNbrDossiersPhysiquesFromDataReader(oSession, moReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrDossiersPhysiques'", ex)
            ' Unlike GetBordereauTransfertCDSA, this DALException has a fixed message and no inner
            ' exception; the details reach only the log.
            Throw (New DALException("An exception occured while trying to get Number of Documents physiques into table SYGID_DOSSIERPHYSIQUE in the Oracle data source."))
        Finally
            If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                moReader.Close()
                moReader.Dispose()
            End If
            If moCmd IsNot Nothing Then moCmd.Dispose()
        End Try

        Return oList

    End Function

    ''' <summary>
    ''' Returns the first column of the first row of SQLFETCHUAUserName for UserName, passed through
    ''' BaseDAL.EncodeString, or String.Empty when no row matches. Any further rows are ignored.
    ''' </summary>
    Private Function GetUAUsager(UserName As String) As String
        Dim moCmd As New OracleClient.OracleCommand
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim Result As String = String.Empty

        moCmd.CommandType = Data.CommandType.Text
        moCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(moCmd)

        moCmd.CommandText = Me.SQLFETCHUAUserName

        GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "UserName", OracleClient.OracleDbType.Varchar2, UserName)

        Try
            moReader = moCmd.ExecuteReader
            ' HasRows guards the single Read, so an empty result leaves Result as String.Empty.
            If moReader.HasRows Then
                moReader.Read()
                Result = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(moReader.GetString(0))
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUAUsager'", ex)
            Throw New DALException("An exception occured while trying to get UA by defautl of UserName into table SYGID_UNITADMSECURITY in the ORACLE data source.")
        Finally
            If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                moReader.Close()
                moReader.Dispose()
            End If
            If moCmd IsNot Nothing Then moCmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns, joined with commas, the distinct non-null IDREFPRINCIPAL values of not-completed
    ''' tasks whose id is a group task of any given task. One branch covers task types of level 1 or
    ''' 2 and one covers level 3, and UNION combines them. completedStatus is inserted verbatim into
    ''' every NOT IN list, so it must already be a valid SQL value list. An empty IdsTaches returns
    ''' String.Empty without querying.
    ''' </summary>
    Private Function GetIds(IdsTaches As List(Of Long), completedStatus As String) As String
        Dim moCmd As New OracleClient.OracleCommand
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim strIdsObjets As String = String.Empty

        moCmd.CommandType = Data.CommandType.Text
        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds avant cmd.Connection")
        moCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(moCmd)

        If (IdsTaches.Count > 0) Then
            m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds si plusieurs idsTaches")

            ' The ids become a comma list. For example, {5, 9} gives "5,9,", then trimming the
            ' last comma and appending "))" gives "5,9))". The two parentheses close the innermost
            ' IN list and then the subquery's IN.
            Dim strIdsTaches = New StringBuilder
            For Each id As Long In IdsTaches
                strIdsTaches.Append(id.ToString() + ",")
            Next

            ' Count > 0 guarantees at least one appended comma, so this trim never removes an id
            ' digit.
            strIdsTaches.Remove(strIdsTaches.Length - 1, 1)

            strIdsTaches.Append("))")

            moCmd.CommandText = "SELECT  DISTINCT WOFL_TASK.IDREFPRINCIPAL FROM " +
                    "  WOFL_TASK WHERE  WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND " +
                    "       WOFL_TASK.IDTASK IN ( " +
                    "  SELECT DISTINCT WOFL_TASK.GROUPTASK " +
                    "                                FROM    WOFL_TASK, WOFL_TASKTYPE " +
                    "                               WHERE   WOFL_TASK.IDTASKTYPE = WOFL_TASKTYPE.IDTASKTYPE AND " +
                    "                                         WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND " +
                    "                                        WOFL_TASKTYPE.LLEVEL in (1,2) AND " +
                    "                                        WOFL_TASK.DUEDATE IS NOT NULL AND " +
                    "                                        WOFL_TASK.IDTASK IN ("
            ' The same built string ends both branches, so each branch receives the identical id
            ' list.
            moCmd.CommandText += strIdsTaches.ToString

            ' UNION drops ids returned by both branches, so each reference id appears once.
            moCmd.CommandText += " UNION "

            moCmd.CommandText += "SELECT  DISTINCT WOFL_TASK.IDREFPRINCIPAL FROM " +
                    "  WOFL_TASK WHERE  WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND " +
                    "       WOFL_TASK.IDTASK IN ( " +
                    "  SELECT DISTINCT WOFL_TASK.GROUPTASK " +
                    "                                FROM    WOFL_TASK, WOFL_TASKTYPE " +
                    "                               WHERE   WOFL_TASK.IDTASKTYPE = WOFL_TASKTYPE.IDTASKTYPE AND " +
                    "                                         WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND " +
                    "                                        WOFL_TASKTYPE.LLEVEL = 3 AND " +
                    "                                        WOFL_TASK.DUEDATE IS NOT NULL AND " +
                    "                                        WOFL_TASK.IDTASK IN ("
            moCmd.CommandText += strIdsTaches.ToString
            m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds cmd.CommandText = " + moCmd.CommandText.ToString)
        End If

        Try
            ' With no task ids, CommandText was never set, so the method returns the empty string
            ' here; the Finally block still disposes the command.
            If String.IsNullOrEmpty(moCmd.CommandText) Then Return strIdsObjets
            m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds avant cmd.ExecuteReader()")
            moReader = moCmd.ExecuteReader
            m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds après cmd.ExecuteReader()")
            While moReader.Read
                m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds dans objReader.Read")
                If Not (moReader.IsDBNull(0)) Then
                    ' Each non-null id is followed by a comma, and the trailing one is removed
                    ' after the loop; rows 12 and 40 give "12,40".
                    strIdsObjets = strIdsObjets & moReader.GetInt64(0) & ","
                End If
            End While

            ' The guard prevents Remove(-1) when no row had a value.
            If Not String.IsNullOrEmpty(strIdsObjets) Then strIdsObjets = strIdsObjets.Remove(strIdsObjets.Length - 1, 1)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIds'", ex)
            Throw New DALException("An exception occured in GetIds while trying to get IdDocumentPhysique into table OBJET_REF in the ORACLE data source.")
        Finally
            If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                moReader.Close()
                moReader.Dispose()
            End If
            If moCmd IsNot Nothing Then moCmd.Dispose()
        End Try

        m_logger.Debug("OracleDossierPhysiqueReportEntityDAL.vb : Function GetIds : IdsObjets = " + strIdsObjets)
        Return strIdsObjets
    End Function

    ''' <summary>
    ''' Selects task ids for one convention, user and task type, with a From or To join chosen by
    ''' usagerDeA and an optional date window. For each row it keeps the second column when nonzero,
    ''' otherwise the first. The list is not deduplicated, so rows sharing a nonzero second column
    ''' repeat it.
    ''' </summary>
    Private Function GetIdsTaches(idconvention As Long, usagerDeA As String, IdUsager As Long, IdUsagerFonction As Long, typeTache As String, dateDe As Date, dateA As Date) As List(Of Long)
        Dim moCmd As New OracleClient.OracleCommand
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim IdsTaches As New List(Of Long)()

        Try
            moCmd = New OracleClient.OracleCommand()
            moReader = Nothing

            moCmd.CommandType = Data.CommandType.Text
            moCmd.Connection = Me.Session.Connection
            Me.Session.BindToTransaction(moCmd)

            moCmd.CommandText = SQLFETCHAVISselect

            ' Only "De" and "A" add a FROM fragment; any other value appends none.
            Select Case usagerDeA
                Case "De"
                    moCmd.CommandText += SQLFETCHAVISfromDe
                Case "A"
                    moCmd.CommandText += SQLFETCHAVISfromA
            End Select

            moCmd.CommandText += SQLFETCHAVISwhere

            moCmd.CommandText += " AND OBJET1.IDCONVENTION = :IdConvention "
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "IdConvention", OracleClient.OracleDbType.Int64, idconvention)

            moCmd.CommandText += " AND PGDOC_USAGER.ID = :IdUsager "
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "IdUsager", OracleClient.OracleDbType.Int64, IdUsager)

            ' The user-function filter on WOFL_TASKASSIGNEDTO applies only in the "A" direction.
            If (usagerDeA = "A") Then
                moCmd.CommandText += " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION = :IdUsagerFonction "
                GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "IdUsagerFonction", OracleClient.OracleDbType.Int64, IdUsagerFonction)
            End If

            moCmd.CommandText += " AND WOFL_TASK.IDTASKTYPE = :TypeTache "
            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "TypeTache", OracleClient.OracleDbType.Varchar2, typeTache)

            ' An unset Date equals Nothing. With both dates set, an inclusive BETWEEN tests the
            ' postponement date, or the due date when there is no postponement. With only dateDe
            ' set, the same dates are tested for equality with dateDe. With only dateA set, no
            ' date filter is added.
            If dateDe <> Nothing And dateA <> Nothing Then

                moCmd.CommandText += " AND ((WOFL_TASK.POSTPONEMENTDATE BETWEEN :DateDe AND :DateA) " &
                                    " OR (WOFL_TASK.POSTPONEMENTDATE is null AND WOFL_TASK.DUEDATE BETWEEN :DateDe AND :DateA)) "
                GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "DateDe", OracleClient.OracleDbType.Date, dateDe)
                GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "DateA", OracleClient.OracleDbType.Date, dateA)

            ElseIf dateDe <> Nothing Then

                moCmd.CommandText += " AND ((WOFL_TASK.POSTPONEMENTDATE = :DateDe) " &
                                    " OR (WOFL_TASK.POSTPONEMENTDATE is null AND WOFL_TASK.DUEDATE = :DateDe)) "
                GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "DateDe", OracleClient.OracleDbType.Date, dateDe)

            End If

            moReader = moCmd.ExecuteReader
            While moReader.Read()
                ' For example, a row (17, 0) adds 17, while (17, 4) adds 4.
                If (moReader.GetInt64(1) = 0) Then
                    IdsTaches.Add(moReader.GetInt64(0))
                Else
                    IdsTaches.Add(moReader.GetInt64(1))
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdsTaches'", ex)
            Throw (New DALException(String.Format(ERRORMESSAGE, "GetIdsTaches") & ex.Message, ex))
        Finally
            If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                moReader.Close()
                moReader.Dispose()
            End If
            If moCmd IsNot Nothing Then moCmd.Dispose()
        End Try

        Return IdsTaches
    End Function

    ''' <summary>
    ''' Walks up the classification plan starting at idParent: each query returns the next parent id
    ''' and a title. The loop stops when the returned parent id is 0 or no row is found, and one
    ''' command is created and disposed per level.
    ''' </summary>
    Private Function GetTitresPlan(idParent As Long, Niv1 As String) As String
        Dim moCmd As OracleClient.OracleCommand = Nothing
        Dim moReader As OracleClient.OracleDataReader = Nothing
        Dim strTitre As String = String.Empty
        Dim strTitrecomplet As String = String.Empty

        Do While idParent <> 0
            moCmd = New OracleClient.OracleCommand()
            moCmd.CommandType = Data.CommandType.Text
            moCmd.Connection = Me.Session.Connection
            Me.Session.BindToTransaction(moCmd)

            moCmd.CommandText = SQLFETCHTItrePlan

            GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(moCmd, "IdParent", OracleClient.OracleDbType.Int64, idParent)

            Try
                moReader = moCmd.ExecuteReader
                If moReader.HasRows Then
                    moReader.Read()
                    idParent = moReader.GetInt64(0)
                    strTitre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(moReader.GetString(1))
                    ' Titles longer than 20 characters are cut to their first 10 plus "...", so a
                    ' 25-character title becomes 13 characters; titles of 11 to 20 characters are
                    ' kept whole.
                    If strTitre.Length > 20 Then strTitre = strTitre.Substring(0, 10) & "..."
                    ' The first title found is kept. With Niv1 = "1", each ancestor is prepended
                    ' with " ► ", so "Budget" and then its parent "Finances" give "Finances ►
                    ' Budget"; otherwise ancestors are read but dropped. An empty first title
                    ' compares equal to Nothing, so the next title replaces it.
                    If strTitrecomplet = Nothing Then
                        strTitrecomplet = strTitre
                    ElseIf Niv1 = "1" Then
                        strTitrecomplet = strTitre & " ► " & strTitrecomplet
                    End If
                Else
                    ' A missing row ends the walk just as reaching the root does.
                    idParent = 0
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTitresPlan'", ex)
                Throw (New DALException("An exception occured while trying to get Titles into table CODECLASSIFICATION in the MSSQL data source."))
            Finally
                If moReader IsNot Nothing AndAlso Not moReader.IsClosed Then
                    moReader.Close()
                    moReader.Dispose()
                End If
                If moCmd IsNot Nothing Then moCmd.Dispose()
            End Try
        Loop

        Return strTitrecomplet
    End Function

End Class
