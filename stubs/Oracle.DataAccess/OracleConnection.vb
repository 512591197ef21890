' Stand-in for ODP.NET (Oracle.DataAccess.dll) on MySqlConnector/MariaDB: OracleConnection and
' OracleTransaction. The connection string ("Data Source=host;Port=...;User Id=...;Password=...;
' Database=...") is handed to MySqlConnector; after every open the
' session gets sql_mode=ORACLE and the database's collation. Commands run in the connection's open
' transaction whether or not they were given it, as on Oracle.

Imports MySqlConnector

Namespace Client

    Public NotInheritable Class OracleConnection
        Inherits DbConnection

        Private m_connectionString As String = String.Empty
        Private ReadOnly m_inner As New MySqlConnection()
        Private m_transaction As OracleTransaction

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Friend ReadOnly Property Inner As MySqlConnection
            Get
                Return m_inner
            End Get
        End Property

        ''' <summary>The transaction in progress on this connection, or Nothing.</summary>
        Friend Property CurrentTransaction As OracleTransaction
            Get
                Return m_transaction
            End Get
            Set(ByVal value As OracleTransaction)
                m_transaction = value
            End Set
        End Property

        Public Overrides Property ConnectionString As String
            Get
                Return m_connectionString
            End Get
            Set(ByVal value As String)
                m_connectionString = If(value, String.Empty)
                m_inner.ConnectionString = ToMySqlConnectionString(m_connectionString)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return m_inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return m_inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' Reports the MariaDB server's version string, not an Oracle release.
                Return m_inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return m_inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            m_inner.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode = 'ORACLE'; SET SESSION collation_connection = @@collation_database", m_inner)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Overrides Sub Close()
            m_transaction = Nothing
            m_inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            m_inner.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Dim inner As MySqlTransaction
            ' With no level given, the transaction uses the server session's default level and
            ' reports Unspecified. ODP.NET starts at ReadCommitted and reports that level.
            If isolationLevel = IsolationLevel.Unspecified Then
                inner = m_inner.BeginTransaction()
            Else
                inner = m_inner.BeginTransaction(isolationLevel)
            End If
            m_transaction = New OracleTransaction(Me, inner, isolationLevel)
            Return m_transaction
        End Function

        Public Shadows Function BeginTransaction() As OracleTransaction
            Return DirectCast(BeginDbTransaction(IsolationLevel.Unspecified), OracleTransaction)
        End Function

        Public Shadows Function CreateCommand() As OracleCommand
            Return New OracleCommand() With {.Connection = Me}
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                m_transaction = Nothing
                m_inner.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Keeps the keys of the given string that MySqlConnector knows (Data Source, Port, User Id,
        ''' Password, Database, timeouts...) and drops ODP.NET-only ones. Commands need not
        ''' carry the transaction (IgnoreCommandTransaction), as with ODP.NET.
        ''' </summary>
        Private Shared Function ToMySqlConnectionString(ByVal oracleString As String) As String
            Dim source As New DbConnectionStringBuilder()
            source.ConnectionString = oracleString
            Dim target As New MySqlConnectionStringBuilder()
            For Each key As String In source.Keys
                Try
                    ' Data Source reaches MySqlConnector as the server host name, where ODP.NET
                    ' reads it as a TNS alias or connect descriptor.
                    target(key) = source(key)
                Catch ex As ArgumentException
                    ' An ODP.NET-only setting (Statement Cache Size, Validate Connection...).
                End Try
            Next
            target.IgnoreCommandTransaction = True
            ' Sessions that the product opens and never disposes would keep their pooled connections
            ' until collected; each open takes a fresh connection instead.
            target.Pooling = False
            Return target.ConnectionString
        End Function

    End Class

    Public NotInheritable Class OracleTransaction
        Inherits DbTransaction

        Private ReadOnly m_connection As OracleConnection
        Private ReadOnly m_inner As MySqlTransaction
        Private ReadOnly m_isolationLevel As IsolationLevel

        Friend Sub New(ByVal connection As OracleConnection, ByVal inner As MySqlTransaction, ByVal isolationLevel As IsolationLevel)
            m_connection = connection
            m_inner = inner
            m_isolationLevel = isolationLevel
        End Sub

        Friend ReadOnly Property Inner As MySqlTransaction
            Get
                Return m_inner
            End Get
        End Property

        Public Shadows ReadOnly Property Connection As OracleConnection
            Get
                Return m_connection
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return m_connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return m_isolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            m_inner.Commit()
            Release()
        End Sub

        ''' <summary>
        ''' There are no savepoint members here, while ODP.NET also has Save(name) and
        ''' Rollback(name).
        ''' </summary>
        Public Overrides Sub Rollback()
            m_inner.Rollback()
            Release()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                m_inner.Dispose()
                Release()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Sub Release()
            If m_connection.CurrentTransaction Is Me Then
                m_connection.CurrentTransaction = Nothing
            End If
        End Sub

    End Class

End Namespace
