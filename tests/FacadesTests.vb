Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Parameters
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.EVDAVEL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Council

' Part 013's facades and CMISService on the Oracle back-end (the private MariaDB of
' scripts/start-db.sh), from the rows of ServiceSeed (WebServiceTests.vb).

''' <summary>CMISService: an object, its children and its parent, and a new folder.</summary>
<Collection("Database")>
Public Class CMISServiceTests

    ''' <summary>
    ''' One DAL service per test instance; xUnit builds a new instance of the class for each test,
    ''' so nothing held here outlives a single test.
    ''' </summary>
    Private ReadOnly m_service As AlroToWebDALService

    ''' <summary>
    ''' Runs before every test. ServiceSeed.Ensure comes first so the seeded user, repository and
    ''' root folder exist before the service or any CMISService call looks them up.
    ''' </summary>
    Public Sub New()
        ServiceSeed.Ensure()
        m_service = New AlroToWebDALService()
    End Sub

    ''' <summary>
    ''' The folder title comes from ServiceSeed.NewKey, so the Titre read back must be this folder's
    ''' own title and not one left by an earlier run.
    ''' </summary>
    <Fact>
    Public Sub AddNewFolder_creates_a_folder_that_GetObject_returns()
        Dim title As String = ServiceSeed.NewKey("Cmis")

        ' The result goes through CLng, so the call must hand back something convertible to a
        ' numeric object id. A value that cannot convert throws InvalidCastException here, before
        ' any assertion runs. The string arguments are passed exactly as the service expects them;
        ' "Aucune" is the ruler code that the later test replaces with Nothing.
        Dim id As Long = CLng(CMISService.AddNewFolder(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.RootFolderId, "3", title, "par CMIS",
                                                       String.Empty, "Aucune", String.Empty, String.Empty, String.Empty, String.Empty, "A", "P"))

        ' A positive id only shows that a row was made. Reading it back through GetObject with the
        ' same user and repository checks that the folder can be reached and that the title was
        ' stored.
        Assert.True(id > 0)
        Dim folder As GEDObjet = CMISService.GetObject(ServiceSeed.UserName, ServiceSeed.ConventionId, id)
        Assert.Equal(title, folder.Titre)
    End Sub

    ''' <summary>
    ''' Both folders are new, so the parent has exactly one child. That is what lets the next
    ''' assertion compare against an exact one-element array instead of a containment check.
    ''' </summary>
    <Fact>
    Public Sub GetChildren_and_GetFolderParent_walk_the_tree()
        ' With no parent argument, ServiceSeed.NewFolder creates the folder in its default place.
        ' The second call passes parent, so child becomes that folder's only child.
        Dim parent As Long = ServiceSeed.NewFolder(m_service)
        Dim child As Long = ServiceSeed.NewFolder(m_service, parent)

        ' GetChildren takes the repository and parent ids as strings, unlike GetObject, which
        ' takes a Long. CStr turns the numeric ids into the form this call expects.
        Dim children As DetailParentListe = CMISService.GetChildren(ServiceSeed.UserName, CStr(ServiceSeed.ConventionId), CStr(parent))

        ' The result is cast to GEDObjet before projecting IDs, because DetailParentListe is read
        ' here as a non-generic list of objects. Comparing whole arrays also fails if a duplicate
        ' or stray child is returned.
        Assert.Equal(New Long() {child}, children.Cast(Of GEDObjet)().Select(Function(o) o.ID).ToArray())
        ' The walk goes upward from the child. GetFolderParent must return an object whose ID is
        ' the folder created first.
        Assert.Equal(parent, CMISService.GetFolderParent(CStr(ServiceSeed.ConventionId), CStr(child)).ID)
    End Sub

    ''' <summary>
    ''' A folder sent to the recycle bin must not be readable through CMISService.GetObject, even
    ''' though its row was not purged.
    ''' </summary>
    <Fact>
    Public Sub GetObject_returns_nothing_for_an_object_in_the_recycle_bin()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        ' The boolean flags are passed exactly as the service expects for a move to the recycle
        ' bin. After this call the folder exists only in the bin.
        m_service.CleanupObjectWithSecurity(ServiceSeed.UserName, folder, True, True, False)

        ' Nothing, not an exception, is the expected answer for an object in the bin.
        Assert.Null(CMISService.GetObject(ServiceSeed.UserName, ServiceSeed.ConventionId, folder))
    End Sub

    ''' <summary>
    ''' Same call as the first test, except that the ruler code is Nothing instead of a string. The
    ''' folder must still be created, and created under the root folder given.
    ''' </summary>
    <Fact>
    Public Sub AddNewFolder_creates_a_folder_sent_with_no_ruler_code()
        Dim id As Long = CLng(CMISService.AddNewFolder(ServiceSeed.UserName, ServiceSeed.ConventionId, ServiceSeed.RootFolderId, "3", ServiceSeed.NewKey("Cmis"), "sans regle",
                                                       String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty, "A", "P"))

        Assert.True(id > 0)
        ' ParentOf reads the stored parent, so this confirms the folder was filed where it was
        ' asked to be and not only that an id came back.
        Assert.Equal(ServiceSeed.RootFolderId, ServiceSeed.ParentOf(id))
    End Sub

End Class

''' <summary>
''' The approval mails of FileObjectTrustModelFacade, made from the templates of the site's Templates
''' folder and sent to a small SMTP sink on a free port of 127.0.0.1.
''' </summary>
<Collection("Database")>
Public Class FileObjectTrustModelFacadeMailTests
    Implements IDisposable

    ''' <summary>
    ''' Opened per test like the other classes; it only creates the file and folder that receive the
    ''' approval circuit.
    ''' </summary>
    Private ReadOnly m_service As AlroToWebDALService
    ''' <summary>
    ''' Field initializers run before the constructor body, so the listener is already bound to its
    ''' port when the constructor reads m_sink.Port for the SMTP settings.
    ''' </summary>
    Private ReadOnly m_sink As New SmtpSink()
    ''' <summary>
    ''' Captured in a field initializer, so it holds the thread's principal from before the
    ''' constructor replaces it. Dispose puts this value back so later tests do not run as the
    ''' seeded user.
    ''' </summary>
    Private ReadOnly m_principal As Security.Principal.IPrincipal = Threading.Thread.CurrentPrincipal

    ''' <summary>
    ''' Order matters: templates, SMTP settings and the principal must all be in place before a test
    ''' calls Approve or Disapprove. Those calls read them while building and sending the mail.
    ''' </summary>
    Public Sub New()
        ServiceSeed.Ensure()
        m_service = New AlroToWebDALService()
        ' Four levels up from the test binaries' base directory is taken as the solution root. The
        ' templates are then looked up in the facades project's site folder under it.
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        PGTemplate.InitialiseRepertoire(IO.Path.Combine(root, "013_GALMEZAWeldarexAlroToGEDFacades", "site", "Templates"))
        ' Each of these three settings is overwritten in memory for this test instance. The mail
        ' goes to the loopback sink on the port it was given, with a fixed sender address.
        Configuration.ConfigurationManager.AppSettings("ServeurSMTP") = "127.0.0.1"
        Configuration.ConfigurationManager.AppSettings("PortSMTP") = CStr(m_sink.Port)
        Configuration.ConfigurationManager.AppSettings("AdresseEnvoyeur") = "ged@example.org"
        ' The signed-in user acts for himself.
        Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(ServiceSeed.UserName), New String() {})
    End Sub

    ''' <summary>
    ''' Undoes the constructor in reverse. Principal first, then the settings are reloaded from the
    ''' configuration file, which discards the in-memory overrides; then the template folder is
    ''' reset and finally the sink is stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentPrincipal = m_principal
        Configuration.ConfigurationManager.RefreshSection("appSettings")
        ' An empty path clears the template folder set in the constructor, so later tests cannot
        ' pick up these templates by accident.
        PGTemplate.InitialiseRepertoire(String.Empty)
        m_sink.Dispose()
    End Sub

    ''' <summary>
    ''' Two levels, both held by the same user, so the mail for the next level goes back to the
    ''' signed-in user. The expected greeting and sender therefore both use that user's name.
    ''' </summary>
    <Fact>
    Public Sub Approve_mails_the_next_level_the_filled_subject_and_body()
        ' A file in a new folder, so the approval rows inserted below are the only ones on it.
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim title As String, code As String, name As String
        ' One session for the whole setup, the reads and the Approve call. The expected subject
        ' and body are built from the same title, repository code and user name the facade reads.
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim user As UserData = UserData.GetUser(session, ServiceSeed.UserName, 0, 0, False)
            ' lines(0) is taken as the first level's line. The order comes from GetTrustList
            ' inside NewCircuit.
            Dim lines As List(Of Long) = NewCircuit(session, file, user.IdUser, 2)
            title = ObjetSysteme.GetObjet(file, session).Titre
            code = Convention.GetConvention(ServiceSeed.ConventionId, session).Code
            name = user.Nom

            ' Approves the first line as the user himself. The URL argument is not what the
            ' expected body contains: the test expects the facade to build the file consultation
            ' link itself, from the file id and the approval tab.
            Call New FileObjectTrustModelFacade().Approve(user.IdUser, lines(0), "http://ged/formviewer.aspx?mode=2", session, False, user.IdUser, False)
        End Using

        ' Blocks for up to thirty seconds until the sink has the DATA section, then parses it as a
        ' MIME message.
        Dim mail As MimeKit.MimeMessage = m_sink.Received()
        ' The subject template is expected to be filled with the file title and, in parentheses,
        ' the repository code.
        Assert.Equal("Approbation demandée : " & title & " (" & code & ")", mail.Subject)
        ' The sink ends every received line with CRLF, so CRLF is folded to LF before comparing
        ' with the LF-joined expected text. The trailing LF stands for the last line's own ending.
        Assert.Equal("Bonjour " & name & "," & vbLf & vbLf & "le fichier « " & title & " » du dépôt " & code & ", de " & name & ", attend votre approbation :" & vbLf &
                     "http://ged/consultationfichier.aspx?ID=" & file & "&ActiveTab=Approbation" & vbLf, mail.TextBody.Replace(vbCrLf, vbLf))
    End Sub

    ''' <summary>
    ''' One level is enough here: disapproval does not move to a next approver, and the subject is
    ''' passed in by the caller.
    ''' </summary>
    <Fact>
    Public Sub Disapprove_mails_the_given_subject_and_the_filled_body()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim title As String, code As String
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim lines As List(Of Long) = NewCircuit(session, file, UserData.GetUser(session, ServiceSeed.UserName, 0, 0, False).IdUser, 1)
            title = ObjetSysteme.GetObjet(file, session).Titre
            code = Convention.GetConvention(ServiceSeed.ConventionId, session).Code

            ' Passed in order: the line, the file, the user, an author address, an empty copy
            ' field, the subject, the comment, two string flags and a URL. The test checks only
            ' that the subject is used as given and that the comment reaches the body.
            Call New FileObjectTrustModelFacade().Disapprove(lines(0), file, ServiceSeed.UserName, "auteur@example.org", String.Empty, "Formulaire refusé",
                                                             "Il manque la signature.", "1", "0", "http://ged/formviewer.aspx", session)
        End Using

        Dim mail As MimeKit.MimeMessage = m_sink.Received()
        ' The subject comes back exactly as given, with no template applied to it.
        Assert.Equal("Formulaire refusé", mail.Subject)
        ' The body is the filled template: a sentence naming the file and repository, the
        ' reviewer's comment set off by blank lines, then the file link with only the file id, no
        ' tab.
        Assert.Equal("Le fichier « " & title & " » du dépôt " & code & " a été désapprouvé." & vbLf & vbLf & "Il manque la signature." & vbLf & vbLf &
                     "http://ged/consultationfichier.aspx?ID=" & file & vbLf, mail.TextBody.Replace(vbCrLf, vbLf))
    End Sub

    ''' <summary>An approval circuit of the file: one pending line per level, all for the given user; their ids by level.</summary>
    Private Shared Function NewCircuit(session As DALSession, file As Long, idUser As Long, levels As Integer) As List(Of Long)
        ' One row per level, with NUMBERSORT equal to the level. For levels = 2, two rows are
        ' inserted, sorted 1 and 2, both for idUser. IDMODEL and the delegate are 0 and the rank
        ' is '0', so no approval model is involved.
        For level As Integer = 1 To levels
            ServiceSeed.Execute(session, "INSERT INTO CSP_FICHIERTRUSTMODEL (IDOBJECT, IDMODEL, IDUSER, NUMBERSORT, IDDELEGATEUSERAPPROVING, RANKLEVELAPPROVER) VALUES (:o, 0, :u, :n, 0, '0')",
                                "o", file, "u", idUser, "n", level)
        Next
        ' The ids are read back through the facade rather than with SQL, so callers get exactly
        ' the line ids that Approve and Disapprove will look up.
        Return New FileObjectTrustModelFacade().GetTrustList(file, session).Select(Function(l) l.Id).ToList()
    End Function

    ''' <summary>An SMTP server for one message on a free port of 127.0.0.1; every network wait has a timeout.</summary>
    Private NotInheritable Class SmtpSink
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the operating system pick any free loopback port. The chosen port can only
        ''' be read after Start.
        ''' </summary>
        Private ReadOnly m_listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ''' <summary>
        ''' Completes with the DATA text once a client has sent QUIT or closed the connection. It
        ''' faults if accepting or reading fails.
        ''' </summary>
        Private ReadOnly m_message As Threading.Tasks.Task(Of String)

        ''' <summary>
        ''' Start must come before Task.Run. Serve calls AcceptTcpClient on this listener, and Port
        ''' must be readable as soon as the object exists.
        ''' </summary>
        Public Sub New()
            m_listener.Start()
            m_message = Threading.Tasks.Task.Run(AddressOf Serve)
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                ' After Start, LocalEndpoint carries the port the system assigned in place of the
                ' 0 that was asked for.
                Return CType(m_listener.LocalEndpoint, Net.IPEndPoint).Port
            End Get
        End Property

        ''' <summary>The message the sink took (DATA, unstuffed).</summary>
        Public Function Received() As MimeKit.MimeMessage
            ' The timeout turns a mail that never arrives into a failed assertion with a message
            ' instead of a hung test. If Serve threw, Wait rethrows the error wrapped in an
            ' AggregateException.
            Assert.True(m_message.Wait(TimeSpan.FromSeconds(30)), "No mail reached the SMTP sink.")
            ' The collected text is turned back into UTF-8 bytes, because MimeMessage.Load reads a
            ' stream, not a string.
            Return MimeKit.MimeMessage.Load(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(m_message.Result)))
        End Function

        Private Function Serve() As String
            ' Stopping the listener (Dispose) ends a wait for a client that never comes.
            Using client As Net.Sockets.TcpClient = m_listener.AcceptTcpClient()
                ' Without these timeouts a client that stops talking mid-dialogue would block this
                ' task, and so Received, forever. With them, a stalled read or write throws after
                ' thirty seconds.
                client.ReceiveTimeout = 30000
                client.SendTimeout = 30000
                ' The reader decodes UTF-8 so accented subject and body text is kept. The replies
                ' below are plain ASCII.
                Dim reader As New IO.StreamReader(client.GetStream(), Text.Encoding.UTF8)
                ' AutoFlush sends each reply at once, so the client is never left waiting on a
                ' buffered line. NewLine is CRLF because SMTP replies end that way.
                Dim writer As New IO.StreamWriter(client.GetStream(), Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                ' Holds only what arrives between DATA and the lone dot. Command lines are
                ' answered but never stored.
                Dim data As New Text.StringBuilder()
                ' The 220 greeting must go out before the client sends its first command.
                writer.WriteLine("220 sink")
                Dim line As String = reader.ReadLine()
                ' Stops on QUIT, in any case, or when ReadLine returns Nothing because the client
                ' closed the stream. Every other command line goes through this loop.
                While line IsNot Nothing AndAlso Not line.ToUpperInvariant().StartsWith("QUIT")
                    ' After the 354 reply, lines are read until one is exactly a single dot. A
                    ' closed stream also ends the message, with whatever was read so far.
                    If line.ToUpperInvariant().StartsWith("DATA") Then
                        writer.WriteLine("354 end with .")
                        line = reader.ReadLine()
                        While line IsNot Nothing AndAlso line <> "."
                            ' Removes one leading dot, the reverse of the dot-stuffing a client
                            ' applies to lines that start with a dot: "..x" becomes ".x". Every
                            ' line, the last included, gets a CRLF.
                            data.Append(If(line.StartsWith("."), line.Substring(1), line)).Append(vbCrLf)
                            line = reader.ReadLine()
                        End While
                    End If
                    ' One reply serves both roles. Any command other than DATA, such as EHLO, MAIL
                    ' or RCPT, gets 250, and after a DATA section the same 250 accepts the
                    ' message.
                    writer.WriteLine("250 ok")
                    line = reader.ReadLine()
                End While
                ' Sent on QUIT, and also when the client has already closed, in which case the
                ' write may fail and fault the task.
                writer.WriteLine("221 bye")
                ' If a client sent DATA more than once, their sections would come back joined into
                ' one string.
                Return data.ToString()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener makes a pending AcceptTcpClient throw, which ends Serve's task
            ' as the comment there says.
            m_listener.Stop()
        End Sub
    End Class

End Class

''' <summary>The facades of part 013, one main job each.</summary>
<Collection("Database")>
Public Class FacadesTests

    ''' <summary>
    ''' Opened per test, as in the other classes; most tests here use it only to create folders and
    ''' files through ServiceSeed.
    ''' </summary>
    Private ReadOnly m_service As AlroToWebDALService

    ''' <summary>
    ''' ServiceSeed.Ensure comes first so the seeded repository, root folder, classification code
    ''' and user exist before any helper uses them.
    ''' </summary>
    Public Sub New()
        ServiceSeed.Ensure()
        m_service = New AlroToWebDALService()
    End Sub

    ''' <summary>
    ''' ServiceSeed.NewFile creates the file with its first version. One more version is therefore
    ''' expected to bring the stored count to two.
    ''' </summary>
    <Fact>
    Public Sub ObjectFacade_AddNewFileVersion_adds_a_version_to_the_file()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim content As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("seconde version"))

        ' The content is passed as an open stream positioned at its start; the facade reads the
        ' bytes of the new version from it.
        Call New ObjectFacade().AddNewFileVersion(CStr(file), ServiceSeed.UserName, "txt", "txt", content)

        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' ServiceSeed.Scalar returns a Long, hence 2L. The count is taken by file id, so
            ' versions of other files do not matter.
            Assert.Equal(2L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM VERSIONFICHIER WHERE FICHIERID = :id", "id", file))
        End Using
    End Sub

    ''' <summary>
    ''' Without an OCR licence, AddOcrVersion must leave the file alone. The count stays at the
    ''' single version that NewFile made.
    ''' </summary>
    <Fact>
    Public Sub ObjectFacade_AddOcrVersion_adds_nothing_without_a_licence()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))

        ' A relative OCR tool path is enough, because the test expects no version to be made and
        ' so no tool to be run.
        Call New ObjectFacade().AddOcrVersion(file, ServiceSeed.UserName, "OCR\bin")

        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Assert.Equal(1L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM VERSIONFICHIER WHERE FICHIERID = :id", "id", file))
        End Using
    End Sub

    ''' <summary>
    ''' The record is tied to a file, so it can later be found through that file, its owner object.
    ''' </summary>
    <Fact>
    Public Sub FicheDescriptiveFacade_saves_a_record_found_by_its_owner()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim facade As New FicheDescriptiveFacade()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim fiche As New FicheDescriptive()
            ' Fills the new record for this file before the audit fields are set. Save below needs
            ' both the file link and the creator and modifier names.
            facade.CreerFicheDescriptiveFichier(fiche, file, session)
            fiche.CreerPar = ServiceSeed.UserName
            fiche.ModifiePar = ServiceSeed.UserName
            ' An empty metadata list saves the record with no metadata values. Save is expected to
            ' give the record its ID, which the lookup below must match.
            facade.Save(fiche, New InstanceMetadonneeList(), session)

            Assert.Equal(fiche.ID, facade.GetByObjetProprietaire(session, file).ID)
        End Using
    End Sub

    ''' <summary>
    ''' The counts are taken before the inserts, so the test holds whatever parameter rows are
    ''' already stored. Only the change is checked.
    ''' </summary>
    <Fact>
    Public Sub Parameter_facades_count_the_active_parameters_only()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim office As Integer = New OfficePropertiesParametersFacade().GetNbrActiveMetadataOfficeParameters(session)
            Dim pdf As Integer = New PdfPropertiesParametersFacade().GetNbrActiveMetadataPdfParameters(session)
            ' Two office rows, one enabled and one disabled. An increase of exactly one shows the
            ' disabled row is not counted; names come from NewKey so they do not collide with
            ' stored names.
            ServiceSeed.Execute(session, "INSERT INTO PGDOC_PARAMETRES_OFFICE (NAME, ENABLED) VALUES (:n, 1)", "n", ServiceSeed.NewKey("Author"))
            ServiceSeed.Execute(session, "INSERT INTO PGDOC_PARAMETRES_OFFICE (NAME, ENABLED) VALUES (:n, 0)", "n", ServiceSeed.NewKey("Title"))
            ' One enabled PDF row, so the PDF count must also grow by one.
            ServiceSeed.Execute(session, "INSERT INTO PGDOC_PARAMETRES_PDF (NAME, ENABLED) VALUES (:n, 1)", "n", ServiceSeed.NewKey("Producer"))

            Assert.Equal(office + 1, New OfficePropertiesParametersFacade().GetNbrActiveMetadataOfficeParameters(session))
            Assert.Equal(pdf + 1, New PdfPropertiesParametersFacade().GetNbrActiveMetadataPdfParameters(session))
        End Using
    End Sub

    ''' <summary>
    ''' Two ordinary files. Only the first gets a row in the dynamic form table, so that row alone
    ''' is what makes a file a form.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormFacade_IsDynamicFormExist_finds_a_file_recorded_as_a_form()
        Dim form As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Dim plain As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' TITLEITEM, creation date and creator are the fields this test fills. The OBJECTID is
            ' the file's own id.
            ServiceSeed.Execute(session, "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TITLEITEM, CREELE, CREEPAR) VALUES (:id, 'Formulaire', SYSDATE, :usr)", "id", form, "usr", ServiceSeed.UserName)
            Dim facade As New DynamicFormFacade()

            Assert.True(facade.IsDynamicFormExist(form, session))
            ' The plain file has no such row, so the same check must answer False.
            Assert.False(facade.IsDynamicFormExist(plain, session))
        End Using
    End Sub

    ''' <summary>
    ''' Save must raise a DALException, not return quietly, when the form's file cannot be updated.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormFacade_Save_reports_a_form_whose_file_cannot_be_updated()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(ServiceSeed.ConventionId, session)
            ' The principal pairs a generic identity for the seeded user with the repository,
            ' which is the form Save expects for its user argument.
            Dim user As New AlrotoPrincipal(New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(ServiceSeed.UserName), New String() {}), convention)
            ' No file stands under the form's id, so its file cannot be updated.
            Dim form As New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.Id = 987654321, .TitleModelForm = "Formulaire", .TitleItem = "Formulaire"}

            ' A Sub lambda because Save returns nothing. Any exception type other than
            ' DALException, or none at all, fails the test.
            Assert.Throws(Of DALException)(Sub() Call New DynamicFormFacade().Save(form, convention, user, session, New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("modele"))))
        End Using
    End Sub

    ''' <summary>
    ''' CreateInfoXML is not public, so it is reached through reflection. Renaming it makes
    ''' GetMethod return Nothing and the Invoke below throw.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormFacade_ExportToFile_writes_the_resolution_settings_to_the_package_info()
        ' A fresh folder under the temp path, so an info file left by an earlier run cannot
        ' satisfy the assertions.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), ServiceSeed.NewKey("Export"))
        IO.Directory.CreateDirectory(folder)
        ' An empty control list is given so the method has controls to walk even though the form
        ' has none.
        Dim form As New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.TitleModelForm = "Formulaire", .GenerateNoResolution = False, .ResoFolderIdGD = 42,
                                                                          .Controls = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl)}
        Dim createInfo As Reflection.MethodInfo = GetType(DynamicFormFacade).GetMethod("CreateInfoXML", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        ' The arguments are the folder, the form and Nothing for the last parameter. The Boolean
        ' result must be True, meaning the info file was written.
        Assert.True(CBool(createInfo.Invoke(New DynamicFormFacade(), New Object() {folder, form, Nothing})))
        Dim info As New Xml.XmlDocument()
        info.Load(folder & "\" & "INFOS.XML")
        ' The null-conditional yields Nothing for a missing node, so a missing element fails as a
        ' value mismatch rather than a NullReferenceException. "False" is how Boolean.ToString
        ' writes the flag.
        Assert.Equal("False", info.SelectSingleNode("/DynamicForm/GenerateNoResolution")?.InnerText)
        Assert.Equal("42", info.SelectSingleNode("/DynamicForm/ResoFolderIdGD")?.InnerText)
    End Sub

    ''' <summary>
    ''' MAX(ID) is read just after the insert as the new template's id. Tests in the "Database"
    ''' collection run one after another under xUnit, so no other test of the collection inserts in
    ''' between.
    ''' </summary>
    <Fact>
    Public Sub ModelTemplateFacade_ModelExists_finds_a_stored_template()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "INSERT INTO CSP_MODEL_TEMPLATE (MODELTITLE, TYPETEMPLATE, CREELE, CREEPAR) VALUES (:t, 1, SYSDATE, :usr)", "t", ServiceSeed.NewKey("Modele"), "usr", ServiceSeed.UserName)
            Dim id As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CSP_MODEL_TEMPLATE")
            Dim facade As New ModelTemplateFacade()

            Assert.True(facade.ModelExists(id, session))
            ' An id one thousand above the newest row is taken as one that does not exist, and so
            ' must not be found.
            Assert.False(facade.ModelExists(id + 1000, session))
        End Using
    End Sub

    ''' <summary>
    ''' The enum value is stored as an Integer in MODELTYPE, so the model type is cast before
    ''' binding.
    ''' </summary>
    <Fact>
    Public Sub ReportModelFacade_GetAll_returns_the_models_of_one_generator_type()
        Dim title As String = ServiceSeed.NewKey("Etiquette")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "INSERT INTO GED_REPORTMODEL (DESCRIPTION, MODELTYPE, TYPE, CREELE, CREEPAR) VALUES (:d, :mt, 1, SYSDATE, :usr)",
                                "d", title, "mt", CInt(Enums.ReportGeneratorType.LabelContainerFile), "usr", ServiceSeed.UserName)

            ' The same facade is asked for two generator types. The inserted model must come back
            ' only under its own type.
            Dim labels = New ReportModelFacade().GetAll(session, Enums.ReportGeneratorType.LabelContainerFile)
            Dim reports = New ReportModelFacade().GetAll(session, Enums.ReportGeneratorType.ReportPhysicalFile)

            Assert.Contains(labels, Function(m) m.Description = title)
            ' The DAL answers Nothing where no model of that type exists.
            Assert.True(reports Is Nothing OrElse Not reports.Any(Function(m) m.Description = title))
        End Using
    End Sub

    ''' <summary>
    ''' A new file has no approval rows, so the trust list is empty and the file cannot be in an
    ''' approval process.
    ''' </summary>
    <Fact>
    Public Sub FileObjectTrustModelFacade_a_file_without_approvers_is_not_in_an_approval()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New FileObjectTrustModelFacade()

            Assert.Empty(facade.GetTrustList(file, session))
            ' isFormInApproveProcess is expected to answer False, not fail, for a file without
            ' approvers.
            Assert.False(facade.isFormInApproveProcess(file, session))
        End Using
    End Sub

    ''' <summary>
    ''' The EVDAVEL views belong to another database engine, so on this back end the count is
    ''' expected to fail in the DAL rather than return a number.
    ''' </summary>
    <Fact>
    Public Sub EVDAVEL_facades_are_joined_to_the_SQL_Server_back_end_only()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' Record.Exception returns the exception instead of letting it escape, so both its
            ' type and its message can be checked.
            Dim ex As Exception = Record.Exception(Function() New EVDAVEL_VuesFacade().CountTotalUnitesAdmin(session))

            ' Assert.IsType checks the exact type, so a subclass of DALException would also fail.
            Assert.IsType(Of DALException)(ex)
            ' The message must name the missing view, which shows the failure comes from the query
            ' on it.
            Assert.Contains("EVDAVEL_Vues", ex.Message)
        End Using
    End Sub

    ''' <summary>
    ''' Two meetings differ only in SHOWINCUSTOMVIEW. The shown folder must be listed and the hidden
    ''' one left out.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionFacade_GetAllFolderID_lists_the_folders_of_councils_shown_in_the_custom_view()
        Dim shown As Long = ServiceSeed.NewFolder(m_service)
        Dim hidden As Long = ServiceSeed.NewFolder(m_service)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' '1' marks the meeting as shown in the custom view and '0' as hidden; the rest of
            ' both rows is the same.
            ServiceSeed.Execute(session, "INSERT INTO CSP_COUNCIL (IDFOLDER, NAME, COUNCILDATE, SHOWINCUSTOMVIEW, CREELE, CREEPAR) VALUES (:f, 'Séance', SYSDATE, '1', SYSDATE, :usr)", "f", shown, "usr", ServiceSeed.UserName)
            ServiceSeed.Execute(session, "INSERT INTO CSP_COUNCIL (IDFOLDER, NAME, COUNCILDATE, SHOWINCUSTOMVIEW, CREELE, CREEPAR) VALUES (:f, 'Séance', SYSDATE, '0', SYSDATE, :usr)", "f", hidden, "usr", ServiceSeed.UserName)

            Dim folders As List(Of Long) = New CouncilSessionFacade().GetAllFolderID(session, ServiceSeed.ConventionId)

            Assert.Contains(shown, folders)
            Assert.DoesNotContain(hidden, folders)
        End Using
    End Sub

    ''' <summary>
    ''' SaveMinutes is expected to report a failed store with a DALException instead of returning a
    ''' result.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionFacade_SaveMinutes_reports_minutes_it_could_not_store()
        Dim council As New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession With {.IdFolder = ServiceSeed.NewFolder(m_service)}
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        ' The principal wraps the seeded user's identity and the repository read through the
        ' session opened above.
        Dim user As New AlrotoPrincipal(New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(ServiceSeed.UserName), New String() {}), Convention.GetConvention(ServiceSeed.ConventionId, session))
        ' A content stream that can no longer be read: the minutes document cannot be created.
        Dim content As IO.Stream = New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("proces-verbal"))
        ' Closing a MemoryStream disposes it, and any later read throws ObjectDisposedException.
        ' That is how the minutes content is made unreadable here.
        content.Close()

        ' A Function lambda because SaveMinutes returns a value. The arguments are the council,
        ' the session, the minutes and meeting labels, the closed stream, the user and a final
        ' flag.
        Assert.Throws(Of DALException)(Function() New CouncilSessionFacade().SaveMinutes(council, session, "PV", "Seance", content, user, False))
    End Sub

    ''' <summary>
    ''' A visible approval model of the repository, HIDEMODEL '0', must appear in the repository's
    ''' list.
    ''' </summary>
    <Fact>
    Public Sub TrustModelFacade_GetAll_lists_the_approval_models_of_the_repository()
        Dim title As String = ServiceSeed.NewKey("Approbation")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "INSERT INTO CSP_TRUSTMODEL (IDCONVENTION, MODELTITLE, HIDEMODEL, CREELE, CREEPAR) VALUES (:conv, :t, '0', SYSDATE, :usr)",
                                "conv", ServiceSeed.ConventionId, "t", title, "usr", ServiceSeed.UserName)

            ' Found by title, because the model's id is not read back after the raw insert.
            Assert.Contains(New TrustModelFacade().GetAll(ServiceSeed.ConventionId, session), Function(m) m.ModelTitle = title)
        End Using
    End Sub

    ''' <summary>
    ''' A document model row pointing at a new file. The facade must read both its title and the
    ''' linked object back.
    ''' </summary>
    <Fact>
    Public Sub ModelDocumentFacade_Get_reads_a_document_model()
        Dim title As String = ServiceSeed.NewKey("Gabarit")
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "INSERT INTO GED_MODEL_DOCUMENT (MODELTITLE, IDOBJECT, CREELE, CREEPAR) VALUES (:t, :obj, SYSDATE, :usr)", "t", title, "obj", file, "usr", ServiceSeed.UserName)
            ' The id is looked up by the unique title, so another model's row is never taken.
            Dim id As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM GED_MODEL_DOCUMENT WHERE MODELTITLE = :t", "t", title)

            Dim model As ModelDocument = New ModelDocumentFacade().Get(id, session)
            Assert.Equal(title, model.Title)
            Assert.Equal(file, model.IDObject)
        End Using
    End Sub

    <Fact>
    Public Sub Office_and_Pdf_properties_parameters_facades_turn_an_active_property_into_metadata()
        ' A Word document is built with an author, a title and body text. The author must become
        ' metadata; the title must not.
        Dim docx As String = OfficeFiles.MakeDocx("Marie Tremblay", "Rapport annuel", "texte")
        ' A one-page PDF, 200 by 200 points, with no text. Only its document information matters
        ' to this test.
        Dim pdf As New UglyToad.PdfPig.Writer.PdfDocumentBuilder()
        pdf.AddPage(200, 200)
        ' The modification date is fixed in the PDF date format, so the value the facade reads is
        ' known in advance.
        pdf.DocumentInformation.ModifiedDate = "D:20200102030405"
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The enabled Author row is inserted only when none exists. Repeated runs then do not
            ' stack duplicates, and an existing one is reused.
            If ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM PGDOC_PARAMETRES_OFFICE WHERE NAME = 'Author' AND ENABLED = 1") = 0 Then
                ServiceSeed.Execute(session, "INSERT INTO PGDOC_PARAMETRES_OFFICE (NAME, ENABLED) VALUES ('Author', 1)")
            End If
            Using content As IO.Stream = IO.File.OpenRead(docx)
                ' The file name is passed with the stream so the facade can treat the content as
                ' an Office document.
                Dim metadata As InstanceMetadonneeList = New OfficePropertiesParametersFacade().GetOfficeMetadataInstances(session, content, "rapport.docx")

                Assert.Contains(metadata.Cast(Of InstanceMetadonnee)(), Function(m) m.Valeur = "Marie Tremblay")
                ' No enabled parameter is named 'Title', so the document title must not turn into
                ' metadata.
                Assert.DoesNotContain(metadata.Cast(Of InstanceMetadonnee)(), Function(m) m.Valeur = "Rapport annuel")
            End Using

            ' A PDF's modification date is its own, not the time it is read (the parameter is active for this check only).
            Dim model As New ModeleMetadonnee(ServiceSeed.NewKey("PDF_Modification"), MetadataTypes.Texte) With {.ApplyToFile = True, .Obligatoire = "0"}
            ' The metadata model is saved first, because the parameter row below needs its Id in
            ' ID_MODAL.
            model.Save(session)
            ServiceSeed.Execute(session, "INSERT INTO PGDOC_PARAMETRES_PDF (NAME, ENABLED, ID_MODAL) VALUES ('ModificationDate', 1, :m)", "m", model.Id)
            ' The Finally removes the parameter even if an assertion fails, so later tests never
            ' see an active ModificationDate parameter.
            Try
                Using content As New IO.MemoryStream(pdf.Build())
                    Dim metadata As InstanceMetadonneeList = New PdfPropertiesParametersFacade().GetPdfMetadataInstances(session, content, "rapport.pdf")

                    ' Exactly one value is expected: the PDF's own modification time, formatted
                    ' with Date.ToString in the current culture. A value taken from the reading
                    ' time would not match.
                    Assert.Equal({New Date(2020, 1, 2, 3, 4, 5).ToString()}, metadata.Cast(Of InstanceMetadonnee)().Select(Function(m) m.Valeur).ToArray())
                End Using
            Finally
                ' Removes every row of that name, including any left behind by an earlier
                ' interrupted run.
                ServiceSeed.Execute(session, "DELETE FROM PGDOC_PARAMETRES_PDF WHERE NAME = 'ModificationDate'")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The folder is given a retention rule and a calendar state. Declassing from active is
    ''' expected to leave it semi-active.
    ''' </summary>
    <Fact>
    Public Sub DeclassementFacade_DeclasserActive_moves_an_active_folder_to_semi_active()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim rule As Long = NewRule(session)
            ' ETAT = 0 and EXEMPLAIRE = 2 are the stored calendar state and copy values this test
            ' starts from; the rule comes from NewRule.
            ServiceSeed.Execute(session, "UPDATE CALENDRIER SET IDREGLE = :r, ETAT = 0, EXEMPLAIRE = 2 WHERE IDOBJET = :id", "r", rule, "id", folder)

            ' Today is given as the declassing date. The remaining arguments are passed empty,
            ' Nothing or zero.
            Call New DeclassementFacade().DeclasserActive(folder, GEDObjetTypes.Dossier, Date.Today, session, Nothing, String.Empty, ServiceSeed.UserName, 0, String.Empty, String.Empty)

            ' The state is read back from a freshly loaded object, not from any value the facade
            ' returns.
            Assert.Equal(EtatsCalendrier.SEMI_ACTIF, ObjetSysteme.GetObjet(folder, session).CalendrierConservation.Etat)
        End Using
    End Sub

    ''' <summary>
    ''' A cloned physical folder is expected to keep its title while its opening date moves forward
    ''' one year and each year of its financial-year label rises by one.
    ''' </summary>
    <Fact>
    Public Sub PhysicalFolderFacade_CloneDossierPhys_copies_a_physical_folder_a_year_later()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim original As New DossierPhysique With {.Titre = ServiceSeed.NewKey("Papier"), .IdConvention = ServiceSeed.ConventionId, .IDParent = ServiceSeed.RootFolderId,
                .CalendrierConservation = New Calendrier With {.TypeExemplaire = ExemplaireTypes.PRIMAIRE}, .DateOuverture = New Date(2023, 3, 15), .AnneeFinanciere = "2023-2024"}
            ' Saving gives the original its ID. It is then reloaded through
            ' ObtenirDossierPhysique, so the clone starts from stored values rather than from this
            ' in-memory object.
            original.Save(session)

            ' The four True flags are passed as the facade expects. The repository parameters are
            ' read through the same session.
            Dim copy As Long = New PhysicalFolderFacade().CloneDossierPhys(True, True, True, True, DossierPhysique.ObtenirDossierPhysique(original.ID, session), session,
                                                                          GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, ServiceSeed.ConventionId))

            Dim stored As DossierPhysique = DossierPhysique.ObtenirDossierPhysique(copy, session)
            ' The copy must be a new folder, not the original saved again.
            Assert.NotEqual(original.ID, copy)
            Assert.Equal(original.Titre, stored.Titre)
            Assert.Equal(New Date(2024, 3, 15), stored.DateOuverture)
            Assert.Equal("2024-2025", stored.AnneeFinanciere)
        End Using
    End Sub

    ''' <summary>
    ''' A Word file is stored as the template and registered as a dynamic form. Then a new form made
    ''' from it is filed in a separate target folder.
    ''' </summary>
    <Fact>
    Public Sub FormFacade_SaveNewForm_files_a_form_made_from_its_template()
        Dim docx As String = OfficeFiles.MakeDocx("Marie Tremblay", "Formulaire", "Demande")
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Dim template As Long = m_service.CreateNewFileWithMetadataValue(ServiceSeed.UserName, CInt(ServiceSeed.ConventionId), CInt(folder), "gabarit.docx",
                                                                        "application/vnd.openxmlformats-officedocument.wordprocessingml.document", IO.File.ReadAllBytes(docx), New List(Of String()), Date.Today)
        Dim target As Long = ServiceSeed.NewFolder(m_service)
        Dim repository As Convention
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The template only counts as a form once a row for it exists in the dynamic form
            ' table.
            ServiceSeed.Execute(session, "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TITLEITEM, CREELE, CREEPAR) VALUES (:id, 'Formulaire', SYSDATE, :usr)", "id", template, "usr", ServiceSeed.UserName)
            repository = Convention.GetConvention(ServiceSeed.ConventionId, session)
        End Using

        ' The title is passed inside square brackets, and the assertion below expects it stored
        ' without them: "[Demande de permis]" becomes "Demande de permis". "{}" is the values
        ' argument with nothing in it.
        Dim form As Long = New FormFacade().SaveNewForm("0", CStr(template), target, repository,
                                                        ServiceSeed.UserName, IO.File.OpenRead(docx), Nothing, String.Empty, "[Demande de permis]", String.Empty, "{}",
                                                        False, False, 0, 0, False, 0, String.Empty, String.Empty, String.Empty)

        ' The new form must land in the target folder, not in the template's folder.
        Assert.Equal(target, ServiceSeed.ParentOf(form))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The link row ties the new form to the template it was made from.
            Assert.Equal(template, ServiceSeed.Scalar(session, "SELECT OBJECTID_TEMPLATE FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = :id", "id", form))
            Assert.Equal("Demande de permis", ObjetSysteme.GetObjet(form, session).Titre)
        End Using
    End Sub

    ''' <summary>
    ''' A new section under the repository's top classification code must appear in the generated
    ''' agenda. It must be flagged as a master section and as coming from the classification plan.
    ''' </summary>
    <Fact>
    Public Sub ScheduleManagement_GenerateSchedule_lists_the_sections_of_the_classification_plan()
        Dim title As String = ServiceSeed.NewKey("Section")
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' MAX(ID) picks the newest row for the seeded code in case several share it. That row
            ' is the parent of the new section.
            Dim top As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CODECLASSIFICATION WHERE CODE = :code", "code", ServiceSeed.ClassCode)
            ServiceSeed.Execute(session, "INSERT INTO CODECLASSIFICATION (CODE, TITRE, IDCONVENTION, IDPARENT, SPECIFIQUE, CREELE, CREEPAR) VALUES (:code, :t, :conv, :p, '0', SYSDATE, :usr)",
                                "code", ServiceSeed.NewKey("110"), "t", title, "conv", ServiceSeed.ConventionId, "p", top, "usr", ServiceSeed.UserName)
            ' Passed as Nothing; the facade fills it or leaves it as it is, and this test does not
            ' check it.
            Dim newItems As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item) = Nothing

            ' The agenda is built for a folder with no forms, so the only items expected are the
            ' classification sections.
            Dim items = New ScheduleManagement().GenerateSchedule(folder, Nothing, newItems, False, session, False, GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, ServiceSeed.ConventionId))

            Assert.Contains(items, Function(i) i.ItemText = title AndAlso i.IsMasterSection AndAlso i.FromClassificationPlan)
        End Using
    End Sub

    ''' <summary>
    ''' Like the minutes test: a content stream that cannot be read must end in a DALException
    ''' rather than a silently missing agenda.
    ''' </summary>
    <Fact>
    Public Sub ScheduleManagement_SaveScheduleObject_reports_an_agenda_it_could_not_store()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(ServiceSeed.ConventionId, session)
            Dim user As New AlrotoPrincipal(New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(ServiceSeed.UserName), New String() {}), convention)
            ' A content stream that can no longer be read: the document cannot be created.
            Dim content As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("ordre du jour"))
            content.Close()

            Assert.Throws(Of DALException)(Sub() Call New ScheduleManagement().SaveScheduleObject(CInt(ServiceSeed.NewFolder(m_service)), "Ordre du jour", "Seance", session, convention, content, user, "Fr-CA"))
        End Using
    End Sub

    ''' <summary>
    ''' A form classified under a section that has a child section must set the flag passed to
    ''' GenerateSchedule.
    ''' </summary>
    <Fact>
    Public Sub ScheduleManagement_GenerateSchedule_reports_a_form_classified_under_a_code_with_child_codes()
        Dim docx As String = OfficeFiles.MakeDocx("Marie Tremblay", "Formulaire", "Demande")
        Dim template As Long = m_service.CreateNewFileWithMetadataValue(ServiceSeed.UserName, CInt(ServiceSeed.ConventionId), CInt(ServiceSeed.NewFolder(m_service)), "gabarit.docx",
                                                                        "application/vnd.openxmlformats-officedocument.wordprocessingml.document", IO.File.ReadAllBytes(docx), New List(Of String()), Date.Today)
        Dim target As Long = ServiceSeed.NewFolder(m_service)
        Dim repository As Convention
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TITLEITEM, CREELE, CREEPAR) VALUES (:id, 'Formulaire', SYSDATE, :usr)", "id", template, "usr", ServiceSeed.UserName)
            repository = Convention.GetConvention(ServiceSeed.ConventionId, session)
        End Using
        ' The form is made through the real facade, so it has a calendar row that can be
        ' reclassified below.
        Dim form As Long = New FormFacade().SaveNewForm("0", CStr(template), target, repository,
                                                        ServiceSeed.UserName, IO.File.OpenRead(docx), Nothing, String.Empty, "[Demande]", String.Empty, "{}",
                                                        False, False, 0, 0, False, 0, String.Empty, String.Empty, String.Empty)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The form, recorded as a dynamic form, is classified under a section that has a child section.
            Dim section As String = ServiceSeed.NewKey("120")
            ' The new section's parent is found by subquery: the newest row carrying the seeded
            ' top code.
            ServiceSeed.Execute(session, "INSERT INTO CODECLASSIFICATION (CODE, TITRE, IDCONVENTION, IDPARENT, SPECIFIQUE, CREELE, CREEPAR) VALUES (:code, 'Section', :conv, (SELECT MAX(ID) FROM CODECLASSIFICATION WHERE CODE = :top), '0', SYSDATE, :usr)",
                                "code", section, "conv", ServiceSeed.ConventionId, "top", ServiceSeed.ClassCode, "usr", ServiceSeed.UserName)
            ' Read back by the section's unique code, so the child row and the calendar update
            ' below use this section's id.
            Dim parent As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CODECLASSIFICATION WHERE CODE = :code", "code", section)
            ServiceSeed.Execute(session, "INSERT INTO CODECLASSIFICATION (CODE, TITRE, IDCONVENTION, IDPARENT, SPECIFIQUE, CREELE, CREEPAR) VALUES (:code, 'Sous-section', :conv, :p, '0', SYSDATE, :usr)",
                                "code", ServiceSeed.NewKey("121"), "conv", ServiceSeed.ConventionId, "p", parent, "usr", ServiceSeed.UserName)
            ' The calendar's IDCODE classifies the form under the section that has a child.
            ServiceSeed.Execute(session, "UPDATE CALENDRIER SET IDCODE = :p WHERE IDOBJET = :id", "p", parent, "id", form)
            ' Setting DYNAMICFORM to '1' on the file row marks it as a form for the schedule.
            ServiceSeed.Execute(session, "UPDATE FICHIER SET DYNAMICFORM = '1' WHERE OBJETID = :id", "id", form)
            Dim newItems As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item) = Nothing
            ' Starts as False, so only a change made by GenerateSchedule can pass the assertion.
            ' That also requires the parameter to be ByRef.
            Dim hasFormsInSectionWithChilds As Boolean = False

            Call New ScheduleManagement().GenerateSchedule(target, Nothing, newItems, hasFormsInSectionWithChilds, session, False, GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, ServiceSeed.ConventionId))

            Assert.True(hasFormsInSectionWithChilds)
        End Using
    End Sub

    ''' <summary>
    ''' The file's retention calendar is deleted first, so the item must be built without one.
    ''' </summary>
    <Fact>
    Public Sub ScheduleManagement_BuildNewScheduleItem_builds_an_item_for_a_form_without_retention_calendar()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ServiceSeed.Execute(session, "DELETE FROM CALENDRIER WHERE IDOBJET = :id", "id", file)
            ' The seeded top classification code serves as the item's parent section.
            Dim section As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CODECLASSIFICATION WHERE CODE = :code", "code", ServiceSeed.ClassCode)

            ' The item must carry the file as its object and the section as its parent, even with
            ' no calendar to read.
            Dim item = New ScheduleManagement().BuildNewScheduleItem(file, section, GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, ServiceSeed.ConventionId), session)

            Assert.Equal(file, item.ObjectId)
            Assert.Equal(section, item.IDParent)
        End Using
    End Sub

    ''' <summary>
    ''' Checks that after GenerateHtmlTagForStyle and the session's Dispose, the connection the
    ''' session held ends up closed.
    ''' </summary>
    <Fact>
    Public Sub ScheduleManagement_GenerateHtmlTagForStyle_leaves_no_holder_on_the_session()
        ' Closed first so the test starts with no session held by the factory from earlier tests.
        GEDEntite.DALFactory.CloseSession()
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        ' Captured before the call, because the state must be read after the session is disposed.
        Dim connection As Data.IDbConnection = session.Connection
        Dim items As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item)()
        ' One master-section item is enough to give the method something to style.
        items.Add(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item() With {.ItemText = "Point", .IsMasterSection = True})

        Call New ScheduleManagement().GenerateHtmlTagForStyle(items, GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.GetParameters(session, ServiceSeed.ConventionId))
        session.Dispose()

        Assert.Equal(Data.ConnectionState.Closed, connection.State)
    End Sub

    ''' <summary>
    ''' A custom report saved with a small XML body must be listed under its own generator type
    ''' only.
    ''' </summary>
    <Fact>
    Public Sub ReportCustomfacade_GetAll_returns_the_custom_reports_of_one_generator_type()
        Dim title As String = ServiceSeed.NewKey("Perso")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New ReportCustomfacade()
            ' The report body is passed as a stream; only the description and type are checked
            ' afterwards.
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator.ReportCustom With {.Description = title, .CustomType = Enums.ReportGeneratorType.LabelContainerFile,
                        .CustomFile = New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("<report/>"))}, session)

            Assert.Contains(facade.GetAll(session, Enums.ReportGeneratorType.LabelContainerFile), Function(r) r.Description = title)
            ' The DAL answers Nothing where no custom report of that type exists.
            Dim others = facade.GetAll(session, Enums.ReportGeneratorType.ReportPhysicalFile)
            Assert.True(others Is Nothing OrElse Not others.Any(Function(r) r.Description = title))
        End Using
    End Sub

    ''' <summary>
    ''' The filter field "name" with the new name must find the councillor, and a name that was
    ''' never saved must not.
    ''' </summary>
    <Fact>
    Public Sub CouncillorFacade_GetAll_finds_a_councillor_of_the_repository_by_name()
        Dim name As String = ServiceSeed.NewKey("Gagnon")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New CouncillorFacade()
            ' CouncillorNumber, vote count and audit names are filled because the facade saves the
            ' whole councillor.
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.Councillor With {.ConventionId = ServiceSeed.ConventionId, .CouncillorName = name, .CouncillorNumber = "1", .NumberOfVotes = 1,
                        .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Contains(facade.GetAll("name", name, ServiceSeed.ConventionId, session, False, Nothing), Function(c) c.CouncillorName = name)
            Assert.DoesNotContain(facade.GetAll("name", ServiceSeed.NewKey("Roy"), ServiceSeed.ConventionId, session, False, Nothing), Function(c) c.CouncillorName = name)
        End Using
    End Sub

    ''' <summary>
    ''' An assembly type saved for the repository must be listed among the repository's types.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionAssemblyTypeFacade_GetAll_lists_the_assembly_types_of_the_repository()
        Dim title As String = ServiceSeed.NewKey("Ordinaire")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New CouncilSessionAssemblyTypeFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_AssemblyType With {.ConventionId = ServiceSeed.ConventionId, .Title = title, .Title2 = title,
                        .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Contains(facade.GetAll(ServiceSeed.ConventionId, session), Function(t) t.Title = title)
        End Using
    End Sub

    ''' <summary>
    ''' A phrase saved as comment-after must come back for that type and not for comment-before.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionKeyPhraseFacade_GetByType_returns_the_phrases_of_that_type_only()
        Dim text As String = ServiceSeed.NewKey("Adopte sans vote")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New CouncilSessionKeyPhraseFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_KeyPhrase With {.ConventionId = ServiceSeed.ConventionId, .Title = text, .TextPhrase = text,
                        .Type = Enums.KeyPhraseTypeEnum.CommentAfter, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Contains(facade.GetByType(Enums.KeyPhraseTypeEnum.CommentAfter, ServiceSeed.ConventionId, session), Function(k) k.TextPhrase = text)
            Assert.DoesNotContain(facade.GetByType(Enums.KeyPhraseTypeEnum.CommentBefore, ServiceSeed.ConventionId, session), Function(k) k.TextPhrase = text)
        End Using
    End Sub

    ''' <summary>
    ''' A vote result saved with a description must be found by that same description.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionResultVoteDescriptionFacade_GetByDescription_finds_a_vote_result()
        Dim description As String = ServiceSeed.NewKey("Adopte")
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New CouncilSessionResultVoteDescriptionFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ResultVoteDescription With {.ConventionId = ServiceSeed.ConventionId, .Description = description,
                        .Description2 = description, .ItemOrder = 1, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Equal(description, facade.GetByDescription(description, ServiceSeed.ConventionId, session).Description)
        End Using
    End Sub

    ''' <summary>
    ''' A member note is returned to the member who wrote it, and another user name gets an empty
    ''' list.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionNotesFacade_GetNotesForMember_returns_the_members_own_notes()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' A new meeting, so the single note saved below is the only one on it.
            Dim council As Long = NewCouncil(session)
            Dim facade As New CouncilSessionNotesFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes With {.CouncilID = council, .Note = "A relire", .NoteType = Enums.NoteTypeEnum.MemberNote,
                        .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Equal({"A relire"}, facade.GetNotesForMember(session, ServiceSeed.UserName, council).Select(Function(n) n.Note).ToArray())
            Assert.Empty(facade.GetNotesForMember(session, "autre.membre", council))
        End Using
    End Sub

    ''' <summary>
    ''' A member note on an agenda item must come back when notes are asked for by a list of item
    ''' ids.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemNoteFacade_GetNotesForMember_returns_the_members_notes_on_an_item()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim item As Long = NewCouncilItem(session, NewCouncil(session), 0)
            Dim facade As New CouncilSessionItemNoteFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote With {.CouncilSession_Item = New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item},
                        .Note = "Question au directeur", .NoteType = Enums.NoteTypeEnum.MemberNote, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Equal({"Question au directeur"}, facade.GetNotesForMember(session, ServiceSeed.UserName, New List(Of Long) From {item}).Select(Function(n) n.Note).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' The attachment is referred to by a file id. The member's note on it must come back for that
    ''' id.
    ''' </summary>
    <Fact>
    Public Sub CouncilAttachmentNoteFacade_GetNotesForMember_returns_the_members_notes_on_an_attachment()
        Dim attachment As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim facade As New CouncilAttachmentNoteFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilAttachmentNote With {.CouncilAttachment = New GALMEZA.Weldarex.AlroTo.GED.Council.Council_Attachment With {.Id = attachment},
                        .Note = "Voir annexe B", .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            Assert.Equal({"Voir annexe B"}, facade.GetNotesForMember(session, ServiceSeed.UserName, New List(Of Long) From {attachment}).Select(Function(n) n.Note).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Three councillors, each with two votes; the third is the president. The test expects three
    ''' vote rows, two of them for and participating, and a for-count of four.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemFacade_GenerateUnanimousVote_records_every_voting_member_for_the_item()
        Dim form As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim item As Long = NewCouncilItem(session, NewCouncil(session), form)
            Dim councillors As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor)
            ' The president flag is set only on the last member, so two members vote and one does
            ' not.
            For Each president As Boolean In {False, False, True}
                Dim member As New GALMEZA.Weldarex.AlroTo.GED.Council.Councillor With {.ConventionId = ServiceSeed.ConventionId, .CouncillorName = ServiceSeed.NewKey("Elu"),
                    .CouncillorNumber = "1", .NumberOfVotes = 2, .President = president, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}
                Call New CouncillorFacade().Save(member, session)
                councillors.Add(member)
            Next
            Dim council As New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession With {.Councillors = councillors,
                .Items = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item) From {New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item, .ObjectId = form}}}

            Call New CouncilSessionItemFacade().GenerateUnanimousVote(council, ServiceSeed.ConventionId, "Adopte", "Adopted", session)

            Dim votes = New CouncilSessionItemVoteFacade().GetAllByCouncilItem(item, session)
            ' Each councillor gets a vote row, the president included.
            Assert.Equal(3, votes.Count)
            ' Only the two members who are not president both vote for and take part.
            Assert.Equal(2, votes.Where(Function(v) v.IsFor AndAlso v.ParticipateVote).Count())
            ' Two participating members with two votes each give 2 × 2 = 4 in COUNTFOR.
            Assert.Equal(4L, ServiceSeed.Scalar(session, "SELECT COUNTFOR FROM CSP_COUNCILITEM WHERE ID = :id", "id", item))
        End Using
    End Sub

    ''' <summary>A council meeting of the repository on a new folder.</summary>
    Private Function NewCouncil(session As DALSession) As Long
        ' Each meeting gets its own new folder, so its row can be found by folder id.
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        ServiceSeed.Execute(session, "INSERT INTO CSP_COUNCIL (IDFOLDER, NAME, COUNCILDATE, SHOWINCUSTOMVIEW, CREELE, CREEPAR) VALUES (:f, 'Seance', SYSDATE, '1', SYSDATE, :usr)", "f", folder, "usr", ServiceSeed.UserName)
        ' The newest row for that folder is the one just inserted.
        Return ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CSP_COUNCIL WHERE IDFOLDER = :f", "f", folder)
    End Function

    ''' <summary>An agenda item of the meeting, on the given document (0 for none).</summary>
    Private Shared Function NewCouncilItem(session As DALSession, council As Long, objectId As Long) As Long
        ' Line '1', text 'Point', order 1 and all flags '0' make an ordinary item. An objectId of
        ' 0 means no document is attached.
        ServiceSeed.Execute(session, "INSERT INTO CSP_COUNCILITEM (CSP_COUNCILID, OBJECTID, NUMBERLINE, ITEMTEXT, ISMASTERSECTION, ISNONEROW, FROMCLASSIFICATIONPLAN, ORDERNUMBER) VALUES (:c, :o, '1', 'Point', '0', '0', '0', 1)",
                            "c", council, "o", objectId)
        ' Found by meeting id, so items of other meetings are never picked.
        Return ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CSP_COUNCILITEM WHERE CSP_COUNCILID = :c", "c", council)
    End Function

    ''' <summary>A retention rule of the repository whose primary copy stays 2 years active, 5 semi-active, then is destroyed.</summary>
    Private Shared Function NewRule(session As DALSession) As Long
        ' The three ids are collected in insert order, so delays(0), (1) and (2) are the active,
        ' semi-active and inactive periods.
        Dim delays As New List(Of Long)
        For Each delay As String In {"2", "5", "D"}
            ' The code doubles as the description. Only "D" is stored as a destruction delay; the
            ' other two are periods in years.
            ServiceSeed.Execute(session, "INSERT INTO DELAISCONSERVATION (CODE, DESCRIPTION, IDCONVENTION, TYPEDELAIS, CREELE, CREEPAR) VALUES (:c, :c, :conv, :t, SYSDATE, :usr)",
                                "c", delay, "conv", ServiceSeed.ConventionId, "t", CInt(If(delay = "D", DelaisType.DESTRUCTION, DelaisType.ANNEES)), "usr", ServiceSeed.UserName)
            ' Read right after each insert, so each MAX(ID) is the delay row just made.
            delays.Add(ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM DELAISCONSERVATION"))
        Next
        ' The rule code comes from NewKey so each call saves a distinct rule.
        Dim rule As New RegleConservation With {.Code = ServiceSeed.NewKey("R"), .Titre = "Dossiers du conseil", .IdConvention = ServiceSeed.ConventionId}
        rule.ExemplairePrimaire.IDDelaisActif = delays(0)
        rule.ExemplairePrimaire.IDDelaisSemiActif = delays(1)
        rule.ExemplairePrimaire.IDDelaisInactif = delays(2)
        ' Saving assigns the rule's ID, which callers write into a calendar's IDREGLE.
        rule.Save(session)
        Return rule.ID
    End Function

    ''' <summary>
    ''' A vote added for a councillor who joins later must keep the votes already stored for the
    ''' item, not replace them.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemFacade_AddCouncillorVote_keeps_the_votes_already_recorded_for_the_item()
        Dim form As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim item As Long = NewCouncilItem(session, NewCouncil(session), form)
            Dim members As New List(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor)
            For i As Integer = 1 To 2
                Dim member As New GALMEZA.Weldarex.AlroTo.GED.Council.Councillor With {.ConventionId = ServiceSeed.ConventionId, .CouncillorName = ServiceSeed.NewKey("Elu"),
                    .CouncillorNumber = CStr(i), .NumberOfVotes = 1, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}
                Call New CouncillorFacade().Save(member, session)
                members.Add(member)
            Next
            ' At first only the first member sits on the council, so the unanimous vote stores one
            ' vote.
            Dim council As New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession With {.Councillors = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.Councillor) From {members(0)},
                .Items = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item) From {New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item, .ObjectId = form}}}
            Dim facade As New CouncilSessionItemFacade()
            facade.GenerateUnanimousVote(council, ServiceSeed.ConventionId, "Adopte", "Adopted", session)

            ' The second member joins the session: the item's stored votes are read back and saved with the new one.
            Dim votes As New CouncilSessionItemVoteFacade()
            ' The item is rebuilt with its stored votes read back, so AddCouncillorVote has the
            ' existing list to extend.
            Dim items As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item) From {
                New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item, .ObjectId = form, .LstItemVote = votes.GetAllByCouncilItem(item, session)}}
            ' "Add" is the action passed for a member joining.
            facade.AddCouncillorVote(items, members(1), session, "Add")

            ' Both sides are sorted, so the check compares the sets of councillor ids whatever
            ' order the votes come back in.
            Assert.Equal(members.Select(Function(m) m.Id).OrderBy(Function(id) id), votes.GetAllByCouncilItem(item, session).Select(Function(v) v.CouncillorID).OrderBy(Function(id) id))
        End Using
    End Sub

    ''' <summary>
    ''' Saving an item with an edited note and a new note must keep one row per note: the edit
    ''' replaces the old text and the new note is added.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemFacade_Save_keeps_each_personal_note_of_the_item()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim council As Long = NewCouncil(session)
            Dim item As Long = NewCouncilItem(session, council, 0)
            Dim facade As New CouncilSessionItemFacade()
            ' A factory lambda, so both saves send the same item and differ only in their note
            ' list.
            Dim itemWith = Function(list As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote)) New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {
                .Id = item, .CouncilSession = New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession With {.Id = council}, .NumberLine = "1", .ItemText = "Point", .OrderNumber = 1,
                .LstNotes = list}
            ' An id of 0 is used for a note not yet stored, and a stored id for an edit.
            Dim note = Function(id As Long, text As String) New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote With {.Id = id, .Note = text,
                .NoteType = Enums.NoteTypeEnum.PersonalNote, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}
            facade.Save(itemWith(New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote) From {note(0, "Premiere")}), session)

            ' The stored note is edited and a second note is written.
            Dim stored As Long = ServiceSeed.Scalar(session, "SELECT MAX(ID) FROM CSP_COUNCILITEMNOTES WHERE COUNCILITEMID = :i", "i", item)
            ' The stored note comes back with new text next to a second new note.
            facade.Save(itemWith(New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote) From {note(stored, "Premiere revue"), note(0, "Seconde")}), session)

            ' The notes are read through the DAL directly, filtered to personal notes.
            Dim notes = CType(GEDEntite.DALFactory.GetDAL(session, "CouncilSessionItemNote"), GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionItemNoteDAL).Get(
                New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item}, Enums.NoteTypeEnum.PersonalNote)
            ' Sorted before comparing, since the order of the stored notes is not fixed.
            Assert.Equal({"Premiere revue", "Seconde"}, notes.Select(Function(n) n.Note).OrderBy(Function(t) t).ToArray())
        End Using
    End Sub


    ''' <summary>
    ''' Deleting all notes of a meeting must remove the item's note and leave the item row in place.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemNoteFacade_DeleteAllNotesOfCouncil_removes_the_notes_and_keeps_the_items()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim council As Long = NewCouncil(session)
            Dim item As Long = NewCouncilItem(session, council, 0)
            Dim facade As New CouncilSessionItemNoteFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote With {.CouncilSession_Item = New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item With {.Id = item},
                        .Note = "A effacer", .NoteType = Enums.NoteTypeEnum.MemberNote, .CreerPar = ServiceSeed.UserName, .ModifiePar = ServiceSeed.UserName}, session)

            facade.DeleteAllNotesOfCouncil(session, council)

            Assert.Equal(0L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM CSP_COUNCILITEMNOTES WHERE COUNCILITEMID = :i", "i", item))
            Assert.Equal(1L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM CSP_COUNCILITEM WHERE ID = :i", "i", item))
        End Using
    End Sub

    ''' <summary>
    ''' An empty list of item ids must give an empty result rather than an error or a query with no
    ''' ids.
    ''' </summary>
    <Fact>
    Public Sub CouncilSessionItemNoteFacade_GetNotesForMember_of_no_item_is_empty()
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Assert.Empty(New CouncilSessionItemNoteFacade().GetNotesForMember(session, ServiceSeed.UserName, New List(Of Long)))
        End Using
    End Sub

    ''' <summary>
    ''' Saving the same form twice must update its row, not insert a second one.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormDAL_Save_twice_keeps_one_form_row()
        Dim form As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim dal = CType(GEDEntite.DALFactory.GetDAL(session, "DynamicForm"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IDynamicFormDAL)
            Dim entity As New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.Id = form, .TitleItem = "Formulaire"}
            dal.Save(entity)
            entity.TitleItem = "Formulaire revu"
            dal.Save(entity)

            Assert.Equal(1L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM CSP_DYNAMICFORM WHERE OBJECTID = :id", "id", form))
        End Using
    End Sub

    ''' <summary>
    ''' A control with column titles but no column count must still have its titles stored.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormDAL_Save_keeps_the_column_titles_of_a_control_without_column_count()
        Dim form As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' Only code, label and column titles are set, so the column count keeps its default.
            Dim control As New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl With {.Code = "Tableau", .Label = "Tableau", .ColumnsTitles = "Nom;Adresse"}
            CType(GEDEntite.DALFactory.GetDAL(session, "DynamicForm"), GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IDynamicFormDAL).Save(New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.Id = form, .TitleItem = "Formulaire",
                .Controls = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl) From {control}})

            Assert.Equal(1L, ServiceSeed.Scalar(session, "SELECT COUNT(*) FROM CSP_DYNAMICFORMCONTROL WHERE OBJECTID = :id AND COLUMNSTITLES = 'Nom;Adresse'", "id", form))
        End Using
    End Sub

    ''' <summary>
    ''' Saving a second link object for the same form must update the stored link's results folder
    ''' rather than add a link.
    ''' </summary>
    <Fact>
    Public Sub DynamicFormLinkFacade_Save_of_a_new_link_object_updates_the_stored_link()
        Dim folder As Long = ServiceSeed.NewFolder(m_service)
        Dim template As Long = ServiceSeed.NewFile(m_service, folder)
        Dim form As Long = ServiceSeed.NewFile(m_service, folder)
        Dim reso As Long = ServiceSeed.NewFolder(m_service)
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The template has to be recorded as a dynamic form before links to it are saved.
            ServiceSeed.Execute(session, "INSERT INTO CSP_DYNAMICFORM (OBJECTID, TITLEITEM, CREELE, CREEPAR) VALUES (:id, 'Formulaire', SYSDATE, :usr)", "id", template, "usr", ServiceSeed.UserName)
            Dim facade As New DynamicFormLinkFacade()
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormLink With {.IdObjet = form, .DynamicFormTemplate = New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.Id = template}, .ResoFolderIdGD = folder}, session)
            facade.Save(New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormLink With {.IdObjet = form, .DynamicFormTemplate = New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicForm With {.Id = template}, .ResoFolderIdGD = reso}, session)

            ' The stored folder must be the one from the second save.
            Assert.Equal(reso, ServiceSeed.Scalar(session, "SELECT RESOFOLDERIDGD FROM CSP_DYNAMICFORMLINK WHERE OBJECTID = :id", "id", form))
        End Using
    End Sub

    ''' <summary>
    ''' A stored string ending in CRLF must still split into its two fields. For
    ''' "{Titre=Budget}{Montant=10}" the controls are Titre and Montant, and the values Budget and
    ''' 10.
    ''' </summary>
    <Fact>
    Public Sub FormFacade_FillValuesFields_reads_a_stored_string_that_ends_in_a_line_break()
        Dim controls As List(Of String) = Nothing, values As List(Of String) = Nothing, credit As String = Nothing
        ' Run on a separate task so that a call which never returns makes the wait below fail
        ' instead of hanging the test run.
        Dim fill As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() Call New FormFacade().FillValuesFields(Nothing, "{Titre=Budget}{Montant=10}" & vbCrLf, False, "", "", "", "", controls, values,
                                                                                                               "", "", "", "", "", False, "", credit, 0, New GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres()))
        ' Thirty seconds is the limit. controls and values are read only after the task has
        ' finished.
        Assert.True(fill.Wait(TimeSpan.FromSeconds(30)), "FillValuesFields did not return.")
        Assert.Equal({"Titre", "Montant"}, controls.ToArray())
        Assert.Equal({"Budget", "10"}, values.ToArray())
    End Sub

    ''' <summary>
    ''' Like the agenda styling test: after FillValuesFields and the session's Dispose, the captured
    ''' connection must be closed.
    ''' </summary>
    <Fact>
    Public Sub FormFacade_FillValuesFields_leaves_no_holder_on_the_session()
        GEDEntite.DALFactory.CloseSession()
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim connection As System.Data.IDbConnection = session.Connection
        Dim controls As List(Of String) = Nothing, values As List(Of String) = Nothing, credit As String = Nothing
        ' Most arguments are empty. The values string holds one field, and the lists come back
        ' through the ByRef arguments.
        Call New FormFacade().FillValuesFields(Nothing, "{Titre=Budget}", False, "", "", "", "", controls, values, "", "", "", "", "", False, "", credit, 0, New GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres())
        session.Dispose()
        Assert.Equal(System.Data.ConnectionState.Closed, connection.State)
    End Sub

    ''' <summary>
    ''' The file is flagged as stored in the cloud with an external item id, and the user has no
    ''' token. Declassing must keep that id.
    ''' </summary>
    <Fact>
    Public Sub DeclassementFacade_DeclasserActive_keeps_the_Microsoft_365_link_of_a_file_it_could_not_copy()
        Dim file As Long = ServiceSeed.NewFile(m_service, ServiceSeed.NewFolder(m_service))
        Using session As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The same starting state as the folder test: a new rule, ETAT = 0 and EXEMPLAIRE = 2.
            ServiceSeed.Execute(session, "UPDATE CALENDRIER SET IDREGLE = :r, ETAT = 0, EXEMPLAIRE = 2 WHERE IDOBJET = :id", "r", NewRule(session), "id", file)
            ' The user has no Microsoft 365 token, so the content cannot be copied into a local version.
            ServiceSeed.Execute(session, "UPDATE FICHIER SET MICROSOFT365FILE = '1', MICROSOFT365ID = 'item-1' WHERE OBJETID = :id", "id", file)

            ' The content copy fails, but the call is expected to go on and declass without losing
            ' the link.
            Call New DeclassementFacade().DeclasserActive(file, GEDObjetTypes.Fichier, Date.Today, session, Nothing, String.Empty, ServiceSeed.UserName, 0, String.Empty, String.Empty)

            ' The file is reread, so the external id checked is the stored one.
            Assert.Equal("item-1", Fichier.GetFichier(file, session).Microsoft365ID)
        End Using
    End Sub

End Class
