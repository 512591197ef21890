' Opens and hands out one Oracle-backed DALSession per web request or per logical call context, so
' every DAL call made in that scope shares the same connection. CreateSession reuses the session
' already stored for the current scope, or opens a new connection, runs the session set-up block
' on it and stores the wrapped session. CloseSession disposes the session and clears the slot.
' ConnectionString must be assigned before the first CreateSession, because the constructor only
' prepares the set-up SQL.
Imports System.Runtime.Remoting.Messaging
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Configuration
Imports System.Web

Namespace DAL
    Public Class OracleDALSessionFactory
        Implements IDALSessionFactory

#Region "Constantes"

        Const DAL_SESSION_KEY As String = "__ALROTO_DAL_SESSION__"
        ''' <summary>
        ''' PL/SQL block run once on each new connection: {0} receives the SchemaName app setting so
        ''' unqualified table names resolve in that schema, and {1} receives the ValidationKey app
        ''' setting used to enable the role.
        ''' </summary>
        Const INIT_CONNECTION_CMD As String = " BEGIN    execute immediate 'ALTER SESSION SET CURRENT_SCHEMA = {0}';    execute immediate 'SET ROLE PG_GED_USAGER IDENTIFIED BY {1}'; END;"

#End Region

#Region "Attributes"
        Dim m_connectionString As String
        Dim m_initConnectionSql As String
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Properties"
        ''' <summary>
        ''' Storage slot for the current session: HttpContext.Items lives for one web request, and
        ''' outside a web request CallContext keeps it for the current logical call, so separate
        ''' requests do not see each other's session.
        ''' </summary>
        Private Overloads Property ThreadSession() As DALSession
            Get
                If HttpContext.Current Is Nothing Then
                    Return CType(CallContext.GetData(DAL_SESSION_KEY), DALSession)
                Else
                    Return CType(HttpContext.Current.Items(DAL_SESSION_KEY), DALSession)
                End If
            End Get

            Set(ByVal value As DALSession)
                If HttpContext.Current Is Nothing Then
                    CallContext.SetData(DAL_SESSION_KEY, value)
                Else
                    HttpContext.Current.Items(DAL_SESSION_KEY) = value
                End If
            End Set
        End Property


#End Region


#Region "Constructeur"

        Public Sub New()

            Dim SchemaName As String
            Dim ValidationKey As String

            SchemaName = ConfigurationManager.AppSettings("SchemaName")
            ValidationKey = ConfigurationManager.AppSettings("ValidationKey")

            ' Built once per factory instance; a missing app setting is formatted as an empty
            ' string.
            m_initConnectionSql = String.Format(INIT_CONNECTION_CMD, SchemaName, ValidationKey)

        End Sub

#End Region

#Region "Methodes"

        Function CreateSession() As DALSession Implements IDALSessionFactory.CreateSession

            ' Repeated calls in the same scope return the stored session, so callers share one
            ' connection and its transaction state.
            If Me.ThreadSession IsNot Nothing Then
                Return Me.ThreadSession
            End If

            Dim Connection As OracleConnection = Nothing
            Dim Command As OracleCommand = Nothing

            Try
                Connection = New OracleConnection(Me.ConnectionString)
                Connection.Open()

                Command = New OracleCommand(Me.m_initConnectionSql, Connection)
                Command.ExecuteNonQuery()
                Dim ssn As New DALSession(Connection)

                Me.ThreadSession = ssn
                Return ssn

            Catch ex As Exception
                ' Only the connection is released here; on success it is owned by the DALSession
                ' and released through CloseSession.
                If Not Connection Is Nothing Then
                    Connection.Close()
                    Connection.Dispose()
                End If

                m_logger.Fatal("Erreur à l'exécution de la fonction 'CreateSession' en Oracle", ex)
                Throw New DALException("The following error occured while OracleDALFactory attempted to execute the 'OpenSession' method: " & ex.Message, ex)
            Finally
                ' The set-up command is disposed on both paths, while the connection it ran on
                ' stays open inside the session.
                If Command IsNot Nothing Then
                    Command.Dispose()
                End If

            End Try

        End Function

        Public Property ConnectionString() As String _
            Implements IDALSessionFactory.ConnectionString
            Get
                Return m_connectionString
            End Get
            Set(ByVal Value As String)
                m_connectionString = Value
            End Set
        End Property

        Public Sub CloseSession() _
            Implements IDALSessionFactory.CloseSession

            Dim ssn As DALSession = Me.ThreadSession
            ' Calling with no stored session does nothing; clearing the slot lets the next
            ' CreateSession open a fresh connection.
            If ssn IsNot Nothing Then
                ssn.Dispose(True)
                Me.ThreadSession = Nothing
            End If
        End Sub

#End Region

    End Class

End Namespace
