Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

' Tests of part 011 (GALMEZA.Weldarex.AlroTo.Commun): the jobs that need no database.

''' <summary>
''' LoggingManager configured from logger.config (beside the tests), then its logger writing
''' through log4net into the config's MemoryAppender.
''' </summary>
<Collection("AppSettings")>
Public Class LoggingManagerTests

    ''' <summary>
    ''' Finds the one MemoryAppender registered in the default log4net repository; Single throws if
    ''' the configuration declares none or several. GetEvents returns what the appender has recorded
    ''' so far.
    ''' </summary>
    Private Shared Function MemoryEvents() As log4net.Core.LoggingEvent()
        Dim memory = log4net.LogManager.GetRepository().GetAppenders().OfType(Of log4net.Appender.MemoryAppender)().Single()
        Return memory.GetEvents()
    End Function

    <Fact>
    Public Sub ConfigureThenGetLogger_WritesMessageAndExceptionThroughLog4net()
        ' Configure gets an absolute path beside the test assembly, so the test does not depend on
        ' the working directory.
        LoggingManager.Configure(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logger.config"))
        Dim logger As Logger = LoggingManager.GetLogger()
        Dim failure As New InvalidOperationException("connexion perdue")

        ' Error is given both a message and an exception; the assertions below check that log4net
        ' received the very same exception object (Assert.Same), not just its text.
        logger.Error("Échec de l'enregistrement", failure)
        ' The Debug event is expected in the appender too, so the configured level must let debug
        ' messages through.
        logger.Debug("Détail de débogage")

        ' Events are picked by their message text rather than by position, since the appender may
        ' also hold events logged earlier in the run.
        Dim events = MemoryEvents()
        Dim errorEvent = events.Single(Function(e) e.RenderedMessage = "Échec de l'enregistrement")
        Assert.Equal(log4net.Core.Level.Error, errorEvent.Level)
        Assert.Same(failure, errorEvent.ExceptionObject)
        Assert.Contains(events, Function(e) e.RenderedMessage = "Détail de débogage" AndAlso e.Level Is log4net.Core.Level.Debug)
    End Sub

    <Fact>
    Public Sub Configure_GivesTheSyslogAppenderTheSeverityMappingOfTheConfigFile()
        ' Listens on loopback UDP port 51514 before configuring, where the test expects the syslog
        ' appender of logger.config to send. The 5-second timeout makes Receive throw instead of
        ' waiting forever if nothing arrives.
        Using listener As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 51514))
            listener.Client.ReceiveTimeout = 5000
            LoggingManager.Configure(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logger.config"))
            ' A fresh Guid in the text lets the loop below tell this message from any other
            ' datagram reaching the port.
            Dim message = "Erreur vers syslog " & Guid.NewGuid().ToString("N")

            LoggingManager.GetLogger().Error(message)

            Dim received As String
            ' Datagrams are read until one contains this message; each Receive waits at most the
            ' 5-second timeout and then throws a SocketException, which fails the test.
            Do
                Dim remote As Net.IPEndPoint = Nothing
                received = Text.Encoding.UTF8.GetString(listener.Receive(remote))
            Loop Until received.Contains(message)
            ' Priority = facility User (1) * 8 + severity: Alert (1) from the mapping; log4net's own
            ' default for an error would be Error (3), i.e. <11>.
            Assert.StartsWith("<9>", received)
        End Using
    End Sub

    ''' <summary>
    ''' Assert.Same below shows GetLogger hands back one shared instance on each call, so an ILog a
    ''' caller keeps is the same object later calls get.
    ''' </summary>
    <Fact>
    Public Sub GetLogger_ServesWhereALog4netILogIsExpected()
        ' 004's InternalProfileProvider keeps the logger in a log4net.ILog field.
        Dim log As log4net.ILog = LoggingManager.GetLogger()

        ' Warn is called through the log4net.ILog interface alone; the test needs this call to go
        ' through without throwing.
        log.Warn("Avertissement par ILog")

        Assert.Same(LoggingManager.GetLogger(), log)
    End Sub

End Class

''' <summary>
''' DALSession's transaction rules on an IDbConnection (a recording connection, no database).
''' </summary>
Public Class DALSessionTests

    ''' <summary>
    ''' Trace: the first BeginTransaction starts one connection transaction; the second only adds a
    ''' level, since RecordingConnection would throw on a second unended transaction; the first
    ''' commit drops back a level with Commits still 0; the second commit reaches the connection,
    ''' giving Commits 1 and TransactionsBegun 1.
    ''' </summary>
    <Fact>
    Public Sub OnlyTheOwnerOfATransactionCommitsIt()
        Dim connection As New RecordingConnection()
        Dim session As New DALSession(connection)
        Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)

        session.BeginTransaction()      ' owner
        session.BeginTransaction()      ' a callee that does not check TransactionState
        session.CommitTransaction()     ' the callee's commit ends only its own level

        Assert.Equal(DALSession.TransactionStates.InTransaction, session.TransactionState)
        Assert.Equal(0, connection.Commits)

        session.CommitTransaction()     ' the owner's commit

        Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)
        Assert.Equal(1, connection.Commits)
        Assert.Equal(1, connection.TransactionsBegun)
    End Sub

    ''' <summary>
    ''' NoTransaction is 1 and InTransaction is 0, the reverse of what the names suggest, and
    ''' callers compare them as integers, so renumbering or reordering the enum would change those
    ''' checks.
    ''' </summary>
    <Fact>
    Public Sub TransactionStates_HaveTheValuesTheIntegerComparisonsUse()
        ' Callers compare TransactionState with 1 before BeginTransaction and with 0 before a rollback.
        Assert.Equal(1, CInt(DALSession.TransactionStates.NoTransaction))
        Assert.Equal(0, CInt(DALSession.TransactionStates.InTransaction))
    End Sub

    ''' <summary>
    ''' Trace: a rollback with no transaction leaves Rollbacks at 0; after two begins, the inner
    ''' rollback rolls back the connection transaction once and drops the state to NoTransaction, so
    ''' the outer level's later commit and rollback find nothing and leave Commits 0 and Rollbacks
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub Rollback_EndsTheWholeTransaction_AndLaterCommitsOrRollbacksDoNothing()
        Dim connection As New RecordingConnection()
        Dim session As New DALSession(connection)

        session.RollbackTransaction()   ' no transaction: nothing happens
        session.BeginTransaction()
        session.BeginTransaction()
        session.RollbackTransaction()   ' an inner level rolls everything back

        Assert.Equal(1, connection.Rollbacks)
        Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)

        session.CommitTransaction()     ' the owner's commit finds nothing left
        session.RollbackTransaction()

        Assert.Equal(0, connection.Commits)
        Assert.Equal(1, connection.Rollbacks)
    End Sub

    ''' <summary>
    ''' While a transaction is open the command gets the transaction the recording connection last
    ''' created; once it is committed, binding sets Nothing, so a reused command is not left holding
    ''' the ended transaction.
    ''' </summary>
    <Fact>
    Public Sub BindToTransaction_GivesTheCommandTheCurrentTransactionOrNothing()
        Dim connection As New RecordingConnection()
        Dim session As New DALSession(connection)
        Dim command As New RecordingCommand()

        session.BeginTransaction()
        session.BindToTransaction(command)
        Assert.Same(connection.LastTransaction, command.Transaction)

        session.CommitTransaction()
        session.BindToTransaction(command)
        Assert.Null(command.Transaction)
    End Sub

    ''' <summary>
    ''' A plain Dispose while a transaction is open must leave both the connection and the
    ''' transaction in place; only Dispose(True) rolls back and closes.
    ''' </summary>
    <Fact>
    Public Sub Dispose_KeepsATransactionInProgressOpen_DisposeTrueRollsBackAndCloses()
        Dim connection As New RecordingConnection()
        Dim session As New DALSession(connection)

        session.BeginTransaction()
        session.Dispose()               ' e.g. a callee disposing the shared session
        Assert.Equal(ConnectionState.Open, connection.State)
        Assert.Equal(DALSession.TransactionStates.InTransaction, session.TransactionState)

        session.Dispose(True)           ' the factories' CloseSession
        Assert.Equal(1, connection.Rollbacks)
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    ''' <summary>
    ''' RecordingConnection starts Open and counts only explicit Open calls, so Opens going from 0
    ''' to 1 shows that reading Connection after Dispose reopened the closed connection and the same
    ''' session can serve again.
    ''' </summary>
    <Fact>
    Public Sub Dispose_ClosesTheConnection_AndTheNextUseOpensItAgain()
        Dim connection As New RecordingConnection()
        Dim session As New DALSession(connection)
        Using session
            session.BeginTransaction()
            session.CommitTransaction()
        End Using
        Assert.Equal(ConnectionState.Closed, connection.State)

        ' The factories hand the same session to the next caller on the thread.
        Assert.Same(connection, session.Connection)
        Assert.Equal(ConnectionState.Open, connection.State)
        Assert.Equal(1, connection.Opens)
    End Sub

End Class

''' <summary>
''' DALFactory's back-end choice by the providerName of the connection string "default", and
''' GetDAL's name matching over the back-end's real DAL classes (parts 007 and 008). Each case runs
''' in its own application domain, whose configuration file holds the connection string under test.
''' </summary>
Public Class DALFactoryTests

    ''' <summary>
    ''' Runs in the probe domain: the back-end DALFactory.GetInstance picked, then, for each name,
    ''' the class GetDAL created and whether it got the session and the factory.
    ''' </summary>
    Public Class Probe
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Probe derives from MarshalByRefObject, so this runs in the probe domain and only the
        ''' returned string crosses back. Its first entry is the back-end name, then one
        ''' "name=class" entry per requested DAL, all joined with "|".
        ''' </summary>
        Public Function Run(ParamArray dalTypes As String()) As String
            Dim lines As New List(Of String)
            Try
                Dim factory As DALFactory = DALFactory.GetInstance()
                lines.Add(factory.Sgbd.ToString())
                ' The session wraps a RecordingConnection, so creating DALs here needs no
                ' database.
                Dim session As New DALSession(New RecordingConnection())
                For Each dalType In dalTypes
                    Try
                        ' A name GetDAL cannot match gives a DALException that is recorded for
                        ' that name alone, so the other names are still tried; the suffix marks a
                        ' DAL built without this session or this factory.
                        Dim dal As BaseDAL = DirectCast(factory.GetDAL(session, dalType), BaseDAL)
                        lines.Add(dalType & "=" & dal.GetType().FullName & If(dal.Session Is session AndAlso dal.Factory Is factory, "", " (session or factory missing)"))
                    Catch ex As DALException
                        lines.Add(dalType & "=DALException")
                    End Try
                Next
            Catch ex As DALException
                lines.Add("DALException: " & ex.Message)
            End Try
            Return String.Join("|", lines)
        End Function
    End Class

    ''' <summary>
    ''' Writes a throwaway config file whose only connection string, "default", carries the given
    ''' providerName, then runs the probe in a new AppDomain that reads that file, so each case's
    ''' configuration and anything DALFactory keeps stay out of the other cases.
    ''' </summary>
    Private Shared Function RunWithProvider(providerName As String, ParamArray dalTypes As String()) As String
        Dim configFile = Path.Combine(Path.GetTempPath(), "dalfactory_" & Guid.NewGuid().ToString("N") & ".config")
        File.WriteAllText(configFile,
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>" &
            "<add name=""default"" connectionString=""Data Source=127.0.0.1;Port=3307;User Id=alroto;Password=alroto;Database=alroto"" providerName=""" & providerName & """ />" &
            "</connectionStrings></configuration>")
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = configFile}
        Dim domain = AppDomain.CreateDomain("dalfactory", Nothing, setup)
        Try
            ' CreateInstanceAndUnwrap builds Probe inside the new domain and returns a proxy; the
            ' test assembly is found there because ApplicationBase is the current base directory.
            Dim probe = DirectCast(domain.CreateInstanceAndUnwrap(GetType(Probe).Assembly.FullName, GetType(Probe).FullName), Probe)
            Return probe.Run(dalTypes)
        Finally
            ' The domain is unloaded before the file is deleted, since the domain took its
            ' configuration from that file; both happen even if Run throws.
            AppDomain.Unload(domain)
            File.Delete(configFile)
        End Try
    End Function

    <Fact>
    Public Sub OracleProvider_GetDALFindsTheOracleClassByNameIgnoringCase()
        ' "Config", "PERMISSION" and "userdata" all match Oracle classes whatever their case,
        ' while "ConfigDAL" is refused, so a name that already carries the DAL suffix does not
        ' match.
        Assert.Equal("Oracle" &
                     "|Config=GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleConfigDAL" &
                     "|PERMISSION=GALMEZA.Weldarex.AlroTo.Commun.Oracle.OraclePermissionDAL" &
                     "|userdata=GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleUserDataDAL" &
                     "|ConfigDAL=DALException",
                     RunWithProvider("Oracle.DataAccess.Client", "Config", "PERMISSION", "userdata", "ConfigDAL"))
    End Sub

    <Fact>
    Public Sub SqlClientProvider_GetDALFindsTheMssqlClass()
        ' System.Data.SqlClient selects the SQLServer back-end and its Mssql classes.
        Assert.Equal("SQLServer|Config=GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlConfigDAL",
                     RunWithProvider("System.Data.SqlClient", "Config"))
    End Sub

    <Fact>
    Public Sub OtherProvider_IsRefused()
        Assert.StartsWith("DALException: Unknown providerName 'System.Data.OleDb'", RunWithProvider("System.Data.OleDb", "Config"))
    End Sub

End Class

''' <summary>
''' PGTemplate rendering templates from a directory (StringTemplate 3 syntax, $...$).
''' </summary>
<Collection("AppSettings")>
Public Class PGTemplateTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temporary directory,
    ''' created in the constructor and removed in Dispose.
    ''' </summary>
    Private ReadOnly m_directory As String = Path.Combine(Path.GetTempPath(), "pgtemplate_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_directory, "Fr-CA"))
        File.WriteAllText(Path.Combine(m_directory, "Fr-CA", "CourrielFichierDesapprouve.st"),
                          "Bonjour $destinataire$, le fichier « $fichier$ » a été désapprouvé par $auteur$.")
        ' InitialiseRepertoire points PGTemplate at this directory; Dispose sets it back to an
        ' empty path so later tests in the AppSettings collection do not render from a deleted
        ' folder.
        PGTemplate.InitialiseRepertoire(m_directory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        PGTemplate.InitialiseRepertoire(String.Empty)
        Directory.Delete(m_directory, True)
    End Sub

    <Fact>
    Public Sub RemplaceAttribut_FillsTheTemplateFromItsSubFolder()
        ' The template name is a path relative to the directory, sub-folder included, without the
        ' .st extension.
        Dim template As New PGTemplate("Fr-CA\CourrielFichierDesapprouve")
        template.RemplaceAttribut("destinataire", "Marie")
        template.RemplaceAttribut("fichier", "Budget 2024.xlsx")

        ' An attribute never set renders as nothing.
        Assert.Equal("Bonjour Marie, le fichier « Budget 2024.xlsx » a été désapprouvé par .", template.ToString())
    End Sub

    <Fact>
    Public Sub UnknownTemplate_ThrowsGEDExceptionNamingDirectoryAndTemplate()
        ' Construction itself fails for a missing template, and the message names both the
        ' directory and the template, with the underlying error kept as InnerException.
        Dim ex = Assert.Throws(Of GEDException)(Function() New PGTemplate("Fr-CA\Inexistant"))

        Assert.Contains(m_directory, ex.Message)
        Assert.Contains("Fr-CA\Inexistant", ex.Message)
        Assert.NotNull(ex.InnerException)
    End Sub

    <Fact>
    Public Sub RemplaceAttribut_Twice_KeepsOnlyTheLastValue()
        ' The second value replaces the first instead of being added to it, as StringTemplate 3
        ' would do when an attribute is set twice; fichier and auteur, never set, render empty.
        Dim template As New PGTemplate("Fr-CA\CourrielFichierDesapprouve")
        template.RemplaceAttribut("destinataire", "Marie")
        template.RemplaceAttribut("destinataire", "Paul")

        Assert.Equal("Bonjour Paul, le fichier «  » a été désapprouvé par .", template.ToString())
    End Sub

End Class

Public Class SHAEncoderTests

    <Fact>
    Public Sub Encode_IsBase64OfSha512OverUtf16Text()
        ' Value computed outside .NET: base64(sha512("motdepasse" as UTF-16LE)).
        Assert.Equal("uk3EhrEFAGTXFQTSnjVpRV4bbeZEILmf14YFxIgrf3zWWOSEKysKylYAthuF4i/r05IYnEm4uuZz4qYNVuinfA==",
                     SHAEncoder.Encode("motdepasse"))
    End Sub

End Class

Public Class SortableBindingListTests

    Public Class Personne
        Public Property Nom As String
        Public Property Age As Integer
        Public Sub New(nom As String, age As Integer)
            Me.Nom = nom
            Me.Age = age
        End Sub
    End Class

    ''' <summary>
    ''' Tremblay and Roy share age 40, so the sort tests can show how ties are broken.
    ''' </summary>
    Private Shared Function Liste() As SortableBindingList(Of Personne)
        Dim l As New SortableBindingList(Of Personne)
        l.Add(New Personne("Tremblay", 40))
        l.Add(New Personne("Gagnon", 25))
        l.Add(New Personne("Roy", 40))
        l.Add(New Personne("Côté", 31))
        Return l
    End Function

    <Fact>
    Public Sub SortList_SortsByPropertyNameIgnoringCase_AscendingOrDescending()
        Dim l = Liste()
        Dim resets As Integer = 0
        ' Counts Reset notifications: each SortList call must raise exactly one, so two sorts give
        ' 2.
        AddHandler l.ListChanged, Sub(s, e) If e.ListChangedType = ComponentModel.ListChangedType.Reset Then resets += 1

        ' Direction 0 sorts ascending and 1 descending, and the property name is matched ignoring
        ' case, so "nom" finds Nom.
        l.SortList("nom", 0)
        Assert.Equal({"Côté", "Gagnon", "Roy", "Tremblay"}, l.Select(Function(p) p.Nom).ToArray())

        l.SortList("Age", 1)
        ' Tremblay and Roy tie at 40; only the ages are asserted here, so their relative order is
        ' left open.
        Assert.Equal({40, 40, 31, 25}, l.Select(Function(p) p.Age).ToArray())
        Assert.Equal(2, resets)
    End Sub

    <Fact>
    Public Sub SortList_SecondCriterionBreaksTies()
        Dim l = Liste()

        ' Age descending first gives 40, 40, 31, 25; Nom ascending then puts Roy before Tremblay
        ' among the two 40s.
        l.SortList(New List(Of SortCriteria) From {New SortCriteria("Age", 1), New SortCriteria("Nom", 0)})

        Assert.Equal({"Roy", "Tremblay", "Côté", "Gagnon"}, l.Select(Function(p) p.Nom).ToArray())
    End Sub

End Class

Public Class XMLHelpProviderTests

    ''' <summary>
    ''' The file is deleted right after Initialize, so the provider must have read all topics into
    ''' memory; later lookups touch no file.
    ''' </summary>
    Private Shared Function ProviderFrom(xml As String) As XMLHelpProvider
        Dim fileName = Path.Combine(Path.GetTempPath(), "aide_" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(fileName, xml)
        Try
            Dim provider As New XMLHelpProvider()
            provider.Initialize(fileName)
            Return provider
        Finally
            File.Delete(fileName)
        End Try
    End Function

    <Fact>
    Public Sub GetHelpTopic_ReadsTopicsPerLanguage_AndFallsBackToTheLanguageDefault()
        Dim provider = ProviderFrom(
            "<help>" &
            "<help-topics lang=""fr"" default=""accueil"">" &
            "<help-topic id=""accueil""><url>aide/accueil.htm</url><description>Page d'accueil</description></help-topic>" &
            "<help-topic id=""sauver""><url>aide/sauver.htm</url><description>Enregistrer un document</description></help-topic>" &
            "</help-topics>" &
            "<help-topics lang=""en"" default=""home"">" &
            "<help-topic id=""home""><url>help/home.htm</url><description>Home page</description></help-topic>" &
            "</help-topics>" &
            "</help>")

        Dim topic = provider.GetHelpTopic("sauver", "fr")
        Assert.Equal("sauver", topic.TopicId)
        Assert.Equal("Enregistrer un document", topic.Description)
        Assert.Equal("aide/sauver.htm", topic.Url)

        ' "sauver" does not exist in the en block, so that block's default topic "home" comes
        ' back; for de, which has no block at all, the result is Nothing.
        Assert.Equal("home", provider.GetHelpTopic("sauver", "en").TopicId)
        Assert.Null(provider.GetHelpTopic("sauver", "de"))
    End Sub

    <Fact>
    Public Sub Initialize_StopsAtAMalformedTopic_KeepingTheTopicsBeforeIt()
        ' The second topic has no id, so reading stops there: "accueil" is kept, and "apres",
        ' which comes after it, is never loaded.
        Dim provider = ProviderFrom(
            "<help><help-topics lang=""fr"" default=""accueil"">" &
            "<help-topic id=""accueil""><url>a.htm</url><description>Accueil</description></help-topic>" &
            "<help-topic><url>b.htm</url><description>Sans id</description></help-topic>" &
            "<help-topic id=""apres""><url>c.htm</url><description>Après</description></help-topic>" &
            "</help-topics></help>")

        Assert.Equal("Accueil", provider.GetHelpTopic("accueil", "fr").Description)
        ' "apres" was never read: the lookup falls back to the default topic.
        Assert.Equal("accueil", provider.GetHelpTopic("apres", "fr").TopicId)
    End Sub

End Class

Public Class AlroToUtilsTests

    <Fact>
    Public Sub BuildIndexPath_JoinsTheTrimmedRootAndTheConvention()
        ' The root is trimmed of spaces and of its trailing backslash before "\Convention_" and
        ' the number are appended; a Nothing root gives just the separator and the folder name.
        Assert.Equal("D:\Store\Convention_42", AlroToUtils.BuildIndexPath(" D:\Store\ ", 42))
        Assert.Equal("\Convention_7", AlroToUtils.BuildIndexPath(Nothing, 7))
    End Sub

    <Fact>
    Public Sub GetFileIconNumber_MapsExtensionsToIconFamilies()
        ' Extensions are matched ignoring case (Csv maps to excel); an unknown or empty extension
        ' gives the generic "fichier".
        Assert.Equal("word", AlroToUtils.GetFileIconNumber("docx"))
        Assert.Equal("excel", AlroToUtils.GetFileIconNumber("Csv"))
        Assert.Equal("fichiervideo", AlroToUtils.GetFileIconNumber("mkv"))
        Assert.Equal("fichier", AlroToUtils.GetFileIconNumber("inconnu"))
        Assert.Equal("fichier", AlroToUtils.GetFileIconNumber(""))
    End Sub

    <Fact>
    Public Sub GetExtension_TakesTheTextAfterTheLastDot()
        ' Only the text after the last dot counts; a trailing dot or no dot at all gives an empty
        ' string.
        Assert.Equal("gz", AlroToUtils.GetExtension("archive.tar.gz"))
        Assert.Equal("", AlroToUtils.GetExtension("nom."))
        Assert.Equal("", AlroToUtils.GetExtension("sansextension"))
    End Sub

    <Fact>
    Public Sub IsValidExtension_AndIsValidViewerFile_IgnoreCase()
        ' The extension check ignores case, and a name without an extension is refused.
        Assert.True(AlroToUtils.IsValidExtension("Rapport.PDF"))
        Assert.False(AlroToUtils.IsValidExtension("programme.exe"))
        Assert.False(AlroToUtils.IsValidExtension("sansextension"))

        Assert.True(AlroToUtils.IsValidViewerFile("Plan.VSD"))
        Assert.False(AlroToUtils.IsValidViewerFile("archive.zip"))
    End Sub

    <Fact>
    Public Sub BuildDateString_GivesYyyyMmDd_OrEmptyForTextThatIsNoDate()
        ' Year 5 is padded to four digits and month and day to two, giving 00050307; text that is
        ' no date gives an empty string instead of an exception.
        Assert.Equal("00050307", AlroToUtils.BuildDateString(New Date(5, 3, 7)))
        Assert.Equal("", AlroToUtils.BuildDateString("pas une date"))
    End Sub

    <Fact>
    Public Sub GetSuffixDate_GivesEnglishOrdinalsOnlyForEnUS()
        ' Trace: 1 gives st, 22 gives nd, 23 gives rd, while 12 and 30 give th; any culture other
        ' than En-US gives an empty string.
        Assert.Equal("st", AlroToUtils.GetSuffixDate("1", "En-US"))
        Assert.Equal("nd", AlroToUtils.GetSuffixDate("22", "En-US"))
        Assert.Equal("rd", AlroToUtils.GetSuffixDate("23", "En-US"))
        Assert.Equal("th", AlroToUtils.GetSuffixDate("12", "En-US"))
        Assert.Equal("th", AlroToUtils.GetSuffixDate("30", "En-US"))
        Assert.Equal("", AlroToUtils.GetSuffixDate("1", "Fr-CA"))
    End Sub

    <Fact>
    Public Sub BooleanChars_RoundTrip_AndOnlyOneIsTrue()
        ' Only the character GetCharFromBoolean gives for True reads back as True; the word "true"
        ' does not.
        Assert.True(AlroToUtils.SetBooleanFromChar(AlroToUtils.GetCharFromBoolean(True)))
        Assert.False(AlroToUtils.SetBooleanFromChar(AlroToUtils.GetCharFromBoolean(False)))
        Assert.False(AlroToUtils.SetBooleanFromChar("true"))
    End Sub

    <Fact>
    Public Sub Checksums_AreSha512_Base64ForStreams_HexForBytes()
        Dim content = Text.Encoding.ASCII.GetBytes("contenu du fichier")
        Using stream As New MemoryStream(content)
            ' The stream is left at position 5, yet the expected hash is that of the whole
            ' content, so CalculateFileCheckSum must hash from the start and not from the current
            ' position.
            stream.Position = 5
            Assert.Equal("EURI9cMYgAHgGLMVZr1DpMY0KgpkZalUYXAmGE8MimNKQsGIx8HlrfCOu0jCLlfZzxUuhv3TplIdzz+ycZaruw==", AlroToUtils.CalculateFileCheckSum(stream))
        End Using
        ' The bytes helper writes its SHA-512 digest as lowercase hex rather than Base64, and
        ' Nothing gives an empty string.
        Assert.Equal("114448f5c3188001e018b31566bd43a4c6342a0a6465a954617026184f0c8a634a42c188c7c1e5adf08ebb48c22e57d9cf152e86fdd3a6521dcf3fb27196abbb",
                     AlroToUtils.CalculateFileBytesCheckSumSHA512(content))
        Assert.Equal("", AlroToUtils.CalculateFileBytesCheckSumSHA512(Nothing))
    End Sub

    <Fact>
    Public Sub BuildByteArray_ReadsTheWholeStreamFromItsStart_AndClosesIt()
        Dim stream As New MemoryStream(New Byte() {1, 2, 3, 4})
        ' Position 3 shows BuildByteArray reads from the start, and CanRead being False afterwards
        ' shows it closes the stream, so the caller cannot use it again.
        stream.Position = 3

        Assert.Equal(New Byte() {1, 2, 3, 4}, AlroToUtils.BuildByteArray(stream))
        Assert.False(stream.CanRead)
    End Sub

    <Fact>
    Public Sub FileStore_WritesUnderThreeFolderLevels_ReadsHashesAndDeletesTheSameFile()
        Dim content = Text.Encoding.ASCII.GetBytes("contenu du fichier")
        ' With no name given, WriteFileToDisk picks the name and returns it; the file lands under
        ' filestore in three nested folders named after the name's first three characters, e.g. a
        ' name "abc…" goes to filestore\a\b\c.
        Dim name = AlroToUtils.WriteFileToDisk(New MemoryStream(content))

        Dim expected = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "filestore", name.Substring(0, 1), name.Substring(1, 1), name.Substring(2, 1), name)
        Assert.True(File.Exists(expected))
        Using stored = AlroToUtils.ReadFileFromDisk(name)
            Assert.Equal(content, AlroToUtils.BuildByteArray(stored))
        End Using
        ' This is the same content as in the checksum test, so both hash helpers must give that
        ' test's Base64 value when reading the stored file.
        Dim hash = "EURI9cMYgAHgGLMVZr1DpMY0KgpkZalUYXAmGE8MimNKQsGIx8HlrfCOu0jCLlfZzxUuhv3TplIdzz+ycZaruw=="
        Assert.Equal(hash, AlroToUtils.CalculateFileCheckSum(name))
        Assert.Equal(hash, AlroToUtils.CalculateFileCheckSumSHA_512(name))

        ' An explicit name replaces the file stored under it.
        AlroToUtils.WriteFileToDisk(New MemoryStream(New Byte() {7}), name)
        Using stored = AlroToUtils.ReadFileFromDisk(name)
            Assert.Equal(New Byte() {7}, AlroToUtils.BuildByteArray(stored))
        End Using

        AlroToUtils.DeleteFileFromDisk(name)
        Assert.False(File.Exists(expected))
        AlroToUtils.DeleteFileFromDisk(name)    ' a missing file is ignored
    End Sub

    <Fact>
    Public Sub ValidateKey_RefusesAKeyThatCannotBeDecrypted()
        ' Text that cannot be decrypted makes ValidateKey return False rather than throw.
        Assert.False(AlroToUtils.ValidateKey("pas une clé"))
    End Sub

    <Fact>
    Public Sub JsonDataStringBuilder_StoreDataLists_CutsANestedTableAsOneBlock()
        ' The Tableau value holds a nested array, and the whole outer array, up to its matching
        ' closing bracket, must come out as one block, not cut at the first "]".
        Dim content As String = "{Titre=Budget}{Tableau=[{""a"":[{""b"":1}]},{""c"":2}]}"

        Dim blocks = JsonDataStringBuilder.StoreDataLists(content)

        Assert.Equal({"[{""a"":[{""b"":1}]},{""c"":2}]"}, blocks.ToArray())
        ' content itself has changed: the cut array is replaced by CONST_DATA_STRING in quotes, so
        ' StoreDataLists must take its argument ByRef.
        Assert.Equal("{Titre=Budget}{Tableau=""" & JsonDataStringBuilder.CONST_DATA_STRING & """}", content)
    End Sub

End Class

#Region "Recording ADO.NET objects for the DALSession tests"

''' <summary>
''' An IDbConnection that counts opens, transactions, commits and rollbacks instead of reaching a
''' database; it refuses a new transaction while the last one has not ended, which lets the
''' DALSession tests prove that only one is begun.
''' </summary>
Friend Class RecordingConnection
    Implements IDbConnection

    Public Opens As Integer
    Public TransactionsBegun As Integer
    Public Commits As Integer
    Public Rollbacks As Integer
    Public LastTransaction As RecordingTransaction
    ''' <summary>
    ''' The connection starts Open, and that start is not counted in Opens.
    ''' </summary>
    Private m_state As ConnectionState = ConnectionState.Open

    Public Property ConnectionString As String = "recording" Implements IDbConnection.ConnectionString
    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            Return "recording"
        End Get
    End Property
    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return m_state
        End Get
    End Property

    Public Sub Open() Implements IDbConnection.Open
        Opens += 1
        m_state = ConnectionState.Open
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        m_state = ConnectionState.Closed
    End Sub

    ''' <summary>
    ''' Throws when the connection is closed, or when the last transaction has not yet been
    ''' committed, rolled back or disposed.
    ''' </summary>
    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        If m_state <> ConnectionState.Open Then
            Throw New InvalidOperationException("connection closed")
        End If
        If LastTransaction IsNot Nothing AndAlso Not LastTransaction.Ended Then
            Throw New InvalidOperationException("parallel transactions are not supported")
        End If
        TransactionsBegun += 1
        LastTransaction = New RecordingTransaction(Me)
        Return LastTransaction
    End Function

    ''' <summary>
    ''' The isolation level is ignored.
    ''' </summary>
    Public Function BeginTransaction(il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return BeginTransaction()
    End Function

    Public Sub ChangeDatabase(databaseName As String) Implements IDbConnection.ChangeDatabase
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return New RecordingCommand()
    End Function

    ''' <summary>
    ''' Dispose only closes, so a disposed connection can still be opened again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class

''' <summary>
''' Ended is set by Commit, Rollback or Dispose, and RecordingConnection checks it before it allows
''' another transaction.
''' </summary>
Friend Class RecordingTransaction
    Implements IDbTransaction

    Private ReadOnly m_connection As RecordingConnection
    Public Ended As Boolean

    Public Sub New(connection As RecordingConnection)
        m_connection = connection
    End Sub

    Public ReadOnly Property Connection As IDbConnection Implements IDbTransaction.Connection
        Get
            Return m_connection
        End Get
    End Property
    Public ReadOnly Property IsolationLevel As IsolationLevel Implements IDbTransaction.IsolationLevel
        Get
            Return IsolationLevel.ReadCommitted
        End Get
    End Property

    Public Sub Commit() Implements IDbTransaction.Commit
        m_connection.Commits += 1
        Ended = True
    End Sub

    Public Sub Rollback() Implements IDbTransaction.Rollback
        m_connection.Rollbacks += 1
        Ended = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ended = True
    End Sub
End Class

''' <summary>
''' Only the Transaction property matters for BindToTransaction; every execution member throws
''' NotSupportedException, so any test that tries to run the command fails at once.
''' </summary>
Friend Class RecordingCommand
    Implements IDbCommand

    Public Property CommandText As String Implements IDbCommand.CommandText
    Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
    Public Property CommandType As CommandType Implements IDbCommand.CommandType
    Public Property Connection As IDbConnection Implements IDbCommand.Connection
    Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
    Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
    Public ReadOnly Property Parameters As IDataParameterCollection Implements IDbCommand.Parameters
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Sub Cancel() Implements IDbCommand.Cancel
    End Sub
    Public Sub Prepare() Implements IDbCommand.Prepare
    End Sub
    Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
        Throw New NotSupportedException()
    End Function
    Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
        Throw New NotSupportedException()
    End Function
    Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
        Throw New NotSupportedException()
    End Function
    Public Function ExecuteReader(behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
        Throw New NotSupportedException()
    End Function
    Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
        Throw New NotSupportedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

#End Region

''' <summary>
''' The resources part 011 reads, and CryptoUtils without a key.
''' </summary>
Public Class CommunResourcesTests

    <Fact>
    Public Sub DALExceptionGetErrorMessage_ReadsTheMessageResource_OrGivesTheKey()
        ' A known key gives the text from the message resources; an unknown key comes back
        ' unchanged.
        Assert.Equal("Ce fichier est verrouillé par un autre utilisateur.", DALException.GetErrorMessage("LockedFileException"))
        Assert.Equal("CleInconnue", DALException.GetErrorMessage("CleInconnue"))
    End Sub

    <Fact>
    Public Sub ErreurValidation_WithoutMessage_TakesTheDefaultResourceMessage()
        ' A Nothing message takes the default resource text, while a given message is kept as it
        ' is.
        Assert.Equal("Erreur de validation.", New ErreurValidation(Nothing).Message)
        Assert.Equal("Titre obligatoire", New ErreurValidation("Titre obligatoire").Message)
    End Sub

    <Fact>
    Public Sub LangueGetListe_NamesFrenchThenEnglish()
        ' GetListe gives French then English as Langage|Culture pairs, and GetLangage throws
        ' ArgumentException for a culture outside that list.
        Assert.Equal({"Français|Fr-CA", "English|En-US"}, Langue.GetListe().Select(Function(l) l.Langage & "|" & l.Culture).ToArray())
        Assert.Throws(Of ArgumentException)(Function() Langue.GetLangage("de-DE"))
    End Sub

    <Fact>
    Public Sub CryptoUtils_WithoutAConfiguredKey_RefusesToDecrypt()
        ' No key is configured for the tests, so no encrypted value (licence or other) can be read.
        Assert.Equal("", CryptoUtils.DecryptTripleDES(Nothing))
        ' Nothing returns an empty string without needing a key, while a non-empty input throws
        ' ConfigurationErrorsException because no key is configured.
        Assert.Throws(Of Configuration.ConfigurationErrorsException)(Function() CryptoUtils.DecryptTripleDES("QUJDREVGR0hJSktMTU5PUA=="))
    End Sub

End Class
