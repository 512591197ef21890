Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command

Partial Public Class AlroToWebDALService


    ''' <summary>
    ''' Vérifier si un dossier est vérouillé et pret à être modifié ou non
    ''' </summary>
    ''' <param name="idFichier">ID du fichier qu'on veut savoir si il est vérouillé ou non</param>
    ''' <param name="userID">User du service ou de l'utilisation</param>
    ''' <returns>1 si le fichier est vérouillé sinon -1 (pas vérouillé)</returns>
    ''' <history>
    ''' 26/01/2010	Created JUSTE POUR LE IsFileLocked PAS POUR LE LOCK PRECEDENT
    ''' </history>
    Public Function IsFileLocked2(ByVal idFichier As Long, ByVal userID As String) As Integer
        ' Returns -4 when no file has this ID, 1 when its EstVerrouille flag is set and -1
        ' otherwise. There is no Catch here, so an exception from opening the session or loading
        ' the file reaches the caller instead of becoming a code.
        m_logger.Debug("Début de la fonction IsFileLocked (AlroToWebDALService)")
        Dim returnCode As Integer
        Using session As DALSession = GEDEntite.DALFactory.OpenSession
            'Get file by Idfichier renvoi false même si c'est false
            Dim fichierVerif As GED.Fichier = GED.Fichier.GetFichier(idFichier, session)
            ' A missing file gives -4, the same code ChangeLockFile uses for the same case.
            If IsNothing(fichierVerif) Then
                returnCode = -4
            ElseIf fichierVerif.EstVerrouille Then
                returnCode = 1
            Else
                returnCode = -1
            End If
        End Using

        Return returnCode
    End Function

    ''' <summary>
    ''' Changes the lock on a file and returns the first failure found, in this order: -4 when the
    ''' file does not exist, -7 for its convention, -6 for the user name and -5 for the principal.
    ''' It returns 1 once the lock call returns. There is no Catch in this method, so an exception
    ''' raised by Deverrouiller or Verrouiller reaches the caller.
    ''' </summary>
    Public Function ChangeLockFile(ByVal idFichier As Long, ByVal userID As String, ByVal fileLocked As Boolean) As Integer
        Dim GedConvention As GED.Convention = Nothing
        m_logger.Debug("Début de la fonction LockFile (AlroToWebDALService)")
        Dim returnCode As Integer
        Using session As DALSession = GEDEntite.DALFactory.OpenSession

            Dim GedFichier As GED.Fichier
            GedFichier = GED.Fichier.GetFichier(idFichier, session)

            If Not IsNothing(GedFichier) Then
                ' Any exception thrown by GetConvention is swallowed, so a lookup that throws and
                ' one that returns Nothing both end as -7.
                Try
                    GedConvention = GED.Convention.GetConvention(GedFichier.IdConvention, session)
                Catch ex As Exception

                End Try
                If IsNothing(GedConvention) Then
                    returnCode = -7
                    ' Leaving the Using block through GoTo still disposes the session before
                    ' theEnd returns the code.
                    GoTo theEnd
                End If
                'Si la convention est vide on retro une erreur
                'Vérification de l'utilisateur
                Dim UserNameAlroto As String
                ' An empty or Nothing name means the service user could not be resolved, and the
                ' method stops with -6 before any lock state is touched.
                UserNameAlroto = GetAlrotoUserName(userID, False, session)
                If String.IsNullOrEmpty(UserNameAlroto) Then
                    returnCode = -6
                    GoTo theEnd
                End If

                Dim alrotoPrincipal As GED.AlrotoPrincipal
                ' The principal is resolved against this file's own convention, so a user who is
                ' not in that convention gives Nothing and -5.
                alrotoPrincipal = GetAlrotoPrincipal(UserNameAlroto, GedConvention, session)
                'Si l'utilisateur n'a pas d'autorisation dans la convention ou que l'utilisateur existe pas dans la convention.
                If IsNothing(alrotoPrincipal) Then
                    returnCode = -5
                    GoTo theEnd
                End If

                ' fileLocked is the state the caller believes the file is in: True leads to
                ' unlocking, with the principal's administrator flag passed along, and False leads
                ' to locking under the principal's identity name.
                If fileLocked Then
                    'Déverouillage
                    GedFichier.Deverrouiller(alrotoPrincipal.Identity.Name, alrotoPrincipal.IsAdministrator)
                Else
                    'Verouillage
                    GedFichier.Verrouiller(alrotoPrincipal.Identity.Name)
                End If

                ' No Save or commit call appears in this method after the lock call; 1 only means
                ' Deverrouiller or Verrouiller returned without throwing.
                returnCode = 1 'All is good!
            Else
                returnCode = -4
            End If
        End Using

theEnd:

        Return returnCode

    End Function
    ''' <summary>
    ''' Formatter le nom pour éviter que ça crash
    ''' </summary>
    ''' <history>
    ''' 06/12/2013	Created
    ''' </history>
    Public Shared Function FormatValidFileNameFromString(ByVal stringName As String) As String
        ' Every character the platform rejects in a file name is removed outright, not replaced;
        ' for example, on Windows "Plan:A?B" becomes "PlanAB". A Nothing input throws on the first
        ' Replace.
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        For Each c As Char In invalid
            stringName = stringName.Replace(c.ToString(), "")
        Next

        ' Filter &#160;
        ' as Espace insecable
        stringName = stringName.Replace("&#160;", " ")

        ' The cut keeps the first 255 characters of the cleaned text. GetFileBytes appends the
        ' extension after calling this method, so its final name can be longer than 255
        ' characters.
        If stringName.Length > 255 Then stringName = stringName.Substring(0, 255)

        Return stringName
    End Function

    'AFIN DE POUVOIR TELECHARGER DES DOCUMENTS UNIQUES DU DOSSIER DEPUIS LE LIEN GED, SANS TELECHARGER LE DOSSIER
    Public Function GetFileBytes(ByVal userID As String, ByVal conventionID As Long, ByVal getThumbnails As Boolean, ByVal fileID As Long, ByRef filename As String, ByRef fileByte As Byte(), ByVal OpenEdit As Boolean) As Integer
        ' The status and the payload are reported separately. fun_return gives -7 for the
        ' convention, -6 for the user and -1 for an unexpected exception. A permission refusal or
        ' any failure while reading keeps 1, sets filename to "-1" and leaves fileByte as Nothing,
        ' so callers must check both.
        Dim fun_return As Integer = 1
        Dim convention As GED.Convention = Nothing

        Dim fich As GED.Fichier
        Dim fichData As GED.DataFichier

        ' The ByRef outputs are reset first, so no value passed in by the caller comes back on any
        ' failure path.
        filename = String.Empty
        fileByte = Nothing

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session
            ' BEGIN SECTION
            Try

                ' 20190130
                ' AJOUT D'UN CONTROLE POUR CAPTURER UN ERREUR
                ' DE POINTEUR NULL SUR L'OBJET DE TYPE CONVENTION
                Try
                    ' A convention that throws or comes back as Nothing both give -7; every later
                    ' step runs only while fun_return is still 1.
                    convention = GED.Convention.GetConvention(conventionID, session)
                Catch ex As Exception
                End Try
                If IsNothing(convention) Then
                    fun_return = -7
                End If

                Dim UserNameAlroto As String = String.Empty
                'Pris en charge du Name de la convention pour vérifier l'USERTEST à la place du USERID
                If fun_return = 1 Then
                    'Verification de l'utilisateur
                    UserNameAlroto = GetAlrotoUserName(userID, False, session)
                    If String.IsNullOrEmpty(UserNameAlroto) Then
                        fun_return = -6
                    End If
                End If

                'Vérification que l'utilisateur à le droit de l'accédé
                If fun_return = 1 Then
                    Dim principal As GED.AlrotoPrincipal
                    ' If principal is Nothing, the HasPermissions call below throws and the inner
                    ' Catch swallows it. The result is then the "-1" filename, not a negative
                    ' return code.
                    principal = GetAlrotoPrincipal(UserNameAlroto, convention, session)
                    'effacement de l'ancienne fonction de vérification.
                    Dim resultStream As IO.Stream = Nothing
                    'fichiter
                    fich = Nothing
                    ' This inner Try swallows every exception from loading the file, checking
                    ' permission, building the name and reading the bytes. Its only visible effect
                    ' is that fileByte stays Nothing.
                    Try
                        fich = GED.Fichier.GetFichier(fileID, session)
                        ' Read permission (LECTURE) is checked against the file itself. When it is
                        ' refused, nothing below runs and fileByte stays Nothing.
                        If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, fich, True) Then
                            ' On a le droit de télécharger. 
                            ' Par ailleurs : gérons le document Versionné (le Renvoi doit lui-aussi : 
                            ' Logiquement : simple car l'utilisateur peut éditer les historique - je suis 'content de moi .
                            Dim currentVersion As GED.VersionFichier
                            currentVersion = fich.VersionCourrante
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            'Indexation de la résolution dans le nom de fichier
                            'On cherche la résolution associée au fichier
                            Dim ResolutionNumber As String = String.Empty
                            Dim sessionFacade As New GED.Facades.Council.CouncilSessionItemFacade
                            ' The file ID is looked up as a council session item. When one is
                            ' found, its resolution number is put in front of the download name.
                            Dim sessionItem As GED.Council.CouncilSession_Item = sessionFacade.GetByObjectId(New GED.Council.CouncilSession(), fileID, False, session)
                            If Not IsNothing(sessionItem) Then
                                ResolutionNumber = sessionItem.ResolutionNumber
                            End If

                            ' Worked example: Titre "Budget v1.2", resolution "R12" and NomFichier
                            ' "x.pdf" give "R12 - Budget v1.2". GetFileNameWithoutExtension then
                            ' drops ".2", sanitising keeps "R12 - Budget v1", and ".pdf" is
                            ' appended. A dot in the title is treated as an extension, and a path
                            ' separator keeps only the text after it.
                            filename = fich.Titre
                            Try
                                'Pour avoir la reconnaisance que le nom du fichier commence par le numéro de la resson
                                'On veut garder la place de la convention avant le titre
                                If Not String.IsNullOrEmpty(ResolutionNumber) Then filename = ResolutionNumber & " - " & filename

                            Catch
                            End Try

                            'On ajoute l'extension dans tous les cas.
                            '------------------------------------------------------
                            Dim extension As String = IO.Path.GetExtension(fich.VersionCourrante.NomFichier)

                            ' The extension comes from the current version's stored file name, not
                            ' from the title. The download therefore carries the real file type
                            ' even when the title has no extension.
                            filename = FormatValidFileNameFromString(Path.GetFileNameWithoutExtension(filename)) + extension

                            '20110411
                            '"Le fichier téléchargé n’a pas d'extension puis que  il est en PDF."
                            '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                            fichData = New GED.DataFichier
                            ' A thumbnail is used only when the version has one, either a database
                            ' id (IdMiniature) or a unique name on disk. Otherwise fileByte stays
                            ' Nothing, and the full document is returned below even though
                            ' thumbnails were requested.
                            If getThumbnails Then
                                If currentVersion.IdMiniature > 0 OrElse Not String.IsNullOrEmpty(currentVersion.NomMiniatureUnique) Then
                                    If currentVersion.IdMiniature <> 0 Then
                                        fichData = fichData.Get(session, currentVersion.IdMiniature)
                                        fileByte = fichData.DataToByte
                                    Else
                                        ' traitement s3.
                                        resultStream = AlroToUtils.ReadFileFromDisk(currentVersion.NomMiniatureUnique)
                                        fileByte = AlroToUtils.BuildByteArray(resultStream)
                                    End If
                                End If
                            End If

                            ' This full-document path is reached when no thumbnail was asked for
                            ' or none was found. The bytes come from a database row when IdRawData
                            ' is non-zero, from Azure storage when AzureStorageFile is set, and
                            ' otherwise from ReadFileFromDisk with the unique file name.
                            If fileByte Is Nothing Then
                                Dim asposeConvert As New ConversionWithAspose.ConversionWithAspose()
                                If currentVersion.IdRawData <> 0 Then
                                    fichData = fichData.Get(session, currentVersion.IdRawData)
                                    ' With OpenEdit, the stored bytes are passed through
                                    ' InsertDocumentProperty, together with the final download
                                    ' name and file ID, before they are returned, instead of being
                                    ' sent as stored.
                                    If Not OpenEdit Then
                                        fileByte = fichData.DataToByte
                                    Else
                                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                        'Auto edit
                                        resultStream = asposeConvert.InsertDocumentProperty(fichData.Data, filename, fich.ID, String.Empty, Nothing)
                                        fileByte = AlroToUtils.BuildByteArray(resultStream)
                                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    End If
                                Else
                                    Dim documentStream As IO.Stream = Nothing

                                    If fich.AzureStorageFile Then
                                        ' A NoLienGED value that cannot be converted to Integer
                                        ' leaves 0 for the storage handler.
                                        Dim noLienGed As Integer = 0
                                        Try
                                            noLienGed = CInt(fich.NoLienGED)
                                        Catch
                                        End Try
                                        Dim azureHandler As New AzureStorageHandler(session, noLienGed)
                                        ' GetStream runs on a thread-pool task, and Result blocks
                                        ' until it finishes, so this method stays synchronous. An
                                        ' exception inside it arrives wrapped in an
                                        ' AggregateException and is absorbed by the inner Catch.
                                        Dim asyncTask As Task(Of IO.Stream) = System.Threading.Tasks.Task.Run(Function() azureHandler.GetStream(currentVersion.NomFichierUnique))
                                        documentStream = asyncTask.Result()
                                    Else
                                        documentStream = AlroToUtils.ReadFileFromDisk(currentVersion.NomFichierUnique)
                                    End If


                                    ' The Finally block releases the source stream whether
                                    ' BuildByteArray or InsertDocumentProperty succeeds or throws.
                                    Try
                                    If Not OpenEdit Then
                                        'On convertie un document seulement si cela est permis
                                        'il Est à noter qu'un document ZIP ou CONTAINER ne doit pas être convertie
                                        fileByte = AlroToUtils.BuildByteArray(documentStream)
                                    Else
                                        resultStream = asposeConvert.InsertDocumentProperty(documentStream, filename, fich.ID, String.Empty, Nothing)
                                        fileByte = AlroToUtils.BuildByteArray(resultStream)
                                    End If
                                    Finally
                                        If documentStream IsNot Nothing Then
                                            documentStream.Dispose()
                                            documentStream.Close()
                                        End If
                                    End Try
                                End If
                            End If
                        End If
                    Catch
                    End Try

                    ' "-1" in filename marks a refused or failed read. A Consulter audit event is
                    ' saved only when bytes were produced, under the resolved user name and the
                    ' file's title.
                    If fileByte Is Nothing Then
                        filename = "-1"
                    Else
                        ' audit.
                        Dim ev As GED.Evenement
                        ev = New GED.Evenement(GED.TypeEvenement.Consulter, UserNameAlroto, fileID, GEDEntiteTypes.Document, fich.Titre)
                        ev.Save(session)
                    End If

                End If

            Catch ex As Exception
                ' This is reached only when something outside the inner Try fails, such as saving
                ' the audit event. In that case fileByte may already be filled even though -1 is
                ' returned.
                fun_return = -1
            End Try
            ' END SECTION
        End Using
        Return fun_return
    End Function

    'mettre a jour les propriétés d'un dossier d'un dossier
    Public Function UpdateFolderPropertiesAndMetadata(ByVal userID As String, ByVal folderId As Long, ByVal title As String, ByVal description As String, _
                                  ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByVal openingDate As String, _
                                  ByVal closingDate As String, ByVal financialYear As String, ByVal metaNameList As String(), ByVal metaValueList As String()) As Integer
        ' The steps run in a fixed order guarded by returnCode: user name (-6), folder (-1 if
        ' loading throws), convention and principal, MODIFICATION permission (-8), then the
        ' property and metadata updates. It returns 1 on success, -9 when adding a new metadata
        ' entry fails and -1 for any other exception.
        m_logger.Debug("Début de la fonction UpdateFolderPropertiesAndMetadata (AlroToWebDALService)")

        Dim returnCode As Integer = 1
        Dim Dos As GED.Dossier = Nothing
        Dim convention As GED.Convention = Nothing


        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session

            Try
                'Get User
                Dim UserNameAlroto As String = String.Empty
                UserNameAlroto = GetAlrotoUserName(userID, False, session)
                If String.IsNullOrEmpty(UserNameAlroto) Then
                    returnCode = -6
                End If

                'Get Dossier
                If returnCode = 1 Then
                    Try
                        ' If GetDossier returns Nothing, no code is set here. The Dos.IdConvention
                        ' access below then throws, and the outer Catch turns it into -1.
                        Dos = GED.Dossier.GetDossier(folderId, session)
                    Catch ex1 As Exception
                        returnCode = -1
                    End Try
                End If

                Dim principal As GED.AlrotoPrincipal = Nothing
                If returnCode = 1 Then
                    ' Unlike in GetFileBytes, this GetConvention call is not wrapped, so a failure
                    ' here reaches the outer Catch and gives -1.
                    convention = GED.Convention.GetConvention(Dos.IdConvention, session)

                    principal = GetAlrotoPrincipal(UserNameAlroto, convention, session)

                    ' A Nothing principal makes HasPermissions throw, and this Catch then returns
                    ' -1 rather than -8.
                    Try
                        'Vérification que l'utilisateur à le droit de modifier
                        If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, Dos, True) Then
                            returnCode = -8
                        End If
                    Catch ex1 As Exception
                        returnCode = -1
                    End Try
                End If

                If returnCode = 1 Then
                    With Dos
                        Dim uaId As Long
                        Dim ruleId As Long
                        Dim confidentialityId As Long
                        Dim rule As GED.RegleConservation = Nothing


                        'set the current thread principal
                        System.Threading.Thread.CurrentPrincipal = principal
                        ' The thread principal set just above applies to code that runs later on
                        ' this thread. A Nothing or empty title or description keeps the current
                        ' value, so these fields cannot be cleared through this method.
                        If Not String.IsNullOrEmpty(title) Then .Titre = title
                        If Not String.IsNullOrEmpty(description) Then .Description = description
                        ' The ids uaId, ruleId and confidentialityId start at 0, and only values
                        ' above 0 after this call are applied below. A code that yields no id
                        ' therefore leaves the matching folder field as it is.
                        ValidCodesExist(.IdConvention, UACode, rulerCode, confidentialityLevel, uaId, ruleId, confidentialityId, rule, session, principal)
                        If ruleId > 0 Then
                            ' The calendar and its rule slot are created when missing, so that the
                            ' assignment of rule that follows always has a calendar to write to.
                            If .CalendrierConservation Is Nothing Then
                                .CalendrierConservation = New GED.Calendrier
                            End If
                            If .CalendrierConservation.CalendrierRegleConservation Is Nothing Then
                                .CalendrierConservation.CalendrierRegleConservation = New GED.RegleConservation
                            End If
                            .CalendrierConservation.CalendrierRegleConservation = rule
                        End If
                        ' Dates, financial year, administrative unit and confidentiality are
                        ' applied only when the object is a Dossier. For other types, only the
                        ' title, description, retention rule and metadata can change.
                        If Dos.Type = GEDObjetTypes.Dossier Then
                            ' IsDate guards CDate, so unparsable text is ignored instead of
                            ' throwing. Both use the current culture, so "03/04" may be read as
                            ' March or April. The comparison with Nothing also skips the default
                            ' Date value.
                            If IsDate(openingDate) AndAlso CDate(openingDate) <> Nothing Then
                                .DateOuverture = CDate(openingDate)
                            End If
                            If IsDate(closingDate) AndAlso CDate(closingDate) <> Nothing Then
                                .Datefermeture = CDate(closingDate)
                            End If
                            If Not String.IsNullOrEmpty(financialYear) Then .AnneeFinanciere = financialYear
                            If uaId > 0 Then .IdUniteAdministrative = uaId
                            If confidentialityId > 0 Then .IdConfidentiality = confidentialityId
                        End If
                        'Si la liste de métadonnées retournée est vide on transfers aucune métadonnées sur le dossier
                        Dim metaDataToAddNameList As New List(Of String)
                        Dim metaDataToAddValueList As New List(Of String)

                        ' The folder's existing metadata instances are loaded once. Matches update
                        ' these objects in place, and the whole list is then handed to
                        ' ModifierDossierCommand.
                        Dim metadataList As GED.InstanceMetadonneeList = GED.InstanceMetadonneeList.GetInstanceMetadonneeList(session, Dos.ID)

                        'ON verifies si la liste  métadonnées a traiter n'est pas null et si elle contient des items
                        If metaNameList IsNot Nothing AndAlso metaNameList.Count > 0 Then

                            Dim insIndex As Integer
                            Dim listFolderMetaName As New List(Of String)
                            For Each insMeta As GED.InstanceMetadonnee In metadataList
                                listFolderMetaName.Add(insMeta.Nom)
                            Next
                            Dim indiceDeb As Integer = 0
                            For Each metaName As String In metaNameList
                                ' Empty names are skipped but still advance indiceDeb, which keeps
                                ' every value aligned with its name.
                                If Not String.IsNullOrEmpty(metaName) Then
                                    ' IndexOf returns the first instance with that name. When a
                                    ' name repeats, each repeat writes into that same first
                                    ' instance and the last value wins;
                                    ' UpdateFolderPropertiesAndMetadata2 matches these cases
                                    ' differently.
                                    insIndex = listFolderMetaName.IndexOf(metaName)
                                    If insIndex > -1 Then
                                        ' Values are HTML-encoded before being stored. Unmatched
                                        ' names go to the add lists, where both the name and the
                                        ' value are encoded.
                                        metadataList(insIndex).Valeur = AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaValueList(indiceDeb))
                                    Else
                                        metaDataToAddNameList.Add(AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaName))
                                        metaDataToAddValueList.Add(AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaValueList(indiceDeb)))
                                    End If
                                End If
                                indiceDeb += 1
                            Next
                        End If

                        Dim command As GED.Command.ModifierDossierCommand
                        command = New GED.Command.ModifierDossierCommand(Dos, UserNameAlroto, metadataList, Nothing, Nothing, session)
                        ' The command receives the folder with its changed properties and the
                        ' updated metadata list. New metadata entries are added only after it has
                        ' run.
                        command.Executer()

                        If metaDataToAddNameList.Count > 0 Then
                            Dim indexValue As Integer
                            For Each metaNameToAdd As String In metaDataToAddNameList
                                ' AddMetadataToObject receives the raw userID, not the resolved
                                ' user name, and the name and value already encoded. The first
                                ' negative result stops the loop with -9, and neither the earlier
                                ' additions nor the command's changes are undone here.
                                If AddMetadataToObject(userID, Dos.ID, metaNameToAdd, metaDataToAddValueList(indexValue)) < 0 Then
                                    'Erreur
                                    returnCode = -9
                                    Exit For
                                End If
                                indexValue += 1
                            Next
                        End If
                    End With
                End If

            Catch ex As Exception
                returnCode = -1

            End Try
        End Using

        Return returnCode
    End Function
    'mettre a jour les propriétés d'un dossier d'un dossier - Patch pour métadonnées dupliquées
    Public Function UpdateFolderPropertiesAndMetadata2(ByVal userID As String, ByVal folderId As Long, ByVal title As String, ByVal description As String, _
                              ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByVal openingDate As String, _
                              ByVal closingDate As String, ByVal financialYear As String, ByVal metaNameList As String(), ByVal metaValueList As String()) As Integer
        ' The steps and return codes are the same as in UpdateFolderPropertiesAndMetadata; only
        ' the way incoming metadata names are matched to existing instances differs.
        m_logger.Debug("Début de la fonction UpdateFolderPropertiesAndMetadata2 (AlroToWebDALService)")

        Dim returnCode As Integer = 1
        Dim Dos As GED.Dossier = Nothing
        Dim convention As GED.Convention = Nothing


        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session

            Try
                'Get User
                Dim UserNameAlroto As String = String.Empty
                UserNameAlroto = GetAlrotoUserName(userID, False, session)
                If String.IsNullOrEmpty(UserNameAlroto) Then
                    returnCode = -6
                End If

                'Get Dossier
                If returnCode = 1 Then
                    Try
                        Dos = GED.Dossier.GetDossier(folderId, session)
                    Catch ex1 As Exception
                        returnCode = -1
                    End Try
                End If

                Dim principal As GED.AlrotoPrincipal = Nothing
                If returnCode = 1 Then
                    ' As in the first version, a Nothing folder or a convention lookup that fails
                    ' reaches the outer Catch here and gives -1.
                    convention = GED.Convention.GetConvention(Dos.IdConvention, session)

                    principal = GetAlrotoPrincipal(UserNameAlroto, convention, session)

                    Try
                        'Vérification que l'utilisateur à le droit de modifier
                        If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, Dos, True) Then
                            returnCode = -8
                        End If
                    Catch ex1 As Exception
                        returnCode = -1
                    End Try
                End If

                If returnCode = 1 Then
                    With Dos
                        Dim uaId As Long
                        Dim ruleId As Long
                        Dim confidentialityId As Long
                        Dim rule As GED.RegleConservation = Nothing


                        'set the current thread principal
                        System.Threading.Thread.CurrentPrincipal = principal
                        If Not String.IsNullOrEmpty(title) Then .Titre = title
                        If Not String.IsNullOrEmpty(description) Then .Description = description
                        ValidCodesExist(.IdConvention, UACode, rulerCode, confidentialityLevel, uaId, ruleId, confidentialityId, rule, session, principal)
                        If ruleId > 0 Then
                            If .CalendrierConservation Is Nothing Then
                                .CalendrierConservation = New GED.Calendrier
                            End If
                            If .CalendrierConservation.CalendrierRegleConservation Is Nothing Then
                                .CalendrierConservation.CalendrierRegleConservation = New GED.RegleConservation
                            End If
                            .CalendrierConservation.CalendrierRegleConservation = rule
                        End If
                        If Dos.Type = GEDObjetTypes.Dossier Then
                            If IsDate(openingDate) AndAlso CDate(openingDate) <> Nothing Then
                                .DateOuverture = CDate(openingDate)
                            End If
                            If IsDate(closingDate) AndAlso CDate(closingDate) <> Nothing Then
                                .Datefermeture = CDate(closingDate)
                            End If
                            If Not String.IsNullOrEmpty(financialYear) Then .AnneeFinanciere = financialYear
                            If uaId > 0 Then .IdUniteAdministrative = uaId
                            If confidentialityId > 0 Then .IdConfidentiality = confidentialityId
                        End If

                        'Si la liste de métadonnées retournée est vide on transfers aucune métadonnées sur le dossier
                        Dim metaDataToAddNameList As New List(Of String)
                        Dim metaDataToAddValueList As New List(Of String)

                        Dim metadataList As GED.InstanceMetadonneeList = GED.InstanceMetadonneeList.GetInstanceMetadonneeList(session, Dos.ID)

                        'ON verifies si la liste  métadonnées a traiter n'est pas null et si elle contient des items
                        If metaNameList IsNot Nothing AndAlso metaNameList.Count > 0 Then

                            Dim insIndex As Integer
                            Dim listFolderMetaName As New List(Of String)
                            For Each insMeta As GED.InstanceMetadonnee In metadataList
                                listFolderMetaName.Add(insMeta.Nom)
                            Next
                            Dim indiceDeb As Integer = 0
                            For Each metaName As String In metaNameList
                                If Not String.IsNullOrEmpty(metaName) Then
                                    insIndex = -1
                                    ' The search starts first at the input's own position, so
                                    ' duplicate names in the same order pair up position by
                                    ' position. Example: with folder [A, B, A] and input [A, B, A]
                                    ' with values 1, 2, 3, slots 0, 1 and 2 receive 1, 2 and 3,
                                    ' whereas the first version writes 1 and then 3 into slot 0.
                                    ' The guard keeps the start index inside the list.
                                    If indiceDeb < listFolderMetaName.Count Then insIndex = listFolderMetaName.IndexOf(metaName, indiceDeb)
                                    ' When nothing matches at or after the position, the whole
                                    ' list is searched. Example: with folder [B, A] and input [A,
                                    ' B], A is found at 1 from position 0. B is not found from
                                    ' position 1, because slot 1 is now cleared, so the full
                                    ' search finds it at 0.
                                    If insIndex = -1 Then insIndex = listFolderMetaName.IndexOf(metaName)
                                    If insIndex > -1 Then
                                        ' Clearing the matched slot keeps indexes aligned with
                                        ' metadataList and stops a later input name from claiming
                                        ' the same instance. An extra duplicate then goes to the
                                        ' add list instead.
                                        listFolderMetaName(insIndex) = Nothing
                                        metadataList(insIndex).Valeur = AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaValueList(indiceDeb))
                                    Else
                                        metaDataToAddNameList.Add(AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaName))
                                        metaDataToAddValueList.Add(AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(metaValueList(indiceDeb)))
                                    End If
                                End If
                                indiceDeb += 1
                            Next
                        End If

                        Dim command As GED.Command.ModifierDossierCommand
                        command = New GED.Command.ModifierDossierCommand(Dos, UserNameAlroto, metadataList, Nothing, Nothing, session)
                        command.Executer()

                        If metaDataToAddNameList.Count > 0 Then
                            Dim indexValue As Integer
                            For Each metaNameToAdd As String In metaDataToAddNameList
                                If AddMetadataToObject(userID, Dos.ID, metaNameToAdd, metaDataToAddValueList(indexValue)) < 0 Then
                                    'Erreur
                                    returnCode = -9
                                    Exit For
                                End If
                                indexValue += 1
                            Next
                        End If
                    End With
                End If

            Catch ex As Exception
                returnCode = -1

            End Try
        End Using

        Return returnCode
    End Function

    ''' <summary>
    ''' Resolves the user, then mails a notice about the created convention to the configured
    ''' recipients. It returns 1 after sending and -1 for an unknown user or any failure, including
    ''' missing settings and SMTP errors.
    ''' </summary>
    Public Function SendConfirmationCreationCouncilManagementRepository(userID As String, hostname As String, IPAdresss As String, convCode As String, convDescription As String) As Integer
        m_logger.Debug("Début de la fonction SendConfirmationCreationCouncilManagementRepository (AlroToWebDALService)")

        Dim returnCode As Integer = 1

        Try
            'Get User
            Dim session As DALSession = GEDEntite.DALFactory.OpenSession
            Using session
                Dim UserNameAlroto As String = String.Empty
                UserNameAlroto = GetAlrotoUserName(userID, False, session)
                If String.IsNullOrEmpty(UserNameAlroto) Then
                    ' An unknown user gives -1 here, not -6 as in the other methods, so callers
                    ' cannot tell it apart from a sending failure.
                    returnCode = -1
                End If
            End Using

            If returnCode = 1 Then
                Dim nomService As String = System.Configuration.ConfigurationManager.AppSettings("NomServiceCouncilManagement")
                Dim adresseDest As String = System.Configuration.ConfigurationManager.AppSettings("AdresseDestinataire")
                ' MailMessage's string constructor takes comma-separated recipients, so semicolon
                ' lists are converted. A missing AdresseDestinataire setting makes Replace throw,
                ' which gives -1.
                adresseDest = adresseDest.Replace(";", ",")
                Dim objet As String = "L’utilitaire de Gestion du Conseil a créé la convention " & convCode & " chez un client."
                ' The body carries the raw userID, the host name, the IP address and the
                ' description, each on its own line.
                Dim contenu As String = "Utilisateur: " & userID & Environment.NewLine & "Hote: " & hostname & Environment.NewLine & "Adresse IP: " & IPAdresss & Environment.NewLine & convDescription

                Using Message As MailMessage = New MailMessage(nomService, adresseDest, objet, contenu)
                ' ServicePointManager.SecurityProtocol is process-wide. Any value other than
                ' SystemDefault is replaced by TLS 1.2 for every later connection in the process,
                ' not only for this mail.
                If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                End If
                Using Client As SmtpClient = New SmtpClient(System.Configuration.ConfigurationManager.AppSettings("ServeurSMTP"))
                ' The port is set only when PortSMTP is non-empty. A non-numeric value makes CInt
                ' throw, which gives -1.
                If System.Configuration.ConfigurationManager.AppSettings("PortSMTP") <> "" Then
                    Client.Port = CInt(System.Configuration.ConfigurationManager.AppSettings("PortSMTP"))
                End If
                ' Explicit credentials are used only when both UsernameSMTP and PasswordSMTP are
                ' set; otherwise the client keeps its default credential settings.
                If System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP") <> "" AndAlso System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP") <> "" Then
                    Client.UseDefaultCredentials = False
                    Client.Credentials = New Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP"), System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP"))
                End If

                ' EnableSSL is compared with "TRUE" without regard to case. A missing setting or
                ' any other value leaves SSL off.
                If Not System.Configuration.ConfigurationManager.AppSettings("EnableSSL") Is Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("EnableSSL").ToString().ToUpper() = "TRUE" Then
                    Client.EnableSsl = True
                End If

                ' Send blocks until it completes or throws. Both Using blocks then dispose the
                ' client and the message on either path.
                Client.Send(Message)
                End Using
                End Using
            End If
        Catch ex As Exception
            returnCode = -1
        End Try

        Return returnCode
    End Function

    ''' <summary>
    ''' Builds one InstanceMetadonnee for the owning object from the arguments as given and saves it
    ''' in a transaction. It returns 1 after the commit and -1 after a rollback.
    ''' </summary>
    Public Function CreateNewMetadata(IdObjetProp As Long, Name As String, Size As Integer, Type As GED.MetadataTypes, Value As String) As Integer
        m_logger.Debug("Début de la fonction CreateNewMetadata (AlroToWebDALService)")

        Dim fun_return As Integer = 1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session
            Dim newMetadata As New GED.InstanceMetadonnee
            newMetadata.IdObjetProprietaire = IdObjetProp
            newMetadata.Nom = Name
            newMetadata.Taille = Size
            newMetadata.Type = Type
            newMetadata.Valeur = Value

            Try
                ' A transaction is begun only when the session has none. The commit that follows
                ' runs in either case.
                If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    session.BeginTransaction()
                End If

                newMetadata.Save(session)
                session.CommitTransaction()
            Catch ex As Exception
                fun_return = -1
                ' If Save or the commit throws, the transaction is rolled back. An exception from
                ' RollbackTransaction itself is not caught and reaches the caller.
                session.RollbackTransaction()
            End Try
        End Using
        Return fun_return
    End Function

    Public Function GetConfigByGroupList(ByVal Group As String) As List(Of String)
        m_logger.Debug("Début de la fonction GetConfigByGroupList (AlroToWebDALService)")
        'Récupération de la liste de valeurs
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session
            ' Return inside the Using block obtains the list first and disposes the session as the
            ' block exits. Exceptions from ObtenirValeurParGroupeList reach the caller.
            Return Commun.Config.ObtenirValeurParGroupeList(Group, session)
        End Using
    End Function

    Public Function GetConfigByGroupList2(ByVal Group As String) As List(Of String())
        m_logger.Debug("Début de la fonction GetConfigByGroupList2 (AlroToWebDALService)")
        'Récupération de la liste de valeurs
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession
        Using session
            ' Like GetConfigByGroupList, but it returns the List(Of String()) from
            ' ObtenirValeurParGroupeList2 unchanged, with the session disposed after the call.
            Return Commun.Config.ObtenirValeurParGroupeList2(Group, session)
        End Using
    End Function

End Class
