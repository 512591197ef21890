Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command

' More jobs of part 004 on the Oracle back-end (parts 010 and 007) over the private MariaDB, beside
' GedDatabaseTests: a repository created and deleted, a folder's trip to the recycle bin, a document's
' versions and lock, the duplicate-file report.
<Collection("Database")>
Public Class OracleGedJobsTests
    Inherits GedDatabaseTestBase

    <Fact>
    Public Sub Convention_CreatedReadAndListed()
        Using session As DALSession = Factory.OpenSession()
            Dim id As Long = NewConvention(session)

            ' The convention is read back by id. A positive DossierId shows that its root folder
            ' was created with it.
            Dim convention As Convention = Convention.GetConvention(id, session)
            Assert.Equal(id, convention.ID)
            Assert.True(convention.DossierId > 0)
            Assert.Equal(5, convention.nbVersionMax)
            Assert.Contains(Convention.ObtenirConventionList(session).Cast(Of Convention)(), Function(c) c.ID = id)
        End Using
    End Sub

    <Fact>
    Public Sub Folder_CreatedDeletedToTheRecycleBinAndRestored()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim root As Long = Convention.GetConvention(idConvention, session).DossierId
            Dim parent As Dossier = NewFolder(session, idConvention, root, "Parent")
            Dim child As Dossier = NewFolder(session, idConvention, parent.ID, "Enfant")
            ' The child's parent link is read back from the database, not taken from the object in
            ' memory.
            Assert.Equal(parent.ID, Dossier.GetDossier(child.ID, session).IDParent)
            Assert.Contains(Dossier.GetDossierListByConvention(idConvention, session).Cast(Of Dossier)(), Function(d) d.ID = child.ID)

            ' Each step reads the folder again with GetDossier before calling Delete or Restore,
            ' so every call acts on the stored state. After Delete, Supprime reads "O".
            Dossier.GetDossier(child.ID, session).Delete(session)
            Assert.Equal("O", Dossier.GetDossier(child.ID, session).Supprime)
            Dossier.GetDossier(child.ID, session).Restore(session)
            ' After Restore, any value but "O" passes.
            Assert.NotEqual("O", Dossier.GetDossier(child.ID, session).Supprime)
        End Using
    End Sub

    <Fact>
    Public Sub Document_AddedWithItsFileStoredNewVersionCheckedOutAndIn()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim folder As Dossier = NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, "Documents")
            Dim document As Fichier = NewDocument(session, idConvention, folder.ID, "note.txt", "premiere version")

            ' Read back by id, so title and parent come from the stored row.
            Dim stored As Fichier = Fichier.GetFichier(document.ID, session)
            Assert.Equal("note.txt", stored.Titre)
            Assert.Equal(folder.ID, stored.IDParent)
            Dim versions As VersionFichierList = Fichier.FetchListeVersionsFichier(document.ID, session)
            Assert.Equal(1, versions.Count)
            ' The single version's NomFichierUnique names the file on disk, and its content must
            ' be the text first stored.
            Using stored1 As IO.FileStream = AlroToUtils.ReadFileFromDisk(versions(0).NomFichierUnique), reader As New IO.StreamReader(stored1)
                Assert.Equal("premiere version", reader.ReadToEnd())
            End Using

            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("seconde version")
            Using stream As New IO.MemoryStream(bytes)
                ' The second version goes through the command with its stream and byte length.
                ' Only the file name is set on the VersionFichier passed in.
                Call New AjouterVersionDocumentCommand(New VersionFichier With {.NomFichier = "note.txt"}, stream, bytes.Length, document.ID, "tester", session).Executer()
            End Using
            Assert.Equal(2, Fichier.FetchListeVersionsFichier(document.ID, session).Count)

            ' The lock is taken on one instance, and the state is checked on a fresh read.
            stored.Verrouiller("tester")
            Assert.True(Fichier.GetFichier(document.ID, session).EstVerrouille)
            Fichier.GetFichier(document.ID, session).Deverrouiller("tester", False)
            Assert.False(Fichier.GetFichier(document.ID, session).EstVerrouille)
        End Using
    End Sub

    <Fact>
    Public Sub Document_LockCheckAndUnlockLeaveNoHolderOnTheSession()
        ' The factory's current session is closed first. The new one is opened without Using and
        ' disposed by hand, so its connection can be kept and checked after Dispose.
        Factory.CloseSession()
        Dim session As DALSession = Factory.OpenSession()
        Dim connection As IDbConnection = session.Connection
        Dim folder As Dossier = NewFolderInNewConvention(session, "Verrous")
        Dim document As Fichier = NewDocument(session, folder.IdConvention, folder.ID, "verrou.txt", "contenu")
        document.Verrouiller("tester")
        ' Another user may not unlock a document locked by "tester".
        Assert.False(document.PeutDeverrouiller("autre", False))
        document.Deverrouiller("tester", False)
        session.Dispose()
        ' After Dispose the connection must be closed. Anything the lock or unlock calls left
        ' holding the session would keep it open.
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub Document_FormOfTheFormsFolderRefusedForDeletionLeavesNoTransaction()
        Using session As DALSession = Factory.OpenSession()
            Dim forms As Dossier = NewFolderInNewConvention(session, "Formulaires")
            ' The new folder becomes the convention's forms folder in PGDOC_PARAMETRES.
            ServiceSeed.Execute(session, "UPDATE PGDOC_PARAMETRES SET CSP_FORMSID = :forms WHERE IDCONVENTION = :conv", "forms", forms.ID, "conv", forms.IdConvention)
            Dim form As Fichier = NewDocument(session, forms.IdConvention, forms.ID, "formulaire.txt", "modele")
            ' A CSP_DYNAMICFORMLINK row names the document as a form template.
            ServiceSeed.Execute(session, "INSERT INTO CSP_DYNAMICFORMLINK (OBJECTID_TEMPLATE) VALUES (:form)", "form", form.ID)

            ' Deleting that form must throw DeleteFromFormFolderException.
            Assert.Throws(Of DeleteFromFormFolderException)(Sub() Call New SupprimerDocumentCommand(form.ID, session).Executer())
            ' The state is taken before RollbackTransaction, so the assertion sees what the
            ' refused command left. The rollback still runs in case a transaction was left open.
            Dim state As DALSession.TransactionStates = session.TransactionState
            session.RollbackTransaction()
            Assert.Equal(DALSession.TransactionStates.NoTransaction, state)
        End Using
    End Sub

    <Fact>
    Public Sub FileReport_DuplicateDocumentsListedByTheirChecksum()
        Using session As DALSession = Factory.OpenSession()
            ' Documents of a repository are classified in its plan: each one carries a calendar.
            Dim idConvention As Long = NewConvention(session)
            Dim folder As Dossier = NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, "Doublons")
            Dim plan As Calendrier = NewCalendar(session, idConvention)
            ' NewCode makes the shared content unique to this run, so only a.txt and b.txt carry
            ' its checksum.
            Dim same As String = NewCode("meme contenu ")
            ' Each document gets its own clone of the plan's calendar rather than one shared
            ' instance.
            Dim a As Fichier = NewDocument(session, idConvention, folder.ID, "a.txt", same, plan.Clone())
            Dim b As Fichier = NewDocument(session, idConvention, folder.ID, "b.txt", same, plan.Clone())
            NewDocument(session, idConvention, folder.ID, "c.txt", "autre contenu", plan.Clone())

            ' The report for this convention must list the two identical documents and leave out
            ' c.txt.
            Dim duplicates As List(Of FichierReportEntity) = FichierReportEntity.GetDoublonFichier(session, idConvention)
            Assert.Equal(New String() {"a.txt", "b.txt"}, duplicates.Select(Function(d) d.TitreFichier).OrderBy(Function(t) t).ToArray())

            ' The document DAL names the other file of the same content, as the web service's duplicate check asks it.
            Dim checksum As String
            Using stream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(same))
                ' The checksum is computed from the same UTF-8 bytes as the stored content.
                checksum = AlroToUtils.CalculateFileCheckSum(stream)
            End Using
            Dim documents = DirectCast(Factory.GetDAL(session, "document"), GALMEZA.Weldarex.AlroTo.GED.DAL.IDocumentDAL)
            ' Asked with a's id, the lookup must name the other file. Its text ends with "(#" plus
            ' b's id plus ") ".
            Assert.EndsWith("(#" & b.ID & ") ", documents.GetDuplicateFileSequence(checksum, a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub Convention_DeletedWithWhatBelongsToIt()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim folder As Dossier = NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, "A supprimer")
            Dim document As Fichier = NewDocument(session, idConvention, folder.ID, "note.txt", "contenu")

            ' The command removes the convention. The assertions below check that its documents
            ' and folders went with it.
            Call New SupprimerConventionCommand(idConvention, session).Executer()

            Assert.Throws(Of RecordInexistantException)(Function() Convention.GetConvention(idConvention, session))
            Assert.DoesNotContain(Convention.ObtenirConventionList(session).Cast(Of Convention)(), Function(c) c.ID = idConvention)
            Assert.Throws(Of RecordInexistantException)(Function() Fichier.GetFichier(document.ID, session))
            Assert.Empty(Dossier.GetDossierListByConvention(idConvention, session).Cast(Of Dossier)())
        End Using
    End Sub

    <Fact>
    Public Sub Document_EveryDeletedMicrosoft365FileListed()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim folder As Dossier = NewFolder(session, idConvention, Convention.GetConvention(idConvention, session).DossierId, "Microsoft 365")
            Dim ids As New List(Of Long)
            For Each name As String In {"a.docx", "b.docx"}
                ' The document is read back before the flag is set. Save stores Microsoft365File =
                ' True, then Delete sends it away.
                Dim document As Fichier = Fichier.GetFichier(NewDocument(session, idConvention, folder.ID, name, name).ID, session)
                document.Microsoft365File = True
                document.Save(session)
                document.Delete(session)
                ids.Add(document.ID)
            Next

            ' Rows of other runs may also be listed, so only the presence of both ids is checked.
            Dim listed As List(Of Long) = Fichier.GetFichiers365Supprimes(session).Select(Function(f) f.ID).ToList()
            Assert.Contains(ids(0), listed)
            Assert.Contains(ids(1), listed)
        End Using
    End Sub

    <Fact>
    Public Sub Email_DuplicateOfAnEmailWithoutSubjectNamed()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Courriels")
            ' An email with an empty subject, under a folder of a new convention.
            Dim mail As New Email(Email.EMAILTYPE.OUTLOOK, folder.IdConvention, folder.ID, Nothing, "Bonjour")
            mail.Titre = "Sans objet"
            mail.Subject = ""
            ' NewCode makes the checksum unique, so the lookup below can find only this email.
            mail.Checksum = NewCode("empreinte")
            mail.Save(session)

            Dim emails = CType(Factory.GetDAL(session, "Email"), GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL)
            ' The whole answer must be exactly "(#" plus the id plus ") ", one entry with no other
            ' text.
            Assert.Equal("(#" & mail.ID & ") ", emails.GetDuplicateEmailSequence(mail.Checksum))
        End Using
    End Sub

    <Fact>
    Public Sub EventHistory_AStartDateAloneLeavesOutEarlierEvents()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Historique")
            ' Adding the link records an event in the folder's convention on today's date.
            NewUrl(session, folder, "Lien", "https://example.org/h")
            Dim none As New List(Of Integer)
            ' A start date alone, set to today, includes that event.
            Assert.NotEmpty(Evenement.GetHistoriqueEvenements(session, folder.IdConvention, none, none, "", Date.Today, Nothing, 0, New List(Of Long)))
            ' A start date of tomorrow, with no end date, leaves it out.
            Assert.Empty(Evenement.GetHistoriqueEvenements(session, folder.IdConvention, none, none, "", Date.Today.AddDays(1), Nothing, 0, New List(Of Long)))
        End Using
    End Sub

    <Fact>
    Public Sub UniquenessInstance_ListedForAGroupOnlyWhereItsIdStandsAlone()
        Using session As DALSession = Factory.OpenSession()
            Dim dal = CType(Factory.GetDAL(session, "GrpUniciteInstance"), GALMEZA.Weldarex.AlroTo.GED.DAL.IGrpUniciteInstanceDAL)
            ' The group id falls between 700000 and 799999 and the owner between 900000000 and
            ' 900999999, both random, to keep away from rows of other runs.
            Dim groupId As Long = 700000 + New Random().Next(100000)
            Dim owner As Long = 900000000 + New Random().Next(1000000)
            ' The first instance holds the group id only as the tail of a longer number. With
            ' group 712345 its list reads "1712345,5". The second list, "5,712345", holds it as an
            ' item of its own.
            dal.SaveInstanceGrpUnicite(New InstanceGrpUniciteMetadonnee With {.IdProprietaire = owner, .ListIdsModeles = "1" & groupId & ",5"})
            dal.SaveInstanceGrpUnicite(New InstanceGrpUniciteMetadonnee With {.IdProprietaire = owner + 1, .ListIdsModeles = "5," & groupId})

            ' Only the second owner may come back: a substring match would also return the first.
            Assert.Equal({owner + 1}, dal.FetchInstancecGrpUniciteListByModel(groupId).Select(Function(i) i.IdProprietaire).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Folder_FoundByAPartOfItsTitleOrDescription()
        Using session As DALSession = Factory.OpenSession()
            Dim idConvention As Long = NewConvention(session)
            Dim root As Long = Convention.GetConvention(idConvention, session).DossierId
            ' Two folders share an accented title, and a third has another title.
            Dim first As Dossier = NewFolder(session, idConvention, root, "École du Nord")
            Dim second As Dossier = NewFolder(session, idConvention, root, "École du Nord")
            NewFolder(session, idConvention, root, "Archives")
            ' A lower-case search without the accent finds both, in creation order, and leaves out
            ' "Archives".
            Assert.Equal({first.ID, second.ID}, Dossier.GetListOfFoldersByTitle(idConvention, "ecole du", 0, session).Select(Function(d) d.ID).ToArray())
            ' A middle part of the title in another case also finds both.
            Assert.Equal({first.ID, second.ID}, Dossier.GetIdDossiersList(idConvention, "cole DU", session).ToArray())
            ' The exact title in lower case, searched by "TITLE", must answer the first of the two
            ' folders.
            Assert.Equal(first.ID, Dossier.GetFolderIdToSearch(idConvention, "TITLE", "école du nord", "", 0, session))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentModel_ListedOnlyForItsOwnRepository()
        Using session As DALSession = Factory.OpenSession()
            Dim folder As Dossier = NewFolderInNewConvention(session, "Gabarits")
            Dim dal = CType(Factory.GetDAL(session, "ModelDocument"), GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL)
            ' The model is attached to a folder through IDObject.
            Dim model As ModelDocument = dal.Save(New ModelDocument With {.Title = "Lettre type", .IDObject = folder.ID})
            ' It is listed for that folder's convention.
            Assert.Contains(dal.GetAll(folder.IdConvention), Function(m) m.Id = model.Id)
            ' It is not listed for a newly created convention.
            Assert.DoesNotContain(dal.GetAll(NewConvention(session)), Function(m) m.Id = model.Id)
        End Using
    End Sub

End Class
