Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Web
Imports System.Xml
Imports System.Runtime.InteropServices

''' <summary>
''' Publishes documents from the document store to a configured destination, which is a folder or
''' network share, an FTP server or an HTTP server that accepts PUT, and records the result.
''' GetDestination loads a destination and trims its trailing separator. DoDiffusion then dispatches
''' on the destination type to one of three private routines. Each routine expands a folder into
''' file ids through GetChildList, skips drafts and files the principal may not read, names and
''' overwrites the target, optionally resizes pictures and adds an XML metadata sidecar, logs an
''' event and emails the recipients. When the routine returns, DoDiffusion stores the last diffusion
''' date on the item and saves it. The Check methods test a destination beforehand by writing and
''' removing a GUID-named file; credentialed shares are reached through paired WNetAddConnection2
''' and WNetCancelConnection2 calls, and most network methods switch the process-wide
''' ServicePointManager protocol to TLS 1.2 unless it is SystemDefault.
''' </summary>
Public Class DiffusionUtils
    ''' <summary>
    ''' Labels for the header of the email history record built in SendEmailDiffusion; the culture
    ''' test there picks either the French constants or the _EN ones, and ECC is shared by both.
    ''' </summary>
    Private Const EFrom$ = "De : "
    Private Const EFrom_EN$ = "From : "
    Private Const ETo$ = "À : "
    Private Const ETo_EN$ = "To : "
    Private Const ECC$ = "CC : "
    Private Const ESubject$ = "Objet : "
    Private Const ESubject_EN$ = "Object : "

    ''' <summary>
    ''' Shared by all calls; SendEmailDiffusion logs SMTP failures here instead of rethrowing, and
    ''' the Check methods log the cause before throwing their own exception types.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region "Méthodes publiques"

    ''' <summary>
    ''' Rempli les informations de la destination.
    ''' </summary>
    Public Shared Function GetDestination(ByVal id As Long, ByRef objSession As Commun.DAL.DALSession) As DiffusionDestination
        Dim destObj As DiffusionDestination = Nothing
        Try
            ' The stored value is normalized in place so that every later path built as
            ' ValueDiffusion & "\" & name, or & "/" & name, has a single separator: "\\srv\out\"
            ' becomes "\\srv\out", giving "\\srv\out\a.pdf". Http destinations come back
            ' unchanged.
            destObj = DiffusionDestination.GetDiffusionDestination(id, objSession)
            Select Case destObj.Type
                Case DiffusionDestination.TypeDest.Path
                    ' ValueDiffusion must hold at least one character here; Chars(Length - 1) on
                    ' an empty string throws, and the exception reaches the caller through the
                    ' outer rethrow.
                    Dim strPath As String = destObj.ValueDiffusion
                    'Vérifier si le dernier caractère est un '\',
                    'Si oui effacer car la logique le rajoute à lors de l'utilisation du path.
                    If strPath.Chars(strPath.Length - 1) = "\" Then
                        strPath = strPath.Remove(strPath.Length - 1)
                        destObj.ValueDiffusion = strPath
                    End If
                    'Vérifier si le chemin de la destination de diffusion existe.
                    'S'il n'existe pas il faut le créer ( ce code est inutile car il y a un bug avec dotNet
                    'pour la lecture du FileLastWriteTime )
                    If String.IsNullOrEmpty(destObj.UserLogin) OrElse String.IsNullOrEmpty(destObj.UserPassword) Then
                        ' Creation is attempted only when the login or the password is missing,
                        ' that is when the share is reached with the process's own identity; a
                        ' credentialed share is connected only later, inside DoDiffusionPath, so
                        ' it is not touched here.
                        If Not Directory.Exists(destObj.ValueDiffusion) Then
                            Directory.CreateDirectory(destObj.ValueDiffusion)
                        End If
                    End If

                Case DiffusionDestination.TypeDest.FTP
                    'Vérifier si le dernier caractère est un '/',
                    'Si oui effacer car la logique le rajoute à lors de l'utilisation du path.
                    Dim strPath As String = destObj.ValueDiffusion
                    If strPath.Chars(strPath.Length - 1) = "/" Then
                        strPath = strPath.Remove(strPath.Length - 1)
                        destObj.ValueDiffusion = strPath
                    End If
                    'Vérifier si le chemin de la destination de diffusion existe.
                    'S'il n'existe pas il faut le créer
                    Dim reqFTP As FtpWebRequest = Nothing
                    Try
                        reqFTP = DirectCast(WebRequest.Create(destObj.ValueDiffusion), FtpWebRequest)
                        'Objet invalide dans l'état actuel. [SI CHEMIN DANS LE PARTAGE SOUS NIVEAU DES PARTAGE]
                        If Not String.IsNullOrEmpty(reqFTP.RequestUri.LocalPath.Replace("/", "").Trim()) Then
                            reqFTP.Credentials = New NetworkCredential(destObj.UserLogin, CryptoUtils.DecryptTripleDES(destObj.UserPassword))
                            ' KeepAlive off closes the control connection after this single
                            ' request instead of leaving it pooled for reuse.
                            reqFTP.KeepAlive = False
                            reqFTP.Method = WebRequestMethods.Ftp.MakeDirectory
                            reqFTP.GetResponse().Close()
                        End If
                    Catch ex As Exception
                        ' The error is matched on its message text. Anything mentioning a 550
                        ' reply, which servers send when the directory already exists, is
                        ' swallowed; any other failure, such as a refused login, reaches the
                        ' caller.
                        If Not ex.Message.Contains("550") Then
                            Throw
                        End If
                    Finally
                        reqFTP = Nothing
                    End Try
            End Select
        Catch ex As Exception
            Throw
        End Try


        Return destObj
    End Function
    ''' <summary>
    ''' Cette méthode se charge d'interpreter les données qui sont dans l'entity et de traiter en conséquence.
    ''' </summary>
    Public Shared Sub DoDiffusion(ByRef item As DiffusionObject, ByRef diffusionDest As DiffusionDestination, ByRef objSession As Commun.DAL.DALSession, ByRef principal As AlrotoPrincipal, resNumber As String, Optional dataStream As Stream = Nothing, Optional ByRef itemParent As DiffusionObject = Nothing)

        ' Filled through ByRef by the branch routine: the written file's last write time for a
        ' folder, the local clock after upload for FTP, and the server's Last-Modified header for
        ' HTTP. If nothing is diffused, for example an empty folder or only drafts, it stays
        ' Date.MinValue and is saved like that.
        Dim lastDiffusion As Date = Date.MinValue

        Try
            ' A type outside the three cases diffuses nothing, yet the item is still saved below
            ' with Date.MinValue as its last diffusion.
            Select Case diffusionDest.Type
                Case DiffusionDestination.TypeDest.Path
                    ' Any exception from a branch is rethrown before the history block, so the
                    ' item is saved only after the whole file list went through.
                    DoDiffusionPath(item, diffusionDest, objSession, principal, lastDiffusion, resNumber, dataStream)
                Case DiffusionDestination.TypeDest.FTP
                    DoDiffusionFTP(item, diffusionDest, objSession, principal, lastDiffusion, resNumber, dataStream)
                Case DiffusionDestination.TypeDest.Http
                    DoDiffusionHttp(item, diffusionDest, objSession, principal, lastDiffusion, resNumber, dataStream)
            End Select
        Catch ex As Exception
            Throw
        End Try

        Try
            ' With a parent given, the history goes on the parent rather than on the diffused
            ' item; because item is ByRef, the caller's variable also ends up pointing at the
            ' parent.
            If itemParent IsNot Nothing Then
                item = itemParent
            End If

            ' A destination id already stored on the item is kept; only an item with no
            ' destination yet receives this one.
            If item.IdDiffDest = 0 Then
                'La diffusion s'est bien passée, on set la destination pour sauvegarder l'historique et on sauvegarde.
                item.IdDiffDest = diffusionDest.Id
            End If

            'Set last diffusion date
            item.LastDiffusion = lastDiffusion
            ' The destination id and the date are persisted together in one save through the
            ' caller's session.
            item.Save(objSession)

            'notification pour une diffusion de dossier/association
            If item.TypeObj = GEDObjetTypes.Dossier OrElse item.TypeObj = GEDObjetTypes.DossierGID Then
                Dim folder As GEDObjet = ObjetSysteme.GetObjetSimple(item.IdObject, objSession)
                GEDObjet.UpdateViewingDate(objSession, folder)
                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Diffusion, folder.ID, Commun.GEDEntiteTypes.Document, folder.Titre, objSession)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' HTML entities are decoded before invalid characters are stripped, so an entity cannot hide
    ''' one: "a&amp;lt;b" decodes to "a&lt;b" and then loses "&lt;", giving "ab". The result names
    ''' local files as well as FTP and HTTP targets.
    ''' </summary>
    Public Shared Function FormatValidFileNameFromString(stringName As String) As String
        ' N'autoriser que des nom de fichier valides.
        Dim invalids As Char() = Path.GetInvalidFileNameChars()
        'Décodage des Entité pour le nom de fichier physique.
        stringName = HttpUtility.HtmlDecode(stringName)

        ' Each invalid character is removed, not replaced, so "Plan: v2/final" becomes "Plan
        ' v2final".
        For Each strChar As Char In invalids
            stringName = stringName.Replace(strChar.ToString(), "")
        Next

        'Trim
        stringName = stringName.Trim()

        'Espace Insécable ne passe pas dans le File.copy ou File.create
        stringName = stringName.Replace("&#160;", " ")

        'Cas spécial. Le Path validfilename ne valide pas la longueur max du fichier. On doit donc le faire à la main.
        If stringName.Length > 255 Then
            ' Keeps the first 255 characters, so an overlong name loses its tail, extension
            ' included; callers that add an extension afterwards can go past this length.
            stringName = stringName.Substring(0, 255)
        End If

        Return stringName
    End Function

    ''' <summary>
    ''' S’assure que le chemin que l’on passe est d’une longueur valide.
    ''' </summary>
    Public Shared Function TruncatePath(fullPath As String) As String
        ' Only the file-name stem is shortened, keeping the directory part and the extension, so
        ' that the whole string ends at 248 characters. The split is made at the last backslash.
        Dim maxRelativePath As Integer = 248

        If fullPath.Length > maxRelativePath Then
            Dim iIndex As Integer = fullPath.LastIndexOf("\")
            Dim directoryPath As String = fullPath.Substring(0, iIndex + 1)
            Dim fileName As String = fullPath.Substring(iIndex + 1)

            Dim fileExtension As String = Path.GetExtension(fileName)
            Dim fileNameWithoutExt As String = Path.GetFileNameWithoutExtension(fileName)

            ' Worked example: directory "C:\out\" (7 characters) and extension ".pdf" (4) leave
            ' 248 - 7 - 4 = 237 characters, so a 300-character stem is cut to 237 and the whole
            ' path is exactly 248.
            Dim maxFileLen As Integer = maxRelativePath - directoryPath.Length - fileExtension.Length

            ' When the directory and extension alone reach 248, maxFileLen is zero or negative and
            ' the stem is left untouched, so the returned path can still be longer than 248.
            If maxFileLen > 0 And fileNameWithoutExt.Length > maxFileLen Then
                fileNameWithoutExt = fileNameWithoutExt.Substring(0, maxFileLen)
            End If

            fullPath = directoryPath + fileNameWithoutExt + fileExtension
        End If

        Return fullPath

    End Function
#Region "Declaration Validation droits"
    ''' <summary> 
    ''' Structure qui contient les informations des ressources.
    ''' </summary>
    Public Structure NETRESOURCE
        ''' <summary>
        ''' Field order follows the Win32 NETRESOURCE layout, which a VB Structure keeps by default.
        ''' The strings marshal as LPTStr to match the Auto character set of the two Declare
        ''' statements, so neither the order nor the attributes may change. Only dwType and
        ''' lpRemoteName are filled by this class.
        ''' </summary>
        Public dwScope As UInteger
        Public dwType As UInteger
        Public dwDisplayType As UInteger
        Public dwUsage As UInteger
        <MarshalAs(UnmanagedType.LPTStr)>
        Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public lpProvider As String
    End Structure

    ' Define the return codes from WNetAddConnection2.
    Public Const NO_ERROR As UInteger = 0

    ' Define the type of NETRESOURCE to be connected. For our use, we 
    ' want to connect only to disk drives. There are other types.
    Public Const RESOURCETYPE_DISK As Long = 1
    ''' <summary>
    ''' Signature de l'appel à l'API Windows pour créer la connetion.
    ''' </summary>
    Declare Auto Function WNetAddConnection2 Lib "mpr.dll" (ByRef lpNetResource As NETRESOURCE, _
                    ByVal lpPassword As String, _
                    ByVal lpUserName As String, _
                    ByVal dwFlags As UInteger) As UInteger

    'The WNetCancelConnection2 prototype
    Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" _
    (ByVal lpName As String, ByVal dwFlags As UInteger, _
    ByVal fForce As Boolean) As UInteger
#End Region

#End Region

#Region "Méthodes privées"
    ''' <summary>
    ''' Se charge de faire la diffusion vers un autre path.
    ''' </summary>
    Private Shared Sub DoDiffusionPath(ByRef item As DiffusionObject, ByRef diffusionDest As DiffusionDestination, ByRef objSession As Commun.DAL.DALSession, ByRef principal As AlrotoPrincipal, ByRef lastDiffusion As Date, resNumber As String, stream As Stream)
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ' The protocol is a process-wide setting. Any explicit value other than SystemDefault
            ' is replaced by TLS 1.2 alone for every later request in the process, not only for
            ' this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If

        Dim ceDossier As Boolean
        Dim lstId As New List(Of Long)
        ' A single file is diffused directly; any other type is treated as a folder and expanded
        ' recursively. Only the folder case sets ceDossier, which is what enables the permission
        ' filter below.
        If item.TypeObj = GEDObjetTypes.Fichier Then
            lstId.Add(item.IdObject)
        Else
            ceDossier = True
            GetChildList(item.IdObject, objSession, lstId)
        End If

        ' An empty list writes nothing and leaves lastDiffusion at Date.MinValue.
        If lstId.Count > 0 Then
            'on boucle
            Dim objFile As Fichier
            Dim destinationFile As String
            Dim objDal As DAL.IObjetDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL)
            For Each id As Long In lstId
                objFile = Fichier.GetFichier(id, objSession)
                ' Drafts are skipped silently in both the file and the folder cases.
                If objFile.BrouillonFlag Then Continue For
                If ceDossier Then
                    ' Permission is checked only for files reached through a folder and only for a
                    ' non-administrator principal; with no principal at all, every non-draft file
                    ' goes through.
                    If Not principal Is Nothing AndAlso Not principal.IsAdministrator Then
                        If Not principal.HasPermissions(1, objFile, True) Then
                            Continue For
                        End If
                    End If
                End If

                ' Credential mode needs both login and password. The share is connected here and
                ' disconnected again in the Finally below for each file, not once for the whole
                ' list.
                Dim bUseNetwork As Boolean = False
                If Not String.IsNullOrEmpty(diffusionDest.UserPassword) AndAlso Not String.IsNullOrEmpty(diffusionDest.UserLogin) Then
                    bUseNetwork = True
                End If

                'Si on veut se connecter sur une ressource réseau avec des credentials.
                If bUseNetwork Then
                    Dim nr As NETRESOURCE
                    'Set l'information de la ressource où on veut se connecter
                    nr = New NETRESOURCE
                    nr.dwType = RESOURCETYPE_DISK
                    nr.lpRemoteName = diffusionDest.ValueDiffusion

                    'Connect to the shared network drive.
                    Dim result As UInteger = WNetAddConnection2(nr, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword), diffusionDest.UserLogin, NO_ERROR)
                    If result <> NO_ERROR Then
                        Throw New Exception(My.Resources.Diffusion.ErreurWNetAddConnection2 & result.ToString)
                    End If
                End If

                Try
                ' Stays empty unless file titles are used; WriteXMLFile then falls back to the
                ' stored file name for its ASSOCIEAUFICHIER entry.
                Dim titre As String = String.Empty
                ' Title naming: with resNumber "R12", title "Plan" and stored file "scan.pdf", the
                ' target is ValueDiffusion & "\R12 - Plan.pdf". GetFileNameWithoutExtension strips
                ' anything after a last dot in the title, so "Rev 1.2" becomes "Rev 1".
                If diffusionDest.UseFileTitle Then
                    titre = objFile.Titre
                    Try
                        If Not String.IsNullOrEmpty(resNumber) Then
                            titre = resNumber & " - " & titre
                        End If
                    Catch ex As Exception

                    End Try

                    Dim extension As String = Path.GetExtension(objFile.VersionCourrante.NomFichier)
                    destinationFile = TruncatePath(diffusionDest.ValueDiffusion & "\" & FormatValidFileNameFromString(Path.GetFileNameWithoutExtension(titre)) & extension)
                Else
                    ' Without titles the stored file name is kept, only cleaned of invalid
                    ' characters and shortened.
                    destinationFile = TruncatePath(diffusionDest.ValueDiffusion & "\" & FormatValidFileNameFromString(objFile.VersionCourrante.NomFichier))
                End If

                'on écrase si un fichier du même nom existe
                If File.Exists(destinationFile) Then
                    ' An existing file of the same name is removed first, so a repeated diffusion
                    ' replaces the previous copy.
                    File.Delete(destinationFile)
                End If
                Dim dataStreamToSave As Stream = Nothing

                ' ownedStream marks a stream opened here, so that only that one is closed after
                ' writing; a caller-supplied stream is left open for the caller.
                Dim ownedStream As Stream = Nothing
                If stream IsNot Nothing Then
                    dataStreamToSave = stream
                Else
                    ownedStream = GetStream(objFile, objSession)
                    dataStreamToSave = ownedStream
                End If

                ' Only pictures with the Print or Web format are resized; the JPEG result replaces
                ' the stream to write, while the target keeps the original file's extension.
                If objFile.VersionCourrante.IsPicture Then

                    If item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Print Then
                        dataStreamToSave = ChangeFormatPicPrint(dataStreamToSave)
                    ElseIf item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Web Then
                        dataStreamToSave = ChangeFormatPicWeb(dataStreamToSave)
                    End If

                End If
                WriteFileToDisk(dataStreamToSave, destinationFile)
                If ownedStream IsNot Nothing Then
                    ownedStream.Close()
                End If
                ' The date comes from the file system after writing; with a folder, the last file
                ' written wins.
                lastDiffusion = File.GetLastWriteTime(destinationFile)

                'si on a selectionné: Diffuser XML
                Dim destinationFileXML As String
                Dim sw As XmlTextWriter

                If diffusionDest.DiffuseXMLFile = True Then
                    ' The sidecar is named after the full target, e.g. "R12 - Plan.pdf.xml", and
                    ' any previous one is deleted first.
                    destinationFileXML = destinationFile & ".xml"

                    If File.Exists(destinationFileXML) Then
                        File.Delete(destinationFileXML)
                    End If

                    Dim xmlDoc As XmlDocument = WriteXMLFile(objFile, objSession, titre)
                    ' Written as indented UTF-8, two spaces per level.
                    sw = New XmlTextWriter(destinationFileXML, Encoding.UTF8)
                    sw.Formatting = Formatting.Indented
                    sw.Indentation = 2
                    xmlDoc.Save(sw)
                    sw.Close()
                End If

                ' Each file that reaches this point gets its viewing date updated and its own
                ' diffusion event logged.
                GEDObjet.UpdateViewingDate(objSession, CType(objFile, GEDObjet))
                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Diffusion, objFile.ID, Commun.GEDEntiteTypes.Document, objFile.Titre, objSession)

                ' The email is sent per file, so a folder of ten files sends ten messages. It goes
                ' out when any one of To, CC or BCC is set.
                If Not String.IsNullOrEmpty(diffusionDest.SendTo) OrElse Not String.IsNullOrEmpty(diffusionDest.CC) OrElse Not String.IsNullOrEmpty(diffusionDest.CCC) Then
                    Dim encodedmessage As String = String.Empty
                    Dim message As String = String.Empty
                    ' Two bodies are built: message, plain text kept for the history record, and
                    ' encodedmessage, the HTML actually mailed. The resource placeholders are
                    ' replaced by the file path and the general path; in the HTML version the
                    ' general link points to PortalPath when one is set, otherwise to the share.
                    If Not String.IsNullOrEmpty(diffusionDest.MessageBody) Then
                        message = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, destinationFile)
                        message = message.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, diffusionDest.ValueDiffusion)
                        ' Replacement starts again from MessageBody rather than from message, so
                        ' the plain paths already substituted do not end up unlinked in the HTML
                        ' body.
                        encodedmessage = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, HtmlLink(destinationFile))
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.ValueDiffusion))
                        Else
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.PortalPath))
                        End If
                    Else
                        ' Without a template, the plain body lists the file path and then the
                        ' destination, and the HTML body holds two links separated by a line
                        ' break.
                        message = destinationFile & vbCrLf & diffusionDest.ValueDiffusion
                        encodedmessage = HtmlLink(destinationFile)
                        encodedmessage += "<br/>"
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage += HtmlLink(diffusionDest.ValueDiffusion)
                        Else
                            encodedmessage += HtmlLink(diffusionDest.PortalPath)
                        End If
                    End If
                    SendEmailDiffusion(diffusionDest.SendTo, diffusionDest.CC, diffusionDest.CCC, diffusionDest.Subject, message, encodedmessage, objFile.ID, objSession)
                End If


                Finally
                ' Runs even when writing failed. An exception thrown here replaces any exception
                ' already leaving the Try.
                If bUseNetwork Then
                    ' Disconnect from the shared network drive.
                    Dim disconnectResult As UInteger = WNetCancelConnection2(diffusionDest.ValueDiffusion, NO_ERROR, True)
                    If disconnectResult <> NO_ERROR Then
                        Throw New Exception(My.Resources.Diffusion.ErreurWNetCancelConnection2 & disconnectResult.ToString)
                    End If
                End If
                End Try
            Next
        End If

    End Sub
    ''' <summary>
    ''' Se charge de faire la diffusion vers un autre ftp.
    ''' </summary>
    Private Shared Sub DoDiffusionFTP(ByRef item As DiffusionObject, ByRef diffusionDest As DiffusionDestination, byRef objSession As Commun.DAL.DALSession, ByRef principal As AlrotoPrincipal, ByRef lastDiffusion As Date, resNumber As String, stream As Stream)
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ' Same process-wide protocol switch as in DoDiffusionPath.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim ceDossier As Boolean
        Dim lstId As New List(Of Long)
        ' Same file or folder expansion, and the same draft and permission filters, as the folder
        ' routine.
        If item.TypeObj = GEDObjetTypes.Fichier Then
            lstId.Add(item.IdObject)
        Else
            ceDossier = True
            GetChildList(item.IdObject, objSession, lstId)
        End If

        If lstId.Count > 0 Then

            ' Read once from configuration and applied in milliseconds to every upload in the
            ' loop, as both the request timeout and the read/write timeout.
            Dim timeout As Integer = GetTimeOut()

            Dim objDal As DAL.IObjetDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL)
            For Each id As Long In lstId
                Dim objFile As Fichier = Fichier.GetFichier(id, objSession)
                If objFile.BrouillonFlag Then Continue For
                If ceDossier Then
                    If Not principal Is Nothing AndAlso Not principal.IsAdministrator Then
                        If Not principal.HasPermissions(1, objFile, True) Then
                            Continue For
                        End If
                    End If
                End If

                Dim stream1 As Stream = Nothing
                If stream1 Is Nothing Then

                    ' A caller-supplied stream takes precedence over the stored content.
                    If stream IsNot Nothing Then
                        stream1 = stream
                    Else
                        stream1 = GetStream(objFile, objSession)
                    End If
                End If
                ' The content is read fully into memory so the source can be closed before any
                ' network work and so pictures can be resized from the bytes. Closing here also
                ' closes a caller-supplied stream.
                Dim data As Byte() = AlroToUtils.BuildByteArray(stream1)
                stream1.Close()
                stream1 = Nothing

                Dim fichierDest1 As String = String.Empty
                Dim titre As String = String.Empty
                If diffusionDest.UseFileTitle Then

                    titre = objFile.Titre

                    Try
                        If Not String.IsNullOrEmpty(resNumber) Then
                            titre = resNumber & " - " & titre
                        End If
                    Catch ex As Exception
                    End Try

                    ' The previous copy is deleted before upload; DeleteFTPFile tolerates a file
                    ' that is not there.
                    DeleteFTPFile(titre, diffusionDest)
                    Dim extension As String = Path.GetExtension(objFile.VersionCourrante.NomFichier)

                    fichierDest1 = TruncatePath(diffusionDest.ValueDiffusion & "/" & FormatValidFileNameFromString(Path.GetFileNameWithoutExtension(titre)) & extension)
                Else
                    DeleteFTPFile(FormatValidFileNameFromString(objFile.VersionCourrante.NomFichier), diffusionDest)
                    fichierDest1 = TruncatePath(diffusionDest.ValueDiffusion & "/" & FormatValidFileNameFromString(objFile.VersionCourrante.NomFichier))
                End If

                ' Keeps the upload path before ".xml" is appended to fichierDest1 further down;
                ' the email uses this copy.
                Dim tempPath As String = fichierDest1

                Dim stream2 As System.IO.Stream = Nothing
                Try
                    Dim requestFile As FtpWebRequest = CType(WebRequest.Create(fichierDest1), FtpWebRequest)
                    requestFile.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
                    ' KeepAlive off closes the control connection after each upload, and binary
                    ' mode sends the bytes unchanged instead of as ASCII text.
                    requestFile.KeepAlive = False
                    requestFile.UseBinary = True
                    requestFile.Timeout = timeout
                    requestFile.ReadWriteTimeout = timeout
                    requestFile.Method = WebRequestMethods.Ftp.UploadFile
                    ' The data connection opens here. The upload completes when the request stream
                    ' is closed in the Finally, and no response is read afterwards.
                    stream2 = requestFile.GetRequestStream

                    If objFile.VersionCourrante.IsPicture Then
                        If item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Print Then
                            ' The picture is rebuilt from the buffered bytes, because the original
                            ' stream is already closed.
                            stream1 = New MemoryStream(data)
                            Dim streamResize As MemoryStream = ChangeFormatPicPrint(stream1)

                            Dim dataPic As Byte() = AlroToUtils.BuildByteArray(streamResize)
                            streamResize.Close()
                            If stream1 IsNot Nothing Then
                                stream1.Close()
                            End If
                            If stream1 IsNot Nothing Then
                                stream1 = Nothing
                            End If
                            stream2.Write(dataPic, 0, dataPic.Length)
                        ElseIf item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Web Then
                            stream1 = New MemoryStream(data)

                            Dim streamResize As MemoryStream = ChangeFormatPicWeb(stream1)

                            Dim dataPic As Byte() = AlroToUtils.BuildByteArray(streamResize)
                            streamResize.Close()
                            If stream1 IsNot Nothing Then
                                stream1.Close()
                            End If
                            If stream1 IsNot Nothing Then
                                stream1 = Nothing
                            End If
                            stream2.Write(dataPic, 0, dataPic.Length)
                        Else
                            stream2.Write(data, 0, data.Length)
                        End If
                    Else
                        stream2.Write(data, 0, data.Length)
                    End If

                    ' The local clock is used, so the stored date reflects this machine rather
                    ' than the server.
                    lastDiffusion = DateTime.Now

                Catch ex As Exception
                    Throw
                Finally
                    If stream2 IsNot Nothing Then
                        stream2.Close()
                    End If

                End Try

                Dim fichierDestXML As String

                If diffusionDest.DiffuseXMLFile = True Then
                    fichierDestXML = String.Empty
                    ' The name deleted before the XML upload is the title or the stored file name,
                    ' plus ".xml".
                    If String.IsNullOrEmpty(titre) Then
                        fichierDestXML = objFile.VersionCourrante.NomFichier & ".xml"
                    Else
                        fichierDestXML = titre & ".xml"
                    End If

                    DeleteFTPFile(fichierDestXML, diffusionDest)
                    Dim xmlDoc As XmlDocument = WriteXMLFile(objFile, objSession, titre)

                    fichierDest1 += ".xml"

                    Try
                        Dim request As FtpWebRequest = CType(WebRequest.Create(fichierDest1), FtpWebRequest)
                        request.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
                        request.KeepAlive = False
                        request.UseBinary = True
                        request.Timeout = timeout
                        request.ReadWriteTimeout = timeout
                        request.Method = WebRequestMethods.Ftp.UploadFile
                        stream2 = request.GetRequestStream
                        ' The document is serialized straight into the upload stream; closing that
                        ' stream in the Finally completes the transfer.
                        xmlDoc.Save(stream2)
                    Catch ex As Exception
                        Throw
                    Finally
                        If stream2 IsNot Nothing Then
                            stream2.Close()
                        End If
                    End Try
                End If
                ' Events and email follow the same rules as in the folder routine.
                GEDObjet.UpdateViewingDate(objSession, CType(objFile, GEDObjet))
                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Diffusion, objFile.ID, Commun.GEDEntiteTypes.Document, objFile.Titre, objSession)
                If Not String.IsNullOrEmpty(diffusionDest.SendTo) OrElse Not String.IsNullOrEmpty(diffusionDest.CC) OrElse Not String.IsNullOrEmpty(diffusionDest.CCC) Then
                    Dim encodedmessage As String = String.Empty
                    Dim message As String = String.Empty
                    If Not String.IsNullOrEmpty(diffusionDest.MessageBody) Then
                        message = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, tempPath)
                        message = message.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, diffusionDest.ValueDiffusion)

                        encodedmessage = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, HtmlLink(tempPath))
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.ValueDiffusion))
                        Else
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.PortalPath))
                        End If
                        ' Line breaks in the template become <br/> because the body is sent as
                        ' HTML.
                        encodedmessage = encodedmessage.Replace(vbCrLf, "<br/>")
                    Else
                        message = tempPath & vbCrLf & diffusionDest.ValueDiffusion
                        encodedmessage = HtmlLink(tempPath)
                        encodedmessage += "<br/>"
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage += HtmlLink(diffusionDest.ValueDiffusion)
                        Else
                            encodedmessage += HtmlLink(diffusionDest.PortalPath)
                        End If
                    End If
                    SendEmailDiffusion(diffusionDest.SendTo, diffusionDest.CC, diffusionDest.CCC, diffusionDest.Subject, message, encodedmessage, objFile.ID, objSession)
                End If

            Next
        End If

    End Sub
    ''' <summary>
    ''' Se charge de faire la diffusion vers un autre Serveur Http.
    ''' </summary>
    Private Shared Sub DoDiffusionHttp(ByRef item As DiffusionObject, ByRef diffusionDest As DiffusionDestination, ByRef objSession As Commun.DAL.DALSession, ByRef principal As AlrotoPrincipal, ByRef lastDiffusion As Date, resNumber As String, stream As Stream)
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim ceDossier As Boolean
        Dim lstId As New List(Of Long)
        If item.TypeObj = GEDObjetTypes.Fichier Then
            lstId.Add(item.IdObject)
        Else
            ceDossier = True
            GetChildList(item.IdObject, objSession, lstId)
        End If

        If lstId.Count > 0 Then

            Dim timeout As Integer = GetTimeOut()
            Dim objDal As DAL.IObjetDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL)
            ' Declared outside the loop and shared by the upload, the read-back and the XML
            ' upload; each Finally closes and clears it, so nothing stays open between files.
            Dim response As HttpWebResponse = Nothing
            For Each id As Long In lstId
                Dim objFile As Fichier = Fichier.GetFichier(id, objSession)
                If objFile.BrouillonFlag Then Continue For
                If ceDossier Then
                    If Not principal Is Nothing AndAlso Not principal.IsAdministrator Then
                        If Not principal.HasPermissions(1, objFile, True) Then
                            Continue For
                        End If
                    End If
                End If

                Dim stream1 As IO.Stream = Nothing
                If stream1 Is Nothing Then

                    If stream IsNot Nothing Then
                        stream1 = stream
                    Else
                        stream1 = GetStream(objFile, objSession)
                    End If
                End If
                ' Same buffering as the FTP routine; a caller-supplied stream is closed here as
                ' well.
                Dim data As Byte() = AlroToUtils.BuildByteArray(stream1)
                stream1.Close()
                stream1 = Nothing


                Dim fichierDest1 As String = String.Empty
                Dim titre As String = String.Empty

                ' Without titles, the URL uses the stored file name unchanged. With titles, the
                ' prefixed title is cleaned and given the stored file's extension.
                If Not diffusionDest.UseFileTitle Then
                    DeleteHttpFile(FormatValidFileNameFromString(objFile.VersionCourrante.NomFichier), diffusionDest)
                    fichierDest1 = TruncatePath(diffusionDest.ValueDiffusion & "/" + objFile.VersionCourrante.NomFichier)
                Else
                    titre = objFile.Titre

                    Try
                        If Not String.IsNullOrEmpty(resNumber) Then
                            titre = resNumber & " - " & titre
                        End If
                    Catch ex As Exception
                    End Try

                    DeleteHttpFile(FormatValidFileNameFromString(titre), diffusionDest)
                    Dim extension As String = Path.GetExtension(objFile.VersionCourrante.NomFichier)

                    fichierDest1 = TruncatePath(diffusionDest.ValueDiffusion & "/" & FormatValidFileNameFromString(Path.GetFileNameWithoutExtension(titre)) & extension)
                End If

                Dim tempPath As String = fichierDest1

                Dim stream2 As IO.Stream = Nothing

                Try
                    ' Credentials go with a PUT to the final URL. Write buffering keeps the body
                    ' in memory so the request can be resent when the server answers with an
                    ' authentication challenge.
                    Dim request As HttpWebRequest = CType(WebRequest.Create(fichierDest1), HttpWebRequest)
                    request.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
                    request.Method = WebRequestMethods.Http.Put
                    request.ContentLength = data.Length
                    request.SendChunked = True
                    request.Timeout = timeout
                    request.AllowWriteStreamBuffering = True
                    stream2 = Nothing
                    stream2 = request.GetRequestStream

                    If objFile.VersionCourrante.IsPicture Then
                        If item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Print Then
                            stream1 = New MemoryStream(data)
                            Dim streamResize As MemoryStream = ChangeFormatPicPrint(stream1)
                            Dim dataPic As Byte() = AlroToUtils.BuildByteArray(streamResize)
                            streamResize.Close()
                            If stream1 IsNot Nothing Then
                                stream1.Close()
                            End If
                            If stream1 IsNot Nothing Then
                                stream1 = Nothing
                            End If
                            stream2.Write(dataPic, 0, dataPic.Length)
                        ElseIf item.DiffusionFormatPicObj = DiffusionObject.DiffusionFormatPic.Web Then
                            stream1 = New MemoryStream(data)

                            Dim streamResize As MemoryStream = ChangeFormatPicWeb(stream1)
                            Dim dataPic As Byte() = AlroToUtils.BuildByteArray(streamResize)
                            streamResize.Close()
                            If stream1 IsNot Nothing Then
                                stream1.Close()
                            End If
                            If stream1 IsNot Nothing Then
                                stream1 = Nothing
                            End If
                            stream2.Write(dataPic, 0, dataPic.Length)
                        Else
                            stream2.Write(data, 0, data.Length)
                        End If
                    Else
                        stream2.Write(data, 0, data.Length)
                    End If


                    ' GetResponse sends the PUT; any error status raises a WebException, which
                    ' aborts the diffusion through the rethrow below.
                    response = CType(request.GetResponse(), HttpWebResponse)

                    If stream2 IsNot Nothing Then
                        stream2.Close()
                    End If
                    response.Close()
                    response = Nothing

                    ' A separate GET reads the uploaded file back only to take its Last-Modified
                    ' header as the diffusion date, so this date comes from the server.
                    Dim request2 As HttpWebRequest = CType(WebRequest.Create(fichierDest1), HttpWebRequest)
                    request2.Method = WebRequestMethods.Http.Get
                    request2.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))

                    response = CType(request2.GetResponse(), HttpWebResponse)
                    lastDiffusion = response.LastModified

                Catch ex As Exception
                    Throw
                Finally
                    If response IsNot Nothing Then
                        response.Close()
                        response = Nothing
                    End If
                End Try

                Dim fichierDestXML As String

                If diffusionDest.DiffuseXMLFile = True Then
                    fichierDestXML = String.Empty
                    If String.IsNullOrEmpty(titre) Then
                        fichierDestXML = objFile.VersionCourrante.NomFichier & ".xml"
                    Else
                        fichierDestXML = titre & ".xml"
                    End If

                    DeleteHttpFile(fichierDestXML, diffusionDest)
                    Dim xmlDoc As XmlDocument = WriteXMLFile(objFile, objSession, titre)
                    ' The XML is serialized to memory first, so its length is known for
                    ' ContentLength before the request stream opens.
                    Dim xmlData As New MemoryStream()
                    xmlDoc.Save(xmlData)

                    fichierDest1 += ".xml"

                    Try
                        Dim request As HttpWebRequest = CType(WebRequest.Create(fichierDest1), HttpWebRequest)
                        request.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
                        request.Method = WebRequestMethods.Http.Put
                        request.ContentLength = xmlData.Length
                        request.SendChunked = True
                        request.Timeout = timeout
                        request.AllowWriteStreamBuffering = True
                        stream2 = Nothing
                        stream2 = request.GetRequestStream

                        ' WriteTo copies the whole buffer whatever its position, so no rewind is
                        ' needed after Save.
                        xmlData.WriteTo(stream2)
                        response = CType(request.GetResponse(), HttpWebResponse)
                    Catch ex As Exception
                        Throw
                    Finally
                        If stream2 IsNot Nothing Then
                            stream2.Close()
                        End If
                        If response IsNot Nothing Then
                            response.Close()
                            response = Nothing
                        End If
                    End Try
                End If
                GEDObjet.UpdateViewingDate(objSession, CType(objFile, GEDObjet))
                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Diffusion, objFile.ID, Commun.GEDEntiteTypes.Document, objFile.Titre, objSession)

                If Not String.IsNullOrEmpty(diffusionDest.SendTo) OrElse Not String.IsNullOrEmpty(diffusionDest.CC) OrElse Not String.IsNullOrEmpty(diffusionDest.CCC) Then
                    Dim encodedmessage As String = String.Empty
                    Dim message As String = String.Empty
                    If Not String.IsNullOrEmpty(diffusionDest.MessageBody) Then
                        message = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, tempPath)
                        message = message.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, diffusionDest.ValueDiffusion)

                        encodedmessage = diffusionDest.MessageBody.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionFilePath, HtmlLink(tempPath))
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.ValueDiffusion))
                        Else
                            encodedmessage = encodedmessage.Replace(My.Resources.Diffusion.ChampsPredefinis_DiffusionGeneralPath, HtmlLink(diffusionDest.PortalPath))
                        End If
                        encodedmessage = encodedmessage.Replace(vbCrLf, "<br/>")
                    Else
                        message = tempPath & vbCrLf & diffusionDest.ValueDiffusion
                        encodedmessage = HtmlLink(tempPath)
                        encodedmessage += "<br/>"
                        If String.IsNullOrEmpty(diffusionDest.PortalPath) Then
                            encodedmessage += HtmlLink(diffusionDest.ValueDiffusion)
                        Else
                            encodedmessage += HtmlLink(diffusionDest.PortalPath)
                        End If
                    End If
                    SendEmailDiffusion(diffusionDest.SendTo, diffusionDest.CC, diffusionDest.CCC, diffusionDest.Subject, message, encodedmessage, objFile.ID, objSession)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Construit un lien HTML vers le chemin indiqué.
    ''' </summary>
    Private Shared Function HtmlLink(target As String) As String
        ' The target is attribute-encoded for href and HTML-encoded for the text, so an "&" or a
        ' quote in a path cannot break the markup: "\\srv\a&b" gives href='\\srv\a&amp;b' with the
        ' text "\\srv\a&amp;b".
        Return "<a href='" & HttpUtility.HtmlAttributeEncode(target) & "'>" & HttpUtility.HtmlEncode(target) & "</a>"
    End Function
    ''' <summary>
    ''' Cette fonction permet d'envoyer un courriel en fonction des informations qui sont passé.
    ''' </summary>
    ''' <param name="SendTo">Reponsable de l'objet.</param>
    Private Shared Sub SendEmailDiffusion(SendTo As String, CC As String, CCC As String, Subject As String, message As String, encodedMessage As String, idObject As Long, session As Commun.DAL.DALSession)
        ' Nothing is sent, and nothing is logged, when the object no longer exists or no
        ' ServeurSMTP setting is configured.
        Try
            If ObjetSysteme.GetObjetSimple(idObject, session) IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConfigurationManager.AppSettings("ServeurSMTP")) Then
                ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
                ' que le processus utilise TLS pour la communication.
                If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                End If
                Dim server As New SmtpClient(ConfigurationManager.AppSettings("ServeurSMTP"))
                ' PortSMTP is optional; a non-numeric value makes CInt throw, and that exception
                ' is not among those caught below.
                If ConfigurationManager.AppSettings("PortSMTP") <> "" Then server.Port = CInt(ConfigurationManager.AppSettings("PortSMTP"))
                ' Explicit credentials are used only when both the user name and the password
                ' settings are filled.
                If ConfigurationManager.AppSettings("UsernameSMTP") <> "" AndAlso ConfigurationManager.AppSettings("PasswordSMTP") <> "" Then
                    server.UseDefaultCredentials = False
                    server.Credentials = New NetworkCredential(ConfigurationManager.AppSettings("UsernameSMTP"), ConfigurationManager.AppSettings("PasswordSMTP"))
                End If

                ' SSL is turned on only for a value equal to "true" in any letter case; anything
                ' else leaves the client default.
                If ConfigurationManager.AppSettings("EnableSSL") IsNot Nothing AndAlso ConfigurationManager.AppSettings("EnableSSL").ToString().ToUpper() = "TRUE" Then
                    server.EnableSsl = True
                End If

                Dim strSubject As String = String.Empty
                Dim fromAddress As String = ConfigurationManager.AppSettings("AdresseEnvoyeur")
                Dim courriel As New MailMessage
                ' The same configured address is used as From and as Sender; a missing or
                ' malformed AdresseEnvoyeur throws when the MailAddress is built.
                courriel.From = New MailAddress(fromAddress)
                courriel.Sender = New MailAddress(fromAddress)
                ' Each field is passed as one string; MailAddressCollection.Add accepts several
                ' addresses separated by commas.
                If Not String.IsNullOrEmpty(SendTo) Then courriel.To.Add(SendTo)
                If Not String.IsNullOrEmpty(CC) Then courriel.CC.Add(CC)
                If Not String.IsNullOrEmpty(CCC) Then courriel.Bcc.Add(CCC)
                ' An empty subject falls back to the default subject resource.
                If Not String.IsNullOrEmpty(Subject) Then
                    strSubject = Subject
                Else
                    strSubject = My.Resources.Diffusion.DiffusionEMailDefaultSubject
                End If
                courriel.Subject = strSubject
                courriel.Body = encodedMessage
                courriel.IsBodyHtml = True
                server.Send(courriel)

                'put email sent in history
                Dim strculture As String = System.Globalization.CultureInfo.CurrentCulture.ToString()
                Dim sbEmailBody As New System.Text.StringBuilder
                If strculture.Contains("Fr") Then
                    sbEmailBody.Append(EFrom & vbTab & fromAddress & vbCrLf)
                    sbEmailBody.Append(ETo & vbTab & SendTo & vbCrLf)
                    sbEmailBody.Append(ECC & vbTab & CC & vbCrLf)
                    sbEmailBody.Append(ESubject & vbTab & Subject & vbCrLf + vbCrLf)
                Else
                    sbEmailBody.Append(EFrom_EN & vbTab & fromAddress & vbCrLf)
                    sbEmailBody.Append(ETo_EN & vbTab & SendTo & vbCrLf)
                    sbEmailBody.Append(ECC & vbTab & CC & vbCrLf)
                    sbEmailBody.Append(ESubject_EN & vbTab & strSubject & vbCrLf + vbCrLf)
                End If
                sbEmailBody.Append(message.ToString)

                Dim contentHtmlEmail As String = sbEmailBody.ToString
                ' Capped at 4000 characters: a 4500-character record keeps its first 4000.
                If contentHtmlEmail.Length > 4000 Then
                    contentHtmlEmail = contentHtmlEmail.Substring(0, 4000)
                End If
                ' The logged event's id links the history row to this email.
                Dim objEvent As Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.CourrielEnvoye, idObject, Commun.GEDEntiteTypes.Document, strSubject, session)

                History.AddHistoryItem(objEvent.IdEvenement, History.HistoryColumnName.Courriel, contentHtmlEmail, session)
            End If
        Catch ex As SmtpFailedRecipientException
            m_logger.Error("Erreur avec le serveur smtp lors de l'envoie du courriel" & ex.Message, ex)
        Catch ex As SmtpException
            m_logger.Error("Erreur avec le serveur smtp lors de l'envoie du courriel" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a timeout in milliseconds for the FTP and HTTP requests; the default of 5,400,000 ms
    ''' is 90 minutes. A TimeOutDiffusion setting overrides it when IsNumeric accepts it, e.g.
    ''' "600000" gives 10 minutes.
    ''' </summary>
    Private Shared Function GetTimeOut() As Integer
        'OK pour 500 mb (approximativement)
        Dim timeout As Integer = 5400000
        'Récupérer le délai de timeout dans le web config.
        If System.Configuration.ConfigurationManager.AppSettings("TimeOutDiffusion") IsNot Nothing AndAlso IsNumeric(System.Configuration.ConfigurationManager.AppSettings("TimeOutDiffusion")) Then
            Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings("TimeOutDiffusion"), timeout)
        End If

        Return timeout
    End Function

    ''' <summary>
    ''' Content comes from the database when a raw data id exists and no unique file name is set;
    ''' otherwise it is read from disk by that unique name. The caller owns the returned stream and
    ''' must close it.
    ''' </summary>
    Private Shared Function GetStream(ByRef objFile As Fichier, ByRef objSession As Commun.DAL.DALSession) As System.IO.Stream
        'on creer le Stream du fichier a diffuseur
        Dim stream1 As System.IO.Stream = Nothing

        If objFile.VersionCourrante.IdRawData > 0 AndAlso objFile.VersionCourrante.NomFichierUnique Is Nothing Then
            Dim raw As New DataFichier
            stream1 = raw.Get(objSession, objFile.VersionCourrante.IdRawData).Data
        Else
            stream1 = AlroToUtils.ReadFileFromDisk(objFile.VersionCourrante.NomFichierUnique)
        End If

        Return stream1
    End Function


    ''' <summary>
    ''' Depth-first walk: files are appended in listing order, and a subfolder's files are inserted
    ''' where the subfolder appears, so a tree A{f1, B{f2}, f3} gives f1, f2, f3. The list is
    ''' appended to, never cleared, and duplicates are not removed.
    ''' </summary>
    Public Shared Sub GetChildList(idParent As Long, objSession As Commun.DAL.DALSession, ByRef idList As List(Of Long))
        Dim liste As ParentListe
        liste = ObjetSysteme.GetEnfantListe(idParent, objSession)

        If liste.Count > 0 Then
            For Each objObjsys As ObjetSysteme In liste
                ' Types other than files and the two folder types contribute nothing.
                If objObjsys.Type = GEDObjetTypes.Fichier Then
                    idList.Add(objObjsys.ID)
                End If
                If objObjsys.Type = GEDObjetTypes.Dossier OrElse objObjsys.Type = GEDObjetTypes.DossierGID Then
                    GetChildList(objObjsys.ID, objSession, idList)
                End If
            Next
        End If
    End Sub

#Region "WNET oldCode"
    ''' <summary>
    ''' Se charge de supprimer le fichier qui est sur le serveur FTP.
    ''' </summary>
    Public Shared Sub DeleteFTPFile(filename As String, byRef diffusionDest As DiffusionDestination)
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        ' The name is appended after "/" without URL encoding, so the destination must not end
        ' with a slash, which GetDestination ensures.
        Dim tempPath As String = diffusionDest.ValueDiffusion & "/" & filename
        Dim request As FtpWebRequest = Nothing
        request = CType(WebRequest.Create(tempPath), FtpWebRequest)
        request.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
        request.KeepAlive = False

        'Utiliser un try car si on essaye, il lance une exception s'il ne le trouve pas
        Try
            ' A missing file answers with 550, which is swallowed, so deleting a file that was
            ' never uploaded raises nothing; any other error is rethrown.
            request.Method = WebRequestMethods.Ftp.DeleteFile
            request.GetResponse().Close()
        Catch ex As Exception
            If Not ex.Message.Contains("550") Then
                Throw
            End If
        Finally
            request = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Fonction qui supprime un fichier sur un SERVEUR HTTTP
    ''' </summary>
    Public Shared Sub DeleteHttpFile(filename As String, byRef diffusionDest As DiffusionDestination)

        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim tempPath As String = diffusionDest.ValueDiffusion & "/" & filename
        Dim request As HttpWebRequest = Nothing
        request = CType(WebRequest.Create(tempPath), HttpWebRequest)
        request.Credentials = New NetworkCredential(diffusionDest.UserLogin, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword))
        request.KeepAlive = False
        Try
            request.Method = "DELETE"
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            response.Close()
        Catch wex As WebException
            Dim Resultat As HttpWebResponse = CType(wex.Response, HttpWebResponse)
            ' Only a 404 answer is tolerated; a failure with no HTTP response at all, such as an
            ' unreachable host, or any other status is rethrown.
            If Resultat Is Nothing OrElse Resultat.StatusCode <> HttpStatusCode.NotFound Then
                Throw
            End If
        Catch ex As Exception
            Throw
        Finally
            request = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Se charge de supprimer le fichier qui est sur le répertoire physique.
    ''' </summary>
    Public Shared Sub DeletePathFile(filename As String, ByRef diffusionDest As DiffusionDestination)
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        ' Joined with "/", which the Windows file APIs accept as a separator in both local and UNC
        ' paths.
        Dim tempPath As String = diffusionDest.ValueDiffusion & "/" & filename
        Dim hasNetwork As Boolean = False
        Dim netConnected As Boolean = False
        If Not String.IsNullOrEmpty(diffusionDest.UserPassword) AndAlso Not String.IsNullOrEmpty(diffusionDest.UserLogin) Then
            hasNetwork = True
        End If
        Try
            If hasNetwork Then
                Dim nr As NETRESOURCE
                'Set l'information de la ressource où on veut se connecter
                nr = New NETRESOURCE
                nr.dwType = RESOURCETYPE_DISK
                nr.lpRemoteName = diffusionDest.ValueDiffusion

                'Connect to the shared network drive.
                Dim result As UInteger = WNetAddConnection2(nr, CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword), diffusionDest.UserLogin, NO_ERROR)
                If result <> NO_ERROR Then
                    netConnected = True
                    Throw New Exception(My.Resources.Diffusion.ErreurWNetAddConnection2 & result.ToString)
                End If
            End If

            ' A file that is not there is not an error.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If

        Catch ex As Exception
            Throw
        Finally
            ' netConnected is set only when the connection attempt fails, and this test skips the
            ' disconnect in that case, so WNetCancelConnection2 runs only after a successful
            ' connect.
            If hasNetwork AndAlso Not netConnected Then
                'Disconnect from the shared network drive.
                Dim result As UInteger = WNetCancelConnection2(diffusionDest.ValueDiffusion, NO_ERROR, True)
                If result <> NO_ERROR Then
                    Throw New Exception(My.Resources.Diffusion.ErreurWNetCancelConnection2 & result.ToString)
                End If
            End If
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Vérifier l’accessibilité de la destination et les droits de diffusion.
    ''' </summary>
    Public Shared Function CheckDiffusionPath(diffusionDest As DiffusionDestination, txtLogin As String, txtPassword As String, txtPath As String, objSession As DALSession) As Boolean
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim bRet As Boolean = False
        Dim pw As String = String.Empty
        Dim login As String = txtLogin
        Dim path As String = txtPath

        ' The stored encrypted password is the fallback, and a password typed in the form replaces
        ' it when it differs; the login always comes from txtLogin.
        If Not String.IsNullOrEmpty(diffusionDest.UserPassword) Then
            pw = CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword)
        End If

        If Not String.IsNullOrEmpty(txtPassword) AndAlso pw <> txtPassword Then
            pw = txtPassword
        End If
        ' Existence is checked before any connection is made, so this test runs with the process's
        ' own access to the path.
        If Not Directory.Exists(path) Then
            m_logger.Error(My.Resources.Diffusion.ErreurPathUNCNotExist)
            Throw New Commun.DAL.DiffusionDirectoryNotExist(String.Empty)
        End If

        ' Credential mode needs both a password and a login; bRet only marks that mode, since the
        ' function returns True on success regardless.
        If Not String.IsNullOrEmpty(pw) AndAlso Not String.IsNullOrEmpty(login) Then
            bRet = True
        End If

        'Si on veut se connecter sur une ressource réseau avec des credentials.
        If bRet Then
            Dim nr As NETRESOURCE
            'Set l'information de la ressource où on veut se connecter
            nr = New NETRESOURCE
            nr.dwType = RESOURCETYPE_DISK
            nr.lpRemoteName = path

            'Connect to the shared network drive.
            Dim result As UInteger = WNetAddConnection2(nr, pw, login, NO_ERROR)
            If result <> NO_ERROR Then
                m_logger.Error(My.Resources.Diffusion.ErreurWNetAddConnection2 & result.ToString)
                Throw New Commun.DAL.DiffusionConnectionLoginFailed(String.Empty)
            End If
        End If

        ' Creation du fichier test
        Dim guidTest As Guid = Guid.NewGuid
        ' A GUID name keeps the test file from colliding with existing files or with another check
        ' running at the same time.
        Dim tempPath As String = path & "/" & guidTest.ToString & ".txt"
        Try
            ' Creating and then deleting the file shows write and delete rights. Each failing
            ' stage is logged and raised as its own exception type, so the caller can tell which
            ' step failed.
            Dim fs As FileStream = File.Create(tempPath)
            ' Add text to the file.
            Dim dataTemp As Byte() = New UTF8Encoding(True).GetBytes(My.Resources.Diffusion.ContenuFichierTemp)
            fs.Write(dataTemp, 0, dataTemp.Length)
            fs.Close()
            fs.Dispose()
        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurCreationFichierTempUNC, ex)
            Throw New Commun.DAL.DiffusionCreationTempFileError(String.Empty)
        End Try

        'Delete du fichier test
        Try
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurSuppressionFichierTempUNC, ex)
            Throw New Commun.DAL.DiffusionDeleteTempFileError(String.Empty)
        End Try

        ' Disconnects only when a connection was made; a failed disconnect is also reported as its
        ' own exception type.
        If bRet Then
            'Disconnect from the shared network drive.
            Dim result As UInteger = WNetCancelConnection2(path, NO_ERROR, True)
            If result <> NO_ERROR Then
                m_logger.Error(My.Resources.Diffusion.ErreurWNetCancelConnection2 & result.ToString)
                Throw New Commun.DAL.DiffusionCancelConnectionFailed(String.Empty)
            End If
        End If
        ' Success always returns True; failures are reported by exception rather than by False.
        Return True
    End Function
    ''' <summary>
    ''' Vérifier l’accessibilité de la destination et les droits de diffusion.
    ''' </summary>
    Public Shared Function CheckDiffusionFTP(diffusionDest As DiffusionDestination, txtLogin As String, txtPassword As String, txtPath As String, objSession As DALSession) As Boolean
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim timeout As Integer = GetTimeOut()
        Dim pw As String = String.Empty
        Dim login As String = txtLogin
        Dim path As String = txtPath

        Dim tempBasePath As String = AlroToUtils.GetTemporaryFilesFolder

        ' The test content is written to a local file, rewound and read back as bytes; the local
        ' file is deleted only after the remote delete succeeded.
        Dim tempBaseStream As FileStream = File.Create(tempBasePath)
        Dim tempBaseData As Byte() = New UTF8Encoding(True).GetBytes(My.Resources.Diffusion.ContenuFichierTemp)
        tempBaseStream.Write(tempBaseData, 0, tempBaseData.Length)
        tempBaseStream.Position = 0
        Dim data As Byte() = AlroToUtils.BuildByteArray(tempBaseStream)
        tempBaseStream.Close()

        If Not String.IsNullOrEmpty(diffusionDest.UserPassword) Then
            pw = CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword)
        End If

        If Not String.IsNullOrEmpty(txtPassword) AndAlso pw <> txtPassword Then
            pw = txtPassword
        End If

        'Création du fichier de test
        Dim guidTest As Guid = Guid.NewGuid
        Dim tempPath As String = path & "/" & guidTest.ToString & ".txt"
        Dim stream1 As Stream = Nothing
        Try

            Dim request As FtpWebRequest = CType(WebRequest.Create(tempPath), FtpWebRequest)
            ' Unlike the folder check, the credentials are used even when the login or password is
            ' empty.
            request.Credentials = New NetworkCredential(login, pw)
            request.KeepAlive = False
            request.UseBinary = True
            request.Timeout = timeout
            request.ReadWriteTimeout = timeout
            request.Method = WebRequestMethods.Ftp.UploadFile
            stream1 = request.GetRequestStream
            ' The upload completes when the stream is closed in the Finally; any failure in this
            ' block becomes DiffusionCreationTempFileError.
            stream1.Write(data, 0, data.Length)

        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurCreationFichierTempFTP, ex)
            Throw New Commun.DAL.DiffusionCreationTempFileError(String.Empty)
        Finally
            If stream1 IsNot Nothing Then
                stream1.Close()
                stream1.Dispose()
            End If
        End Try

        'Effacer le fichier de test.
        Try

            ' Deleting the uploaded file shows delete rights on the server.
            Dim request As FtpWebRequest = CType(WebRequest.Create(tempPath), FtpWebRequest)
            request.Credentials = New NetworkCredential(login, pw)
            request.KeepAlive = False
            request.Method = WebRequestMethods.Ftp.DeleteFile
            request.GetResponse().Close()
            File.Delete(tempBasePath)
        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurSuppressionFichierTempFTP, ex)
            Throw New Commun.DAL.DiffusionDeleteTempFileError(String.Empty)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Vérifier l’accessibilité de la destination et les droits de diffusion.
    ''' </summary>
    Public Shared Function CheckDiffusionHttp(diffusionDest As DiffusionDestination, txtLogin As String, txtPassword As String, txtPath As String, objSession As DALSession) As Boolean
        ' Ceci est necessaire car le serveur Http utilise le port 443 (SSL) au sein du protocle Https qui demande 
        ' que le processus utilise TLS pour la communication.
        If ServicePointManager.SecurityProtocol <> SecurityProtocolType.SystemDefault Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        Dim timeout As Integer = GetTimeOut()
        Dim response As HttpWebResponse = Nothing

        Dim pw As String = String.Empty
        Dim login As String = txtLogin
        Dim path As String = txtPath
        Dim tempBasePath As String = AlroToUtils.GetTemporaryFilesFolder

        Dim tempBaseStream As FileStream = File.Create(tempBasePath)
        Dim tempBaseData As Byte() = New UTF8Encoding(True).GetBytes(My.Resources.Diffusion.ContenuFichierTemp)
        tempBaseStream.Write(tempBaseData, 0, tempBaseData.Length)
        tempBaseStream.Position = 0
        Dim data As Byte() = AlroToUtils.BuildByteArray(tempBaseStream)
        tempBaseStream.Close()

        If Not String.IsNullOrEmpty(diffusionDest.UserPassword) Then
            pw = CryptoUtils.DecryptTripleDES(diffusionDest.UserPassword)
        End If
        If Not String.IsNullOrEmpty(txtPassword) AndAlso pw <> txtPassword Then
            pw = txtPassword
        End If

        'Création du fichier de test
        Dim guidTest As Guid = Guid.NewGuid
        Dim tempPath As String = path & "/" & guidTest.ToString & ".txt"
        Dim stream1 As Stream = Nothing
        Try
            ' The check runs a PUT, then a GET to confirm the file can be read back, then a
            ' DELETE; PUT and GET failures both count as creation errors.
            Dim request As HttpWebRequest = CType(WebRequest.Create(tempPath), HttpWebRequest)
            request.Credentials = New NetworkCredential(login, pw)
            request.Method = WebRequestMethods.Http.Put
            request.ContentLength = data.Length
            request.SendChunked = True
            request.Timeout = timeout
            request.AllowWriteStreamBuffering = True
            stream1 = Nothing
            stream1 = request.GetRequestStream
            stream1.Write(data, 0, data.Length)

            response = CType(request.GetResponse(), HttpWebResponse)

            If stream1 IsNot Nothing Then
                stream1.Close()
            End If
            response.Close()
            response = Nothing


            Dim request2 As HttpWebRequest = CType(WebRequest.Create(tempPath), HttpWebRequest)
            request2.Method = WebRequestMethods.Http.Get
            request2.Credentials = New NetworkCredential(login, pw)
            response = CType(request2.GetResponse(), HttpWebResponse)

        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurCreationFichierTempHttp, ex)
            Throw New Commun.DAL.DiffusionCreationTempFileError(String.Empty)
        Finally
            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If
        End Try

        'Effacer le fichier de test.
        Try

            Dim request As HttpWebRequest = CType(WebRequest.Create(tempPath), HttpWebRequest)
            request.Credentials = New NetworkCredential(login, pw)
            request.KeepAlive = False
            request.Method = "DELETE"
            ' Any error status on DELETE raises a WebException that becomes
            ' DiffusionDeleteTempFileError, so a server refusing DELETE fails the check.
            response = CType(request.GetResponse(), HttpWebResponse)
            response.Close()
            File.Delete(tempBasePath)
        Catch ex As Exception
            m_logger.Error(My.Resources.Diffusion.ErreurSuppressionFichierTempHttp, ex)
            Throw New Commun.DAL.DiffusionDeleteTempFileError(String.Empty)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Écrire le fichier XML.
    ''' </summary>
    ''' <param name="fileName">Paramètre utilisé pour indiquer le titre du fichier correspondant
    ''' lorsque la diffusion est effectué à partir d'un dossier ou d'une sélection de fichiers.</param>
    Private Shared Function WriteXMLFile(ByRef objFile As Fichier, ByRef objSession As DALSession, fileName As String) As XmlDocument
        ' Ecrire les données XML
        Dim prefix As String = String.Empty
        ' Builds the metadata document: an XMLRELEASE root in its own prefixed namespace, an
        ' INFOSGENERALES block describing the file, and a METADONNEES block with one META entry
        ' per metadata instance. Child elements get an empty prefix and namespace, since prefix
        ' and nameSpace stay empty.
        Dim [nameSpace] As String = String.Empty
        Dim charVal As String
        Dim xslELE As XmlElement
        Dim val As String
        Dim xmlDoc As New XmlDocument
        'rajout de la balise xml
        Dim xmlDeclaration As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "no")
        xmlDoc.AppendChild(xmlDeclaration)
        'on crée l'element XMLRELEASE
        Dim xmlELE As XmlElement = xmlDoc.CreateElement("alroto", "XMLRELEASE", "http://www.docsolutions.example")
        xmlDoc.AppendChild(xmlELE)
        charVal = "INFOSGENERALES"
        val = "NULL"
        ' The literal "NULL" value tells Add_XmlElement to leave the element without text, so that
        ' it serves as a container.
        xslELE = Add_XmlElement(prefix, xmlDoc, xmlELE, charVal, val, [nameSpace])
        ' fileName is the prefixed title when titles are used; otherwise the stored file name is
        ' written. Callers pass titre, which is empty when titles are off.
        If String.IsNullOrEmpty(fileName) Then
            charVal = "ASSOCIEAUFICHIER"
            val = objFile.VersionCourrante.NomFichier
            Add_XmlElement(prefix, xmlDoc, xslELE, charVal, val, [nameSpace])
            objFile.VersionCourrante.NomFichier = val
        Else
            charVal = "ASSOCIEAUFICHIER"
            Add_XmlElement(prefix, xmlDoc, xslELE, charVal, fileName, [nameSpace])
        End If

        ' Throughout, the tag name is whichever of charVal or val the call passes fourth; the two
        ' variables swap roles from one element to the next.
        charVal = "NOSEQ"
        val = objFile.ID.ToString
        Add_XmlElement(prefix, xmlDoc, xslELE, charVal, val, [nameSpace])
        'AJOUT DOXCCLASS
        charVal = String.Empty
        ' Without a retention schedule, the NODOSSIER element is written with a single space, as
        ' Add_XmlElement does for empty values.
        If objFile.CalendrierConservation IsNot Nothing Then
            charVal = objFile.CalendrierConservation.CalendrierCodeClassComplet
        End If
        val = "NODOSSIER"
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        val = "TITRE"
        charVal = objFile.Titre
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        objFile.Titre = charVal
        charVal = "DESCRIPTION"
        val = objFile.description
        Add_XmlElement(prefix, xmlDoc, xslELE, charVal, val, [nameSpace])
        objFile.description = val
        'Ajout code unité administrative
        charVal = String.Empty
        ' An administrative unit id of zero means none and gives an element holding a single
        ' space.
        If objFile.IdUniteAdministrative <> 0 Then
            charVal = UniteAdministrative.GetUniteAdministrative(objSession, objFile.IdUniteAdministrative).Code
        End If
        val = "CODEUNITADM"
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        'Ajout nombre de version max - NBRMAXVERSIONS
        charVal = String.Empty
        Dim nbrMax As Integer
        ' A zero version count falls back to the maximum set by the file's convention; otherwise
        ' the current count is written.
        If objFile.CountVersion = 0 Then
            nbrMax = Convention.GetConvention(objFile.IdConvention, objSession).nbVersionMax
            charVal = nbrMax.ToString
        Else
            nbrMax = objFile.CountVersion
            charVal = nbrMax.ToString
        End If
        val = "NBRMAXVERSIONS"
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        charVal = String.Empty
        Dim objDate As Date
        ' DATEDOCUMENT is left blank for Date.MinValue and otherwise uses the current culture's
        ' short date format; CREELE and MODIFIELE use the culture's full format.
        If objFile.DateDuDocument > Date.MinValue Then
            objDate = objFile.DateDuDocument
            charVal = objDate.ToShortDateString
        End If

        val = "DATEDOCUMENT"
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        val = "CREELE"
        objDate = objFile.CreerLe
        charVal = objDate.ToString
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        charVal = "CREEPAR"
        val = objFile.CreerPar
        Add_XmlElement(prefix, xmlDoc, xslELE, charVal, val, [nameSpace])
        objFile.CreerPar = val
        val = "MODIFIELE"
        objDate = objFile.ModifieLe
        charVal = objDate.ToString
        Add_XmlElement(prefix, xmlDoc, xslELE, val, charVal, [nameSpace])
        charVal = "MODIFIEPAR"
        val = objFile.ModifiePar
        Add_XmlElement(prefix, xmlDoc, xslELE, charVal, val, [nameSpace])
        objFile.ModifiePar = val

        'on gere maintenant les metadonnees
        val = "METADONNEES"
        charVal = "NULL"
        Dim xslElem As XmlElement = Add_XmlElement(prefix, xmlDoc, xmlELE, val, charVal, [nameSpace])
        Dim instMetaList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, objFile.ID)
        ' INDICE numbers the META entries from 1 in the order the list returns them.
        Dim indice As Integer = 1
        For Each instMeta As InstanceMetadonnee In instMetaList
            charVal = "META"
            val = "NULL"
            Dim xsdMetaData As XmlElement = Add_XmlElement(prefix, xmlDoc, xslElem, charVal, val, [nameSpace])
            val = "NOM"
            charVal = instMeta.Nom
            Add_XmlElement(prefix, xmlDoc, xsdMetaData, val, charVal, [nameSpace])
            instMeta.Nom = charVal
            charVal = "VALEUR"
            val = instMeta.Valeur
            Add_XmlElement(prefix, xmlDoc, xsdMetaData, charVal, val, [nameSpace])
            instMeta.Valeur = val
            val = "INDICE"
            charVal = indice.ToString
            Add_XmlElement(prefix, xmlDoc, xsdMetaData, val, charVal, [nameSpace])
            indice += 1
        Next
        Return xmlDoc
    End Function
    ''' <summary>
    ''' Ajouter un élément XML à l'élément parent.
    ''' </summary>
    Private Shared Function Add_XmlElement(ByRef prefix As String, ByRef xmlDoc As XmlDocument, ByRef xmlEleSource As XmlElement, ByRef section As String, ByRef val As String, ByRef xmlns As String) As XmlElement

        'on cree l'element
        Dim xmlELE As XmlElement = xmlDoc.CreateElement(prefix, section, xmlns)
        ' The literal "NULL" gives an element with no text, used for containers. An empty or
        ' whitespace value becomes one space, so "" is written as " " rather than as an empty
        ' element, and a real value equal to "NULL" looks the same as a container.
        If val <> "NULL" Then
            'on l'injecte
            If Not String.IsNullOrEmpty(Trim(val)) Then
                xmlELE.InnerText = val
            Else
                xmlELE.InnerText = " "
            End If
        End If

        'on l'ajoute a l'element parent
        xmlEleSource.AppendChild(xmlELE)
        ' Returns the new element so callers can nest children under it.
        Return xmlELE
    End Function
#Region "Traitement des images"
    ''' <summary>
    ''' Transformer le format de l’image avant la diffusion Print.
    ''' </summary>
    Private Shared Function ChangeFormatPicPrint(streamObj As IO.Stream) As IO.MemoryStream
        ' Scales so the longer side becomes 900 pixels while keeping the aspect ratio: 3000x2000
        ' gives 900x600 and 2000x3000 gives 600x900. A square image goes through the landscape
        ' branch, and smaller images are scaled up to the same size.
        Dim img As Drawing.Image = Drawing.Image.FromStream(streamObj)
        Dim newheight = img.Height
        Dim newWidth = img.Width

        If newheight > newWidth Then
            Dim Largeur As Integer = 900
            newWidth = CInt(newWidth * Largeur / newheight)
            newheight = Largeur
        Else
            Dim Hauteur As Integer = 900
            newheight = CInt(newheight * Hauteur / newWidth)
            newWidth = Hauteur
        End If

        'creation de la tumbnail
        Dim thumb As New Bitmap(img, newWidth, newheight)
        Dim StreamResize As New IO.MemoryStream
        ' Re-encoded as JPEG whatever the source format.
        thumb.Save(StreamResize, Imaging.ImageFormat.Jpeg)
        thumb.Dispose()
        img.Dispose()

        ' Rewound so the caller reads from the first byte.
        StreamResize.Position = 0
        Return StreamResize
    End Function
    ''' <summary>
    ''' Transformer le format de l’image avant la diffusion Web.
    ''' </summary>
    Private Shared Function ChangeFormatPicWeb(streamObj As IO.Stream) As IO.MemoryStream
        ' Same scaling with 432 pixels on the longer side: 1920x1080 gives 432x243, since 1080 *
        ' 432 / 1920 = 243.
        Dim img As Drawing.Image = Drawing.Image.FromStream(streamObj)
        Dim newheight = img.Height
        Dim newWidth = img.Width

        If newheight > newWidth Then
            Dim Largeur As Integer = 432
            newWidth = CInt(newWidth * Largeur / newheight)
            newheight = Largeur
        Else
            Dim Hauteur As Integer = 432
            newheight = CInt(newheight * Hauteur / newWidth)
            newWidth = Hauteur
        End If

        'creation de la tumbnail
        Dim thumb As New Bitmap(img, newWidth, newheight)
        Dim StreamResize As New IO.MemoryStream
        thumb.Save(StreamResize, Imaging.ImageFormat.Jpeg)
        thumb.Dispose()
        img.Dispose()

        StreamResize.Position = 0
        Return StreamResize
    End Function
    ''' <summary>
    ''' Écrire le fichier sur le disque.
    ''' </summary>
    Private Shared Sub WriteFileToDisk(inputStream As IO.Stream, pathfileName As String)
        ' Create a FileStream for pathfileName file 
        ' for writing.
        Using outstream As System.IO.FileStream = New System.IO.FileStream(pathfileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            ' FileMode.Create makes the file or truncates an existing one. CopyTo reads from the
            ' input's current position, and Using closes the output even when copying fails; the
            ' input stream is left open.
            inputStream.CopyTo(outstream)
        End Using
    End Sub
#End Region
#End Region
End Class
