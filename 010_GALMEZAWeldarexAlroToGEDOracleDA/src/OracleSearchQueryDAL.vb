' Provides Oracle storage for saved search queries (table SearchQuery) and their criteria rows
' (table SearchCriteria), reading and writing them through the shared session connection. Every
' command is bound to the session's current transaction. InsertSearchQuery, UpdateSearchQuery,
' InsertSearchCriteria and DeleteAllSearchCriterias each start and then commit or roll back their
' own transaction only when none is active; otherwise they join the caller's. Rows are mapped to
' objects by column position in two private mappers, so the SELECT constants must keep their
' column order. Inserts get the generated id back through a PL/SQL RETURNING clause into an output
' parameter, and failures are logged and rethrown as DALException.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Public Class OracleSearchQueryDAL
    Inherits BaseDAL
    Implements ISearchQueryDAL

#Region " attributes "
    ''' <summary>
    ''' Format pattern shared by all error paths: {0} receives the method name and the original
    ''' exception message is appended after the colon.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' One logger shared by all instances, used only in catch blocks before an exception is
    ''' wrapped.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' CType on a reference throws InvalidCastException if the session holds a connection
            ' of another provider, so every method here assumes an Oracle session.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Column order here is the contract for CreateSearchQueryObjectFromDataReader, which reads
    ''' ordinals 0 to 7; adding or reordering columns means changing the mapper too. Callers append
    ''' their own WHERE clause to this text.
    ''' </summary>
    Const SQLFETCHSEARCHQUERY As String = "SELECT ID, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE, UNITADMSELECT " & _
"FROM SearchQuery"

    ''' <summary>
    ''' Ordinals 0 to 3 of this list are read by CreateSearchCriteriaObjectFromDataReader, so the
    ''' order must stay in step with it.
    ''' </summary>
    Const OracleFETCHSEARCHCRITERIA As String = "SELECT IDCRITERIA, IDQUERY, FIELD, CRITERIA FROM SearchCriteria"

#End Region

#Region " ISearchQueryDAL Implementation "

    ''' <summary>
    ''' Unlike the other write methods, this one never begins its own transaction; the delete runs
    ''' in whatever transaction state the session is already in. Its criteria rows are not touched
    ''' here, and DeleteAllSearchCriterias handles them separately.
    ''' </summary>
    Public Sub DeleteSearchQuery(ByVal id As Long) Implements ISearchQueryDAL.DeleteSearchQuery

        Const SQLDELETESEARCHQUERY As String = "DELETE FROM SearchQuery WHERE id = :id"

        Dim oraCmnd As OracleCommand = Nothing

        Try

            oraCmnd = OracleCommon.CreateOracleTextCommand(SQLDELETESEARCHQUERY, Me.ConnexionOracle)
            Me.Session.BindToTransaction(oraCmnd)
            OracleCommon.AddParamToCommand(oraCmnd, "id", OracleDbType.Int64, id)

            oraCmnd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSearchQuery") + ex.Message, ex)
        Finally
            If Not oraCmnd Is Nothing Then
                oraCmnd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the single row with the given id, or throws RecordInexistantException when no row
    ''' matches, so callers never get Nothing back on a successful call.
    ''' </summary>
    Public Function FetchSearchQuery(ByVal id As Long) As SearchQuery Implements ISearchQueryDAL.FetchSearchQuery

        Dim searchQuerySingleton As SearchQuery = Nothing

        Dim oraCmnd As New OracleCommand
        Dim dr As OracleDataReader = Nothing

        oraCmnd.CommandType = CommandType.Text
        oraCmnd.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(oraCmnd)

        ' The id is passed as a bound parameter rather than concatenated into the SQL text.
        oraCmnd.CommandText = SQLFETCHSEARCHQUERY & " WHERE id = :dataid"
        OracleCommon.AddParamToCommand(oraCmnd, "dataid", OracleDbType.Int64, id)

        Try

            ' SingleRow lets the provider stop after the first row; id is expected to identify one
            ' query.
            dr = oraCmnd.ExecuteReader(CommandBehavior.SingleRow)

            If dr.Read Then
                searchQuerySingleton = Me.CreateSearchQueryObjectFromDataReader(dr)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & id)
            End If

        Catch objEx As RecordInexistantException
            ' The missing-record exception is rethrown as is, so it is not wrapped by the general
            ' handler below and callers can tell "not found" apart from a data-source failure.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchQuery") + ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed; the IsClosed check avoids a
            ' second Close when the reader was already closed.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not oraCmnd Is Nothing Then
                oraCmnd.Dispose()
            End If
        End Try

        Return searchQuerySingleton

    End Function

    ''' <summary>
    ''' Writes a new row and returns the same object, now carrying the generated id and possibly a
    ''' renamed description.
    ''' </summary>
    Public Function InsertSearchQuery(ByVal newSearchQuery As SearchQuery) As SearchQuery Implements ISearchQueryDAL.InsertSearchQuery

        Dim cmd As OracleCommand = Nothing
        Dim newTransaction As Boolean
        ' If a transaction is already open, the caller owns it; this method then neither commits
        ' nor rolls back, and newTransaction stays False.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            newTransaction = True
            Me.Session.BeginTransaction()
        End If
        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(cmd)

            ' An anonymous PL/SQL block is used so that RETURNING INTO can hand back the id
            ' generated for the new row through the IDRETURN output parameter.
            cmd.CommandText = " DECLARE IDRETURN NUMBER(16); " &
                              "BEGIN " &
                                    "INSERT INTO SearchQuery (description, creele, creepar, modifiele, modifiepar, type, unitadmselect) " &
                                    "VALUES (:description, :Creele, :Creepar, :Modifiele, :Modifiepar, :Type, :Unitadmselect) " &
                                    "returning id into :IDRETURN; " &
                              "END; "

            With newSearchQuery
                ' The description is replaced on the caller's object, so a clash such as an
                ' existing "Rapport" makes the stored and returned value "Rapport (1)". The check
                ' queries inside the same transaction as the insert.
                .Description = Me.VerifyUniqueDescription(.Description)

                OracleCommon.AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
                ' Called before the date and user parameters are read, so any values it assigns to
                ' the object are the ones sent to the database.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.Date, .CreerLe)
                OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                ' The enum is stored as its numeric value in text form;
                ' CreateSearchQueryObjectFromDataReader converts that text back to the enum.
                OracleCommon.AddParamToCommand(cmd, "Type", OracleDbType.Varchar2, CInt(.Type).ToString)
                ' An empty or Nothing unit selection is written as NULL, so the column never holds
                ' an empty string from this method.
                If String.IsNullOrEmpty(.UnitAdmSelect) Then
                    OracleCommon.AddParamToCommand(cmd, "Unitadmselect", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "Unitadmselect", OracleDbType.Varchar2, .UnitAdmSelect)
                End If

                Dim param As OracleParameter = New OracleParameter()
                param.OracleDbType = OracleDbType.Int64
                param.ParameterName = "IDRETURN"
                param.Direction = ParameterDirection.Output
                cmd.Parameters.Add(param)

                cmd.ExecuteNonQuery()

                ' The output value is turned into a Long through its string form and stored as the
                ' object's Id.
                .Id = Long.Parse(param.Value.ToString)
            End With

            If newTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rollback happens only when this method began the transaction; inside a caller's
            ' transaction the caller decides.
            If newTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSearchQuery") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return newSearchQuery
    End Function

    ''' <summary>
    ''' Overwrites the description, modification fields, type and unit selection of the row matching
    ''' Id; creation columns are left unchanged. The description is not run through
    ''' VerifyUniqueDescription here, so an update can produce a duplicate description.
    ''' </summary>
    Public Sub UpdateSearchQuery(ByVal objSearchQuery As SearchQuery) Implements ISearchQueryDAL.UpdateSearchQuery

        Dim cmd As OracleCommand = Nothing
        Dim newTransaction As Boolean
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            newTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionOracle
            Me.Session.BindToTransaction(cmd)

            cmd.CommandText = "UPDATE SearchQuery SET description=:description, modifiele=:Modifiele, modifiepar=:Modifiepar, type=:Type, unitadmselect=:Unitadmselect" & _
                              " WHERE id = :dataId"

            With objSearchQuery

                OracleCommon.AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
                ' Called before the modification date and user are bound, so whatever it sets on
                ' the object is what gets saved.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(cmd, "Type", OracleDbType.Varchar2, CInt(.Type).ToString)
                If String.IsNullOrEmpty(.UnitAdmSelect) Then
                    OracleCommon.AddParamToCommand(cmd, "Unitadmselect", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "Unitadmselect", OracleDbType.Varchar2, .UnitAdmSelect)
                End If

                OracleCommon.AddParamToCommand(cmd, "dataId", OracleDbType.Int64, .Id)

            End With

            ' ExecuteNonQuery's affected-row count is ignored, so an Id that matches no row
            ' finishes without error.
            cmd.ExecuteNonQuery()

            If newTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If newTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSearchQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSearchQuery") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Builds the list of queries a user can see. The SQL filter narrows rows by type and owner,
    ''' then a per-row check in the loop restricts UnitAdmin queries to the user's units unless
    ''' isAdmin is still True. Although Private, it is reachable through the interface.
    ''' </summary>
    Private Function FetchSearchQueryList(ByVal username As String, ByVal isAdmin As Boolean, ByVal userUnitAdmList As List(Of String), ByVal filter As SearchQuery.QueryType) As Commun.SortableBindingList(Of SearchQuery) Implements ISearchQueryDAL.FetchSearchQueryList
        Dim searchQueryList As New SortableBindingList(Of SearchQuery)

        Dim dr As OracleDataReader = Nothing
        Dim sqlFilter As String = String.Empty
        Dim cmd As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSEARCHQUERY, Me.ConnexionOracle)
        Me.Session.BindToTransaction(cmd)

        Select Case filter
            Case SearchQuery.QueryType.Private_
                ' Private: only the user's own queries of the private type.
                sqlFilter += "SEARCHQUERY.CREEPAR=:username AND TYPE = " & CInt(SearchQuery.QueryType.Private_)
                OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)
            Case SearchQuery.QueryType.Public_
                sqlFilter += "TYPE = " & CInt(SearchQuery.QueryType.Public_)
            ' For UnitAdmin an admin who has units of their own is treated as a regular user, so
            ' the loop below applies the unit check. Example: admin with units {"A"} sees only
            ' UnitAdmin rows valid for "A"; an admin with an empty list keeps isAdmin and sees
            ' every UnitAdmin row.
            Case SearchQuery.QueryType.UnitAdmin
                sqlFilter += "TYPE = " & CInt(SearchQuery.QueryType.UnitAdmin)
                If isAdmin AndAlso userUnitAdmList.Count > 0 Then
                    isAdmin = False
                End If
            Case Else
                ' With any other filter value, an admin gets no WHERE clause and every row; a
                ' non-admin gets their own queries plus all public and unit-admin ones, the latter
                ' then trimmed by the unit check.
                If Not isAdmin Then
                    sqlFilter += "(SEARCHQUERY.CREEPAR=:username OR TYPE in ('" & CInt(SearchQuery.QueryType.Public_) & "','" & SearchQuery.QueryType.UnitAdmin & "'))"
                    OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)
                End If
        End Select
        ' The clause is wrapped in parentheses and appended only when a filter was built, so an
        ' admin with the Case Else filter runs the plain SELECT.
        If Not String.IsNullOrEmpty(sqlFilter) Then
            cmd.CommandText &= " WHERE (" & sqlFilter & ")"
        End If
        Try
            Dim searchQuerySingleton As SearchQuery = Nothing

            dr = cmd.ExecuteReader()

            While dr.Read
                searchQuerySingleton = Me.CreateSearchQueryObjectFromDataReader(dr)
                ' A row is kept if the user is still treated as admin, if it is not a UnitAdmin
                ' query, or if ValidUserUnitAdm accepts the user's unit list for it.
                If isAdmin OrElse searchQuerySingleton.Type <> SearchQuery.QueryType.UnitAdmin OrElse searchQuerySingleton.ValidUserUnitAdm(userUnitAdmList) Then
                    searchQueryList.Add(searchQuerySingleton)
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchQueryList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchQueryList") + ex.Message, ex)
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return searchQueryList
    End Function

    ''' <summary>
    ''' Maps the current reader row by ordinal in the order of SQLFETCHSEARCHQUERY. ID and
    ''' DESCRIPTION are read without a null check, so a NULL in either raises an error; the other
    ''' columns are left at the object's defaults when NULL.
    ''' </summary>
    Private Function CreateSearchQueryObjectFromDataReader(ByRef objReader As OracleDataReader) As SearchQuery

        Dim obj As New SearchQuery

        With objReader

            obj.Id = .GetInt64(0)
            obj.Description = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then
                obj.CreerLe = .GetDateTime(2)
            End If
            If Not .IsDBNull(3) Then
                obj.CreerPar = BaseDAL.EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                obj.ModifieLe = .GetDateTime(4)
            End If
            If Not .IsDBNull(5) Then
                obj.ModifiePar = BaseDAL.EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                ' TYPE holds numeric text, as written by Insert and Update; CType converts that
                ' text to the enum's number.
                obj.Type = CType(BaseDAL.EncodeString(.GetString(6)), SearchQuery.QueryType)
            End If
            If Not .IsDBNull(7) Then
                obj.UnitAdmSelect = BaseDAL.EncodeString(.GetString(7))
            End If

        End With


        Return obj

    End Function

    ''' <summary>
    ''' Returns every criteria row whose idquery equals the given query id, in the order the
    ''' database returns them; an id with no criteria gives an empty list.
    ''' </summary>
    Private Function FetchSearchCriteriasList(ByVal SearchQueryID As Long) As Commun.SortableBindingList(Of SearchCriteria) Implements ISearchQueryDAL.FetchSearchCriteriasList

        Dim searchCriteriasList As New SortableBindingList(Of SearchCriteria)

        Dim oraCmnd As New OracleCommand
        Dim dr As OracleDataReader = Nothing


        oraCmnd.CommandType = CommandType.Text
        oraCmnd.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(oraCmnd)
        oraCmnd.CommandText = OracleFETCHSEARCHCRITERIA & " WHERE idquery = :dataid"
        OracleCommon.AddParamToCommand(oraCmnd, "dataid", OracleDbType.Int64, SearchQueryID)

        Try

            dr = oraCmnd.ExecuteReader

            While dr.Read
                searchCriteriasList.Add(Me.CreateSearchCriteriaObjectFromDataReader(dr))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSearchCriteriaList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSearchCriteriaList") + ex.Message, ex)
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not oraCmnd Is Nothing Then
                oraCmnd.Dispose()
            End If
        End Try

        Return searchCriteriasList

    End Function

    ''' <summary>
    ''' Inserts one criteria row using the same PL/SQL RETURNING pattern and transaction rule as
    ''' InsertSearchQuery, then sets Id on the passed object and returns it.
    ''' </summary>
    Public Function InsertSearchCriteria(ByVal newCriteria As SearchCriteria) As SearchCriteria Implements ISearchQueryDAL.InsertSearchCriteria
        Dim cmd As OracleCommand = Nothing
        Dim newTransaction As Boolean
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            newTransaction = True
            Me.Session.BeginTransaction()
        End If
        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(cmd)

            cmd.CommandText = " DECLARE IDRETURN NUMBER(16); " &
                            "BEGIN " &
                                "INSERT INTO SearchCriteria (idquery, field, criteria) " &
                                                "VALUES (:idquery, :field, :criteria) " &
                                                "returning idcriteria into :IDRETURN; " &
                            "END; "

            With newCriteria

                OracleCommon.AddParamToCommand(cmd, "idquery", OracleDbType.Int64, .IdQuery)
                ' Field is sent as Int16; the mapper reads it back as Int32 and narrows it with
                ' CShort.
                OracleCommon.AddParamToCommand(cmd, "field", OracleDbType.Int16, .Field)
                OracleCommon.AddParamToCommand(cmd, "criteria", OracleDbType.Varchar2, .Criteria)

                Dim param As OracleParameter = New OracleParameter()
                param.OracleDbType = OracleDbType.Int64
                param.ParameterName = "IDRETURN"
                param.Direction = ParameterDirection.Output
                cmd.Parameters.Add(param)

                cmd.ExecuteNonQuery()

                .Id = Long.Parse(param.Value.ToString)
            End With

            If newTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If newTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSearchCriteria'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSearchCriteria") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return newCriteria
    End Function

    ''' <summary>
    ''' Removes all criteria of one query in a single statement; deleting zero rows is not an error.
    ''' </summary>
    Public Sub DeleteAllSearchCriterias(ByVal SearchQueryID As Long) Implements ISearchQueryDAL.DeleteAllSearchCriterias
        Const SQLDELETEALLSEARCHCRITERIAS As String = "DELETE FROM SearchCriteria WHERE idquery = :idquery"

        Dim oraCmnd As OracleCommand = Nothing
        Dim newTransaction As Boolean
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            newTransaction = True
            Me.Session.BeginTransaction()
        End If
        Try

            oraCmnd = OracleCommon.CreateOracleTextCommand(SQLDELETEALLSEARCHCRITERIAS, Me.ConnexionOracle)
            Me.Session.BindToTransaction(oraCmnd)
            OracleCommon.AddParamToCommand(oraCmnd, "idquery", OracleDbType.Int64, SearchQueryID)

            oraCmnd.ExecuteNonQuery()
            If newTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If newTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllSearchCriterias'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllSearchCriterias") + ex.Message, ex)
        Finally
            If Not oraCmnd Is Nothing Then
                oraCmnd.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " private "

    ''' <summary>
    ''' Maps a SearchCriteria row by ordinal in the order of OracleFETCHSEARCHCRITERIA; no column is
    ''' checked for NULL, so a NULL in any of them raises an error.
    ''' </summary>
    Private Function CreateSearchCriteriaObjectFromDataReader(ByRef objReader As OracleDataReader) As SearchCriteria

        Dim obj As New SearchCriteria

        With objReader

            obj.Id = .GetInt64(0)
            obj.IdQuery = .GetInt64(1)
            obj.Field = CShort(.GetInt32(2))
            obj.Criteria = .GetString(3)

        End With

        Return obj

    End Function

    ''' <summary>
    ''' Returns a description that no SearchQuery row already uses. A trailing "(...)" group is
    ''' dropped first, then " (n)" is appended with n counting up from 1 until the count query finds
    ''' no match. Example: "Factures (3)" is cut to "Factures"; if "Factures" and "Factures (1)"
    ''' both exist, the result is "Factures (2)".
    ''' </summary>
    Private Function VerifyUniqueDescription(ByVal description As String) As String
        'ENLEVER ANCIEN NUMERO ENTRE ()
        If description.Length > 0 AndAlso CStr(description.Chars(description.Length - 1)) = ")" Then
            ' Scans back from the character before the final ")" to the nearest "(" and keeps the
            ' trimmed text before it. If no "(" is found the description is kept whole; "(x)"
            ' alone becomes an empty string.
            For i As Integer = description.Length - 2 To 0 Step -1
                If CStr(description.Chars(i)) = "(" Then
                    description = description.Substring(0, i).Trim()
                    Exit For
                End If
            Next
        End If

        ' counter starts at 0 and is raised before each new candidate, so the first suffix tried
        ' is " (1)".
        Dim counter As Integer
        Dim verifyValue As String = description
        Dim count As Integer = 1
        Dim cmd As OracleCommand = Nothing
        Try


            ' count starts at 1 to force the first query. Each pass counts rows with the candidate
            ' description, ending as soon as a candidate has no match. A fresh command is created
            ' per pass, and the previous one is disposed first.
            While count > 0

                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from SearchQuery WHERE description = :description", Me.ConnexionOracle)
                Me.Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "description", OracleDbType.Varchar2, verifyValue)
                count = CInt(cmd.ExecuteScalar())
                If count > 0 Then
                    counter += 1
                    ' The suffix is always built from the stripped base, so suffixes never stack,
                    ' as in "Rapport (1) (2)".
                    verifyValue = description & " (" & counter.ToString & ")"
                End If
            End While
            VerifyUniqueDescription = verifyValue

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'VerifiyUniqueDescription'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "VerifyUniqueDescription") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs no query and returns a new empty list whatever criteria are passed in.
    ''' </summary>
    Function FetchMetadataCriteriaList(ByVal MetadataCriteria As List(Of String)) As List(Of MetadataCriteria) Implements ISearchQueryDAL.FetchMetadataCriteriaList
        Return New List(Of MetadataCriteria)
    End Function
#End Region


End Class
