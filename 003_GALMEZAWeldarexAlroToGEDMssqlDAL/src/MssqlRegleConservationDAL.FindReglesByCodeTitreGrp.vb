' Provides paged and unpaged lookups of conservation rules and classification codes from SQL
' Server, all scoped to one convention and, apart from one SQL clause, restricted to rows with
' SPECIFIQUE = '0'. The three paged finders share one pattern. A count query fills the ByRef
' totalRecords. If rows exist, a second query over the same filter streams ordered rows, and the
' page is cut client-side by counting rows as they are read. The unpaged lookups build a single
' command, read every row into a list, and wrap any database error in a DALException after logging
' it.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.BO
Imports System.Data.SqlTypes

Imports System.Data.SqlClient

Partial Public Class MssqlRegleConservationDAL
    Inherits MssqlObjetDAL
    Implements IRegleConservationDAL


    ''' <summary>
    ''' Searches by rule code, compared case-insensitively. Both sides are lowered, so "ab%" matches
    ''' a stored "ABC1". No wildcards are added here, so a value without % or _ acts as an exact
    ''' case-insensitive match. pageIndex is zero-based. totalRecords always reports the full match
    ''' count, even when the requested page lies past the end and the returned list is empty.
    ''' </summary>
    Public Function FindReglesByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements IRegleConservationDAL.FindReglesByCode
        Dim sqlcommand As SqlCommand = Nothing
        Dim CommandCount As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        ' The list is created before the Try, so every exit path (no rows, page beyond the end,
        ' normal finish) returns a non-null list.
        Dim colRegleConservation As New RegleConservationList

        Try
            CommandCount = New SqlCommand
            CommandCount.Connection = DataSourceConnection
            CommandCount.CommandType = CommandType.Text
            Session.BindToTransaction(CommandCount)

            ' The count uses the same WHERE clause as the fetch below, so totalRecords agrees with
            ' the rows the paging loop walks through.
            CommandCount.CommandText = "select count(*) from REGLECONSERVATION " & _
                                 " where lower(Code) like @Code AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"

            MssqlCommun.AddParamToCommand(CommandCount, "IdConvention", SqlDbType.BigInt, idConvention)
            ' Code.ToLower sits inside the Try, so a Nothing Code raises a NullReferenceException
            ' that is logged and rethrown as a DALException.
            MssqlCommun.AddParamToCommand(CommandCount, "Code", SqlDbType.NVarChar, Code.ToLower)

            ' count(*) always yields one integer row, so CInt never sees a null here.
            totalRecords = CInt(CommandCount.ExecuteScalar())

            ' Skips the second round trip when nothing matches. The Finally block still runs on
            ' this early Return, so CommandCount is disposed.
            If (totalRecords <= 0) Then
                Return colRegleConservation
            End If

            sqlcommand = New SqlCommand
            sqlcommand.Connection = DataSourceConnection
            sqlcommand.CommandType = CommandType.Text
            Session.BindToTransaction(sqlcommand)

            ' The ORDER BY Code is what makes page boundaries repeatable between calls, because
            ' the paging below relies only on row position. The reader is handed to
            ' CreateRegleConservationFromDataReader, so any change to this column list also
            ' changes what that method receives.
            sqlcommand.CommandText = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI , R.TITRERECUEIL, R.RECUEILMANUEL, R.IDRECUEIL, R.IDREGLERECUEIL  FROM REGLECONSERVATION As R " & _
                            " where lower(Code) like @code AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0' order by Code asc"

            MssqlCommun.AddParamToCommand(sqlcommand, "IdConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(sqlcommand, "Code", SqlDbType.NVarChar, Code.ToLower)

            reader = sqlcommand.ExecuteReader()

            ' offset counts rows read so far. minId and maxId are the zero-based positions of the
            ' first and last row of the requested page. For pageSize 10 and pageIndex 2, minId =
            ' 20 and maxId = 29.
            Dim offset As Integer = 0
            Dim minId As Integer = pageSize * pageIndex
            Dim maxId As Integer = minId + pageSize - 1

            ' Rows before minId are read but not materialized. Reaching page n therefore still
            ' streams the n*pageSize rows ahead of it from the server.
            While (reader.Read() = True)

                ' With minId = 20, rows at offsets 0 to 19 are skipped, and rows 20 to 29 are
                ' turned into objects and added.
                If (offset >= minId) Then
                    colRegleConservation.Add(CreateRegleConservationFromDataReader(reader))
                End If

                offset = offset + 1
                ' After row 29 is added, offset becomes 30 and exceeds maxId, so reading stops
                ' with at most pageSize rows collected. If pageSize is 0, maxId is minId - 1, and
                ' the loop stops after the first row read. When pageIndex is 0, that first row has
                ' already been added.
                If (offset > maxId) Then
                    ' Cancelling the command before leaving the loop tells the server to stop
                    ' sending the remaining rows. Without it, closing the reader would first drain
                    ' every unread row.
                    sqlcommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            ' Any failure, from the count, the fetch or row mapping, is logged with its message
            ' and surfaced to callers only as a DALException that keeps the original as its inner
            ' exception.
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            ' Each object is checked for Nothing because an exception or the early Return can
            ' leave the fetch command and the reader unassigned.
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
            End If
            If (CommandCount IsNot Nothing) Then
                CommandCount.Dispose()
            End If

            If (reader IsNot Nothing) Then
                If (Not reader.IsClosed) Then
                    reader.Close()
                End If
            End If
        End Try
        Return colRegleConservation
    End Function


    ''' <summary>
    ''' Same count-then-stream paging as FindReglesByCode, but matching and ordering use Titre
    ''' instead of Code. Results therefore come back alphabetically by title, and the same page
    ''' arithmetic applies: pageIndex 0 with pageSize 25 yields rows 0 to 24.
    ''' </summary>
    Public Function FindReglesByTitre(ByVal Titre As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements IRegleConservationDAL.FindReglesByTitre
        Dim sqlcommand As SqlCommand = Nothing
        Dim CommandCount As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim colRegleConservation As New RegleConservationList

        Try
            CommandCount = New SqlCommand
            CommandCount.Connection = DataSourceConnection
            CommandCount.CommandType = CommandType.Text
            Session.BindToTransaction(CommandCount)

            CommandCount.CommandText = "select count(*) from REGLECONSERVATION " & _
                                 " where lower(Titre) like @Titre AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"

            MssqlCommun.AddParamToCommand(CommandCount, "IdConvention", SqlDbType.BigInt, idConvention)
            ' Titre is lowered like the column in the query, which makes the LIKE
            ' case-insensitive. Callers supply any % wildcards themselves.
            MssqlCommun.AddParamToCommand(CommandCount, "Titre", SqlDbType.NVarChar, Titre.ToLower)

            totalRecords = CInt(CommandCount.ExecuteScalar())

            If (totalRecords <= 0) Then
                Return colRegleConservation
            End If

            sqlcommand = New SqlCommand
            sqlcommand.Connection = DataSourceConnection
            sqlcommand.CommandType = CommandType.Text
            Session.BindToTransaction(sqlcommand)

            sqlcommand.CommandText = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI , R.TITRERECUEIL, R.RECUEILMANUEL, R.IDRECUEIL, R.IDREGLERECUEIL  FROM REGLECONSERVATION As R " & _
                            " where lower(Titre) like @Titre AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0' order by Titre asc"

            MssqlCommun.AddParamToCommand(sqlcommand, "IdConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(sqlcommand, "Titre", SqlDbType.NVarChar, Titre.ToLower)

            reader = sqlcommand.ExecuteReader()

            Dim offset As Integer = 0
            Dim minId As Integer = pageSize * pageIndex
            Dim maxId As Integer = minId + pageSize - 1

            While (reader.Read() = True)

                If (offset >= minId) Then
                    colRegleConservation.Add(CreateRegleConservationFromDataReader(reader))
                End If

                offset = offset + 1
                If (offset > maxId) Then
                    sqlcommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
            End If
            If (CommandCount IsNot Nothing) Then
                CommandCount.Dispose()
            End If

            If (reader IsNot Nothing) Then
                If (Not reader.IsClosed) Then
                    reader.Close()
                End If
            End If
        End Try
        Return colRegleConservation
    End Function


    ''' <summary>
    ''' Finds rules through their administrative unit groups. The matched text is a group title, not
    ''' a rule field, so the same paging logic runs over rule-and-group join rows rather than over
    ''' distinct rules.
    ''' </summary>
    Public Function FindReglesByGrpUniteAdm(ByVal GrpUniteAdm As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements IRegleConservationDAL.FindReglesByGrpUniteAdm
        Dim sqlcommand As SqlCommand = Nothing
        Dim CommandCount As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim colRegleConservation As New RegleConservationList
        ' This fragment is shared by the count and the fetch so that both see exactly the same
        ' rows. The WHERE test on U.TITRE rejects rows whose group did not join, since NULL LIKE
        ' is never true. The outer joins therefore keep only rules linked to a matching group. A
        ' rule linked to two matching groups appears twice, both in totalRecords and in the pages.
        Dim GrpUnaAdmTable As String = " LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE AS GR ON GR.IDREGLE = R.ID " &
                                       "LEFT OUTER JOIN SYGID_UNITEADMGROUPE AS U ON GR.IDGROUPEUNITEADM = U.IDGROUPEUNITEADM" &
                                       " where lower(U.TITRE) like @grpUniteAdm AND R.IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"

        Try
            CommandCount = New SqlCommand
            CommandCount.Connection = DataSourceConnection
            CommandCount.CommandType = CommandType.Text
            Session.BindToTransaction(CommandCount)

            ' The alias R is declared here because the shared fragment refers to R.ID and
            ' R.IDCONVENTION.
            CommandCount.CommandText = "select count(*) from REGLECONSERVATION  AS R " & GrpUnaAdmTable

            MssqlCommun.AddParamToCommand(CommandCount, "IdConvention", SqlDbType.BigInt, idConvention)
            ' The parameter name grpUniteAdm must match the @grpUniteAdm placeholder in the shared
            ' fragment. The same name is added again to the fetch command below.
            MssqlCommun.AddParamToCommand(CommandCount, "grpUniteAdm", SqlDbType.NVarChar, GrpUniteAdm.ToLower)

            totalRecords = CInt(CommandCount.ExecuteScalar())

            If (totalRecords <= 0) Then
                Return colRegleConservation
            End If

            sqlcommand = New SqlCommand
            sqlcommand.Connection = DataSourceConnection
            sqlcommand.CommandType = CommandType.Text
            Session.BindToTransaction(sqlcommand)

            ' The appended text ends with the WHERE clause, so the ORDER BY is added here to
            ' keep page boundaries stable.
            sqlcommand.CommandText = SQLFETCHREGLE & GrpUnaAdmTable & " ORDER BY R.CODE asc, R.ID asc"

            MssqlCommun.AddParamToCommand(sqlcommand, "IdConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(sqlcommand, "grpUniteAdm", SqlDbType.NVarChar, GrpUniteAdm.ToLower)

            ' SQLFETCHREGLE supplies the select list that CreateRegleConservationFromDataReader
            ' consumes. Only the join, filter and order come from this method.
            reader = sqlcommand.ExecuteReader()

            Dim offset As Integer = 0
            Dim minId As Integer = pageSize * pageIndex
            Dim maxId As Integer = minId + pageSize - 1

            ' Identical paging to the other finders. Because R.ID follows R.CODE in the sort,
            ' duplicate join rows of the same rule are adjacent and can straddle a page boundary.
            While (reader.Read() = True)

                If (offset >= minId) Then
                    colRegleConservation.Add(CreateRegleConservationFromDataReader(reader))
                End If

                offset = offset + 1
                If (offset > maxId) Then
                    sqlcommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
            End If
            If (CommandCount IsNot Nothing) Then
                CommandCount.Dispose()
            End If

            If (reader IsNot Nothing) Then
                If (Not reader.IsClosed) Then
                    reader.Close()
                End If
            End If
        End Try
        Return colRegleConservation
    End Function


    ''' <summary>
    ''' Returns every matching classification entry, without paging. typeSearch selects which text
    ''' columns are searched with the one lowered textSearch pattern. All recognised modes also
    ''' restrict to the convention and to SPECIFIQUE = '0'.
    ''' </summary>
    Public Function GetCodeClassListByRegle(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As CodeClassificationList Implements IRegleConservationDAL.GetCodeClassListByRegle
        Dim colClassification As New CodeClassificationList

        Dim sqlcommand As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim sqlClause As String = String.Empty
        Dim sqlSort As String = String.Empty

        sqlcommand = New SqlCommand
        sqlcommand.Connection = DataSourceConnection
        sqlcommand.CommandType = CommandType.Text
        Session.BindToTransaction(sqlcommand)

        ' The same ordering is used whatever the search mode.
        sqlSort = " ORDER BY CODECLASSIFICATION.CODE "
        ' Each clause starts with AND, so it extends a condition already present at the end of
        ' SQLFETCHCODESCLASS. A typeSearch value not listed here leaves sqlClause empty. The query
        ' then runs with only SQLFETCHCODESCLASS's own condition, and neither the convention nor
        ' SPECIFIQUE filter is added.
        Select Case typeSearch

            ' Matches on the rule code only.
            Case "ByRegle"
                sqlClause = " AND LOWER(REGLECONSERVATION.Code) like @textSearch AND " &
                    "     REGLECONSERVATION.IDCONVENTION = @IdConvention AND " &
                    "     REGLECONSERVATION.SPECIFIQUE = '0' "
            ' One pattern is tried against the rule code, the classification remark and the rule
            ' remark. A row qualifies if any of the three matches, and the OR group is
            ' parenthesised so the convention and SPECIFIQUE tests still apply to all of them.
            Case "ByRegleRemarque"
                sqlClause = " AND (LOWER(REGLECONSERVATION.Code) like @textSearch OR LOWER(CODECLASSIFICATION.Remarque) like @textSearch OR LOWER(REGLECONSERVATION.Remarque) like @textSearch) AND " &
                    "     REGLECONSERVATION.IDCONVENTION = @IdConvention AND " &
                    "     REGLECONSERVATION.SPECIFIQUE = '0' "
            ' Same shape as the remark mode, but the pattern is tested against the descriptor
            ' columns instead of the remarks.
            Case "ByRegleDescripteur"
                sqlClause = " AND (LOWER(REGLECONSERVATION.Code) like @textSearch OR LOWER(CODECLASSIFICATION.DESCRIPTEUR) like @textSearch OR LOWER(REGLECONSERVATION.DESCRIPTEUR) like @textSearch) AND " &
                    "     REGLECONSERVATION.IDCONVENTION = @IdConvention AND " &
                    "     REGLECONSERVATION.SPECIFIQUE = '0' "
            ' Combines the two previous modes. Five columns are tested with the same pattern, and
            ' one match among them is enough.
            Case "ByRegleRemarqueDescripteur"
                sqlClause = " AND (LOWER(REGLECONSERVATION.Code) like @textSearch OR LOWER(CODECLASSIFICATION.Remarque) like @textSearch OR LOWER(REGLECONSERVATION.Remarque) like @textSearch OR " &
                    "                                                         LOWER(CODECLASSIFICATION.DESCRIPTEUR) like @textSearch OR LOWER(REGLECONSERVATION.DESCRIPTEUR) like @textSearch) AND " &
                    "     REGLECONSERVATION.IDCONVENTION = @IdConvention AND " &
                    "     REGLECONSERVATION.SPECIFIQUE = '0' "
        End Select

        ' The command text is assembled only after the Select Case, so the chosen clause always
        ' sits between the base query and the sort.
        sqlcommand.CommandText = SQLFETCHCODESCLASS & sqlClause & sqlSort

        ' textSearch.ToLower runs before the Try. A Nothing textSearch therefore raises a raw
        ' NullReferenceException, not a DALException, and the Finally block that disposes the
        ' command does not run. Both parameters are added even when the chosen clause does not
        ' reference them.
        MssqlCommun.AddParamToCommand(sqlcommand, "textSearch", SqlDbType.NVarChar, textSearch.ToLower)
        MssqlCommun.AddParamToCommand(sqlcommand, "IdConvention", SqlDbType.BigInt, idConvention)

        ' Only execution and reading are guarded. Errors are wrapped with the ERRORMESSAGE format
        ' filled with the method name, followed by the original message.
        Try
            reader = sqlcommand.ExecuteReader
            While (reader.Read() = True)
                colClassification.Add(CreateCodeClassificationFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetCodeClassListByRegle", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCodeClassListByRegle") & ex.Message, ex)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
            End If
            If (reader Is Nothing = False) Then
                If (reader.IsClosed = False) Then
                    reader.Close
                End If
            End If
        End Try

        Return colClassification
    End Function

    ''' <summary>
    ''' Maps the current row by ordinal position. Whatever SQLFETCHCODESCLASS selects must therefore
    ''' place the ID, code, title and remark in its first four columns, in that order. The reader is
    ''' only read from here, even though it is passed ByRef.
    ''' </summary>
    Private Function CreateCodeClassificationFromDataReader(ByRef objReader As SqlDataReader) As CodeClassification
        Dim classcode As New CodeClassification

        With objReader
            ' Column 0 is read without a null check, so it must be a non-null bigint. Any other
            ' type or a NULL makes GetInt64 throw, which the caller's Catch turns into a
            ' DALException.
            classcode.ID = .GetInt64(0)
            If (.IsDBNull(1) = False) Then
                ' Nullable text columns are copied only when present, so a NULL leaves the
                ' property at whatever value a new CodeClassification holds. Non-null values pass
                ' through EncodeString before being stored.
                classcode.Code = EncodeString(.GetString(1))
            End If

            If (.IsDBNull(2) = False) Then
                classcode.Titre = EncodeString(.GetString(2))
            End If

            If (.IsDBNull(3) = False) Then
                classcode.Remarque = EncodeString(.GetString(3))
            End If
        End With

        Return classcode
    End Function

    ''' <summary>
    ''' Lists the rules whose code matches, together with the code and description of every
    ''' retention delay they reference, for one convention. Rules that reference no existing delay
    ''' at all are excluded. Results are ordered by rule code and not paged.
    ''' </summary>
    Public Function FindReglesDelaisByCode(ByVal idconvention As Long, ByVal Code As String) As RegleConservationDelaisList Implements IRegleConservationDAL.FindReglesDelaisByCode
        Dim colRegle As New RegleConservationDelaisList
        ' The command is created at declaration, so the Nothing check in Finally always finds it.
        ' It is disposed there even when execution fails.
        Dim sqlcommand As New SqlCommand
        Dim reader As SqlDataReader = Nothing

        sqlcommand.Connection = DataSourceConnection
        sqlcommand.CommandType = CommandType.Text
        Session.BindToTransaction(sqlcommand)

        ' DELAISCONSERVATION is joined twelve times under different aliases, once for each delay
        ' column of the rule. Each alias resolves one column into its own code and description
        ' pair, and a missing delay yields NULLs without dropping the rule. The NOT(... IS NULL
        ' ...) test keeps a rule only if at least one of the twelve joins found a row. The
        ' convention join adds its OBJETID and CODE to every row.
        sqlcommand.CommandText = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, RegleConservation.Titre, RegleConservation.Descripteur, " & _
                   "       DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION, " & _
                   "       DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION, " & _
                   "       DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION, " & _
                   "       CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION  " & _
                   " FROM  REGLECONSERVATION LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN " & _
                   "       CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID " & _
                   " WHERE REGLECONSERVATION.IDCONVENTION = @idconvention AND NOT(DELAISCONSERVATION_1.ID IS NULL AND DELAISCONSERVATION.ID IS NULL AND DELAISCONSERVATION_2.ID IS NULL AND " & _
                   "DELAISCONSERVATION_3.ID IS NULL AND DELAISCONSERVATION_4.ID IS NULL AND DELAISCONSERVATION_5.ID IS NULL AND DELAISCONSERVATION_6.ID IS NULL AND DELAISCONSERVATION_7.ID IS NULL AND " & _
                   "DELAISCONSERVATION_8.ID IS NULL AND DELAISCONSERVATION_9.ID IS NULL AND DELAISCONSERVATION_10.ID IS NULL AND DELAISCONSERVATION_11.ID IS NULL) AND lower(REGLECONSERVATION.CODE) like @code AND REGLECONSERVATION.IDCONVENTION = @IdConvention AND REGLECONSERVATION.SPECIFIQUE = '0'  ORDER BY REGLECONSERVATION.CODE "

        ' One IdConvention parameter serves both convention conditions in the WHERE clause, and a
        ' single lowered Code serves the LIKE on the rule code.
        MssqlCommun.AddParamToCommand(sqlcommand, "IdConvention", SqlDbType.BigInt, idconvention)
        MssqlCommun.AddParamToCommand(sqlcommand, "Code", SqlDbType.NVarChar, Code.ToLower)

        Try
            reader = sqlcommand.ExecuteReader
            While (reader.Read() = True)
                ' Each row goes to CreateRegleDelaisFromDataReader while the reader is positioned
                ' on this select list. Reordering or renaming the aliased columns above changes
                ' what that method receives.
                colRegle.Add(CreateRegleDelaisFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FindReglesDelaisByCode", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByCode") & ex.Message, ex)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
            End If
            If (reader Is Nothing = False) Then
                If (reader.IsClosed = False) Then
                    reader.Close
                End If
            End If
        End Try

        ' On success the list holds one entry per returned row, in code order. An empty list means
        ' no rule of the convention matched both the code pattern and the delay condition.
        Return colRegle
    End Function



End Class
