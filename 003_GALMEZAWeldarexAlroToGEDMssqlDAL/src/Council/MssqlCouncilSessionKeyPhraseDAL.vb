' Reads and writes key phrase rows in the SQL Server table CSP_KEYPHRASE over the session's shared
' connection. Every method builds a command with MssqlCommun, binds it to the session transaction,
' adds typed parameters, runs it, and disposes it in Finally. Delete and Save open a transaction
' only when the session has none, and they commit or roll back only that one, so a caller's open
' transaction stays under the caller's control. Reads map each row through
' CreateCouncilSessionKeyPhraseFromDataReader. Failures are logged and rethrown as DALException,
' except that a missing row in Get surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Namespace Council
Public Class MssqlCouncilSessionKeyPhraseDAL
    Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
    Implements ICouncilSessionKeyPhraseDAL

#Region "Members"

    ''' <summary>
    ''' Formatted with the command name in {0}, and the inner exception message is appended after
    ''' the colon. For example, "Delete" gives "...execute the 'Delete' command on the Mssql data
    ''' source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_KEYPHRASE WHERE Id = @Id"
    Private Const SQL_INSERT As String = "INSERT INTO CSP_KEYPHRASE (IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE, TITLE, TEXTPHRASE) VALUES (@idconvention, @creele, @creepar, @modifiele, @modifiepar, @type, @title, @textphrase) SET  @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' CREELE and CREEPAR are left out, so an update keeps the row's creation audit values.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_KEYPHRASE SET IDCONVENTION = @idconvention, MODIFIELE = @modifiele, MODIFIEPAR = @modifiepar, TYPE = @type, TITLE = @title, TEXTPHRASE = @textphrase WHERE Id = @id "
    ''' <summary>
    ''' Has no WHERE clause, and callers append their own. Each appended clause must start with a
    ''' space because the text ends right after the table name.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT ID, IDCONVENTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE, TITLE, TEXTPHRASE FROM CSP_KEYPHRASE"

    ''' <summary>
    ''' Shared by all instances of this class.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

#End Region

#Region "Constructors"

#End Region

#Region "Properties"

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' DirectCast throws InvalidCastException if the session holds a connection that is not
            ' a SqlConnection. Every command in this class is created on this connection.
            Return DirectCast(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region "Methods"

    Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionKeyPhraseDAL.Delete

        Dim localTransaction As Boolean
        Dim sc As SqlClient.SqlCommand = Nothing

        ' localTransaction records that this call owns the transaction. Only an owned transaction
        ' is committed or rolled back below.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then

            localTransaction = True
            Session.BeginTransaction()

        End If

        Try

            sc = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
            ' Binding puts the delete inside the session's current transaction, whether this call
            ' opened it or a caller did.
            Session.BindToTransaction(sc)
            MssqlCommun.AddParamToCommand(sc, "Id", SqlDbType.BigInt, id)
            sc.ExecuteNonQuery()

            ' The result is always True; any failure reaches the Catch and throws instead of
            ' returning False.
            If localTransaction Then Session.CommitTransaction()
            Return True

        Catch ex As Exception

            ' The rollback comes before the rethrow, so a failed delete leaves no open transaction
            ' owned by this call.
            If localTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)

        Finally

            If Not sc Is Nothing Then sc.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads one key phrase by Id. If no row matches, it throws RecordInexistantException instead
    ''' of returning an empty object.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase Implements ICouncilSessionKeyPhraseDAL.Get

        Dim KeyPhrase As New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase
        Dim sqlSelect As String = SQL_SELECT & " WHERE Id = @id"
        Dim sqlReader As SqlClient.SqlDataReader = Nothing
        Dim sc As SqlClient.SqlCommand = Nothing

        Try

            sc = MssqlCommun.CreateMssqlTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(sc)
            MssqlCommun.AddParamToCommand(sc, "id", SqlDbType.BigInt, id)
            sqlReader = sc.ExecuteReader()
            ' Only the first returned row is mapped.
            If sqlReader.Read() Then
                KeyPhrase = CreateCouncilSessionKeyPhraseFromDataReader(sqlReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to KeyPhrase ID #" & id)
            End If


        Catch ex As RecordInexistantException

            ' This handler comes before the general Exception handler, so the missing-record
            ' exception reaches the caller unlogged and unwrapped.
            Throw

        Catch ex As DALException

            ' An existing DALException is logged and rethrown as is, so it is not wrapped a second
            ' time.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

        Finally

            If Not sc Is Nothing Then sc.Dispose()
            ' The reader is closed here if still open. A SqlConnection without MARS allows only
            ' one open reader, and the next command on this shared connection needs it free.
            If sqlReader IsNot Nothing AndAlso sqlReader.IsClosed = False Then sqlReader.Close()

        End Try

        Return KeyPhrase

    End Function

    ''' <summary>
    ''' Delegates to Get(id), and loadAllChild does not change the result.
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase Implements ICouncilSessionKeyPhraseDAL.Get

        Return [Get](id)

    End Function

    ''' <summary>
    ''' Same rows as GetAll(Nothing, Nothing, idConvention), filtered by convention only.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) Implements ICouncilSessionKeyPhraseDAL.GetAll

        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    ''' Same result as the single-argument GetAll, whatever loadAllChild is.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) Implements ICouncilSessionKeyPhraseDAL.GetAll

        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    ''' Passes Nothing for both search strings, so only idConvention affects the rows returned.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) Implements ICouncilSessionKeyPhraseDAL.GetAll

        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    ''' Returns every row of the given convention. The search strings do not enter the SQL.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) Implements ICouncilSessionKeyPhraseDAL.GetAll

        Dim collKeyPhrase As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase)
        Dim sqlReader As SqlClient.SqlDataReader = Nothing
        Dim sc As SqlClient.SqlCommand = Nothing
        Dim strWhereClause As New System.Text.StringBuilder

        Try
            sc = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(sc)
            ' The final text is "SELECT ... FROM CSP_KEYPHRASE where CSP_KEYPHRASE.idconvention =
            ' @idconvention ". Rows saved with ConventionId 0 hold NULL, so they never match,
            ' because NULL = value is not true in SQL.
            strWhereClause.Append(" where CSP_KEYPHRASE.idconvention = @idconvention ")
            MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, idConvention)
            If strWhereClause.Length > 0 Then
                sc.CommandText &= strWhereClause.ToString()
            End If
            sqlReader = sc.ExecuteReader()
            ' With no rows, the loop is skipped and an empty list is returned, never Nothing.
            If sqlReader.HasRows Then
                While sqlReader.Read()
                    collKeyPhrase.Add(CreateCouncilSessionKeyPhraseFromDataReader(sqlReader))
                End While
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If Not sc Is Nothing Then sc.Dispose()
            If sqlReader IsNot Nothing AndAlso sqlReader.IsClosed = False Then sqlReader.Close()
        End Try

        Return collKeyPhrase

    End Function

    Public Function GetByType(ByVal type As KeyPhraseTypeEnum, ByVal idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) Implements ICouncilSessionKeyPhraseDAL.GetByType

        Dim collKeyPhrase As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase)
        Dim sqlReader As SqlClient.SqlDataReader = Nothing
        Dim sc As SqlClient.SqlCommand = Nothing
        Dim strWhereClause As New System.Text.StringBuilder

        Try
            sc = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(sc)
            ' Matches the requested type and also type 0. For example, type 2 with convention 5
            ' returns rows of convention 5 whose TYPE is 0 or 2.
            strWhereClause.Append(" where CSP_KEYPHRASE.idconvention = @idconvention and type in(0, @type)")
            MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, idConvention)
            ' The enum is sent as its integer value.
            MssqlCommun.AddParamToCommand(sc, "type", SqlDbType.Int, type)

            If strWhereClause.Length > 0 Then
                sc.CommandText &= strWhereClause.ToString()
            End If
            sqlReader = sc.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()
                    collKeyPhrase.Add(CreateCouncilSessionKeyPhraseFromDataReader(sqlReader))
                End While
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetByType") & ex.Message, ex)
        Finally
            If Not sc Is Nothing Then sc.Dispose()
            If sqlReader IsNot Nothing AndAlso sqlReader.IsClosed = False Then sqlReader.Close()
        End Try

        Return collKeyPhrase

    End Function

    ''' <summary>
    ''' An Id of 0 selects an insert, and any other Id selects an update of that row. The same
    ''' entity instance is returned, with its Id filled in after an insert.
    ''' </summary>
    Public Function Save(ByVal entity As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase Implements ICouncilSessionKeyPhraseDAL.Save

        Dim localTransaction As Boolean
        Dim sc As SqlClient.SqlCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            localTransaction = True
            Session.BeginTransaction()
        End If

        Try

            With entity

                If .Id = 0 Then
                    sc = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(sc)
                    MssqlCommun.AddParamToCommand(sc, "Title", SqlDbType.VarChar, .Title)

                    ' A ConventionId of 0 is stored as NULL. When that row is read back, the
                    ' mapper skips ConventionId, and such rows are excluded by GetAll and
                    ' GetByType.
                    If .ConventionId = 0 Then
                        MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, .ConventionId)
                    End If

                    MssqlCommun.AddParamToCommand(sc, "type", SqlDbType.Int, .Type)
                    MssqlCommun.AddParamToCommand(sc, "textphrase", SqlDbType.VarChar, .TextPhrase)
                    ' Called before the audit parameters are added, so the four parameters below
                    ' take the values it leaves on the entity.
                    .ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(sc, "Creele", SqlDbType.DateTime, .CreerLe)
                    MssqlCommun.AddParamToCommand(sc, "CreePar", SqlDbType.VarChar, .CreerPar)

                    MssqlCommun.AddParamToCommand(sc, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(sc, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                    ' Output parameter that receives SCOPE_IDENTITY() from the insert batch. Its
                    ' name must match @Id in SQL_INSERT.
                    Dim SqlParam As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                    SqlParam.Direction = ParameterDirection.Output
                    sc.Parameters.Add(SqlParam)

                    sc.ExecuteNonQuery()
                    ' If no identity came back, the value is DBNull and ToString gives an empty
                    ' string. Long.Parse then throws, the Catch rolls back an owned transaction,
                    ' and the error is rethrown as DALException.
                    .Id = Long.Parse(SqlParam.Value.ToString)
                Else
                    sc = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(sc)

                    MssqlCommun.AddParamToCommand(sc, "title", SqlDbType.VarChar, .Title)

                    If .ConventionId = 0 Then
                        MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(sc, "idconvention", SqlDbType.BigInt, .ConventionId)
                    End If

                    MssqlCommun.AddParamToCommand(sc, "type", SqlDbType.Int, .Type)
                    MssqlCommun.AddParamToCommand(sc, "textphrase", SqlDbType.VarChar, .TextPhrase)

                    MssqlCommun.AddParamToCommand(sc, "id", SqlDbType.BigInt, .Id)
                    ' Only the modification audit values are refreshed and sent, matching
                    ' SQL_UPDATE, which leaves the creation columns untouched.
                    .ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(sc, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(sc, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    sc.ExecuteNonQuery()
                End If

            End With

            ' Reached only when the insert or update did not throw. A transaction opened by a
            ' caller is left for the caller to commit.
            If localTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            If localTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)

        Finally

            If Not sc Is Nothing Then sc.Dispose()

        End Try

        Return entity

    End Function

    ''' <summary>
    ''' Maps the current reader row by column name, using GetOrdinal for each column. A NULL column
    ''' skips its assignment, so the property keeps the value it had after construction.
    ''' </summary>
    Private Function CreateCouncilSessionKeyPhraseFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As CouncilSession_KeyPhrase

        Dim Keyphrase As New CouncilSession_KeyPhrase

        With objReader

            ' Id has no NULL check and is read with GetInt64, so the column must come back as a
            ' bigint.
            Keyphrase.Id = .GetInt64(.GetOrdinal("Id"))

            If Not .IsDBNull(.GetOrdinal("IdConvention")) Then
                Keyphrase.ConventionId = .GetInt64(.GetOrdinal("IdConvention"))
            End If
            If Not .IsDBNull(.GetOrdinal("Creele")) Then
                Keyphrase.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
            End If
            If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                ' Text columns go through BaseDAL.EncodeString before they are assigned.
                Keyphrase.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
            End If
            If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                Keyphrase.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
            End If
            If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                Keyphrase.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
            End If

            If Not .IsDBNull(.GetOrdinal("Type")) Then
                ' TYPE is read with GetDecimal, which performs no conversion, so the column must
                ' come back as a decimal type. For example, 2.0 becomes CInt 2, which is cast to
                ' KeyPhraseTypeEnum value 2.
                Keyphrase.Type = CType(CInt(.GetDecimal(.GetOrdinal("Type"))), KeyPhraseTypeEnum)
            End If

            If Not .IsDBNull(.GetOrdinal("Title")) Then
                Keyphrase.Title = BaseDAL.EncodeString(.GetString(.GetOrdinal("Title")))
            End If

            If Not .IsDBNull(.GetOrdinal("TextPhrase")) Then
                Keyphrase.TextPhrase = BaseDAL.EncodeString(.GetString(.GetOrdinal("TextPhrase")))
            End If


        End With

        Return Keyphrase

    End Function

#End Region

End Class
End Namespace
