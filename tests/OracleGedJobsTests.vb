Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command

' The GED jobs of part 004 on the Oracle back-end (parts 010 and 007), run on the private MariaDB of
' scripts/start-db.sh through stubs/Oracle.DataAccess, as the programs call them: the factory of the
' "default" connection string (providerName Oracle.DataAccess.Client) set on GEDEntite and
' AbstractCommand, then the GED classes and commands.
<Collection("Database")>
Public Class OracleGedJobsTests

    Private ReadOnly m_factory As DALFactory

    Public Sub New()
        m_factory = DALFactory.GetInstance()
        GEDEntite.DALFactory = m_factory
        AbstractCommand.DALFactory = m_factory
        ' The programs run the GED classes for a signed-in user; objects record who created them.
        Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity("tester"), New String() {})
    End Sub

    Private Shared Function NewCode(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A repository created as the programs create one (AjouterConventionCommand).</summary>
    Private Shared Function NewConvention(session As DALSession) As Long
        Dim command As New AjouterConventionCommand(NewCode("C"), "Convention de test", NewCode("Titre "), 5, "tester", session, "0", 30, 1, "0")
        command.Executer()
        Return command.IdConvention
    End Function

    ''' <summary>A folder created as the programs create one (AjouterDossierCommand).</summary>
    Private Shared Function NewFolder(session As DALSession, idConvention As Long, idParent As Long, titre As String) As Dossier
        Dim folder As New Dossier With {.Titre = titre, .description = titre, .IdConvention = idConvention, .IDParent = idParent, .Type = GEDObjetTypes.Dossier, .NumeroIcone = "dossier"}
        Dim command As New AjouterDossierCommand(folder, "tester", Nothing, Nothing, Nothing, session)
        command.Executer()
        Return folder
    End Function

    ''' <summary>A document added with its file as the programs add one (AjouterDocumentCommand).</summary>
    Private Shared Function NewDocument(session As DALSession, idConvention As Long, idFolder As Long, fileName As String, content As String) As Fichier
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(content)
        Dim document As New Fichier With {.Titre = "", .IdConvention = idConvention}
        Using stream As New IO.MemoryStream(bytes)
            Call New AjouterDocumentCommand(document, stream, bytes.Length, "text/plain", False, fileName, idFolder, "tester", Nothing, session).Executer()
        End Using
        Return document
    End Function

    ''' <summary>
    ''' A setting of App.config the job reads. Under Mono, System.Web's HttpUtility (reached through part
    ''' 002's encoding) swaps the configuration for a web one without App.config's appSettings; the
    ''' setting is then written back where it went missing.
    ''' </summary>
    Private Shared Sub EnsureSetting(key As String, value As String)
        If Configuration.ConfigurationManager.AppSettings(key) Is Nothing Then
            Configuration.ConfigurationManager.AppSettings(key) = value
        End If
    End Sub

    <Fact>
    Public Sub Convention_CreatedReadAndListed()
        Using session As DALSession = m_factory.OpenSession()
            Dim id As Long = NewConvention(session)

            Dim convention As Convention = Convention.GetConvention(id, session)
            Assert.Equal(id, convention.ID)
            Assert.True(convention.DossierId > 0)
            Assert.Equal(5, convention.nbVersionMax)
            Assert.Contains(Convention.ObtenirConventionList(session).Cast(Of Convention)(), Function(c) c.ID = id)
        End Using
    End Sub

    <Fact>
    Public Sub Folder_CreatedDeletedToTheRecycleBinAndRestored()
        Using session As DALSession = m_factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim root As Long = Convention.GetConvention(idConvention, session).DossierId
            Dim parent As Dossier = NewFolder(session, idConvention, root, "Parent")
            Dim child As Dossier = NewFolder(session, idConvention, parent.ID, "Enfant")
            Assert.Equal(parent.ID, Dossier.GetDossier(child.ID, session).IDParent)
            Assert.Contains(Dossier.GetDossierListByConvention(idConvention, session).Cast(Of Dossier)(), Function(d) d.ID = child.ID)

            Dossier.GetDossier(child.ID, session).Delete(session)
            Assert.Equal("O", Dossier.GetDossier(child.ID, session).Supprime)
            Dossier.GetDossier(child.ID, session).Restore(session)
            Assert.NotEqual("O", Dossier.GetDossier(child.ID, session).Supprime)
        End Using
    End Sub

    <Fact>
    Public Sub Document_AddedWithItsFileStoredNewVersionCheckedOutAndIn()
        Using session As DALSession = m_factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim folder As Dossier = NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, "Documents")
            EnsureSetting("StoreFileIntoFileSystem", "TRUE")
            EnsureSetting("FileSystemPath", "filestore")
            Dim document As Fichier = NewDocument(session, idConvention, folder.ID, "note.txt", "premiere version")

            Dim stored As Fichier = Fichier.GetFichier(document.ID, session)
            Assert.Equal("note.txt", stored.Titre)
            Assert.Equal(folder.ID, stored.IDParent)
            Dim versions As VersionFichierList = Fichier.FetchListeVersionsFichier(document.ID, session)
            Assert.Equal(1, versions.Count)
            Using stored1 As IO.FileStream = AlroToUtils.ReadFileFromDisk(versions(0).NomFichierUnique), reader As New IO.StreamReader(stored1)
                Assert.Equal("premiere version", reader.ReadToEnd())
            End Using

            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("seconde version")
            Using stream As New IO.MemoryStream(bytes)
                Call New AjouterVersionDocumentCommand(New VersionFichier With {.NomFichier = "note.txt"}, stream, bytes.Length, document.ID, "tester", session).Executer()
            End Using
            Assert.Equal(2, Fichier.FetchListeVersionsFichier(document.ID, session).Count)

            stored.Verrouiller("tester")
            Assert.True(Fichier.GetFichier(document.ID, session).EstVerrouille)
            Fichier.GetFichier(document.ID, session).Deverrouiller("tester", False)
            Assert.False(Fichier.GetFichier(document.ID, session).EstVerrouille)
        End Using
    End Sub

End Class
