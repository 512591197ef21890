' Stores login timestamps in User_LogTimeMFA, one row per user ID, GUID string and time. The
' insert and the delete open their own session transaction only when none is active, and they
' commit or roll back only what they opened. The two reads simply bind to the current session
' transaction. Rows are mapped by one helper that accepts NULL in every column except ID.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data.SqlClient

Public Class MssqlUserLogTimeMFADAL
    Inherits MssqlObjetDAL
    Implements IUserLogTimeMFADAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The list read uses this text as it is, and the single-row read repeats the same columns with
    ''' a WHERE clause. The mapping helper depends on this column order.
    ''' </summary>
    Private Const SQLFETCHUSERLOGTIMEMFA As String = "SELECT ID, IDUSAGER, LOGINTIMEMFA, USERGUID FROM User_LogTimeMFA"
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region " IUserLogTimeMFADAL "

    ''' <summary>
    ''' Each call adds a new row. Nothing here checks for an existing row with the same user and
    ''' GUID, so repeated calls add further rows unless the table rejects them.
    ''' </summary>
    Public Sub SaveUserLogTimeMFA(userId As Long, userGUID As String, dateLogIn As Date) Implements IUserLogTimeMFADAL.SaveUserLogTimeMFA
        Dim transactionStartedHere As Boolean
        Dim command As New SqlCommand()

        ' A transaction is opened only when none is active. The flag limits commit and rollback to
        ' a transaction this method started.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection
            Me.Session.BindToTransaction(command)

            command.CommandText = "INSERT INTO User_LogTimeMFA (IDUSAGER, LOGINTIMEMFA, USERGUID) VALUES (@IDUSAGER, @LOGINTIMEMFA, @USERGUID)"

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, userId)
            AddParamToCommand(command, "LOGINTIMEMFA", SqlDbType.DateTime, dateLogIn)
            AddParamToCommand(command, "USERGUID", SqlDbType.VarChar, userGUID)
            command.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' A caller's transaction is not rolled back here. The caller receives the DALException
            ' and finishes its own transaction.
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.[Error]("Erreur à l'exécution de la fonction 'SaveUserLogTimeMFA'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserLogTimeMFA") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every row matching both the user ID and the GUID. When nothing matches, no row is
    ''' removed and no error is raised.
    ''' </summary>
    Public Sub DeleteUserLogTimeMFA(userId As Long, userGUID As String) Implements IUserLogTimeMFADAL.DeleteUserLogTimeMFA
        Dim transactionStartedHere As Boolean
        Dim command As New SqlCommand()

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection
            Me.Session.BindToTransaction(command)

            command.CommandText = "DELETE FROM User_LogTimeMFA WHERE IDUSAGER = @IDUSAGER AND USERGUID = @USERGUID"

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, userId)
            AddParamToCommand(command, "USERGUID", SqlDbType.VarChar, userGUID)
            command.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The rollback follows the same ownership rule as in SaveUserLogTimeMFA.
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteUserLogTimeMFA'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUserLogTimeMFA") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole table, with no filter and no ORDER BY, one UserLogTimeMFA per row. An empty
    ''' table gives an empty list. The command is configured before the Try, so failures there are
    ''' not wrapped.
    ''' </summary>
    Public Function GetUserLogTimeMFAList() As UserLogTimeMFAList Implements IUserLogTimeMFADAL.GetUserLogTimeMFAList
        Dim list As New UserLogTimeMFAList()
        Dim command As New SqlCommand()
        Dim dr As SqlDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        Session.BindToTransaction(command)

        command.CommandText = SQLFETCHUSERLOGTIMEMFA

        Try
            dr = command.ExecuteReader()

            While dr.Read()
                list.Add(CreateObjetUserLogTimeMFAFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetUserLogTimeMFAList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeMFAList") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' A null or empty GUID returns Nothing without touching the database. Otherwise, Nothing means
    ''' that no row matched the user ID and GUID.
    ''' </summary>
    Public Function GetUserLogTimeMFA(userId As Long, userGUID As String) As UserLogTimeMFA Implements IUserLogTimeMFADAL.GetUserLogTimeMFA
        Dim returnObject As UserLogTimeMFA = Nothing
        Dim command As New SqlCommand()
        Dim dr As SqlDataReader = Nothing

        If String.IsNullOrEmpty(userGUID) = False Then
            command.CommandType = CommandType.Text
            command.Connection = DataSourceConnection
            Session.BindToTransaction(command)

            command.CommandText = "SELECT ID, IDUSAGER, LOGINTIMEMFA, USERGUID FROM User_LogTimeMFA WHERE IDUSAGER = @userID AND USERGUID = @guid"
            AddParamToCommand(command, "userID", SqlDbType.NVarChar, userId)
            AddParamToCommand(command, "guid", SqlDbType.NVarChar, userGUID)

            Try
                dr = command.ExecuteReader()

                ' When several rows match, each one overwrites the previous result, so the last
                ' row read is the one returned.
                While dr.Read()
                    returnObject = Me.CreateObjetUserLogTimeMFAFromDataReader(dr)
                End While
            Catch ex As Exception
                m_logger.[Error]("Erreur à l'exécution de la fonction 'GetUserLogTimeMFA'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeMFA") & ex.Message, ex)
            Finally
                If command IsNot Nothing Then
                    command.Dispose()
                End If

                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                End If
            End Try
        End If

        Return returnObject
    End Function

#End Region

#Region " Méthodes privées "

    ''' <summary>
    ''' ID is read unconditionally. UserID, LogInTime and UserGUID are set only when their column is
    ''' not NULL, and otherwise keep the defaults of a new UserLogTimeMFA. The GUID passes through
    ''' EncodeString before it is stored.
    ''' </summary>
    Private Function CreateObjetUserLogTimeMFAFromDataReader(ByRef objReader As SqlDataReader) As UserLogTimeMFA
        Dim returnedObject As New UserLogTimeMFA()

        With objReader
            returnedObject.ID = .GetInt64(0)
            If .IsDBNull(1) = False Then
                returnedObject.UserID = .GetInt64(1)
            End If

            If .IsDBNull(2) = False Then
                returnedObject.LogInTime = .GetDateTime(2)
            End If

            If .IsDBNull(3) = False Then
                returnedObject.UserGUID = EncodeString(.GetString(3))
            End If
        End With

        Return returnedObject
    End Function

#End Region

#Region " Propriétés privées "

    ''' <summary>
    ''' Casts the session's connection. Every command in this class runs on it.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

End Class
