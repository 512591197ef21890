' Maps the AURORA_ALROTO_STRUCTURE table to AuroraAlroToStructure objects for the
' IAuroraAlroToStructureDAL contract. It offers three fetches, an insert, an update and a delete.
' Each public method builds a text command on the Session's connection and binds its values
' through OracleCommon. The fetches pass every row they read to
' CreateAuroraAlroToStructureFromDataReader, which depends on the column order the SELECT
' statements share. Every method except the full-list fetch attaches its command to the Session's
' transaction, and only the delete opens and ends a transaction of its own when none is active.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports Oracle.DataAccess.Client

''' <summary>
''' Reads and writes AURORA_ALROTO_STRUCTURE rows through the connection and transaction of the
''' inherited Session. Every failure except a missing record in the single-row fetch is logged
''' and rethrown as a DALException whose message ends with the original exception text.
''' </summary>
Public Class OracleAuroraAlroToStructureDAL
    Inherits BaseDAL
    Implements IAuroraAlroToStructureDAL

#Region "Private Constants"

    ''' <summary>
    ''' Format template: {0} receives the method name, and each caller appends the caught
    ''' exception's Message after the trailing space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' CreateAuroraAlroToStructureFromDataReader reads these columns by position, so their order
    ''' must not change.
    ''' </summary>
    Private Const SQLFETCHSAURORASYGEDSTRUCTURE As String = "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE"

#End Region

#Region "Private Fields"

    ''' <summary>
    ''' Shared, so one logger serves every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the Session holds a connection that is not an
    ''' OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns every row of the table in whatever order the database yields, since the query has no
    ''' ORDER BY; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Function FetchAuroraAlroToStructureList() As SortableBindingList(Of AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructureList
        Dim objResults As New SortableBindingList(Of AuroraAlroToStructure)
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSAURORASYGEDSTRUCTURE, DataSourceConnection)


            objReader = objCommand.ExecuteReader()

            ' If any row fails to map, the exception leaves before the Return, so the caller never
            ' receives a partial list.
            While objReader.Read()
                objResults.Add(CreateAuroraAlroToStructureFromDataReader(objReader))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToStructureList'", ex)
            ' Any failure, including one from the row mapper, reaches the caller as a DALException
            ' with the original exception as InnerException.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructureList") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            ' The Nothing check covers a failure raised before ExecuteReader returned a reader.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objResults
    End Function

    ''' <summary>
    ''' Looks up one row by IDSTRUCTURE. When several rows match, only the first is read. When none
    ''' match, a RecordInexistantException is thrown, so the initial New AuroraAlroToStructure is
    ''' never returned as an empty default.
    ''' </summary>
    Public Function FetchAuroraAlroToStructure(ByVal Id As Long) As AuroraAlroToStructure Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructure
        Dim appResults As New AuroraAlroToStructure
        Dim sqlText As String = "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE WHERE IDSTRUCTURE = :Id"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)

            Session.BindToTransaction(objCommand)
            ' The name "Id" matches the :Id placeholder, and Int64 matches the Long key.
            OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, Id)

            objReader = objCommand.ExecuteReader()

            If objReader.Read() Then
                appResults = CreateAuroraAlroToStructureFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If


        Catch ex As RecordInexistantException
            ' A missing record leaves unlogged and unwrapped, so callers can tell "not found" from
            ' a data-source error by the exception type.
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToStructure'", ex)
            ' A DALException raised inside the Try is logged and passed on unchanged, not wrapped
            ' a second time.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return appResults
    End Function

    ''' <summary>
    ''' Uses the same mapping as the full list, filtered on IDLIEN; an idLien with no rows returns
    ''' an empty list rather than throwing.
    ''' </summary>
    Public Function FetchAuroraAlroToStructureListByLien(ByVal idLien As Long) As SortableBindingList(Of AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructureListByLien
        Dim objResults As New SortableBindingList(Of AuroraAlroToStructure)
        Dim sqlText As String = "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE WHERE IDLIEN = :Id"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)

            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, idLien)

            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                objResults.Add(CreateAuroraAlroToStructureFromDataReader(objReader))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToStructureListByLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructureListByLien") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objResults
    End Function

    ''' <summary>
    ''' Inserts without IDSTRUCTURE, so obj.Id is not written and the new row's key is not read back
    ''' into obj. A Nothing obj throws NullReferenceException at the first member read and reaches
    ''' the caller as a DALException.
    ''' </summary>
    Public Sub SaveAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.SaveAuroraAlroToStructure
        Dim objCommand As OracleCommand = Nothing

        Try
            With obj
                objCommand = OracleCommon.CreateOracleTextCommand("INSERT INTO AURORA_ALROTO_STRUCTURE (NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN) VALUES (:NOLIEN, :NIVEAU, :TEXTEFIXE, :VARIABLE, :IDLIEN)", DataSourceConnection)
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "NOLIEN", OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(objCommand, "NIVEAU", OracleDbType.Int32, .Niveau)
                OracleCommon.AddParamToCommand(objCommand, "TEXTEFIXE", OracleDbType.Varchar2, .TexteFixe)
                OracleCommon.AddParamToCommand(objCommand, "VARIABLE", OracleDbType.Varchar2, .Variable)
                OracleCommon.AddParamToCommand(objCommand, "IDLIEN", OracleDbType.Int64, .IdLien)


                objCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites all five data columns of the row whose IDSTRUCTURE equals obj.Id. An Id that
    ''' matches no row updates nothing and raises no error, because the affected-row count from
    ''' ExecuteNonQuery is not checked.
    ''' </summary>
    Public Sub UpdateAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.UpdateAuroraAlroToStructure
        Dim objCommand As OracleCommand = Nothing

        Try
            With obj


                objCommand = OracleCommon.CreateOracleTextCommand("UPDATE AURORA_ALROTO_STRUCTURE SET NOLIEN=:NOLIEN, NIVEAU=:NIVEAU, TEXTEFIXE=:TEXTEFIXE, VARIABLE=:VARIABLE, IDLIEN=:IDLIEN WHERE IDSTRUCTURE = :ID", DataSourceConnection)
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "NOLIEN", OracleDbType.Varchar2, .NoLien)
                OracleCommon.AddParamToCommand(objCommand, "NIVEAU", OracleDbType.Int32, .Niveau)
                OracleCommon.AddParamToCommand(objCommand, "TEXTEFIXE", OracleDbType.Varchar2, .TexteFixe)
                OracleCommon.AddParamToCommand(objCommand, "VARIABLE", OracleDbType.Varchar2, .Variable)
                OracleCommon.AddParamToCommand(objCommand, "IDLIEN", OracleDbType.Int64, .IdLien)
                ' ID is added last to follow the placeholder order in the statement. Unless
                ' OracleCommon turns on binding by name, ODP.NET binds by position, so reordering
                ' these calls would put values into the wrong columns.
                OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, .Id)

                objCommand.ExecuteNonQuery()

            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one row by IDSTRUCTURE. It runs inside the caller's transaction when one is open,
    ''' and otherwise inside a transaction it opens, commits or rolls back itself.
    ''' </summary>
    Public Sub DeleteAuroraAlroToStructure(ByVal Id As Long) Implements IAuroraAlroToStructureDAL.DeleteAuroraAlroToStructure
        Dim sqlCommand As String = "DELETE FROM AURORA_ALROTO_STRUCTURE WHERE IDSTRUCTURE = :ID"
        Dim objCommand As OracleCommand = Nothing
        ' Records whether this call owns the transaction, so the commit and rollback below only
        ' touch a transaction opened here and leave the caller's own transaction to the caller.
        Dim blnBeganTransaction As Boolean

        ' For example, called with no transaction, the flag becomes True and the delete commits on
        ' success or rolls back on failure; called inside an open transaction, the flag stays
        ' False. BeginTransaction sits outside the Try, so a failure to start the transaction
        ' reaches the caller unwrapped and unlogged.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnBeganTransaction = True
            Session.BeginTransaction()
        End If

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlCommand, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, Id)

            objCommand.ExecuteNonQuery()

            If blnBeganTransaction Then
                Session.CommitTransaction()
            End If


        Catch ex As Exception
            If blnBeganTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds one object from the current reader row by column position. IDSTRUCTURE must be
    ''' non-null because GetInt64(0) has no null check; any other NULL column leaves that property
    ''' at the default a new AuroraAlroToStructure gives it.
    ''' </summary>
    Private Function CreateAuroraAlroToStructureFromDataReader(ByRef objReader As OracleDataReader) As AuroraAlroToStructure
        Dim objAppMetaData As New AuroraAlroToStructure
        With objReader
            objAppMetaData.Id = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objAppMetaData.NoLien = .GetDecimal(1)
            End If


            If Not .IsDBNull(2) Then
                ' Convert.ToInt32 rounds a fractional NIVEAU to the nearest even integer (2.5
                ' becomes 2, 3.5 becomes 4). A value outside the Int32 range throws
                ' OverflowException, which the calling fetch wraps in a DALException.
                objAppMetaData.Niveau = Convert.ToInt32(.GetDecimal(2))
            End If

            If Not .IsDBNull(3) Then
                ' Both text columns pass through EncodeString before they are stored on the
                ' object.
                objAppMetaData.TexteFixe = EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objAppMetaData.Variable = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objAppMetaData.IdLien = .GetInt64(5)
            End If
        End With

        Return objAppMetaData
    End Function

#End Region

End Class
