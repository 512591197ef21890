' Reads and writes rows of the CONFIDENTIALITY table through the session's SQL Server connection,
' and maps each row to a Confidentiality object with one shared row mapper. Every command is bound
' to the session's current transaction. The write methods open and commit their own transaction
' only when none is active, so they can also run inside a caller's unit of work. Changing a
' confidentiality's level also rewrites the level stored on the OBJET rows that reference it, in
' the same transaction. Most failures are logged and wrapped in DALException, but a missing ID
' surfaces as RecordInexistantException and the by-level lookup returns Nothing instead of
' throwing.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient

#End Region

Public Class MssqlConfidentialityDAL
    Inherits BaseDAL
    Implements IConfidentialityDAL

#Region "Constantes"

    ''' <summary>
    ''' Formatted with the method name for {0}, then the caller appends the inner exception's
    ''' message, as in String.Format(ERRORMESSAGE, "DeleteConfidentiality") &amp; Ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source : "
    ''' <summary>
    ''' The ID is concatenated at the end, so a missing ID 42 gives a message ending in "#42".
    ''' </summary>
    Private Const ERRORNORECORD As String = "Aucun enregistrement ne correspond au niveau de confidentialité ID #"
    Private Const SQLDELETE As String = "DELETE CONFIDENTIALITY WHERE IDCONFIDENTIALITY = @ID"
    Private Const SQLFETCHCONFIDENTIALITY As String = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"
    Private Const SQLINSERT As String = "INSERT INTO CONFIDENTIALITY (LLEVEL,DESCRIPTION) VALUES (@LLevel,@Description) SET @Id = SCOPE_IDENTITY()"
    Private Const SQLUPDATE As String = "UPDATE CONFIDENTIALITY SET LLEVEL = @LLevel, DESCRIPTION = @Description WHERE IDCONFIDENTIALITY = @Id"
    ''' <summary>
    ''' Column order matters because CreateConfidentialityFromDataReader reads by ordinal 0, 1 and
    ''' 2. The fetch methods append their own WHERE clause to this text.
    ''' </summary>
    Private Const SQLSELECT As String = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"
    ''' <summary>
    ''' Copies a confidentiality's level onto every OBJET row that points to that confidentiality
    ''' ID. UpdateConfidentiality runs it only when the level actually changed.
    ''' </summary>
    Private Const SQLUPDATEOBJET As String = "UPDATE OBJET SET CONFIDENTIALITYLEVEL = @LLevel WHERE IDCONFIDENTIALITY = @Idconfidentiality"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " DeleteConfidentiality "

    ''' <summary>
    ''' Deletes by ID without checking the affected row count, so an ID with no row completes
    ''' without error.
    ''' </summary>
    Public Sub DeleteConfidentiality(ByVal IDConfidentiality As Long) Implements IConfidentialityDAL.DeleteConfidentiality

        Dim blnUseTransaction As Boolean
        Dim objCmd As New SqlClient.SqlCommand

        ' blnUseTransaction is True only when this method opened the transaction. A transaction opened by a
        ' caller is left for that caller to commit or roll back.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnUseTransaction = True
            Session.BeginTransaction()
        End If

        Try
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            ' Enlists the command in the session's transaction, whether it was opened here or by a
            ' caller. SqlClient refuses to execute a command on a connection with a pending
            ' transaction unless that command carries the transaction.
            Session.BindToTransaction(objCmd)
            objCmd.CommandText = SQLDELETE

            MssqlCommun.AddParamToCommand(objCmd, "ID", SqlDbType.BigInt, IDConfidentiality)

            objCmd.ExecuteNonQuery()

            If blnUseTransaction Then
                Session.CommitTransaction()
            End If

        Catch Ex As Exception

            If blnUseTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteConfidentiality'", Ex)
            ' The original exception is kept as the inner exception, and its message is also
            ' appended to the DALException text.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteConfidentiality") & Ex.Message, Ex)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " FetchConfidentiality "

    ''' <summary>
    ''' Returns the single row for the ID. A missing row raises RecordInexistantException rather
    ''' than returning Nothing.
    ''' </summary>
    Public Function FetchConfidentiality(ByVal IDConfidentiality As Long) As Confidentiality Implements IConfidentialityDAL.FetchConfidentiality

        Dim Command As SqlClient.SqlCommand = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing

        Command = New SqlClient.SqlCommand()
        Command.CommandType = CommandType.Text
        Command.Connection = DataSourceConnection
        Session.BindToTransaction(Command)

        Command.CommandText = SQLSELECT & " WHERE IDCONFIDENTIALITY = @ID"
        MssqlCommun.AddParamToCommand(Command, "ID", SqlDbType.BigInt, IDConfidentiality)

        Try
            ' SingleRow lets the provider stop after the first row, and only that row is read.
            Reader = Command.ExecuteReader(CommandBehavior.SingleRow)
            If Reader.Read Then
                FetchConfidentiality = CreateConfidentialityFromDataReader(Reader)
            Else
                Throw New RecordInexistantException(ERRORNORECORD & IDConfidentiality)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch Ex As Exception
            m_logger.Error(String.Format(ERRORMESSAGE, "FetchConfidentiality") & Ex.Message, Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchConfidentiality") & Ex.Message, Ex)
        Finally
            If Not (Command Is Nothing) Then Command.Dispose()
            ' The reader is closed here so the shared session connection can run the next command,
            ' because an open SqlDataReader blocks other commands on its connection.
            If Not (Reader Is Nothing) Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
        End Try

    End Function

#End Region

#Region " FetchConfidentialityList "

    ''' <summary>
    ''' Returns every row in whatever order the server yields. An empty table gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Function FetchConfidentialityList() As ConfidentialityList Implements IConfidentialityDAL.FetchConfidentialityList

        Dim objConfidentialityList As New ConfidentialityList
        Dim Command As SqlClient.SqlCommand = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing

        Command = New SqlClient.SqlCommand()
        Command.CommandType = CommandType.Text
        Command.Connection = DataSourceConnection
        Session.BindToTransaction(Command)

        Command.CommandText = SQLSELECT

        Try
            Reader = Command.ExecuteReader()
            While Reader.Read
                objConfidentialityList.Add(CreateConfidentialityFromDataReader(Reader))
            End While
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConfidentialityList'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchConfidentialityList") & Ex.Message, Ex)
        Finally
            If Not (Command Is Nothing) Then Command.Dispose()
            If Not (Reader Is Nothing) Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
        End Try

        Return objConfidentialityList

    End Function

#End Region

#Region " InsertConfidentiality "

    ''' <summary>
    ''' Writes the generated ID back into the object that was passed in and returns that same
    ''' instance, not a copy.
    ''' </summary>
    Public Function InsertConfidentiality(ByVal NewConfidentiality As Confidentiality) As Confidentiality Implements IConfidentialityDAL.InsertConfidentiality

        Dim blnUseTransaction As Boolean
        Dim objCmd As New SqlClient.SqlCommand
        Dim retParam As SqlClient.SqlParameter

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnUseTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With NewConfidentiality

                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection
                Session.BindToTransaction(objCmd)
                objCmd.CommandText = SQLINSERT

                MssqlCommun.AddParamToCommand(objCmd, "LLEVEL", SqlDbType.Int, .Level)
                MssqlCommun.AddParamToCommand(objCmd, "DESCRIPTION", SqlDbType.VarChar, .Description)

                ' The output value is only available once ExecuteNonQuery has returned, so it is
                ' read after the execution.
                retParam = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                retParam.Direction = ParameterDirection.Output
                objCmd.Parameters.Add(retParam)
                objCmd.ExecuteNonQuery()
                NewConfidentiality.IDConfidentiality = CLng(retParam.Value)

            End With

            If blnUseTransaction Then
                Session.CommitTransaction()
            End If

        Catch Ex As Exception

            If blnUseTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertConfidentiality'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertConfidentiality") & Ex.Message, Ex)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

        Return NewConfidentiality

    End Function

#End Region

#Region " UpdateConfidentiality "

    Public Sub UpdateConfidentiality(ByVal objConfidentiality As Confidentiality) Implements IConfidentialityDAL.UpdateConfidentiality

        Dim objCmd As SqlClient.SqlCommand = Nothing

        ' The current row is read before any transaction is opened and outside the Try. An unknown
        ' ID therefore raises RecordInexistantException unwrapped, before anything is written.
        Dim oldConf As Confidentiality = FetchConfidentiality(objConfidentiality.IDConfidentiality)

        Dim blnUseTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnUseTransaction = True
            Session.BeginTransaction()
        End If

        Try

            objCmd = New SqlClient.SqlCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.CommandText = SQLUPDATE

            MssqlCommun.AddParamToCommand(objCmd, "LLevel", SqlDbType.Int, objConfidentiality.Level)
            MssqlCommun.AddParamToCommand(objCmd, "Description", SqlDbType.VarChar, objConfidentiality.Description)
            MssqlCommun.AddParamToCommand(objCmd, "Id", SqlDbType.BigInt, objConfidentiality.IDConfidentiality)

            objCmd.ExecuteNonQuery()

            ' For example, if the old level is 2 and the new level is 3, OBJET rows with this
            ' IDCONFIDENTIALITY get CONFIDENTIALITYLEVEL = 3. A change to the description alone
            ' leaves OBJET untouched.
            If (objConfidentiality.Level <> oldConf.Level) Then

                ' The first command is replaced by a new one, and the Finally block disposes
                ' whichever command objCmd holds at the end.
                objCmd.Dispose()
                objCmd = New SqlClient.SqlCommand()
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection
                Session.BindToTransaction(objCmd)
                objCmd.CommandText = SQLUPDATEOBJET

                MssqlCommun.AddParamToCommand(objCmd, "LLevel", SqlDbType.Int, objConfidentiality.Level)
                MssqlCommun.AddParamToCommand(objCmd, "Idconfidentiality", SqlDbType.BigInt, objConfidentiality.IDConfidentiality)

                objCmd.ExecuteNonQuery()
            End If

            ' A single commit covers both statements. When this method owns the transaction, a
            ' failure in the OBJET update also rolls back the CONFIDENTIALITY update.
            If blnUseTransaction Then
                Session.CommitTransaction()
            End If

        Catch Ex As Exception

            If blnUseTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateConfidentiality", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateConfidentiality") & Ex.Message, Ex)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

    End Sub

#End Region

#Region " CreateConfidentialityFromDataReader "

    ''' <summary>
    ''' Reads the columns in SQLSELECT order, and the ID must be a non-null bigint for GetInt64.
    ''' LLEVEL is read as a decimal and passed through Convert.ToInt32, which rounds half to even
    ''' (2.5 becomes 2) and throws OverflowException beyond the Int32 range. A NULL level or
    ''' description leaves that property at its default.
    ''' </summary>
    Private Function CreateConfidentialityFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As Confidentiality

        Dim CurrentConfidentiality As New Confidentiality

        With objReader

            CurrentConfidentiality.IDConfidentiality = .GetInt64(0)

            If Not .IsDBNull(1) Then
                CurrentConfidentiality.Level = Convert.ToInt32(.GetDecimal(1))
            End If

            If Not .IsDBNull(2) Then
                CurrentConfidentiality.Description = EncodeString(.GetString(2))
            End If

        End With

        Return CurrentConfidentiality

    End Function

#End Region

#Region " DataSourceConnection "

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' Throws InvalidCastException if the session holds a connection that is not a
            ' SqlConnection.
            Return DirectCast(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region " FetchConfidentialityReader "

    ''' <summary>
    ''' Returns an open reader over all rows without closing it or disposing the command. The caller
    ''' owns the reader and must close it to free the session connection.
    ''' </summary>
    Public Function FetchConfidentialityReader() As IDataReader Implements IConfidentialityDAL.FetchConfidentialityReader

        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand()

        Command.CommandType = CommandType.Text
        Command.Connection = DataSourceConnection
        Session.BindToTransaction(Command)

        Command.CommandText = SQLSELECT

        Return Command.ExecuteReader()

    End Function

#End Region

#Region " FetchConfidentialityByLevel "

    ''' <summary>
    ''' Returns Nothing both when no row has the level and when the query fails, which is only
    ''' logged, so callers cannot tell the two cases apart. With no ORDER BY, if several rows share
    ''' the level, the server decides which one comes back.
    ''' </summary>
    Public Function FetchConfidentialityByLevel(ByVal level As Integer) As Confidentiality Implements IConfidentialityDAL.FetchConfidentialityByLevel

        Dim Command As SqlClient.SqlCommand = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing

        Command = New SqlClient.SqlCommand()
        Command.CommandType = CommandType.Text
        Command.Connection = DataSourceConnection
        Session.BindToTransaction(Command)

        Command.CommandText = SQLSELECT & " WHERE LLEVEL = @LLevel"
        MssqlCommun.AddParamToCommand(Command, "LLevel", SqlDbType.Int, level)

        Try
            Reader = Command.ExecuteReader(CommandBehavior.SingleRow)
            If Reader.Read Then
                FetchConfidentialityByLevel = CreateConfidentialityFromDataReader(Reader)
            Else
                FetchConfidentialityByLevel = Nothing
            End If
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConfidentialityByLevel'", Ex)
            FetchConfidentialityByLevel = Nothing
        Finally
            If Not (Command Is Nothing) Then Command.Dispose()
            If Not (Reader Is Nothing) Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
        End Try

    End Function

#End Region

End Class
