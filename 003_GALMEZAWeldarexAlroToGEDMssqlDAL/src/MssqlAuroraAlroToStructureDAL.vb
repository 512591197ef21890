' Reads and writes rows of the AURORA_ALROTO_STRUCTURE table on SQL Server through the connection
' and transaction held by the inherited session. Each method follows the same pattern: it builds a
' text command, binds it to the session's transaction, adds typed parameters, executes it and
' disposes of what it opened in a Finally block. Failures are logged through the shared logger and
' rethrown as DALException, with the failing method's name in the message. All three reads share
' one column order, which the private mapper depends on. Only the delete opens and ends a
' transaction itself, and only when the session has none.
Option Explicit On
Option Infer On

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Data access for AURORA_ALROTO_STRUCTURE, the template rows that map a link number and level
''' to fixed text and a variable.
''' </summary>
Public Class MssqlAuroraAlroToStructureDAL
    Inherits BaseDAL
    Implements IAuroraAlroToStructureDAL

#Region "Private members"

    ''' <summary>
    ''' Format template: {0} receives the method name, and the caught exception's message is
    ''' appended after the trailing space, e.g. "...execute the 'SaveAuroraAlroToStructure' command
    ''' on the Mssql data source: " followed by the SQL error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
    "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' The query has no WHERE or ORDER BY, so it returns the whole table in whatever order the
    ''' server gives.
    ''' </summary>
    Private Const SQLFETCHSAURORASYGEDSTRUCTURE = _
        "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE"

    ''' <summary>
    ''' Shared, so one logger serves every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Every command here runs on this connection, so the session must hold a SqlConnection or the
    ''' cast throws; because the property is read inside each Try, that error also surfaces as a
    ''' DALException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Public interface"

    ''' <summary>
    ''' An empty table gives an empty list rather than Nothing; if any row fails to read, the partly
    ''' filled list is discarded and a DALException is thrown instead.
    ''' </summary>
    Public Function FetchAuroraAlroToStructureList() As SortableBindingList(Of AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructureList

        Dim auroraAlroToStructureList As New SortableBindingList(Of AuroraAlroToStructure)
        Dim databaseReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try

            command = CreateMssqlTextCommand(SQLFETCHSAURORASYGEDSTRUCTURE, DataSourceConnection)
            ' Every method attaches its command to the session's transaction before executing it,
            ' so reads and writes take part in whatever transaction the caller has open.
            MyBase.Session.BindToTransaction(command)

            databaseReader = command.ExecuteReader()

            While (databaseReader.Read())
                auroraAlroToStructureList.Add(CreateAuroraAlroToStructureFromDataReader(databaseReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToStructureList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructureList") & ex.Message, ex)
        Finally

            ' Runs on success and failure alike; the reader is closed only if ExecuteReader got
            ' far enough to create it and it is still open.
            If (Not command Is Nothing) Then command.Dispose()
            If (Not databaseReader Is Nothing) AndAlso (Not databaseReader.IsClosed) Then databaseReader.Close()
        End Try

        Return auroraAlroToStructureList
    End Function


    ''' <summary>
    ''' Returns the row whose IDSTRUCTURE matches Id. A missing row raises
    ''' RecordInexistantException, which reaches the caller unlogged and unwrapped; DALException is
    ''' logged and rethrown as is; any other error is wrapped in a DALException.
    ''' </summary>
    Public Function FetchAuroraAlroToStructure(ByVal Id As Long) As AuroraAlroToStructure Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructure

        ' This default object is never returned unfilled: the method either replaces it with the
        ' read row or throws.
        Dim auroraAlroToStructureBase As New AuroraAlroToStructure
        Const SQLFETCH As String = "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE WHERE IDSTRUCTURE = @Id"
        Dim databaseReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try

            command = CreateMssqlTextCommand(SQLFETCH, DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            AddParamToCommand(command, "Id", SqlDbType.BigInt, Id)

            databaseReader = command.ExecuteReader()

            If (databaseReader.Read()) Then
                auroraAlroToStructureBase = CreateAuroraAlroToStructureFromDataReader(databaseReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If

        Catch ex As RecordInexistantException
            ' The missing-row exception is rethrown untouched so callers can tell it apart from a
            ' data-source failure; this Catch must stay ahead of the general one, or the missing
            ' row would be wrapped as a DALException.
            Throw

        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToStructure'", ex)
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructure") & ex.Message, ex)

        Finally

            If (Not command Is Nothing) Then command.Dispose()
            If (Not databaseReader Is Nothing) AndAlso (Not databaseReader.IsClosed) Then databaseReader.Close()

        End Try

        Return auroraAlroToStructureBase
    End Function

    ''' <summary>
    ''' Filters on IDLIEN. No matching row gives an empty list and no exception, unlike the
    ''' single-row fetch.
    ''' </summary>
    Public Function FetchAuroraAlroToStructureListByLien(ByVal idLien As Long) As SortableBindingList(Of AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.FetchAuroraAlroToStructureListByLien

        Dim auroraAlroToStructureList As New SortableBindingList(Of AuroraAlroToStructure)
        Const sqlFetchbyLien As String = "SELECT IDSTRUCTURE, NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN FROM AURORA_ALROTO_STRUCTURE WHERE IDLIEN = @Id"
        Dim databaseReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(sqlFetchbyLien, DataSourceConnection)
            MyBase.Session.BindToTransaction(command)
            AddParamToCommand(command, "Id", SqlDbType.BigInt, idLien)

            databaseReader = command.ExecuteReader()
            While (databaseReader.Read())
                auroraAlroToStructureList.Add(CreateAuroraAlroToStructureFromDataReader(databaseReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToStructureListByLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToStructureListByLien") & ex.Message, ex)
        Finally

            If (Not command Is Nothing) Then command.Dispose()
            If (Not databaseReader Is Nothing) AndAlso (Not databaseReader.IsClosed) Then databaseReader.Close()
        End Try

        Return auroraAlroToStructureList
    End Function

    ''' <summary>
    ''' Inserts a new row. IDSTRUCTURE is left out of the column list, so obj.Id is not written and
    ''' is not updated with a new key. No commit happens here; the row belongs to the session's
    ''' transaction.
    ''' </summary>
    Public Sub SaveAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.SaveAuroraAlroToStructure

        Dim command As SqlCommand = Nothing

        Try

            With obj
                command = CreateMssqlTextCommand("INSERT INTO AURORA_ALROTO_STRUCTURE (NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN) VALUES (@NOLIEN, @NIVEAU, @TEXTEFIXE, @VARIABLE, @IDLIEN)", DataSourceConnection)
                MyBase.Session.BindToTransaction(command)


                AddParamToCommand(command, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                AddParamToCommand(command, "NIVEAU", SqlDbType.Int, .Niveau)
                AddParamToCommand(command, "TEXTEFIXE", SqlDbType.NVarChar, .TexteFixe)
                AddParamToCommand(command, "VARIABLE", SqlDbType.NVarChar, .Variable)
                AddParamToCommand(command, "IDLIEN", SqlDbType.BigInt, .IdLien)

                command.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites all five data columns of the row whose IDSTRUCTURE equals obj.Id. The
    ''' affected-row count from ExecuteNonQuery is ignored, so an Id that matches nothing passes
    ''' silently.
    ''' </summary>
    Public Sub UpdateAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure) Implements IAuroraAlroToStructureDAL.UpdateAuroraAlroToStructure

        Dim command As SqlCommand = Nothing

        Try
            With obj

                command = CreateMssqlTextCommand("UPDATE AURORA_ALROTO_STRUCTURE SET NOLIEN=@NOLIEN, NIVEAU=@NIVEAU, TEXTEFIXE=@TEXTEFIXE, VARIABLE=@VARIABLE, IDLIEN=@IDLIEN WHERE IDSTRUCTURE = @ID", DataSourceConnection)
                MyBase.Session.BindToTransaction(command)

                AddParamToCommand(command, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                AddParamToCommand(command, "NIVEAU", SqlDbType.Int, .Niveau)
                AddParamToCommand(command, "TEXTEFIXE", SqlDbType.NVarChar, .TexteFixe)
                AddParamToCommand(command, "VARIABLE", SqlDbType.NVarChar, .Variable)
                AddParamToCommand(command, "IDLIEN", SqlDbType.BigInt, .IdLien)
                AddParamToCommand(command, "ID", SqlDbType.BigInt, .Id)

                command.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The only method in this class that manages a transaction. With none open it wraps the delete
    ''' in its own; inside a caller's transaction it leaves commit and rollback to the caller.
    ''' </summary>
    Public Sub DeleteAuroraAlroToStructure(ByVal Id As Long) Implements IAuroraAlroToStructureDAL.DeleteAuroraAlroToStructure

        Const SQLDELETE As String = "DELETE FROM AURORA_ALROTO_STRUCTURE WHERE IDSTRUCTURE = @ID"
        Dim command As SqlCommand = Nothing
        ' True only when this call started the transaction, so it commits or rolls back its own
        ' transaction and never the caller's.
        Dim auto As Boolean

        ' The transaction is begun outside the Try, so a failure to begin it reaches the caller
        ' without being logged or wrapped in a DALException.
        If (MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            auto = True
            MyBase.Session.BeginTransaction()
        End If

        Try

            command = CreateMssqlTextCommand(SQLDELETE, DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            AddParamToCommand(command, "ID", SqlDbType.BigInt, Id)

            command.ExecuteNonQuery()

            If (auto = True) Then MyBase.Session.CommitTransaction()

        Catch ex As Exception
            ' The rollback comes before logging and wrapping, so a delete that fails leaves
            ' nothing pending in a transaction this method opened.
            If (auto = True) Then MyBase.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToStructure'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToStructure") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub

#End Region

#Region "Private interface"

    ''' <summary>
    ''' Reads columns by position, in the SELECT order shared by all three queries (IDSTRUCTURE,
    ''' NOLIEN, NIVEAU, TEXTEFIXE, VARIABLE, IDLIEN); reordering any SELECT without updating these
    ''' ordinals breaks the mapping.
    ''' </summary>
    Private Function CreateAuroraAlroToStructureFromDataReader(ByRef objReader As SqlDataReader) As AuroraAlroToStructure

        Dim auroraAlroToStructure As New AuroraAlroToStructure()

        With objReader

            ' IDSTRUCTURE is read with no null check, so a NULL here throws and the caller turns
            ' it into a DALException.
            auroraAlroToStructure.Id = .GetInt64(0)

            If (Not .IsDBNull(1)) Then
                ' NOLIEN is read as a decimal and turned into text, e.g. a stored 1234 becomes
                ' "1234"; a NULL leaves the property at its default.
                auroraAlroToStructure.NoLien = CStr(.GetDecimal(1))
            End If

            If (Not .IsDBNull(2)) Then
                ' CInt rounds the decimal to the nearest whole number and sends halves to the even
                ' one: 2.5 gives 2 and 3.5 gives 4. A value outside the Int32 range throws
                ' OverflowException, which the caller wraps.
                auroraAlroToStructure.Niveau = CInt(.GetDecimal(2))
            End If

            If (Not .IsDBNull(3)) Then
                ' Both text columns pass through BaseDAL.EncodeString before they are stored on
                ' the object.
                auroraAlroToStructure.TexteFixe = BaseDAL.EncodeString(.GetString(3))
            End If

            If (Not .IsDBNull(4)) Then
                auroraAlroToStructure.Variable = BaseDAL.EncodeString(.GetString(4))
            End If

            If (Not .IsDBNull(5)) Then
                auroraAlroToStructure.IdLien = .GetInt64(5)
            End If

        End With

        Return auroraAlroToStructure

    End Function

#End Region

End Class
