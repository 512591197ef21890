' Builds and runs two report queries for the containers of one convention. Each starts from a
' fixed SQL text and appends optional filter clauses, then a final ORDER BY. Both methods follow
' the same path: a command on the session connection is bound to the current transaction, and
' parameters are added through MssqlCommun. The reader's rows are then mapped one by one into
' ContenantReportEntity objects by a factory specific to each report. Range filters are skipped
' when a bound is the sentinel "TOUS", and the list of status labels becomes a numeric IN clause.
' Failures are logged and rethrown as DALException.
Imports System.Collections.Generic
Imports System.Text
Imports System.Security.Cryptography
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Security
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient

Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IContenantReportEntityDAL



#Region "Methodes"
    ''' <summary>
    ''' Returns containers for one convention, optionally narrowed by container number range,
    ''' location code range and status. Rows are ordered by container number, location code and
    ''' CoteContrat, and an empty list comes back when no row matches.
    ''' </summary>
    Public Function GetContratsAMicrofilmer(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal statut As String()) As List(Of ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetContratsAMicrofilmer

        Dim reportEntity As List(Of ContenantReportEntity) = New List(Of ContenantReportEntity)
        Dim cmd As SqlCommand = New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim Hasstatut = False
        Dim statutBuilder As New StringBuilder

        cmd.CommandType = CommandType.Text
        ' The connection and transaction come from the class's Session, not from osession;
        ' osession is only handed to the row factory.
        cmd.Connection = Session.Connection
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        ' Binding must happen before execution so the query runs inside whatever transaction the
        ' session already has open.
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHCONTRATSAMICROFILMER
        MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idconvention)

        ' A range filters only when neither bound is "TOUS"; a single "TOUS" bound drops the whole
        ' range. BETWEEN includes both ends and compares the varchar values as strings, so "10"
        ' sorts before "9".
        If (deNoContenant <> "TOUS" And aNoContenant <> "TOUS") Then
            ' Every appended clause starts with AND, so the base SQL text must already end inside
            ' a WHERE clause.
            cmd.CommandText += " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant"
            MssqlCommun.AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            MssqlCommun.AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        If (deAdr <> "TOUS" And aAdr <> "TOUS") Then
            cmd.CommandText += " AND SYGID_LOCALISATIONETENDUE.CODE BETWEEN @deAdr AND @aAdr"
            MssqlCommun.AddParamToCommand(cmd, "deAdr", SqlDbType.VarChar, deAdr)
            MssqlCommun.AddParamToCommand(cmd, "aAdr", SqlDbType.VarChar, aAdr)
        End If

        ' The opening of the IN clause is always built, but it reaches the SQL only if at least
        ' one status entry passed the check below. Labels map to stored codes: "En entrepôt" to 0,
        ' "En entrepôt externe" to 1, "En transit" to 2.
        statutBuilder.Append(" AND SYGID_CONTENANT.STATUT in (")
        For Each statutValue As String In statut
            ' Empty, Nothing and "Tous" entries are skipped, so an array holding only those leaves
            ' status unfiltered.
            If statutValue <> "" And statutValue <> Nothing And statutValue <> "Tous" Then

                Select Case statutValue
                    Case "En entrepôt"
                        statutBuilder.Append("0")
                    Case "En transit"
                        statutBuilder.Append("2")
                    Case "En entrepôt externe"
                        statutBuilder.Append("1")
                End Select
                statutBuilder.Append(",")
                Hasstatut = True
            End If
        Next

        ' Example: {"En transit", "Tous", "En entrepôt"} builds "in (2,0,". Removing the trailing
        ' comma and closing gives " AND SYGID_CONTENANT.STATUT in (2,0) ".
        If Hasstatut Then
            statutBuilder.Remove(statutBuilder.Length - 1, 1)
            statutBuilder.Append(") ")
            cmd.CommandText += statutBuilder.ToString()
        End If

        ' ORDER BY is appended last because every filter adds AND text that must come before it.
        cmd.CommandText += " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_LOCALISATIONETENDUE.CODE, CoteContrat"

        ' Rows are read in server order; each is turned into an entity from the reader's current
        ' row by CreateContratsAMicrofilmerFromDataReader.
        Try
            dr = cmd.ExecuteReader
            While dr.Read
                reportEntity.Add(CreateContratsAMicrofilmerFromDataReader(osession, dr))
            End While
        Catch ex As Exception
            ' Any failure during execution or mapping is logged, then rethrown as DALException.
            ' Its message is ERRORMESSAGE formatted with the method name plus the original
            ' message, the original is kept as inner exception, and the partly filled list is
            ' dropped.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContratsAMicrofilmer'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContratsAMicrofilmer") & ex.Message, ex)
        Finally
            ' The reader is closed only if it was opened and is still open, and the command is
            ' always disposed. The connection stays open because it belongs to the session.
            If Not (dr Is Nothing) AndAlso Not (dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return reportEntity

    End Function

    ''' <summary>
    ''' Returns document descriptions for one convention. They are filtered by status, container
    ''' range, several metadata ranges, opening and closing date windows and administrative units,
    ''' then sorted according to typeTri.
    ''' </summary>
    Public Function GetDescriptionDocumentFonds(ByVal osession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idconvention As Long, ByVal typeTri As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deCote As String, ByVal aCote As String, ByVal deDateOuverture As Date, ByVal aDateOuverture As Date, ByVal deDateFermeture As Date, ByVal aDateFermeture As Date, ByVal deTitreDateCollation As String, ByVal aTitreDateCollation As String, ByVal dePorteeContenu As String, ByVal aPorteeContenu As String, ByVal deNotes As String, ByVal aNotes As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String, ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal deDescripteur As String, ByVal aDescripteur As String, ByVal UnitAdmList As List(Of Long), ByVal statut As String()) As System.Collections.Generic.List(Of GALMEZA.Weldarex.AlroTo.GED.ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetDescriptionDocumentFonds
        Dim reportEntity As List(Of ContenantReportEntity) = New List(Of ContenantReportEntity)
        Dim cmd As SqlCommand = New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim HasStatut = False
        Dim statutBuilder As New StringBuilder

        cmd.CommandType = CommandType.Text
        cmd.Connection = Session.Connection
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHHITORYARCHIVE
        MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idconvention)

        ' Same label-to-code mapping and skipping rules as in GetContratsAMicrofilmer. Here it
        ' comes before the range filters, which does not change the result since all clauses are
        ' joined by AND.
        statutBuilder.Append(" AND SYGID_CONTENANT.STATUT in (")
        For Each statutValue As String In statut
            If statutValue <> "" And statutValue <> Nothing And statutValue <> "Tous" Then

                Select Case statutValue
                    Case "En entrepôt"
                        statutBuilder.Append("0")
                    Case "En transit"
                        statutBuilder.Append("2")
                    Case "En entrepôt externe"
                        statutBuilder.Append("1")
                End Select
                statutBuilder.Append(",")
                HasStatut = True
            End If
        Next

        If HasStatut Then
            statutBuilder.Remove(statutBuilder.Length - 1, 1)
            statutBuilder.Append(") ")
            cmd.CommandText += statutBuilder.ToString()
        End If

        If (deNoContenant <> "TOUS" And aNoContenant <> "TOUS") Then
            cmd.CommandText += " AND SYGID_CONTENANT.NOCONTENANT BETWEEN @deNoContenant AND @aNoContenant "
            MssqlCommun.AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            MssqlCommun.AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        If (deCote <> "TOUS" And aCote <> "TOUS") Then
            ' Each numbered GED_INSTANCEMETADONNEE alias is a separate source named in the base
            ' query text, and each is compared against its own pair of bounds.
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @deCote AND @aCote "
            MssqlCommun.AddParamToCommand(cmd, "deCote", SqlDbType.VarChar, deCote)
            MssqlCommun.AddParamToCommand(cmd, "aCote", SqlDbType.VarChar, aCote)
        End If

        ' The window applies only when both dates differ from Nothing, which for a Date means its
        ' default value, so one unset date disables the whole window. The lower bound is
        ' inclusive.
        If (deDateOuverture <> Nothing And aDateOuverture <> Nothing) Then
            cmd.CommandText += " and sygid_contenusommaire.dateouverture >= @deDateOuverture and sygid_contenusommaire.dateouverture < @aDateOuverture"
            MssqlCommun.AddParamToCommand(cmd, "deDateOuverture", SqlDbType.DateTime, deDateOuverture)
            ' One day is added so the whole end day counts. An end of day D becomes D+1 at
            ' 00:00, which catches times during D. The upper bound is exclusive, so a row
            ' exactly at D+1 00:00 is left out.
            MssqlCommun.AddParamToCommand(cmd, "aDateOuverture", SqlDbType.DateTime, aDateOuverture.AddDays(1))
        End If

        If (deDateFermeture <> Nothing And aDateFermeture <> Nothing) Then
            cmd.CommandText += " and sygid_contenusommaire.datefermeture >= @deDateFermeture and sygid_contenusommaire.datefermeture < @aDateFermeture"
            MssqlCommun.AddParamToCommand(cmd, "deDateFermeture", SqlDbType.DateTime, deDateFermeture)
            ' Closing dates get the same one-day widening of the upper bound as opening dates.
            MssqlCommun.AddParamToCommand(cmd, "aDateFermeture", SqlDbType.DateTime, aDateFermeture.AddDays(1))
        End If

        If (deTitreDateCollation <> "TOUS" And aTitreDateCollation <> "TOUS") Then
            cmd.CommandText += " AND OBJET1.TITRE BETWEEN @deTitreDateCollation AND @aTitreDateCollation "
            MssqlCommun.AddParamToCommand(cmd, "deTitreDateCollation", SqlDbType.VarChar, deTitreDateCollation)
            MssqlCommun.AddParamToCommand(cmd, "aTitreDateCollation", SqlDbType.VarChar, aTitreDateCollation)
        End If

        If (dePorteeContenu <> "TOUS" And aPorteeContenu <> "TOUS") Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN @dePorteeContenu AND @aPorteeContenu "
            MssqlCommun.AddParamToCommand(cmd, "dePorteeContenu", SqlDbType.VarChar, dePorteeContenu)
            MssqlCommun.AddParamToCommand(cmd, "aPorteeContenu", SqlDbType.VarChar, aPorteeContenu)
        End If

        If (deNotes <> "TOUS" And aNotes <> "TOUS") Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE3.VALEURE BETWEEN @deNotes AND @aNotes "
            MssqlCommun.AddParamToCommand(cmd, "deNotes", SqlDbType.VarChar, deNotes)
            MssqlCommun.AddParamToCommand(cmd, "aNotes", SqlDbType.VarChar, aNotes)
        End If

        If (deCodeSupport <> "TOUS" And aCodeSupport <> "TOUS") Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE5.VALEURE BETWEEN @deCodeSupport AND @aCodeSupport "
            MssqlCommun.AddParamToCommand(cmd, "deCodeSupport", SqlDbType.VarChar, deCodeSupport)
            MssqlCommun.AddParamToCommand(cmd, "aCodeSupport", SqlDbType.VarChar, aCodeSupport)
        End If

        If (deIdentificateur <> "TOUS" And aIdentificateur <> "TOUS") Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE6.VALEURE BETWEEN @deIdentificateur AND @aIdentificateur "
            MssqlCommun.AddParamToCommand(cmd, "deIdentificateur", SqlDbType.VarChar, deIdentificateur)
            MssqlCommun.AddParamToCommand(cmd, "aIdentificateur", SqlDbType.VarChar, aIdentificateur)
        End If

        If (deDescripteur <> "TOUS" And aDescripteur <> "TOUS") Then
            cmd.CommandText += " AND GED_INSTANCEMETADONNEE7.VALEURE BETWEEN @deDescripteur AND @aDescripteur "
            MssqlCommun.AddParamToCommand(cmd, "deDescripteur", SqlDbType.VarChar, deDescripteur)
            MssqlCommun.AddParamToCommand(cmd, "aDescripteur", SqlDbType.VarChar, aDescripteur)
        End If

        ' Unit ids are written into the SQL as literal text rather than parameters. As Long values
        ' they format as digits with an optional minus sign. An empty list adds no unit filter.
        If (UnitAdmList.Count > 0) Then
            Dim unitAdm As StringBuilder = New StringBuilder
            unitAdm.Append(" AND OBJET1.IDUNITEADMINISTRATIVE IN (")
            For Each unit As Long In UnitAdmList
                unitAdm.Append(unit.ToString + ",")
            Next
            ' Drops the trailing comma. Example: {5, 12} builds "IN (5,12," and ends as " AND
            ' OBJET1.IDUNITEADMINISTRATIVE IN (5,12)".
            unitAdm.Remove(unitAdm.Length - 1, 1)
            unitAdm.Append(")")
            cmd.CommandText += unitAdm.ToString
        End If

        ' A value of 1 sorts by unit code then the first metadata value, and 2 sorts by unit code
        ' then opening date. Any other value adds no ORDER BY, so row order is left to the server.
        Select Case typeTri

            Case 1
                cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE1.VALEURE "

            Case 2
                cmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, SYGID_CONTENUSOMMAIRE.DATEOUVERTURE "

        End Select

        Try
            dr = cmd.ExecuteReader
            While dr.Read
                ' Each row is mapped by CreateDescriptionDocumentFondsFromDataReader, which
                ' receives osession along with the reader positioned on that row.
                reportEntity.Add(CreateDescriptionDocumentFondsFromDataReader(osession, dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDescriptionDocumentFonds'", ex)
            ' Same wrapping as in GetContratsAMicrofilmer: the error is logged, then rethrown as
            ' DALException carrying the method name, the original message and the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDescriptionDocumentFonds") & ex.Message, ex)
        Finally
            If Not (dr Is Nothing) AndAlso Not (dr.IsClosed) Then
                dr.Close()
                dr.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' Reached only on success; the list may be empty but is never Nothing.
        Return reportEntity

    End Function

#End Region


End Class
