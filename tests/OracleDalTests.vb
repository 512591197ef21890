Imports System.IO
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' The Oracle back-end (parts 007 and 010) as the programs reach it: DALFactory.GetDAL with the
''' providerName Oracle.DataAccess.Client of the connection string "default" (App.config).
''' </summary>
<Collection("AppSettings")>
Public Class OracleDalNameTests

    ''' <summary>Names that only the SQL Server back-end serves (part 003).</summary>
    Private Shared ReadOnly SqlServerOnly As String() = {"EVDAVEL_Vues", "EVDAVEL_ExtractionDates"}

    ''' <summary>Names the code computes rather than writes (GetType(X).Name, BaseSqlTableName).</summary>
    Private Shared ReadOnly ComputedNames As String() = {"UserData", "DossierPhysique", "Councillor", "DynamicFormLink"}

    ''' <summary>
    ''' Walks up from the test binary's folder until a directory holds AlroTo.sln. It returns
    ''' Nothing once it passes the drive root.
    ''' </summary>
    Private Shared Function RepositoryRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "AlroTo.sln"))
            dir = dir.Parent
        End While
        Return If(dir Is Nothing, Nothing, dir.FullName)
    End Function

    ''' <summary>
    ''' Every string the sources of the parts pass to GetDAL as its dalType, e.g.
    ''' Factory.GetDAL(Session, "Calendrier") or GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider").
    ''' </summary>
    Private Shared Function NamesPassedToGetDAL() As SortedSet(Of String)
        ' The set ignores case, so "Tracking" and "tracking" count once.
        Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Matches GetDAL, an optional "(Of T)", then a first argument made of anything but
        ' parentheses, quotes and commas, or of one level of nested parentheses. After the comma
        ' it allows an optional "dalType:=" and captures the quoted literal. Names built at run
        ' time never match, which is why ComputedNames is added below.
        Dim callRegex As New Regex("GetDAL(\(Of [^)]*\))?\((?:[^()"",]|\([^()]*\))*,\s*(dalType:=\s*)?""(?<name>[^""]+)""", RegexOptions.IgnoreCase)
        Dim root As String = RepositoryRoot()
        Assert.True(root IsNot Nothing, "AlroTo.sln not found above " & AppDomain.CurrentDomain.BaseDirectory)
        ' Only the directories at the root whose names start with "0" are searched.
        For Each part As String In Directory.GetDirectories(root, "0*")
            For Each file As String In Directory.GetFiles(part, "*.vb", SearchOption.AllDirectories)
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
    Public Sub EveryNameTheCodePassesToGetDALReachesAnOracleDALClass()
        Dim factory As DALFactory = DALFactory.GetInstance()
        Dim names As SortedSet(Of String) = NamesPassedToGetDAL()
        ' Requiring more than 100 names makes a regex or path that finds too little fail here,
        ' rather than pass on a near-empty set.
        Assert.True(names.Count > 100, "only " & names.Count & " names found in the sources")

        Dim unreached As New List(Of String)
        For Each name As String In names
            If SqlServerOnly.Contains(name, StringComparer.OrdinalIgnoreCase) Then Continue For
            Try
                ' No session is given: the test only checks which class the name resolves to and
                ' runs no SQL.
                Dim dal As Object = factory.GetDAL(Nothing, name)
                Assert.IsAssignableFrom(Of BaseDAL)(dal)
                Dim ns As String = dal.GetType().Namespace
                Assert.True(ns.StartsWith("GALMEZA.Weldarex.AlroTo.GED.Oracle") OrElse ns.StartsWith("GALMEZA.Weldarex.AlroTo.Commun.Oracle"),
                            name & " reached " & dal.GetType().FullName)
            Catch ex As DALException
                ' Unresolved names are collected rather than thrown one by one, so a single run
                ' reports all of them.
                unreached.Add(name)
            End Try
        Next
        Assert.True(unreached.Count = 0, "GetDAL names with no Oracle DAL class: " & String.Join(", ", unreached))
    End Sub

    <Fact>
    Public Sub ASqlServerOnlyNameReachesNoOracleClass()
        Dim factory As DALFactory = DALFactory.GetInstance()
        Assert.Throws(Of DALException)(Function() factory.GetDAL(Nothing, "EVDAVEL_Vues"))
    End Sub

End Class
