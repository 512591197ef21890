Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

' The jobs of part 004 whose host is the database (gaps/ged.md §1), each run once on the Oracle
' back-end (parts 010 and 007) over the private MariaDB of scripts/start-db.sh, through the GED
' classes as the programs (013's facades and web service, 012's export) call them.

''' <summary>What every GED database test needs: the factory set as the programs set it, a repository, a folder.</summary>
Public MustInherit Class GedDatabaseTestBase

    Protected ReadOnly Factory As DALFactory

    Protected Sub New()
        Factory = DALFactory.GetInstance()
        GEDEntite.DALFactory = Factory
        AbstractCommand.DALFactory = Factory
        ' The programs run the GED classes for a signed-in user; objects record who created them.
        Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity("tester"), New String() {})
    End Sub

    Protected Shared Function NewCode(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A repository created as the programs create one (AjouterConventionCommand).</summary>
    Protected Shared Function NewConvention(session As DALSession) As Long
        Dim command As New AjouterConventionCommand(NewCode("C"), "Convention de test", NewCode("Titre "), 5, "tester", session, "0", 30, 1, "0")
        command.Executer()
        Return command.IdConvention
    End Function

    ''' <summary>A folder created as the programs create one (AjouterDossierCommand).</summary>
    Protected Shared Function NewFolder(session As DALSession, idConvention As Long, idParent As Long, titre As String) As Dossier
        Dim folder As New Dossier With {.Titre = titre, .description = titre, .IdConvention = idConvention, .IDParent = idParent, .Type = GEDObjetTypes.Dossier, .NumeroIcone = "dossier"}
        Call New AjouterDossierCommand(folder, "tester", Nothing, Nothing, Nothing, session).Executer()
        Return folder
    End Function

    ''' <summary>A new repository and a folder at its root.</summary>
    Protected Shared Function NewFolderInNewConvention(session As DALSession, titre As String) As Dossier
        Dim idConvention As Long = NewConvention(session)
        Return NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, titre)
    End Function

    ''' <summary>A document added with its file as the programs add one (AjouterDocumentCommand).</summary>
    Protected Shared Function NewDocument(session As DALSession, idConvention As Long, idFolder As Long, fileName As String, content As String) As Fichier
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(content)
        Dim document As New Fichier With {.Titre = "", .IdConvention = idConvention}
        Using stream As New IO.MemoryStream(bytes)
            Call New AjouterDocumentCommand(document, stream, bytes.Length, "text/plain", False, fileName, idFolder, "tester", Nothing, session).Executer()
        End Using
        Return document
    End Function

    Protected Shared Function NewUrl(session As DALSession, folder As Dossier, titre As String, address As String) As URL
        Dim link As New URL With {.Titre = titre, .description = titre, .vm = address, .IdConvention = folder.IdConvention, .IDParent = folder.ID, .NumeroIcone = "url"}
        link.Save(session)
        Return link
    End Function

End Class

''' <summary>Objects of a folder other than folders and documents: e-mails, links, shortcuts, references, fact sheets.</summary>
<Collection("Database")>
Public Class GedObjectsDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub Email_SavedReadAndListedByFolder()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Courriels")
            Dim mail As New Email(Email.EMAILTYPE.OUTLOOK, folder.IdConvention, folder.ID, Nothing, "Bonjour")
            mail.Titre = "Compte rendu"
            mail.Subject = "Compte rendu"
            mail.From = "a@example.org"
            mail.SentTo = "b@example.org"
            mail.DeliveredDate = New Date(2024, 3, 1)
            mail.Save(session)
            Assert.True(mail.ID > 0)

            Dim stored As Email = Email.GetEmail(mail.ID, session)
            Assert.Equal("Compte rendu", stored.Subject)
            Assert.Equal("a@example.org", stored.From)
            Assert.Equal(folder.ID, stored.IDParent)
            Assert.Contains(Email.GetEMailsListFromFolder(folder.IdConvention, folder.ID, False, session), Function(m) m.ID = mail.ID)
        End Using
    End Sub

    <Fact>
    Public Sub Url_SavedAndRead()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Liens")
            Dim link As URL = NewUrl(session, folder, "Site", "https://example.org/a")

            Dim stored As URL = URL.GetURL(link.ID, session)
            Assert.Equal("https://example.org/a", stored.vm)
            Assert.Equal(folder.ID, stored.IDParent)
        End Using
    End Sub

    <Fact>
    Public Sub Shortcut_ToADocumentSavedAndListedForItsTarget()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Raccourcis")
            Dim target As URL = NewUrl(session, folder, "Cible", "https://example.org/cible")
            Dim other As Dossier = NewFolder(session, folder.IdConvention, folder.ID, "Ailleurs")

            Dim shortcut As New Raccourci With {.Titre = "Vers la cible", .IdConvention = folder.IdConvention, .IDParent = other.ID, .CibleId = target.ID, .CibleType = GEDObjetTypes.URL, .NumeroIcone = "url"}
            shortcut.Save(session)

            Assert.Equal(target.ID, Raccourci.GetRaccourci(shortcut.ID, session).CibleId)
            Assert.True(Raccourci.HasRaccourci(target.ID, session))
            ' The list gives, for each shortcut to the target, the folder holding it and the shortcut's title.
            Assert.Contains(Raccourci.GetRaccourciList(target.ID, session).Cast(Of Raccourci)(), Function(r) r.ID = other.ID AndAlso r.TitreRacc = "Vers la cible")
        End Using
    End Sub

    <Fact>
    Public Sub CrossReference_BetweenTwoObjectsSeenFromBothSides()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "References")
            Dim a As URL = NewUrl(session, folder, "A", "https://example.org/a")
            Dim b As URL = NewUrl(session, folder, "B", "https://example.org/b")

            ObjetRef.InsertObjetRef(session, New ObjetRef(a.ID, b.ID, ObjetRefTypes.ManuallyObjectReference))

            Assert.True(ObjetRef.HasReferences(session, a.ID))
            Assert.NotNull(ObjetRef.GetObjetRefObjet(session, a.ID, b.ID))
            Assert.Contains(ObjetRef.GetObjetRefBiDirection(session, b.ID).Cast(Of ObjetRef)(), Function(r) r.IdObjet1 = a.ID OrElse r.IdObjet2 = a.ID)
        End Using
    End Sub

    <Fact>
    Public Sub FactSheet_SavedAndFoundByItsOwner()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Fiches")
            Dim owner As URL = NewUrl(session, folder, "Objet decrit", "https://example.org/x")
            Dim dal As IFicheDescriptiveDAL = CType(Factory.GetDAL(session, "FicheDescriptive"), IFicheDescriptiveDAL)

            Dim sheet As New FicheDescriptive With {.Titre = "Fiche", .description = "Fiche de l'objet", .IdConvention = folder.IdConvention, .IDParent = folder.ID,
                .IDObjetProperietaire = owner.ID, .FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Fichier, .Type = GEDObjetTypes.FicheDescriptive, .NumeroIcone = "fichedescriptive"}
            sheet = dal.Save(sheet)
            Assert.True(sheet.ID > 0)

            Dim stored As FicheDescriptive = dal.GetByObjetProprietaire(owner.ID)
            Assert.Equal(sheet.ID, stored.ID)
            Assert.Equal("Fiche", stored.Titre)
        End Using
    End Sub

    <Fact>
    Public Sub EventsAndHistory_OfAnObjectCreatedThenModified()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Historique")
            Dim link As URL = NewUrl(session, folder, "Avant", "https://example.org/h")
            Dim creation As Long = link.IdCreatedEvent

            link = URL.GetURL(link.ID, session)
            link.Titre = "Apres"
            link.Save(session)

            Dim events As EvenementList = GEDObjet.GetListeEvenement(link.ID, 0, -1)
            Assert.Contains(events.Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.Ajouter)
            Assert.Contains(events.Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.Modifier)
            Assert.Equal(TypeEvenement.Modifier, Evenement.GetEvenement(link.IdCreatedEvent, session).TypeEvenement)
            Assert.NotEmpty(History.GetHistoryListByEvenement(creation, session).Cast(Of History)())
            Assert.Contains(History.GetHistoryListByEvenement(link.IdCreatedEvent, session).Cast(Of History)(), Function(h) h.ColumnValue = "Apres")
        End Using
    End Sub

    <Fact>
    Public Sub AMissingRecordRaisesRecordInexistantException()
        Using session As DALSession = Factory.OpenSession()
            Assert.Throws(Of RecordInexistantException)(Function() URL.GetURL(987654321, session))
        End Using
    End Sub

End Class

''' <summary>Search indexing, settings and preferences.</summary>
<Collection("Database")>
Public Class GedSettingsDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub SearchIndex_IndexingRequestQueuesItsMessage()
        Using session As DALSession = Factory.OpenSession()
            Dim queue As IIndexationServiceMessages = CType(Factory.GetDAL(session, "IndexationServiceMessages"), IIndexationServiceMessages)
            Dim objectId As Long = 900000000 + New Random().Next(1000000)

            Call New SendIndexingRequestCommand(objectId, 77, session).Executer()

            Dim message As IndexationServiceMessage = queue.FetchMessageList().Cast(Of IndexationServiceMessage)().Single(Function(m) m.ObjectID = objectId)
            Assert.Equal(IndexationServiceMessage.IndexationTasks.AddDocument, message.Task)
            Assert.Equal(77L, message.ConventionID)
            queue.DeleteMessage(message.ID)
        End Using
    End Sub

    <Fact>
    Public Sub ConventionParameters_ReadAndCounterUpdated()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim params As Parametres = Parametres.GetParameters(session, idConvention)
            Assert.Equal(idConvention, params.IdConvention)

            Parametres.UpdateNextResolutionNumber(session, idConvention, 42)
            Assert.Equal(42L, Parametres.GetParameters(session, idConvention).ResolutionNumberNextNumber)
        End Using
    End Sub

    <Fact>
    Public Sub UserPreference_AddedReadAndUpdated()
        Using session As DALSession = Factory.OpenSession()
            Dim dal As IUserPreferenceDAL = CType(Factory.GetDAL(session, "UserPreference"), IUserPreferenceDAL)
            Dim userId As Long = 800000000 + New Random().Next(1000000)
            Dim preference As New UserPreference With {.UserID = userId, .Group = UserPreferenceGroup.Reports, .Key = 1, .Value = "A4"}
            preference.Save(session)

            Dim stored As UserPreference = dal.GetByUserGroupAndKey(userId, UserPreferenceGroup.Reports, 1)
            Assert.Equal("A4", stored.Value)
            stored.Value = "Lettre"
            stored.Save(session)
            Assert.Equal("Lettre", dal.GetByUserGroupAndKey(userId, UserPreferenceGroup.Reports, 1).Value)
        End Using
    End Sub

End Class
