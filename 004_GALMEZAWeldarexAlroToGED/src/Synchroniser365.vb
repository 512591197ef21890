Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports PGOfficePropertiesExtractor
Imports GALMEZA.ExifExtractor
Imports Aspose
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Microsoft.Graph

''' <summary>
''' Keeps AlroTo folders, files and emails in step with their Microsoft 365 drive items and fills
''' metadata from Office, EXIF and PDF properties.
''' </summary>
Public Class Synchroniser365

    Private m_GraphDataManager As New GraphDataManager
    ''' <summary>
    ''' Resolved when the instance is built, so an instance can only be created on a thread with a
    ''' current HTTP request; outside one HttpContext.Current is Nothing and construction throws.
    ''' </summary>
    Private tempDirectory As Object = System.Web.HttpContext.Current.Server.MapPath("~/FichiersTemp/")

    ''' <summary>
    ''' Permet de synchroniser les dossiers 365 ainsi que leurs fichiers enfants 
    ''' lorsqu'ils sont récupérés par l'API 365 (fonction SearchData).
    ''' </summary>
    ''' <param name="iD">Représente l'identifiant du dossier</param>
    Public Sub Sync365Folder(iD As String)
        Dim objSession As DALSession = Nothing
        Try
            objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
            Dim parentDataFolder As GALMEZA.Weldarex.AlroTo.GED.Dossier = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetDossier(iD, objSession)

            ' Only folders whose retention calendar is ACTIF are synchronised. Others are left
            ' untouched.
            If parentDataFolder.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then

                Dim childList As GALMEZA.Weldarex.AlroTo.GED.ParentListe = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetEnfantListe(parentDataFolder.ID, objSession)

                'synchronisation en tâche de fond de tous les fichiers enfants 365
                System.Threading.Tasks.Task.Run(Async Function()
                             ' The task is not awaited. This method returns before the sync ends,
                             ' and the Catch below never sees failures inside the task.
                             Return Await GetAndSyncFolderDataFromGraphSource(childList, parentDataFolder).ConfigureAwait(False)
                         End Function)

                'synchronisation en tâche de fond de tous les dossiers enfants 365
                For Each enfant As GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme In childList
                    ' Only Dossier365 children one level down get their own task. Deeper existing
                    ' folders are not reached from here.
                    If enfant.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Dossier365 Then
                        Dim enfantDataFolder As Dossier = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetDossier(enfant.ID, objSession)

                        If enfantDataFolder.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then

                            Dim enfantChildList As GALMEZA.Weldarex.AlroTo.GED.ParentListe = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetEnfantListe(enfant.ID, objSession)

                            System.Threading.Tasks.Task.Run(Async Function()
                                         Return Await GetAndSyncFolderDataFromGraphSource(enfantChildList, enfantDataFolder).ConfigureAwait(False)
                                     End Function)
                        End If
                    End If

                Next
            End If


        Catch ex As Exception
            'une erreur lors de la synchro ne doit pas faire planter l'application. Les données ne seront toutefois pas mise à jour.
        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Synchronise tous les fichiers 365 ; utilisé pour le job planifié
    ''' </summary>
    Public Sub SyncFiles()
        Dim objSession As DALSession = Nothing
        Try
            objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
            Dim listFolders As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Dossier) = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetListOfFoldersBy(-1, "OBJECTTYPE", "15", String.Empty, -1, objSession)

            For Each folder As GALMEZA.Weldarex.AlroTo.GED.Dossier In listFolders
                ' Folders whose retention calendar is not ACTIF are not synchronised.
                If folder.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then
                    Dim childList As GALMEZA.Weldarex.AlroTo.GED.ParentListe = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetEnfantListe(folder.ID, objSession)

                    'synchronisation en tâche de fond. 
                    System.Threading.Tasks.Task.Run(Async Function()
                                 ' One unawaited task per folder. Overlapping runs for the same
                                 ' folder are turned away by the TaskSyncDossier365 record in
                                 ' SyncWithDriveItemChilds.
                                 Return Await GetAndSyncFolderDataFromGraphSource(childList, folder).ConfigureAwait(False)
                             End Function)
                End If
            Next
        Catch ex As Exception
            'une erreur lors de la synchro ne doit pas faire planter l'application
        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try
    End Sub


    Private Sub CreateInstanceEmail(messageStream As IO.Stream, dossierParent As Dossier, instanceEmail As Email)
        Dim objSession As DALSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
        Try
        Dim outlookMessage As New OutlookStorage.Message(messageStream)

        Dim sentToList As String = String.Empty
        Dim copyToList As String = String.Empty

        If outlookMessage.Recipients.Count > 0 Then
            For intIndex = 0 To outlookMessage.Recipients.Count - 1
                ' Recipients of any type other than Recipient or CC are left out. Names are joined
                ' with ", ", for example "Ana, Luc".
                If outlookMessage.Recipients(intIndex).Type = OutlookStorage.RecipientType.Recipient Then
                    If sentToList = String.Empty Then
                        sentToList += outlookMessage.Recipients(intIndex).DisplayName
                    Else
                        sentToList += ", " & outlookMessage.Recipients(intIndex).DisplayName
                    End If
                ElseIf outlookMessage.Recipients(intIndex).Type = OutlookStorage.RecipientType.CC Then
                    If copyToList = String.Empty Then
                        copyToList += outlookMessage.Recipients(intIndex).DisplayName
                    Else
                        copyToList += ", " & outlookMessage.Recipients(intIndex).DisplayName
                    End If
                End If
            Next
        End If

        instanceEmail.TypeEmail = Email.EMAILTYPE.OUTLOOK
        instanceEmail.IDParent = dossierParent.ID
        instanceEmail.NumeroIcone = "email"
        instanceEmail.From = outlookMessage.From
        instanceEmail.SentTo = sentToList
        instanceEmail.CopyTo = copyToList
        instanceEmail.Subject = outlookMessage.Subject
        instanceEmail.Message = outlookMessage.BodyText
        ' Copied from CreerLe as it stands before Save.
        instanceEmail.DeliveredDate = instanceEmail.CreerLe
        instanceEmail.DateDuDocument = outlookMessage.ReceivedTime
        instanceEmail.Titre = outlookMessage.Subject

        ' The stream the message was parsed from is also what gets stored.
        instanceEmail.StreamEmail = messageStream

        instanceEmail.Save(objSession)

        'création des metadonnées 
        Dim pEvenement As GALMEZA.Weldarex.AlroTo.GED.Evenement = GALMEZA.Weldarex.AlroTo.GED.Evenement.GetEvenement(instanceEmail.IdCreatedEvent, objSession)

        ' Metadata needs the ID and creation event that Save assigns, so it must come after Save.
        GetParentAndAutomaticMetadatas(objSession, dossierParent.ID, GEDObjetTypes.Email).SaveListAsMetadataSet(objSession, instanceEmail.ID, pEvenement.IdEvenement)

        If Not outlookMessage Is Nothing Then

            Try
                Dim nomsFichiers As New List(Of String)
                Dim contenusFichiers As New List(Of Byte())

                ' Filename is used when present, otherwise ShortFilename.
                For intIndex = 0 To outlookMessage.Attachments.Count - 1
                    If Not outlookMessage.Attachments(intIndex).Filename Is Nothing Then
                        nomsFichiers.Add(outlookMessage.Attachments(intIndex).Filename)
                    Else
                        nomsFichiers.Add(outlookMessage.Attachments(intIndex).ShortFilename)
                    End If

                    contenusFichiers.Add(outlookMessage.Attachments(intIndex).Data)
                Next

                For intIndex = 0 To nomsFichiers.Count - 1
                    Dim attachedFile As New AttachedFile(instanceEmail.ID, nomsFichiers(intIndex), GALMEZA.Weldarex.AlroTo.Commun.MimeTypesUtil.GetContentType(nomsFichiers(intIndex), False))
                    Dim fs As IO.Stream = New IO.MemoryStream(contenusFichiers(intIndex))
                    Email.InsertAttachedFile(attachedFile, fs, objSession)
                Next

            Catch ex As Exception
                ' Any failure reading or storing attachments becomes EmailAttachmentsReadError,
                ' and the original exception is dropped. The email and its metadata are already
                ' saved by then.
                Throw New EmailAttachmentsReadError("")
            End Try
        End If

        Finally
        ' CreateSygFile takes no session, so this session can be closed first.
        If Not objSession Is Nothing Then
            objSession.Dispose()
        End If
        End Try

        'Permet de créer le document SyG si un document hebergé par GED Web est déplacé dans Outlook
        'par exemple, c'est le document SyG qui serai visible dans l'arbo GED Web.
        Email.CreateSygFile(instanceEmail.ID, 0, "", "")

    End Sub

    ''' <summary>
    ''' Récupère toutes les informations metadonnées et automatique qui vont être appliquées à l'élément GED créé apres synchronisation
    ''' </summary>
    ''' <param name="objSession">la session de base de donnees</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParentAndAutomaticMetadatas(ByVal objSession As DALSession, ByVal folderID As Long, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList
        Dim lstMetadataInstance As InstanceMetadonneeList = Nothing
        'Récupération des metadonnées provenant du parent
        'Et ajout des metadonnees provenant du parent dans le retour

        'La recuperation se fait juste du parent direct
        lstMetadataInstance = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, folderID, objType)

        ' GetModelCreationAutoList always receives a list to fill, even when the parent has no
        ' metadata.
        If lstMetadataInstance Is Nothing Then
            lstMetadataInstance = New InstanceMetadonneeList
        End If
        'Récupération des metadonnées automatique pour un doc envoyé par mail
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, objType, lstMetadataInstance)
        Return lstMetadataInstance
    End Function

    'supprime le tache en bd si elle existe
    Private Sub DeleteTaskIfExists(objSession As DALSession, iD As Long)
        ' This releases the in-progress record created in SyncWithDriveItemChilds.
        Dim taskSync As Object = TaskSyncDossier365.GetTask(objSession, iD)
        If Not taskSync Is Nothing Then
            taskSync.Delete(objSession)
        End If
    End Sub


    Private Function FolderExistsInAnotherFolder(id As String, ByRef dos As Dossier, objSession As DALSession) As Boolean
        Dim found As Boolean = False
        ' Any exception from GetDossier365 counts as not found, and dos is then left unchanged.
        Try
            dos = Dossier.GetDossier365(id, objSession)
            found = True
        Catch ex As Exception
            found = False
        End Try
        Return found
    End Function


    ''' <summary>
    ''' Determine si un fichier existe ou non et ce, dans n'importe quel dossier. 
    ''' </summary>
    ''' <returns></returns>
    Private Function FileExistsInAnotherFolder(id As String, ByRef fichierTrouve As Fichier, objSession As DALSession, isEmail As Boolean, ByRef mail As Email) As Boolean
        Dim found As Boolean = False
        Try

            ' isEmail picks the lookup, and only the matching ByRef output is set.
            If isEmail Then
                mail = Email.GetEmail365(id, objSession)
                If Not mail Is Nothing Then
                    found = True
                End If
            Else
                fichierTrouve = Fichier.GetFichier365(id, objSession)
                If Not fichierTrouve Is Nothing Then
                    found = True
                End If
            End If

        Catch ex As Exception
            found = False
        End Try
        Return found
    End Function


    Private Sub CreerVersionFichier(objFichierExistant As Fichier, graphClient As GraphAPIClient, objSession As DALSession, ByRef oldMetadataList As InstanceMetadonneeList)
        Try
            Dim nouvelleVersion As New VersionFichier
            Dim dossierParent As Dossier = Dossier.GetDossier(objFichierExistant.IDParent, objSession)
            Dim fileStream As IO.Stream

            Dim streamTask As Task(Of IO.Stream) = System.Threading.Tasks.Task.Run(Async Function() Await Synchroniser365.GetStream365Async(Me.m_GraphDataManager, graphClient, dossierParent.IdDrive, objFichierExistant.Microsoft365ID, dossierParent.IsOneDriveFolder).ConfigureAwait(False))
            ' The download runs through Task.Run and is then blocked on with Result. Its await
            ' therefore never needs the ASP.NET request context that the blocking call holds.
            fileStream = streamTask.Result

            nouvelleVersion.ID = objFichierExistant.VersionCourrante.ID
            nouvelleVersion.Titre = objFichierExistant.VersionCourrante.Titre
            nouvelleVersion.description = objFichierExistant.VersionCourrante.description
            nouvelleVersion.IDParent = objFichierExistant.ID
            nouvelleVersion.IdConvention = objFichierExistant.IdConvention
            nouvelleVersion.NumeroIcone = objFichierExistant.VersionCourrante.NumeroIcone
            nouvelleVersion.NumeroVersion = objFichierExistant.VersionCourrante.NumeroVersion
            nouvelleVersion.IdFichier = objFichierExistant.ID
            nouvelleVersion.ContentType = objFichierExistant.VersionCourrante.ContentType
            nouvelleVersion.NomFichier = objFichierExistant.VersionCourrante.NomFichier
            nouvelleVersion.NomFichierUnique = objFichierExistant.VersionCourrante.NomFichierUnique
            nouvelleVersion.UrlMicrosoft365 = objFichierExistant.VersionCourrante.UrlMicrosoft365
            ' Length is always available because GetStream365Async returns a seekable stream.
            nouvelleVersion.TailleOctet = streamTask.Result.Length


            ' The Office check wins over PDF, and extraction only runs when at least one matching
            ' parameter is active. If neither branch runs, oldMetadataList is left as the caller
            ' passed it.
            If AlroToUtils.IsOfficeFile(objFichierExistant.Titre) AndAlso GetNbrActiveMetadataOfficeParameters(objSession) > 0 Then
                fileStream.Seek(0, IO.SeekOrigin.Begin)

                Dim instanceMetadonnees As New InstanceMetadonneeList
                instanceMetadonnees = GetOfficeMetadataInstances(objSession, fileStream, objFichierExistant.Titre)

                ' The file's existing metadata is updated with the extracted values and handed
                ' back through the ByRef argument for ModifierDocumentCommand.
                oldMetadataList = objFichierExistant.GetMetadataInstanceList
                oldMetadataList = MergeAndUpdateMetadataList(oldMetadataList, instanceMetadonnees)
            ElseIf AlroToUtils.GetExtension(objFichierExistant.Titre).ToLower = "pdf" AndAlso GetNbrActiveMetadataPdfParameters(objSession) > 0 Then
                fileStream.Seek(0, IO.SeekOrigin.Begin)

                Dim instanceMetadonnees As New InstanceMetadonneeList
                instanceMetadonnees = GetPdfMetadataInstances(objSession, fileStream, objFichierExistant.Titre)

                oldMetadataList = objFichierExistant.GetMetadataInstanceList
                oldMetadataList = MergeAndUpdateMetadataList(oldMetadataList, instanceMetadonnees)
            End If

            ' Any failure above means no version is saved. The caller still runs
            ' ModifierDocumentCommand with whatever oldMetadataList holds.
            nouvelleVersion.Save(objSession, fileStream)
        Catch ex As Exception
            'une exception lorsqu'on crée une version provenant de 365 ne doit pas empêcher AlroTo de fonctionner
        End Try
    End Sub

    ''' <summary>
    ''' Determine si le fichier existe déjà dans la corbeille de AlroTo
    ''' </summary>
    ''' <param name="id">identifiant unique du fichier dans 365</param>
    ''' <returns></returns>
    Private Function RestoreIfFileExistsInAlroToBin(id As String, idDossierDestination As String, ByRef objSession As DALSession, createdByUsername As String) As Boolean

        'on va chercher tous les fichiers 365 supprimés
        Dim listeFichiers365SupprimÉsDeAlroTo As List(Of Fichier) = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFichiers365Supprimes(objSession)
        ' Every deleted Microsoft 365 file is loaded and scanned, and the first match wins.
        ' Returns True when restored, whether or not a move was needed.
        Dim exists As Boolean = False


        For Each fichierSupprime As Fichier In listeFichiers365SupprimÉsDeAlroTo
            If fichierSupprime.Microsoft365ID = id Then
                exists = True

                fichierSupprime.Restore(objSession)

                If fichierSupprime.IDParent = idDossierDestination Then
                    Exit For
                End If

                'déplacement du fichier si son parent n'est pas celui de 365
                fichierSupprime.Deplacer(idDossierDestination, createdByUsername, True, objSession)
                Exit For
            End If
        Next

        Return exists
    End Function

    ''' <summary>
    ''' Determine si le dossier existe déjà dans la corbeille de AlroTo
    ''' </summary>
    ''' <param name="id">identifiant unique du dossier dans 365</param>
    ''' <returns></returns>
    Private Function RestoreIfFolderExistsInAlroToBin(id As String, idDossierDestination As String, ByRef objSession As DALSession, driveid As String, createdByUsername As String) As Boolean

        'on va chercher tous les dossiers 365 supprimés
        Dim listeFichiers365SupprimÉsDeAlroTo As List(Of Dossier) = Dossier.GetDossier365Supprimes(objSession)
        Dim exists As Boolean = False


        For Each dossierSupprime As Dossier In listeFichiers365SupprimÉsDeAlroTo
            ' Deleted folders are matched on IdDossier, the Graph item ID.
            If dossierSupprime.IdDossier = id Then
                exists = True

                dossierSupprime.Restore(objSession)

                If dossierSupprime.IDParent = idDossierDestination Then
                    Exit For
                End If

                'déplacement du dossier si son parent n'est pas celui de 365

                Dim commandeDeplacerDossier As New DéplacerDossierCommand(dossierSupprime.ID, CType(idDossierDestination, Long), createdByUsername, True, objSession)
                ' Set the same way as when moving a folder found elsewhere during sync.
                commandeDeplacerDossier.AllowMoving365 = True
                commandeDeplacerDossier.ParentMicrosoft365IDDrive = driveid
                commandeDeplacerDossier.Executer()
                Exit For
            End If
        Next

        Return exists
    End Function


    'supprime du dossier tous les enfants (fichiers et dossiers)
    'qui ne sont plus présents dans 365
    Private Sub DeleteObjectsNoLongerExists(listID As List(Of String), childList As ParentListe, ByRef objSession As DALSession)

        For Each child As GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme In childList
            ' Reset for each child. Only a match against listID clears it.
            Dim noLongerExists As Boolean = True
            If child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Fichier Then
                Dim fichierEnfant As Fichier = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFichier(child.ID, objSession)

                'seuls les documents 365 sont concernés. De plus, on ne touche pas aux fichiers versionnés
                If fichierEnfant.Microsoft365File AndAlso fichierEnfant.VersionCourrante.IdRawData = 0 Then
                    For Each id As String In listID
                        If fichierEnfant.Microsoft365ID = id Then
                            noLongerExists = False
                            Exit For
                        End If
                    Next
                Else
                    noLongerExists = False
                End If


                If noLongerExists Then
                    'nouvelle session db requise parce qu'une commande s'est executée avant
                    Try
                        ' objSession is ByRef, so the caller's variable now points at this new
                        ' session, and the caller later disposes the last session opened here.
                        If Not objSession Is Nothing Then objSession.Dispose()
                        objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession()
                        ' Only file deletion runs inside a transaction. Folder and email deletions
                        ' below do not, and every failure is swallowed, leaving the child in
                        ' place.
                        objSession.BeginTransaction()
                        Dim commandeSupprimerDocument As New SupprimerDocumentCommand(child.ID, objSession)
                        commandeSupprimerDocument.Executer()
                        objSession.CommitTransaction()
                    Catch ex As Exception

                    End Try
                End If

            ElseIf child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Dossier365 Then

                Dim dossierEnfant As Dossier = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetDossier(child.ID, objSession)

                ' Folders without a Microsoft 365 ID, or whose retention calendar is not ACTIF,
                ' are never removed here.
                If Not dossierEnfant.IdDossier Is Nothing Then

                    If dossierEnfant.CalendrierConservation.Etat = GALMEZA.Weldarex.AlroTo.Commun.EtatsCalendrier.ACTIF Then

                        For Each id As String In listID
                            If dossierEnfant.IdDossier = id Then
                                noLongerExists = False
                                Exit For
                            End If
                        Next

                        If noLongerExists Then
                            'nouvelle session db requise parce qu'une commande s'est executée avant
                            Try
                                If Not objSession Is Nothing Then objSession.Dispose()
                                objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession()
                                dossierEnfant.Delete(objSession)
                            Catch ex As Exception

                            End Try
                        End If

                    End If

                End If

            ElseIf child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Email Then

                Dim mail As GALMEZA.Weldarex.AlroTo.GED.Email = GALMEZA.Weldarex.AlroTo.GED.Email.GetEmail(child.ID, objSession)

                'seuls les emails 365 sont concernés. 
                If mail.Microsoft365File Then
                    For Each id As String In listID
                        If mail.Microsoft365ID = id Then
                            noLongerExists = False
                            Exit For
                        End If
                    Next
                Else
                    noLongerExists = False
                End If


                If noLongerExists Then
                    'nouvelle session db requise parce qu'une commande s'est executée avant
                    Try
                        If Not objSession Is Nothing Then objSession.Dispose()
                        objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession()
                        mail.Delete(objSession)
                    Catch ex As Exception

                    End Try
                End If

            End If

        Next

    End Sub


    ''' <summary>
    ''' Determine si un objet existe déjà dans le dossier courant; ne s'applique qu'aux objets de type fichier et dossier 365
    ''' </summary>    
    ''' <returns></returns>
    Private Function ObjectExistsInFolder(itemId As String, childList As ParentListe, ByRef objSession As DALSession, ByRef objFichierExistant As Fichier, ByRef objEmailExistant As Email) As Boolean
        Dim found As Boolean = False

        ' A Nothing child list always gives False. This is the case for folders created during
        ' this sync.
        If Not childList Is Nothing Then

            ' Each child is loaded from the database on every call, so checking n items against m
            ' children costs n times m loads.
            For Each child As GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme In childList
                If child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Fichier Then

                    Dim objFichier As Fichier = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFichier(child.ID, objSession)
                    If objFichier.Microsoft365File AndAlso objFichier.Microsoft365ID = itemId Then
                        objFichierExistant = objFichier
                        found = True
                        Exit For
                    End If
                ElseIf child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Dossier365 Then
                    ' Matching a folder sets neither ByRef output.
                    Dim sydDossier As Dossier = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetDossier(child.ID, objSession)
                    If sydDossier.TypeDossier = DossierVirtuelTypes.bl.Bleu AndAlso itemId = sydDossier.IdDossier Then
                        found = True
                        Exit For
                    End If
                ElseIf child.Type = GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Email Then
                    Dim objEmail As Email = Email.GetEmail(child.ID, objSession)
                    If objEmail.Microsoft365File AndAlso objEmail.Microsoft365ID = itemId Then
                        objEmailExistant = objEmail
                        found = True
                        Exit For
                    End If

                End If
            Next

        End If

        Return found
    End Function

    ''' <summary>
    ''' Exactly one object is filled, the file first when both are given. Both Graph dates must be
    ''' present, since Value on an empty nullable throws.
    ''' </summary>
    Private Sub TransmettreInfosFichier365(ByRef objFichier As Fichier, objSession As DALSession, item As Microsoft.Graph.Models.DriveItem, folder As GALMEZA.Weldarex.AlroTo.GED.Dossier, ByRef objEmail As Email)
        'Metadonnées automatiques
        If Not objFichier Is Nothing Then
            With objFichier
                .Microsoft365ID = item.Id
                .Titre = item.Name
                .NavigateUrl = item.WebUrl
                .IdConvention = folder.IdConvention
                .IdUniteAdministrative = folder.IdUniteAdministrative
                .Microsoft365File = True
                ' LocalDateTime converts to the server's time zone, the same zone later compared
                ' with ModifieLe.
                .ModifiedDateMicrosoft365 = item.LastModifiedDateTime.Value.LocalDateTime
                .CreatedDateMicrosoft365 = item.CreatedDateTime.Value.LocalDateTime
                .DateDuDocument = item.LastModifiedDateTime.Value.LocalDateTime()
                .CalendrierConservation = folder.CalendrierConservation
            End With

        ElseIf Not objEmail Is Nothing Then
            With objEmail
                .Microsoft365ID = item.Id
                .Titre = item.Name
                .NavigateUrl = item.WebUrl
                .IdConvention = folder.IdConvention
                .IdUniteAdministrative = folder.IdUniteAdministrative
                .Microsoft365File = True
                .ModifiedDateMicrosoft365 = item.LastModifiedDateTime.Value.LocalDateTime
                .CreatedDateMicrosoft365 = item.CreatedDateTime.Value.LocalDateTime
                .DateDuDocument = item.LastModifiedDateTime.Value.LocalDateTime()
                .CalendrierConservation = folder.CalendrierConservation

            End With
        End If


    End Sub

    Private Sub TransmettreInfosDossier365(ByRef dos As Dossier, item As Microsoft.Graph.Models.DriveItem, folder As GALMEZA.Weldarex.AlroTo.GED.Dossier, ByRef objSession As DALSession)
        'Metadonnées automatiques
        With dos
            .Titre = item.Name
            .IdDossier = item.Id
            .IdDrive = folder.IdDrive
            ' ObjectExistsInFolder only recognises a Dossier365 child when TypeDossier is Bleu and
            ' IdDossier matches. A different type here would make the folder look new on every
            ' sync.
            .TypeDossier = DossierVirtuelTypes.bl.Bleu
            .IsOneDriveFolder = folder.IsOneDriveFolder
            .IdUniteAdministrative = folder.IdUniteAdministrative
            .DateOuverture = folder.DateOuverture
            .Datefermeture = folder.Datefermeture
            .AnneeFinanciere = folder.AnneeFinanciere
            ' The parent's retention calendar must already be set on dos before this runs.
            .IDParent = folder.ID
            .IdConvention = folder.IdConvention
            .IdUniteAdministrative = folder.IdUniteAdministrative
            .IsDriveItem = True
            .ModifiedDateMicrosoft365 = item.LastModifiedDateTime.Value.LocalDateTime
            .CreatedDateMicrosoft365 = item.CreatedDateTime.Value.LocalDateTime
        End With
    End Sub

    Private Function GetNbrActiveMetadataOfficeParameters(objSession As DALSession) As Integer
        Dim parametresOfficeDAL As IParametresOfficeDal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "OfficeParameters"), IParametresOfficeDal)
        Return parametresOfficeDAL.GetNbrActiveMetadataOfficeParameters
    End Function

    ''' <summary>
    ''' This count gates EXIF extraction in SyncWithDriveItemChilds; no EXIF work happens when it is
    ''' zero.
    ''' </summary>
    Private Shared Function GetNbrActiveMetadataExifParameters(ByVal objsession As DALSession) As Integer
        Dim objDal As IParametresExifDAL = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objsession, "parametresexif"), IParametresExifDAL)
        Return objDal.GetNbrActiveMetadataExifParameters
    End Function


    Private Function GetNbrActiveMetadataPdfParameters(objSession As DALSession) As Integer
        Dim parametresPdfDAL As IParametresPdfDal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "PdfParameters"), IParametresPdfDal)
        Return parametresPdfDAL.GetNbrActiveMetadataPdfParameters
    End Function


    ''' <summary>
    ''' Création d'un fichier temporaire 
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    Private Function CreateTempFile(ByRef fileName As String) As IO.Stream
        ' The name is the temp folder plus a new GUID, with no extension. FileShare.None keeps
        ' others out while the stream is open, and the caller must delete the file.
        fileName = tempDirectory + Guid.NewGuid.ToString
        Return New IO.FileStream(fileName, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
    End Function


    ''' <summary>
    ''' Retourne une Liste d'instances MD office 365 récupérés par extraction office
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <param name="file"></param>
    ''' <returns></returns>
    Private Function GetOfficeMetadataInstances(objSession As DALSession, file As IO.Stream, fileName As String) As InstanceMetadonneeList
        Dim instanceMetadonnees As New InstanceMetadonneeList
        Try
            'Création de l'extracteur de prop office
            Dim extractor As IPGOfficePropertiesExtractor = (New PGOfficePropertiesExtractorFactory).CreateExtractor(fileName)

            'récupération de la liste des propriétés office actives et correspondante
            Dim activeOfficeParameters As New List(Of OfficePropertiesParameter)
            Dim parametresOfficeDAL As IParametresOfficeDal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "OfficeParameters"), IParametresOfficeDal)

            activeOfficeParameters = parametresOfficeDAL.FetchAllActiveMetadataOfficeParameters
            Dim fileOfficeProperties As List(Of OfficeProperty) = extractor.ExtractAllProperties(file)

            'création des instances de metadonnees
            For Each fileOfficeProperty As OfficeProperty In fileOfficeProperties
                ' Blank property values produce no instance.
                If Not String.IsNullOrEmpty(fileOfficeProperty.Value.Trim) Then
                    For Each activeOfficeParameter As OfficePropertiesParameter In activeOfficeParameters
                        ' Names match ignoring case, and the first matching active parameter wins.
                        If activeOfficeParameter.Name.Equals(fileOfficeProperty.Name, StringComparison.InvariantCultureIgnoreCase) Then
                            Dim metadataModal As ModeleMetadonnee = GetMetadataOfficeModal(objSession, activeOfficeParameter)
                            ' When the model was missing and recreated, the parameter is pointed
                            ' at the new model and saved, so the next extraction finds it.
                            If Not activeOfficeParameter.Id_Modal = metadataModal.Id Then
                                activeOfficeParameter.Id_Modal = metadataModal.Id
                                parametresOfficeDAL.Save(activeOfficeParameter)
                            End If
                            Dim metadataInstance As InstanceMetadonnee = metadataModal.CreerMetadataInstance
                            metadataInstance.Valeur = fileOfficeProperty.Value
                            instanceMetadonnees.Add(metadataInstance)
                            Exit For
                        End If
                    Next
                End If
            Next

            Return instanceMetadonnees
        Catch ex As InvalidCastException
            Return New InstanceMetadonneeList
        End Try
    End Function


    Private Function GetMetadataOfficeModal(objSession As DALSession, activeParameter As OfficePropertiesParameter) As ModeleMetadonnee

        Dim metadataModal As ModeleMetadonnee

        Try
            metadataModal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"), IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.Id_Modal)
        Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
            metadataModal = New ModeleMetadonnee
            metadataModal.Id = 0
            ' A missing model is created under a cleaned display name, for example "Last Saved By
            ' (User)" becomes "OFFICE_Last_Saved_By_User". It is text, unique, optional, with
            ' Taille 0.
            metadataModal.Nom = "OFFICE_" & AvailableOfficeProperty.GetAvailableOfficeProperty(activeParameter.Name).DisplayName.Replace(" ", "_").Replace("'", "").Replace("(", "").Replace(")", "")
            metadataModal.ApplyToFile = True
            metadataModal.Type = MetadataTypes.Texte
            metadataModal.Unique = True
            metadataModal.Obligatoire = "0"
            metadataModal.Taille = 0

            metadataModal.Save(objSession)
        End Try

        Return metadataModal
    End Function


    Private Function GetExifMetadataInstances(objSession As DALSession, file As IO.Stream) As List(Of InstanceMetadonnee)

        Dim listInstancesMd As New List(Of InstanceMetadonnee)

        Dim activeExifParameters As New List(Of ExifMetadataParameter)

        'Récupérer la liste des tags Exif actives (dans la table ParametresExif) et leurs correspondances dans la table Modèles Metadonnées 
        activeExifParameters = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "parametresexif"), IParametresExifDAL).FetchAllActiveMetadataExifParameters()

        'Récupérer la liste des Tags Exif du fichiers
        Dim fileExifTags As List(Of GALMEZA.ExifExtractor.ExifTag) = GALMEZA.ExifExtractor.ExifTagExtractor.GetPictureTags(file)

        'Boucler sur les tags Exifs extraits de la photo
        For Each fileExifTag As ExifTag In fileExifTags
            'Vérifier si le tag contient une valeur (bien que déjà vérifiée depuis la dll exif extractor...)
            If Not String.IsNullOrEmpty(fileExifTag.Value.Trim) Then
                'Boucler sur les paramètres Exifs actifs dans notre système
                For Each activeExifParameter As ExifMetadataParameter In activeExifParameters
                    ' EXIF tags match parameters by ID, not by name.
                    If activeExifParameter.IdExif = fileExifTag.Id Then
                        'vérifier si le modèle de metadonnée métier SyG associé au paramètre exif actif correspond au modèle de metadonnée enregistré; sinon màj de la table des paramètres Exif
                        Dim metadataModal As ModeleMetadonnee = GetMetadataExifModal(objSession, activeExifParameter)
                        If Not activeExifParameter.IdModal = metadataModal.Id Then
                            activeExifParameter.IdModal = metadataModal.Id
                            activeExifParameter.Save(objSession)
                        End If
                        'Créer l'instance de MD SyG et y ajouter la valeur trouvée dans le fichier item
                        Dim metadataInstance As InstanceMetadonnee = metadataModal.CreerMetadataInstance
                        metadataInstance.Valeur = fileExifTag.Value
                        listInstancesMd.Add(metadataInstance)
                        Exit For
                    End If
                Next
            End If
        Next
        Return listInstancesMd
    End Function


    Private Function GetMetadataExifModal(objSession As DALSession, activeParameter As ExifMetadataParameter) As ModeleMetadonnee

        Dim metadataModal As ModeleMetadonnee

        Try
            metadataModal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"), IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.IdModal)
        Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
            metadataModal = New ModeleMetadonnee
            metadataModal.Id = 0
            ' For example "Exposure Time (s)" becomes "PHOTO_Exposure_Time_s".
            metadataModal.Nom = "PHOTO_" & activeParameter.Name.Replace(" ", "_").Replace("'", "").Replace("(", "").Replace(")", "")
            metadataModal.ApplyToFile = True
            metadataModal.Type = MetadataTypes.Texte
            metadataModal.Unique = True
            metadataModal.Obligatoire = "0"
            metadataModal.Taille = 0

            metadataModal.Save(objSession)
        End Try

        Return metadataModal
    End Function


    Private Function GetPdfMetadataInstances(objSession As DALSession, file As IO.Stream, fileName As String) As InstanceMetadonneeList
        Dim instanceMetadonnees As New InstanceMetadonneeList
        Try
            'récupération de la liste des propriétés pdfs actives et correspondantes
            Dim activePdfParameters As New List(Of PdfPropertiesParameter)
            Dim parametresPdfDAL As IParametresPdfDal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "PdfParameters"), IParametresPdfDal)

            activePdfParameters = parametresPdfDAL.FetchAllActiveMetadataPdfParameters
            Dim filePdfProperties As List(Of PdfProperty) = GetPdfMetadaInstancesWithAspose(file)

            'création des instances de metadonnees
            For Each filePdfProperty As PdfProperty In filePdfProperties
                For Each activePdfParameter As PdfPropertiesParameter In activePdfParameters
                    ' PDF parameter names must equal the Name values set by
                    ' GetPdfMetadaInstancesWithAspose, ignoring case.
                    If activePdfParameter.Name.Equals(filePdfProperty.Name, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim metadataModal As ModeleMetadonnee = GetPdfMetadataModal(objSession, activePdfParameter)
                        If Not activePdfParameter.Id_Modal = metadataModal.Id Then
                            activePdfParameter.Id_Modal = metadataModal.Id
                            parametresPdfDAL.Save(activePdfParameter)
                        End If
                        Dim metadataInstance As InstanceMetadonnee = metadataModal.CreerMetadataInstance
                        metadataInstance.Valeur = filePdfProperty.Value
                        instanceMetadonnees.Add(metadataInstance)
                        Exit For
                    End If
                Next
            Next

            Return instanceMetadonnees
        Catch ex As Exception
            Commun.LoggingManager.GetLogger().Error("Erreur à la lecture des métadonnées PDF du fichier " & fileName, ex)
            Return New InstanceMetadonneeList
        End Try
    End Function

    Private Function GetPdfMetadaInstancesWithAspose(streamFichier As IO.Stream) As List(Of PdfProperty)
        Dim pdfProperties As New List(Of PdfProperty)
        If Not streamFichier Is Nothing Then
            Dim pdfToCheck As New Aspose.Pdf.Document(streamFichier)
            ' The PDF stream is also the input stream of the add command. Rewinding after Aspose
            ' loads it lets the command read the file from the start.
            streamFichier.Position = 0
            Dim documentInfo As Aspose.Pdf.DocumentInfo = New Aspose.Pdf.DocumentInfo(pdfToCheck)

            Dim pdfProp As PdfProperty
            If Not String.IsNullOrEmpty(documentInfo.Title) Then
                pdfProp = New PdfProperty
                ' These literal names, including "ModificationDate" for ModDate, are what PDF
                ' parameters are matched against.
                pdfProp.Name = "Title"
                pdfProp.Value = documentInfo.Title
                pdfProperties.Add(pdfProp)
            End If
            If Not String.IsNullOrEmpty(documentInfo.Author) Then
                pdfProp = New PdfProperty
                pdfProp.Name = "Author"
                pdfProp.Value = documentInfo.Author
                pdfProperties.Add(pdfProp)
            End If
            If Not String.IsNullOrEmpty(documentInfo.Subject) Then
                pdfProp = New PdfProperty
                pdfProp.Name = "Subject"
                pdfProp.Value = documentInfo.Subject
                pdfProperties.Add(pdfProp)
            End If

            If Not String.IsNullOrEmpty(documentInfo.Keywords) Then
                pdfProp = New PdfProperty
                pdfProp.Name = "Keywords"
                pdfProp.Value = documentInfo.Keywords
                pdfProperties.Add(pdfProp)
            End If
            If Not String.IsNullOrEmpty(documentInfo.CreationDate) Then
                pdfProp = New PdfProperty
                pdfProp.Name = "CreationDate"
                pdfProp.Value = documentInfo.CreationDate.ToString
                pdfProperties.Add(pdfProp)
            End If
            If Not String.IsNullOrEmpty(documentInfo.ModDate) Then
                pdfProp = New PdfProperty
                pdfProp.Name = "ModificationDate"
                pdfProp.Value = documentInfo.ModDate.ToString
                pdfProperties.Add(pdfProp)
            End If
        End If

        Return pdfProperties
    End Function

    Private Function GetPdfMetadataModal(objSession As DALSession, activeParameter As PdfPropertiesParameter) As ModeleMetadonnee

        Dim metadataModal As ModeleMetadonnee

        Try
            metadataModal = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"), IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.Id_Modal)
        Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
            metadataModal = New ModeleMetadonnee
            metadataModal.Id = 0
            ' Unlike the Office and EXIF models, ApplyToFile is not set here. Every other ApplyTo
            ' flag is set to False explicitly.
            metadataModal.Nom = "PDF_" & AvailablePdfProperty.GetAvailableOfficeProperty(activeParameter.Name)
            metadataModal.ApplyToContSummary = False
            metadataModal.ApplyToEmail = False
            metadataModal.ApplyToFolder = False
            metadataModal.ApplyToImdFolder = False
            metadataModal.ApplyToPhysDoc = False
            metadataModal.ApplyToPhysDoss = False
            metadataModal.ApplyToTask = False
            metadataModal.ApplyToUrl = False
            metadataModal.Type = MetadataTypes.Texte
            metadataModal.Unique = True
            metadataModal.Obligatoire = "0"
            metadataModal.Taille = 0

            metadataModal.Save(objSession)
        End Try

        Return metadataModal
    End Function

    ''' <summary>
    ''' Names match case-sensitively, and every old instance with that name takes the new value.
    ''' Unmatched new instances are appended. For example, old {Author=A} and new {Author=B,
    ''' Title=T} gives {Author=B, Title=T}. oldList itself is changed.
    ''' </summary>
    Private Function MergeAndUpdateMetadataList(oldList As InstanceMetadonneeList, newList As InstanceMetadonneeList) As InstanceMetadonneeList
        For Each newInstance As InstanceMetadonnee In newList
            Dim isAnError As Boolean = True
            For Each oldInstance As InstanceMetadonnee In oldList
                If String.Equals(newInstance.Nom, oldInstance.Nom) Then
                    oldInstance.Valeur = newInstance.Valeur
                    isAnError = False
                End If
            Next
            If isAnError Then oldList.Add(newInstance)
        Next
        Return oldList
    End Function

    ''' <summary>
    ''' Permet de synchroniser les dossiers et fichiers 365 ; utilisé pour la synchronisation sur demande (lors des rechvercehs avancées).
    ''' </summary>
    ''' <param name="childList">la liste des objets GED enfant du dossier</param>
    ''' <param name="folder">le dossier parent</param>
    ''' <param name="deleteAtSource">Optionnel; indique si on doit supprimer la source</param>    
    ''' <remarks></remarks>
    Public Async Function GetAndSyncFolderDataFromGraphSource(childList As ParentListe, folder As GALMEZA.Weldarex.AlroTo.GED.Dossier, Optional deleteAtSource As Boolean = False) As Task(Of List(Of GALMEZA.Weldarex.AlroTo.GED.GEDObjet))

        ' Stays Nothing when the folder has no Microsoft 365 ID or any exception occurs, so
        ' callers get Nothing rather than an empty list.
        Dim listeDessyg_365 As List(Of GALMEZA.Weldarex.AlroTo.GED.GEDObjet) = Nothing

        Dim driveDosParent365 As String = folder.IdDrive
        Dim idDosParent365 As String = folder.IdDossier
        ' IsDriveItem is passed as GetDriveItemChilds' first argument.
        Dim isODParent365 As Boolean = folder.IsDriveItem
        Dim parentID As String = folder.ID

        Try

            If Not String.IsNullOrEmpty(folder.IdDossier) Then
                ' The Graph client belongs to the folder's creator (CreerPar), so only what that
                ' user can reach in Microsoft 365 is synchronised.
                Dim graphClient As GraphAPIClient = Me.m_GraphDataManager.GetUserGraphClient(folder.CreerPar)
                Dim driveItemChilds As Microsoft.Graph.Models.DriveItemCollectionResponse = Await Me.m_GraphDataManager.GetDriveItemChilds(isODParent365, graphClient, driveDosParent365, idDosParent365, folder.IsOneDriveFolder)

                listeDessyg_365 = Await SyncWithDriveItemChilds(driveDosParent365, driveItemChilds, childList, folder, parentID, folder.CreerPar, deleteAtSource)

            End If

        Catch ex As Microsoft.Graph.ServiceException
            'Auquel cas le dossier ou le fichier a vraissemblablement été supprimé de GED hors GED; AlroTo l'a aussi supprimé de son côté s'il est suprpimable
            'si ce n'est pas le cas il sera forcee-syncer au clic utilisateur s'il veut 
            If ex.ResponseStatusCode = 404 Then
                'supprimer le dossier
                If Not folder.IdDossier Is Nothing Then
                    ' Only a 404 leads to deletion, and only for a folder with a Microsoft 365 ID
                    ' whose calendar is ACTIF. Other Graph errors leave AlroTo unchanged.
                    If folder.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then 'supprime les dossiers de 365 au return de 404 de 365
                        Dim objSession As DALSession = Nothing
                        Try
                            objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
                            folder.Delete(objSession)
                        Catch ex2 As Exception

                        Finally
                            If Not objSession Is Nothing Then objSession.Dispose()
                        End Try

                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        Return listeDessyg_365

    End Function


    ''' <summary>
    ''' Permet de déterminer si un dossier 365 existe dans AlroTo; opère une recherche récursive dans les sous-dossiers directs et indirects
    ''' </summary>
    ''' <param name="driveID">L'identifiant 365 du drive</param>    
    ''' <param name="folderId">L'identifiant 365 du dossier que l'on veut synchroniser</param>    
    Public Async Function FolderExistsInAlroTo(driveID As String, folderId As String, isOneDriveFolder As Boolean, isDriveItem As Boolean, username As String) As Task(Of Boolean)

        ' This checks the folder itself and then only its immediate child folders; deeper levels
        ' are not looked at.
        Dim graphClient As GraphAPIClient
        Dim objSession As DALSession = Nothing

        Dim folderExists As Boolean = False

        Try

            objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
            ' Nothing is passed for the ByRef folder, so the folder found is discarded.
            If Not FolderExistsInAnotherFolder(folderId, Nothing, objSession) Then

                graphClient = Me.m_GraphDataManager.GetUserGraphClient(username)

                Dim UserAmIdDriveItemChilds As Microsoft.Graph.Models.DriveItemCollectionResponse = Await Me.m_GraphDataManager.GetDriveItemChilds(isDriveItem, graphClient, driveID, folderId, isOneDriveFolder)

                For Each usrAmiId As Microsoft.Graph.Models.DriveItem In UserAmIdDriveItemChilds.Value

                    ' Each child is fetched again to read its Folder facet.
                    Dim item As Microsoft.Graph.Models.DriveItem = Await Me.m_GraphDataManager.GetDriveItem(graphClient, driveID, usrAmiId.Id, isOneDriveFolder)

                    If Not item.Folder Is Nothing Then

                        If FolderExistsInAnotherFolder(item.Id, Nothing, objSession) Then
                            folderExists = True
                            Exit For
                        End If
                    End If
                Next

            Else
                folderExists = True
            End If

        Catch ex As Exception
            ' Rethrown after the Finally disposes the session, so callers see Graph and database
            ' errors.
            Throw
        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try

        Return folderExists

    End Function


    ''' <summary>
    ''' Synchronise un dossier 365 (ajout sur sa creation dans 365 ou màj s'il exist déjà)
    ''' </summary>
    ''' <param name="driveid">l'identifiant du drive</param>
    ''' <param name="childList">la liste des objets GED enfant du dossier</param>
    ''' <param name="folder">le dossier parent</param> 
    ''' <param name="parentID">identifiant du dossier parent</param>
    ''' <param name="deleteAtSource">Optionnel; indique si on doit supprimer la source</param>
    ''' <remarks></remarks>
    Private Async Function SyncWithDriveItemChilds(driveid As String,
                                                   driveItemChilds As Microsoft.Graph.Models.DriveItemCollectionResponse,
                                                   childList As ParentListe,
                                                   folder As Dossier,
                                                   parentID As String,
                                                   createdByUsername As String,
                                                   deleteAtSource As Boolean) As Task(Of List(Of GALMEZA.Weldarex.AlroTo.GED.GEDObjet))

        Dim graphClient As GraphAPIClient = Me.m_GraphDataManager.GetUserGraphClient(folder.CreerPar)
        Dim objSession As DALSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
        Dim listID As New List(Of String)
        Dim childItemId As String = String.Empty
        Dim ListeGEDObjet As New List(Of GALMEZA.Weldarex.AlroTo.GED.GEDObjet)

        'SI LE DOSSIER EST EN TRAIN DE SE FAIRE TRAITER A L'IMMEDIAT -> on ne sync pas
        Dim dossier365 As TaskSyncDossier365 = TaskSyncDossier365.GetTask(objSession, folder.ID)
        If Not dossier365 Is Nothing Then
            objSession.Dispose()
            Return ListeGEDObjet
        Else
            Dim task365 As New TaskSyncDossier365(folder.ID)
            task365.ID = 0
            task365.Save(objSession)
        End If

        'Synchronisation des dossiers
        For Each item As Microsoft.Graph.Models.DriveItem In driveItemChilds.Value
            Dim itemProcessed As Boolean = False

            Try

                Dim driveItem As Microsoft.Graph.Models.DriveItem = Await Me.m_GraphDataManager.GetDriveItem(graphClient, driveid, item.Id, folder.IsOneDriveFolder)

                ' Only items whose GetDriveItem call succeeds are listed here. If that call fails
                ' for an item, DeleteObjectsNoLongerExists treats the AlroTo counterpart as gone.
                listID.Add(driveItem.Id)

                'Cas du dossier
                If Not driveItem.Folder Is Nothing Then

                    ' The order is: already in this folder, then restore from the bin, then move
                    ' from another AlroTo folder, then create. Changing it can create duplicates of
                    ' objects AlroTo already holds.
                    If Not Me.ObjectExistsInFolder(driveItem.Id, childList, objSession, Nothing, Nothing) Then

                        If Not Me.RestoreIfFolderExistsInAlroToBin(driveItem.Id, folder.ID, objSession, driveid, createdByUsername) Then

                            Dim dos As GALMEZA.Weldarex.AlroTo.GED.Dossier = Nothing
                            If Me.FolderExistsInAnotherFolder(driveItem.Id, dos, objSession) Then
                                ' A folder found elsewhere is moved only while its retention
                                ' calendar is ACTIF. Otherwise it stays where it is and nothing
                                ' is created.
                                If Not dos Is Nothing AndAlso dos.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then
                                    Dim commande As DéplacerDossierCommand = New DéplacerDossierCommand(dos.ID, folder.ID, createdByUsername, True, objSession)
                                    commande.AllowMoving365 = True
                                    commande.ParentMicrosoft365IDDrive = driveid
                                    commande.Executer()
                                End If

                            Else
                                'création du chemin vers la ressource aussi bien que l'on le peut
                                Dim sydFolder As New GALMEZA.Weldarex.AlroTo.GED.Dossier(GALMEZA.Weldarex.AlroTo.GED.GEDObjetTypes.Dossier365)

                                ' The parent's retention calendar and metadata are inherited by
                                ' the new folder.
                                sydFolder.CalendrierConservation = folder.CalendrierConservation 'il faut absolument mettre le cal de conserv avant de ré-affecter le drive pour que le dossier soit verrouillé en lecture seule
                                TransmettreInfosDossier365(sydFolder, driveItem, folder, objSession)

                                ' The new folder receives the parent folder's metadata list.
                                Dim commande As AjouterDossierCommand = New AjouterDossierCommand(sydFolder, createdByUsername, folder.GetMetadataInstanceList, Nothing, Nothing, objSession)
                                commande.Executer()

                                ListeGEDObjet.Add(sydFolder)

                                ' The recursion passes a Nothing child list, so
                                ' ObjectExistsInFolder finds nothing and
                                ' DeleteObjectsNoLongerExists is skipped inside the new folder.
                                ' Each level is awaited and takes its own in-progress record.
                                ListeGEDObjet.AddRange(Await GetAndSyncFolderDataFromGraphSource(Nothing, sydFolder, deleteAtSource).ConfigureAwait(False))
                            End If

                        End If

                    Else
                        'le dossier existe déjà, on vérifie si le metadonnées systèmes ont changés (datte de modif seulement)
                        Dim sydFolder As GALMEZA.Weldarex.AlroTo.GED.Dossier = GALMEZA.Weldarex.AlroTo.GED.Dossier.GetDossier365(driveItem.Id, objSession)

                        ' An existing folder is updated only when the Graph modified time differs
                        ' from ModifieLe and its retention calendar is ACTIF. Only the title and
                        ' the Microsoft 365 dates change.
                        If driveItem.LastModifiedDateTime.HasValue Then
                            If driveItem.LastModifiedDateTime.Value.LocalDateTime <> sydFolder.ModifieLe AndAlso sydFolder.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then

                                'ici on uniquement ce qui peut etre en metadonnee: la date  de modif  365 et son titre puisque le reste n'a pas le droit de changer
                                sydFolder.ModifiedDateMicrosoft365 = driveItem.LastModifiedDateTime.Value.LocalDateTime
                                sydFolder.CreatedDateMicrosoft365 = driveItem.CreatedDateTime.Value.LocalDateTime
                                sydFolder.Titre = driveItem.Name
                                Dim commande As GALMEZA.Weldarex.AlroTo.GED.Command.ModifierDossierCommand = New GALMEZA.Weldarex.AlroTo.GED.Command.ModifierDossierCommand(sydFolder, createdByUsername, sydFolder.GetMetadataInstanceList, Nothing, Nothing, objSession)
                                commande.Executer()
                                ListeGEDObjet.Add(sydFolder)
                            End If
                        End If
                    End If
                Else
                    'Cas du fichier
                    Dim sydFichier As Fichier = Nothing
                    Dim sydEmail As Email = Nothing
                    ' Emails are recognised only by a .msg extension, in any case.
                    Dim isEmail As Boolean = AlroToUtils.GetExtension(driveItem.Name).ToLower() = "msg"
                    ' If the match is an email, sydFichier stays Nothing. The update branch below
                    ' only uses sydFichier when isEmail is False.
                    If Not Me.ObjectExistsInFolder(driveItem.Id, childList, objSession, sydFichier, sydEmail) Then
                        'si fichier existe dans corbeille, le restaurer
                        If Not Me.RestoreIfFileExistsInAlroToBin(driveItem.Id, folder.ID, objSession, createdByUsername) Then

                            Dim sydFile As Fichier = Nothing
                            Dim sydMail As Email = Nothing
                            'L'element n'est pas dans le dossier en question mais existe dans un autre dossier de GED (il faut ajouter un bon de deplacement ici au lieu de le rajouter)
                            If Me.FileExistsInAnotherFolder(driveItem.Id, sydFile, objSession, isEmail, sydMail) Then
                                'on deplace le fichier

                                If Not sydFile Is Nothing Then

                                    ' Files and emails found elsewhere are moved only when their
                                    ' retention calendar is ACTIF.
                                    If sydFile.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then
                                        sydFile.Deplacer(folder.ID, createdByUsername, True, objSession)
                                        ListeGEDObjet.Add(sydFile)
                                    End If
                                End If

                                If Not sydMail Is Nothing Then
                                    If sydMail.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then
                                        sydMail.Deplacer(folder.ID, createdByUsername, True, objSession)
                                        ListeGEDObjet.Add(sydMail)
                                    End If
                                End If

                            Else
                                Dim driveFolderIDDrive365 = driveItem.ListItem.Fields.AdditionalData

                                Dim myStream As IO.Stream = Nothing

                                ' Items with an extension that fails IsValidExtension are skipped,
                                ' but their IDs are already listed, so they are not treated as
                                ' deleted.
                                If GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.IsValidExtension(driveItem.Name) Then

                                    Dim instanceMetadonnCreerauto As New InstanceMetadonneeList

                                    Dim streamTask As Task(Of IO.Stream) = System.Threading.Tasks.Task.Run(Async Function() Await Synchroniser365.GetStream365Async(Me.m_GraphDataManager, graphClient, driveid, driveItem.Id, folder.IsOneDriveFolder).ConfigureAwait(False))

                                    ' This blocks the calling async method until the whole file is
                                    ' downloaded. The same stream goes to the add command, the
                                    ' email builder and the PDF reader.
                                    myStream = streamTask.Result

                                    If isEmail Then
                                        Dim newEmail As Email = New Email
                                        Dim dummy As Fichier = Nothing
                                        ' With a Nothing file, TransmettreInfosFichier365 fills
                                        ' the email instead.
                                        TransmettreInfosFichier365(dummy, objSession, driveItem, folder, newEmail) '(email est une sous-classe de fichier)

                                        ' CreateInstanceEmail opens its own session and does not
                                        ' use objSession.
                                        CreateInstanceEmail(myStream, folder, newEmail)

                                        ListeGEDObjet.Add(newEmail)
                                    Else

                                        sydFile = New Fichier
                                        Dim dummyEmail As Email = Nothing
                                        TransmettreInfosFichier365(sydFile, objSession, driveItem, folder, dummyEmail)

                                        ' With deleteAtSource the drive item is removed at the end
                                        ' of this loop pass, so the copy is stored as an ordinary
                                        ' AlroTo file with no Microsoft 365 link or URL.
                                        If deleteAtSource Then
                                            sydFile.Microsoft365File = False
                                            sydFile.NavigateUrl = String.Empty
                                        End If

                                        '1)	Création du fichier
                                        'temp file handling code
                                        Dim templist As New List(Of String)
                                        Dim tempFileStream0 As IO.Stream = Nothing
                                        Dim tempFileStream1 As IO.Stream = Nothing
                                        Dim tempFileName As String = Nothing
                                        Dim commande As GALMEZA.Weldarex.AlroTo.GED.Command.AjouterDocumentCommand = New GALMEZA.Weldarex.AlroTo.GED.Command.AjouterDocumentCommand(sydFile, driveItem.Name, parentID, createdByUsername, objSession, GALMEZA.Weldarex.AlroTo.Commun.MimeTypesUtil.GetContentType(driveItem.Name, False))
                                        commande.SetInputStream(myStream)
                                        Try

                                        'Metadonnées qui pourraient provenir d'office 
                                        If AlroToUtils.IsOfficeFile(driveItem.Name) AndAlso GetNbrActiveMetadataOfficeParameters(objSession) > 0 Then

                                            'Avec Office Extractor, pour eviter le passwd lock
                                            tempFileStream1 = CreateTempFile(tempFileName)
                                            templist.Add(tempFileName)
                                            AlroToUtils.CopyStream(streamTask.Result, tempFileStream1)
                                            streamTask.Result.Seek(0, IO.SeekOrigin.Begin)
                                            tempFileStream1.Seek(0, IO.SeekOrigin.Begin)

                                            Dim instanceMetadonnees As New InstanceMetadonneeList
                                            Try
                                                instanceMetadonnees = GetOfficeMetadataInstances(objSession, tempFileStream1, driveItem.Name)
                                            Catch ex As FileLockedByPassword
                                                ex.ToString()
                                            End Try


                                            'on fait une copie de l'instance de metadonnee
                                            For Each instanceMetadonnee As InstanceMetadonnee In instanceMetadonnees
                                                instanceMetadonnCreerauto.Add(instanceMetadonnee)
                                            Next

                                            ' Rewound after extraction; the temporary copy is not
                                            ' read again before disposal.
                                            tempFileStream1.Seek(0, IO.SeekOrigin.Begin)
                                            Dim fl As Integer = CType(tempFileStream1.Length, Integer)

                                            'Récupération des exif metadatas
                                        ElseIf GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.IsImageFile(driveItem.Name) AndAlso GetNbrActiveMetadataExifParameters(objSession) > 0 Then

                                            tempFileStream0 = CreateTempFile(tempFileName)
                                            templist.Add(tempFileName)
                                            AlroToUtils.CopyStream(streamTask.Result, tempFileStream0)
                                            streamTask.Result.Seek(0, IO.SeekOrigin.Begin)

                                            tempFileStream0.Seek(0, IO.SeekOrigin.Begin)
                                            'Utilisation de ExtractEXifTags en lui passant le stream du gedobject
                                            Dim exifMetadataInstances As List(Of InstanceMetadonnee) = GetExifMetadataInstances(objSession, tempFileStream0)
                                            For Each exifMetadataInstance As InstanceMetadonnee In exifMetadataInstances
                                                instanceMetadonnCreerauto.Add(exifMetadataInstance)
                                            Next

                                            tempFileStream0.Seek(0, IO.SeekOrigin.Begin)
                                            Dim fl As Integer = CType(tempFileStream0.Length, Integer)

                                            'Récupération des pdf metadatas
                                        ElseIf GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetExtension(driveItem.Name).ToLower = "pdf" AndAlso GetNbrActiveMetadataPdfParameters(objSession) > 0 Then

                                            Dim instanceMetadonnees As New InstanceMetadonneeList

                                            Try
                                                ' This is the same stream already handed to the add
                                                ' command. GetPdfMetadaInstancesWithAspose rewinds
                                                ' it after reading.
                                                instanceMetadonnees = GetPdfMetadataInstances(objSession, streamTask.Result, driveItem.Name)
                                            Catch ex As FileLockedByPassword
                                                ex.ToString()
                                            End Try


                                            For Each instanceMetadonnee As InstanceMetadonnee In instanceMetadonnees
                                                instanceMetadonnCreerauto.Add(instanceMetadonnee)
                                            Next
                                        End If

                                        ' All metadata extracted above is attached before
                                        ' Executer, so it is saved with the new document.
                                        commande.SetInstanceMetadata(instanceMetadonnCreerauto)

                                        commande.Executer()

                                        ListeGEDObjet.Add(sydFile)

                                        Finally
                                        ' Runs whether or not the steps above succeed, so the
                                        ' temporary file is not left in FichiersTemp.
                                        If Not tempFileStream1 Is Nothing Then tempFileStream1.Dispose()
                                        If Not tempFileStream0 Is Nothing Then tempFileStream0.Dispose()

                                        If IO.File.Exists(tempFileName) Then
                                            IO.File.Delete(tempFileName)
                                        End If
                                        End Try

                                    End If

                                End If

                            End If

                        End If

                    Else
                        'la ressource a été trouvée :
                        'dans le dossier ou dans une autre partie de GED. 
                        'Il faut créer une nouvelle version SI C'EST UN FICHIER
                        'comparer la date de modif avec le fichier AlroTo. En cas de différence, créer une nouvelle version du document et ajouter la metadonnée qu'il y a une nouvelle version

                        'Ici on ne traite que les fichiers: exception faite pour le curseur d'autoindexation
                        If Not isEmail Then

                            If Not driveItem.LastModifiedDateTime Is Nothing Then
                                ' The Graph time is converted to server local time before
                                ' comparing with ModifieLe. A file whose calendar is not ACTIF
                                ' is never versioned.
                                If driveItem.LastModifiedDateTime.Value.LocalDateTime <> sydFichier.ModifieLe AndAlso sydFichier.CalendrierConservation.Etat = EtatsCalendrier.ACTIF Then

                                    Dim oldMetadataList As InstanceMetadonneeList = Nothing

                                    sydFichier.ModifiedDateMicrosoft365 = driveItem.LastModifiedDateTime.Value.LocalDateTime
                                    sydFichier.Titre = driveItem.Name
                                    sydFichier.NavigateUrl = driveItem.WebUrl
                                    ' The URL on the current version is updated as well as on the
                                    ' file.
                                    sydFichier.VersionCourrante.UrlMicrosoft365 = driveItem.WebUrl


                                    ' When Graph reports an Image facet, the current version's
                                    ' content is overwritten and no new version is made.
                                    ' oldMetadataList then stays Nothing.
                                    If driveItem.Image Is Nothing Then
                                        CreerVersionFichier(sydFichier, graphClient, objSession, oldMetadataList)
                                    Else
                                        Dim dossierParent As Dossier = Dossier.GetDossier(sydFichier.IDParent, objSession)
                                        Dim fileStream As IO.Stream = System.Threading.Tasks.Task.Run(Async Function() Await Synchroniser365.GetStream365Async(Me.m_GraphDataManager, graphClient, dossierParent.IdDrive, sydFichier.Microsoft365ID, dossierParent.IsOneDriveFolder).ConfigureAwait(False)).Result
                                        sydFichier.VersionCourrante.Save(objSession, fileStream)

                                    End If

                                    'Do command
                                    Dim commande As Object = New GALMEZA.Weldarex.AlroTo.GED.Command.ModifierDocumentCommand(sydFichier, oldMetadataList, objSession)
                                    commande.Executer()

                                    ListeGEDObjet.Add(sydFichier)

                                End If
                            End If

                        End If

                    End If

                End If

                itemProcessed = True
            Catch ex As Exception


            End Try


            'DELETION OF OBJECTS BASED ON BOOLEAN DELETE365
            Try
                ' Runs only for items whose processing above completed. It
                ' has its own Try, and the Boolean result is not used.
                If deleteAtSource AndAlso itemProcessed Then
                    Dim bResult As Boolean = Await Me.m_GraphDataManager.DeleteDriveItem(graphClient, driveid, item.Id, folder.IsOneDriveFolder).ConfigureAwait(False)
                End If
            Catch ex As Exception

            End Try

        Next

        ' The in-progress record is removed before the deletion pass, so a new sync of this folder
        ' may start while deletions still run.
        Me.DeleteTaskIfExists(objSession, folder.ID)

        'Supprimer du dossier (métadonnées, versions, contenu, historique, etc.) les fichiers dont les id de documents n'existe plus sur Office365 (Nécessaire de créer un mode on off sur cet ajout)
        'on ne supprime pas lorsqu'on essaie de forcer la synchro
        If Not childList Is Nothing Then
            Me.DeleteObjectsNoLongerExists(listID, childList, objSession)
        End If

        ' This disposes whichever session objSession holds now, which may be one opened inside
        ' DeleteObjectsNoLongerExists.
        objSession.Dispose()

        Return ListeGEDObjet


    End Function


    Private Shared Async Function GetStream365Async(m_GraphDataManager As GraphDataManager, graphClient As GraphAPIClient, idDrive As String, idItem As String, isOneDriveFolder As Boolean) As Task(Of IO.Stream)
        Dim fileStream As IO.Stream
        Dim ms As IO.MemoryStream

        ' ServicePointManager.SecurityProtocol is process-wide. Unless it is SystemDefault, this
        ' forces TLS 1.2 for every connection in the application domain, not just Graph calls.
        If System.Net.ServicePointManager.SecurityProtocol <> System.Net.SecurityProtocolType.SystemDefault Then
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        End If

        fileStream = Await m_GraphDataManager.GetDriveItemStream(graphClient, idDrive, idItem, isOneDriveFolder)

        ' Callers rely on getting a seekable stream at position 0: they read Length and Seek. A
        ' non-seekable source is copied whole into memory, so large files are held in RAM.
        If fileStream.CanSeek Then
            fileStream.Position = 0
            Return fileStream
        Else
            ms = New IO.MemoryStream
            Await fileStream.CopyToAsync(ms)
            ms.Position = 0
            fileStream.Dispose()
            Return ms
        End If


    End Function


End Class
