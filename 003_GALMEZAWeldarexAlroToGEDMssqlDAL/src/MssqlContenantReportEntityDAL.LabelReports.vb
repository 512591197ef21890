' Builds the entry lists behind two label reports, one per container and one per content summary,
' by adding optional filters to a base SQL query and expanding each result row into several label
' entries. Both report methods follow the same steps: a range filter is skipped when either bound
' is "TOUS", a date filter needs both dates, and a list of administrative units becomes a literal
' IN clause that also admits rows with no unit. Rows are read on the session's connection inside
' its transaction. GetResponsable separately gathers distinct responsible names into an array
' field and keeps its counter in step.
Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL





    ''' <summary>
    ''' Adds the name of whoever triggered the most recent matching event on object id to
    ''' lstResponsable, skipping duplicates. The array and cntLstResponsable must change together,
    ''' because the counter is both the next free index and the size used by ReDim.
    ''' </summary>
    Private Sub GetResponsable(ByVal id As Long, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' A zero counter means collection is starting over, so the array is first reset to
        ' lstVide.
        If cntLstResponsable = 0 Then
            lstResponsable = lstVide
        End If
        Dim Responsable As String = String.Empty
        Dim evts As EvenementList = GEDObjet.GetListeEvenement(id, Integer.Parse(CStr(8)), -1)
        ' Sorting newest first by SurvenuLe makes evts(0) the latest event.
        If evts.Count > 1 Then
            evts.SortList("SurvenuLe", System.ComponentModel.ListSortDirection.Descending)
        End If
        If evts.Count > 0 Then
            ' The user's display name is preferred, and the raw Usager value from the event is the
            ' fallback. With no events, Responsable stays String.Empty and is added like any other
            ' value.
            Dim user As GALMEZA.Weldarex.AlroTo.Commun.UserData = GALMEZA.Weldarex.AlroTo.Commun.UserData.GetUser(session, evts(0).Usager, 0, 0, False)
            If user IsNot Nothing Then
                Responsable = user.Nom
            Else
                Responsable = evts(0).Usager
            End If
        End If
        If Not (lstResponsable.Contains(Responsable)) Then
            ' Grows the array by exactly one slot. For example, with a counter of 2, ReDim
            ' Preserve gives indices 0 to 2, the name goes into index 2, and the counter becomes
            ' 3.
            ReDim Preserve lstResponsable(cntLstResponsable)
            lstResponsable(cntLstResponsable) = Responsable
            cntLstResponsable += 1
        End If
    End Sub

    ''' <summary>
    ''' Returns one entry per label for the containers that pass the filters, ordered by container
    ''' number.
    ''' </summary>
    Private Function GetContenantLabelReport(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long,
                                     ByVal deNoContenant As String, ByVal aNoContenant As String,
                                     ByVal deAdr As String, ByVal aAdr As String,
                                     ByVal DateCreationDe As DateTime, ByVal DateCreationA As DateTime, ByVal LabelPosition As Integer, unitAdmList As List(Of Long)) As System.Collections.Generic.List(Of ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetContenantLabelReport


        Dim filesList As New List(Of ContenantReportEntity)

        Dim cmd As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim first As Boolean = True

        cmd.CommandType = System.Data.CommandType.Text
        cmd.Connection = Me.Session.Connection

        ' Add to transact 
        Me.Session.BindToTransaction(cmd)
        ' The clauses added below all begin with AND, so the base query has to end inside a WHERE
        ' clause.
        cmd.CommandText = SQLFETCHCONTENANTLABEL

        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idConvention)
        ' The container range is applied only when neither bound is "TOUS". If just one bound is
        ' "TOUS", there is no container filter at all.
        If (deNoContenant <> "TOUS" And aNoContenant <> "TOUS") Then
            cmd.CommandText &= " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant"
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        If (deAdr <> "TOUS" And aAdr <> "TOUS") Then
            cmd.CommandText &= " AND SYGID_LOCALISATIONETENDUE.CODE BETWEEN @deAdr AND @aAdr"
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "deAdr", SqlDbType.VarChar, deAdr)
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "aAdr", SqlDbType.VarChar, aAdr)

        End If

        ' An unset DateTime equals Nothing (DateTime.MinValue), so the date filter applies only
        ' when both dates are set.
        If (DateCreationDe <> Nothing And DateCreationA <> Nothing) Then
            cmd.CommandText &= " and OBJET.CREELE >= @dateCreationDe and OBJET.CREELE < @dateCreationA"

            Dim deDate As DateTime = DateCreationDe
            ' The upper bound is exclusive, so moving it to midnight of the next day keeps
            ' everything created during the last day, and a row stamped exactly at that midnight
            ' is not included.
            Dim aDate As DateTime = DateCreationA.AddDays(1)

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "dateCreationDe", SqlDbType.DateTime, deDate)
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "dateCreationA", SqlDbType.DateTime, aDate)


        End If

        ' The IDs are written into the SQL as numbers rather than parameters. For example, {3, 7}
        ' becomes " AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN
        ' (3,7))". An empty list adds no unit filter.
        If unitAdmList.Count > 0 Then

            Dim strWhereUnitAdm As New Text.StringBuilder
            strWhereUnitAdm.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN (")
            Dim uAdmId As Long
            For Each uAdmId In unitAdmList
                strWhereUnitAdm.Append(uAdmId.ToString & ",")
            Next
            ' Removes the comma left after the last ID.
            strWhereUnitAdm.Remove(strWhereUnitAdm.Length - 1, 1)
            strWhereUnitAdm.Append("))")

            cmd.CommandText &= strWhereUnitAdm.ToString

        End If

        ' ORDER BY has to come after every appended filter.
        cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT "

        Try

            reader = cmd.ExecuteReader


            While reader.Read

                ' Only before the first row, LabelPosition entries are built from that row with
                ' the flag True, so the real labels start further along the sheet. If there are no
                ' rows, the list stays empty.
                If first Then
                    For i As Integer = 1 To LabelPosition
                        filesList.Add(CreateContenantFromDataReader(oSession, reader, "L", True))

                    Next
                    first = False
                End If

                ' Each row yields m_nbreEtiquette entries: this one plus m_nbreEtiquette - 1
                ' copies, and at least one when that value is 1 or less. For example,
                ' LabelPosition 2, m_nbreEtiquette 3 and 4 rows give 2 + 12 = 14 entries.
                filesList.Add(CreateContenantFromDataReader(oSession, reader, "L", False))

                For i As Integer = 1 To m_nbreEtiquette - 1

                    filesList.Add(CreateContenantFromDataReader(oSession, reader, "L", False))

                Next


            End While

        Catch ex As Exception
            ' The error is logged and rethrown as a DALException that keeps the original as its
            ' inner exception, so callers see only the DAL exception type.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContenantLabelReport'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetContenantLabelReport") & ex.Message, ex)
        Finally
            ' Runs on success and on failure alike, freeing the reader before the command.
            If (reader IsNot Nothing) AndAlso (Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return filesList

    End Function

    ''' <summary>
    ''' Same steps as GetContenantLabelReport, but with content-summary rows, no address range, and
    ''' sorting by OBJET.TITRE.
    ''' </summary>
    Private Function GetContenuSommaireLabelReport(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long,
                                     ByVal deNoContenant As String, ByVal aNoContenant As String,
                                     ByVal DateCreationDe As DateTime, ByVal DateCreationA As DateTime, ByVal LabelPosition As Integer, unitAdmList As List(Of Long)) As System.Collections.Generic.List(Of ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetContenuSommaireLabelReport


        Dim filesList As New List(Of ContenantReportEntity)

        Dim cmd As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim first As Boolean = True

        cmd.CommandType = System.Data.CommandType.Text
        cmd.Connection = Me.Session.Connection

        ' Add to transact 
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHCONTENUSOMMAIRE

        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idConvention)

        If (deNoContenant <> "TOUS" And aNoContenant <> "TOUS") Then
            cmd.CommandText &= " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant"
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If


        If (DateCreationDe <> Nothing And DateCreationA <> Nothing) Then
            cmd.CommandText &= " and OBJET.CREELE >= @dateCreationDe and OBJET.CREELE < @dateCreationA"

            Dim deDate As DateTime = DateCreationDe
            ' For example, a range ending on day 10 at midnight becomes a bound at midnight on day
            ' 11.
            Dim aDate As DateTime = DateCreationA.AddDays(1)

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "dateCreationDe", SqlDbType.DateTime, deDate)
            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "dateCreationA", SqlDbType.DateTime, aDate)


        End If

        ' Every ID is listed inline, and rows whose unit is NULL are always kept.
        If unitAdmList.Count > 0 Then

            Dim strWhereUnitAdm As New Text.StringBuilder
            strWhereUnitAdm.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN (")
            Dim uAdmId As Long
            For Each uAdmId In unitAdmList
                strWhereUnitAdm.Append(uAdmId.ToString & ",")
            Next
            strWhereUnitAdm.Remove(strWhereUnitAdm.Length - 1, 1)
            strWhereUnitAdm.Append("))")

            cmd.CommandText &= strWhereUnitAdm.ToString

        End If

        cmd.CommandText &= " ORDER BY OBJET.TITRE "

        Try

            reader = cmd.ExecuteReader

            Do While reader.Read

                ' The leading entries are added once, from the first row, and only when at least
                ' one row exists.
                If first Then
                    For i As Integer = 1 To LabelPosition
                        filesList.Add(CreateContenuSommaireFromDataReader(oSession, reader, "L", True))

                    Next
                    first = False
                End If

                ' One entry plus m_nbreEtiquette - 1 repeats is added for each content row.
                filesList.Add(CreateContenuSommaireFromDataReader(oSession, reader, "L", False))

                For i As Integer = 1 To m_nbreEtiquette - 1

                    filesList.Add(CreateContenuSommaireFromDataReader(oSession, reader, "L", False))

                Next

            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContenuSommaireLabelReport'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetContenuSommaireLabelReport") & ex.Message, ex)
        Finally
            ' The reader is closed only if it opened and is still open, so a failure inside
            ' ExecuteReader skips this step.
            If (reader IsNot Nothing) AndAlso (Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return filesList

    End Function

End Class
