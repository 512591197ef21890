Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Configuration
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.DirectoryServices
Imports Telerik.Web.UI

''' <summary>
''' Holds one folder or file of the document library together with its records metadata. It also
''' carries the REST calls that list, download and delete those items. Every call authenticates with
''' a new app-only token.
''' </summary>
Public Class ObjetSharePoint

    ''' <summary>
    ''' Starting depth for the recursive walk. In the shown code it is set only here, so top-level
    ''' items stay at depth 0 and their direct contents get depth 1.
    ''' </summary>
    Private niveau As Integer = 0
    Private m_NumeroIcone As String
    Private m_Titre As String
    Private m_UniteAdm As String
    Private m_Date As String
    Private m_Ex As String
    Private m_Etat As String
    Private m_NiveauConf As String
    Private m_Type As String
    Private m_Validation As String
    Private m_ValidationMessage As String
    Private m_relativeUrl As String
    Private m_DossierClass As String
    Private m_UniqueID As String
    Private m_ParentUniqueID As String
    Private m_Niveau As Integer
    Private m_Taille As Integer
    Private m_Subdivision As String

    ''' <summary>
    ''' Shared by all instances, so every object writes to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Chaîne de caractère permettant de créer le nom récursif du dossier parent dans la mesure où celui-ci contient un sous-dossier.
    ''' </summary>
    Private Const indentation As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"

    ''' <summary>
    ''' The parentId parameter fills ParentID, and niveau fills NiveauObj. The niveau parameter is
    ''' not the private field of the same name.
    ''' </summary>
    Public Sub New(ByVal numeroIcone As String, ByVal titre As String, ByVal uniteAdm As String, ByVal dateModification As String, ByVal ex As String, ByVal etat As String, ByVal niveauConf As String, _
                   ByVal type As String, ByVal validation As String, ByVal validationMessage As String, ByVal relativeUrl As String, ByVal dossierClass As String, ByVal uniqueID As String, ByVal parentId As String, _
                   ByVal niveau As Integer, ByVal taille As Integer, ByVal subdivision As String)
        MyBase.New()
        m_NumeroIcone = numeroIcone
        m_Titre = titre
        m_UniteAdm = uniteAdm
        m_Date = dateModification
        m_Ex = ex
        m_Etat = etat
        m_NiveauConf = niveauConf
        m_Type = type
        m_Validation = validation
        m_ValidationMessage = validationMessage
        m_relativeUrl = relativeUrl
        m_DossierClass = dossierClass
        m_UniqueID = uniqueID
        m_ParentUniqueID = parentId
        m_Niveau = niveau
        m_Taille = taille
        m_Subdivision = subdivision
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property NumeroIcone() As String
        Get
            Return m_NumeroIcone
        End Get
        Set(ByVal Value As String)
            m_NumeroIcone = Value
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return m_Titre
        End Get
        Set(ByVal Value As String)
            m_Titre = Value
        End Set
    End Property

    Public Property UniteAdm() As String
        Get
            Return m_UniteAdm
        End Get
        Set(ByVal Value As String)
            m_UniteAdm = Value
        End Set
    End Property

    Public Property DateModification() As String
        Get
            Return m_Date
        End Get
        Set(ByVal Value As String)
            m_Date = Value
        End Set
    End Property

    Public Property Exemplaire() As String
        Get
            Return m_Ex
        End Get
        Set(ByVal Value As String)
            m_Ex = Value
        End Set
    End Property

    Public Property Etat() As String
        Get
            Return m_Etat
        End Get
        Set(ByVal Value As String)
            m_Etat = Value
        End Set
    End Property

    Public Property NiveauConf() As String
        Get
            Return m_NiveauConf
        End Get
        Set(ByVal Value As String)
            m_NiveauConf = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Property Validation() As String
        Get
            Return m_Validation
        End Get
        Set(ByVal Value As String)
            m_Validation = Value
        End Set
    End Property

    Public Property ValidationMessage() As String
        Get
            Return m_ValidationMessage
        End Get
        Set(ByVal Value As String)
            m_ValidationMessage = Value
        End Set
    End Property

    Public Property RelativeUrl() As String
        Get
            Return m_relativeUrl
        End Get
        Set(ByVal Value As String)
            m_relativeUrl = Value
        End Set
    End Property

    Public Property DossierClass() As String
        Get
            Return m_DossierClass
        End Get
        Set(ByVal Value As String)
            m_DossierClass = Value
        End Set
    End Property


    Public Property UniqueID() As String
        Get
            Return m_UniqueID
        End Get
        Set(ByVal Value As String)
            m_UniqueID = Value
        End Set
    End Property

    Public Property ParentID() As String
        Get
            Return m_ParentUniqueID
        End Get
        Set(ByVal Value As String)
            m_ParentUniqueID = Value
        End Set
    End Property

    Public Property NiveauObj() As Integer
        Get
            Return m_Niveau
        End Get
        Set(ByVal Value As Integer)
            m_Niveau = Value
        End Set
    End Property

    Public Property Taille() As Integer
        Get
            Return m_Taille
        End Get
        Set(ByVal Value As Integer)
            m_Taille = Value
        End Set
    End Property

    Public Property Subdivision() As String
        Get
            Return m_Subdivision
        End Get
        Set(ByVal Value As String)
            m_Subdivision = Value
        End Set
    End Property

    ''' <summary>
    ''' Valide l'accessibilité d'un dossier Sharepoint
    ''' </summary>
    ''' <param name="adresse">Adresse du dossier racine Sharepoint</param>
    ''' <returns>True si le dossier Sharepoint est valide, false si il est invalide</returns>
    Public Function ValiderAdresseSharepoint(ByVal adresse As String) As Boolean
        ' The address must be a folder's REST endpoint, because the "?$expand=Folders,Files" query
        ' is appended to it.
        Dim doXml As XmlDocument
        Dim retourFonction As Boolean
        Dim restUrl As String

        m_logger.Debug("Début de la fonction ValiderAdresseSharepoint")

        restUrl = adresse + "?$expand=Folders,Files"
        m_logger.Debug("Appel de la fonction getRequeteHTTP avec le paramètre restUrl: " + restUrl)
        doXml = getRequeteHTTP(restUrl)
        ' getRequeteHTTP returns the XmlDocument it creates at its start or throws. An unreachable
        ' or rejected address therefore surfaces as an exception, not as False.
        If Not doXml Is Nothing Then
            retourFonction = True
        Else
            retourFonction = False
        End If

        Return retourFonction
    End Function

    ''' <summary>
    ''' Returns True only when the folder listed in the grid row holds no item other than "Forms".
    ''' The row must expose RelativeUrl, Titre and UniqueID columns.
    ''' </summary>
    Public Function VerifierContenuDossier(ByVal objRow As GridDataItem) As Boolean
        m_logger.Debug("Début de la fonction VerifierContenuDossier")

        Dim retourFonction As Boolean = False

        m_logger.Debug("Appel de la fonction getContenuDossier")
        ' getContenuDossier walks the whole subtree and fetches metadata for every item before the
        ' count is taken. A title containing '#' or '%' anywhere below makes this throw instead of
        ' returning.
        If (getContenuDossier(objRow("RelativeUrl").Text, objRow("Titre").Text, objRow("UniqueID").Text, niveau).count = 0) Then
            retourFonction = True
        End If

        Return retourFonction
    End Function

    ''' <summary>
    ''' Retourne la liste des dossiers et fichiers en SharePoint pour l'adresse passée en paramètre, sous une forme hiérarchisée (représentation arborescente).
    ''' </summary>
    ''' <param name="adresse">Adresse source du dossier SharePoint</param>
    ''' <returns>Liste d'objets dossiers et fichiers trouvés</returns>
    ''' <remarks>La représentation arborescente est conservée grâce à l'ajout d'espaces devant les titres des dossiers et fichiers.</remarks>
    Public Function getListeObjetsSharePoint(ByVal adresse As String, ByVal filtreEtat As String, ByVal filtreUniteAdm As String) As ObjetSharepointList
        ' filtreEtat is not used by the shown code.
        Dim objlstObjetsSharepoint As New ObjetSharepointList
        Dim uniteAdm As String()
        Dim objlstObjetsExtras As ObjetSharepointList

        m_logger.Debug("Début de la fonction getListeObjetsSharePoint")

        ' In VB, Nothing compares equal to String.Empty here, so a Nothing filter also returns the
        ' full tree.
        If filtreUniteAdm = String.Empty Then
            m_logger.Debug("Appel de la fonction getListeDossiersFichiersSharepoint")
            objlstObjetsSharepoint = getListeDossiersFichiersSharepoint(adresse)
        Else

            m_logger.Debug("Appel de la fonction getListeDossiersFichiersSharepoint")
            ' The unit filter is applied to the flat list after the full tree is fetched. A child
            ' can be kept while its parent folder is dropped, and the reverse.
            objlstObjetsExtras = getListeDossiersFichiersSharepoint(adresse)

            'On supprime les espaces inutiles et on met la liste d'unités dans un tableau
            uniteAdm = filtreUniteAdm.Replace(" ", "").Split(",")

            'On regarde si l'objet doit être ajouté à la liste des objets affichés (correspondance à l'une des unités administratives voulues)
            For Each objSharePoint As ObjetSharePoint In objlstObjetsExtras
                ' Matching is exact and case-sensitive against the stored unit. Only spaces are
                ' stripped from the filter, so "A, B" becomes the units "A" and "B". An item whose
                ' UniteAdm is Nothing never matches.
                If Array.IndexOf(uniteAdm, objSharePoint.UniteAdm) > -1 Then
                    objlstObjetsSharepoint.Add(objSharePoint)
                End If
            Next
        End If

        'Boucle créant la représentation arborescente 
        For Each objSharePoint As ObjetSharePoint In objlstObjetsSharepoint
            ' Indentation runs after all metadata requests are done. The titles used to build REST
            ' URLs therefore never carry the prefix.
            Dim niveau As Integer = objSharePoint.NiveauObj
            While niveau > 0
                ' Titre is changed in place. With NiveauObj = 2 the title gets two prefixes, which
                ' is twelve "&nbsp;". Running this loop twice over the same objects would double
                ' the indent.
                objSharePoint.Titre = indentation & objSharePoint.Titre
                niveau -= 1
            End While
        Next

        Return objlstObjetsSharepoint

    End Function

    ''' <summary>
    ''' Récupère fichier en stream depuis Sharepoint en Local.
    ''' </summary>
    ''' <param name="nomFichier">Nom du fichier</param>
    ''' <param name="pathFichier">Adresse du fichier</param>
    ''' <returns>Stream du fichier</returns>
    Public Function getStreamFichier(ByVal nomFichier As String, ByVal pathFichier As String) As System.IO.Stream
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim reader As StreamReader
        Dim restUrl As String
        Dim outputStream As Stream
        Dim content As Byte()
        Dim racineSharepoint As String

        m_logger.Debug("Début de la fonction getStreamFichier pour le fichier: " & nomFichier)

        'Permet de gérer la simple quote dans le cas d'un titre contenant une simple quote
        nomFichier = nomFichier.Replace("'", "''")
        ' OData string literals escape a single quote by doubling it, so "l'été" becomes "l''été"
        ' inside the URL.
        pathFichier = pathFichier.Replace("'", "''")

        racineSharepoint = ConfigurationManager.AppSettings("RacineSharepoint")
        ' The folder path and the file name are passed separately. "$value" asks for the raw file
        ' content rather than its properties.
        restUrl = racineSharepoint + "/GetFolderByServerRelativeUrl('" + pathFichier + "')/Files('" + nomFichier + "')/$value"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)

        Try
            ' This setting is process-wide. It stays in force for every later HttpWebRequest in
            ' the application domain, including the token request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'Création de la WebRequest
            request = CType(WebRequest.Create(restUrl), HttpWebRequest)

            'Configuration de la WebRequest
            request.Method = "GET"
            ' The call accepts any binary content. The body is read as text below, so the
            ' byte-preserving encoding there matters.
            request.Accept = "application/octet-stream"
            request.ContentType = "application/octet-stream"

            'Génération du Token
            m_logger.Debug("Appel de la fonction getToken")
            ' A new token is requested for every call, so each download costs one extra round trip
            ' to the token endpoint.
            request.Headers.Add("Authorization", "Bearer " + getToken())

            'Set the reponse for the request
            response = CType(request.GetResponse(), HttpWebResponse)

            'Get the stream containing the response from the response object
            reader = New StreamReader(request.GetResponse().GetResponseStream, System.Text.Encoding.GetEncoding(28591))

            'Read the contents of the response into a buffer
            content = System.Text.Encoding.GetEncoding(28591).GetBytes(reader.ReadToEnd)
            reader.Close()
            response.Close()

            'Convert the output buffer into a stream
            outputStream = New MemoryStream(content)

        Catch ex As Exception
            ' The HTTP status is recognized by searching the exception message text for "404", not
            ' by reading the response status code.
            If ex.Message.Contains("404") Then
                m_logger.[Error]("Erreur lors de la fonction getStreamFichier", ex)
                Throw New SharepointHttp404Exception("Erreur lors de fonction getStreamFichier: " + ex.Message)
            Else
                m_logger.[Error]("Erreur lors de la fonction getStreamFichier", ex)
                Throw New DownloadSharePointFileException("Erreur lors de fonction getStreamFichier: " + ex.Message)
            End If
        End Try

        ' The body was decoded and re-encoded with code page 28591 (ISO-8859-1). That code page
        ' maps every byte to exactly one character and back, so the MemoryStream holds the file
        ' bytes unchanged. The whole file sits in memory.
        Return outputStream
    End Function


    ''' <summary>
    ''' Suprimme un fichier temporaire SharePoint depuis son path SharePoint
    ''' </summary>
    ''' <param name="nomfichier">Nom du fichier</param>
    ''' <param name="pathFichier">Adresse du fichier</param>
    Public Sub deleteFichier(ByVal nomfichier As String, ByVal pathFichier As String)
        Dim request As HttpWebRequest
        Dim restUrl As String
        Dim racineSharepoint As String
        Dim response As HttpWebResponse
        Dim urlrelative As String

        m_logger.Debug("Début de la fonction deleteFichier pour le fichier: " & nomfichier)

        'Permet de gérer la simple quote dans le cas d'un titre contenant une simple quote
        nomfichier = nomfichier.Replace("'", "''")
        pathFichier = pathFichier.Replace("'", "''")

        ' The name is appended to the folder path with a "/" after both have had their quotes
        ' doubled.
        urlrelative = pathFichier + "/" + nomfichier
        racineSharepoint = ConfigurationManager.AppSettings("RacineSharepoint")
        restUrl = racineSharepoint + "/GetFolderByServerRelativeUrl('" + urlrelative + "')"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)

        Try
            'Création de la WebRequest
            request = CType(WebRequest.Create(restUrl), HttpWebRequest)

            'Configuration de la WebRequest
            request.Method = "POST"
            ' The delete is sent as a POST tunnelled with X-HTTP-Method: DELETE.
            request.Accept = "application/json;odata=verbose"
            ' A POST without a body still needs an explicit zero length.
            request.ContentLength = 0
            ' "If-Match: *" deletes whatever version is on the server, with no ETag check.
            request.Headers.Add(HttpRequestHeader.IfMatch, "*")
            request.Headers.Add("X-HTTP-Method", "DELETE")

            'Génération du Token
            m_logger.Debug("Appel de la fonction getToken")
            request.Headers.Add("Authorization", "Bearer " + getToken())

            'Set the reponse for the request
            response = CType(request.GetResponse(), HttpWebResponse)
            response.Close()
        Catch ex As Exception
            ' Only a "404" in the message maps to the not-found exception. Every other failure
            ' becomes DeleteFileSharePointFileException.
            If ex.Message.Contains("404") Then
                m_logger.[Error]("Erreur lors de la fonction deleteFichier", ex)
                Throw New SharepointHttp404Exception("Erreur lors de fonction deleteFichier: " + ex.Message)
            Else
                m_logger.[Error]("Erreur lors de la fonction deleteFichier", ex)
                Throw New DeleteFileSharePointFileException("Erreur lors de fonction deleteFichier: " + ex.Message)
            End If
        End Try
        m_logger.Debug("Fin de la fonction deleteFichier pour le fichier: " & nomfichier)
    End Sub

    ''' <summary>
    ''' Suppression d'un dossier Sharepoint et de son contenu
    ''' </summary>
    ''' <param name="pathDossier">Path du dossier à supprimer</param>
    Public Sub deleteDossier(ByVal pathDossier As String)
        Dim request As HttpWebRequest
        Dim restUrl As String
        Dim racineSharepoint As String
        Dim response As HttpWebResponse
        Dim clientId As String

        m_logger.Debug("Début de la fonction deleteDossier pour le dossier: " & pathDossier)

        'Permet de gérer la simple quote dans le cas d'un titre contenant une simple quote
        pathDossier = pathDossier.Replace("'", "''")

        clientId = ConfigurationManager.AppSettings("ClientId")

        racineSharepoint = ConfigurationManager.AppSettings("RacineSharepoint")
        ' A folder delete removes the folder and all of its content in one request.
        restUrl = racineSharepoint + "/GetFolderByServerRelativeUrl('" + pathDossier + "')"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)

        Try
            'Création de la WebRequest
            request = CType(WebRequest.Create(restUrl), HttpWebRequest)

            'Configuration de la WebRequest
            request.Method = "POST"
            request.Accept = "application/json;odata=verbose"
            request.ContentLength = 0
            request.Headers.Add(HttpRequestHeader.IfMatch, "*")
            request.Headers.Add("X-HTTP-Method", "DELETE")

            'Génération du Token
            m_logger.Debug("Appel de la fonction getToken")
            request.Headers.Add("Authorization", "Bearer " + getToken())

            'Set the reponse for the request
            response = CType(request.GetResponse(), HttpWebResponse)
            response.Close()
        Catch ex As Exception

            ' The not-found case is recognized from the message text, the same way as in
            ' deleteFichier.
            If ex.Message.Contains("404") Then
                m_logger.[Error]("Erreur lors de la fonction deleteDossier", ex)
                Throw New SharepointHttp404Exception("Erreur lors de fonction deleteDossier: " + ex.Message)
            Else
                m_logger.[Error]("Erreur lors de la fonction deleteDossier", ex)
                Throw New DeleteFolderSharePointFileException("Erreur lors de fonction deleteDossier: " + ex.Message)
            End If
        End Try
        m_logger.Debug("Fin de la fonction deleteDossier pour le dossier: " & pathDossier)
    End Sub

    ''' <summary>
    ''' Retourne la liste des dossiers SharePoint présents dans le dossier SharePoint passé en paramètre.
    ''' </summary>
    ''' <param name="adresse">Adresse du dossier dans lequel chercher les dossiers</param>
    ''' <returns>Liste d'objets dossiers</returns>
    Private Function getListeDossiersSharepoint(ByVal adresse As String) As ObjetSharepointList
        ' Unlike getListeDossiersFichiersSharepoint, this leaves UniqueID, ParentID, NiveauObj,
        ' DateModification and Taille unset.
        Dim doXml As XmlDocument
        Dim noeudXml As XmlNodeList
        Dim elemXml As XmlElement
        Dim nodeXml As XmlNode
        Dim restUrl As String
        Dim objlstDossiers As New ObjetSharepointList

        m_logger.Debug("Début de la fonction getListeDossiersSharepoint pour l'adresse: " & adresse)

        restUrl = adresse + "/Folders"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)
        m_logger.Debug("Appel de la fonction getRequeteHTTP")
        doXml = getRequeteHTTP(restUrl)


        noeudXml = doXml.DocumentElement.GetElementsByTagName("m:properties")
        For Each elemXml In noeudXml
            Dim objDossier As New ObjetSharePoint
            nodeXml = elemXml.GetElementsByTagName("d:Name")(0)
            ' The library's "Forms" folder is excluded from every listing in this class.
            If (nodeXml.InnerText <> "Forms") Then
                objDossier.Titre = nodeXml.InnerText
                objDossier.NumeroIcone = "dossiervert"
                objDossier.Type = "Dossier"

                nodeXml = elemXml.GetElementsByTagName("d:ServerRelativeUrl")(0)
                ' The private field is set directly because getMetadataSharePoint reads
                ' RelativeUrl to build its request.
                objDossier.m_relativeUrl = nodeXml.InnerText

                getMetadataSharePoint(objDossier)
                objlstDossiers.Add(objDossier)

                nodeXml = elemXml.GetElementsByTagName("d:ItemCount")(0)

            End If
        Next

        Return objlstDossiers

    End Function

    ''' <summary>
    ''' Retourne la liste des fichiers SharePoint présents dans le dossier SharePoint passé en paramètre.
    ''' </summary>
    ''' <param name="adresse">Adresse du dossier dans lequel chercher les fichiers</param>
    ''' <returns>Liste d'objets fichiers</returns>
    Private Function getListeFichiersSharepoint(ByVal adresse As String) As ObjetSharepointList
        Dim doXml As XmlDocument
        Dim noeudXml As XmlNodeList
        Dim elemXml As XmlElement
        Dim nodeXml As XmlNode
        Dim restUrl As String
        Dim objlstFichiers As New ObjetSharepointList

        m_logger.Debug("Début de la fonction getListeFichiersSharepoint pour l'adresse: " & adresse)

        restUrl = adresse + "/Files"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)
        m_logger.Debug("Appel de la fonction getRequeteHTTP")
        doXml = getRequeteHTTP(restUrl)

        noeudXml = doXml.DocumentElement.GetElementsByTagName("m:properties")
        For Each elemXml In noeudXml
            Dim objFichier As New ObjetSharePoint
            nodeXml = elemXml.GetElementsByTagName("d:Name")(0)
            ' The same "Forms" name check also applies to files.
            If (nodeXml.InnerText <> "Forms") Then
                objFichier.Titre = nodeXml.InnerText
                objFichier.NumeroIcone = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetFileIconNumber(GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetExtension(objFichier.Titre))
                objFichier.Type = "Fichier"

                nodeXml = elemXml.GetElementsByTagName("d:ServerRelativeUrl")(0)
                objFichier.m_relativeUrl = nodeXml.InnerText

                getMetadataSharePoint(objFichier)


                objlstFichiers.Add(objFichier)
            End If
        Next

        Return objlstFichiers

    End Function

    ''' <summary>
    ''' Retourne la liste des dossiers et fichiers SharePoint présents dans le dossier SharePoint passé en paramètre.
    ''' </summary>
    ''' <param name="adresse">Adresse du dossier dans lequel chercher les dossiers et fichiers</param>
    ''' <returns>Liste d'objets dossiers et fichiers</returns>
    Private Function getListeDossiersFichiersSharepoint(ByVal adresse As String) As ObjetSharepointList
        Dim doXml As XmlDocument
        Dim noeudXml As XmlNodeList
        Dim elemXml As XmlElement
        Dim nodeXml As XmlNode
        Dim restUrl As String
        Dim objlstDossiersFichiers As New ObjetSharepointList

        m_logger.Debug("Début de la fonction getListeDossiersFichiersSharepoint pour l'adresse: " & adresse)

        ' Folders and files of the root are fetched in one request through $expand.
        restUrl = adresse + "?$expand=Folders,Files"
        m_logger.Debug("Valeur de la variable restUrl: " & restUrl)
        m_logger.Debug("Appel de la fonction getRequeteHTTP")
        doXml = getRequeteHTTP(restUrl)

        ' "entry" has no prefix because it is in the Atom default namespace. Only descendants of
        ' the root element are returned, so the root entry itself is not listed.
        noeudXml = doXml.DocumentElement.GetElementsByTagName("entry")
        For Each elemXml In noeudXml
            Dim objDossierFichier As New ObjetSharePoint
            nodeXml = elemXml.GetElementsByTagName("d:Name")(0)

            ' A '#' or '%' in any title aborts the whole listing with
            ' InvalidSharePointTitleException. No partial list is returned.
            If (nodeXml.InnerText <> "Forms") Then
                'Vérification du titre importée depuis Sharepoint
                If ValidSharepointObjectTitle(nodeXml.InnerText) = False Then
                    Throw New InvalidSharePointTitleException("Erreur lors de fonction getListeDossiersFichiersSharepoint.Titre invalide: " + nodeXml.InnerText)
                End If
                objDossierFichier.Titre = nodeXml.InnerText

                nodeXml = elemXml.GetElementsByTagName("d:ServerRelativeUrl")(0)
                objDossierFichier.RelativeUrl = nodeXml.InnerText

                nodeXml = elemXml.GetElementsByTagName("d:UniqueId")(0)
                objDossierFichier.UniqueID = (nodeXml.InnerText)

                nodeXml = elemXml.GetElementsByTagName("d:TimeCreated")(0)
                ' CDate parses with the current culture. The value stored in DateModification is
                ' the creation time, formatted as a short date in the server culture.
                Dim dateCreation As Date = CDate(nodeXml.InnerText)
                objDossierFichier.DateModification = dateCreation.ToShortDateString

                nodeXml = elemXml.GetElementsByTagName("d:ItemCount")(0)

                ' Only folder entries carry d:ItemCount. Its absence is what classifies an entry
                ' as a file.
                If (nodeXml Is Nothing) Then
                    objDossierFichier.NumeroIcone = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetFileIconNumber(GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetExtension(objDossierFichier.Titre))
                    objDossierFichier.Type = "Fichier"
                    nodeXml = elemXml.GetElementsByTagName("d:Length")(0)
                    ' Taille is an Integer. A length above 2,147,483,647 bytes makes CInt throw
                    ' OverflowException.
                    objDossierFichier.Taille = CInt(nodeXml.InnerText)
                    ' Top-level items have no parent, and they keep NiveauObj 0 from the
                    ' parameterless constructor.
                    objDossierFichier.ParentID = String.Empty

                    getMetadataSharePoint(objDossierFichier)

                    objlstDossiersFichiers.Add(objDossierFichier)
                Else
                    objDossierFichier.NumeroIcone = "dossiervert"
                    objDossierFichier.Type = "Dossier"
                    objDossierFichier.ParentID = String.Empty

                    getMetadataSharePoint(objDossierFichier)

                    objlstDossiersFichiers.Add(objDossierFichier)
                    ' A folder reporting "0" items is not queried again, which saves one request
                    ' per empty folder.
                    If (nodeXml.InnerText <> "0") Then
                        m_logger.Debug("Fin de la fonction getContenuDossier pour le dossier: " & objDossierFichier.Titre)
                        ' The folder is added before its contents. The list is therefore in
                        ' depth-first pre-order, and the indentation in getListeObjetsSharePoint
                        ' relies on that order.
                        For Each objSharePoint As ObjetSharePoint In getContenuDossier(objDossierFichier.RelativeUrl, objDossierFichier.Titre, objDossierFichier.UniqueID, niveau)
                            objlstDossiersFichiers.Add(objSharePoint)
                        Next
                    End If
                End If
            End If
        Next

        Return objlstDossiersFichiers

    End Function

    ''' <summary>
    ''' Retourne la liste des dossiers et fichiers SharePoint présents dans le dossier SharePoint passé en paramètre.
    ''' </summary>
    ''' <param name="pathObjet">Adresse du dossier dans lequel chercher les dossiers et fichiers</param>
    ''' <returns>Liste d'objets dossiers et fichiers</returns>
    Private Function getContenuDossier(ByVal pathObjet As String, ByVal nomDossier As String, ByVal parentId As String, ByVal niveau As Integer) As ObjetSharepointList
        ' Recursive. Every folder costs one listing request, and every item costs one metadata
        ' request and one token request per call.
        Dim doXml As XmlDocument
        Dim noeudXml As XmlNodeList
        Dim elemXml As XmlElement
        Dim nodeXml As XmlNode
        Dim restUrl As String
        Dim objlstDossiersFichiers As New ObjetSharepointList

        m_logger.Debug("Début de la fonction getContenuDossier pour le dossier: " & nomDossier)

        'Permet de gérer la simple quote dans le cas d'un titre contenant une simple quote
        pathObjet = pathObjet.Replace("'", "''")

        m_logger.Debug("Valeur de la variable pathObjet: " & pathObjet)

        ' pathObjet had its quotes doubled just above, before it was placed in the OData literal.
        restUrl = ConfigurationManager.AppSettings("RacineSharepoint") + "/GetFolderByServerRelativeUrl('" + pathObjet + "')?$expand=Folders,Files"
        m_logger.Debug("Appel de la fonction getRequeteHTTP avec restUrl: " & restUrl)

        doXml = getRequeteHTTP(restUrl)

        ' The depth rises once per call, before the loop, so all children share their parent's
        ' depth + 1. For example, the root contents are at 0, the first subfolder's contents at 1,
        ' and the next level at 2. niveau is ByVal, so the caller's value is unchanged.
        niveau = niveau + 1

        noeudXml = doXml.DocumentElement.GetElementsByTagName("entry")
        For Each elemXml In noeudXml
            m_logger.Debug("Début de la boucle sur le contenu du dossier: " & nomDossier)
            Dim objDossierFichier As New ObjetSharePoint
            nodeXml = elemXml.GetElementsByTagName("d:Name")(0)

            If (nodeXml.InnerText <> "Forms") Then
                'Vérification du titre importée depuis Sharepoint
                If ValidSharepointObjectTitle(nodeXml.InnerText) = False Then
                    Throw New InvalidSharePointTitleException("Erreur lors de fonction getContenuDossier.Titre invalide: " + nodeXml.InnerText)
                End If
                objDossierFichier.Titre = nodeXml.InnerText

                nodeXml = elemXml.GetElementsByTagName("d:ServerRelativeUrl")(0)
                objDossierFichier.RelativeUrl = nodeXml.InnerText

                nodeXml = elemXml.GetElementsByTagName("d:UniqueId")(0)
                objDossierFichier.UniqueID = nodeXml.InnerText

                nodeXml = elemXml.GetElementsByTagName("d:TimeCreated")(0)
                Dim dateCreation As Date = CDate(nodeXml.InnerText)
                objDossierFichier.DateModification = dateCreation.ToShortDateString

                nodeXml = elemXml.GetElementsByTagName("d:ItemCount")(0)

                objDossierFichier.NiveauObj = niveau
                If (nodeXml Is Nothing) Then
                    objDossierFichier.NumeroIcone = GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetFileIconNumber(GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils.GetExtension(objDossierFichier.Titre))
                    objDossierFichier.Type = "Fichier"

                    nodeXml = elemXml.GetElementsByTagName("d:Length")(0)
                    objDossierFichier.Taille = CInt(nodeXml.InnerText)

                    ' Children point to the UniqueId of the folder passed in. Grid rows can
                    ' rebuild the hierarchy from that link.
                    objDossierFichier.ParentID = parentId
                    getMetadataSharePoint(objDossierFichier)

                    objlstDossiersFichiers.Add(objDossierFichier)
                Else
                    objDossierFichier.NumeroIcone = "dossiervert"
                    objDossierFichier.Type = "Dossier"
                    objDossierFichier.ParentID = parentId
                    getMetadataSharePoint(objDossierFichier)

                    objlstDossiersFichiers.Add(objDossierFichier)
                    ' Recursion passes the already incremented niveau, so grandchildren get the
                    ' parent's depth + 2.
                    If (nodeXml.InnerText <> "0") Then
                        m_logger.Debug("Appel de la fonction getContenuDossier du sous-dossier: " & objDossierFichier.Titre)

                        For Each objSharePoint As ObjetSharePoint In getContenuDossier(objDossierFichier.RelativeUrl, objDossierFichier.Titre, objDossierFichier.UniqueID, niveau)
                            objlstDossiersFichiers.Add(objSharePoint)
                        Next
                    End If
                End If
            End If

        Next

        m_logger.Debug("Fin de la boucle sur le contenu du dossier: " & nomDossier)

        Return objlstDossiersFichiers
    End Function

    ''' <summary>
    ''' Obtiens les métadonnées d'un objet SharePoint et les ajoutes à l'objet Sharepoint passé en paramètre.
    ''' </summary>
    ''' <param name="objSharepoint">Objet Sharepoint dont les métadonnées doivent être extraites</param>
    Private Sub getMetadataSharePoint(ByRef objSharepoint As ObjetSharePoint)
        ' Type must be "Fichier" or "Dossier" before the call, and RelativeUrl must contain a "/".
        ' Results are written into objSharepoint.
        Dim doMetadataXml As XmlDocument
        Dim noeudMetadataXml As XmlNodeList
        Dim nodeMetadataXml As XmlNode
        Dim restUrl As String = String.Empty
        Dim racineSharepoint As String
        Dim urlSharepoint As String
        Dim nameSharepoint As String

        m_logger.Debug("Début de la fonction getMetadataSharePoint")


        'On récupère la racine du path SharePoint menant aux objets à afficher.
        racineSharepoint = ConfigurationManager.AppSettings("RacineSharepoint")
        m_logger.Debug("Valeur de la clé RacineSharepoint: " & racineSharepoint)

        'Ajout des métadonnées
        urlSharepoint = objSharepoint.RelativeUrl
        ' With RelativeUrl "/sites/s/Docs/A/b.pdf" this gives "/b.pdf", slash included. The next
        ' line then leaves the parent path "/sites/s/Docs/A".
        nameSharepoint = urlSharepoint.Substring(urlSharepoint.LastIndexOf("/"))
        urlSharepoint = urlSharepoint.Substring(0, urlSharepoint.Length - nameSharepoint.Length)
        urlSharepoint = urlSharepoint.Replace("'", "''")

        'Gestion de la validation des métadonnées
        nameSharepoint = objSharepoint.Titre
        ' The item name sent to the server is taken from Titre, not from the URL. Any "&nbsp;"
        ' indentation is stripped so the name matches the stored one.
        nameSharepoint = nameSharepoint.Replace("&nbsp;", String.Empty)
        nameSharepoint = nameSharepoint.Replace("'", "''")
        If objSharepoint.Type = "Fichier" Then
            restUrl = racineSharepoint + "/GetFolderByServerRelativeUrl('" + urlSharepoint + "')" + "/Files('" + nameSharepoint + "')/ListItemAllFields"
            m_logger.Debug("Valeur de la variable restUrl: " & restUrl)
        ElseIf objSharepoint.Type = "Dossier" Then
            restUrl = racineSharepoint + "/GetFolderByServerRelativeUrl('" + urlSharepoint + "')" + "/Folders('" + nameSharepoint + "')" + "/ListItemAllFields"
            m_logger.Debug("Valeur de la variable restUrl: " & restUrl)
        End If

        m_logger.Debug("Appel de la fonction getRequeteHTTP")
        doMetadataXml = getRequeteHTTP(restUrl)
        noeudMetadataXml = doMetadataXml.DocumentElement.GetElementsByTagName("m:properties")
        ' Each missing metadata field appends its own code to ValidationMessage. The codes are
        ' separated by ";", so missing UniteAdm and Etat gives "4;6".
        For Each nodeXml As XmlElement In noeudMetadataXml
            'Récupération des métadonnées
            nodeMetadataXml = nodeXml.GetElementsByTagName("d:DossierClass")(0)
            If nodeMetadataXml Is Nothing Then
                If String.IsNullOrEmpty(objSharepoint.ValidationMessage) Then
                    objSharepoint.ValidationMessage = "2"
                Else
                    objSharepoint.ValidationMessage = objSharepoint.ValidationMessage & ";2"
                End If
            Else
                objSharepoint.DossierClass = nodeMetadataXml.InnerText
            End If

            ' When the field is missing, UniteAdm stays Nothing, and the unit filter in
            ' getListeObjetsSharePoint then drops the item.
            nodeMetadataXml = nodeXml.GetElementsByTagName("d:UniteAdm")(0)
            If nodeMetadataXml Is Nothing Then
                If String.IsNullOrEmpty(objSharepoint.ValidationMessage) Then
                    objSharepoint.ValidationMessage = "4"
                Else
                    objSharepoint.ValidationMessage = objSharepoint.ValidationMessage & ";4"
                End If
            Else
                objSharepoint.UniteAdm = nodeMetadataXml.InnerText
            End If

            nodeMetadataXml = nodeXml.GetElementsByTagName("d:Exemplaire")(0)
            If nodeMetadataXml Is Nothing Then
                If String.IsNullOrEmpty(objSharepoint.ValidationMessage) Then
                    objSharepoint.ValidationMessage = "5"
                Else
                    objSharepoint.ValidationMessage = objSharepoint.ValidationMessage & ";5"
                End If
            Else
                objSharepoint.Exemplaire = nodeMetadataXml.InnerText
            End If

            nodeMetadataXml = nodeXml.GetElementsByTagName("d:Etat")(0)
            If nodeMetadataXml Is Nothing Then
                If String.IsNullOrEmpty(objSharepoint.ValidationMessage) Then
                    objSharepoint.ValidationMessage = "6"
                Else
                    objSharepoint.ValidationMessage = objSharepoint.ValidationMessage & ";6"
                End If
            Else
                objSharepoint.Etat = nodeMetadataXml.InnerText
            End If

            nodeMetadataXml = nodeXml.GetElementsByTagName("d:NiveauConf")(0)
            If nodeMetadataXml Is Nothing Then
                If String.IsNullOrEmpty(objSharepoint.ValidationMessage) Then
                    objSharepoint.ValidationMessage = "7"
                Else
                    objSharepoint.ValidationMessage = objSharepoint.ValidationMessage & ";7"
                End If
            Else
                objSharepoint.NiveauConf = nodeMetadataXml.InnerText
            End If

            ' Subdivision is optional. It adds no validation code and becomes an empty string when
            ' missing.
            nodeMetadataXml = nodeXml.GetElementsByTagName("d:Subdivision")(0)
            If nodeMetadataXml Is Nothing Then
                objSharepoint.Subdivision = String.Empty
            Else
                objSharepoint.Subdivision = nodeMetadataXml.InnerText
            End If
        Next

        m_logger.Debug("Fin de la fonction getMetadataSharePoint")
    End Sub

    ''' <summary>
    ''' Retourne le document XML obtenu suite au retour de l'exécution d'une requête Web passée en paramètre
    ''' </summary>
    ''' <param name="restUrl">Requête à exécuter</param>
    ''' <returns>Document XML obtenu suite au retour de la requête Web</returns>
    Private Function getRequeteHTTP(ByVal restUrl As String) As XmlDocument
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim reader As StreamReader
        ' doXml is created before the Try, so this function either returns it or throws. It never
        ' returns Nothing.
        Dim doXml As XmlDocument = New XmlDocument()
        Dim racineSharepoint As String

        m_logger.Debug("Début de la fonction getRequeteHTTP")
        racineSharepoint = ConfigurationManager.AppSettings("RacineSharepoint")
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            'Création de la WebRequest
            request = CType(WebRequest.Create(restUrl), HttpWebRequest)

            'Configuration de la WebRequest
            request.Method = "GET"
            ' The Atom format is required because every caller looks up "entry", "m:properties"
            ' and "d:..." by their prefixed names. GetElementsByTagName matches the qualified
            ' name, so other prefixes would find nothing.
            request.Accept = "application/atom+xml"
            request.ContentType = "application/atom+xml;type=entry"

            'Génération du Token
            m_logger.Debug("Appel de la fonction getToken")
            request.Headers.Add("Authorization", "Bearer " + getToken())

            'Set the reponse for the request
            response = CType(request.GetResponse(), HttpWebResponse)

            'Get the stream containing the response from the response object
            reader = New StreamReader(request.GetResponse().GetResponseStream)

            'Write response to a XmlDocument
            doXml.XmlResolver = Nothing
            ' XmlResolver was cleared just above, so no DTD or external entity is fetched while
            ' the response loads.
            doXml.LoadXml(reader.ReadToEnd)
            reader.Close()
            response.Close()

        Catch ex As Exception
            ' "401" is tested before "400", and both are tested on the message text. A message
            ' containing both maps to the 401 exception.
            If ex.Message.Contains("401") Then
                m_logger.Error("Erreur lors de fonction getRequeteHTTP ", ex)
                Throw New SharepointHttp401Exception("Erreur lors de fonction getRequeteHTTP: " + ex.Message)
            ElseIf ex.Message.Contains("400") Then
                m_logger.Error("Erreur lors de fonction getRequeteHTTP ", ex)
                Throw New SharepointHttp400Exception("Erreur lors de fonction getRequeteHTTP: " + ex.Message)
            Else
                m_logger.Error("Erreur lors de fonction getRequeteHTTP ", ex)
                ' The generic rethrow keeps the message and the inner exception, not the original
                ' exception object.
                Throw New Exception("Erreur lors de fonction getRequeteHTTP:" + ex.Message, ex.InnerException)
            End If
        End Try

        Return doXml
    End Function

    ''' <summary>
    ''' Retourne un token permettant de passer outre les restrictions sur l'authentification du compte de service dans Sharepoint.
    ''' </summary>
    ''' <returns>Token permettant de passer outre les restrictions sur l'authentification</returns>
    Private Function getToken() As String
        ' This requests a client-credentials token from the access control service each time it is
        ' called. No token is cached.
        m_logger.Debug("Début de la fonction getToken")
        Dim clientId As String
        Dim clientSecret As String
        Dim tenantId As String
        Dim ressource As String
        Dim siteDomain As String
        Dim token As String

        ' Every value is URL-encoded because it goes into a form-encoded body.
        clientId = HttpUtility.UrlEncode(ConfigurationManager.AppSettings("ClientId"))
        m_logger.Debug("Valeur de clé ClientId : " + System.Configuration.ConfigurationManager.AppSettings("ClientId"))

        clientSecret = HttpUtility.UrlEncode(ConfigurationManager.AppSettings("ClientSecret"))
        ' The secret itself is never written to the log.
        m_logger.Debug("Valeur de clé ClientSecret : ********")

        tenantId = HttpUtility.UrlEncode(ConfigurationManager.AppSettings("TenantId"))
        m_logger.Debug("Valeur de clé TenantId : " + System.Configuration.ConfigurationManager.AppSettings("TenantId"))

        ressource = HttpUtility.UrlEncode(ConfigurationManager.AppSettings("Resource"))
        m_logger.Debug("Valeur de clé Resource : " + System.Configuration.ConfigurationManager.AppSettings("Resource"))

        siteDomain = HttpUtility.UrlEncode(ConfigurationManager.AppSettings("SiteDomain"))
        m_logger.Debug("Valeur de clé SiteDomain : " + System.Configuration.ConfigurationManager.AppSettings("SiteDomain"))

        Try
            'Création de la WebRequest
            Dim request = CType(WebRequest.Create("https://accounts.accesscontrol.windows.net/" + tenantId + "/tokens/OAuth/2"), HttpWebRequest)

            'Configuration de la WebRequest
            request.ContentType = "application/x-www-form-urlencoded"
            ' The body format must match this content type, key=value pairs joined by "&".
            request.Method = "POST"

            'On construit la Query String à partir des variables passée comme paramètres de la fonction
            Dim qString = "grant_type=client_credentials"
            ' The client id is sent as "clientId@tenantId".
            qString = qString + "&client_id=" + clientId + "@" + tenantId
            qString = qString + "&client_secret=" + clientSecret
            ' The resource is sent as "resource/siteDomain@tenantId", built from the encoded
            ' configuration values.
            qString = qString + "&resource=" + ressource + "/" + siteDomain + "@" + tenantId

            'On configure de la lenght de la query string
            Dim data = Encoding.UTF8.GetBytes(qString)
            ' ContentLength is the UTF-8 byte count, which is set before the request stream is
            ' opened.
            request.ContentLength = data.Length

            'On charge la nouvelle requête avec la query string
            Dim newStream = request.GetRequestStream()
            newStream.Write(data, 0, data.Length)
            newStream.Close()

            Dim response = CType(request.GetResponse(), HttpWebResponse)
            Dim reader = New StreamReader(request.GetResponse().GetResponseStream)
            Dim readerResponse = reader.ReadToEnd()
            reader.Close()
            response.Close()
            ' The JSON is split on commas rather than parsed. Each piece is expected to hold one
            ' "key":"value" pair, and the token value must contain no comma.
            Dim tabResponse = readerResponse.Split(",")
            For Each strReponse As String In tabResponse
                ' Only the piece that starts exactly with "access_token": is used. A space before
                ' the colon or a leading brace would not match.
                If strReponse.StartsWith(ControlChars.Quote + "access_token" + ControlChars.Quote + ":") Then
                    ' 16 is the length of "access_token":" (quote, twelve letters, quote, colon,
                    ' quote), so the value starts right after its opening quote.
                    token = strReponse.Substring(16)
                    ' This drops the last two characters, the closing quote and the closing brace.
                    ' That only holds when access_token is the final field of the response.
                    token = token.Substring(0, token.Length - 2)

                End If
            Next
            m_logger.Debug("Token obtenu")
        Catch ex As Exception
            If (ex.Message.Contains("401")) Then
                m_logger.Error("Erreur lors de fonction getToken ", ex)
                Throw New SharepointHttp401Exception("Erreur lors de fonction getToken: " + ex.Message)
            ElseIf (ex.Message.Contains("400")) Then
                m_logger.Error("Erreur lors de fonction getToken ", ex)
                Throw New SharepointHttp400Exception("Erreur lors de fonction getToken: " + ex.Message)
            Else
                m_logger.Error("Erreur lors de fonction getToken ", ex)
                Throw New Exception("Erreur lors de fonction getToken:" + ex.Message, ex.InnerException)
            End If
        End Try

        ' If no access_token piece was found, this returns Nothing, and callers send "Bearer "
        ' with an empty token.
        Return token
    End Function

    ''' <summary>
    ''' Permet de vérifier le titre d'un objet SharePoint : si le titre contient un caractère '#' il est invalide.
    ''' Cette validation a été requise suite à la découverte qu'un fichier ayant un '#' dans son titre dans SharePoint 
    ''' se faisait remplacer ses '#' par des '%23' lorsque la requête HTTP était effectuée. Lorsque le titre du fichier
    ''' contenait déjà des '%23', ceux-ci était afficher dans AlroTo tel quel, mais lors de la sélection du fichier pour
    ''' une action quelconque, le '%23' apparaissant dans le titre du fichier sous AlroTo était transformé en '##23' (Le 
    ''' caractère réservé '%' subit un second encodage '##' et '23' qui remplace le '#'.
    ''' </summary>
    ''' <param name="titre">Titre du fichier SharePoint à valider</param>
    ''' <returns>True si le titre est valide, False s'il ne l'est pas</returns>
    Public Function ValidSharepointObjectTitle(ByVal titre As String) As Boolean
        ' titre must not be Nothing. Both '#' and '%' are rejected, because either one alters the
        ' title when it passes through URL encoding.
        Dim validationResult As Boolean = True
        Dim invalidCharacters As New List(Of String)

        invalidCharacters.Add("#")
        invalidCharacters.Add("%")

        For Each invalidCharacter As String In invalidCharacters
            ' The check stops at the first forbidden character found.
            If titre.Contains(invalidCharacter) Then
                validationResult = False
                Exit For
            End If
        Next

        Return validationResult
    End Function


End Class
