Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

' The jobs of part 004 whose host is the database (gaps/ged.md §1), each run once on the Oracle
' back-end (parts 010 and 007) over the private MariaDB of scripts/start-db.sh, through the GED
' classes as the programs (013's facades and web service, 012's export) call them.

''' <summary>What every GED database test needs: the factory set as the programs set it, a repository, a folder.</summary>
Public MustInherit Class GedDatabaseTestBase

    ''' <summary>
    ''' The factory every test opens its sessions from. It is set once per test instance, and the
    ''' constructor hands the same object to the entity and command classes.
    ''' </summary>
    Protected ReadOnly Factory As DALFactory

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. GEDEntite and
    ''' AbstractCommand get the same factory as the tests, which makes entity methods and commands
    ''' resolve their DALs through it. This must happen before any helper below runs, since each of
    ''' them saves through those classes.
    ''' </summary>
    Protected Sub New()
        Factory = DALFactory.GetInstance()
        GEDEntite.DALFactory = Factory
        AbstractCommand.DALFactory = Factory
        ' The programs run the GED classes for a signed-in user; objects record who created them.
        Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity("tester"), New String() {})
    End Sub

    ''' <summary>
    ''' Adds the first eight hex digits of a new GUID ("N" format has no hyphens) to the prefix. For
    ''' example, NewCode("C") gives "C" plus eight hex characters, nine characters in all. Repeated
    ''' runs against the same database then seldom hit unique-code checks on codes, titles or names
    ''' left by earlier runs.
    ''' </summary>
    Protected Shared Function NewCode(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A repository created as the programs create one (AjouterConventionCommand).</summary>
    Protected Shared Function NewConvention(session As DALSession) As Long
        ' The repository code and title both come from NewCode, so every call makes a new
        ' repository. IdConvention is read only after Executer, because the command fills it in
        ' while inserting.
        Dim command As New AjouterConventionCommand(NewCode("C"), "Convention de test", NewCode("Titre "), 5, "tester", session, "0", 30, 1, "0")
        command.Executer()
        Return command.IdConvention
    End Function

    ''' <summary>A folder created as the programs create one (AjouterDossierCommand).</summary>
    Protected Shared Function NewFolder(session As DALSession, idConvention As Long, idParent As Long, titre As String, Optional calendar As Calendrier = Nothing) As Dossier
        ' The folder gets no metadata, uniqueness group or taxonomy. Its description copies the
        ' title. When calendar is Nothing, the folder is saved without a classification.
        Dim folder As New Dossier With {.Titre = titre, .description = titre, .IdConvention = idConvention, .IDParent = idParent, .Type = GEDObjetTypes.Dossier, .NumeroIcone = "dossier", .CalendrierConservation = calendar}
        ' The three Nothing arguments are the metadata instances, uniqueness instance and taxonomy
        ' that the metadata test passes in those positions. Callers read folder.ID afterwards, so
        ' the command is expected to write the new id into the object it was given.
        Call New AjouterDossierCommand(folder, "tester", Nothing, Nothing, Nothing, session).Executer()
        Return folder
    End Function

    ''' <summary>A new repository and a folder at its root.</summary>
    Protected Shared Function NewFolderInNewConvention(session As DALSession, titre As String) As Dossier
        Dim idConvention As Long = NewConvention(session)
        ' The convention is read back after creation to get DossierId, its root folder, which
        ' becomes the parent of the new folder.
        Return NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, titre)
    End Function

    ''' <summary>A document added with its file as the programs add one (AjouterDocumentCommand).</summary>
    Protected Shared Function NewDocument(session As DALSession, idConvention As Long, idFolder As Long, fileName As String, content As String, Optional calendar As Calendrier = Nothing) As Fichier
        ' The length passed to the command is the UTF-8 byte count, not the character count. For
        ' example, "été" is three characters but five bytes.
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(content)
        ' The calendar may be Nothing. When it is set, the document is classified with it at
        ' creation, and the report tests rely on that.
        Dim document As New Fichier With {.Titre = "", .IdConvention = idConvention, .CalendrierConservation = calendar}
        ' The stream is disposed when this block ends, right after Executer, so the command has to
        ' read all of the content during Executer.
        Using stream As New IO.MemoryStream(bytes)
            Call New AjouterDocumentCommand(document, stream, bytes.Length, "text/plain", False, fileName, idFolder, "tester", Nothing, session).Executer()
        End Using
        Return document
    End Function

    ''' <summary>A classification code of the plan with a retention rule, and a calendar on both, ready for an object.</summary>
    Protected Shared Function NewCalendar(session As DALSession, idConvention As Long) As Calendrier
        ' The rule is saved first so that rule.ID exists when the classification code is
        ' associated with it below.
        Dim rule As New RegleConservation With {.Code = NewCode("R"), .Titre = "Dossiers du personnel", .IdConvention = idConvention}
        rule.Save(session)
        ' ValidationCodeUnique is on, so saving a second code with the same Code in this
        ' repository is refused. The classification test checks this with a duplicate.
        Dim code As New CodeClassification With {.Code = NewCode("100-"), .Titre = "Gestion du personnel", .IdConvention = idConvention, .ValidationCodeUnique = True}
        Dim command As New AjouterCodeClassificationCommand(session, code)
        ' The code is created through the command, as the programs do. The command returns only
        ' the new id in ReturnId, so the code is read back from the database before it is changed.
        command.Executer()
        code = CodeClassification.GetCodeClassification(session, command.ReturnId)
        ' The rule is associated with the stored copy of the code, and only then is the code saved
        ' again. Both changes therefore go through that one object.
        code.AssocierRegle(session, rule.ID)
        code.Save(session)
        ' The calendar itself is not saved here. It reaches the database when an object is saved
        ' with it, or when its IdObjet is set and Save is called. Callers that use it for several
        ' objects pass one Clone() per object, so each object gets its own instance. The transfer
        ' and disposition dates are fixed, and a test reads the disposition date back unchanged.
        Return New Calendrier With {.CalendrierCodeClassification = code, .CalendrierRegleConservation = rule,
            .TypeExemplaire = ExemplaireTypes.PRIMAIRE, .DateTransfert = New Date(2030, 1, 1), .DateDisposition = New Date(2035, 1, 1)}
    End Function

    ''' <summary>A box-type container of a deposit, at the root of the repository.</summary>
    Protected Shared Function NewContainer(session As DALSession, convention As Convention, etat As Contenant.ETAT) As Contenant
        ' The deposit context works on the repository set in ConventionCourante. The deposit is
        ' then read back by its exact code and repository id, which is how DepotId is obtained for
        ' the container.
        Dim deposits As New DepotContexte(session) With {.ConventionCourante = convention}
        Dim deposit As New Depot With {.Code = NewCode("D"), .DepotDescription = "Entrepot principal"}
        deposits.CreerNouveauDepot(deposit)
        deposit = deposits.FindDepotByCodeExactly(deposit.Code, convention.ID)
        ' The box type must be saved before the container so that boxType.Id holds the stored id.
        Dim boxType As New TypeDeContenant With {.Code = NewCode("B"), .Description = "Boite", .IdConvention = convention.ID}
        boxType.Save(session)
        ' The container sits at the repository's root folder. etat sets its starting state: the
        ' downgrading and transfer-slip tests pass SEMI_ACTIF, and the others pass ACTIF.
        Dim container As New Contenant With {.NoContenant = NewCode("C"), .Titre = "Boite 1", .IdConvention = convention.ID, .IDParent = convention.DossierId,
            .IdTypeDeContenant = boxType.Id, .IdDepot = deposit.DepotId, .EtatCourant = etat}
        container.Save(session)
        Return container
    End Function

    ''' <summary>
    ''' Builds a paper folder at the repository root with its own clone of the plan, so the caller's
    ''' calendar stays free for other objects. The fixed opening date is read back by the physical
    ''' archives test.
    ''' </summary>
    Protected Shared Function NewPhysicalFolder(session As DALSession, convention As Convention, plan As Calendrier) As DossierPhysique
        Dim physicalFolder As New DossierPhysique With {.Titre = "Dossier papier", .IdConvention = convention.ID, .IDParent = convention.DossierId, .CalendrierConservation = plan.Clone(),
            .DateOuverture = New Date(2023, 1, 1)}
        physicalFolder.Save(session)
        Return physicalFolder
    End Function

    ''' <summary>
    ''' Saves a link directly through the entity's Save rather than through a command. The address
    ''' goes in vm, and the link takes its repository and parent from the given folder.
    ''' </summary>
    Protected Shared Function NewUrl(session As DALSession, folder As Dossier, titre As String, address As String, Optional calendar As Calendrier = Nothing) As URL
        Dim link As New URL With {.Titre = titre, .description = titre, .vm = address, .IdConvention = folder.IdConvention, .IDParent = folder.ID, .NumeroIcone = "url", .CalendrierConservation = calendar}
        link.Save(session)
        Return link
    End Function

End Class

''' <summary>Objects of a folder other than folders and documents: e-mails, links, shortcuts, references, fact sheets.</summary>
<Collection("Database")>
Public Class GedObjectsDbTests
    Inherits GedDatabaseTestBase

    ''' <summary>
    ''' Every class in this file shares the Database collection, and xUnit never runs tests of one
    ''' collection in parallel. Tests that count rows, close the factory's session or read shared
    ''' queues therefore do not interleave.
    ''' </summary>
    <Fact>
    Public Sub Email_SavedReadAndListedByFolder()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Courriels")
            ' The mail starts in the folder's repository with the folder as its parent. The
            ' subject, sender, recipient and delivery date are set before the single Save, so one
            ' insert writes them all.
            Dim mail As New Email(Email.EMAILTYPE.OUTLOOK, folder.IdConvention, folder.ID, Nothing, "Bonjour")
            mail.Titre = "Compte rendu"
            mail.Subject = "Compte rendu"
            mail.From = "a@example.org"
            mail.SentTo = "b@example.org"
            mail.DeliveredDate = New Date(2024, 3, 1)
            mail.Save(session)
            ' Save assigns the id, and the reads below use it.
            Assert.True(mail.ID > 0)

            Dim stored As Email = Email.GetEmail(mail.ID, session)
            Assert.Equal("Compte rendu", stored.Subject)
            Assert.Equal("a@example.org", stored.From)
            Assert.Equal(folder.ID, stored.IDParent)
            ' The folder listing must include the new mail, which shows that IDParent was stored
            ' and used as the folder key.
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
    Public Sub Shortcut_ToAnObjectSavedAndListedForItsTarget()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Raccourcis")
            Dim target As URL = NewUrl(session, folder, "Cible", "https://example.org/cible")
            Dim other As Dossier = NewFolder(session, folder.IdConvention, folder.ID, "Ailleurs")

            ' CibleId and CibleType together name the target, and the type here matches the URL
            ' being pointed to. The shortcut lives in a second folder, so its parent differs from
            ' the target's.
            Dim shortcut As New Raccourci With {.Titre = "Vers la cible", .IdConvention = folder.IdConvention, .IDParent = other.ID, .CibleId = target.ID, .CibleType = GEDObjetTypes.URL, .NumeroIcone = "url"}
            shortcut.Save(session)

            Assert.Equal(target.ID, Raccourci.GetRaccourci(shortcut.ID, session).CibleId)
            ' HasRaccourci is asked about the target's id, not the shortcut's. It answers whether
            ' anything points to that object.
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

            ' A single reference row is inserted, with A first and B second.
            ObjetRef.InsertObjetRef(session, New ObjetRef(a.ID, b.ID, ObjetRefTypes.ManuallyObjectReference))

            Assert.True(ObjetRef.HasReferences(session, a.ID))
            Assert.NotNull(ObjetRef.GetObjetRefObjet(session, a.ID, b.ID))
            ' The reference is looked up from B's side even though B is the second object of the
            ' row, so the bidirectional query must match either column.
            Assert.Contains(ObjetRef.GetObjetRefBiDirection(session, b.ID).Cast(Of ObjetRef)(), Function(r) r.IdObjet1 = a.ID OrElse r.IdObjet2 = a.ID)
        End Using
    End Sub

    <Fact>
    Public Sub FactSheet_SavedAndFoundByItsOwner()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Fiches")
            Dim owner As URL = NewUrl(session, folder, "Objet decrit", "https://example.org/x")
            ' The DAL is fetched by its name string and cast to its interface. Fact sheets are
            ' saved through this DAL rather than through an entity Save.
            Dim dal As IFicheDescriptiveDAL = CType(Factory.GetDAL(session, "FicheDescriptive"), IFicheDescriptiveDAL)

            Dim sheet As New FicheDescriptive With {.Titre = "Fiche", .description = "Fiche de l'objet", .IdConvention = folder.IdConvention, .IDParent = folder.ID,
                .IDObjetProperietaire = owner.ID, .FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Fichier, .Type = GEDObjetTypes.FicheDescriptive, .NumeroIcone = "fichedescriptive"}
            ' The DAL returns the saved sheet, and the variable is replaced with it so that
            ' sheet.ID holds the new id.
            sheet = dal.Save(sheet)
            Assert.True(sheet.ID > 0)

            ' The sheet is found by the id of the object it describes (IDObjetProperietaire), not
            ' by its own id.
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
            ' The creation event id is kept before the change, because the assertion below shows
            ' that after the second Save, IdCreatedEvent holds the modification event.
            Dim creation As Long = link.IdCreatedEvent

            ' The link is read back before being changed, so the Save below is an update of a
            ' stored object, as the programs do it.
            link = URL.GetURL(link.ID, session)
            link.Titre = "Apres"
            link.Save(session)

            Dim events As EvenementList = GEDObjet.GetListeEvenement(link.ID, 0, -1)
            Assert.Contains(events.Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.Ajouter)
            Assert.Contains(events.Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.Modifier)
            Assert.Equal(TypeEvenement.Modifier, Evenement.GetEvenement(link.IdCreatedEvent, session).TypeEvenement)
            ' The creation event must have history rows of its own. These are separate from the
            ' rows the modification adds under its own event.
            Assert.NotEmpty(History.GetHistoryListByEvenement(creation, session).Cast(Of History)())
            ' The modification's history records the new title value, which is what a change log
            ' needs in order to show what the object became.
            Assert.Contains(History.GetHistoryListByEvenement(link.IdCreatedEvent, session).Cast(Of History)(), Function(h) h.ColumnValue = "Apres")
        End Using
    End Sub

    <Fact>
    Public Sub AMissingRecordRaisesRecordInexistantException()
        Using session As DALSession = Factory.OpenSession()
            ' 987654321 is an id no test creates. A Function lambda is used because GetURL returns
            ' a value, and the read must throw rather than return Nothing.
            Assert.Throws(Of RecordInexistantException)(Function() URL.GetURL(987654321, session))
        End Using
    End Sub

    <Fact>
    Public Sub CrossReference_RemovedWithAllReferencesOfTheObjectItPointsTo()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "References")
            Dim a As URL = NewUrl(session, folder, "A", "https://example.org/a")
            Dim b As URL = NewUrl(session, folder, "B", "https://example.org/b")
            ' The reference runs from A to B, so B appears only as the second object.
            ObjetRef.InsertObjetRef(session, New ObjetRef(a.ID, b.ID, ObjetRefTypes.ManuallyObjectReference))

            ' Deleting all references of B, which A points to.
            Call New ObjetRef(b.ID, 0).Delete(session)

            ' Nothing is left when looking from A's side. The delete keyed on B alone therefore
            ' removed a row where B was the second object.
            Assert.Empty(ObjetRef.GetObjetRefBiDirection(session, a.ID).Cast(Of ObjetRef)())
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
            ' The id is drawn above 900000000 and below 901000000, a range far from real object
            ' ids, so Single below finds only this run's message.
            Dim objectId As Long = 900000000 + New Random().Next(1000000)

            ' 77 is passed as the repository id and comes back as the message's ConventionID,
            ' which shows the command stores it as given.
            Call New SendIndexingRequestCommand(objectId, 77, session).Executer()

            ' Single fails if the queue holds no message or several messages for this object id.
            ' The command is therefore expected to queue exactly one message per request.
            Dim message As IndexationServiceMessage = queue.FetchMessageList().Cast(Of IndexationServiceMessage)().Single(Function(m) m.ObjectID = objectId)
            Assert.Equal(IndexationServiceMessage.IndexationTasks.AddDocument, message.Task)
            Assert.Equal(77L, message.ConventionID)
            ' The message is removed so that later runs, which read the whole queue, do not meet
            ' it.
            queue.DeleteMessage(message.ID)
        End Using
    End Sub

    <Fact>
    Public Sub ConventionParameters_ReadAndCounterUpdated()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            ' A new repository already has its parameter row, since it can be read straight after
            ' creation without any insert.
            Dim params As Parametres = Parametres.GetParameters(session, idConvention)
            Assert.Equal(idConvention, params.IdConvention)

            Parametres.UpdateNextResolutionNumber(session, idConvention, 42)
            ' The expected value is written 42L so that both sides of the comparison are Long, the
            ' type of ResolutionNumberNextNumber.
            Assert.Equal(42L, Parametres.GetParameters(session, idConvention).ResolutionNumberNextNumber)
        End Using
    End Sub

    <Fact>
    Public Sub UserPreference_AddedReadAndUpdated()
        Using session As DALSession = Factory.OpenSession()
            Dim dal As IUserPreferenceDAL = CType(Factory.GetDAL(session, "UserPreference"), IUserPreferenceDAL)
            ' A user id above 800000000 is drawn at random so that this user's preferences do not
            ' collide with other runs.
            Dim userId As Long = 800000000 + New Random().Next(1000000)
            Dim preference As New UserPreference With {.UserID = userId, .Group = UserPreferenceGroup.Reports, .Key = 1, .Value = "A4"}
            preference.Save(session)

            ' The user, group and key together find the preference. The second Save below must
            ' update this row, not add another one, or the next read would be ambiguous.
            Dim stored As UserPreference = dal.GetByUserGroupAndKey(userId, UserPreferenceGroup.Reports, 1)
            Assert.Equal("A4", stored.Value)
            stored.Value = "Lettre"
            stored.Save(session)
            Assert.Equal("Lettre", dal.GetByUserGroupAndKey(userId, UserPreferenceGroup.Reports, 1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub ConventionParameters_NewRepositoryKeepsBlockEditInApproval()
        Using session As DALSession = Factory.OpenSession()
            ' A newly created repository must already have BlockEditFormInApproval set, without
            ' any change to its parameters.
            Assert.True(Parametres.GetParameters(session, NewConvention(session)).BlockEditFormInApproval)
        End Using
    End Sub

    <Fact>
    Public Sub ConventionParameters_BlockEditInApprovalSavedOnItsOwn()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim params As Parametres = Parametres.GetParameters(session, idConvention)
            params.BlockEditFormInApproval = True
            ' The whole parameter object is handed to MettreAJourUnParametre. The test expects the
            ' flag to be stored by that call alone, with no other save.
            Call New ParametresContexte(session).MettreAJourUnParametre(params)
            Assert.True(Parametres.GetParameters(session, idConvention).BlockEditFormInApproval)
        End Using
    End Sub

End Class

''' <summary>Folders moved and duplicated; metadata, uniqueness group and taxonomy given to a folder.</summary>
<Collection("Database")>
Public Class GedFolderDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub Folder_MovedAndDuplicatedWithItsContent()
        Using session As DALSession = Factory.OpenSession()
            ' Folders of a repository are classified in its plan: each one carries a calendar.
            Dim idConvention As Long = NewConvention(session)
            Dim root As Long = Convention.GetConvention(idConvention, session).DossierId
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            ' Each object gets its own clone of the plan. One calendar instance shared between
            ' objects would carry the id of the first object it was saved with.
            Dim source As Dossier = NewFolder(session, idConvention, root, "Source", plan.Clone())
            Dim destination As Dossier = NewFolder(session, idConvention, root, "Destination", plan.Clone())
            Dim moved As Dossier = NewFolder(session, idConvention, source.ID, "Deplace", plan.Clone())
            NewUrl(session, moved, "Lien", "https://example.org/l", plan.Clone())

            ' The folder and its link move from Source to Destination. After the command, the
            ' stored parent is read back rather than trusted from the in-memory object.
            Call New DéplacerDossierCommand(moved.ID, destination.ID, "tester", True, session).Executer()
            Assert.Equal(destination.ID, Dossier.GetDossier(moved.ID, session).IDParent)

            ' The moved folder, now under Destination, is duplicated back into Source with its
            ' content.
            Call New DupliquerDossierCommand(moved.ID, source.ID, "tester", True, True, session).Executer()
            ' Only the copy can match a child of Source titled "Deplace", because the original was
            ' moved out of Source above. Single therefore also checks that exactly one copy was
            ' made.
            Dim copy As Dossier = Dossier.GetDossierListByConvention(source.IdConvention, session).Cast(Of Dossier)().Single(Function(d) d.IDParent = source.ID AndAlso d.Titre = "Deplace")
            Assert.NotEqual(moved.ID, copy.ID)
            ' The copy's own children include the link, which shows the content was duplicated
            ' along with the folder.
            Assert.Contains(ObjetSysteme.GetEnfantListe(copy.ID, session), Function(o) o.Titre = "Lien")
            ' Duplicating must not move the original: it stays under Destination.
            Assert.Equal(destination.ID, Dossier.GetDossier(moved.ID, session).IDParent)
        End Using
    End Sub

    <Fact>
    Public Sub Folder_TitleReadAndSavedTwiceReadsBackUnchanged()
        Using session As DALSession = Factory.OpenSession()
            ' The title mixes an ampersand, an apostrophe and accented letters. Each pass reads
            ' the folder, changes only its description and saves it, so the title goes through two
            ' full read and write cycles. It must come back identical.
            Dim folder As Dossier = NewFolderInNewConvention(session, "R&D d'été")
            For Each description As String In {"Premier", "Second"}
                folder = Dossier.GetDossier(folder.ID, session)
                folder.description = description
                folder.Save(session)
            Next
            Assert.Equal("R&D d'été", Dossier.GetDossier(folder.ID, session).Titre)
        End Using
    End Sub

    <Fact>
    Public Sub Metadata_ModelInstanceOnAFolderUniquenessGroupAndTaxonomy()
        Using session As DALSession = Factory.OpenSession()
            ' Obligatoire is given as the string "0". ApplyToFolder lets instances of this model
            ' be attached to folders, as happens below.
            Dim model As New ModeleMetadonnee(NewCode("Numero_"), MetadataTypes.Texte) With {.Taille = 20, .ApplyToFolder = True, .Obligatoire = "0"}
            model.Save(session)
            Assert.True(model.Id > 0)
            Assert.Equal(model.Nom, ModeleMetadonnee.GetModeleMetadonnee(session, model.Id).Nom)

            ' The group's JSON names the model by its id, written inside quotes. For a model with
            ' id 15 the value is {"x":[{"Metadata":"15"}]}.
            Dim group As New GroupeUniciteMetadonnee With {.Nom = NewCode("Groupe "), .Avertissement = "Deja utilise", .JsonValue = "{""x"":[{""Metadata"":""" & model.Id & """}]}"}
            group.Save(session)
            ' The insert gives the group no id back: the programs find it again in the list.
            group = GroupeUniciteMetadonnee.GetGroupeMetadonneeList(session).Single(Function(g) g.Nom = group.Nom)
            ' The model is linked only after the group is read back, because AssocierModele needs
            ' the stored group.Id.
            group.AssocierModele(model, session)
            Assert.Equal("Deja utilise", GroupeUniciteMetadonnee.GetGroupeMetadonnee(session, group.Id).Avertissement)

            Dim instance As InstanceMetadonnee = model.CreerMetadataInstance()
            instance.Valeur = "D-001"
            Dim instances As New InstanceMetadonneeList From {instance}
            Dim idConvention As Long = NewConvention(session)
            Dim folder As New Dossier With {.Titre = "Avec metadonnees", .IdConvention = idConvention, .IDParent = Convention.GetConvention(idConvention, session).DossierId, .Type = GEDObjetTypes.Dossier, .NumeroIcone = "dossier"}
            ' The uniqueness instance holds the group's id as text in ListIdsModeles, and the
            ' folder's stored instance must return the same text.
            Dim unicity As New InstanceGrpUniciteMetadonnee With {.ListIdsModeles = group.Id.ToString()}
            ' LstTypeObjets is a comma-separated list of object types. The assertion below checks
            ' that Url, one entry of that list, is reported as used.
            Dim taxonomy As New InstanceTaxonomy With {.IdModele = model.Id, .LstTypeObjets = "Fichier,Url"}
            ' The folder, its metadata value, its uniqueness instance and its taxonomy are all
            ' saved by this one command, as the folder screens save them.
            Call New AjouterDossierCommand(folder, "tester", instances, unicity, taxonomy, session).Executer()

            ' Single checks that the folder got exactly one metadata instance, the one passed to
            ' the command.
            Dim stored As InstanceMetadonnee = InstanceMetadonneeList.GetInstanceMetadonneeList(session, folder.ID).Cast(Of InstanceMetadonnee)().Single()
            Assert.Equal("D-001", stored.Valeur)
            Assert.Equal(model.Id, stored.IDModeleMetadonnee)
            Assert.Equal(group.Id.ToString(), InstanceGrpUniciteMetadonnee.GetUnicityInstance(folder.ID, session).ListIdsModeles)
            Dim storedTaxonomy As InstanceTaxonomy = InstanceTaxonomy.GetTaxonomyInstance(folder.ID, session)
            Assert.Equal(model.Id, storedTaxonomy.IdModele)
            Assert.True(storedTaxonomy.IsUsingTypeObjet(InstanceTaxonomy.TypeObjetApplique.Url))
            ' A group that a folder's uniqueness instance uses cannot be deleted.
            Assert.Throws(Of InstanceGrpUniciteIsUsedException)(Sub() group.Delete(session))
        End Using
    End Sub

    <Fact>
    Public Sub MetadataGroup_SavedAgainKeepsItsModels()
        Using session As DALSession = Factory.OpenSession()
            Dim model As New ModeleMetadonnee(NewCode("Poste_"), MetadataTypes.Texte) With {.Taille = 20, .ApplyToFolder = True, .Obligatoire = "0"}
            model.Save(session)
            ' The group is saved before AssocierModele so that it has an id to link the model to.
            Dim group As New GroupeMetadonnee With {.Titre = NewCode("Fiche "), .Description = "Fiche"}
            group.Save(session)
            group.AssocierModele(model, session)

            ' A fresh copy is read, and only its description is changed before saving. Saving that
            ' copy must not drop or duplicate the model link made above.
            Dim stored As GroupeMetadonnee = GroupeMetadonnee.GetGroupeMetadonnee(session, group.Id)
            stored.Description = "Fiche employe"
            stored.Save(session)
            ' Assert.Equal compares the two sequences element by element, so the group must list
            ' exactly one model, this one.
            Assert.Equal({model.Id}, GroupeMetadonnee.GetGroupeMetadonnee(session, group.Id).ModelMetaList.Select(Function(m) m.Id))
        End Using
    End Sub

    <Fact>
    Public Sub Metadata_ListModelSavedAgainWithoutReadingItsValuesKeepsThem()
        Using session As DALSession = Factory.OpenSession()
            Dim model As New ModeleMetadonnee(NewCode("Statut_"), MetadataTypes.ListeValeurs) With {.Taille = 20, .ApplyToFolder = True, .Obligatoire = "0"}
            ' A list-of-values model is saved together with its two values.
            model.ValeurList = New ModeleMetadonneeValeurList From {New ModeleMetadonneeValeur("Ouvert"), New ModeleMetadonneeValeur("Ferme")}
            model.Save(session)

            ' The model is read back and saved without its values ever being read. The values must
            ' survive that save.
            Dim stored As ModeleMetadonnee = ModeleMetadonnee.GetModeleMetadonnee(session, model.Id)
            stored.Save(session)
            ' The values are sorted before comparing, so the order in which the database returns
            ' them does not matter. "Ferme" sorts before "Ouvert".
            Assert.Equal({"Ferme", "Ouvert"}, ModeleMetadonneeValeurList.GetModeleMetadonneeValeurList(session, model.Id).Select(Function(v) v.Valeur).OrderBy(Function(v) v).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Folder_MoveIsLoggedOnce()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim root As Long = Convention.GetConvention(idConvention, session).DossierId
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            Dim destination As Dossier = NewFolder(session, idConvention, root, "Destination", plan.Clone())
            Dim moved As Dossier = NewFolder(session, idConvention, root, "Deplace", plan.Clone())

            Call New DéplacerDossierCommand(moved.ID, destination.ID, "tester", True, session).Executer()

            ' The events are fetched through the event DAL by object id and entity type Dossier.
            ' "evenement" is the name the factory knows that DAL by.
            Dim events As EvenementList = CType(Factory.GetDAL(session, "evenement"), IEvenementDAL).GetListeEvenement(moved.ID, GEDEntiteTypes.Dossier, 0, -1)
            ' Assert.Single with a predicate requires exactly one Deplacer event. A move recorded
            ' twice would fail here.
            Assert.Single(events.Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.Deplacer)
        End Using
    End Sub

End Class

''' <summary>Classification plan, retention rules, their calendar on an object, rule collections.</summary>
<Collection("Database")>
Public Class GedRetentionDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub ClassificationCode_WithItsRetentionRuleAndAnObjectCalendar()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Classe")
            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            Dim rule As RegleConservation = plan.CalendrierRegleConservation
            Dim code As CodeClassification = plan.CalendrierCodeClassification
            Assert.True(rule.ID > 0)
            Assert.Equal(rule.Code, RegleConservation.GetRegleConservation(rule.ID, session).Code)
            Assert.True(code.ID > 0)
            ' A code is unique in its repository's plan.
            Dim sameCode As New CodeClassification With {.Code = code.Code, .Titre = "Doublon", .IdConvention = folder.IdConvention, .ValidationCodeUnique = True}
            ' The new code is not saved under a different id: Save throws, because the same Code
            ' already exists in this repository.
            Assert.Throws(Of CodeClassificationValidationCodeExistantException)(Sub() sameCode.Save(session))
            Assert.Contains(CodeClassification.FetchReglesAssociees(code.ID, session).Cast(Of RegleConservation)(), Function(r) r.ID = rule.ID)
            Assert.Contains(CodeClassification.GetCodeClassificationList(folder.IdConvention, session).Cast(Of CodeClassification)(), Function(c) c.ID = code.ID)

            Dim link As URL = NewUrl(session, folder, "Classe au plan", "https://example.org/c")
            ' The calendar is attached to the link by setting its IdObjet and saving it on its
            ' own.
            plan.IdObjet = link.ID
            plan.Save(session)

            Dim stored As Calendrier = Calendrier.GetCalendrier(link.ID, session)
            Assert.Equal(code.ID, stored.CalendrierCodeClassification.ID)
            Assert.Equal(rule.ID, stored.CalendrierRegleConservation.ID)
            Assert.Equal(New Date(2035, 1, 1), stored.DateDisposition)
            ' The rule is now used by the link's calendar, so CanDeleteRuler must return False for
            ' it.
            Assert.False(Calendrier.CanDeleteRuler(session, rule.ID, ""))
        End Using
    End Sub

    <Fact>
    Public Sub Calendar_TransferAndDispositionDatesComputedFromTheRulesDelays()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Delais")
            ' A delay of Code "2" in years, marked active. A second delay of three years is marked
            ' semi-active.
            Dim active As New DelaisConservation With {.ConventionId = folder.IdConvention, .Code = "2", .Description = "Deux ans", .IsActif = True, .TypeDelais = DelaisType.ANNEES}
            active.Save(session)
            Dim semiActive As New DelaisConservation With {.ConventionId = folder.IdConvention, .Code = "3", .Description = "Trois ans", .IsSemiActif = True, .TypeDelais = DelaisType.ANNEES}
            semiActive.Save(session)
            ' DelaisJours counts two years as 730 days, which is 2 × 365 with no leap day.
            Assert.Equal(730, DelaisConservation.GetDelaisConservation(session, active.Id).DelaisJours)

            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            Dim rule As RegleConservation = RegleConservation.GetRegleConservation(plan.CalendrierRegleConservation.ID, session)
            ' The primary copy of the rule gets the two delays. The rule is then saved and read
            ' again, so the plan carries the stored version with its delay ids.
            rule.ExemplairePrimaire.IDDelaisActif = active.Id
            rule.ExemplairePrimaire.IDDelaisSemiActif = semiActive.Id
            rule.Save(session)
            plan.CalendrierRegleConservation = RegleConservation.GetRegleConservation(rule.ID, session)

            ' The link is saved with the plan, then read back, so that ModifieLe holds the stored
            ' modification time used as the base date.
            Dim link As URL = NewUrl(session, folder, "Classe", "https://example.org/d", plan)
            link = URL.GetURL(link.ID, session)
            Dim calendar As Calendrier = link.CalendrierConservation.CompleterInfoCalendrier(link, folder.IdConvention, session)
            ' The base date is the object's last modification (no date chosen in the convention's settings).
            Assert.Equal(link.ModifieLe.AddYears(2), calendar.DateTransfert)
            ' Disposition comes after both delays, counted from the same base: 2 + 3 = 5 years.
            ' With base date D, transfer is D plus 2 years and disposition is D plus 5 years.
            Assert.Equal(link.ModifieLe.AddYears(5), calendar.DateDisposition)
        End Using
    End Sub

    <Fact>
    Public Sub RuleCollection_SavedWithItsRules()
        Using session As DALSession = Factory.OpenSession()
            ' The collection is saved together with its two rules in a single Save.
            Dim collection As New RecueilConservation With {.Nom = NewCode("Recueil "), .NoRecueil = NewCode("N"),
                .ListeRegles = New SortableBindingList(Of RecueilConservationRegles) From {New RecueilConservationRegles With {.Titre = "Contrats", .NoRegle = "01"}, New RecueilConservationRegles With {.Titre = "Factures", .NoRegle = "02"}}}
            collection.Save(session)
            Assert.True(collection.Id > 0)

            Assert.Equal(collection.Nom, RecueilConservation.FetchRecueilConservation(session, collection.Id).Nom)
            Dim rules As List(Of RecueilConservationRegles) = RecueilConservationRegles.FetchRecueilConservationReglesListByRecueilID(session, collection.Id).ToList()
            ' The rule numbers are sorted before comparing, so only the set of stored rules
            ' matters, not the order in which they come back.
            Assert.Equal({"01", "02"}, rules.Select(Function(r) r.NoRegle).OrderBy(Function(n) n).ToArray())
            Assert.Contains(RecueilConservation.FetchRecueilConservationList(session), Function(r) r.Id = collection.Id)
        End Using
    End Sub

    <Fact>
    Public Sub Calendar_TransferDateComputedFromTheDigitalPrimaryCopysActiveDelay()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Numerique")
            Dim active As New DelaisConservation With {.ConventionId = folder.IdConvention, .Code = "2", .Description = "Deux ans", .IsActif = True, .TypeDelais = DelaisType.ANNEES}
            active.Save(session)
            ' Only the digital primary copy has an active delay.
            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            ' The copy type is switched to the digital primary copy, and only that copy's active
            ' delay is set. The rule is changed in memory and never saved, so the computation must
            ' use the rule object the calendar carries.
            plan.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
            plan.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif = active.Id

            Dim link As URL = NewUrl(session, folder, "Numerique", "https://example.org/n", plan)
            Dim calendar As Calendrier = plan.CompleterInfoCalendrier(link, folder.IdConvention, session)
            ' Transfer falls two years after the link's last modification, from the digital
            ' primary copy's active delay.
            Assert.Equal(link.ModifieLe.AddYears(2), calendar.DateTransfert)
        End Using
    End Sub

    <Fact>
    Public Sub ClassificationCode_UnderAMissingParentRefusedAndNoTransactionLeftOpen()
        Using session As DALSession = Factory.OpenSession()
            ' The parent id 987654321 matches no code, so the insert must be refused.
            Dim code As New CodeClassification With {.Code = NewCode("200-"), .Titre = "Sous-classe", .IdConvention = NewConvention(session), .IdCodeClassificationParent = 987654321}
            Assert.Throws(Of RecordInexistantException)(Sub() code.Save(session))
            ' The transaction the refused insert began is over: later work of the session is committed.
            Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)
        End Using
    End Sub

    <Fact>
    Public Sub ClassificationCode_RefusedDeleteKeepsItsChildren()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Plan")
            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            Dim parent As CodeClassification = plan.CalendrierCodeClassification
            ' The child is a real child of the code that the plan uses.
            Dim child As New CodeClassification With {.Code = NewCode("100-1-"), .Titre = "Dossiers", .IdConvention = folder.IdConvention, .IdCodeClassificationParent = parent.ID}
            child.Save(session)
            ' An object classified under the parent: the parent may not be deleted.
            plan.IdObjet = NewUrl(session, folder, "Classe", "https://example.org/p").ID
            plan.Save(session)
            ' Once an object is classified under the parent, Delete throws. The child must still
            ' be readable and no transaction may be left open by the refusal.
            Assert.Throws(Of CodeClassificationValidationException)(Sub() parent.Delete(session))
            Assert.Equal(child.Code, CodeClassification.GetCodeClassification(session, child.ID).Code)
            Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)
        End Using
    End Sub

    <Fact>
    Public Sub ClassificationCode_DeletedWithItsInactiveChild()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim parent As New CodeClassification With {.Code = NewCode("300-"), .Titre = "Classe", .IdConvention = idConvention}
            parent.Save(session)
            ' The child was made inactive at a past date.
            Dim child As New CodeClassification With {.Code = NewCode("300-1-"), .Titre = "Sous-classe retiree", .IdConvention = idConvention, .IdCodeClassificationParent = parent.ID, .InactiveDate = New Date(2020, 1, 1)}
            child.Save(session)
            ' Deleting the parent takes the inactive child with it, so reading the child
            ' afterwards throws RecordInexistantException.
            parent.Delete(session)
            Assert.Throws(Of RecordInexistantException)(Function() CodeClassification.GetCodeClassification(session, child.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ClassificationCode_ListedByASearchTypeWithAnEmptyText()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim code As CodeClassification = NewCalendar(session, idConvention).CalendrierCodeClassification
            ' A new repository holds exactly one code, the plan's. A search of type "ByCodeTitre"
            ' with an empty text must return that code alone, not nothing.
            Assert.Equal({code.ID}, CodeClassification.GetCodeClassListBy(session, "ByCodeTitre", "", idConvention).Cast(Of CodeClassification)().Select(Function(c) c.ID))
        End Using
    End Sub

    <Fact>
    Public Sub RuleCollection_SavedWithoutRules()
        Using session As DALSession = Factory.OpenSession()
            ' No ListeRegles is set, so the collection is saved with no rules at all.
            Dim collection As New RecueilConservation With {.Nom = NewCode("Recueil "), .NoRecueil = NewCode("N")}
            collection.Save(session)
            Assert.Equal(collection.Nom, RecueilConservation.FetchRecueilConservation(session, collection.Id).Nom)
        End Using
    End Sub

    <Fact>
    Public Sub RetentionRule_ChangedInactiveRemarkOfTheSecondaryCopyDetected()
        Using session As DALSession = Factory.OpenSession()
            Dim rule As RegleConservation = RegleConservation.GetRegleConservation(NewCalendar(session, NewConvention(session)).CalendrierRegleConservation.ID, session)
            ' The remark is changed only in memory. ValiderModificationsRegleConservation must
            ' return True when it finds that change on the secondary copy.
            rule.ExemplaireSecondaire.RemarqueInactif = "Verser aux archives"
            Assert.True(rule.ValiderModificationsRegleConservation(False, session))
        End Using
    End Sub

    <Fact>
    Public Sub RetentionRule_CreationLeavesNoHolderOnTheSession()
        ' Closing first makes OpenSession start a fresh session, whose connection is captured
        ' before any work is done.
        Factory.CloseSession()
        Dim session As DALSession = Factory.OpenSession()
        Dim connection As IDbConnection = session.Connection
        Dim rule As New RegleConservation With {.Code = NewCode("R"), .Titre = "Contrats", .IdConvention = NewConvention(session)}
        rule.Save(session)
        ' The session is disposed by hand rather than in a Using block, so the connection's state
        ' can be checked after disposal. The test expects it closed, so nothing done in rule.Save
        ' may keep the session in use.
        session.Dispose()
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub RetentionRule_ModifiedAndSavedTwiceRecordsEachChangeOnce()
        Using session As DALSession = Factory.OpenSession()
            Dim rule As RegleConservation = RegleConservation.GetRegleConservation(NewCalendar(session, NewConvention(session)).CalendrierRegleConservation.ID, session)
            rule.Titre = "Premier titre"
            rule.Save(session)
            rule.Titre = "Second titre"
            rule.Save(session)

            Dim events As EvenementList = CType(Factory.GetDAL(session, "evenement"), IEvenementDAL).GetListeEvenement(rule.ID, GEDEntiteTypes.RegleConservation, 0, -1)
            ' The last modification event is the Modifier event with the highest id, which belongs
            ' to the second Save.
            Dim lastChange As Long = events.Cast(Of Evenement)().Where(Function(e) e.TypeEvenement = TypeEvenement.Modifier).Max(Function(e) e.IdEvenement)
            ' That event's history holds only the second title. A history that also repeated
            ' "Premier titre" under the later event would fail here.
            Assert.Equal({"Second titre"}, History.GetHistoryListByEvenement(lastChange, session).Cast(Of History)().Select(Function(h) h.ColumnValue).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RetentionRule_CodesOfARangeListedForARepositoryIdAboveTheIntegerRange()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim rule As RegleConservation = NewCalendar(session, idConvention).CalendrierRegleConservation
            ' Repository ids are NUMBER(19): an id past the Integer range stands beside the rule's own.
            Assert.Equal({rule.Code}, RegleConservation.GetIntervalRulerCode(session, rule.Code, rule.Code, New List(Of Long) From {idConvention, 3000000000L}))
        End Using
    End Sub

End Class

''' <summary>Physical archives: deposits, locations, containers and their contents, physical folders and documents.</summary>
<Collection("Database")>
Public Class GedPhysicalArchivesDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub PhysicalArchives_DepositLocationContainerContentsFolderAndDocument()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim plan As Calendrier = NewCalendar(session, idConvention)

            ' A location takes its repository as an id in Convention, whereas an administrative
            ' unit's Convention takes the convention object.
            Dim location As New Emplacement With {.Titre = NewCode("E"), .Convention = idConvention, .Description = "Sous-sol", .Ville = "Quebec"}
            location.Save(session)
            Assert.Equal("Quebec", Emplacement.ChercherEmplacement(session, location.Id).Ville)

            Dim container As Contenant = NewContainer(session, convention, Contenant.ETAT.ACTIF)
            ' The deposit is fetched by the id the container stored, which ties the container to
            ' the deposit NewContainer created.
            Dim deposit As Depot = DepotContexte.ObtenirUnDepot(session, container.IdDepot)
            Assert.Equal("Entrepot principal", deposit.DepotDescription)
            Dim storedContainer As Contenant = Contenant.GetContenant(container.ID, session)
            Assert.Equal(container.NoContenant, storedContainer.NoContenant)
            Assert.Equal(deposit.DepotId, storedContainer.IdDepot)

            ' The summary belongs to the container through both IDParent and IdContenant. Its
            ' start and end classification codes are the same plan code.
            Dim summary As New ContenuSommaire With {.Titre = "Factures", .IdConvention = idConvention, .IDParent = container.ID, .IdContenant = container.ID,
                .AnneeFinanciere = "2023-2024", .Quantite = 3, .IdRegle = plan.CalendrierRegleConservation.ID, .IdTypeDeContenant = container.IdTypeDeContenant,
                .IdCodeClassificationDebut = plan.CalendrierCodeClassification.ID, .IdCodeClassificationFin = plan.CalendrierCodeClassification.ID}
            summary.Save(session)
            Assert.Equal(3L, ContenuSommaire.GetContenuSommaire(summary.ID, session).Quantite)
            Using contents As New ContenuSommaireContexte()
                ' The contents context is made without a session, and the summary must be found in
                ' it under its container.
                Assert.Contains(contents.ObtenirListeSommaireParContenant(container.ID), Function(c) c.ID = summary.ID)
            End Using

            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, convention, plan)
            ' The document's parent is the physical folder, so it must show up in that folder's
            ' content list below.
            Dim document As New DocumentPhysique With {.Titre = "Contrat signe", .IdConvention = idConvention, .IDParent = physicalFolder.ID, .vk = "original", .DateDuDocument = New Date(2023, 2, 1)}
            document.Save(session)

            Assert.Equal(New Date(2023, 1, 1), DossierPhysique.ObtenirDossierPhysique(physicalFolder.ID, session).DateOuverture)
            Assert.Equal("Contrat signe", DocumentPhysique.ObtenirDocumentPhysique(document.ID, session).Titre)
            Assert.Contains(DossierPhysique.ObtenirDossierPhysique(physicalFolder.ID, session).GetContenuDossierPhysiqueListe(session), Function(d) d.ID = document.ID)
        End Using
    End Sub

    <Fact>
    Public Sub Circulation_APhysicalFolderLentAndNoLongerLendable()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, convention, NewCalendar(session, idConvention))

            Using loans As New CirculationContexte()
                ' The DAL is taken from the loan context's own session (DBSession) and given to
                ' the context through Init before any other call on it.
                loans.Init(CType(Factory.GetDAL(loans.DBSession, "DossierPhysiqueCirculation"), ICirculationDAL))
                Dim loan As New DossierPhysiqueCirculation With {.IdConvention = idConvention, .IdDossierPhysique = physicalFolder.ID, .ReservationEmprunt = Circulation.ETATRESERVATION.EMPRUNTE,
                    .Emprunteur = "Marie Tremblay", .Sortie = Date.Today, .RetourPrevu = Date.Today.AddDays(14)}
                ' The loan is initialised before the lendability check, as the programs prepare a
                ' new loan.
                loans.InitialiserCirculation(loan)
                ' Before it is created the loan is lendable. Once it exists and is still active, a
                ' second loan of the same folder is refused below.
                Assert.True(loans.EstEmpruntable(loan))
                loans.CreerUneCirculation(loan)

                ' The active loans of the folder are listed by its id. Single checks that only
                ' this one loan is active.
                Dim active As Circulation = loans.ObtenirListActiveCirculationBy(physicalFolder.ID).Single()
                Assert.Equal("Marie Tremblay", active.Emprunteur)
                Assert.Equal(Date.Today.AddDays(14), active.RetourPrevu)
                Dim second As New DossierPhysiqueCirculation With {.IdConvention = idConvention, .IdDossierPhysique = physicalFolder.ID, .ReservationEmprunt = Circulation.ETATRESERVATION.EMPRUNTE,
                    .Emprunteur = "Paul Roy", .Sortie = Date.Today}
                Assert.False(loans.EstEmpruntable(second))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Container_CreationHistoryRecordsTheCapacityUnderItsOwnTitle()
        Using session As DALSession = Factory.OpenSession()
            Dim container As Contenant = NewContainer(session, Convention.GetConvention(NewConvention(session), session), Contenant.ETAT.ACTIF)
            ' The column titles of the container's creation history are collected.
            Dim titles As List(Of String) = History.GetHistoryListByEvenement(container.IdCreatedEvent, session).Cast(Of History)().Select(Function(h) h.ColumnTitle).ToList()
            ' "Espace disponible" must appear exactly once, and the capacity must appear under its
            ' own title, "Capacité", beside it.
            Assert.Single(titles, Function(t) t = "Espace disponible")
            Assert.Contains("Capacité", titles)
        End Using
    End Sub

    <Fact>
    Public Sub Downgrading_ASemiActiveContainerIsDowngraded()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim container As Contenant = NewContainer(session, convention, Contenant.ETAT.SEMI_ACTIF)

            ' Downgrading needs only the container id. The test then expects the state INACTIF and
            ' a DateReelleModif event on the container.
            Call New DeclassementContenant().Declasser(container.ID)

            Assert.Equal(Contenant.ETAT.INACTIF, Contenant.GetContenant(container.ID, session).EtatCourant)
            Assert.Contains(GEDObjet.GetListeEvenement(container.ID, 0, -1).Cast(Of Evenement)(), Function(e) e.TypeEvenement = TypeEvenement.DateReelleModif)
        End Using
    End Sub

    <Fact>
    Public Sub CirculationReport_SupportClearedAfterARuleWithAMedium()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim medium As New Support With {.Code = NewCode("M"), .Description = "Papier", .TypeSupport = TypeSupport.Physique}
            medium.Save(session)
            Dim rule As New RegleConservation With {.Code = NewCode("R"), .Titre = "Pieces comptables", .IdConvention = idConvention}
            ' The medium is set as the primary copy's first active medium.
            rule.ExemplairePrimaire.IDSupportActif1 = medium.Id
            rule.Save(session)

            ' OSession lets the row read the rule when Support is set. With TypeExemplaire "P" and
            ' Etat "Actif", the code it returns is that of the medium set on the primary copy's
            ' active slot.
            Dim row As New CirculationReportEntity With {.OSession = session, .TypeExemplaire = "P", .Etat = "Actif"}
            ' The setter takes the rule id as text, and the getter then returns a medium code, not
            ' the id.
            row.Support = CStr(rule.ID)
            Assert.Equal(medium.Code, row.Support)
            ' A row with no rule gets no medium.
            row.Support = ""
            Assert.True(String.IsNullOrEmpty(row.Support))
        End Using
    End Sub

    <Fact>
    Public Sub ContainersByDeposit_ABlankSearchTextListsTheRepositorysContainers()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim container As Contenant = NewContainer(session, convention, Contenant.ETAT.ACTIF)
            Using containers As New ContenantContexte(session)
                ' The search text is blank, and the three filter lists are empty. Empty lists do
                ' not narrow the result here: the container is found. When the first list is
                ' filled, as in the readable-units test, it restricts by unit.
                Dim found = containers.FindContainersByDeposit(session, "", convention.ID, "T", New List(Of Long), New List(Of Integer), New List(Of Long))
                Assert.Contains(found, Function(c) c.ID = container.ID)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Downgrading_ContainersListedForARepositoryWithoutDestructionDelays()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim container As Contenant = NewContainer(session, convention, Contenant.ETAT.SEMI_ACTIF)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Archives", .Convention = convention}
            unit.Save(session)
            ' The container is given an administrative unit and saved again before the downgrade
            ' list is asked for.
            container.IdUniteAdministrative = unit.Id
            container.Save(session)
            ' The candidate container ids are passed as an ArrayList together with the repository
            ' id. The repository has no destruction delays, yet the container must still be
            ' listed.
            Dim toDowngrade = New DeclassementContenant().ObtenirIdContenantADeclasser(New Collections.ArrayList From {container.ID}, convention.ID)
            Assert.Contains(toDowngrade, Function(c) c.ID = container.ID)
        End Using
    End Sub

    <Fact>
    Public Sub PhysicalDocument_WithoutADocumentDateIsRead()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, Convention.GetConvention(idConvention, session), NewCalendar(session, idConvention))
            ' DateDuDocument is left unset, and the document must still read back.
            Dim document As New DocumentPhysique With {.Titre = "Note sans date", .IdConvention = idConvention, .IDParent = physicalFolder.ID, .vk = "original"}
            document.Save(session)
            Assert.Equal("Note sans date", DocumentPhysique.ObtenirDocumentPhysique(document.ID, session).Titre)
        End Using
    End Sub

    <Fact>
    Public Sub PhysicalFolderList_ReportWithAllThreeStatesChosen()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Archives", .Convention = convention}
            unit.Save(session)
            Dim physicalFolder As New DossierPhysique With {.Titre = "Dossier papier", .IdConvention = idConvention, .IDParent = convention.DossierId,
                .CalendrierConservation = NewCalendar(session, idConvention), .IdUniteAdministrative = unit.Id}
            physicalFolder.Save(session)
            ' All three states are chosen, and the folder must be among the rows.
            Dim report = DossierPhysiqueReportEntity.GetDossierPhysiqueListeRapport(session, idConvention, "Alpha", "TOUS", "TOUS", "", "", New String() {"Actif", "Semi-Actif", "Inactif"},
                "TOUS", Nothing, Nothing, New List(Of Long), 1)
            Assert.Contains(report, Function(r) r.ID = physicalFolder.ID)
        End Using
    End Sub

    <Fact>
    Public Sub DeliberationReport_OnlyFoldersInTheDateRange()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Greffe", .Convention = convention}
            unit.Save(session)
            For Each day As String In {"2023-01-10", "2023-06-10"}
                Dim folder As New DossierPhysique With {.Titre = day, .IdConvention = idConvention, .IDParent = convention.DossierId,
                    .CalendrierConservation = NewCalendar(session, idConvention), .IdUniteAdministrative = unit.Id}
                folder.Save(session)
                ' Six metadata rows are added per folder in one INSERT built from a UNION ALL of
                ' DUAL selects, all bound to the same :id. The last row stores the day as text
                ' under 'DateDélibération'.
                ServiceSeed.Execute(session, "INSERT INTO GED_INSTANCEMETADONNEE (IDOBJETPROPRIETAIRE, TITRE, VALEURE) SELECT :id, 'T', 'DEL' FROM DUAL UNION ALL SELECT :id, 'Cote', 'C-1' FROM DUAL UNION ALL SELECT :id, 'Avis', 'Favorable' FROM DUAL UNION ALL " &
                    "SELECT :id, 'Descripteur', 'Budget' FROM DUAL UNION ALL SELECT :id, 'Identificateur', 'D-1' FROM DUAL UNION ALL SELECT :id, 'DateDélibération', :day FROM DUAL", "id", folder.ID, "day", day)
            Next
            ' The date range covers only the first three months of that year, so only the January
            ' folder falls in it. Single checks that the June one is left out.
            Dim rows As List(Of DossierPhysiqueReportEntity) = DossierPhysiqueReportEntity.GetDossiersDeliberationProcesVerbaux(session, idConvention, "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", "TOUS",
                "2023-01-01", "2023-03-31", "TOUS", "TOUS", 1)
            Assert.Equal(New Date(2023, 1, 10), rows.Single().DateDeliberation.Value)
        End Using
    End Sub

    <Fact>
    Public Sub TransferSlip_EachBoxIsPaddedToWholePages()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            ' Two semi-active boxes are made, the first holding two summaries and the second
            ' holding one.
            For Each quantity As Integer In {2, 1}
                Dim box As Contenant = NewContainer(session, convention, Contenant.ETAT.SEMI_ACTIF)
                For n As Integer = 1 To quantity
                    Call New ContenuSommaire With {.Titre = "Factures " & n, .IdConvention = idConvention, .IDParent = box.ID, .IdContenant = box.ID, .Quantite = 1,
                        .IdRegle = plan.CalendrierRegleConservation.ID, .IdTypeDeContenant = box.IdTypeDeContenant,
                        .IdCodeClassificationDebut = plan.CalendrierCodeClassification.ID, .IdCodeClassificationFin = plan.CalendrierCodeClassification.ID}.Save(session)
                Next
            Next

            ' With 5 passed as the number of rows a page holds, each box is padded to whole pages:
            ' two summaries become five rows and one summary becomes five rows, so 5 + 5 = 10 rows
            ' in all.
            Dim slip = ContenantReportEntity.GetBordereauTransfert(session, "Detailed", idConvention, "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", Nothing, Nothing, Nothing, Nothing,
                New String() {}, New String() {}, New String() {}, New List(Of Long), 5, Parametres.GetParameters(session, idConvention))
            Assert.Equal(10, slip.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PhysicalFolderCount_ForAllAdministrativeUnits()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim convention As Convention = Convention.GetConvention(idConvention, session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Service des archives", .Convention = convention}
            unit.Save(session)
            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, convention, NewCalendar(session, idConvention))
            ' The unit is set after creation and the folder is saved again, so the count must read
            ' the updated unit.
            physicalFolder.IdUniteAdministrative = unit.Id
            physicalFolder.Save(session)

            ' A unit id of 0 means all units.
            Dim counts As List(Of DossierPhysiqueReportEntity) = DossierPhysiqueReportEntity.GetNbrDossiersPhysiques(session, idConvention, Nothing, {"Tous"}, 0)
            ' The repository holds this one folder, so the single row counts 1.
            Assert.Equal(1L, counts.Single().NbrDossiersPhysiques)
        End Using
    End Sub

    <Fact>
    Public Sub TransferSlip_BoxPlannedForTheDayAfterTheRangeIsLeftOut()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            Dim box As Contenant = NewContainer(session, Convention.GetConvention(idConvention, session), Contenant.ETAT.SEMI_ACTIF)
            Call New ContenuSommaire With {.Titre = "Factures", .IdConvention = idConvention, .IDParent = box.ID, .IdContenant = box.ID, .Quantite = 1,
                .IdRegle = plan.CalendrierRegleConservation.ID, .IdTypeDeContenant = box.IdTypeDeContenant,
                .IdCodeClassificationDebut = plan.CalendrierCodeClassification.ID, .IdCodeClassificationFin = plan.CalendrierCodeClassification.ID}.Save(session)
            ' The planned disposition is set on the box and saved after its content exists.
            box.DispositionPrevu = New Date(2031, 3, 1)
            box.Save(session)

            ' February 2031 chosen: a box planned for March 1st is outside it.
            Dim slip = ContenantReportEntity.GetBordereauTransfert(session, "Detailed", idConvention, "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", New Date(2031, 2, 1), New Date(2031, 2, 28), Nothing, Nothing,
                New String() {}, New String() {}, New String() {}, New List(Of Long), 5, Parametres.GetParameters(session, idConvention))
            Assert.Empty(slip)
        End Using
    End Sub

    <Fact>
    Public Sub TransferSlip_AllTickedBesideOneDisposition()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim slip = ContenantReportEntity.GetBordereauTransfert(session, "Detailed", idConvention, "TOUS", "TOUS", "TOUS", "TOUS", "TOUS", Nothing, Nothing, Nothing, Nothing,
                New String() {}, New String() {}, New String() {"Tous", "Destruction"}, New List(Of Long), 5, Parametres.GetParameters(session, idConvention))
            Assert.Empty(slip)
        End Using
    End Sub

    <Fact>
    Public Sub ContainersByDeposit_AUserSeesOnlyTheUnitsHeMayRead()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim readable As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Greffe", .Convention = convention}
            readable.Save(session)
            Dim other As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Finances", .Convention = convention}
            other.Save(session)
            Dim container As Contenant = NewContainer(session, convention, Contenant.ETAT.ACTIF)
            container.IdUniteAdministrative = other.Id
            container.Save(session)
            Using containers As New ContenantContexte(session)
                ' The user may read only the first unit, while the container belongs to the other
                ' one, so the container must not be listed.
                Dim found = containers.FindContainersByDeposit(session, "", convention.ID, "T", New List(Of Long) From {readable.Id}, New List(Of Integer), New List(Of Long))
                Assert.DoesNotContain(found, Function(c) c.ID = container.ID)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Location_MovedToADepositSinceDeletedIsSaved()
        ' The location context is opened in the same Using statement as the session, and the two
        ' are disposed in reverse order.
        Using session As DALSession = Factory.OpenSession(), locations As New LocalisationDeBaseContexte()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, convention, NewCalendar(session, convention.ID))
            Dim location As New LocalisationDeBase With {.IdConvention = convention.ID, .IdDossierPhysique = physicalFolder.ID, .Local = "B-12"}
            location.Save(session)
            Dim deposits As New DepotContexte(session) With {.ConventionCourante = convention}
            Dim deposit As New Depot With {.Code = NewCode("D"), .DepotDescription = "Entrepot ferme"}
            deposits.CreerNouveauDepot(deposit)
            deposit = deposits.FindDepotByCodeExactly(deposit.Code, convention.ID)
            ' The deposit is deleted before the location is pointed at it.
            deposits.DeleteDepotId(deposit)

            location = locations.ObtenirUneLocalisationDeBaseSelonDosPhys(physicalFolder.ID)
            location.IdDepot = deposit.DepotId
            ' Saving a location whose deposit no longer exists must succeed, and it must keep that
            ' deposit id.
            location.Save(session)
            Assert.Equal(deposit.DepotId, locations.ObtenirUneLocalisationDeBaseSelonDosPhys(physicalFolder.ID).IdDepot)
        End Using
    End Sub

    <Fact>
    Public Sub FolderSeries_NotMovedToARepositoryWhereItsCodeIsTaken()
        Using session As DALSession = Factory.OpenSession()
            Dim code As String = NewCode("S")
            Dim first As Long = NewConvention(session)
            Dim second As Long = NewConvention(session)
            Dim moved As New SerieDeDossiers With {.Code = code, .Description = "Serie", .IdConvention = first}
            moved.Save(session)
            ' The same code now exists in the second repository, held by another series.
            Call New SerieDeDossiers With {.Code = code, .Description = "Serie", .IdConvention = second}.Save(session)

            moved.IdConvention = second
            ' The move into the second repository is attempted by changing IdConvention and
            ' saving.
            moved.Save(session)
            ' The stored series is still in the first repository, because its code is already
            ' taken in the second.
            Assert.Equal(first, SerieDeDossiers.GetIDAL(session).ObtenirUneSerieDeDossiers(moved.IdSerieDeDossiers).IdConvention)
        End Using
    End Sub

End Class

''' <summary>Security: administrative units and their rights, object ACLs, confidentiality; users, roles, profiles, logins.</summary>
<Collection("Database")>
Public Class GedSecurityDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub AdministrativeUnit_SavedWithAUsersRights()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Service des finances", .Convention = convention}
            unit.Save(session)
            Assert.True(unit.Id > 0)
            Assert.Equal("Service des finances", UniteAdministrative.GetUniteAdministrative(session, unit.Id).Description)
            Assert.Contains(UniteAdministrative.GetUnitesAdminByConvention(session, convention.ID), Function(u) u.Id = unit.Id)

            ' The second to fourth arguments grant read and add but not modify, as the assertions
            ' below read them back. The rights belong to the user "tester".
            Dim rights As New UniteAdministrativeSecurity(unit.Id, True, True, False, False, True, -1) With {.UserName = "tester"}
            rights.Save(session)
            Dim stored As UniteAdministrativeSecurity = UniteAdministrativeSecurity.GetUniteAdmSecurity("tester", unit.Id, session)
            Assert.True(stored.IsGrantRead)
            Assert.True(stored.IsGrantAdd)
            Assert.False(stored.IsGrantModify)
            ' The user's rights across the repository include the new unit.
            Assert.Contains(UniteAdministrativeSecurity.GetAllUniteAdmSecurity("tester", session, convention.ID), Function(s) s.Iduniteadministrative = unit.Id)
        End Using
    End Sub

    <Fact>
    Public Sub ObjectAcl_OwnerMayModifyAnotherUserMayNotRead()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Securise")
            Dim params As Parametres = Parametres.GetParameters(session, folder.IdConvention)
            ' Security per object is switched on for the repository and saved. The convention is
            ' then read again, so its Params reflect the change.
            params.IsGenSecurOnObject = True
            Call New ParametresContexte(session).MettreAJourUnParametre(params)
            Dim convention As Convention = Convention.GetConvention(folder.IdConvention, session)
            Assert.True(convention.Params.IsGenSecurOnObject)

            ' The owner is the thread's principal, "tester", which created the folder through the
            ' base class's setup.
            Dim owner As New AlrotoPrincipal(Threading.Thread.CurrentPrincipal, convention)
            Assert.True(owner.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, Dossier.GetDossier(folder.ID, session)))
            ' A different identity with no rights on the folder must be refused read access once
            ' per-object security is on.
            Dim other As New AlrotoPrincipal(New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity("intrus"), New String() {}), convention)
            Assert.False(other.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, Dossier.GetDossier(folder.ID, session)))
        End Using
    End Sub

    <Fact>
    Public Sub Confidentiality_LevelSavedAndFoundByLevel()
        Using session As DALSession = Factory.OpenSession()
            ' A random level between 100 and 100099 keeps this level apart from those of earlier
            ' runs, since it is looked up by level.
            Dim level As Integer = 100 + New Random().Next(100000)
            Dim confidential As New Confidentiality(0, level, "Confidentiel")
            confidential.Save(session)
            Dim stored As Confidentiality = Confidentiality.GetConfidentialityByLevel(session, level)
            Assert.Equal("Confidentiel", stored.Description)
            Assert.Equal(level, Confidentiality.GetConfidentiality(session, stored.IDConfidentiality).Level)
            Assert.Contains(Confidentiality.ObtenirConfidentialityList(session), Function(c) c.Level = level)
        End Using
    End Sub

    <Fact>
    Public Sub Users_CreatedValidatedWithRoleAndProfileAndLoginTime()
        Dim userName As String = NewCode("u")
        Dim membership As New InternalMembershipProvider()
        ' Initialize receives the provider's name and its settings. With requiresQuestionAndAnswer
        ' off, CreateUser does not depend on a question and answer being given.
        membership.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"requiresQuestionAndAnswer", "false"}})
        Dim status As Web.Security.MembershipCreateStatus
        ' These are the standard MembershipProvider.CreateUser arguments: name, password, e-mail,
        ' question, answer, approved, provider key, and the status returned ByRef.
        Dim user As Web.Security.MembershipUser = membership.CreateUser(userName, "Secret#2024ab", userName & "@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        Assert.Equal(Web.Security.MembershipCreateStatus.Success, status)
        Assert.Equal(userName & "@example.org", membership.GetUser(userName, False).Email)
        Assert.True(membership.ValidateUser(userName, "Secret#2024ab"))
        Assert.False(membership.ValidateUser(userName, "Wrong#2024ab"))

        Dim roles As New InternalRoleProvider()
        roles.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"applicationName", "AlroTo"}})
        Dim role As String = NewCode("SYT")
        roles.CreateRole(role)
        Assert.True(roles.RoleExists(role))
        Assert.Contains(role, roles.GetAllRoles())
        ' A new user holds no role until one is granted.
        Assert.False(roles.IsUserInRole(userName, role))

        ' The programs give a new account its profile through the profile DAL (web service, AD import).
        Using session As DALSession = Factory.OpenSession()
            Dim profileDal As IProfileProviderDAL = CType(Factory.GetDAL(session, "ProfileProvider"), IProfileProviderDAL)
            ' The profile row is created through the DAL first, because the profile provider below
            ' only updates and reads it.
            profileDal.InsertProfileData(New ProfileData With {.UserName = userName, .Prenom = "Marie", .Nom = "Tremblay", .TypeOfUser = Enums.UserType.Standard}, New ProfileUserHistoUtils(), True, True)
        End Using
        Dim profiles As New InternalProfileProvider()
        profiles.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection())
        ' The provider looks the profile up by the UserName entry of the context.
        Dim context As New Configuration.SettingsContext From {{"UserName", userName}, {"IsAuthenticated", True}}
        Dim values As New Configuration.SettingsPropertyValueCollection()
        values.Add(New Configuration.SettingsPropertyValue(New Configuration.SettingsProperty("Nom") With {.PropertyType = GetType(String)}) With {.PropertyValue = "Gagnon"})
        ' Only Nom is written. Prenom, read back below, must still hold the value the DAL
        ' inserted.
        profiles.SetPropertyValues(context, values)
        Dim wanted As New Configuration.SettingsPropertyCollection()
        wanted.Add(New Configuration.SettingsProperty("Nom") With {.PropertyType = GetType(String)})
        wanted.Add(New Configuration.SettingsProperty("Prenom") With {.PropertyType = GetType(String)})
        Dim read As Configuration.SettingsPropertyValueCollection = profiles.GetPropertyValues(context, wanted)
        Assert.Equal("Gagnon", read("Nom").PropertyValue)
        Assert.Equal("Marie", read("Prenom").PropertyValue)

        Dim guid As String = System.Guid.NewGuid().ToString()
        Using session As DALSession = Factory.OpenSession()
            ' A login is recorded with a GUID of its own. ValidateUserLogtime and GetUserLogged
            ' then find the login by that GUID.
            CType(Factory.GetDAL(session, "Tracking"), ITrackingDAL).LogIN(userName, "Usager standard", "session-1", guid)
        End Using
        Dim logTime As New UserLogTime()
        Assert.True(logTime.ValidateUserLogtime(userName, guid))
        Assert.Equal(userName, logTime.GetUserLogged(guid))
    End Sub

    <Fact>
    Public Sub Users_FoundByNameAndByEmail()
        Dim prefix As String = NewCode("f")
        Dim membership As New InternalMembershipProvider()
        membership.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"requiresQuestionAndAnswer", "false"}})
        Dim status As Web.Security.MembershipCreateStatus
        membership.CreateUser(prefix & "a", "Secret#2024ab", prefix & "a@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        membership.CreateUser(prefix & "b", "Secret#2024ab", "autre." & prefix & "@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        Dim total As Integer

        ' The name search takes the prefix and page 0 of size 10. It must return both users, in
        ' name order, with a total of 2.
        Dim byName As Web.Security.MembershipUserCollection = membership.FindUsersByName(prefix, 0, 10, total)
        Assert.Equal({prefix & "a", prefix & "b"}, byName.Cast(Of Web.Security.MembershipUser)().Select(Function(u) u.UserName))
        Assert.Equal(2, total)
        ' Only the second user's e-mail begins with "autre." followed by the prefix, so only that
        ' user is found.
        Dim byEmail As Web.Security.MembershipUserCollection = membership.FindUsersByEmail("autre." & prefix, 0, 10, total)
        Assert.Equal({prefix & "b"}, byEmail.Cast(Of Web.Security.MembershipUser)().Select(Function(u) u.UserName))
    End Sub

    <Fact>
    Public Sub Roles_AUserNameWithAnUnderscoreMatchesThatUserOnly()
        Dim prefix As String = NewCode("r")
        Dim membership As New InternalMembershipProvider()
        membership.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"requiresQuestionAndAnswer", "false"}})
        Dim status As Web.Security.MembershipCreateStatus
        membership.CreateUser(prefix & "ax", "Secret#2024ab", prefix & "ax@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        Dim roles As New InternalRoleProvider()
        roles.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"applicationName", "AlroTo"}})
        Dim role As String = NewCode("SYT")
        roles.CreateRole(role)
        Using session As DALSession = Factory.OpenSession()
            Dim profile As New ProfileSecurite With {.Titre = NewCode("Profil "), .Description = "Gestion"}
            profile.Save(session)
            ' The role reaches the user only through a security profile: the role is added to the
            ' profile, and the profile to the user by its provider key.
            ProfileSecurite.AddRolesToProfileSecurite(ProfileSecurite.GetRole(role).ID, profile.ID, session)
            ProfileSecurite.AddProfileSecuriteToUser(CLng(membership.GetUser(prefix & "ax", False).ProviderUserKey), profile.ID, session)
        End Using

        Assert.True(roles.IsUserInRole(prefix & "ax", role))
        ' In an SQL LIKE pattern, "_" matches any one character, so prefix & "_x" would match
        ' prefix & "ax" if it were used as a pattern. The test expects the name to match only
        ' itself.
        Assert.False(roles.IsUserInRole(prefix & "_x", role))
    End Sub

    <Fact>
    Public Sub AdministrativeUnit_AGroupsRightsUpdated()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Greffe", .Convention = convention}
            unit.Save(session)
            Dim group As New Groupe With {.Nom = NewCode("Greffiers "), .Description = "Greffiers"}
            group.Save(session, New ProfileUserHistoUtils(), True, True)

            ' These rights belong to a group (IdGroup) rather than to a user. Read alone is
            ' granted at first.
            Dim rights As New UniteAdministrativeSecurity(unit.Id, True, False, False, False, False, -1) With {.IdGroup = group.Id}
            rights.Save(session)
            rights.IsGrantModify = True
            ' The change is written by Update, not by a second Save, and the group's rights in the
            ' repository must then show modify granted.
            rights.Update(session)
            Assert.True(UniteAdministrativeSecurity.GetAllUniteAdmSecurity(group.Id, session, convention.ID).Single(Function(s) s.Iduniteadministrative = unit.Id).IsGrantModify)
        End Using
    End Sub

    <Fact>
    Public Sub UserFunction_TheOnlyFunctionOfAUserCannotBeDeleted()
        Using session As DALSession = Factory.OpenSession()
            ' A function for a different user exists too, so the check must count per user and not
            ' over the whole table.
            Call New UsagerFonctions With {.UserName = NewCode("agent"), .TitreFonction = "Greffier"}.Save(session)
            Dim userName As String = NewCode("agent")
            Call New UsagerFonctions With {.UserName = userName, .TitreFonction = "Archiviste"}.Save(session)
            Dim onlyFunction As UsagerFonctions = UsagerFonctions.FetchUsagerFonctionsList(userName, False, session).Single()
            Dim canDelete As Boolean = True
            ' CanDeleteUsagerFonction reports through its ByRef flag, which starts True. A user's
            ' only function must set it to False.
            onlyFunction.CanDeleteUsagerFonction(session, canDelete)
            Assert.False(canDelete)
        End Using
    End Sub

    <Fact>
    Public Sub Users_APasswordWhoseSpecialCharacterIsAHyphenIsAccepted()
        Dim userName As String = NewCode("h")
        Dim membership As New InternalMembershipProvider()
        membership.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"requiresQuestionAndAnswer", "false"}})
        Dim status As Web.Security.MembershipCreateStatus
        ' The password's only special character is a hyphen, and creation must still succeed.
        membership.CreateUser(userName, "Secret-2024ab", userName & "@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        Assert.Equal(Web.Security.MembershipCreateStatus.Success, status)
        Assert.True(membership.ValidateUser(userName, "Secret-2024ab"))
    End Sub

    <Fact>
    Public Sub Users_PasswordResetWithTheAnswerChangedBefore()
        Dim userName As String = NewCode("q")
        Dim membership As New InternalMembershipProvider()
        ' EnablePasswordReset is on, which ResetPassword needs below.
        membership.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection From {{"EnablePasswordReset", "true"}})
        Dim status As Web.Security.MembershipCreateStatus
        membership.CreateUser(userName, "Secret#2024ab", userName & "@example.org", "Ville natale?", "Quebec", True, Nothing, status)
        ' The question and answer are changed using the current password, and the reset then works
        ' with the new answer.
        Assert.True(membership.ChangePasswordQuestionAndAnswer(userName, "Secret#2024ab", "Premier animal?", "Chat"))
        ' ResetPassword returns the generated password, which must then validate.
        Dim newPassword As String = membership.ResetPassword(userName, "Chat")
        Assert.True(membership.ValidateUser(userName, newPassword))
    End Sub

    <Fact>
    Public Sub Profiles_FoundByUserName()
        Dim userName As String = NewCode("p")
        Using session As DALSession = Factory.OpenSession()
            Dim profileDal As IProfileProviderDAL = CType(Factory.GetDAL(session, "ProfileProvider"), IProfileProviderDAL)
            profileDal.InsertProfileData(New ProfileData With {.UserName = userName, .Prenom = "Luc", .Nom = "Roy", .TypeOfUser = Enums.UserType.Standard}, New ProfileUserHistoUtils(), True, True)
        End Using
        Dim profiles As New InternalProfileProvider()
        profiles.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection())
        Dim total As Integer
        ' The data layer counts pages from 1, as DeleteInactiveProfiles asks for its page.
        Dim found As Web.Profile.ProfileInfoCollection = profiles.FindProfilesByUserName(Web.Profile.ProfileAuthenticationOption.All, userName, 1, 10, total)
        ' The exact user name finds exactly that one profile.
        Assert.Equal({userName}, found.Cast(Of Web.Profile.ProfileInfo)().Select(Function(p) p.UserName))
    End Sub

    <Fact>
    Public Sub AdministrativeUnit_AUsersRightsRemovedWithTheirHistory()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Service des finances", .Convention = convention}
            unit.Save(session)
            Dim rights As New UniteAdministrativeSecurity(unit.Id, True, True, False, False, True, -1) With {.UserName = "tester"}
            rights.Save(session)

            Dim history As New ProfileUserHistoUtils()
            ' The removal writes its history into the collector passed in. The test then checks
            ' that the collector names the unit's code.
            UniteAdministrativeSecurity.DeleteAllUniteAdmSecurity("tester", session, convention.ID, history)
            Assert.DoesNotContain(UniteAdministrativeSecurity.GetAllUniteAdmSecurity("tester", session, convention.ID), Function(s) s.Iduniteadministrative = unit.Id)
            Assert.Contains(history.historiqueList.Cast(Of History)(), Function(h) h.ColumnValue = unit.Code)
        End Using
    End Sub

    <Fact>
    Public Sub UserToken_ALoadedTokenSavedAgainIsKept()
        ' A user id above 900000000 is drawn at random so that this token row is apart from real
        ' users and other runs.
        Dim idUsager As Long = 900000000L + New Random().Next(1000000)
        Using session As DALSession = Factory.OpenSession()
            ' A token with id 0 is a new one to insert.
            UserToken.SaveUserToken(session, idUsager, New UserToken(0, idUsager, "jeton-1"))
            Dim token As UserToken = UserToken.GetUserToken(idUsager, session)
            token.Token = "jeton-2"
            UserToken.SaveUserToken(session, idUsager, token)

            ' The null-conditional read makes a missing token fail the assertion instead of
            ' throwing NullReferenceException.
            Assert.Equal("jeton-2", UserToken.GetUserToken(idUsager, session)?.Token)
        End Using
    End Sub

    <Fact>
    Public Sub Profiles_APageHoldsOnlyItsRowsAndTheTotalCountsEveryMatch()
        Dim prefix As String = NewCode("pg")
        Using session As DALSession = Factory.OpenSession()
            Dim profileDal As IProfileProviderDAL = CType(Factory.GetDAL(session, "ProfileProvider"), IProfileProviderDAL)
            For Each suffix As String In {"a", "b", "c"}
                profileDal.InsertProfileData(New ProfileData With {.UserName = prefix & suffix, .Prenom = "Luc", .Nom = "Roy", .TypeOfUser = Enums.UserType.Standard}, New ProfileUserHistoUtils(), True, True)
            Next
        End Using
        Dim profiles As New InternalProfileProvider()
        profiles.Initialize("AlroTo", New System.Collections.Specialized.NameValueCollection())
        Dim total As Integer
        ' "%" makes the name a LIKE pattern that matches all three users. Page 1 of size 2 must
        ' hold two rows, while the total still counts 3.
        Dim found As Web.Profile.ProfileInfoCollection = profiles.FindProfilesByUserName(Web.Profile.ProfileAuthenticationOption.All, prefix & "%", 1, 2, total)
        Assert.Equal(2, found.Count)
        Assert.Equal(3, total)
    End Sub

    <Fact>
    Public Sub PermissiveSecurity_ChangedInsideATransactionIsStored()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Partage")
            Dim grant As New PermissiveSecurity With {.ObjectId = folder.ID, .IdUser = 1, .Identite = "tester", .IsGrantRead = True}
            grant.Save(session)

            ' The second save runs inside an explicit transaction on the same session. After the
            ' commit, the read must see the write grant.
            session.BeginTransaction()
            grant.IsGrantWrite = True
            grant.Save(session)
            session.CommitTransaction()
            Assert.True(PermissiveSecurity.GetPermissiveSecurity(session, grant.ID, False).IsGrantWrite)
        End Using
    End Sub

    <Fact>
    Public Sub Group_RenamedIsSavedAndItsNewNameLogged()
        Using session As DALSession = Factory.OpenSession()
            Dim group As New Groupe With {.Nom = NewCode("Archivistes "), .Description = "Archivistes"}
            group.Save(session, New ProfileUserHistoUtils(), True, True)
            group.Nom = NewCode("Archives ")
            ' A fresh collector is used for the renaming save alone, so any history it holds comes
            ' from that save.
            Dim histo As New ProfileUserHistoUtils()
            group.Save(session, histo, True, True)
            Assert.Equal(group.Nom, Groupe.GetGroupeSimple(group.Id, session).Nom)
            Assert.Contains(histo.historiqueList, Function(h) h.ColumnValue = group.Nom)
        End Using
    End Sub

End Class

''' <summary>Work: tasks and their models, council sessions, dynamic forms.</summary>
<Collection("Database")>
Public Class GedWorkDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub Task_CreatedFromItsModel()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Taches")
            Dim typeTitle As String = NewCode("Approbation ")
            Dim taskType As New TaskType With {.Titre = typeTitle, .Description = "Approuver un document", .LLevel = 1}
            taskType.Save(session)
            ' The type is read back from the list by its unique title to get its id before it is
            ' used.
            taskType = TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = typeTitle)

            Dim model As New TaskModel With {.Titre = NewCode("Modele "), .Description = "Approbation du budget", .IdTaskType = taskType.Id}
            model.Save(session)
            Assert.True(model.IdTaskModel > 0)
            ' Save assigns IdTaskModel, and the model reads back by that id.
            Assert.Equal(model.Titre, TaskModel.GetTaskModel(session, model.IdTaskModel).Titre)

            ' A task at the top of its group: its parent is no other task.
            Dim task As New Task(folder.IdConvention, model.Titre, model.Description, 0, 1, taskType.Id, 0, Task.StatusType.InProgress,
                                 Date.Today, Date.Today.AddDays(7), Date.MinValue, "", Date.MinValue, 0) With {.IdTaskModel = model.IdTaskModel}
            ' The task is linked to its model and its type. Its status and due date, seven days
            ' ahead, must be stored as given.
            task.Save(session)
            Assert.True(task.ID > 0)

            Dim stored As Task = Task.GetTask(task.ID, session)
            Assert.Equal(model.IdTaskModel, stored.IdTaskModel)
            Assert.Equal(Task.StatusType.InProgress, stored.Status)
            Assert.Equal(Date.Today.AddDays(7), stored.DueDate)
            Assert.Equal(taskType.Id, stored.IdTaskType)
        End Using
    End Sub

    <Fact>
    Public Sub CouncilSession_WithAnItemAndAVote()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Seances")
            Dim idConvention As Long = folder.IdConvention
            Dim assemblyTypes As ICouncilSessionAssemblyTypeDAL = CType(Factory.GetDAL(session, "councilsessionassemblytype"), ICouncilSessionAssemblyTypeDAL)
            ' Each Save of these council DALs returns the stored object, which carries its id.
            Dim assemblyType As Council.CouncilSession_AssemblyType = assemblyTypes.Save(New Council.CouncilSession_AssemblyType With {.ConventionId = idConvention, .Title = "Seance ordinaire"})
            Dim councillors As ICouncillorDAL = CType(Factory.GetDAL(session, "councillor"), ICouncillorDAL)
            Dim councillor As Council.Councillor = councillors.Save(New Council.Councillor With {.ConventionId = idConvention, .CouncillorNumber = "1", .CouncillorName = "Jean Cote", .NumberOfVotes = 1})

            ' A session is saved with its agenda items (UpdateDetailItems), as the council pages save it.
            Dim item As New Council.CouncilSession_Item With {.NumberLine = "1.1", .ItemText = "Adoption de l'ordre du jour"}
            Dim sessions As ICouncilSessionDAL = CType(Factory.GetDAL(session, "CouncilSession"), ICouncilSessionDAL)
            ' The session is saved with its single agenda item in Items.
            Dim meeting As Council.CouncilSession = sessions.Save(New Council.CouncilSession With {.AssemblyType = assemblyType, .CouncilSessionDate = New Date(2024, 5, 6), .Clerk = "Greffier", .IdFolder = folder.ID,
                .Items = New SortableBindingList(Of Council.CouncilSession_Item) From {item}})
            Assert.True(meeting.Id > 0)
            Assert.Equal(New Date(2024, 5, 6), sessions.Get(meeting.Id).CouncilSessionDate.Value)

            Dim items As ICouncilSessionItemDAL = CType(Factory.GetDAL(session, "CouncilSessionItem"), ICouncilSessionItemDAL)
            item = items.GetAll(meeting).Single()
            Assert.Equal("Adoption de l'ordre du jour", item.ItemText)
            ' The item was given no OrderNumber, yet it reads back as 1.
            Assert.Equal(1, item.OrderNumber)

            Dim votes As ICouncilSessionItemVoteDAL = CType(Factory.GetDAL(session, "CouncilSessionItemVote"), ICouncilSessionItemVoteDAL)
            ' The votes are saved as a list for the item. The item id is passed again beside the
            ' list.
            votes.SaveAll(New SortableBindingList(Of Council.CouncilSession_ItemVote) From {New Council.CouncilSession_ItemVote With {.CouncilItemID = item.Id, .CouncillorID = councillor.Id, .ParticipateVote = True, .IsFor = True}}, item.Id, True)
            Assert.True(votes.HasVoteByCouncilItem(item.Id))
            Dim vote As Council.CouncilSession_ItemVote = votes.GetAllByCouncilItem(item.Id).Single()
            Assert.Equal(councillor.Id, vote.CouncillorID)
            Assert.True(vote.IsFor)
        End Using
    End Sub

    <Fact>
    Public Sub DynamicForm_SavedOnItsFileWithItsControls()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Formulaires")
            ' A form is a classified file of the repository.
            Dim file As Fichier = NewDocument(session, folder.IdConvention, folder.ID, "demande.html", "<p>Demande</p>", NewCalendar(session, folder.IdConvention))
            Dim forms As DAL.Form.IDynamicFormDAL = CType(Factory.GetDAL(session, "DynamicForm"), DAL.Form.IDynamicFormDAL)

            Dim form As New Form.DynamicForm With {.TitleModelForm = "Demande de permis", .Code = NewCode("F"), .TitleItem = "Permis",
                .Controls = New SortableBindingList(Of Form.DynamicFormControl) From {New Form.DynamicFormControl With {.ControlType = Enums.ControlTypeEnum.String, .Label = "Nom du demandeur", .Code = "nom", .Enabled = True}}}
            ' A dynamic form takes the id of its file. It is then checked and read by that same
            ' id.
            form.Id = file.ID
            forms.Save(form)

            Assert.True(forms.IsDynamicFormExist(file.ID))
            Dim stored As Form.DynamicForm = forms.Get(file.ID, True)
            Assert.Equal("Permis", stored.TitleItem)
            ' The form's control list comes back with it: a single control with its label.
            Assert.Equal("Nom du demandeur", stored.Controls.Single().Label)
        End Using
    End Sub

    <Fact>
    Public Sub TaskModel_ListedWithoutAParent()
        Using session As DALSession = Factory.OpenSession()
            Dim taskType As New TaskType With {.Titre = NewCode("Revision "), .Description = "Reviser un document", .LLevel = 1}
            taskType.Save(session)
            Dim model As New TaskModel With {.Titre = NewCode("Modele "), .Description = "Revision annuelle", .IdTaskType = TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id}
            model.Save(session)

            ' A parent id of 0 lists models without a parent, and the new model has none.
            Assert.Contains(TaskModel.GetTaskModelList(session, 0), Function(m) m.IdTaskModel = model.IdTaskModel)
        End Using
    End Sub

    <Fact>
    Public Sub TaskModel_OnlyActiveModelsListedWhenAsked()
        Using session As DALSession = Factory.OpenSession()
            Dim taskType As New TaskType With {.Titre = NewCode("Classement "), .Description = "Classer un document", .LLevel = 1}
            taskType.Save(session)
            ' The model was made inactive as of yesterday.
            Dim model As New TaskModel With {.Titre = NewCode("Modele "), .Description = "Ancien classement", .InactiveDate = Date.Today.AddDays(-1),
                .IdTaskType = TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id}
            model.Save(session)

            ' With these arguments only active models are listed, so the inactive one is left out.
            Assert.DoesNotContain(TaskModel.GetTaskModelList(session, -1, False, True), Function(m) m.IdTaskModel = model.IdTaskModel)
        End Using
    End Sub

    <Fact>
    Public Sub TaskModel_ChildKeptOverSeveralSaves()
        Using session As DALSession = Factory.OpenSession()
            Dim taskType As New TaskType With {.Titre = NewCode("Circuit "), .Description = "Faire circuler un document", .LLevel = 1}
            taskType.Save(session)
            Dim idType As Long = TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id
            Dim parent As New TaskModel With {.Titre = NewCode("Parent "), .Description = "Circuit complet", .IdTaskType = idType}
            parent.Save(session)
            Dim child As New TaskModel With {.Titre = NewCode("Etape "), .Description = "Premiere etape", .IdTaskType = idType}
            child.Save(session)

            ' The child link is added once, and the parent is then saved three times.
            parent.TaskModelParentToList.Add(New TaskModelParent(child.IdTaskModel, 0))
            parent.Save(session)
            parent.Save(session)
            parent.Save(session)

            ' Repeated saves must neither duplicate nor drop the link: exactly one child is
            ' listed.
            Assert.Equal({child.IdTaskModel}, TaskModel.GetTaskModelList(session, parent.IdTaskModel).Select(Function(m) m.IdTaskModel).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Task_CreatedWithoutAPostponementRequesterStoresNone()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Taches")
            Dim taskType As New TaskType With {.Titre = NewCode("Revue "), .Description = "Revoir un document", .LLevel = 1}
            taskType.Save(session)
            Dim idType As Long = TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id
            Dim task As New Task(folder.IdConvention, "Revue", "Revoir le budget", 0, 1, idType, 0, Task.StatusType.InProgress,
                                 Date.Today, Date.Today.AddDays(7), Date.MinValue, "", Date.MinValue, 0)
            task.Save(session)

            ' The command is bound to the session's transaction so that it reads the task row from
            ' the same connection and transaction. :idtask is a named parameter.
            Using command As IDbCommand = session.Connection.CreateCommand()
                session.BindToTransaction(command)
                command.CommandText = "SELECT COUNT(*) FROM WOFL_TASK WHERE IDTASK = :idtask AND POSTPONEMENTASKEDBY IS NULL"
                Dim param As IDataParameter = command.CreateParameter()
                param.ParameterName = "idtask"
                param.Value = task.ID
                command.Parameters.Add(param)
                ' A count of 1 means the row exists and its POSTPONEMENTASKEDBY column is NULL.
                Assert.Equal(1L, Convert.ToInt64(command.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TaskModelMetadata_PropagatedToTheSubfoldersOfItsOwner()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Modeles")
            Dim subfolder As Dossier = NewFolder(session, folder.IdConvention, folder.ID, "Etapes")
            Dim model As New ModeleMetadonnee(NewCode("Etape_"), MetadataTypes.Texte) With {.Taille = 20, .ApplyToFolder = True, .Obligatoire = "0"}
            model.Save(session)
            Dim instance As InstanceMetadonnee = model.CreerMetadataInstance()
            instance.Valeur = "E-1"
            ' The value is to be copied to subfolders only, as its propagation setting says.
            instance.Propagation = InstanceMetadonnee.TypesPropagation.DossiersSeulement
            ' The instance carries the principal of the current user in this repository.
            instance.InstAlrotoPrincipal = New AlrotoPrincipal(Threading.Thread.CurrentPrincipal, Convention.GetConvention(folder.IdConvention, session))

            ' Saving the list on the folder copies the instance to its subfolder. The subfolder
            ' must then hold exactly one instance, with the same name and value.
            Call New InstanceMetadonneeList From {instance}.SaveListAsMetadataSetTaskModel(session, folder.ID)
            Dim copied As InstanceMetadonnee = InstanceMetadonneeList.GetInstanceMetadonneeList(session, subfolder.ID).Cast(Of InstanceMetadonnee)().Single()
            Assert.Equal(model.Nom, copied.Nom)
            Assert.Equal("E-1", copied.Valeur)
        End Using
    End Sub

    <Fact>
    Public Sub LateTask_ListedForANonAdminWithItsGroupTitle()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Taches")
            Dim types As New List(Of Long)
            ' Two task types are made, level 1 for the group task and level 2 for its step. Each
            ' id is read back by its unique title.
            For Each level As Integer In {1, 2}
                Dim taskType As New TaskType With {.Titre = NewCode("Niveau "), .Description = "Etape", .LLevel = level}
                taskType.Save(session)
                types.Add(TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id)
            Next
            Dim group As New Task(folder.IdConvention, "Budget annuel", "Preparer le budget", 0, 1, types(0), 0, Task.StatusType.InProgress,
                                  Date.Today.AddDays(-10), Date.Today.AddDays(30), Date.MinValue, "", Date.MinValue, 0)
            group.Save(session)
            ' The step belongs to the group both as its parent and through GroupTask. It is due
            ' yesterday, which makes it late as of today.
            Dim late As New Task(folder.IdConvention, "Chiffrer", "Chiffrer les depenses", group.ID, 1, types(1), 0, Task.StatusType.InProgress,
                                 Date.Today.AddDays(-10), Date.Today.AddDays(-1), Date.MinValue, "", Date.MinValue, 0) With {.GroupTask = group.ID}
            late.Save(session)

            ' The search runs for "tester" as a non-administrator, with today as the reference
            ' date and every other filter left empty or at its minimum.
            Dim found As SortableBindingList(Of Task) = Task.GetLateTasksListBy(session, folder.IdConvention, -1, New List(Of Integer), Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue, New List(Of Long),
                                                                                "", "", "", "", "", "", False, "tester", "", 1, 0, Date.Today, False, False)
            ' The late step is listed, and it carries its group task's title.
            Assert.Equal("Budget annuel", found.Single(Function(t) t.ID = late.ID).GroupTaskTitre)
        End Using
    End Sub

    <Fact>
    Public Sub TasksOfAUser_LeaveOutATaskOfACompletedGroup()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Taches")
            Dim types As New List(Of Long)
            For Each level As Integer In {1, 2}
                Dim taskType As New TaskType With {.Titre = NewCode("Niveau "), .Description = "Etape", .LLevel = level}
                taskType.Save(session)
                types.Add(TaskType.GetTaskTypeList(session).Single(Function(t) t.Titre = taskType.Titre).Id)
            Next
            ' The group task is already completed, while its step is still in progress.
            Dim group As New Task(folder.IdConvention, "Budget annuel", "Preparer le budget", 0, 1, types(0), 0, Task.StatusType.Completed,
                                  Date.Today.AddDays(-10), Date.Today.AddDays(30), Date.MinValue, "", Date.MinValue, 0)
            group.Save(session)
            Dim step1 As New Task(folder.IdConvention, "Chiffrer", "Chiffrer les depenses", group.ID, 1, types(1), 0, Task.StatusType.InProgress,
                                  Date.Today.AddDays(-10), Date.Today.AddDays(5), Date.MinValue, "", Date.MinValue, 0) With {.GroupTask = group.ID}
            step1.Save(session)
            Dim userName As String = NewCode("usager")
            ' A user and the user's assignment to the step are written with SQL. The user id is
            ' read back with a scalar query to be used in the assignment row.
            ServiceSeed.Execute(session, "INSERT INTO PGDOC_USAGER (USERNAME, EMAIL, ESTAPPROUVE) VALUES (:u, :email, '1')", "u", userName, "email", userName & "@example.org")
            Dim idUser As Long = ServiceSeed.Scalar(session, "SELECT ID FROM PGDOC_USAGER WHERE USERNAME = :u", "u", userName)
            ServiceSeed.Execute(session, "INSERT INTO WOFL_TASKASSIGNEDTO (IDTASK, IDUSER, GROUPTASK) VALUES (:task, :usager, :grp)", "task", step1.ID, "usager", idUser, "grp", group.ID)

            ' Although the step is assigned to this user and still in progress, it is not listed,
            ' because its group is completed.
            Assert.Empty(Task.GetTaskListOfUser(session, idUser, userName, False, New List(Of Long), False, True, Date.MinValue, Date.MinValue))
        End Using
    End Sub

End Class

''' <summary>Reports, external links and diffusion.</summary>
<Collection("Database")>
Public Class GedReportsAndLinksDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub ReportEntities_FileListOfARepositoryWithItsClassification()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Rapport")
            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            NewDocument(session, folder.IdConvention, folder.ID, "budget.txt", "budget 2024", plan.Clone())

            ' The report is sorted by "Alpha", with no filter on codes, rules or units, and all
            ' states chosen. The one document of the repository is expected.
            Dim rows As List(Of FichierReportEntity) = FichierReportEntity.GetFichierListeRapport(session, folder.IdConvention, "Alpha", "TOUS", "TOUS", "", "", {"Tous"}, "TOUS", New List(Of Long))
            Dim row As FichierReportEntity = rows.Single()
            Assert.Equal("budget.txt", row.TitreFichier)
            Assert.Equal(plan.CalendrierCodeClassification.Code, row.CodeClass)
            ' The row carries the codes of the plan the document was classified with.
            Assert.Equal(plan.CalendrierRegleConservation.Code, row.CodeRegle)
        End Using
    End Sub

    <Fact>
    Public Sub AuroraLink_SavedWithItsStructure()
        Using session As DALSession = Factory.OpenSession()
            ' Link numbers are numeric.
            Dim number As String = (100000 + New Random().Next(800000)).ToString()
            Dim link As New AuroraAlroToLien With {.NoLien = number, .DescriptionLien = "Dossiers d'employes"}
            link.Save(session)
            ' The link is read back by its number to get the stored Id that the structure refers
            ' to.
            link = AuroraAlroToLien.FetchAuroraAlroToLienByNumber(session, number)
            Assert.Equal("Dossiers d'employes", link.DescriptionLien)

            ' The level ties to the link by both its id and its number.
            Dim level As New AuroraAlroToStructure With {.IdLien = link.Id, .NoLien = number, .Niveau = 1, .TexteFixe = "Employe ", .Variable = "NOM"}
            level.Save(session)
            Dim stored As AuroraAlroToStructure = AuroraAlroToStructure.FetchAuroraAlroToStructureListByLien(session, link.Id).Single()
            Assert.Equal(1, stored.Niveau)
            Assert.Equal("NOM", stored.Variable)
            Assert.Equal("Employe ", stored.TexteFixe)
        End Using
    End Sub

    <Fact>
    Public Sub HttpDiffusion_PutsTheDocumentAndItsXmlFileOnTheServer()
        ' Port 0 lets the system pick a free loopback port, which is read from LocalEndpoint just
        ' below.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        Dim root As String = "http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port & "/"
        ' The server task writes the bodies it receives, and the test thread reads them, so a
        ' concurrent dictionary is used.
        Dim received As New Collections.Concurrent.ConcurrentDictionary(Of String, Byte())()
        Try
            ' A plain HTTP server, one request a connection (System.Net's HttpListener fails under Mono once a
            ' code-page provider is registered): PUT stores the body, DELETE finds nothing, GET answers;
            ' stopping the listener ends the loop.
            Threading.Tasks.Task.Run(
                Sub()
                    ' Stopping the listener makes AcceptTcpClient throw, and the empty Catch ends
                    ' the loop without failing the test.
                    Try
                        Do
                            Using client As Net.Sockets.TcpClient = server.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                                stream.ReadTimeout = 20000
                                Dim readLine As Func(Of String) =
                                    Function()
                                        Dim line As New Text.StringBuilder()
                                        ' A line is read one byte at a time until it ends with
                                        ' CRLF. Each byte becomes the character with that code.
                                        Do Until line.ToString().EndsWith(vbCrLf)
                                            line.Append(ChrW(stream.ReadByte()))
                                        Loop
                                        ' The line is returned without its closing CRLF.
                                        Return line.ToString(0, line.Length - 2)
                                    End Function
                                Dim lines As New List(Of String)
                                ' Request and header lines are read until the empty line that ends
                                ' the headers.
                                Do
                                    lines.Add(readLine())
                                Loop Until lines(lines.Count - 1) = String.Empty
                                ' A header is found by name regardless of case, and its value is
                                ' trimmed. For example, "Content-Length: 11" gives "11", and a
                                ' header that is absent gives Nothing.
                                Dim header As Func(Of String, String) = Function(name) lines.Where(Function(l) l.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase)).Select(Function(l) l.Substring(name.Length + 1).Trim()).FirstOrDefault()
                                ' The interim answer is 25 bytes long: the 21 characters of the
                                ' status line plus two CRLF pairs.
                                If header("Expect") IsNot Nothing Then stream.Write(Text.Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf), 0, 25)
                                Dim body As New IO.MemoryStream()
                                Dim chunked As Boolean = String.Equals(header("Transfer-Encoding"), "chunked", StringComparison.OrdinalIgnoreCase)
                                ' A chunked body begins with its size in hex, possibly followed by
                                ' ";" and extensions: "1a" gives 26. Without chunking,
                                ' Content-Length gives the size, or 0 when the header is absent.
                                Dim size As Integer = If(chunked, Convert.ToInt32(readLine().Split(";"c)(0), 16), CInt(If(header("Content-Length"), "0")))
                                Do While size > 0
                                    Dim part(size - 1) As Byte
                                    Dim read As Integer = 0
                                    ' A read may return fewer bytes than asked, so reading
                                    ' continues until the part is full. A read of 0 means the peer
                                    ' closed before sending the whole body.
                                    Do While read < size
                                        Dim count As Integer = stream.Read(part, read, size - read)
                                        If count = 0 Then Throw New IO.EndOfStreamException()
                                        read += count
                                    Loop
                                    body.Write(part, 0, size)
                                    size = 0
                                    If chunked Then
                                        ' The CRLF after a chunk's data is skipped, and the next
                                        ' size line is read. A size of 0 ends the loop.
                                        readLine()
                                        size = Convert.ToInt32(readLine().Split(";"c)(0), 16)
                                    End If
                                Loop
                                ' After the last, empty chunk comes one more line, the blank line
                                ' that closes the body.
                                If chunked Then readLine()
                                Dim request As String() = lines(0).Split(" "c)
                                ' Each PUT is stored under its request path, for example
                                ' "/publics/avis.txt".
                                If request(0) = "PUT" Then received(request(1)) = body.ToArray()
                                ' DELETE is answered 404, which tells the client nothing was there
                                ' to remove. Every answer closes the connection, so each request
                                ' arrives on a new one.
                                Dim answer As Byte() = Text.Encoding.ASCII.GetBytes(If(request(0) = "DELETE", "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                stream.Write(answer, 0, answer.Length)
                            End Using
                        Loop
                    Catch ex As Exception
                    End Try
                End Sub)

            Using session As DALSession = Factory.OpenSession()
                Dim folder As Dossier = NewFolderInNewConvention(session, "Diffusion")
                Dim document As Fichier = NewDocument(session, folder.IdConvention, folder.ID, "avis.txt", "avis public")
                ' The destination writes under "publics" on this server, uses the file's title for
                ' the name, and also sends an XML file.
                Dim destination As New DiffusionDestination With {.Type = DiffusionDestination.TypeDest.Http, .Description = "Site public", .ValueDiffusion = root & "publics", .DiffuseXMLFile = True, .UseFileTitle = True}
                destination.Save(session)
                DiffusionUtils.DoDiffusion(New DiffusionObject(document.ID, document.Titre, GEDObjetTypes.Fichier, Date.Now), DiffusionUtils.GetDestination(destination.Id, session), session, Nothing, Nothing)
            End Using
            ' The document arrives under its file name with its exact content.
            Assert.Equal("avis public", Text.Encoding.UTF8.GetString(received("/publics/avis.txt")))
            ' The XML file is the document's name with ".xml" appended, and its root element must
            ' be XMLRELEASE.
            Assert.Equal("XMLRELEASE", XDocument.Load(New IO.MemoryStream(received("/publics/avis.txt.xml"))).Root.Name.LocalName)
        Finally
            ' Stopping the listener also ends the server loop on its task.
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DiffusionSynchro_SavingTheStoredLinksAgainKeepsThem()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Synchro")
            Dim destination As New DiffusionDestination With {.Type = DiffusionDestination.TypeDest.Http, .Description = "Site public", .ValueDiffusion = "http://127.0.0.1/publics"}
            destination.Save(session)
            ' One link to the folder is saved for the destination.
            DiffusionSynchro.SaveAllDiffusionSynchro(session, New SortableBindingList(Of DiffusionSynchro) From {New DiffusionSynchro With {.IdSynchroDest = folder.ID}}, destination.Id, folder.IdConvention)

            ' The links are saved again as they were read, as a settings screen saves its list unchanged.
            DiffusionSynchro.SaveAllDiffusionSynchro(session, DiffusionSynchro.FetchListOfDiffusionSynchro(session, destination.Id, folder.IdConvention), destination.Id, folder.IdConvention)

            ' After the list is saved again unchanged, exactly that one link remains.
            Assert.Equal({folder.ID}, DiffusionSynchro.FetchListOfDiffusionSynchro(session, destination.Id, folder.IdConvention).Select(Function(link) link.IdSynchroDest).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub CirculationReport_LoansOfPhysicalFoldersInAnyOfTheThreeStates()
        Using session As DALSession = Factory.OpenSession()
            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim unit As New UniteAdministrative With {.Code = NewCode("UA"), .Description = "Greffe", .Convention = convention}
            unit.Save(session)
            Dim physicalFolder As New DossierPhysique With {.Titre = "Dossier papier", .IdConvention = convention.ID, .IDParent = convention.DossierId, .IdUniteAdministrative = unit.Id,
                .CalendrierConservation = NewCalendar(session, convention.ID), .DateOuverture = New Date(2023, 1, 1)}
            physicalFolder.Save(session)
            Using loans As New CirculationContexte()
                loans.Init(CType(Factory.GetDAL(loans.DBSession, "DossierPhysiqueCirculation"), ICirculationDAL))
                ' The loan is created for the folder in the active state, and its context is
                ' disposed before the report reads it.
                loans.CreerUneCirculation(New DossierPhysiqueCirculation With {.IdConvention = convention.ID, .IdDossierPhysique = physicalFolder.ID,
                    .ReservationEmprunt = Circulation.ETATRESERVATION.EMPRUNTE, .Emprunteur = "Marie Tremblay", .Sortie = Date.Today})
            End Using

            ' Every state ticked: the report's state filter groups the three of them.
            Dim rows As List(Of CirculationReportEntity) = CirculationReportEntity.GetCirculationReport(session, convention.ID, "Dossier physique", "Alpha", "TOUS", "TOUS", "", "",
                {"Tous"}, {"Actif", "Semi-Actif", "Inactif"}, 1, "0", Date.Today, Date.Today, 1, New List(Of Long))
            ' Single checks that the one loan appears once, not once per chosen state.
            Assert.Equal("Marie Tremblay", rows.Single().Emprunteur)
        End Using
    End Sub

    <Fact>
    Public Sub ReportEntities_FileListFromAStartSequenceWithNoEnd()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Rapport")
            Dim plan As Calendrier = NewCalendar(session, folder.IdConvention)
            Dim calendar As Calendrier = plan.Clone()
            ' The document's calendar carries the sequence number "0007".
            calendar.NumeroSequence = "0007"
            NewDocument(session, folder.IdConvention, folder.ID, "budget.txt", "budget 2024", calendar)
            Dim code As String = plan.CalendrierCodeClassification.Code

            ' Only the start of the sequence range is filled in; the end is left empty.
            Dim rows As List(Of FichierReportEntity) = FichierReportEntity.GetFichierListeRapport(session, folder.IdConvention, "Num", code, code, "0005", "", {"Tous"}, "TOUS", New List(Of Long))
            Assert.Equal("budget.txt", rows.Single().TitreFichier)
        End Using
    End Sub

    <Fact>
    Public Sub PathDiffusion_TitleWithAnEncodedSlashStaysInTheTargetFolder()
        Dim target As String = IO.Path.Combine(IO.Path.GetTempPath(), NewCode("diffusion"))
        Try
            Using session As DALSession = Factory.OpenSession()
                Dim folder As Dossier = NewFolderInNewConvention(session, "Diffusion")
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("budget")
                ' The title holds "&#47;", the HTML character reference for "/".
                Dim document As New Fichier With {.Titre = "Budget 2023&#47;2024", .IdConvention = folder.IdConvention}
                Using stream As New IO.MemoryStream(bytes)
                    Call New AjouterDocumentCommand(document, stream, bytes.Length, "text/plain", False, "budget.txt", folder.ID, "tester", Nothing, session).Executer()
                End Using
                Dim destination As New DiffusionDestination With {.Type = DiffusionDestination.TypeDest.Path, .Description = "Partage", .ValueDiffusion = target, .UseFileTitle = True}
                destination.Save(session)
                DiffusionUtils.DoDiffusion(New DiffusionObject(document.ID, document.Titre, GEDObjetTypes.Fichier, Date.Now), DiffusionUtils.GetDestination(destination.Id, session), session, Nothing, Nothing)
            End Using
            ' The file lands directly in the target folder under the title with the slash removed,
            ' plus the extension of the file name.
            Assert.Equal("budget", IO.File.ReadAllText(IO.Path.Combine(target, "Budget 20232024.txt")))
        Finally
            ' The temporary folder is deleted even when the test fails.
            If IO.Directory.Exists(target) Then IO.Directory.Delete(target, True)
        End Try
    End Sub

    <Fact>
    Public Sub ReportEntities_FileListWithTwoStatesChosen()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Rapport")
            NewDocument(session, folder.IdConvention, folder.ID, "budget.txt", "budget 2024", NewCalendar(session, folder.IdConvention))

            ' Two of the states are chosen, and the document must still be listed once.
            Dim rows As List(Of FichierReportEntity) = FichierReportEntity.GetFichierListeRapport(session, folder.IdConvention, "Alpha", "TOUS", "TOUS", "", "", {"Actif", "Inactif"}, "TOUS", New List(Of Long))
            Assert.Equal("budget.txt", rows.Single().TitreFichier)
        End Using
    End Sub

    <Fact>
    Public Sub CorrespondenceReport_FromTaskManagementWithNoTaskChosen()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            ' The report is taken from task management with an empty task list in a new
            ' repository, and it must return no rows rather than fail.
            Dim rows As List(Of DossierPhysiqueReportEntity) = DossierPhysiqueReportEntity.GetCorrespondances(session, True, New List(Of Long), idConvention, "TOUS", "TOUS", "TOUS", "TOUS", "", "",
                {"Tous"}, "TOUS", New List(Of Long), 1, False)
            Assert.Empty(rows)
        End Using
    End Sub

    <Fact>
    Public Sub RulersReport_NumericSecondaryRemarkSameAsTheSecondaryOneTakesItsNumber()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim rule As New RegleConservation With {.Code = NewCode("R"), .Titre = "Contrats", .IdConvention = idConvention}
            ' The same remark text is given to the primary copy, the secondary copy and the
            ' numeric secondary copy.
            rule.ExemplairePrimaire.RemarqueActif = "Original au service"
            rule.ExemplaireSecondaire.RemarqueActif = "Original au service"
            rule.ExemplaireNumeriqueSecondaire.RemarqueActif = "Original au service"
            rule.Save(session)

            ' The report runs for this one rule, with 'N'c as its first option.
            Dim row As PlanRulersReportEntity = PlanRulersReportEntity.GetDataRulersReport(idConvention, session, "N"c, "TOUS", "TOUS", True, False, New List(Of Integer) From {CInt(rule.ID)}, "", False).Single()
            ' The numeric secondary remark has the same text as the secondary one, so both carry
            ' the same reference, "R1".
            Assert.Equal("R1", row.RefRemSecondaireActif)
            Assert.Equal("R1", row.RefRemSecondaireNumActif)
        End Using
    End Sub

    <Fact>
    Public Sub RulesDelaysReport_SecondaryCopyRowCarriesTheRuleCode()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim active As New DelaisConservation With {.ConventionId = idConvention, .Code = "2", .Description = "Deux ans", .IsActif = True, .TypeDelais = DelaisType.ANNEES}
            active.Save(session)
            Dim rule As New RegleConservation With {.Code = NewCode("R"), .Titre = "Contrats", .IdConvention = idConvention}
            rule.ExemplaireSecondaire.IDDelaisActif = active.Id
            rule.Save(session)

            ' The collection entry names the rule only by its RegleId.
            Dim entry As New PlanCollectionRulersReportEntity With {.LstRèglesConservations = New SortableBindingList(Of PlanRulersReportEntity) From {New PlanRulersReportEntity With {.RegleId = rule.ID}}}
            Dim row As DelaisReglesReportEntity = DelaisReglesReportEntity.GetAllRulesFromCollection(session, New SortableBindingList(Of PlanCollectionRulersReportEntity) From {entry}).Single()
            ' The row for the secondary copy's delay carries the rule's code.
            Assert.Equal(rule.Code, row.RegleCode)
        End Using
    End Sub

End Class

''' <summary>The generic object model, locks, subdivisions, media and locations, extraction settings, MFA logins.</summary>
<Collection("Database")>
Public Class GedObjectModelDbTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub ObjectModel_AnyObjectReadByIdWithItsTypeParentAndLock()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Objets")
            Dim link As URL = NewUrl(session, folder, "Lien", "https://example.org/o")

            ' GetObjet reads any object by id, returning its type, title and parent without
            ' knowing its class in advance.
            Dim read As GEDObjet = ObjetSysteme.GetObjet(link.ID, session)
            Assert.Equal(GEDObjetTypes.URL, read.Type)
            Assert.Equal("Lien", read.Titre)
            Assert.Equal(folder.ID, read.IDParent)
            Assert.Contains(ObjetSysteme.GetEnfantListe(folder.ID, session), Function(o) o.ID = link.ID)

            ' IsObjetVerrouille returns Nothing while the object is unlocked. Once locked, asking
            ' as another user returns who holds the lock.
            Assert.Null(GEDObjet.IsObjetVerrouille(link.ID, "tester"))
            GEDObjet.VerrouillerObjet(link.ID, "tester")
            Assert.Equal("tester", GEDObjet.IsObjetVerrouille(link.ID, "autre").VerrouillePar)
            GEDObjet.DeverouillerObjet(link.ID)
            Assert.Null(GEDObjet.IsObjetVerrouille(link.ID, "tester"))
        End Using
    End Sub

    <Fact>
    Public Sub Subdivision_SavedWithItsRetentionRules()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            Using subdivisions As New SubdivisionContexte(session)
                Dim subdivision As New Subdivision With {.IdConvention = idConvention, .Code = NewCode("S"), .Titre = "Par employe", .Description = "Par employe", .Type = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Nominative}
                ' The insert returns the new subdivision's id, which the reads below use.
                Dim id As Long = subdivisions.insererUneSubdivision(subdivision)
                Assert.True(id > 0)
                Assert.Equal(subdivision.Code, subdivisions.ObtenirUneSubdivision(id).Code)
                Assert.Contains(SubdivisionContexte.ObtenirUneSubdivisionList(idConvention, session), Function(s) s.IdSubdivision = id)

                ' The subdivision's rule list is set to the plan's single rule.
                subdivisions.MettreAjourRegleConservationList(id, New List(Of Long) From {plan.CalendrierRegleConservation.ID})
                Assert.Equal(plan.CalendrierRegleConservation.ID, SubdivisionContexte.GetRegleConservationList(id, session).Cast(Of RegleConservation)().Single().ID)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Media_SavedAndFoundByCode_PhysicalFolderLocated()
        Using session As DALSession = Factory.OpenSession()
            Dim medium As New Support With {.Code = NewCode("M"), .Description = "Microfilm", .TypeSupport = TypeSupport.Physique}
            medium.Save(session)
            ' A medium is found by its code.
            Dim storedMedium As Support = Support.GetSupport(session, medium.Code)
            Assert.Equal("Microfilm", storedMedium.Description)
            Assert.Equal(TypeSupport.Physique, storedMedium.TypeSupport)

            Dim convention As Convention = Convention.GetConvention(NewConvention(session), session)
            Dim physicalFolder As DossierPhysique = NewPhysicalFolder(session, convention, NewCalendar(session, convention.ID))
            Dim location As New LocalisationDeBase With {.IdConvention = convention.ID, .IdDossierPhysique = physicalFolder.ID, .Local = "B-12", .Rangee = "3", .Etagere = "2"}
            location.Save(session)
            Using locations As New LocalisationDeBaseContexte()
                Dim stored As LocalisationDeBase = locations.ObtenirUneLocalisationDeBaseSelonDosPhys(physicalFolder.ID)
                Assert.Equal("B-12", stored.Local)
                Assert.Equal("3", stored.Rangee)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExtractionSettings_AnExifPropertyEnabledForAMetadataModel()
        Using session As DALSession = Factory.OpenSession()
            Dim model As New ModeleMetadonnee(NewCode("Appareil_"), MetadataTypes.Texte) With {.Taille = 100, .ApplyToFile = True, .Obligatoire = "0"}
            model.Save(session)
            ' Active settings are counted before the change, because other settings may exist. The
            ' count must go up by exactly one.
            Dim activeBefore As Integer = ExifMetadataParameter.GetNbrActiveMetadataExifParameters(session)

            ' The id 271 given to the constructor reads back as IdExif.
            Dim setting As New ExifMetadataParameter(271) With {.IdModal = model.Id, .Enabled = True, .Name = "Make"}
            setting.Save(session)

            Dim stored As ExifMetadataParameter = ExifMetadataParameter.GetAllMetadataExifParameters(session).Single(Function(p) p.IdModal = model.Id)
            Assert.Equal(271, stored.IdExif)
            Assert.True(stored.Enabled)
            Assert.Equal(activeBefore + 1, ExifMetadataParameter.GetNbrActiveMetadataExifParameters(session))
        End Using
    End Sub

    <Fact>
    Public Sub MfaLogin_SavedReadAndDeleted()
        ' A user id above 700000000 is drawn at random. The MFA class is used without a session
        ' from the test.
        Dim userId As Long = 700000000 + New Random().Next(1000000)
        Dim guid As String = System.Guid.NewGuid().ToString()
        Dim mfa As New UserLogTimeMFA()
        ' The login time, down to the minute, must read back unchanged.
        mfa.SaveUserLogTimeMFA(userId, guid, New Date(2024, 6, 1, 8, 30, 0))

        Dim stored As UserLogTimeMFA = mfa.GetUserLogTimeMFA(userId, guid)
        Assert.Equal(New Date(2024, 6, 1, 8, 30, 0), stored.LogInTime)
        Assert.Contains(mfa.GetUserLogTimeListMFA().Cast(Of UserLogTimeMFA)(), Function(m) m.UserID = userId)
        ' Deleting by user and GUID must remove the login from the full list.
        mfa.DeleteUserLogTimeMFA(userId, guid)
        Assert.DoesNotContain(mfa.GetUserLogTimeListMFA().Cast(Of UserLogTimeMFA)(), Function(m) m.UserID = userId)
    End Sub

    <Fact>
    Public Sub SubdivisionGroup_ListedForItsRepositoryWithoutASearch()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim group As New SubdGroup With {.IdConvention = idConvention, .Description = "Par service", .Type = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Nominative}
            ' The group is inserted with an empty list, and its id is returned.
            Dim id As Long = New SubdGroupContexte(session).InsererUnSubdGroupe(group, New List(Of Long))

            ' With no search text, exactly the repository's one group is listed.
            Assert.Equal({id}, SubdGroupContexte.ObtenirSubdGroupListBy("", "", idConvention, session).Select(Function(g) g.IdSubdGroup))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivisionGroupContext_ReleasesTheSessionItOpenedOnDispose()
        ' The factory's session is closed so that OpenSession starts a fresh one, whose connection
        ' is captured.
        Factory.CloseSession()
        Dim session As DALSession = Factory.OpenSession()
        Dim connection As IDbConnection = session.Connection
        ' A context made without a session is created and disposed. After the test's own session
        ' is disposed too, the captured connection must be closed, so the context may not leave it
        ' open.
        Call New SubdGroupContexte().Dispose()
        session.Dispose()
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub Subdivision_ListedByASearchTypeWithAnEmptyText()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim group As New SubdGroup With {.IdConvention = idConvention, .Description = "Par service", .Type = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Nominative}
            Dim subdivision As New Subdivision With {.IdConvention = idConvention, .Code = NewCode("S"), .Titre = "Par employe", .Description = "Par employe", .Type = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Nominative,
                .IdSubdGroupe = New SubdGroupContexte(session).InsererUnSubdGroupe(group, New List(Of Long))}
            Dim id As Long = New SubdivisionContexte(session).insererUneSubdivision(subdivision)

            ' A "Code" search with an empty text lists exactly the repository's one subdivision.
            Assert.Equal({id}, SubdivisionContexte.ObtenirSubdvisionList("Code", "", idConvention, session).Select(Function(s) s.IdSubdivision))
        End Using
    End Sub

End Class
