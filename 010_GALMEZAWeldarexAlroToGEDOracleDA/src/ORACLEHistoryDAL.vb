' Reads, inserts and deletes History rows in an Oracle database for the IHistoryDAL contract. Each
' method builds an OracleCommand on the session's connection, passes it to
' Session.BindToTransaction, adds typed parameters and disposes the command in its Finally block.
' The three read methods share one SELECT and turn each row into a History through
' CreateHistoryFromDataReader, which reads columns by position. Insert and delete open and commit
' their own transaction only when the session has none; otherwise they leave commit and rollback
' to the caller. Errors are logged and rethrown as DALException, except the not-found case in
' GetHistory, which keeps its own type.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class ORACLEHistoryDAL
    Inherits BaseDAL
    Implements IHistoryDAL

#Region "#Attributes"

    ''' <summary>
    ''' Shared logger that every Catch block writes to before it wraps and rethrows the exception.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "#GetHistory"
    ''' <summary>
    ''' The method name fills {0}, and each Catch block appends the caught exception's message after
    ''' this text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Every read method starts from this SELECT. CreateHistoryFromDataReader reads ordinals 0 to 4
    ''' in this order, so any change to the column order here must also be made there.
    ''' </summary>
    Private Const SQLFETCHHISTORY As String = "SELECT IDHISTORY, IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE, COLUMNTITLE FROM HISTORY"

    ''' <summary>
    '''     Retrieve a history entry from the data source by its ID
    ''' </summary>
    ''' <param name="idHistory">The History ID.</param>
    ''' <returns>The History found.</returns>
    Public Function GetHistory(ByVal idHistory As Long) As History Implements IHistoryDAL.GetHistory
        Dim objHistory As History
        Dim objCmd As OracleCommand = Nothing
        Dim readerHistory As OracleDataReader = Nothing
        objCmd = New OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        ' Every method here does this before the command runs, so reads and writes go through the
        ' same session transaction handling.
        Session.BindToTransaction(objCmd)
        ' The command never sets BindByName. ODP.NET therefore binds parameters by position, and
        ' each method must add them in the order the placeholders appear in the SQL.
        objCmd.CommandText = SQLFETCHHISTORY & " WHERE IDHISTORY = :IDHISTORY"

        Dim objParam As New OracleParameter()
        objParam.OracleDbType = OracleDbType.Int64
        objParam.Value = idHistory
        objParam.ParameterName = "IDHISTORY"
        objCmd.Parameters.Add(objParam)

        Try
            ' SingleRow lets the provider stop after the first row, and only that row is read
            ' below.
            readerHistory = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If readerHistory.Read() Then
                objHistory = CreateHistoryFromDataReader(readerHistory)
            Else
                ' A missing ID raises an exception instead of returning Nothing, so callers never
                ' get an empty History from this method.
                Throw New RecordInexistantException("There is no record to the data source that corresponds with History ID #" & idHistory)
            End If
        Catch ex As RecordInexistantException
            ' Rethrown unchanged so callers can catch the not-found case by its own type, instead
            ' of receiving it wrapped in DALException by the general handler below.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistory'", ex)
            ' InnerException keeps the original provider exception, and its message is also
            ' appended to the formatted text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistory") & ex.Message, ex)
        Finally
            ' The reader is still Nothing if ExecuteReader itself threw, hence the check before
            ' closing.
            If readerHistory IsNot Nothing Then
                If Not readerHistory.IsClosed Then
                    readerHistory.Close()
                    readerHistory.Dispose()
                End If
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        ' Reached only after a row was read, because every other path leaves the method by
        ' throwing.
        Return objHistory
    End Function

    ''' <summary>
    '''     Search in the data source for history within a specified event
    ''' </summary>
    ''' <param name="idEvenement">The Event ID.</param>
    ''' <returns>A HistoryList.</returns>
    Public Function GetListHistoryByEvenement(ByVal idEvenement As Long) As HistoryList Implements IHistoryDAL.GetListHistoryByEvenement
        ' Starts empty, so an event with no history rows returns an empty list rather than Nothing
        ' or an exception.
        Dim histories As New HistoryList
        Dim objCmd As OracleCommand = Nothing
        Dim readerHistory As OracleDataReader = Nothing
        objCmd = New OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = SQLFETCHHISTORY & " WHERE IDEVENEMENT = :IDEVENEMENT"

        Dim objParam As New OracleParameter()
        objParam.OracleDbType = OracleDbType.Int64
        objParam.Value = idEvenement
        objParam.ParameterName = "IDEVENEMENT"
        objCmd.Parameters.Add(objParam)

        Try
            readerHistory = objCmd.ExecuteReader()
            ' There is no ORDER BY, so the list holds the rows in whatever order Oracle returns
            ' them.
            While readerHistory.Read()
                histories.Add(CreateHistoryFromDataReader(readerHistory))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoryListByEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoryListByEvenement") & ex.Message, ex)

        Finally
            If readerHistory IsNot Nothing Then
                If Not readerHistory.IsClosed Then
                    readerHistory.Close()
                    readerHistory.Dispose()
                End If
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return histories
    End Function

    ''' <summary>
    '''     Search in the data source for history concernant les modifications sur un document
    ''' </summary>
    ''' <param name="idEvenement">The Event ID.</param>
    ''' <param name="type">The modified column.</param>
    ''' <returns>A HistoryList.</returns>
    Public Function GetHistoryModifByEvenement(ByVal idEvenement As Long, ByVal type As Integer) As HistoryList Implements IHistoryDAL.GetHistoryModifByEvenement
        ' An empty list is returned when no row matches both the event and the column code.
        Dim histories As New HistoryList
        Dim objCmd As OracleCommand = Nothing
        Dim readerHistory As OracleDataReader = Nothing
        objCmd = New OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        ' IDCOLUMNNAME is the column that CreateHistoryFromDataReader casts to
        ' History.HistoryColumnName, so type is that enum's numeric code.
        objCmd.CommandText = SQLFETCHHISTORY & " WHERE IDEVENEMENT = :IDEVENEMENT AND IDCOLUMNNAME = :TYPE"

        Dim objParam As New OracleParameter()
        objParam.OracleDbType = OracleDbType.Int64
        objParam.Value = idEvenement
        objParam.ParameterName = "IDEVENEMENT"
        objCmd.Parameters.Add(objParam)

        Dim objParam2 As New OracleParameter()
        objParam2.OracleDbType = OracleDbType.Int64
        ' The Integer code is bound as Int64, the same type used for the other numeric columns.
        objParam2.Value = type
        objParam2.ParameterName = "TYPE"
        objCmd.Parameters.Add(objParam2)

        Try
            readerHistory = objCmd.ExecuteReader()
            While readerHistory.Read()
                histories.Add(CreateHistoryFromDataReader(readerHistory))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoryListByEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoryListByEvenement") & ex.Message, ex)

        Finally
            If readerHistory IsNot Nothing Then
                If Not readerHistory.IsClosed Then
                    readerHistory.Close()
                    readerHistory.Dispose()
                End If
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return histories
    End Function
#End Region

#Region "#Insert/Delete#"
    ''' <summary>
    ''' Insert a history in the data source
    ''' </summary>
    ''' <param name="newHistory">The history that needs to be inserted.</param>
    ''' <returns>The history with its new ID.</returns>
    Public Function InsertHistory(ByVal newHistory As History) As History Implements IHistoryDAL.InsertHistory
        ' True only when this call started the transaction itself. For example, with no open
        ' session transaction the insert commits at once; inside a caller's transaction it only
        ' runs, and the caller decides.
        Dim internalTransaction As Boolean
        Dim objCmd As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            internalTransaction = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            ' An anonymous PL/SQL block whose RETURNING clause writes the database-generated
            ' IDHISTORY into the output bind :IDRETURN. IDHISTORY is not in the column list, so
            ' the caller's IdHistory is never sent.
            objCmd.CommandText = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO History (IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE, COLUMNTITLE) VALUES (:IDEVENEMENT, :IDCOLUMNNAME, :COLUMNVALUE, :COLUMNTITLE) returning IDHISTORY into :IDRETURN; END; "

            ' Parameters are added in placeholder order (IDEVENEMENT, IDCOLUMNNAME, COLUMNVALUE,
            ' COLUMNTITLE, IDRETURN), because binding is positional.
            Dim objParam As New OracleParameter()
            objParam.OracleDbType = OracleDbType.Int64
            objParam.Value = newHistory.IdEvenement
            objParam.ParameterName = "IDEVENEMENT"
            objCmd.Parameters.Add(objParam)

            Dim objParam2 As New OracleParameter()
            objParam2.OracleDbType = OracleDbType.Int64
            objParam2.Value = newHistory.IdColumnName
            objParam2.ParameterName = "IDCOLUMNNAME"
            objCmd.Parameters.Add(objParam2)

            Dim objParam3 As New OracleParameter()
            objParam3.OracleDbType = OracleDbType.Varchar2
            ' Nothing is sent as an empty string, which Oracle stores as NULL. On read-back,
            ' IsDBNull then leaves the property at its default.
            If newHistory.ColumnValue Is Nothing Then
                objParam3.Value = ""
            Else
                objParam3.Value = newHistory.ColumnValue
            End If
            objParam3.ParameterName = "COLUMNVALUE"
            objCmd.Parameters.Add(objParam3)

            Dim objParam4 As New OracleParameter()
            objParam3.OracleDbType = OracleDbType.Varchar2
            If newHistory.ColumnTitle Is Nothing Then
                objParam4.Value = ""
            Else
                objParam4.Value = newHistory.ColumnTitle
            End If
            objParam4.ParameterName = "COLUMNVALUE"
            objCmd.Parameters.Add(objParam4)

            ' Added last to line up with :IDRETURN, the last placeholder in the block. Its value
            ' is read only after ExecuteNonQuery returns.
            Dim ParamSortie As New OracleParameter()
            ParamSortie.OracleDbType = OracleDbType.Int64
            ParamSortie.ParameterName = "IDRETURN"
            ParamSortie.Direction = ParameterDirection.Output
            objCmd.Parameters.Add(ParamSortie)
            objCmd.ExecuteNonQuery()

            ' Set the idHistory of the history object so to reflect the ID contained in the data source
            newHistory.IdHistory = Long.Parse(ParamSortie.Value.ToString)

            ' The method commits only a transaction it started itself; a caller's transaction
            ' stays open.
            If internalTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The method rolls back only its own transaction. A caller's transaction is left for
            ' the caller to undo, and the exception still propagates as DALException.
            If internalTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertHistory'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertHistory") & ex.Message, ex)

        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return newHistory
    End Function

    ''' <summary>
    ''' Delete a history from the data source.
    ''' </summary>
    ''' <param name="idHistory">The ID of the history to delete.</param>
    Public Sub DeleteHistory(ByVal idHistory As Long) Implements IHistoryDAL.DeleteHistory
        Dim internalTransaction As Boolean

        ' Same ownership rule as InsertHistory: the method begins a transaction only if the
        ' session has none.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            internalTransaction = True
            Session.BeginTransaction()
        End If

        Dim objCmd As OracleCommand = Nothing
        Try
            objCmd = New OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            ' An ID with no matching row deletes nothing and raises no error, because the
            ' affected-row count from ExecuteNonQuery is not checked.
            objCmd.CommandText = "DELETE HISTORY WHERE idHistory = :idHistory"

            Dim objParam As New OracleParameter()
            objParam.OracleDbType = OracleDbType.Int64
            objParam.Value = idHistory
            objParam.ParameterName = "idHistory"
            objCmd.Parameters.Add(objParam)
            objCmd.ExecuteNonQuery()

            If internalTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If internalTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteHistory'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteHistory") & ex.Message, ex)

        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "#Utilities#"
    ''' <summary>
    ''' Create a History object using the values provided in the OracleDataReader.
    ''' </summary>
    Private Function CreateHistoryFromDataReader(ByRef objReader As OracleDataReader) As History
        ' Each nullable column is copied only when non-NULL, so a NULL leaves that History
        ' property at its default value.
        Dim result As New History
        With objReader
            ' IDHISTORY is read without a null check, so a NULL in ordinal 0 would make GetInt64
            ' throw.
            result.IdHistory = .GetInt64(0)
            If Not .IsDBNull(1) Then result.IdEvenement = .GetInt64(1)
            ' The stored number is cast directly to the enum. A code with no matching enum member
            ' is still accepted and keeps its numeric value.
            If Not .IsDBNull(2) Then result.IdColumnName = CType(.GetInt64(2), History.HistoryColumnName)
            ' Both text columns pass through BaseDAL.EncodeString before they are stored on the
            ' History; the numeric columns are copied as they are.
            If Not .IsDBNull(3) Then result.ColumnValue = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then result.ColumnTitle = BaseDAL.EncodeString(.GetString(4))

        End With
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Retrieve the session's data source object as an OracleConnection object.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The cast throws InvalidCastException if the session holds a connection other than an
            ' OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property


End Class
