Namespace DAL
    ''' <summary>
    ''' One open connection to the database, handed out by the session factory of the back-end
    ''' (one session per web request or per thread), and the transaction running on it.
    ''' </summary>
    Public Class DALSession
        Implements IDisposable

        ''' <summary>
        ''' The two states callers test before they begin, commit or roll back a transaction.
        ''' </summary>
        Public Enum TransactionStates
            ''' <summary>
            ''' A transaction is in progress.
            ''' </summary>
            InTransaction = 0
            ''' <summary>
            ''' No transaction is in progress; a caller that needs one begins it.
            ''' </summary>
            NoTransaction = 1
        End Enum

#Region "Champs"
        Private m_connection As IDbConnection
        Private m_transaction As IDbTransaction = Nothing
        ''' <summary>
        ''' Number of BeginTransaction calls not yet matched by a commit. Only the call that
        ''' started the transaction (depth 1) commits it.
        ''' </summary>
        Private m_transactionDepth As Integer = 0
        ''' <summary>
        ''' Number of DALFactory.OpenSession calls not yet matched by a Dispose.
        ''' </summary>
        Private m_openCount As Integer = 0
#End Region

#Region "Constructeurs"
        Public Sub New(ByVal connection As IDbConnection)
            m_connection = connection
        End Sub
#End Region

#Region "Proprietes"
        ''' <summary>
        ''' The session's connection. A session closed by Dispose opens it again here, since the
        ''' factories hand the same session to every later caller on the request or thread.
        ''' </summary>
        Public ReadOnly Property Connection() As IDbConnection
            Get
                If m_connection.State = ConnectionState.Closed Then
                    m_connection.Open()
                End If
                Return m_connection
            End Get
        End Property

        Public ReadOnly Property TransactionState() As TransactionStates
            Get
                If m_transaction Is Nothing Then
                    Return TransactionStates.NoTransaction
                Else
                    Return TransactionStates.InTransaction
                End If
            End Get
        End Property
#End Region

#Region "Méthodes"
        ''' <summary>
        ''' Starts a transaction. While one is in progress the call only counts one more level:
        ''' the matching CommitTransaction then leaves the transaction to the caller that started it.
        ''' </summary>
        Public Sub BeginTransaction()
            If m_transaction Is Nothing Then
                m_transaction = Me.Connection.BeginTransaction()
                m_transactionDepth = 1
            Else
                m_transactionDepth += 1
            End If
        End Sub

        ''' <summary>
        ''' Commits when the call matches the BeginTransaction that started the transaction; an
        ''' inner level only ends its own level. Without a transaction it does nothing.
        ''' </summary>
        Public Sub CommitTransaction()
            If m_transaction Is Nothing Then
                Return
            End If
            m_transactionDepth -= 1
            If m_transactionDepth <= 0 Then
                Try
                    m_transaction.Commit()
                Finally
                    EndTransaction()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Rolls back the whole transaction, whatever level calls it; later commits of outer
        ''' levels then find no transaction. Without a transaction it does nothing.
        ''' </summary>
        Public Sub RollbackTransaction()
            If m_transaction Is Nothing Then
                Return
            End If
            Try
                m_transaction.Rollback()
            Finally
                EndTransaction()
            End Try
        End Sub

        ''' <summary>
        ''' Bind the command to the Session's transaction: the current one, or Nothing when none
        ''' is in progress.
        ''' </summary>
        Public Sub BindToTransaction(ByVal command As IDbCommand)
            command.Transaction = m_transaction
        End Sub

        Private Sub EndTransaction()
            m_transaction.Dispose()
            m_transaction = Nothing
            m_transactionDepth = 0
        End Sub

        ''' <summary>
        ''' Counts one more holder of the session (DALFactory.OpenSession).
        ''' </summary>
        Friend Sub AddHolder()
            m_openCount += 1
        End Sub

        ''' <summary>
        ''' Releases one holder. The connection is closed once no holder is left and no transaction
        ''' is in progress, so a caller disposing the shared session does not cut off an outer user.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_openCount > 0 Then
                m_openCount -= 1
            End If
            If m_openCount = 0 AndAlso m_transaction Is Nothing Then
                Dispose(True)
            End If
        End Sub

        ''' <summary>
        ''' Closes the session now (the factories' CloseSession): a transaction in progress is
        ''' rolled back and the connection is closed. The connection object is kept, so a later
        ''' use of the session opens it again.
        ''' </summary>
        Public Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Try
                    RollbackTransaction()
                Finally
                    m_openCount = 0
                    If m_connection.State <> ConnectionState.Closed Then
                        m_connection.Close()
                    End If
                End Try
            End If
        End Sub
#End Region

    End Class
End Namespace
