' Reads physical-file report data from SQL Server for Excel exports and per-box counts. It also
' has helper lookups for plan titles, a user's administrative unit and task-related object ids.
' Each method creates a SqlCommand on the shared Session connection, enlists it in the session's
' current transaction with Session.BindToTransaction, adds parameters through
' MssqlCommun.AddParamToCommand and reads the rows. In a Finally block it then disposes the
' command and closes the reader. Base SQL text comes from SQLFETCH constants of the class, and the
' methods that append filter, GROUP BY or ORDER BY text need those constants to end where such
' clauses can follow. Failures are logged through m_logger and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.Constants
Imports GALMEZA.Weldarex.AlroTo.Ged.Commun

Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IDossierPhysiqueReportEntityDAL





    ' Gestion des avis sur Dossier








#Region "Export Excel formated"

#Region "Gestion des avis"

    Private Function GetTitresPlan(ByVal idParent As Long, ByVal Niv1 As String) As String


        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim sTitre As String = String.Empty
        Dim sTitreTotal As String = String.Empty

        ' The walk ends when a row's parent id is 0 or when the id has no row; a new command is
        ' created on each pass because the previous one is disposed in Finally.
        While idParent <> 0
            oSqlCommand = New SqlCommand
            oDataReader = Nothing

            oSqlCommand.CommandType = CommandType.Text
            oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
            Session.BindToTransaction(oSqlCommand)

            oSqlCommand.CommandText = SQLFETCHTItrePlan
            MssqlCommun.AddParamToCommand(oSqlCommand, "id", SqlDbType.Int, idParent)
            Try
                oDataReader = oSqlCommand.ExecuteReader()

                If oDataReader.HasRows Then
                    oDataReader.Read()
                    idParent = oDataReader.GetInt64(0)
                    sTitre = BaseDAL.EncodeString(oDataReader.GetString(1))
                    ' A title longer than 20 characters is replaced by its first 10 characters
                    ' followed by "...", so a 25-character title becomes 13 characters.
                    If sTitre.Length > 20 Then sTitre = sTitre.Substring(0, 10) + "..."
                    ' Comparing a String with Nothing in Visual Basic is true for an empty string,
                    ' so this branch takes the first title read; with Niv1 other than "1" later
                    ' titles are read but discarded, while the loop still climbs until it stops.
                    If sTitreTotal = Nothing Then
                        sTitreTotal = sTitre
                    Else
                        If Niv1 = "1" Then sTitreTotal = sTitre + " ► " + sTitreTotal
                    End If
                Else
                    ' An id with no row ends the walk and keeps the titles gathered so far.
                    idParent = 0
                End If
            Catch oEx As Exception
                ' The original exception goes only to the log; the DALException thrown carries a
                ' fixed message and no inner exception.
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTitresPlan'", oEx)
                Throw New DALException("An exception occured while trying to get Titles into table CODECLASSIFICATION in the MSSQL data source.")
            Finally
                If oSqlCommand IsNot Nothing Then
                    oSqlCommand.Dispose()
                End If
                If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End Try
        End While

        Return sTitreTotal

    End Function
#End Region


    ''' <summary>
    ''' Returns one report entity per physical file of the convention, optionally restricted to the
    ''' ids in idList and sorted by tri. The command runs on the class Session connection; oSession
    ''' is only handed to CreateDossierPhysiqueExportFromDataReader for each row, together with
    ''' fixed empty and zero arguments.
    ''' </summary>
    Function GetDossierPhysiqueExportExcel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal idList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueExportExcel

        Dim dossiersPhysiqueList As New List(Of DossierPhysiqueReportEntity)()

        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing

        oSqlCommand.CommandType = CommandType.Text
        oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
        Session.BindToTransaction(oSqlCommand)

        oSqlCommand.CommandText = SQLFETCHDOSSIERPHYSIQUEEXCEL
        MssqlCommun.AddParamToCommand(oSqlCommand, "IdConvention", SqlDbType.Int, idConvention)

        ' The ids are written into the SQL text as one OR group appended to the base WHERE clause,
        ' e.g. idList {7, 9} adds " AND (OBJET.ID=7 OR OBJET.ID=9)". An empty idList adds nothing,
        ' so every row the base query returns for the convention is kept.
        If idList.Count > 0 Then
            Dim oBuilder As New Text.StringBuilder
            Dim idDossier As String

            For Each idDossier In idList
                If oBuilder.Length > 0 Then
                    oBuilder.Append(" OR ")
                Else
                    oBuilder.Append(" AND (")
                End If
                oBuilder.Append("OBJET.ID" + "=" + idDossier.ToString())
            Next
            oBuilder.Append(")")
            oSqlCommand.CommandText += oBuilder.ToString()
        End If

        ' Each sort ends on OBJET.ID so rows with equal keys come out in a fixed order; ORDER BY
        ' must be appended after the id filter, which is why this step follows it.
        Select Case tri
            Case 1
                'tri par Numéro
                oSqlCommand.CommandText += " ORDER BY OBJET.ID"
            Case 2
                'tri par titre de Série
                oSqlCommand.CommandText += " ORDER BY OBJET.TITRE, OBJET.ID"
            Case 3
                'tri par Classification
                oSqlCommand.CommandText += " ORDER BY CODECLASSIFICATION.CODE, OBJET.ID"
            Case 4
                'tri par Date d'ouverture
                oSqlCommand.CommandText += " ORDER BY SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, OBJET.ID"
            ' Any other tri value adds no ORDER BY, leaving the row order to SQL Server.
            Case Else

        End Select

        Try
            oDataReader = oSqlCommand.ExecuteReader()
            While oDataReader.Read()
                dossiersPhysiqueList.Add(CreateDossierPhysiqueExportFromDataReader(oSession, oDataReader, "", "", "", "", False, 0, 0))
            End While
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueExportExcel'", oEx)
            ' This DALException keeps the original exception as its inner exception and appends
            ' its message to the formatted ERRORMESSAGE.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueExportExcel") + oEx.Message, oEx)

        Finally
            If oSqlCommand IsNot Nothing Then
                oSqlCommand.Dispose()
            End If
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
        End Try

        Return dossiersPhysiqueList
    End Function

    ''' <summary>
    ''' Looks up the administrative unit text for a user name with SQLFETCHUAUserName; only the
    ''' first row is read, and a user with no row yields String.Empty.
    ''' </summary>
    Private Function GetUAUsager(ByVal UserName As String) As String

        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim sUA As String = String.Empty

        oSqlCommand.CommandType = CommandType.Text
        oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
        Session.BindToTransaction(oSqlCommand)

        oSqlCommand.CommandText = SQLFETCHUAUserName
        MssqlCommun.AddParamToCommand(oSqlCommand, "UserName", SqlDbType.VarChar, UserName)
        Try
            oDataReader = oSqlCommand.ExecuteReader()

            If oDataReader.HasRows Then
                oDataReader.Read()
                sUA = BaseDAL.EncodeString(oDataReader.GetString(0))
            End If
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUAUsager'", oEx)
            Throw New DALException("An exception occured while trying to get UA by defautl of UserName into table SYGID_UNITADMSECURITY in the MSSQL data source.")
        Finally
            If oSqlCommand IsNot Nothing Then
                oSqlCommand.Dispose()
            End If
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
        End Try

        Return sUA

    End Function

#End Region

    ''' <summary>
    ''' Returns, as a comma-separated string, the distinct IDREFPRINCIPAL values of tasks whose
    ''' status is not in completedStatus and which are group tasks of the given tasks. Those given
    ''' tasks must themselves have a status outside completedStatus, a due date and a level of 1, 2
    ''' or 3. The two halves of the UNION differ only in level (1 and 2, then 3), and UNION keeps an
    ''' id found by both only once. completedStatus is inserted as is inside NOT IN (...), so the
    ''' caller must pass a list already written as SQL values.
    ''' </summary>
    Private Function GetIds(ByVal IdsTaches As List(Of Long), ByVal completedStatus As String) As String

        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim sIds As String = String.Empty

        oSqlCommand.CommandType = CommandType.Text
        oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
        Session.BindToTransaction(oSqlCommand)

        ' With no id in IdsTaches the command has no text, nothing is queried and String.Empty is
        ' returned.
        If IdsTaches.Count > 0 Then

            ' For {4, 8} the builder ends as "4,8))": the trailing comma is removed and the two
            ' parentheses close the IN over the given ids and then the IN over the group-task
            ' subquery.
            Dim oBuilder As New StringBuilder
            For Each id As Long In IdsTaches
                oBuilder.Append(id.ToString + ",")
            Next
            oBuilder.Remove(oBuilder.Length - 1, 1)
            oBuilder.Append("))")

            'sélectionne les idsObjets si liés demande ou ensemble ou teche de niveau 3
            oSqlCommand.CommandText = "SELECT  DISTINCT WOFL_TASK.IDREFPRINCIPAL" + _
                                        " FROM   WOFL_TASK" + _
                                        " WHERE  WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND" + _
                                        "        WOFL_TASK.IDTASK IN (" + _
                                        "   SELECT DISTINCT WOFL_TASK.GROUPTASK " + _
                                        "                                FROM    WOFL_TASK, WOFL_TASKTYPE" + _
                                        "                                WHERE   WOFL_TASK.IDTASKTYPE = WOFL_TASKTYPE.IDTASKTYPE AND " + _
                                        "                                        WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND" + _
                                        "                                        WOFL_TASKTYPE.LLEVEL in (1,2) AND" + _
                                        "                                        WOFL_TASK.DUEDATE IS NOT NULL AND" + _
                                        "                                        WOFL_TASK.IDTASK IN ("

            ' The first half ends here with both of its IN lists closed; the second half appends
            ' the same builder text to close its own two lists.
            oSqlCommand.CommandText += oBuilder.ToString()
            oSqlCommand.CommandText += " UNION "
            oSqlCommand.CommandText += "SELECT  DISTINCT WOFL_TASK.IDREFPRINCIPAL" + _
                                        " FROM   WOFL_TASK" + _
                                        " WHERE  WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND" + _
                                        "        WOFL_TASK.IDTASK IN (" + _
                                        "   SELECT DISTINCT WOFL_TASK.GROUPTASK " + _
                                        "                                FROM    WOFL_TASK, WOFL_TASKTYPE" + _
                                        "                                WHERE   WOFL_TASK.IDTASKTYPE = WOFL_TASKTYPE.IDTASKTYPE AND " + _
                                        "                                        WOFL_TASK.STATUS NOT IN (" + completedStatus + ") AND" + _
                                        "                                        WOFL_TASKTYPE.LLEVEL = 3 AND" + _
                                        "                                        WOFL_TASK.DUEDATE IS NOT NULL AND" + _
                                        "                                        WOFL_TASK.IDTASK IN (" + oBuilder.ToString()

        End If

        Try
            If String.IsNullOrEmpty(oSqlCommand.CommandText) Then Return sIds
            oDataReader = oSqlCommand.ExecuteReader()

            ' Null references are skipped and each id is followed by a comma, e.g. rows 10, NULL,
            ' 12 give "10,12," before the trailing comma is removed below.
            While oDataReader.Read
                If Not oDataReader.IsDBNull(0) Then
                    sIds += CType(oDataReader.GetInt64(0), String) + ","
                End If
            End While

            If Not String.IsNullOrEmpty(sIds) Then sIds = sIds.Remove(sIds.Length - 1, 1)
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIds'", oEx)
            Throw New DALException("An exception occured in GetIds while trying to get IdsObjets/IdRefPrincipal into table WOFL_TASK in the MSSQL data source.")
        Finally
            If oSqlCommand IsNot Nothing Then
                oSqlCommand.Dispose()
            End If
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
        End Try

        Return sIds
    End Function

    ''' <summary>
    ''' Collects task ids of type typeTache for one convention and one user, with an optional date
    ''' window on the postponement date, or on the due date when there is no postponement. The list
    ''' is built from SQLFETCHAVISselect, a FROM part and SQLFETCHAVISwhere, followed by AND
    ''' filters.
    ''' </summary>
    Private Function GetIdsTaches(ByVal idconvention As Long, ByVal usagerDeA As String, ByVal IdUsager As Long, ByVal IdUsagerFonction As Long, ByVal typeTache As String, ByVal dateDe As DateTime, ByVal dateA As DateTime) As List(Of Long)


        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim IdsTaches As New List(Of Long)

        Try
            oSqlCommand = New SqlCommand
            oDataReader = Nothing

            oSqlCommand.CommandType = CommandType.Text
            oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
            Session.BindToTransaction(oSqlCommand)

            oSqlCommand.CommandText = SQLFETCHAVISselect

            ' "De" selects SQLFETCHAVISfromDe and "A" selects SQLFETCHAVISfromA; any other value
            ' adds neither, so SQLFETCHAVISselect is followed directly by SQLFETCHAVISwhere.
            Select Case usagerDeA
                Case "De"
                    oSqlCommand.CommandText += SQLFETCHAVISfromDe
                Case "A"
                    oSqlCommand.CommandText += SQLFETCHAVISfromA
            End Select
            oSqlCommand.CommandText += SQLFETCHAVISwhere

            oSqlCommand.CommandText += " AND OBJET1.IDCONVENTION = @IdConvention "
            MssqlCommun.AddParamToCommand(oSqlCommand, "IdConvention", SqlDbType.Int, idconvention)

            oSqlCommand.CommandText += " AND PGDOC_USAGER.ID = @IdUsager "
            MssqlCommun.AddParamToCommand(oSqlCommand, "IdUsager", SqlDbType.Int, IdUsager)

            ' The user-function filter is added only for "A", so WOFL_TASKASSIGNEDTO must be
            ' reachable from the SQLFETCHAVISfromA text.
            If usagerDeA = "A" Then
                oSqlCommand.CommandText += " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION = @IdUsagerFonction "
                MssqlCommun.AddParamToCommand(oSqlCommand, "IdUsagerFonction", SqlDbType.Int, IdUsagerFonction)
            End If

            oSqlCommand.CommandText += " AND WOFL_TASK.IDTASKTYPE = @TypeTache "
            MssqlCommun.AddParamToCommand(oSqlCommand, "TypeTache", SqlDbType.VarChar, typeTache)

            ' A DateTime compared with Nothing is compared with DateTime.MinValue, so a default
            ' date means no bound. With both dates, the postponement date, or the due date when no
            ' postponement exists, must fall between them inclusively. With only dateDe, that date
            ' must match exactly, time included. With only dateA, no date filter is added.
            If dateDe <> Nothing And dateA <> Nothing Then
                oSqlCommand.CommandText += " AND ((WOFL_TASK.POSTPONEMENTDATE BETWEEN @DateDe AND @DateA) " + _
                " OR " + _
                " (WOFL_TASK.POSTPONEMENTDATE is null AND WOFL_TASK.DUEDATE BETWEEN @DateDe AND @DateA)) "
                MssqlCommun.AddParamToCommand(oSqlCommand, "DateDe", SqlDbType.DateTime, dateDe)
                MssqlCommun.AddParamToCommand(oSqlCommand, "DateA", SqlDbType.DateTime, dateA)
            ElseIf dateDe <> Nothing Then
                oSqlCommand.CommandText += " AND ((WOFL_TASK.POSTPONEMENTDATE = @DateDe)  " + _
                " OR (WOFL_TASK.POSTPONEMENTDATE is null AND WOFL_TASK.DUEDATE = @DateDe)) "
                MssqlCommun.AddParamToCommand(oSqlCommand, "DateDe", SqlDbType.DateTime, dateDe)
            End If

            oDataReader = oSqlCommand.ExecuteReader()

            ' Several sub-tasks of the same main task each add that main task id, so the returned
            ' list can hold the same id more than once; a 0 in column 1 keeps the row's own id
            ' from column 0.
            While oDataReader.Read()
                'Si sous-tache retourne l'id de la tache principale
                If oDataReader.GetInt64(1) = 0 Then
                    IdsTaches.Add(oDataReader.GetInt64(0))
                Else
                    IdsTaches.Add(oDataReader.GetInt64(1))
                End If
            End While
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdsTaches'", oEx)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdsTaches") + oEx.Message, oEx)
        Finally
            If oSqlCommand IsNot Nothing Then
                oSqlCommand.Dispose()
            End If
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
        End Try

        Return IdsTaches
    End Function

    ''' <summary>
    ''' Returns one entity per storage box (grouped on SYGID_LOCALISATIONDEBASE.BOITE) for the
    ''' convention, filtered by calendar states and, when idUniteAdm is not 0, by administrative
    ''' unit. Each row goes through CreateNbrDossiersPhysiquesFromDataReader with oSession, while
    ''' the query itself runs on Session.
    ''' </summary>
    Function GetNbrDossiersPhysiques(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal NoBoite As String, ByVal etat() As String, ByVal idUniteAdm As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetNbrDossiersPhysiques
        Dim oDossiersPhysiqueList As New List(Of DossierPhysiqueReportEntity)
        Dim i As Integer

        Dim oSqlCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing

        oSqlCommand.CommandType = CommandType.Text
        oSqlCommand.Connection = DirectCast(Session.Connection, SqlConnection)
        Session.BindToTransaction(oSqlCommand)

        oSqlCommand.CommandText = SQLFETCHNBRDOSSIERSPHYSIQUES
        MssqlCommun.AddParamToCommand(oSqlCommand, "IdConvention", SqlDbType.Int, idConvention)
        ' A box number replaces the base text entirely with a query counting type 8 files not
        ' marked deleted in that box, with their earliest opening and latest closing dates; the
        ' @IdConvention parameter added above still serves it. Because the text is replaced rather
        ' than extended, this must come before the state and GROUP BY text is appended.
        If NoBoite IsNot Nothing Then
            oSqlCommand.CommandText = "SELECT	COUNT(*), MIN(DATEOUVERTURE), MAX(DATEFERMETURE) " + _
            "FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" + _
            "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" + _
            "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" + _
            "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE" + _
            "        LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE" + _
            "        LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT" + _
            " WHERE	OBJET.IDCONVENTION = @IdConvention AND" + _
            "        OBJET.TYPE = 8 AND" + _
            "        OBJET.SUPPRIME <> 'O' AND " + _
            "        SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = @idUniteAdm  AND SYGID_LOCALISATIONDEBASE.BOITE = @NoBoite"

            MssqlCommun.AddParamToCommand(oSqlCommand, "NoBoite", SqlDbType.VarChar, NoBoite)

        End If
        '******************Gestion du parametre d'etat
        For Each valEtat As String In etat
            ' Each state other than empty or "Tous" gets its own numbered parameter, joined by OR
            ' inside one AND group; e.g. {"Actif", "Inactif"} adds " AND (CALENDRIER.ETAT = @etat1
            ' OR CALENDRIER.ETAT = @etat2" with values 0 and 2. With only "Tous" or empty values,
            ' i stays 0 and no state filter is added.
            If valEtat <> "" And valEtat <> Nothing And valEtat <> "Tous" Then
                i = i + 1
                If i > 1 Then
                    oSqlCommand.CommandText += " OR CALENDRIER.ETAT = @etat" + CStr(i)
                Else
                    oSqlCommand.CommandText += " AND (CALENDRIER.ETAT = @etat" + CStr(i)
                End If
                If valEtat = "Actif" Then
                    MssqlCommun.AddParamToCommand(oSqlCommand, "etat" + CStr(i), SqlDbType.Int, 0)
                ElseIf valEtat = "Semi-Actif" Then
                    MssqlCommun.AddParamToCommand(oSqlCommand, "etat" + CStr(i), SqlDbType.Int, 1)
                ElseIf valEtat = "Inactif" Then
                    MssqlCommun.AddParamToCommand(oSqlCommand, "etat" + CStr(i), SqlDbType.Int, 2)
                End If

            End If

        Next
        ' The group is closed only when at least one state opened it.
        If i > 0 Then oSqlCommand.CommandText += ")"
        oSqlCommand.CommandText += " GROUP BY SYGID_LOCALISATIONDEBASE.BOITE"

        ' With idUniteAdm 0, every " = @idUniteAdm" in the text is rewritten to compare the unit
        ' column with itself, which drops the unit filter without needing the parameter. This runs
        ' after all text is built so the replacement works on the final query.
        If idUniteAdm <> 0 Then
            MssqlCommun.AddParamToCommand(oSqlCommand, "idUniteAdm", SqlDbType.Int, idUniteAdm)
        Else
            oSqlCommand.CommandText = oSqlCommand.CommandText.Replace(" = @idUniteAdm", " = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE")
        End If

        Try
            oDataReader = oSqlCommand.ExecuteReader()
            While oDataReader.Read()
                oDossiersPhysiqueList.Add(CreateNbrDossiersPhysiquesFromDataReader(oSession, oDataReader))
            End While
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrDossiersPhysiques'", oEx)
            ' The original exception goes only to the log; the DALException carries a fixed
            ' message and no inner exception.
            Throw New DALException("An exception occured while trying to get Number of Documents physiques into table SYGID_DOSSIERPHYSIQUE in the MSSQL data source.")
        Finally
            If oSqlCommand IsNot Nothing Then
                oSqlCommand.Dispose()
            End If
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
        End Try

        Return oDossiersPhysiqueList

    End Function

End Class
