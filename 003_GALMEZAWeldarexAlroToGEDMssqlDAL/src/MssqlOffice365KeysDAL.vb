' Reads and writes the JSON value kept in the OFFICE365KEYS table through the DAL session
' inherited from BaseDAL. Each public method builds a text command on the session's SqlConnection,
' binds it to the session's transaction before running it, and disposes it in a Finally block.
' Failures are logged and rethrown as DALException, except a fetch that finds no row, which
' returns Nothing. Only the delete method starts and ends a transaction of its own, and only when
' the session has none open.
Imports System.Data.SqlTypes
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class MssqlOffice365KeysDAL
    Inherits BaseDAL
    Implements IOffice365KeysDAL

#Region "Constants"
    ''' <summary>
    ''' Formatted with the method name and then followed by the caught exception's message; for
    ''' FetchOffice365Keys this gives "...execute the 'FetchOffice365Keys' command on the Mssql data
    ''' source: " plus that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const INSERER_SQL As String = "insert into OFFICE365KEYS (JsonValue) values (@jsonValue)"
    ''' <summary>
    ''' Has no WHERE clause, so one call overwrites JsonValue in every row of the table.
    ''' </summary>
    Private Const UPDATE_SQL As String = "update OFFICE365KEYS set JsonValue=@jsonValue"
    ''' <summary>
    ''' Also unfiltered; FetchOffice365Keys maps only the first row this returns.
    ''' </summary>
    Private Const FETCH_SQL As String = "select Id, jsonValue from OFFICE365KEYS"
    Private Const DELETE_SQL As String = "delete from OFFICE365KEYS where Id = @Id"
#End Region
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Gets the <c>SqlConnection</c> object associated with the Mssql DAL session.
    ''' </summary>
    ''' <value>An <c>SqlConnection</c> object.</value>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection that is not a
            ' SqlConnection.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#Region "IOffice365KeysDAO"
    Public Function FetchOffice365Keys() As Office365Keys Implements IOffice365KeysDAL.FetchOffice365Keys
        Dim AModel As Office365Keys = Nothing
        Dim ReadType As SqlDataReader = Nothing
        Dim cmdType As SqlCommand = Nothing
        Try
            cmdType = MssqlCommun.CreateMssqlTextCommand(FETCH_SQL, DataSourceConnection)
            ' Every method here binds its command before executing it, so the command joins
            ' whatever transaction the session currently holds.
            Session.BindToTransaction(cmdType)

            ReadType = cmdType.ExecuteReader()
            ' Only the first row is mapped; on an empty table a RecordInexistantException is
            ' thrown and caught just below so that the method returns Nothing.
            If ReadType.Read() Then
                AModel = CreateOffice365KeysFromDataReader(ReadType)
            Else
                'No valid records.
                Throw New Commun.DAL.RecordInexistantException("No record")
            End If

        Catch ex As Commun.DAL.RecordInexistantException
            ' Finally still runs before this Nothing reaches the caller, so the command and reader
            ' are released on this path too.
            Return Nothing
        Catch ex As Commun.DAL.DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchOffice365Keys'", ex)
            ' A bare Throw keeps the original stack, and an exception that is already a
            ' DALException is not wrapped a second time.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchOffice365Keys'", ex)
            ' Any other failure, including an InvalidCastException from the mapper, is wrapped
            ' with the formatted message and kept as the inner exception.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchOffice365Keys") + ex.Message, ex)
        Finally
            If (Not (cmdType) Is Nothing) Then
                cmdType.Dispose()
            End If
            If (Not (ReadType) Is Nothing) Then
                If (Not ReadType.IsClosed) Then
                    ReadType.Close()
                End If
            End If
        End Try
        Return AModel
    End Function


    ''' <summary>
    ''' Replaces the JSON in all rows; on an empty table no row changes and no error is raised, so a
    ''' first value must be written with SaveOffice365Keys.
    ''' </summary>
    Public Sub UpdatOffice365Keys(ByVal objKeys As Office365Keys) Implements IOffice365KeysDAL.UpdatOffice365Keys
        Dim UpdateCommand As SqlCommand = Nothing
        Try
            With objKeys
                UpdateCommand = MssqlCommun.CreateMssqlTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(UpdateCommand)
                MssqlCommun.AddParamToCommand(UpdateCommand, "Jsonvalue", SqlDbType.VarChar, .JsonValue)
                UpdateCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatOffice365Keys'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdatOffice365Keys") + ex.Message, ex)
        Finally
            If (Not (UpdateCommand) Is Nothing) Then
                UpdateCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new row and does not read the generated Id back into objKeys.
    ''' </summary>
    Public Sub SaveOffice365Keys(ByVal objKeys As Office365Keys) Implements IOffice365KeysDAL.SaveOffice365Keys
        Dim insertCommand As SqlCommand = Nothing
        Try
            With objKeys
                insertCommand = MssqlCommun.CreateMssqlTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(insertCommand)
                MssqlCommun.AddParamToCommand(insertCommand, "Jsonvalue", SqlDbType.VarChar, .JsonValue)
                insertCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveOffice365Keys'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveOffice365Keys") + ex.Message, ex)
        Finally
            If (Not (insertCommand) Is Nothing) Then
                insertCommand.Dispose()
            End If
        End Try
    End Sub

    Public Sub DeleteOffice365Keys(ByVal Id As Long) Implements IOffice365KeysDAL.DeleteOffice365Keys
        Dim deleteCommand As SqlCommand = Nothing
        Dim ownTransaction As Boolean
        ' ownTransaction records whether this call began the transaction, so only a transaction
        ' begun here is committed or rolled back; inside a caller's transaction the commit is left
        ' to the caller.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            ownTransaction = True
            Session.BeginTransaction()
        End If
        Try
            deleteCommand = MssqlCommun.CreateMssqlTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(deleteCommand)
            MssqlCommun.AddParamToCommand(deleteCommand, "Id", SqlDbType.BigInt, Id)
            deleteCommand.ExecuteNonQuery()
            If ownTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (ownTransaction) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteOffice365Keys'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteOffice365Keys") + ex.Message, ex)
        Finally
            If (Not (deleteCommand) Is Nothing) Then
                deleteCommand.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Column 0 is read with GetInt64, so it must come back as a 64-bit integer; a NULL JsonValue
    ''' leaves the property at its default.
    ''' </summary>
    Private Function CreateOffice365KeysFromDataReader(ByRef objReader As SqlDataReader) As Office365Keys
        Dim instance As New Office365Keys
        With objReader
            instance.ID = .GetInt64(0)
            If Not (.IsDBNull(1)) Then instance.JsonValue = .GetString(1)
        End With
        Return instance
    End Function
#End Region
End Class
