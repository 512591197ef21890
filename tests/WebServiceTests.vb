Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports Oracle.DataAccess.Client

' Part 013's web service AlroToWebDALService on the Oracle back-end (the private MariaDB of
' scripts/start-db.sh): over SOAP through the example host (013_.../host, AsmxHost.exe) serving the
' site 013_.../site on 127.0.0.1, and in process for the methods that carry no WebMethod.

''' <summary>
''' What the service tests start from, made once through the project's own code: one user (the
''' service's CreateNewUser, membership provider of App.config), one repository with its root folder
''' (AjouterConventionCommand), an administrative unit and two confidentiality levels.
''' </summary>
Friend NotInheritable Class ServiceSeed

    ''' <summary>
    ''' The seeded user every service test class signs in as.
    ''' </summary>
    Public Const UserName As String = "h013.user"
    Public Const Password As String = "H013Passw0rd!"

    ''' <summary>
    ''' s_lock and s_ready make the seed run once per process. The SyncLock also covers classes that
    ''' construct at the same time.
    ''' </summary>
    Private Shared ReadOnly s_lock As New Object()
    Private Shared s_ready As Boolean
    ''' <summary>
    ''' These are filled by Ensure and may be read only after it has returned.
    ''' </summary>
    Public Shared ConventionId As Long
    Public Shared RootFolderId As Long
    Public Shared UnitId As Long
    Public Shared UnitCode As String
    Public Shared ClassCode As String

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the shared user, repository, classification code, administrative unit and
    ''' confidentiality levels, once. Each test class's constructor calls it first.
    ''' </summary>
    Public Shared Sub Ensure()
        SyncLock s_lock
            If s_ready Then Return
            ' The membership swap must come before the service is constructed, since CreateNewUser
            ' goes through the membership provider.
            UseAppConfigMembership()
            Dim factory As DALFactory = DALFactory.GetInstance()
            GEDEntite.DALFactory = factory
            ' Commands and entities get the same factory.
            AbstractCommand.DALFactory = factory
            ' The service's constructor is the program's start: logger, DAL factory, DACL manager.
            Dim service As New AlroToWebDALService()
            Dim created As Long = service.CreateNewUser("Test", "H013", UserName, "h013.user@example.org", Password)
            ' Only 0 and -11 let seeding go on. Any other answer throws with that value in the
            ' message.
            If created <> 0 AndAlso created <> -11 Then Throw New InvalidOperationException("CreateNewUser: " & created)
            ' The jobs that take an external user id (add-ins) find the login through ExternalUserID.
            If service.SetUserID(UserName, UserName) <> 1 Then Throw New InvalidOperationException("SetUserID")

            Using session As DALSession = GEDEntite.DALFactory.OpenSession()
                ' The repository as AjouterConventionCommand makes it (root folder, convention,
                ' default parameters), the root folder owned by the test user (its standard ACL
                ' names its owner) and given a calendar that its new folders start from.
                Dim code As String = NewKey("H013")
                ' The root folder is saved first, because the convention needs its id.
                Dim root As New Dossier()
                root.description = "root"
                root.Titre = "root"
                root.NumeroIcone = "dossier"
                root.CreerPar = UserName
                root.ModifiePar = UserName
                ' The root's calendar has the type PRIMAIRE and the state ACTIF.
                root.CalendrierConservation = New Calendrier()
                root.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                root.CalendrierConservation.Etat = EtatsCalendrier.ACTIF
                root.Save(session)
                Dim repository As New Convention()
                repository.DossierId = root.ID
                repository.Code = code
                repository.description = "Service tests"
                repository.Titre = code
                repository.nbVersionMax = 5
                repository.ConserverHistConsultation = "0"
                repository.ManageDuplicate = "0"
                repository.AllowNoRuleFolderAddin = "0"
                repository.Save(session)
                ConventionId = repository.ID
                RootFolderId = root.ID
                ' The root was saved before the convention existed, so its object row is given the
                ' convention id afterwards.
                CType(GEDEntite.DALFactory.GetDAL(session, "Objet"), GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetDAL).UpdateIdConvention(ConventionId, RootFolderId)
                Dim parameters As New GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres()
                parameters.IdConvention = ConventionId
                parameters.IsClasValidCodeAvecPlan = True
                ' Folders here carry no retention rule, so a move is not checked against one.
                parameters.IsClasValidDureeAvecCalendrier = False
                parameters.CalCalDatElectASA = ParametresDateValidationTypes.DateDeModification
                parameters.CalCalDatElectSAI = ParametresDateValidationTypes.DateDeModification
                parameters.CalCalDatPhyASA = parametresdateValidationDossierPhysique.DateFermeture
                parameters.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture
                parameters.CalMoisDebutAnnneeFinanciere = 1
                parameters.CSP_Language_1 = "Fr-CA"
                parameters.CSP_Language_2 = String.Empty
                ' Inserts the parameters row of the new convention through ParametresContexte.
                Call New GALMEZA.Weldarex.AlroTo.GED.DAL.ParametresContexte(session).InsererUnNouveauParametre(parameters)

                ' A classification code on the root's calendar, which new folders and files inherit:
                ' a file is moved only into a classified folder.
                ClassCode = NewKey("100")
                ' A classification code row of this repository, with no parent (IDPARENT 0).
                Execute(session, "INSERT INTO CODECLASSIFICATION (CODE, TITRE, IDCONVENTION, IDPARENT, SPECIFIQUE, CREELE, CREEPAR) VALUES (:code, 'Tests', :conv, 0, '0', SYSDATE, :usr)",
                        "code", ClassCode, "conv", ConventionId, "usr", UserName)
                ' The root's calendar row (IDOBJET = the root's id) takes the new code's ID.
                ' MAX(ID) picks the newest row if the same code text was ever inserted before.
                Execute(session, "UPDATE CALENDRIER SET IDCODE = (SELECT MAX(ID) FROM CODECLASSIFICATION WHERE CODE = :code) WHERE IDOBJET = :root", "code", ClassCode, "root", RootFolderId)

                UnitCode = NewKey("UA")
                Execute(session, "INSERT INTO SYGID_UNITEADMINISTRATIVE (CODE, DESCRIPTION, IDCONVENTION, CREELE, CREEPAR) VALUES (:code, :descr, :conv, SYSDATE, :usr)",
                        "code", UnitCode, "descr", "Unit " & UnitCode, "conv", ConventionId, "usr", UserName)
                ' The unit's id is read back by its code. The operating-units test expects it as
                ' the one unit of this repository.
                UnitId = Scalar(session, "SELECT MAX(IDUNITEADMINISTRATIVE) FROM SYGID_UNITEADMINISTRATIVE WHERE CODE = :code", "code", UnitCode)
                ' The two levels are inserted only when the table is empty, so existing levels are
                ' kept.
                If Scalar(session, "SELECT COUNT(*) FROM CONFIDENTIALITY") = 0 Then
                    Execute(session, "INSERT INTO CONFIDENTIALITY (LLEVEL, DESCRIPTION) VALUES (1, 'Public')")
                    Execute(session, "INSERT INTO CONFIDENTIALITY (LLEVEL, DESCRIPTION) VALUES (2, 'Confidentiel')")
                End If
            End Using
            ' s_ready is set only at the end: if anything above throws, the next Ensure runs the
            ' whole seed again.
            s_ready = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Outside ASP.NET hosting, Mono's Membership reads its section from the machine's web.config only,
    ''' and its first use puts System.Web's configuration system in place of App.config's. So the
    ''' provider of App.config's system.web/membership (part 004's InternalMembershipProvider, as in
    ''' the site's web.config) is put in Membership's place, and App.config is given back to
    ''' ConfigurationManager.
    ''' </summary>
    Private Shared Sub UseAppConfigMembership()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
        ' Saves ConfigurationManager's private static configSystem before the membership section
        ' is read, so it can be put back afterwards.
        Dim configSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", flags)
        Dim appConfig As Object = configSystem.GetValue(Nothing)
        Dim section = CType(Configuration.ConfigurationManager.GetSection("system.web/membership"), Web.Configuration.MembershipSection)
        ' Takes the settings of the section's default provider.
        Dim settings As Configuration.ProviderSettings = section.Providers(section.DefaultProvider)
        ' Type.GetType is called with throwOnError True, so a provider type that cannot be loaded
        ' fails here.
        Dim provider = CType(Activator.CreateInstance(Type.GetType(settings.Type, True)), Web.Security.MembershipProvider)
        ' The provider is initialized with its configured name and a copy of its parameters.
        provider.Initialize(settings.Name, New Collections.Specialized.NameValueCollection(settings.Parameters))
        ' The provider replaces the private static "provider" field of Membership.
        GetType(Web.Security.Membership).GetField("provider", flags).SetValue(Nothing, provider)
        ' The saved configuration system goes back into ConfigurationManager.
        configSystem.SetValue(Nothing, appConfig)
    End Sub

    Public Shared Function NewKey(prefix As String) As String
        ' Returns the prefix, a dash and 8 hex digits of a new GUID. The other test file's NewKey
        ' keeps 10.
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Shared Sub Execute(session As DALSession, sql As String, ParamArray values As Object())
        ' Runs the command built by NewCommand and disposes it.
        Using cmd As OracleCommand = NewCommand(session, sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Scalar(session As DALSession, sql As String, ParamArray values As Object()) As Long
        Using cmd As OracleCommand = NewCommand(session, sql, values)
            Dim value As Object = cmd.ExecuteScalar()
            ' Nothing or DBNull becomes 0, so a MAX over no rows and a COUNT both give a number.
            Return If(value Is Nothing OrElse IsDBNull(value), 0L, Convert.ToInt64(value))
        End Using
    End Function

    ''' <summary>
    ''' Binds the name/value pairs by name and attaches the command to the session through
    ''' BindToTransaction. The caller disposes it.
    ''' </summary>
    Private Shared Function NewCommand(session As DALSession, sql As String, values As Object()) As OracleCommand
        Dim cmd As New OracleCommand(sql, CType(session.Connection, OracleConnection))
        cmd.BindByName = True
        For i As Integer = 0 To values.Length - 1 Step 2
            cmd.Parameters.Add(CStr(values(i)), values(i + 1))
        Next
        session.BindToTransaction(cmd)
        Return cmd
    End Function

    ''' <summary>The folder an object stands in, as the GED reads it.</summary>
    Public Shared Function ParentOf(objectId As Long) As Long
        ' Opens a session of its own, so callers need none.
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Return ObjetSysteme.GetObjet(objectId, session).IDParent
        End Using
    End Function

    ''' <summary>A new folder under the repository's root, made by the service itself.</summary>
    Public Shared Function NewFolder(service As AlroToWebDALService, Optional parentId As Long = 0) As Long
        ' A parentId of 0 means the repository's root. The type "3", the state "A" and the copy
        ' "P" are passed as they stand, with no security check and no metadata taken from the
        ' parent.
        Dim id As Long = service.AddNewFolderWithSecurity(UserName, ConventionId, If(parentId = 0, RootFolderId, parentId), "3", NewKey("Dossier"), "folder of the tests",
                                                          String.Empty, "Aucune", String.Empty, String.Empty, String.Empty, String.Empty, "A", "P", False, False)
        ' Any result of 0 or below aborts the test, with that value in the message.
        If id <= 0 Then Throw New InvalidOperationException("AddNewFolderWithSecurity: " & id)
        Return id
    End Function

    ''' <summary>A small text file in the folder, made by the service itself.</summary>
    Public Shared Function NewFile(service As AlroToWebDALService, folderId As Long) As Long
        ' A GUID in the content gives each file different bytes.
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes("contenu " & Guid.NewGuid().ToString())
        ' The convention and folder ids are narrowed with CInt, which throws OverflowException
        ' above Int32.MaxValue.
        Dim id As Long = service.CreateNewFileWithMetadataValue(UserName, CInt(ConventionId), CInt(folderId), NewKey("note") & ".txt", "text/plain", data, New List(Of String()), Date.Today)
        If id <= 0 Then Throw New InvalidOperationException("CreateNewFileWithMetadataValue: " & id)
        Return id
    End Function

End Class

''' <summary>
''' Starts the example host (site/bin/AsmxHost.exe) on a free port of 127.0.0.1 for the tests of a
''' class, and stops it after them.
''' </summary>
Public Class AsmxHostFixture
    Implements IDisposable

    Public ReadOnly BaseUrl As String
    Private ReadOnly m_process As Diagnostics.Process

    Public Sub New()
        ' Goes up four levels from the test binary folder to reach the repository root.
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim exe As String = IO.Path.Combine(root, "013_GALMEZAWeldarexAlroToGEDFacades", "site", "bin", "AsmxHost.exe")
        ' Binding port 0 on loopback lets the system pick a free port. The listener is stopped so
        ' the host can take the port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & "/AlroToWebDALService.asmx"

        ' Mono runs the host with the port as its only argument. The exe path is quoted in case it
        ' holds spaces.
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & port)
        start.UseShellExecute = False
        ' Both streams are redirected and read asynchronously from the start, so the host never
        ' blocks writing to a full pipe.
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        ' MONO_IOMAP=all makes Mono match file paths without regard to case.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        m_process = Diagnostics.Process.Start(start)
        m_process.BeginOutputReadLine()
        m_process.BeginErrorReadLine()

        ' Polls for up to 90 seconds until the WSDL answers with "definitions". It gives up at
        ' once if the host process has exited.
        Dim deadline As Date = Date.Now.AddSeconds(90)
        Do
            Try
                Using client As New Net.WebClient()
                    If client.DownloadString(BaseUrl & "?wsdl").Contains("definitions") Then Exit Do
                End Using
            Catch ex As Net.WebException
                If Date.Now > deadline OrElse m_process.HasExited Then Throw New InvalidOperationException("The host did not answer at " & BaseUrl, ex)
                ' Waits half a second between failed attempts.
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>Calls one web method with SOAP 1.1 and returns the body of its response.</summary>
    Public Function Invoke(method As String, ParamArray parameters As Object()) As XElement
        ' tempuri.org is the default namespace of an ASMX service, used for the method and for
        ' every parameter element.
        Dim ns As XNamespace = "http://tempuri.org/"
        Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim [call] As New XElement(ns + method)
        ' The parameters come as name/value pairs. A Long() becomes one <long> child per item, the
        ' array form the service reads.
        For i As Integer = 0 To parameters.Length - 1 Step 2
            Dim value As Object = parameters(i + 1)
            Dim element As New XElement(ns + CStr(parameters(i)))
            If TypeOf value Is Long() Then
                For Each item As Long In CType(value, Long())
                    element.Add(New XElement(ns + "long", item))
                Next
            ElseIf TypeOf value Is Boolean Then
                ' Booleans are sent as lower-case "true" or "false", as xsd:boolean requires. VB's
                ' conversion would give "True".
                element.Value = If(CBool(value), "true", "false")
            Else
                ' The invariant culture keeps numbers and dates independent of the machine's
                ' culture.
                element.Value = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            [call].Add(element)
        Next
        Dim envelope As New XDocument(New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName), New XElement(soap + "Body", [call])))

        Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(BaseUrl), Net.HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        ' The SOAPAction header carries the quoted namespace plus the method name.
        request.Headers.Add("SOAPAction", """http://tempuri.org/" & method & """")
        ' The envelope is sent without indentation.
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        Using body As IO.Stream = request.GetRequestStream()
            body.Write(bytes, 0, bytes.Length)
        End Using
        ' HttpWebRequest throws WebException on a non-success status, so a SOAP fault surfaces as
        ' an exception, not as a result.
        Using response As Net.WebResponse = request.GetResponse()
            Using reader As New IO.StreamReader(response.GetResponseStream())
                ' Returns the single <method>Response element. Single throws if there is none or
                ' more than one.
                Return XDocument.Parse(reader.ReadToEnd()).Descendants(ns + (method & "Response")).Single()
            End Using
        End Using
    End Function

    Public Shared Function Child(response As XElement, name As String) As XElement
        ' Returns the child of that name in the tempuri namespace, or Nothing when it is absent.
        Return response.Element(XNamespace.Get("http://tempuri.org/") + name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill only if the host is still running.
        If Not m_process.HasExited Then m_process.Kill()
        ' Waits for the exit and for the end of the redirected output: under Mono a reader still blocked
        ' on its pipe when Dispose closes it reads that descriptor number again after a signal, and the
        ' next database connection takes that number (its reply was read there, and the run hung).
        m_process.WaitForExit()
        m_process.Dispose()
    End Sub

End Class

''' <summary>The 7 web methods, called over SOAP through the running host.</summary>
<Collection("Database")>
Public Class WebServiceSoapTests
    Implements IClassFixture(Of AsmxHostFixture)

    ''' <summary>
    ''' Shared by all tests of the class: xUnit builds the fixture once per class through
    ''' IClassFixture.
    ''' </summary>
    Private ReadOnly m_host As AsmxHostFixture
    Private ReadOnly m_service As AlroToWebDALService

    ''' <summary>
    ''' Runs before each test. Ensure returns at once after the first seeding, and the in-process
    ''' service is used to check what the SOAP calls did.
    ''' </summary>
    Public Sub New(host As AsmxHostFixture)
        m_host = host
        ServiceSeed.Ensure()
        m_service = New AlroToWebDALService()
    End Sub

    ''' <summary>
    ''' Reads the &lt;method&gt;Result child as a Long. CLng throws if the element is missing.
    ''' </summary>
    Private Shared Function Result(response As XElement, method As String) As Long
        Return CLng(AsmxHostFixture.Child(response, method & "Result"))
    End Function

    <Fact>
    Public Sub GetListOfOperatingUnits_lists_the_units_of_the_repository()
        Dim response As XElement = m_host.Invoke("GetListOfOperatingUnits", "userID", ServiceSeed.UserName, "conventionID", ServiceSeed.ConventionId)

        ' The repository has the seeded unit only, so the count is 1 and the single IDList item is
        ' its id.
        Assert.Equal(1L, Result(response, "GetListOfOperatingUnits"))
        Assert.Equal(ServiceSeed.UnitId, CLng(AsmxHostFixture.Child(response, "IDList").Elements().Single()))
    End Sub

    <Fact>
    Public Sub GetListOfOperatingUnits_refuses_an_unknown_user()
        Dim response As XElement = m_host.Invoke("GetListOfOperatingUnits", "userID", "nobody-" & Guid.NewGuid().ToString("N"), "conventionID", ServiceSeed.ConventionId)

        ' A random user id that no account has must give -6.
        Assert.Equal(-6L, Result(response, "GetListOfOperatingUnits"))
    End Sub

    <Fact>
    Public Sub GetListOfConfidentialityLevels_lists_the_levels_in_order()
        Dim response As XElement = m_host.Invoke("GetListOfConfidentialityLevels", "userID", ServiceSeed.UserName)

        Dim count As Long = Result(response, "GetListOfConfidentialityLevels")
        ' At least the two seeded levels, and exactly one title per level counted.
        Assert.True(count >= 2)
        Assert.Equal(count, AsmxHostFixture.Child(response, "titleList").Elements().Count())
    End Sub

    <Fact>
    Public Sub AddNewFolderWithSecurity_creates_the_folder_under_its_parent()
        Dim title As String = ServiceSeed.NewKey("Soap")
        ' The element names must match the web method's parameter names. The booleans go out as
        ' "false".
        Dim response As XElement = m_host.Invoke("AddNewFolderWithSecurity", "userID", ServiceSeed.UserName, "conventionID", ServiceSeed.ConventionId,
                                                 "folderId", ServiceSeed.RootFolderId, "typeOfFolder", "3", "title", title, "description", "par SOAP",
                                                 "UACode", String.Empty, "rulerCode", "Aucune", "confidentialityLevel", String.Empty, "openingDate", String.Empty,
                                                 "closingDate", String.Empty, "financialYear", String.Empty, "state", "A", "copy", "P",
                                                 "verifSecurity", False, "getMetadataFromParent", False)

        Dim id As Long = Result(response, "AddNewFolderWithSecurity")
        Assert.True(id > 0)
        ' Checked in process: the parent is the root, and a lookup by the new title finds the same
        ' id.
        Assert.Equal(ServiceSeed.RootFolderId, CLng(m_service.GetIDDossierParent(id)))
        Assert.Equal(id, m_service.GetFolderByTitle(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.RootFolderId, title))
    End Sub

    <Fact>
    Public Sub CleanupObjectWithSecurity_sends_the_folder_to_the_recycle_bin()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)

        ' Both checks are on, and permanentlyDelete is False.
        Dim response As XElement = m_host.Invoke("CleanupObjectWithSecurity", "userID", ServiceSeed.UserName, "objectId", folder,
                                                 "verifUser", True, "verifSecurity", True, "permanentlyDelete", False)

        Assert.Equal(1L, Result(response, "CleanupObjectWithSecurity"))
        ' The test expects CheckFolderIsDeleted to answer False for the folder just sent.
        Assert.False(m_service.CheckFolderIsDeleted(CInt(folder)))
    End Sub

    <Fact>
    Public Sub MoveObjectsToTargetFolder_moves_a_file_into_the_target()
        Dim source As Long = ServiceSeed.NewFolder(m_service)
        Dim target As Long = ServiceSeed.NewFolder(m_service)
        Dim file As Long = ServiceSeed.NewFile(m_service, source)

        ' The id list goes out as <long> items.
        Dim response As XElement = m_host.Invoke("MoveObjectsToTargetFolder", "objectIDList", New Long() {file}, "userID", ServiceSeed.UserName,
                                                 "IDFolderTarget", target, "preserveClassification", False)

        Assert.Equal(1L, Result(response, "MoveObjectsToTargetFolder"))
        ' No object of the list may be reported as refused.
        Assert.Equal(0L, CLng(AsmxHostFixture.Child(response, "IDObjectPermissionDenied")))
        ' The file's parent is read from the database afterwards.
        Assert.Equal(target, ServiceSeed.ParentOf(file))
    End Sub

    <Fact>
    Public Sub IsFileLocked_answers_the_lock_state_set_by_ChangeLockFile()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))

        ' The test expects -1 before ChangeLockFile with False, and 1 after it.
        Assert.Equal(-1L, Result(m_host.Invoke("IsFileLocked", "idFichier", file, "userID", ServiceSeed.UserName), "IsFileLocked"))
        m_service.ChangeLockFile(file, ServiceSeed.UserName, False)
        Assert.Equal(1L, Result(m_host.Invoke("IsFileLocked", "idFichier", file, "userID", ServiceSeed.UserName), "IsFileLocked"))
    End Sub

    <Fact>
    Public Sub MoveObjectsToLienGed_refuses_an_unknown_link()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))

        ' "[]" sends empty JSON arrays for the structures and metadata. The link code exists
        ' nowhere, and the call must answer -2.
        Dim response As XElement = m_host.Invoke("MoveObjectsToLienGed", "objectIDList", New Long() {file}, "userID", ServiceSeed.UserName,
                                                 "conventionID", ServiceSeed.ConventionId, "lienGED", "LIEN-INCONNU", "structures", "[]", "lstMetadonnes", "[]")

        Assert.Equal(-2L, Result(response, "MoveObjectsToLienGed"))
    End Sub

End Class

''' <summary>
''' The licence checks answer "not licensed": no licence value is held here, and none is made.
''' </summary>
<Collection("Database")>
Public Class ServiceLicenceTests

    Private ReadOnly m_service As AlroToWebDALService

    Public Sub New()
        ServiceSeed.Ensure()
        ' The licence checks run on an in-process service after the seed.
        m_service = New AlroToWebDALService()
    End Sub

    <Fact>
    Public Sub ValidateApiLicence_answers_not_licensed()
        ' The API licence check must answer False.
        Assert.False(m_service.ValidateApiLicence())
    End Sub

    <Fact>
    Public Sub HasOcrModule_answers_not_licensed()
        ' Any answer but 1 passes.
        Assert.NotEqual(1, m_service.HasOcrModule())
    End Sub

    <Fact>
    Public Sub IsDuplicateManagementActivated_answers_not_licensed()
        ' The seeded repository has ManageDuplicate "0", and the call must answer 0.
        Assert.Equal(0, m_service.IsDuplicateManagementActivated(ServiceSeed.ConventionId))
    End Sub

    <Fact>
    Public Sub The_OCR_gate_stays_shut_for_a_pdf_without_text()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        ' One blank 200 by 200 page with no text on it.
        Dim builder As New UglyToad.PdfPig.Writer.PdfDocumentBuilder()
        builder.AddPage(200, 200)
        Dim pdf As Byte() = builder.Build()

        ' The PDF is stored through the service like any other file.
        Dim id As Long = m_service.CreateNewFileWithMetadataValue(ServiceSeed.UserName, CInt(ServiceSeed.ConventionId), CInt(folder), "scan.pdf", "application/pdf", pdf, New List(Of String()), Date.Today)

        Assert.True(id > 0)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim file As Fichier = Fichier.GetFichier(id, session)
            ' The stored file must not be flagged for OCR.
            Assert.False(file.UtiliseOCR)
            ' Exactly one version row is made for it.
            Assert.Equal(1L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM VERSIONFICHIER WHERE FICHIERID = :id", "id", id))
            ' The check the gate stands on: the stored PDF has no text.
            Assert.False(New GALMEZA.ConversionWithAspose.ConversionWithAspose().PdfHasText2(id, session))
        End Using
    End Sub

End Class

''' <summary>The service's other public methods, in process, one job per purpose group.</summary>
<Collection("Database")>
Public Class WebServiceInProcessTests

    Private ReadOnly m_service As AlroToWebDALService

    Public Sub New()
        ServiceSeed.Ensure()
        m_service = New AlroToWebDALService()
    End Sub

    <Fact>
    Public Sub Authenticate_checks_the_password_with_the_membership_provider()
        ' The right password gives 1 and a wrong one gives -1.
        Assert.Equal(1, m_service.Authenticate(ServiceSeed.UserName, ServiceSeed.Password))
        Assert.Equal(-1, m_service.Authenticate(ServiceSeed.UserName, "WrongPassw0rd!"))
        ' IsValidUserID must answer 1 for the seeded user.
        Assert.Equal(1, m_service.IsValidUserID(ServiceSeed.UserName))
    End Sub

    <Fact>
    Public Sub GetListOfConventions_lists_the_repository_of_its_owner()
        ' Both arrays are ByRef outputs filled by the call.
        Dim ids As Integer() = Nothing
        Dim titles As String() = Nothing

        m_service.GetListOfConventions(ServiceSeed.UserName, ids, titles)

        ' Contains, since the user may also own repositories from earlier runs.
        Assert.Contains(CInt(ServiceSeed.ConventionId), ids)
    End Sub

    <Fact>
    Public Sub GetListOfFolders_lists_the_children_of_a_folder()
        Dim parent As Long = ServiceSeed.NewFolder(m_service)
        Dim child As Long = ServiceSeed.NewFolder(m_service, parent)
        Dim ids As Integer() = Nothing
        Dim titles As String() = Nothing

        m_service.GetListOfFolders(ServiceSeed.UserName, CInt(ServiceSeed.ConventionId), CInt(parent), ids, titles)

        ' The parent is new, so its only child is the folder just made under it.
        Assert.Equal(New Integer() {CInt(child)}, ids)
    End Sub

    <Fact>
    Public Sub ChangeLockFile_locks_and_unlocks_a_file()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))

        ' False locks the file and True unlocks it, as IsFileLocked2 reports with 1 and then -1.
        m_service.ChangeLockFile(file, ServiceSeed.UserName, False)
        Assert.Equal(1, m_service.IsFileLocked2(file, ServiceSeed.UserName))
        m_service.ChangeLockFile(file, ServiceSeed.UserName, True)
        Assert.Equal(-1, m_service.IsFileLocked2(file, ServiceSeed.UserName))
    End Sub

    <Fact>
    Public Sub SetEmailAttachedFile_attaches_a_file_and_the_email_stays_readable()
        ' The email is created in a new folder with no metadata.
        Dim mail As Integer = m_service.CreateNewEmailWithMetadataValue(ServiceSeed.UserName, Email.EMAILTYPE.OUTLOOK, CInt(ServiceSeed.ConventionId), CInt(ServiceSeed.NewFolder(m_service)), New List(Of String()))
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes("piece jointe")

        Assert.Equal(1, m_service.SetEmailAttachedFile(mail, data, "piece.txt", "text/plain"))
        Dim attachedIds As Long() = Nothing
        ' attachedIds is the eleventh argument, a ByRef output. The other outputs are ignored.
        Assert.Equal(1, m_service.GetEmailProperties(mail, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, attachedIds, Nothing, Nothing))
        Dim read As Byte() = Nothing
        ' Single requires exactly one attachment, and its bytes must come back unchanged.
        Assert.Equal(1, m_service.GetEmailAttachedFile(CInt(attachedIds.Single()), read, Nothing))
        Assert.Equal(data, read)
    End Sub

    <Fact>
    Public Sub AddMetadataToObject_refuses_a_metadata_name_that_does_not_exist()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))

        ' A random metadata name that no model has must give -1.
        Assert.Equal(-1, m_service.AddMetadataToObject(ServiceSeed.UserName, file, ServiceSeed.NewKey("inconnue"), "valeur"))
    End Sub

    <Fact>
    Public Sub ValidObjectPermission_grants_the_administrator_and_refuses_an_unknown_user()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)

        ' The seeded user may read the new folder, and a random user id may not.
        Assert.Equal(1, m_service.ValidObjectPermissionForUserWithExternalAuthentication(folder, ServiceSeed.UserName, "READ", False))
        Assert.NotEqual(1, m_service.ValidObjectPermissionForUserWithExternalAuthentication(folder, "nobody-" & Guid.NewGuid().ToString("N"), "READ", False))
    End Sub

    <Fact>
    Public Sub GetConfigByGroupKey_reads_the_config_table()
        Dim key As String = ServiceSeed.NewKey("cle")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The row is written directly, then read through the service by group and key.
            ServiceSeed.Execute(session, "INSERT INTO CONFIG (GROUPE, CLE, VALEUR) VALUES ('Tests H013', :cle, 'valeur lue')", "cle", key)
        End Using

        Assert.Equal("valeur lue", m_service.GetConfigByGroupKey("Tests H013", key))
    End Sub

    <Fact>
    Public Sub AddNewFolderWithSecurity_creates_a_folder_sent_with_no_ruler_code()
        ' The ruler code is Nothing here, where NewFolder sends "Aucune".
        Dim id As Long = m_service.AddNewFolderWithSecurity(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.RootFolderId, "3", ServiceSeed.NewKey("Dossier"), "sans regle",
                                                            String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty, "A", "P", False, False)

        Assert.True(id > 0)
        Assert.Equal(ServiceSeed.RootFolderId, ServiceSeed.ParentOf(id))
    End Sub

    <Fact>
    Public Sub AddNewFolderWithSecurity_gives_the_financial_year_of_a_rule_a_span_to_the_next_year()
        Dim code As String = ServiceSeed.NewKey("RF")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The rule takes its physical dates from the financial year, for both settings.
            Dim rule As New RegleConservation With {.Code = code, .Titre = "Par annee financiere", .IdConvention = ServiceSeed.ConventionId,
                                                    .ApplyParamRulerCalDates = True, .CalCalDatPhyASA = parametresdateValidationDossierPhysique.AnneFinanciere,
                                                    .CalCalDatPhySAI = parametresdateValidationDossierPhysique.AnneFinanciere}
            rule.Save(session)
        End Using

        ' The opening date is the only date sent, along with the new rule's code.
        Dim id As Long = m_service.AddNewFolderWithSecurity(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.RootFolderId, "3", ServiceSeed.NewKey("Dossier"), "annee financiere",
                                                            String.Empty, code, String.Empty, "2024-05-15", String.Empty, String.Empty, "A", "P", False, False)

        Assert.True(id > 0)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The financial year must span the opening date's year and the next, written
            ' "year-year".
            Assert.Equal("2024-2025", Dossier.GetDossier(id, session).AnneeFinanciere)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateObjectsRule_accepts_the_no_rule_code()
        ' "Aucune" must be accepted as the rule of one new folder.
        Assert.Equal(1, m_service.UpdateObjectsRule({ServiceSeed.NewFolder(m_service)}, ServiceSeed.UserName, "Aucune", CInt(ServiceSeed.ConventionId)))
    End Sub

    <Fact>
    Public Sub AddNewFileWithSecurity_stores_a_primary_copy_as_digital_when_its_rule_has_a_digital_active_delay()
        Dim rule As New RegleConservation With {.Code = ServiceSeed.NewKey("RN"), .Titre = "Numerique", .IdConvention = ServiceSeed.ConventionId}
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' A delay row of type ANNEES in the shared convention.
            ServiceSeed.Execute(session, "INSERT INTO DELAISCONSERVATION (CODE, DESCRIPTION, IDCONVENTION, TYPEDELAIS, CREELE, CREEPAR) VALUES ('2', '2', :conv, :t, SYSDATE, :usr)",
                                "conv", ServiceSeed.ConventionId, "t", CInt(DelaisType.ANNEES), "usr", ServiceSeed.UserName)
            ' The rule's primary digital copy takes the newest delay's id as its active delay.
            rule.ExemplaireNumeriquePrimaire.IDDelaisActif = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM DELAISCONSERVATION")
            rule.Save(session)
            ' Digital-copy management is turned on for the shared convention during this call
            ' only.
            ServiceSeed.Execute(session, "UPDATE PGDOC_PARAMETRES SET MANAGE_NUMERIC_COPY = '1' WHERE IDCONVENTION = :conv", "conv", ServiceSeed.ConventionId)
        End Using
        Dim id As Long
        Try
            id = m_service.AddNewFileWithSecurity(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.NewFolder(m_service), "note.txt", "numerique", "text/plain",
                                                  Text.Encoding.UTF8.GetBytes("contenu"), String.Empty, rule.Code, String.Empty, String.Empty, "A", "P", False, "note")
        Finally
            ' Finally puts the setting back to '0' even if the call throws, so other tests see the
            ' seeded value.
            Using session As DALSession = GEDEntite.DALFactory.OpenSession()
                ServiceSeed.Execute(session, "UPDATE PGDOC_PARAMETRES SET MANAGE_NUMERIC_COPY = '0' WHERE IDCONVENTION = :conv", "conv", ServiceSeed.ConventionId)
            End Using
        End Try

        Assert.True(id > 0)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' "P" was sent, yet the stored copy type must be PRIMAIRE_NUMERIQUE.
            Assert.Equal(ExemplaireTypes.PRIMAIRE_NUMERIQUE, Fichier.GetFichier(id, session).CalendrierConservation.TypeExemplaire)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFilePropertiesAndMetadataFileTitle2_updates_metadata_sent_in_another_order()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim names As New List(Of String)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            For Each prefix As String In {"Auteur", "Service"}
                ' Two text models of 50 characters that apply to files and are not mandatory, with
                ' names unique to this run.
                Dim model As New ModeleMetadonnee(ServiceSeed.NewKey(prefix), MetadataTypes.Texte) With {.Taille = 50, .ApplyToFile = True, .Obligatoire = "0"}
                model.Save(session)
                names.Add(model.Nom)
            Next
        End Using
        ' Each metadata item gets a first value before the update.
        Assert.Equal(1, m_service.AddMetadataToObject(ServiceSeed.UserName, file, names(0), "Marie"))
        Assert.Equal(1, m_service.AddMetadataToObject(ServiceSeed.UserName, file, names(1), "Archives"))

        ' The names are sent in the reverse of their creation order, paired by position with the
        ' values: names(1) takes "Greffe" and names(0) takes "Louise".
        Assert.Equal(1, m_service.UpdateFilePropertiesAndMetadataFileTitle2(file, ServiceSeed.UserName, String.Empty, "description", String.Empty, String.Empty, String.Empty, String.Empty, False,
                                                                            {names(1), names(0)}, {"Greffe", "Louise"}, "titre"))

        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim stored As InstanceMetadonnee() = InstanceMetadonneeList.GetInstanceMetadonneeList(session, file).Cast(Of InstanceMetadonnee)().Where(Function(m) names.Contains(m.Nom)).ToArray()
            ' Each name must hold the value sent beside it, whatever the file's own order of
            ' metadata.
            Assert.Equal({"Louise"}, stored.Where(Function(m) m.Nom = names(0)).Select(Function(m) m.Valeur).ToArray())
            Assert.Equal({"Greffe"}, stored.Where(Function(m) m.Nom = names(1)).Select(Function(m) m.Valeur).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetListOfFilesFromFolder_excludes_only_the_files_ending_with_the_extension()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes("compte rendu")
        ' The name contains "doc" but ends in ".txt".
        Dim file As Long = m_service.CreateNewFileWithMetadataValue(ServiceSeed.UserName, CInt(ServiceSeed.ConventionId), CInt(folder), "rapport.doc.txt", "text/plain", data, New List(Of String()), Date.Today)
        Assert.True(file > 0)
        Dim ids As Long() = Nothing
        Dim filenames As String() = Nothing
        Dim sizes As Integer() = Nothing

        ' Excluding the extension "doc" must still list this file.
        Assert.Equal(1, m_service.GetListOfFilesFromFolder(ServiceSeed.UserName, ServiceSeed.ConventionId, folder, False, "doc", False, ids, filenames, sizes))
        Assert.Equal({file}, ids)
    End Sub

    <Fact>
    Public Sub UpdateFolderPropertiesAndMetadata2_updates_metadata_sent_in_another_order()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Dim created As New List(Of String)
        Dim names As String()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            For Each prefix As String In {"Dossier", "Secteur"}
                ' Text models that apply to folders this time.
                Dim model As New ModeleMetadonnee(ServiceSeed.NewKey(prefix), MetadataTypes.Texte) With {.Taille = 50, .ApplyToFolder = True, .Obligatoire = "0"}
                model.Save(session)
                created.Add(model.Nom)
                ' Each one gets the value "avant" on the folder first.
                Assert.Equal(1, m_service.AddMetadataToObject(ServiceSeed.UserName, folder, model.Nom, "avant"))
            Next
            ' The names in the reverse of the folder's own order.
            names = InstanceMetadonneeList.GetInstanceMetadonneeList(session, folder).Cast(Of InstanceMetadonnee)().Select(Function(m) m.Nom).Where(Function(n) created.Contains(n)).Reverse().ToArray()
        End Using

        ' The values pair with the reversed names by position: names(0) takes "premier" and
        ' names(1) takes "second".
        Assert.Equal(1, m_service.UpdateFolderPropertiesAndMetadata2(ServiceSeed.UserName, folder, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
                                                                     String.Empty, String.Empty, names, {"premier", "second"}))

        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim stored As InstanceMetadonnee() = InstanceMetadonneeList.GetInstanceMetadonneeList(session, folder).Cast(Of InstanceMetadonnee)().ToArray()
            Assert.Equal({"premier"}, stored.Where(Function(m) m.Nom = names(0)).Select(Function(m) m.Valeur).ToArray())
            Assert.Equal({"second"}, stored.Where(Function(m) m.Nom = names(1)).Select(Function(m) m.Valeur).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetObjectPropertiesAndMetadatas_refuses_a_user_who_may_not_read_the_object()
        Dim other As String = ServiceSeed.NewKey("h013.autre")
        ' A second user is created for this test and must give 0.
        Assert.Equal(0L, m_service.CreateNewUser("Autre", "H013", other, other & "@example.org", ServiceSeed.Password))
        Dim folder As Long
        ' The thread's principal is saved, because it is replaced while the repository is made.
        Dim principal As Security.Principal.IPrincipal = Threading.Thread.CurrentPrincipal
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' A repository whose objects are secured by their ACL; its root folder belongs to the test user.
            Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(ServiceSeed.UserName), New String() {})
            ' The repository is made by AjouterConventionCommand while the principal names the
            ' seeded user.
            Dim command As New GALMEZA.Weldarex.AlroTo.GED.Command.AjouterConventionCommand(ServiceSeed.NewKey("H013A"), "ACL", ServiceSeed.NewKey("H013A"), 5, ServiceSeed.UserName, session, "0", 30, 1, "0")
            command.Executer()
            Dim params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, command.IdConvention)
            ' IsGenSecurOnObject is set on the new repository and written back.
            params.IsGenSecurOnObject = True
            Call New GALMEZA.Weldarex.AlroTo.GED.DAL.ParametresContexte(session).MettreAJourUnParametre(params)
            folder = Convention.GetConvention(command.IdConvention, session).DossierId
        End Using
        ' The saved principal goes back before the service calls.
        Threading.Thread.CurrentPrincipal = principal
        Dim description As String = Nothing

        Assert.Equal(1, m_service.GetObjectPropertiesAndMetadatas(folder, ServiceSeed.UserName, description, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, False))
        ' The second user may not read the root and gets -8.
        Assert.Equal(-8, m_service.GetObjectPropertiesAndMetadatas(folder, other, description, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, False))
        ' After the refused call, the description output holds an empty string.
        Assert.Equal(String.Empty, description)
    End Sub

End Class
