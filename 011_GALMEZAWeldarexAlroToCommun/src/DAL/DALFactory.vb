Imports System.Configuration
Imports System.Reflection

Namespace DAL
    ''' <summary>
    ''' Entry point to the data access layer. The back-end (Oracle or SQL Server) is chosen from the
    ''' providerName of the connection string "default"; its session factory and its DAL classes
    ''' are found by name in the back-end assemblies at run time, since this assembly references
    ''' neither back-end.
    ''' </summary>
    Public Class DALFactory

#Region "Constantes"
        Private Const DEFAULT_CONNECTION_STRING As String = "default"
        Private Const ORACLE_PROVIDER As String = "Oracle.DataAccess.Client"
        Private Const MSSQL_PROVIDER As String = "System.Data.SqlClient"
        Private Const ORACLE_SESSION_FACTORY As String = "GALMEZA.Weldarex.AlroTo.Commun.Oracle.DAL.OracleDALSessionFactory, GALMEZAWeldarexAlroToCommunOracl"
        Private Const MSSQL_SESSION_FACTORY As String = "GALMEZA.Weldarex.AlroTo.Commun.Mssql.DAL.MssqlDALSessionFactory, GALMEZAWeldarexAlroToCommunMssql"
        Private Shared ReadOnly ORACLE_ASSEMBLIES As String() = {"GALMEZAWeldarexAlroToCommunOracl", "GALMEZAWeldarexAlroToGEDOracleDA"}
        Private Shared ReadOnly MSSQL_ASSEMBLIES As String() = {"GALMEZAWeldarexAlroToCommunMssql", "GALMEZAWeldarexAlroToGEDMssqlDAL"}
#End Region

#Region "Champs"
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
        Private Shared m_lock As New Object()
        Private Shared m_instance As DALFactory = Nothing
        Private Shared m_tenantInstances As New Dictionary(Of String, DALFactory)
        ''' <summary>
        ''' DAL classes of each back-end, by name less prefix and suffix, in lower case.
        ''' </summary>
        Private Shared m_dalTypes As New Dictionary(Of SGBD, Dictionary(Of String, Type))

        Private m_sgbd As SGBD
        Private m_sessionFactory As IDALSessionFactory
#End Region

#Region "Constructeurs"
        Private Sub New(ByVal sgbd As SGBD, ByVal connectionString As String)
            m_sgbd = sgbd
            If sgbd = SGBD.Oracle Then
                m_sessionFactory = DirectCast(ObjectFactory.Create(ORACLE_SESSION_FACTORY), IDALSessionFactory)
            Else
                m_sessionFactory = DirectCast(ObjectFactory.Create(MSSQL_SESSION_FACTORY), IDALSessionFactory)
            End If
            m_sessionFactory.ConnectionString = connectionString
        End Sub
#End Region

#Region "Proprietes"
        ''' <summary>
        ''' The back-end this factory works with.
        ''' </summary>
        Public ReadOnly Property Sgbd() As SGBD
            Get
                Return m_sgbd
            End Get
        End Property
#End Region

#Region "Méthodes statiques"
        ''' <summary>
        ''' The factory of the connection string "default", created on first use. Its value is
        ''' decrypted when the setting ConnectionStringEncrypted is "TRUE".
        ''' </summary>
        Public Shared Function GetInstance() As DALFactory
            SyncLock m_lock
                If m_instance Is Nothing Then
                    Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(DEFAULT_CONNECTION_STRING)
                    If setting Is Nothing Then
                        Throw New DALException("The connection string '" & DEFAULT_CONNECTION_STRING & "' is missing from the configuration.")
                    End If
                    Dim connectionString As String = setting.ConnectionString
                    If ConfigurationManager.AppSettings("ConnectionStringEncrypted") = "TRUE" Then
                        connectionString = CryptoUtils.DecryptTripleDES(connectionString)
                    End If
                    m_instance = New DALFactory(GetSgbd(setting.ProviderName), connectionString)
                End If
                Return m_instance
            End SyncLock
        End Function

        ''' <summary>
        ''' One factory per tenant, on the back-end of the connection string "default" (SQL Server
        ''' when there is none). A new connection string for a tenant replaces its factory.
        ''' </summary>
        Public Shared Function GetInstanceByTenantId(ByVal tenantId As String, ByVal connectionString As String) As DALFactory
            SyncLock m_lock
                Dim factory As DALFactory = Nothing
                If Not m_tenantInstances.TryGetValue(tenantId, factory) OrElse factory.m_sessionFactory.ConnectionString <> connectionString Then
                    factory = New DALFactory(GetDefaultSgbd(), connectionString)
                    m_tenantInstances(tenantId) = factory
                End If
                Return factory
            End SyncLock
        End Function

        ''' <summary>
        ''' The back-end's tenant configuration DAL. It opens its own connection from the
        ''' connection string passed to it, so it gets no session.
        ''' </summary>
        Public Shared Function GetTenantConfigDAL() As Object
            Return Activator.CreateInstance(FindDALType(GetDefaultSgbd(), "TenantConfig"))
        End Function

        Private Shared Function GetSgbd(ByVal providerName As String) As SGBD
            Select Case providerName
                Case ORACLE_PROVIDER
                    Return SGBD.Oracle
                Case MSSQL_PROVIDER
                    Return SGBD.SQLServer
                Case Else
                    Throw New DALException("Unknown providerName '" & providerName & "' for the connection string '" & DEFAULT_CONNECTION_STRING & "': expected '" & ORACLE_PROVIDER & "' or '" & MSSQL_PROVIDER & "'.")
            End Select
        End Function

        Private Shared Function GetDefaultSgbd() As SGBD
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(DEFAULT_CONNECTION_STRING)
            If setting Is Nothing Then
                Return SGBD.SQLServer
            End If
            Return GetSgbd(setting.ProviderName)
        End Function

        ''' <summary>
        ''' Finds the back-end's DAL class whose name, less its Oracle/Mssql prefix and its DAL
        ''' suffix, equals dalType without regard to case.
        ''' </summary>
        Private Shared Function FindDALType(ByVal sgbd As SGBD, ByVal dalType As String) As Type
            Dim types As Dictionary(Of String, Type) = Nothing
            SyncLock m_lock
                If Not m_dalTypes.TryGetValue(sgbd, types) Then
                    types = LoadDALTypes(sgbd)
                    m_dalTypes(sgbd) = types
                End If
            End SyncLock

            Dim result As Type = Nothing
            If dalType Is Nothing OrElse Not types.TryGetValue(dalType.ToLowerInvariant(), result) Then
                Throw New DALException("No " & sgbd.ToString() & " DAL class for '" & dalType & "'.")
            End If
            Return result
        End Function

        Private Shared Function LoadDALTypes(ByVal sgbd As SGBD) As Dictionary(Of String, Type)
            Dim types As New Dictionary(Of String, Type)
            Dim prefix As String
            Dim assemblyNames As String()
            If sgbd = SGBD.Oracle Then
                prefix = "oracle"
                assemblyNames = ORACLE_ASSEMBLIES
            Else
                prefix = "mssql"
                assemblyNames = MSSQL_ASSEMBLIES
            End If

            For Each assemblyName As String In assemblyNames
                Dim backEnd As Assembly
                Try
                    backEnd = Assembly.Load(New AssemblyName(assemblyName))
                Catch ex As Exception
                    ' A back-end assembly absent from the program's folder leaves its DAL classes
                    ' unknown; the others are still found.
                    m_logger.Error("Impossible de charger l'assemblage " & assemblyName, ex)
                    Continue For
                End Try

                Dim assemblyTypes As Type()
                Try
                    assemblyTypes = backEnd.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    assemblyTypes = ex.Types
                End Try

                For Each t As Type In assemblyTypes
                    If t Is Nothing OrElse Not t.IsClass OrElse t.IsAbstract OrElse Not GetType(BaseDAL).IsAssignableFrom(t) _
                        OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then
                        Continue For
                    End If
                    Dim name As String = t.Name.ToLowerInvariant()
                    If Not name.StartsWith(prefix) Then
                        Continue For
                    End If
                    name = name.Substring(prefix.Length)
                    If name.EndsWith("dal") Then
                        name = name.Substring(0, name.Length - 3)
                    End If
                    If Not types.ContainsKey(name) Then
                        types.Add(name, t)
                    End If
                Next
            Next
            Return types
        End Function
#End Region

#Region "Méthodes"
        ''' <summary>
        ''' The session of the current request or thread, from the back-end's session factory.
        ''' Each call counts one holder, released by the session's Dispose.
        ''' </summary>
        Public Function OpenSession() As DALSession
            Dim session As DALSession = m_sessionFactory.CreateSession()
            session.AddHolder()
            Return session
        End Function

        Public Sub CloseSession()
            m_sessionFactory.CloseSession()
        End Sub

        ''' <summary>
        ''' A new instance of the back-end's DAL class for dalType, working in the given session.
        ''' </summary>
        Public Function GetDAL(ByVal session As DALSession, ByVal dalType As String) As Object
            Dim dal As BaseDAL = DirectCast(Activator.CreateInstance(FindDALType(m_sgbd, dalType)), BaseDAL)
            dal.Session = session
            dal.Factory = Me
            Return dal
        End Function

        Public Function GetDAL(Of T)(ByVal session As DALSession, ByVal dalType As String) As T
            Return DirectCast(GetDAL(session, dalType), T)
        End Function
#End Region

    End Class
End Namespace
