' Builds a report of printed archive items: summary contents whose 'T' metadata value is 'IMP',
' held in non-deleted containers of one convention. GetArchivesImprimees picks a base SELECT by
' report type, appends status, range and administrative-unit filters and an optional sort, then
' turns each row into a ContenantReportEntity through CreateArchivesImprimeesFromDataReader. Two
' private helpers run scalar queries keyed by a parent id, one for a count and one for a min or
' max date. Every command uses the Session connection and is passed to Session.BindToTransaction
' before it runs. Failures are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun

Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IContenantReportEntityDAL


#Region "Members - Constants"





#End Region


#Region "Methods - Public"

    ''' <summary>
    ''' Each de/a pair is an inclusive range on one column. A pair is applied only when neither
    ''' bound equals "TOUS", so passing "TOUS" on either side turns that filter off. statut and
    ''' UnitAdmList add IN clauses, and typeTri chooses the sort only for the "Sujet" report.
    ''' </summary>
    Public Function GetArchivesImprimees(osession As DALSession, idconvention As Long, typeRapport As String,
                                         typeTri As Long, deNoContenant As String,
                                         aNoContenant As String, deCote As String, aCote As String, deCoteMicrofilm As String,
                                         aCoteMicrofilm As String, deAuteur As String, aAuteur As String, deTitre As String, aTitre As String,
                                         deCodeSupport As String, aCodeSupport As String, deSigleCours As String,
                                         aSigleCours As String, deOrganisme As String, aOrganisme As String, deAnneePublication As String,
                                         aAnneePublication As String, deDimension As String, aDimension As String, UnitAdmList As List(Of Long), statut As String()) As SortableBindingList(Of ContenantReportEntity) _
  Implements IContenantReportEntityDAL.GetArchivesImprimees

        Dim o As New SortableBindingList(Of ContenantReportEntity)()
        Dim cmd As New SqlClient.SqlCommand()
        ' Starts as Nothing so the Finally block can tell whether a reader was ever opened.
        Dim dr As SqlDataReader = Nothing

        ' Set once at least one status value is written, so the STATUT clause is added only when
        ' it has content.
        Dim isItemChecked As Boolean = False

        Dim strStatut = New System.Text.StringBuilder

        cmd.CommandType = CommandType.Text
        cmd.Connection = Session.Connection
        cmd.CommandTimeout = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.CommandTimeOutSelect
        ' Done before execution so the command is attached to the session before ExecuteReader
        ' runs.
        Session.BindToTransaction(cmd)

        ' The two base queries expose different columns. "Sujet" returns eight metadata values and
        ' "UA"/"Cote" return three, so typeRapport is also passed to the row factory below.
        Select Case typeRapport
            Case "Sujet"
                ' Each GED_INSTANCEMETADONNEE alias is an inner join limited to one TITRE. A
                ' summary item therefore appears only if it has the 'T'='IMP' row and a row for
                ' every one of the eight titles. An item with two rows for the same title yields
                ' one result row per combination.
                cmd.CommandText = "SELECT	CONVENTION.CODE, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, OBJET1.TITRE, " &
                                                                   "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE, " &
                                                                   "       GED_INSTANCEMETADONNEE1.VALEURE as Cote, " &
                                                                   "       GED_INSTANCEMETADONNEE2.VALEURE as AnneePublication, " &
                                                                   "       GED_INSTANCEMETADONNEE3.VALEURE as Auteur , " &
                                                                   "       GED_INSTANCEMETADONNEE4.VALEURE as CoteMicrofilm, " &
                                                                   "       GED_INSTANCEMETADONNEE5.VALEURE as TypeSupport, " &
                                                                   "       GED_INSTANCEMETADONNEE6.VALEURE as SigleCours, " &
                                                                   "       GED_INSTANCEMETADONNEE7.VALEURE as Organisme, " &
                                                                   "       GED_INSTANCEMETADONNEE8.VALEURE as Dimension " &
                                                   "FROM	CONVENTION, OBJET, " &
                                                   "       SYGID_CONTENANT " &
                                                   "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE, " &
                                                   "       OBJET AS OBJET1 " &
                                                   "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " &
                                                   "       SYGID_CONTENUSOMMAIRE, " &
                                                   "       GED_INSTANCEMETADONNEE, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE1, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE2, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE3 , " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE4, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE5, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE6, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE7, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE8 " &
                                    "WHERE	OBJET.IDCONVENTION = @IdConvention AND " &
                                                   "       CONVENTION.OBJETID = OBJET.IDCONVENTION AND OBJET.SUPPRIME <> 'O' AND " &
                                                   "       OBJET.ID = SYGID_CONTENANT.IDCONTENANT AND SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT AND " &
                                                   "       OBJET1.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND OBJET1.SUPPRIME <> 'O' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'IMP' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE1.TITRE = 'Cote' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE2.TITRE = 'AnnéePublication' AND 	" &
                                                   "	OBJET1.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE3.TITRE = 'Auteur'   AND 	" &
                                                   "	OBJET1.ID = GED_INSTANCEMETADONNEE4.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE4.TITRE = 'CoteMicrofilm' AND  	" &
                                                  "	OBJET1.ID = GED_INSTANCEMETADONNEE5.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE5.TITRE = 'Type_Support' AND 	" &
                                                  "	OBJET1.ID = GED_INSTANCEMETADONNEE6.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE6.TITRE = 'SigleCours' AND 	" &
                                                  "	OBJET1.ID = GED_INSTANCEMETADONNEE7.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE7.TITRE = 'Organisme' AND 	" &
                                                  "	OBJET1.ID = GED_INSTANCEMETADONNEE8.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE8.TITRE = 'Dimension' "
            ' This query defines only aliases 1 to 3. The range filters on CoteMicrofilm, support
            ' code, course code, organisation and dimension use aliases 4 to 8, so for this report
            ' those bounds must stay "TOUS".
            Case "UA", "Cote"
                cmd.CommandText = "SELECT	CONVENTION.CODE, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, OBJET1.TITRE, " &
                                                                   "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE, " &
                                                                   "       GED_INSTANCEMETADONNEE1.VALEURE as Cote, " &
                                                                   "       GED_INSTANCEMETADONNEE2.VALEURE as AnneePublication, " &
                                                                   "       GED_INSTANCEMETADONNEE3.VALEURE as Auteur " &
                                                   "FROM	CONVENTION, OBJET, " &
                                                   "       SYGID_CONTENANT " &
                                                   "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE, " &
                                                   "       OBJET AS OBJET1 " &
                                                   "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " &
                                                   "       SYGID_CONTENUSOMMAIRE, " &
                                                   "       GED_INSTANCEMETADONNEE, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE1, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE2, " &
                                                   "       GED_INSTANCEMETADONNEE AS GED_INSTANCEMETADONNEE3 " &
                                                   "WHERE	OBJET.IDCONVENTION = @IdConvention AND " &
                                                   "       CONVENTION.OBJETID = OBJET.IDCONVENTION AND OBJET.SUPPRIME <> 'O' AND " &
                                                   "       OBJET.ID = SYGID_CONTENANT.IDCONTENANT AND SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT AND " &
                                                   "       OBJET1.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND OBJET1.SUPPRIME <> 'O' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'IMP' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE1.TITRE = 'Cote' AND " &
                                                   "       OBJET1.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE2.TITRE = 'AnnéePublication' AND 	" &
                                                   "	OBJET1.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE3.TITRE = 'Auteur'  "
        End Select


        ' @IdConvention is used by both base queries, so it is added whatever the report type.
        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idconvention)

        ' Example: statut {"En entrepôt", "En transit"} builds " AND SYGID_CONTENANT.STATUT in
        ' (0,2) ", after the trailing comma is trimmed.
        strStatut.Append(" AND SYGID_CONTENANT.STATUT in (")
        For Each itm As String In statut
            ' Empty, Nothing and "Tous" entries are skipped. A list holding only such entries adds
            ' no status filter at all.
            If itm <> "" And itm <> Nothing And itm <> "Tous" Then

                ' Maps display labels to stored codes: En entrepôt is 0, En entrepôt externe is 1
                ' and En transit is 2.
                If itm = "En entrepôt" Then
                    strStatut.Append("0")
                ElseIf itm = "En transit" Then
                    strStatut.Append("2")
                ElseIf itm = "En entrepôt externe" Then
                    strStatut.Append("1")
                End If
                strStatut.Append(",")
                isItemChecked = True
            End If
        Next

        If isItemChecked = True Then
            ' Drops the comma left after the last code before the list is closed.
            strStatut.Remove(strStatut.Length - 1, 1)
            strStatut.Append(") ")
            cmd.CommandText += strStatut.ToString
        End If

        ' BETWEEN is inclusive on both ends. Every filter from here on is appended with a leading
        ' AND, so it extends the WHERE clause of either base query.
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText += " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant "
            MssqlCommun.AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            MssqlCommun.AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        If deCote <> "TOUS" And aCote <> "TOUS" Then
            ' The values are sent as VarChar, so the comparison is textual. For example, with
            ' deCote "A10" and aCote "A2", the value "A150" falls inside the range.
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @deCote AND @aCote "
            MssqlCommun.AddParamToCommand(cmd, "deCote", SqlDbType.VarChar, deCote)
            MssqlCommun.AddParamToCommand(cmd, "aCote", SqlDbType.VarChar, aCote)
        End If

        If deCoteMicrofilm <> "TOUS" And aCoteMicrofilm <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE4.VALEURE BETWEEN @deCoteMicrofilm AND @aCoteMicrofilm "
            MssqlCommun.AddParamToCommand(cmd, "deCoteMicrofilm", SqlDbType.VarChar, deCoteMicrofilm)
            MssqlCommun.AddParamToCommand(cmd, "aCoteMicrofilm", SqlDbType.VarChar, aCoteMicrofilm)
        End If


        If deAuteur <> "TOUS" And aAuteur <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE3.VALEURE BETWEEN @deAuteur AND @aAuteur "
            MssqlCommun.AddParamToCommand(cmd, "deAuteur", SqlDbType.VarChar, deAuteur)
            MssqlCommun.AddParamToCommand(cmd, "aAuteur", SqlDbType.VarChar, aAuteur)
        End If

        If deTitre <> "TOUS" And aTitre <> "TOUS" Then
            ' Title is filtered on the summary item's own object row (OBJET1), not on a metadata
            ' row.
            cmd.CommandText += " AND OBJET1.TITRE BETWEEN @deTitre AND @aTitre "
            MssqlCommun.AddParamToCommand(cmd, "deTitre", SqlDbType.VarChar, deTitre)
            MssqlCommun.AddParamToCommand(cmd, "aTitre", SqlDbType.VarChar, aTitre)
        End If

        If deCodeSupport <> "TOUS" And aCodeSupport <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE5.VALEURE BETWEEN @deCodeSupport AND @aCodeSupport "
            MssqlCommun.AddParamToCommand(cmd, "deCodeSupport", SqlDbType.VarChar, deCodeSupport)
            MssqlCommun.AddParamToCommand(cmd, "aCodeSupport", SqlDbType.VarChar, aCodeSupport)
        End If

        If deSigleCours <> "TOUS" And aSigleCours <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE6.VALEURE BETWEEN @deSigleCours AND @aSigleCours "
            MssqlCommun.AddParamToCommand(cmd, "deSigleCours", SqlDbType.VarChar, deSigleCours)
            MssqlCommun.AddParamToCommand(cmd, "aSigleCours", SqlDbType.VarChar, aSigleCours)
        End If

        If deOrganisme <> "TOUS" And aOrganisme <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE7.VALEURE BETWEEN @deOrganisme AND @aOrganisme "
            MssqlCommun.AddParamToCommand(cmd, "deOrganisme", SqlDbType.VarChar, deOrganisme)
            MssqlCommun.AddParamToCommand(cmd, "aOrganisme", SqlDbType.VarChar, aOrganisme)
        End If

        If deAnneePublication <> "TOUS" And aAnneePublication <> "TOUS" Then
            ' The year is compared as text, so "1990" to "2000" works for four-digit years, but
            ' "999" would sort after "2000".
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN @deAnneePublication AND @aAnneePublication "
            MssqlCommun.AddParamToCommand(cmd, "deAnneePublication", SqlDbType.VarChar, deAnneePublication)
            MssqlCommun.AddParamToCommand(cmd, "aAnneePublication", SqlDbType.VarChar, aAnneePublication)
        End If

        If deDimension <> "TOUS" And aDimension <> "TOUS" Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE8.VALEURE BETWEEN @deDimension AND @aDimension "
            MssqlCommun.AddParamToCommand(cmd, "deDimension", SqlDbType.VarChar, deDimension)
            MssqlCommun.AddParamToCommand(cmd, "aDimension", SqlDbType.VarChar, aDimension)
        End If

        ' An empty list adds no unit filter. The ids come from Long values, so they are written
        ' straight into the SQL as numbers rather than parameters.
        If UnitAdmList.Count > 0 Then
            Dim strUnit As New System.Text.StringBuilder
            strUnit.Append(" AND OBJET1.IDUNITEADMINISTRATIVE IN (")
            For Each itm As Long In UnitAdmList
                strUnit.Append(itm.ToString + ",")
            Next

            ' Removes the final comma. For example, {3, 7} gives " AND
            ' OBJET1.IDUNITEADMINISTRATIVE IN (3,7)".
            strUnit.Remove(strUnit.Length - 1, 1)
            strUnit.Append(")")

            cmd.CommandText += strUnit.ToString
        End If

        ' ORDER BY has to be appended after every AND clause above, or the SQL would not parse.
        Select Case typeRapport
            Case "Sujet"
                ' Each sort groups by administrative-unit code first. Options 2 to 5 then sort by
                ' author, title, publication year or organisation, with Cote as the tie-breaker.
                ' Option 1 sorts by Cote alone within each unit. Any other typeTri adds no ORDER
                ' BY.
                Select Case typeTri
                    Case 1
                        cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE1.VALEURE "
                    Case 2
                        cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE3.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "
                    Case 3
                        cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, OBJET1.TITRE, GED_INSTANCEMETADONNEE1.VALEURE "
                    Case 4
                        cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE2.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "
                    Case 5
                        cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE7.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "
                End Select
            ' No ORDER BY is added for these reports, so the database decides the row order.
            Case "UA", "Cote"

        End Select
        Try
            dr = cmd.ExecuteReader()
            While dr.Read
                ' Each row becomes one entity, and the rows are added in the order the reader
                ' returns them.
                o.Add(CreateArchivesImprimeesFromDataReader(osession, dr, typeRapport))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetArchivesImprimees'", ex)
            ' The wrapped exception's message is appended to the formatted ERRORMESSAGE, and the
            ' original is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetArchivesImprimees") & ex.Message, ex)
        Finally
            ' Runs on success and on error, so the reader and command are released even when the
            ' exception is rethrown.
            If (dr IsNot Nothing) AndAlso Not (dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try


        Return o
    End Function

#End Region

#Region "Methods - Private"

    ''' <summary>
    ''' Returns a count from SQLFETCHNBRDOCPHYS for the given parent id, or 0 when the scalar result
    ''' does not parse as a Long.
    ''' </summary>
    Private Function GetNbrDocumentsPhysiques(id As Long) As Long
        Dim cmd As New SqlClient.SqlCommand()
        Dim result As Long = 0

        cmd.CommandType = CommandType.Text
        cmd.Connection = Session.Connection

        cmd.CommandText = SQLFETCHNBRDOCPHYS
        Session.BindToTransaction(cmd)

        ' The id is bound as Int, which is the parameter the SQLFETCHNBRDOCPHYS text expects under
        ' the name IdParent.
        MssqlCommun.AddParamToCommand(cmd, "IdParent", SqlDbType.Int, id)

        Try
            ' A DBNull scalar converts to an empty string, which fails TryParse and leaves 0. A
            ' Nothing result makes ToString throw, and that exception is caught and rethrown below
            ' as DALException.
            If Not Long.TryParse(cmd.ExecuteScalar().ToString(), result) Then result = 0
        Catch exception As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrDocumentsPhysiques'", exception)
            ' Unlike GetArchivesImprimees, this message does not carry the inner exception; the
            ' original is only logged.
            Throw New DALException("An exception occured while trying to get Number of Documents physiques into table SYGID_DOCUMENTPHYSIQUE in the MSSQL data source.")
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Returns the earliest date when dateType is "min" and the latest when it is "max", using the
    ''' matching SQL constant and the parent id. DateTime.MinValue stands for a result that could
    ''' not be parsed.
    ''' </summary>
    Private Function GetDateDocumentsPhysiques(id As Long, dateType As String) As DateTime
        Dim cmd As New SqlClient.SqlCommand()
        Dim result As DateTime = DateTime.MinValue

        cmd.CommandType = CommandType.Text
        cmd.Connection = Session.Connection
        Session.BindToTransaction(cmd)
        ' Matching is exact and case-sensitive, so "Min" or "MAX" matches neither case.
        Select Case dateType
            Case "min"
                cmd.CommandText = SQLFETCHDATEMINDOCPHYS
            Case "max"
                cmd.CommandText = SQLFETCHDATEMAXDOCPHYS
        End Select

        MssqlCommun.AddParamToCommand(cmd, "IdParent", SqlDbType.Int, id)

        Try
            ' The scalar is turned into a string and parsed back with the current culture. A
            ' DBNull result gives an empty string, which yields DateTime.MinValue.
            If Not DateTime.TryParse(cmd.ExecuteScalar().ToString(), result) Then result = DateTime.MinValue
        Catch exception As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDateDocumentsPhysiques'", exception)
            ' As in GetNbrDocumentsPhysiques, the original exception is logged but not attached to
            ' the DALException.
            Throw New DALException("An exception occured while trying to get dateMin or dateMax into table SYGID_DOCUMENTPHYSIQUE in the MSSQL data source.")
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return result
    End Function


#End Region

End Class
