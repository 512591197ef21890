' Stores per-user preference values in USER_PREFERENCES, where each row is keyed by user id, an
' integer group and an integer key, with an optional text value. Add, update and delete begin
' their own transaction only when the inherited Session has none open. In that case they commit on
' success and roll back on failure. Inside a caller's transaction, they join it and leave the
' commit or rollback to its owner. The three readers filter by user, by user and group, or by
' user, group and key, and share CreateUserPreferenceObjectFromDataReader, which maps columns by
' name.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.EntityLayer

Public Class MssqlUserPreferenceDAL
    Inherits BaseDAL
    Implements IUserPreferenceDAL

#Region "   Declarations"

    ''' <summary>
    ''' Template for DALException messages: {0} takes the operation name, and the inner exception's
    ''' message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String =
        "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Removes a single row identified by its Id; an unknown Id deletes nothing and raises no error
    ''' here.
    ''' </summary>
    Private Const SQL_DELETE As String = "DELETE FROM USER_PREFERENCES WHERE Id = @Id"
    Private Const SQL_INSERT As String =
        "INSERT INTO USER_PREFERENCES (USERID, GROUPE, CLE, VALEUR) VALUES (@userid, @groupe, @cle, @valeur) SET  @Id = SCOPE_IDENTITY()"

    ''' <summary>
    ''' Overwrites all four data columns of the row with the given Id. The affected-row count is not
    ''' checked, so an Id with no row passes silently.
    ''' </summary>
    Private Const SQL_UPDATE As String =
        "UPDATE USER_PREFERENCES SET USERID = @userid, GROUPE = @groupe, CLE = @cle, VALEUR = @valeur WHERE Id = @id "

    Private Const SQL_SELECT As String = "SELECT ID, USERID, GROUPE, CLE, VALEUR FROM USER_PREFERENCES"



#End Region

#Region "   Private Members"

    ''' <summary>
    ''' Logger.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()


    Private ReadOnly Property DataSourceConnection As SqlConnection
        Get
            Return Me.Session.Connection
        End Get
    End Property

#End Region

#Region "   Public Functions"


    Public Function AddUserPreference(ByVal userParameter As UserPreference) As UserPreference Implements IUserPreferenceDAL.AddUserPreference
        Dim command As SqlCommand = Nothing
        ' True only when this call opened the transaction and is therefore responsible for ending
        ' it.
        Dim mustCommitTransaction As Boolean

        ' Starts a local transaction only if none is active. When a caller's transaction is
        ' already open, this insert commits or rolls back together with that transaction.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            With userParameter
                command = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)

                MssqlCommun.AddParamToCommand(command, "userid", SqlDbType.BigInt, .UserID)
                MssqlCommun.AddParamToCommand(command, "groupe", SqlDbType.Int, .Group)
                MssqlCommun.AddParamToCommand(command, "cle", SqlDbType.Int, .Key)
                ' Both Nothing and an empty string are written as NULL, so an empty Value cannot
                ' be told apart from a missing one in the table.
                If (String.IsNullOrEmpty(.Value)) Then
                    MssqlCommun.AddParamToCommand(command, "valeur", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "valeur", SqlDbType.VarChar, .Value)
                End If
                'Id
                Dim prmTmp = New SqlParameter("@Id", SqlDbType.BigInt)
                ' The output direction is what lets the SET @Id at the end of SQL_INSERT return
                ' the new identity to this code.
                prmTmp.Direction = ParameterDirection.Output
                command.Parameters.Add(prmTmp)

                command.ExecuteNonQuery()

                ' The generated key is written onto the caller's object, which is also the return
                ' value. After the call, userParameter.ID holds the new Id.
                .ID = CType(prmTmp.Value, Int64)
            End With

            ' Reached only after the insert and the Id read-back succeeded.
            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this call began. A caller's transaction is left open
            ' for its owner, although the exception still propagates as a DALException.
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction AddUserParameter'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddUserParameter") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

        Return userParameter
    End Function


    Public Sub UpdateUserPreference(ByVal userParameter As UserPreference) Implements IUserPreferenceDAL.UpdateUserPreference
        Dim command As SqlCommand = Nothing
        Dim mustCommitTransaction As Boolean

        ' Same ownership rule as AddUserPreference: this call begins, commits and rolls back a
        ' transaction only when none was running.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            With userParameter
                command = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)

                ' ID must come from an earlier add or read, because it selects the row to be
                ' overwritten.
                MssqlCommun.AddParamToCommand(command, "id", SqlDbType.BigInt, .ID)
                MssqlCommun.AddParamToCommand(command, "userid", SqlDbType.BigInt, .UserID)
                MssqlCommun.AddParamToCommand(command, "groupe", SqlDbType.Int, .Group)
                MssqlCommun.AddParamToCommand(command, "cle", SqlDbType.Int, .Key)
                ' As on insert, an empty or missing value is stored as NULL.
                If (String.IsNullOrEmpty(.Value)) Then
                    MssqlCommun.AddParamToCommand(command, "valeur", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "valeur", SqlDbType.VarChar, .Value)
                End If


                command.ExecuteNonQuery()
            End With

            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction UpdateUserParameter'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateUserParameter") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    Public Sub DeleteUserPreference(ByVal id As Long) Implements IUserPreferenceDAL.DeleteUserPreference
        Dim command As SqlCommand = Nothing
        Dim mustCommitTransaction As Boolean

        ' Same transaction ownership rule as the add and update methods.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            mustCommitTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try

            command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
            Me.Session.BindToTransaction(command)
            MssqlCommun.AddParamToCommand(command, "Id", SqlDbType.BigInt, id)
            command.ExecuteNonQuery()

            If mustCommitTransaction Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If mustCommitTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUserParameter'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUserParameter") & ex.Message, ex)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The readers never begin a transaction; they only join one that is already active on the
    ''' session.
    ''' </summary>
    Public Function GetAllByUser(ByVal userID As Long) As List(Of UserPreference) Implements IUserPreferenceDAL.GetAllByUser
        Dim result As New List(Of UserPreference)
        Dim command As SqlCommand = Nothing
        Dim datareader As SqlDataReader = Nothing
        Dim sql As String

        sql = "SELECT ID, USERID, GROUPE, CLE, VALEUR FROM USER_PREFERENCES WHERE USER_PREFERENCES.USERID = @userid"

        ' The command is built outside the Try, so errors while preparing it are not wrapped in
        ' DALException.
        command = MssqlCommun.CreateMssqlTextCommand(sql, Me.DataSourceConnection)
        Me.Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "userid", SqlDbType.BigInt, userID)

        Try
            datareader = command.ExecuteReader

            ' The list is empty when the user has no stored preferences.
            While datareader.Read

                result.Add(CreateUserPreferenceObjectFromDataReader(datareader))

            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllByUser") & ex.Message, ex)
        Finally
            If (Not datareader Is Nothing AndAlso Not datareader.IsClosed) Then
                datareader.Close()
            End If
            If (Not command Is Nothing) Then
                command.Dispose()
            End If
        End Try

        Return result
    End Function

    Public Function GetAllByUserAndGroup(ByVal userID As Long, ByVal group As Integer) As List(Of UserPreference) Implements IUserPreferenceDAL.GetAllByUserAndGroup
        Dim result As New List(Of UserPreference)
        Dim command As SqlCommand = Nothing
        Dim datareader As SqlDataReader = Nothing
        Dim sql As String

        ' Narrows the user's preferences to one group; matching on both columns means the same
        ' group number under another user is not returned.
        sql = "SELECT ID, USERID, GROUPE, CLE, VALEUR FROM USER_PREFERENCES WHERE USER_PREFERENCES.USERID = @userid AND USER_PREFERENCES.GROUPE = @group"

        command = MssqlCommun.CreateMssqlTextCommand(sql, Me.DataSourceConnection)
        Me.Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "userid", SqlDbType.BigInt, userID)
        MssqlCommun.AddParamToCommand(command, "group", SqlDbType.Int, group)

        Try
            datareader = command.ExecuteReader

            While datareader.Read

                result.Add(CreateUserPreferenceObjectFromDataReader(datareader))

            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByUserAndGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetByUserAndGroup") & ex.Message, ex)
        Finally
            If (Not datareader Is Nothing AndAlso Not datareader.IsClosed) Then
                datareader.Close()
            End If
            If (Not command Is Nothing) Then
                command.Dispose()
            End If
        End Try

        Return result
    End Function

    Public Function GetByUserGroupAndKey(ByVal userID As Long, ByVal group As Integer, ByVal key As Integer) As UserPreference Implements IUserPreferenceDAL.GetByUserGroupAndKey
        Dim result As UserPreference = Nothing
        Dim command As SqlCommand = Nothing
        Dim datareader As SqlDataReader = Nothing
        Dim sql As String

        ' User, group and key together are expected to identify a single preference.
        sql = "SELECT ID, USERID, GROUPE, CLE, VALEUR FROM USER_PREFERENCES WHERE USER_PREFERENCES.USERID = @userid AND USER_PREFERENCES.GROUPE = @group AND USER_PREFERENCES.CLE = @key"

        command = MssqlCommun.CreateMssqlTextCommand(sql, Me.DataSourceConnection)
        Me.Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "userid", SqlDbType.BigInt, userID)
        MssqlCommun.AddParamToCommand(command, "group", SqlDbType.Int, group)
        MssqlCommun.AddParamToCommand(command, "key", SqlDbType.Int, key)
        Try
            datareader = command.ExecuteReader

            ' Only the first row is read. Any further rows with the same user, group and key are
            ' ignored, and with no row the result stays Nothing.
            If datareader.Read Then
                result = CreateUserPreferenceObjectFromDataReader(datareader)
            End If


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByUserGroupAndKey'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetByUserGroupAndKey") & ex.Message, ex)
        Finally
            If (Not datareader Is Nothing AndAlso Not datareader.IsClosed) Then
                datareader.Close()
            End If
            If (Not command Is Nothing) Then
                command.Dispose()
            End If
        End Try

        Return result
    End Function

#End Region

#Region "   Private functions"

    ''' <summary>
    ''' Looks up columns by name with GetOrdinal, so the mapping does not depend on column order as
    ''' long as all five names are selected. ID is required; a NULL in any other column leaves the
    ''' matching property as the new object has it.
    ''' </summary>
    Private Function CreateUserPreferenceObjectFromDataReader(ByRef objReader As SqlDataReader) As UserPreference
        Dim result As New UserPreference

        With objReader

            result.ID = .GetInt64(.GetOrdinal("ID"))

            If Not .IsDBNull(.GetOrdinal("USERID")) Then result.UserID = .GetInt64(.GetOrdinal("USERID"))
            If Not .IsDBNull(.GetOrdinal("GROUPE")) Then result.Group = .GetInt32(.GetOrdinal("GROUPE"))
            If Not .IsDBNull(.GetOrdinal("CLE")) Then result.Key = .GetInt32(.GetOrdinal("CLE"))
            ' The VALEUR text passes through BaseDAL.EncodeString before it is assigned to Value.
            If Not .IsDBNull(.GetOrdinal("VALEUR")) Then result.Value = BaseDAL.EncodeString(.GetString(.GetOrdinal("VALEUR")))

        End With

        Return result
    End Function


#End Region


End Class
