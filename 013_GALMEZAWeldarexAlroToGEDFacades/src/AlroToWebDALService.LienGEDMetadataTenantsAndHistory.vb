Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.Serveur
Imports GALMEZA.Weldarex.AlroTo.Commun.BPM
Imports GALMEZA.Weldarex.AlroTo.Commun.Exceptions
Imports System.Web.Script.Serialization
Imports System.Linq
Imports GALMEZA.ExifExtractor
Imports System.Configuration
Imports System.Security.Cryptography
Imports GALMEZA.Weldarex.AlroTo.Commun.Events
Imports GALMEZA.Weldarex.AlroTo.Commun.System
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Form

Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' Writes metadata values from a JSON list onto every file found under a GED link's folder
    ''' structure, after validating the whole list first. Returns 1 on success, or the non-positive
    ''' result of GetListOfFilesFromLienGED unchanged. Returns -10 for an empty list or a failed
    ''' add, -4 for an unknown title, -5 for an empty mandatory value, -8 for a bad date, -9 for a
    ''' value that is too long, and -1 for exceptions. titleMetadataError names the offending title.
    ''' </summary>
    Public Function UpdateFilesMetadatasFromLienGED(ByVal userID As String, ByVal conventionId As Long, ByVal noLien As String, strStrucuture As String, strMetadatas As String, ByRef titleMetadataError As String) As Integer
        Dim intReturnValue As Integer = 1
        Dim idFiles() As Long
        Dim folderTitles() As String
        Dim typesObjet() As String
        Dim noLiens() As String
        Dim dtEffective() As Date
        Dim dtExpiration() As Date
        Dim resultListFilesMetadata As Integer
        Dim typesLien() As System.Decimal

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim jsonConverter As New JavaScriptSerializer
        Dim lstMetadatas As List(Of JsonAuroraAlroToMetadonnee)
        Dim arrTitreMetadonnee() As String
        Dim arrValeurMetadonnee() As String

        Try
            ' A positive result means the link's files were found and idFiles is filled; any other
            ' result is returned as it is at the end.
            resultListFilesMetadata = Me.GetListOfFilesFromLienGED(userID, conventionId, noLien, strStrucuture, idFiles, noLiens, typesLien, dtEffective, dtExpiration, folderTitles, typesObjet)

            If resultListFilesMetadata > 0 Then

                'Récupération du lien dans la base pour vérification des métadonnées obligatoires
                Dim objLienGED As AuroraAlroToLien = AuroraAlroToLien.FetchAuroraAlroToLienByNumber(objSession, noLien)

                'Extraction de la liste des métadonnées à modifier dans le JSON
                lstMetadatas = jsonConverter.Deserialize(Of List(Of JsonAuroraAlroToMetadonnee))(strMetadatas)

                'Récupération de la liste des métadonnées du lien pour contrôle des métadonnées obligatoires
                Dim lstLienGEDMetadata As SortableBindingList(Of AuroraAlroToMetadonnee) = AuroraAlroToMetadonnee.FetchAuroraAlroToMetadonneeListByLien(objSession, objLienGED.Id)

                'Contrôles préalables avant modification des métadonnées pour tous les fichiers
                If intReturnValue = 1 AndAlso lstMetadatas.Count = 0 Then
                    'Gestion përalable d'un retour d'erreur si aucune métadonnée au lien n'a été transmise
                    intReturnValue = -10
                End If

                'Controle 1 : le type de métadonnée existe dans AlroTo
                If intReturnValue = 1 Then
                    ' Every entry is checked, so when several titles are unknown,
                    ' titleMetadataError ends up holding the last one.
                    For Each objMetadata As JsonAuroraAlroToMetadonnee In lstMetadatas
                        Dim objModeleMetadonnee As ModeleMetadonnee = ModeleMetadonnee.FetchModeleMetadonneeTitle(objSession, objMetadata.TitreMetadonnee)
                        If objModeleMetadonnee Is Nothing Then
                            'Metadonnée qui n'existe pas
                            titleMetadataError = objMetadata.TitreMetadonnee
                            intReturnValue = -4
                        End If
                    Next
                End If

                'Controle 2 : toutes les valeurs des métadonnées obligatoires doivent être renseignées
                If intReturnValue = 1 Then
                    ' A mandatory definition fails here only when the JSON carries its title with
                    ' an empty value. The first such value stops the inner scan, while the outer
                    ' loop still goes through the remaining definitions.
                    For Each oMetadata In lstLienGEDMetadata
                        If oMetadata.Obligatoire Then
                            For Each objMetadata As JsonAuroraAlroToMetadonnee In lstMetadatas
                                If oMetadata.TitreMetadonnee = objMetadata.TitreMetadonnee AndAlso String.IsNullOrEmpty(objMetadata.ValeurMetadonnee) Then
                                    titleMetadataError = oMetadata.TitreMetadonnee
                                    intReturnValue = -5
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                'Controle 3 : Le type et la taille des métadonnées doivent être respectés
                If intReturnValue = 1 Then
                    For Each objMetadata As JsonAuroraAlroToMetadonnee In lstMetadatas
                        ' Type and size come from the JSON entry itself, not from the link's
                        ' stored definitions, and an empty value skips every check in this loop.
                        If objMetadata.TypeMetadonnee = "Date" AndAlso Not String.IsNullOrEmpty(objMetadata.ValeurMetadonnee) Then

                            'Valeurs de la métadonnées sous forme de DATE
                            If Not IsDate(objMetadata.ValeurMetadonnee) Then
                                'Valeur de type date non compatible
                                titleMetadataError = objMetadata.TitreMetadonnee
                                intReturnValue = -8
                            End If
                        ElseIf objMetadata.TypeMetadonnee = "Texte" OrElse objMetadata.TypeMetadonnee = "Entier" Then
                            'Valeurs de la métadonnées sous forme de TEXT et de INTEGER
                            If objMetadata.TailleMetadonnee > 0 AndAlso Not String.IsNullOrEmpty(objMetadata.ValeurMetadonnee) Then
                                'On controle la taille de la métadonnée
                                If objMetadata.ValeurMetadonnee.Length > objMetadata.TailleMetadonnee Then
                                    ' The value is compared by character count for "Entier" as
                                    ' well; for example, a size of 5 with the value "123456" (6
                                    ' characters) fails with -9.
                                    titleMetadataError = objMetadata.TitreMetadonnee
                                    intReturnValue = -9
                                End If
                            End If
                        End If
                    Next
                End If

                If intReturnValue = 1 Then
                    'Transformation des données JSON en tableaux de données pour traitements suivants
                    Dim arrTitreList As New List(Of String)
                    Dim arrValeurList As New List(Of String)

                    ' Entries with an empty value are dropped here, so they are never written and
                    ' a file's existing values for those titles stay unchanged rather than being
                    ' cleared.
                    For Each objMetadonnee As JsonAuroraAlroToMetadonnee In lstMetadatas
                        If Not String.IsNullOrEmpty(objMetadonnee.ValeurMetadonnee) Then
                            'Transformation des données JSON en tableaux de données
                            arrTitreList.Add(objMetadonnee.TitreMetadonnee)
                            arrValeurList.Add(objMetadonnee.ValeurMetadonnee)
                        End If
                    Next

                    'Transformation en tableaux statiques pour utilisation par la fonction de modification des métadonnees des documents
                    arrTitreMetadonnee = arrTitreList.ToArray
                    ' The two arrays are index-aligned: title i always goes with value i.
                    arrValeurMetadonnee = arrValeurList.ToArray

                    'Traitement pour chaque fichier
                    For Each idFile As Long In idFiles

                        Dim objFile As Fichier = Fichier.GetFichier(idFile, objSession)
                        Dim arrMetadataNew As New List(Of String)
                        Dim arrValueMetadataNew As New List(Of String)

                        ' Loading the file's current instances lets titles already present be
                        ' edited in place, so only missing titles need to be created.
                        Dim instancesMetadonnees As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, objFile.ID)

                        Try
                            If arrTitreMetadonnee IsNot Nothing AndAlso arrTitreMetadonnee.Count > 0 Then

                                'Récupération de la liste des titres de métadonnées déjà présentes sur le facicule (document)
                                Dim lstMetadatasTitle As New List(Of String)
                                For Each objMeta As InstanceMetadonnee In instancesMetadonnees
                                    lstMetadatasTitle.Add(objMeta.Nom)
                                Next

                                Dim idxValues As Integer = 0
                                Dim idxFound As Integer = 0
                                For Each metaTitle As String In arrTitreMetadonnee
                                    If Not String.IsNullOrEmpty(metaTitle) Then
                                        ' List.IndexOf uses exact, case-sensitive string equality
                                        ' and returns the first match. The same index works on
                                        ' instancesMetadonnees because the title list was built in
                                        ' the same order. For example, titles "A" and "B" with
                                        ' values "1" and "2" on a file that has only "A": A's
                                        ' instance gets "1", and B with "2" goes to the lists of
                                        ' new entries.
                                        idxFound = lstMetadatasTitle.IndexOf(metaTitle)

                                        'On sauvegarde la métadonnée soit via la fonction de sauvegarde (-add), soit une fonction de mise à jour (-edit)
                                        If idxFound > -1 Then

                                            'Il faut ici modifier la métadonnée si elle existe déjà dans la liste des métadonnées du document
                                            instancesMetadonnees(idxFound).Valeur = arrValeurMetadonnee(idxValues)

                                        Else

                                            'La métadonnée n'existe pas. Il faut donc l'ajouter via la fonction de sauvegarde de la liste (add)
                                            arrMetadataNew.Add(metaTitle)
                                            arrValueMetadataNew.Add(arrValeurMetadonnee(idxValues))

                                        End If

                                    End If
                                    ' The value index advances for every title, including empty
                                    ' ones, so it stays aligned with arrValeurMetadonnee.
                                    idxValues += 1
                                Next
                            End If

                            'Sauvegarde des métadonnées modifiées existantes
                            Dim objModifierDocumentCmd As ModifierDocumentCommand = New ModifierDocumentCommand(objFile, instancesMetadonnees, objSession)
                            ' Edited existing instances are saved through the document command
                            ' first; the new titles are then added one call at a time.
                            objModifierDocumentCmd.Executer()

                            'On cherche ensuite les nouvelles métadonnées à créer grâce aux valeurs récupérées
                            If arrMetadataNew.Count > 0 Then

                                'Création des métadonnées non existantes

                                Dim idxVal As Integer = 0
                                For Each metaTitleNew In arrMetadataNew
                                    ' A negative result stops adding metadata for this file and
                                    ' sets -10, but the outer loop goes on with the next file and
                                    ' the -10 is kept.
                                    Dim resultMetaAdd = AddMetadataToObject(userID, objFile.ID, metaTitleNew, arrValueMetadataNew(idxVal))
                                    If resultMetaAdd < 0 Then
                                        intReturnValue = -10
                                        Exit For
                                    End If
                                    idxVal += 1
                                Next
                            End If

                        Catch globalException As System.Exception
                            ' An exception on one file stops the whole loop with -1, and files
                            ' processed earlier keep their changes.
                            m_logger.Error("Fonction UpdateFilesMetadatasFromLienGED (lien: " & noLien & "), erreur lors de la mise à jour des métadonnées du fichier ID " & idFile.ToString)
                            intReturnValue = -1
                            Exit For
                        End Try
                    Next
                End If

            Else
                intReturnValue = resultListFilesMetadata
            End If

        Catch globalException As System.Exception
            m_logger.Error("Fonction UpdateFilesMetadatasFromLienGED (lien: " & noLien & "), l'erreur suivante est survenu : " & globalException.Message)
            intReturnValue = -1
        Finally
            ' Disposing in Finally releases the session on every path, including early validation
            ' failures.
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try

        Return intReturnValue
    End Function

    ''' <summary>
    ''' Stores a synchronization task for an object, holding the user, action, link number, folder
    ''' structure and metadata, stamped with the local time. Returns 1 on success and -1 on an
    ''' exception.
    ''' </summary>
    Private Function AddTacheSynchroAurora(ByVal idObjet As Long, ByVal userId As String, ByVal action As String, ByVal noLien As String, ByVal strStrucure As String, ByVal metadonnees As String) As Integer
        Dim objSession As DALSession = Nothing
        Dim intReturnValue As Integer = 1
        Try
            objSession = GEDEntite.DALFactory.OpenSession()
            Dim objTacheSynchroAuroraDAL As ITacheSynchroAurora
            ' The DAL for the tasks is obtained by the name "TacheSynchroAurora" from the factory,
            ' bound to the session opened just above.
            objTacheSynchroAuroraDAL = GEDEntite.DALFactory.GetDAL(objSession, "TacheSynchroAurora")

            Dim tache As New TacheSynchroAurora()
            tache.IdObjet = idObjet
            tache.Utilisateur = userId
            tache.Tache = action
            tache.DateTache = DateTime.Now
            tache.NoLien = noLien
            tache.StructureDossier = strStrucure
            tache.Metadonnees = metadonnees

            objTacheSynchroAuroraDAL.AddTacheSynchroAurora(tache)
        Catch globalException As System.Exception
            m_logger.Error("Fonction AddTacheSynchroAurora, l'erreur suivante est survenu : " & globalException.Message)
            intReturnValue = -1
        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try

        Return intReturnValue
    End Function

    ''' <summary>
    ''' Sets the shared tenant context from the web call's values. AddAttachmentsWithLienGED reads
    ''' TenantContextService.Current to prefix blob keys with this tenant ID.
    ''' </summary>
    Public Sub InitializeDALWithTenant(ByVal tenantID As String, ByVal connectionString As String)
        'Initialiser le tenant avec les données passées des appels web
        GALMEZA.Weldarex.AlroTo.Commun.TenantContextService.Current = New TenantContext(tenantID, connectionString)

    End Sub

    ''' <summary>
    ''' Returns the file's GED link number, or -1 when the file is not found or anything throws,
    ''' including CInt failing on a value out of Integer range.
    ''' </summary>
    Public Function GetNoLienGedFromFileID(fileId As Long) As Integer

        Dim intReturnValue As Integer = -1
        Dim objSession As DALSession = Nothing

        Try

            objSession = GEDEntite.DALFactory.OpenSession()
            Dim f As Fichier = Fichier.GetFichierSimple(fileId, objSession)
            If Not f Is Nothing Then
                intReturnValue = CInt(f.NoLienGED)
            End If

        Catch ex As Exception
            m_logger.Error("Fonction GetNoLienGedFromFileID , l'erreur suivante est survenu : " & ex.Message)
            intReturnValue = -1
        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try

        Return intReturnValue

    End Function


    ''' <summary>
    ''' Verification si l'utilisateur est autorisé à se connecter au serveur connecté.
    ''' </summary>
    ''' <param name="idTenant">ID du tenant</param>
    ''' <param name="headerPassword">Mot de passe renseigné par l'utilisateur.</param>
    ''' <returns>
    ''' True si la configuration du tenant est validée; la chaîne de connexion est alors renvoyée dans chaineConnexion.
    ''' </returns>
    Public Shared Function ValidateTenantAndGetConnectionString(ByVal idTenant As String, ByVal headerPassword As String, ByVal headerUser As String, ByVal headerProductType As String, ByRef chaineConnexion As String) As Boolean
        m_logger.Debug("Début de la fonction ValidateTenantAndGetConnectionString")
        Dim functionReturnValue As Boolean = False
        Dim ConnectionStringEncrypted As String


        Try
            ' The GedDb connection string is decrypted only when "ConnectionStringEncrypted" is
            ' exactly "TRUE". A missing key or any other value means the string is used as stored.
            ConnectionStringEncrypted = System.Configuration.ConfigurationManager.AppSettings.Get("ConnectionStringEncrypted")
            Dim MainGedDbConnectionString As String = String.Empty
            If ConnectionStringEncrypted IsNot Nothing Then
                If ConnectionStringEncrypted = "TRUE" Then
                    MainGedDbConnectionString = CryptoUtils.DecryptTripleDES(ConfigurationManager.ConnectionStrings("GedDb").ConnectionString)
                Else
                    MainGedDbConnectionString = ConfigurationManager.ConnectionStrings("GedDb").ConnectionString
                End If
            Else
                MainGedDbConnectionString = ConfigurationManager.ConnectionStrings("GedDb").ConnectionString
            End If
            m_logger.Debug("mainGedDbString chargée")


            ' The tenant record is looked up in the main database by tenant ID and product type.
            Dim ConfigTenant As GALMEZA.Weldarex.AlroTo.GED.TenantConfig = GALMEZA.Weldarex.AlroTo.GED.TenantConfig.GetTenantConfig(MainGedDbConnectionString, idTenant, headerProductType)

            m_logger.Debug("ConfigTenant tenant ID: " + ConfigTenant.TenantID)
            m_logger.Debug("ConfigTenant username: " + CryptoUtils.DecryptTripleDES(ConfigTenant.UserName))
            m_logger.Debug("ConfigTenant productType: " + ConfigTenant.ProductType)

            ' All four values must match: the decrypted password, the tenant ID, the decrypted
            ' user name and the product type. If any of them differs, chaineConnexion is left
            ' unchanged and False is returned.
            If headerPassword = CryptoUtils.DecryptTripleDES(ConfigTenant.Password) _
                AndAlso idTenant = ConfigTenant.TenantID _
                    AndAlso CryptoUtils.DecryptTripleDES(ConfigTenant.UserName) = headerUser _
                        AndAlso ConfigTenant.ProductType = headerProductType Then

                chaineConnexion = ConfigTenant.ConnectionString
                functionReturnValue = True

                m_logger.Debug("Validation de la confifuration du tenant OK")
            End If
        Catch ex As Exception
            ' A missing connection-string entry, a missing tenant record or a decryption failure
            ' ends here, and the method returns False.
            m_logger.Error("Erreur lords de la fonction ValidateTenantAndGetConnectionString: " & ex.Message)
            functionReturnValue = False
        End Try

        m_logger.Debug("Fin de la fonction ValidateTenantAndGetConnectionString. Retour = " & functionReturnValue.ToString)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Récuprère l'historique d'événements demandé dans le JSON retournant l'historique
    ''' </summary>
    ''' <param name="idConvention">Convention à laquelle appartient l'objet concerné par l'historique.</param>
    ''' <param name="TypesEven">Liste des types d'événements sur lesquels faire la recherche de l'historique.</param>
    ''' <returns>
    ''' Code de retour de la fonction
    ''' </returns>
    Public Function GetEventHistory(ByVal idConvention As Long, ByVal TypesObjet As List(Of Integer), ByVal TypesEven As List(Of Integer), ByVal Usagers As String, ByVal dateModifDe As Date, dateModifA As Date, maxResults As Long, idList As List(Of Long), ByRef eventResult As String) As Integer
        ' Returns 1 with eventResult holding the events as indented JSON, or -1 on an exception,
        ' in which case eventResult is left untouched.
        Dim intReturnValue As Integer
        intReturnValue = -1
        Dim objSession As DALSession = Nothing

        Try

            objSession = GEDEntite.DALFactory.OpenSession()
            ' Every filter is passed straight to Evenement.GetHistoriqueEvenements; this method
            ' adds no filtering of its own.
            Dim eventHistory As SortableBindingList(Of Evenement) = Evenement.GetHistoriqueEvenements(objSession, idConvention, TypesObjet, TypesEven, Usagers, dateModifDe, dateModifA, maxResults, idList)

            eventResult = Newtonsoft.Json.JsonConvert.SerializeObject(eventHistory, Newtonsoft.Json.Formatting.Indented)
            intReturnValue = 1

        Catch ex As System.Exception

            m_logger.Error("Fonction GetEventHistory , l'erreur suivante est survenu : " & ex.Message)
            intReturnValue = -1

        Finally
            If Not objSession Is Nothing Then objSession.Dispose()
        End Try

        Return intReturnValue

    End Function

    ''' <summary>
    ''' Returns a SHA-512 checksum computed by AlroToUtils, either from the bytes directly or, when
    ''' convertToStream is True, from a stream copy of them.
    ''' </summary>
    Public Function CalculateFileCheckSum(fileBytes As Byte(), Optional convertToStream As Boolean = False) As String

        Dim checksum As String = String.Empty

        If convertToStream Then
            Using memStream As New IO.MemoryStream()
                memStream.Write(fileBytes, 0, fileBytes.Length)
                ' Write leaves the position at the end, so rewinding to 0 is needed for a reader
                ' that starts at the current position to see any data.
                memStream.Position = 0

                checksum = AlroToUtils.CalculateFileCheckSumSHA512(memStream)
            End Using
        Else
            Try
                ' On this path exceptions are swallowed and an empty string is returned, whereas
                ' on the stream path they propagate to the caller.
                checksum = AlroToUtils.CalculateFileBytesCheckSumSHA512(fileBytes)
            Catch ex As Exception

            End Try
        End If

        Return checksum

    End Function

End Class
