' Stores and reads rows of the HISTORY table, where each row ties an event id to a column code, a
' value and a title. Every method builds a SqlCommand on the session's SqlConnection and binds it
' to the session's transaction. The read methods map rows through CreateHistoryFromDataReader in
' the select-list order IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE, COLUMNTITLE. Insert and
' delete open, commit and roll back their own transaction only when the session has none. Errors
' are logged and wrapped in DALException, except that a missing single record reaches the caller
' as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class MSSQLHistoryDAL
    Inherits BaseDAL
    Implements IHistoryDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' SELECT un history
    ''' </summary>
    Private Const SQLFETCHHISTORY As String = "SELECT IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE,COLUMNTITLE FROM HISTORY"

    ''' <summary>
    ''' Shared across all instances, so every object of this class logs to the same logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    ''' <summary>
    ''' Récupère la connexion Mssql de la session
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection from another
            ' provider.
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#Region "CRUD"

    ''' <summary>
    ''' Récupère un history
    ''' </summary>
    ''' <param name="idHistory"></param>
    Public Function GetHistory(idHistory As Long) As History Implements IHistoryDAL.GetHistory
        Dim command As System.Data.SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim result As History

        ' The command is built before the Try, so a failure here, such as the connection cast, is
        ' neither logged nor wrapped in DALException.
        command = New System.Data.SqlClient.SqlCommand
        With command
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
        End With
        Me.Session.BindToTransaction(command)

        command.CommandText = "SELECT IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE,COLUMNTITLE FROM HISTORY WHERE IDHISTORY = @IDHISTORY"

        Dim paramId As New System.Data.SqlClient.SqlParameter
        paramId.SqlDbType = SqlDbType.BigInt
        paramId.Value = idHistory
        paramId.ParameterName = "IDHISTORY"
        command.Parameters.Add(paramId)

        Try
            ' SingleRow tells the provider only one row is wanted, and at most the first row
            ' matching the id is mapped.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                result = CreateHistoryFromDataReader(reader)
            Else
                ' A missing id is an error here, unlike in FetchInstanceGrpUnicite, which returns
                ' Nothing. The catch below rethrows it unwrapped and unlogged, so callers can tell
                ' "not found" from a database failure.
                Throw New RecordInexistantException("There is no record to the data source that corresponds with History ID #" & idHistory)
            End If
        Catch ex As Commun.DAL.RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistory'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistory") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            ' Closing the reader in Finally frees the connection for the next command even when
            ' the mapping throws.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        ' result is assigned on the only path that reaches here; every other path has already
        ' thrown.
        Return result
    End Function

    ''' <summary>
    ''' Récupère liste Histoy à partir d'un idEvenement
    ''' </summary>
    ''' <param name="idEvenement"></param>
    Public Function GetListHistoryByEvenement(idEvenement As Long) As HistoryList Implements IHistoryDAL.GetListHistoryByEvenement
        Dim list As New HistoryList()
        Dim command As System.Data.SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing

        'Création de la requête
        command = New System.Data.SqlClient.SqlCommand
        With command
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
        End With
        Me.Session.BindToTransaction(command)

        command.CommandText = "SELECT IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE,COLUMNTITLE FROM HISTORY WHERE IDEVENEMENT = @IDEVENEMENT"

        Dim paramEvenement As New System.Data.SqlClient.SqlParameter
        paramEvenement.SqlDbType = SqlDbType.BigInt
        paramEvenement.Value = idEvenement
        paramEvenement.ParameterName = "IDEVENEMENT"
        command.Parameters.Add(paramEvenement)

        Try
            'Exécution de la requete
            reader = command.ExecuteReader()

            ' Each row becomes one History. No matching row gives an empty list, not Nothing.
            While reader.Read
                list.Add(CreateHistoryFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoryListByEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoryListByEvenement") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Récupère liste Histoy de modif Status à partir d'un idEvenement
    ''' </summary>
    ''' <param name="idEvenement"></param>
    Public Function GetHistoryModifByEvenement(idEvenement As Long, type As Integer) As HistoryList Implements IHistoryDAL.GetHistoryModifByEvenement
        Dim list As New HistoryList()
        Dim command As System.Data.SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing

        'Création de la requête
        command = New System.Data.SqlClient.SqlCommand
        With command
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
        End With
        Me.Session.BindToTransaction(command)

        ' Narrows the event's history to one kind of change. type is compared with IDCOLUMNNAME,
        ' the same code CreateHistoryFromDataReader casts to HistoryColumnName, and it is sent as
        ' BigInt even though the argument is an Integer.
        command.CommandText = "SELECT IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE,COLUMNTITLE FROM HISTORY WHERE IDEVENEMENT = @IDEVENEMENT AND IDCOLUMNNAME = @TYPE"

        Dim paramEvenement As New System.Data.SqlClient.SqlParameter
        paramEvenement.SqlDbType = SqlDbType.BigInt
        paramEvenement.Value = idEvenement
        paramEvenement.ParameterName = "IDEVENEMENT"
        command.Parameters.Add(paramEvenement)

        Dim paramType As New System.Data.SqlClient.SqlParameter
        paramType.SqlDbType = SqlDbType.BigInt
        paramType.Value = type
        paramType.ParameterName = "TYPE"
        command.Parameters.Add(paramType)

        Try
            'Exécution de la requete
            reader = command.ExecuteReader()

            While reader.Read
                list.Add(CreateHistoryFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoryListByEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoryListByEvenement") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Sauvegarde un history
    ''' </summary>
    ''' <param name="newHistory"></param>
    Public Function InsertHistory(newHistory As History) As History Implements IHistoryDAL.InsertHistory
        Dim mustCommitTransaction As Boolean
        Dim command As System.Data.SqlClient.SqlCommand = Nothing

        ' Opens a transaction only when none is active. A standalone insert is then atomic, while
        ' an insert inside a caller's transaction leaves commit and rollback to the caller.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            'Pas de transaction on en démarre une 
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            'Sauvegarde du history
            command = New System.Data.SqlClient.SqlCommand
            With command
                .CommandType = CommandType.Text
                .Connection = DataSourceConnection
            End With
            Me.Session.BindToTransaction(command)

            ' Both statements run in one batch. SCOPE_IDENTITY() returns the identity generated by
            ' this INSERT in the same scope, ignoring any generated by triggers, and its value
            ' comes back through the output parameter added below.
            command.CommandText = "INSERT INTO History (IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE, COLUMNTITLE) VALUES (@IDEVENEMENT, @IDCOLUMNNAME, @COLUMNVALUE, @COLUMNTITLE) SET @IDHISTORY = SCOPE_IDENTITY()"
            Dim paramEvenement As New System.Data.SqlClient.SqlParameter
            paramEvenement.SqlDbType = SqlDbType.BigInt
            paramEvenement.Value = newHistory.IdEvenement
            paramEvenement.ParameterName = "IDEVENEMENT"
            command.Parameters.Add(paramEvenement)

            Dim paramColumnName As New System.Data.SqlClient.SqlParameter
            ' The enum code is stored as BigInt, which matches the GetInt64 read that maps it back
            ' to HistoryColumnName.
            paramColumnName.SqlDbType = SqlDbType.BigInt
            paramColumnName.Value = newHistory.IdColumnName
            paramColumnName.ParameterName = "IDCOLUMNNAME"
            command.Parameters.Add(paramColumnName)

            Dim paramColumnValue As New System.Data.SqlClient.SqlParameter
            paramColumnValue.SqlDbType = SqlDbType.VarChar
            ' Nothing is sent as an empty string, so rows written here never hold NULL in
            ' COLUMNVALUE or COLUMNTITLE.
            If newHistory.ColumnValue Is Nothing Then
                paramColumnValue.Value = ""
            Else
                paramColumnValue.Value = newHistory.ColumnValue
            End If
            paramColumnValue.ParameterName = "COLUMNVALUE"
            command.Parameters.Add(paramColumnValue)

            Dim paramColumnTitle As New System.Data.SqlClient.SqlParameter
            paramColumnTitle.SqlDbType = SqlDbType.VarChar
            If newHistory.ColumnTitle Is Nothing Then
                paramColumnTitle.Value = ""
            Else
                paramColumnTitle.Value = newHistory.ColumnTitle
            End If
            paramColumnTitle.ParameterName = "COLUMNTITLE"
            command.Parameters.Add(paramColumnTitle)

            Dim paramId As System.Data.SqlClient.SqlParameter = Nothing
            paramId = New System.Data.SqlClient.SqlParameter("@IDHISTORY", SqlDbType.BigInt)
            ' An output parameter is filled by SQL Server during ExecuteNonQuery, so its value is
            ' only usable after that call.
            paramId.Direction = ParameterDirection.Output
            command.Parameters.Add(paramId)

            command.ExecuteNonQuery()

            'On remonte l'id généré par la sauvegarde
            newHistory.IdHistory = CType(paramId.Value, Int64)

            ' Commit comes only after the generated id has been copied back. If paramId.Value is
            ' DBNull, the cast throws, and the catch rolls back the insert.
            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertHistory'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertHistory") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        ' Returns the same object that was passed in, now carrying the new IdHistory.
        Return newHistory
    End Function

    ''' <summary>
    ''' Supprime un history
    ''' </summary>
    ''' <param name="idHistory"></param>
    Public Sub DeleteHistory(idHistory As Long) Implements IHistoryDAL.DeleteHistory
        Dim mustCommitTransaction As Boolean

        ' Follows the same ownership rule as InsertHistory: only a transaction opened here is
        ' committed or rolled back here.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            'Pas de transaction on en démarre une 
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If
        Dim command As System.Data.SqlClient.SqlCommand = Nothing
        Try
            command = New System.Data.SqlClient.SqlCommand
            With command
                .CommandType = CommandType.Text
                .Connection = DataSourceConnection
            End With
            Me.Session.BindToTransaction(command)

            ' DELETE without FROM is valid T-SQL. An unknown id deletes nothing and raises no
            ' error.
            command.CommandText = "DELETE HISTORY WHERE idHistory = @idHistory"
            Dim paramId As New System.Data.SqlClient.SqlParameter
            paramId.SqlDbType = SqlDbType.BigInt
            paramId.Value = idHistory
            paramId.ParameterName = "idHistory"
            command.Parameters.Add(paramId)


            command.ExecuteNonQuery()

            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteHistory'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteHistory") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Maps the current row by position, so every select list above must keep this column order.
    ''' NULL columns keep the defaults of the new History.
    ''' </summary>
    Private Function CreateHistoryFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader) As History
        Dim objHistory As New History()

        'Récupération des champs potentiellement NULL
        With objReader
            ' IDHISTORY is read without a null check. GetInt64 does no conversion, so the columns
            ' at ordinals 0, 1 and 2 must be bigint.
            objHistory.IdHistory = .GetInt64(0)

            If Not .IsDBNull(1) Then objHistory.IdEvenement = .GetInt64(1)
            ' The stored number is cast straight to HistoryColumnName, and VB does not check that
            ' it is a defined member of the enum.
            If Not .IsDBNull(2) Then objHistory.IdColumnName = CType(.GetInt64(2), GED.History.HistoryColumnName)
            ' The value and title pass through BaseDAL.EncodeString before they reach the object.
            If Not .IsDBNull(3) Then objHistory.ColumnValue = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objHistory.ColumnTitle = BaseDAL.EncodeString(.GetString(4))
        End With

        Return objHistory
    End Function

#End Region

End Class
