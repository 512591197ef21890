Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' The SQL Server back-end (parts 008 and 003) as the programs reach it: DALFactory with a
''' "default" connection string whose providerName is System.Data.SqlClient. No SQL Server runs
''' here, so every test stops before a session is opened on the server.
''' </summary>
<Collection("AppSettings")>
Public Class MssqlBackendTests
    Implements IDisposable

    Private Const SQLCLIENT_CONNECTION As String = "Data Source=127.0.0.1;Initial Catalog=alroto;User Id=alroto;Password=alroto"

    ''' <summary>Names the code computes rather than writes (GetType(X).Name, BaseSqlTableName).</summary>
    Private Shared ReadOnly ComputedNames As String() = {"UserData", "DossierPhysique", "Councillor", "DynamicFormLink"}

    Private ReadOnly m_saved As ConnectionStringSettings
    Private ReadOnly m_savedProvider As String
    Private ReadOnly m_savedConnection As String

    ''' <summary>
    ''' ConfigurationManager.ConnectionStrings is read-only once loaded: its read-only flag is
    ''' lifted (Mono names the field readOnly, the .NET Framework _bReadOnly) to put a SQL Server
    ''' "default" in place; Dispose puts the previous one back.
    ''' </summary>
    Public Sub New()
        Dim strings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        SetWritable(strings)
        m_saved = strings("default")
        If m_saved Is Nothing Then
            strings.Add(New ConnectionStringSettings("default", SQLCLIENT_CONNECTION, "System.Data.SqlClient"))
        Else
            SetWritable(m_saved)
            m_savedProvider = m_saved.ProviderName
            m_savedConnection = m_saved.ConnectionString
            m_saved.ProviderName = "System.Data.SqlClient"
            m_saved.ConnectionString = SQLCLIENT_CONNECTION
        End If
        ResetDefaultFactory()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_saved Is Nothing Then
            ConfigurationManager.ConnectionStrings.Remove("default")
        Else
            m_saved.ProviderName = m_savedProvider
            m_saved.ConnectionString = m_savedConnection
        End If
        ResetDefaultFactory()
    End Sub

    Private Shared Sub SetWritable(element As ConfigurationElement)
        For Each name As String In {"readOnly", "_bReadOnly"}
            Dim field As FieldInfo = GetType(ConfigurationElement).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
            If field IsNot Nothing Then
                field.SetValue(element, False)
                Return
            End If
        Next
        Throw New InvalidOperationException("No read-only flag found on ConfigurationElement.")
    End Sub

    ''' <summary>
    ''' The factory of "default" is made once per process; it is dropped so that the next
    ''' GetInstance reads the connection string in force.
    ''' </summary>
    Private Shared Sub ResetDefaultFactory()
        GetType(DALFactory).GetField("m_instance", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
    End Sub

    Private Shared Function RepositoryRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "AlroTo.sln"))
            dir = dir.Parent
        End While
        Return If(dir Is Nothing, Nothing, dir.FullName)
    End Function

    ''' <summary>
    ''' The files a part's project leaves out of its build (its Compile Remove items), as
    ''' patterns on the path relative to the project folder.
    ''' </summary>
    Private Shared Function LeftOutPatterns(ByVal projectDir As String) As List(Of Regex)
        Dim patterns As New List(Of Regex)
        For Each project As String In Directory.GetFiles(projectDir, "*.vbproj")
            For Each m As Match In Regex.Matches(IO.File.ReadAllText(project), "<Compile\s+Remove=""(?<glob>[^""]+)""")
                Dim glob As String = m.Groups("glob").Value.Replace("\", "/")
                Dim rx As String = Regex.Escape(glob).Replace("\*\*/", "(.*/)?").Replace("\*", "[^/]*")
                patterns.Add(New Regex("^" & rx & "$", RegexOptions.IgnoreCase))
            Next
        Next
        Return patterns
    End Function

    ''' <summary>
    ''' Every string the sources in the build pass to GetDAL as its dalType.
    ''' </summary>
    Private Shared Function NamesPassedToGetDAL() As SortedSet(Of String)
        Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim callRegex As New Regex("GetDAL(\(Of [^)]*\))?\((?:[^()"",]|\([^()]*\))*,\s*(dalType:=\s*)?""(?<name>[^""]+)""", RegexOptions.IgnoreCase)
        Dim root As String = RepositoryRoot()
        Assert.True(root IsNot Nothing, "AlroTo.sln not found above " & AppDomain.CurrentDomain.BaseDirectory)
        For Each part As String In Directory.GetDirectories(root, "0*")
            Dim projectDir As String = Path.Combine(part, "src")
            If Not Directory.Exists(projectDir) Then Continue For
            Dim leftOut As List(Of Regex) = LeftOutPatterns(projectDir)
            For Each file As String In Directory.GetFiles(projectDir, "*.vb", SearchOption.AllDirectories)
                Dim relative As String = file.Substring(projectDir.Length + 1).Replace("\", "/")
                If leftOut.Any(Function(rx) rx.IsMatch(relative)) Then Continue For
                For Each m As Match In callRegex.Matches(IO.File.ReadAllText(file))
                    names.Add(m.Groups("name").Value)
                Next
            Next
        Next
        For Each name As String In ComputedNames
            names.Add(name)
        Next
        Return names
    End Function

    <Fact>
    Public Sub SqlClientDefault_SelectsMssqlSessionFactory_AndEveryNameReachesAnMssqlDALClass()
        Dim factory As DALFactory = DALFactory.GetInstance()
        Dim sessionFactory As Object = GetType(DALFactory).GetField("m_sessionFactory", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(factory)
        Assert.Equal("GALMEZA.Weldarex.AlroTo.Commun.Mssql.DAL.MssqlDALSessionFactory", sessionFactory.GetType().FullName)
        Assert.Equal(SQLCLIENT_CONNECTION, DirectCast(sessionFactory, IDALSessionFactory).ConnectionString)

        Dim names As SortedSet(Of String) = NamesPassedToGetDAL()
        Assert.True(names.Count > 100, "only " & names.Count & " names found in the sources")
        Dim wrong As New List(Of String)
        For Each name As String In names
            Try
                Dim ns As String = factory.GetDAL(Nothing, name).GetType().Namespace
                If Not (ns.StartsWith("GALMEZA.Weldarex.AlroTo.GED.Mssql") OrElse ns.StartsWith("GALMEZA.Weldarex.AlroTo.Commun.Mssql")) Then
                    wrong.Add(name & " -> " & ns)
                End If
            Catch ex As DALException
                wrong.Add(name & " -> none")
            End Try
        Next
        Assert.True(wrong.Count = 0, "GetDAL names with no SQL Server DAL class: " & String.Join(", ", wrong))
    End Sub

    <Fact>
    Public Sub SqlClientDefault_Document_GivesMssqlDocumentDAL()
        Dim dal As Object = DALFactory.GetInstance().GetDAL(Nothing, "document")
        Assert.IsType(Of GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDocumentDAL)(dal)
        Assert.IsAssignableFrom(Of GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL)(dal)
    End Sub

    <Fact>
    Public Sub SqlClientDefault_GetTenantConfigDAL_GivesMssqlTenantConfigDAL()
        Dim dal As Object = DALFactory.GetTenantConfigDAL()
        Assert.IsType(Of GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTenantConfigDAL)(dal)
        Assert.IsAssignableFrom(Of GALMEZA.Weldarex.AlroTo.GED.DAL.ITenantConfigDAL)(dal)
    End Sub

End Class
