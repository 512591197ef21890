' Reads, inserts, updates and deletes rows of the OFFICE365KEYS table, where each row holds one
' JSON text column, and maps them to Office365Keys objects over the session's Oracle connection.
' Each command is bound to the session's current transaction before it runs, so the caller decides
' when to commit or roll back. Delete is the exception: it starts and ends its own transaction
' when the session has none. Failures are logged and rethrown as DALException with the method name
' in the message, while a fetch that finds no row returns Nothing.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleOffice365KeysDAL
    Inherits BaseDAL
    Implements IOffice365KeysDAL

    ''' <summary>
    ''' String.Format puts the method name in {0} and the inner exception's message is appended. For
    ''' example, SaveOffice365Keys yields "...execute the 'SaveOffice365Keys' command on the Oracle
    ''' data source: " followed by that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Const INSERER_SQL As String = "insert into OFFICE365KEYS (JsonValue) values (:jsonValue)"
    ''' <summary>
    ''' There is no WHERE clause, so the one JSON value is written into every row of OFFICE365KEYS.
    ''' </summary>
    Private Const UPDATE_SQL As String = "update OFFICE365KEYS set JsonValue=:jsonValue"
    Private Const FETCH_SQL As String = "select Id, jsonValue from OFFICE365KEYS"
    Private Const DELETE_SQL As String = "delete from OFFICE365KEYS where Id = :Id"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Casts the connection of the session that comes from BaseDAL. CType raises
    ''' InvalidCastException if that connection is not an OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    Public Function FetchOffice365Keys() As Office365Keys Implements IOffice365KeysDAL.FetchOffice365Keys
        Dim instance As Office365Keys = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim pCmd As OracleCommand = Nothing
        Try
            pCmd = OracleCommon.CreateOracleTextCommand(FETCH_SQL, DataSourceConnection)
            Session.BindToTransaction(pCmd)
            objReader = pCmd.ExecuteReader()

            ' Only the first row read is mapped. The query has no filter or ordering, so any
            ' further rows are ignored.
            If objReader.Read() Then
                instance = CreateInstanceFromDataReader(objReader)
            Else
                ' Thrown only to reach the handler just below, which turns "no row" into a Nothing
                ' result instead of an error.
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstanceGrpUnicite") & ex.Message, ex)
        Finally
            ' Runs on success, on error and on the early Return Nothing, so the command and reader
            ' are released on every path.
            If pCmd IsNot Nothing Then pCmd.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
        Return instance
    End Function

    Sub UpdatOffice365Keys(objKeys As Office365Keys) Implements IOffice365KeysDAL.UpdatOffice365Keys
        Dim cmd As OracleCommand = Nothing
        Try
            With objKeys
                cmd = OracleCommon.CreateOracleTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                ' The value goes into the single :jsonValue placeholder of UPDATE_SQL.
                OracleCommon.AddParamToCommand(cmd, "Jsonvalue", OracleDbType.NVarchar2, .JsonValue)
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatOffice365Keys'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatOffice365Keys") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    Sub SaveOffice365Keys(objKeys As Office365Keys) Implements IOffice365KeysDAL.SaveOffice365Keys
        Dim cmd As OracleCommand = Nothing
        Try
            With objKeys
                cmd = OracleCommon.CreateOracleTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "Jsonvalue", OracleDbType.NVarchar2, .JsonValue)
                ' Inserts a new row even if one already exists. The caller chooses between
                ' SaveOffice365Keys and UpdatOffice365Keys.
                cmd.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveOffice365Keys'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveOffice365Keys") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    Sub DeleteOffice365Keys(Id As Long) Implements IOffice365KeysDAL.DeleteOffice365Keys
        Dim cmd As OracleCommand = Nothing
        Dim blnLocalTransaction As Boolean
        ' A transaction is started only when the session has none. blnLocalTransaction records
        ' this, so only a transaction opened here is committed or rolled back, and an outer
        ' transaction is left to its owner.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnLocalTransaction = True
            Session.BeginTransaction()
        End If
        Try
            cmd = OracleCommon.CreateOracleTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, Id)
            cmd.ExecuteNonQuery()
            If (blnLocalTransaction) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (blnLocalTransaction) Then
                ' Undoes the delete before the exception leaves, but only when the transaction was
                ' opened by this method.
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteOffice365Keys'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteOffice365Keys") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Column 0 (Id) is read without a null check. When JsonValue is null, that property stays as a
    ''' new Office365Keys leaves it.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As OracleDataReader) As Office365Keys
        Dim instance As New Office365Keys()
        With objReader
            instance.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then instance.JsonValue = .GetString(1)
        End With
        Return instance
    End Function

End Class
