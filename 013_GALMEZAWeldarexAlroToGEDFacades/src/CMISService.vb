Imports System.Configuration
Imports System.Security.Principal
Imports Newtonsoft.Json

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects

Imports System.Web.Script.Serialization

''' <summary>
''' Exposes the document repository through static methods that each open their own DALSession, turn
''' the caller into an AlrotoPrincipal for a convention, test permissions and then read, create or
''' delete objects. File and folder creation share one pipeline: load the convention, take metadata
''' and the retention calendar from the parent folder, validate the unit, rule and confidentiality
''' codes, apply the state and copy settings, then save inside a transaction. That pipeline reports
''' either the new ID or a negative status code. Several reads return Nothing, an empty list or a
''' status code instead of throwing, while deletes turn domain exceptions into messages.
''' GetRepositories and GetRepository assign the shared DALFactory on GEDEntite and AbstractCommand;
''' the other methods read GEDEntite.DALFactory without setting it, so it must already be assigned
''' when they are called.
''' </summary>
Public Class CMISService

    ''' <summary>
    ''' Création d'un nouveau fichier GED
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="conventionID"></param>
    ''' <param name="folderId"></param>
    ''' <param name="filename"></param>
    ''' <param name="description"></param>
    ''' <param name="MIMEType"></param>
    ''' <param name="fileData"></param>
    ''' <param name="UACode"></param>
    ''' <param name="confidentialityLevel"></param>
    ''' <param name="documentDate"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' L'internaute qui appelle une méthode publique de cette classe, doit posséder l'autorisation de créer des documents dans le dossier ayant un Id = [folderId]
    ''' </remarks>
    Public Shared Function CreateDocument( _
        ByVal userID As String, _
        ByVal conventionID As Int64, _
        ByVal folderId As Int64, _
        ByVal filename As String, _
        ByVal description As String, _
        ByVal MIMEType As String, _
        ByVal fileData() As Byte, _
        ByVal UACode As String, _
        ByVal rulerCode As String, _
        ByVal confidentialityLevel As String, _
        ByVal documentDate As String, _
        ByVal state As String, _
        ByVal copy As String) As String

        Try

            ' Passes verifSecurity as False, so no AJOUT check is made on the target folder and -8
            ' cannot occur. The Int64 result is returned as text: the new file's ID, or -1 for a
            ' general failure, -2 for a unit conflict, -3 to -5 for invalid codes, -6 for an
            ' unknown user or -7 for an unknown convention.
            Return CMISService.AddNewFileWithSecurity(userID, conventionID, folderId, filename, description, MIMEType, fileData, UACode, rulerCode, confidentialityLevel, documentDate, state, copy, False).ToString()

        Catch ex As Exception
            ' Reached only by exceptions that escape AddNewFileWithSecurity outside its own Try
            ' block, such as a failure to open the session, because that method turns the failures
            ' it catches into negative codes.
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Création d'un nouveau dossier GED
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="conventionID"></param>
    ''' <param name="folderId"></param>
    ''' <param name="typeOfFolder"></param>
    ''' <param name="title"></param>
    ''' <param name="description"></param>
    ''' <param name="UACode"></param>
    ''' <param name="confidentialityLevel"></param>
    ''' <param name="openingDate"></param>
    ''' <param name="closingDate"></param>
    ''' <param name="financialYear"></param>
    ''' <returns></returns>
    ''' <remarks>L'internaute qui appelle une méthode publique de cette classe, doit posséder l'autorisation de créer des document dans le dossier ayant un Id = [folderId]</remarks>
    Public Shared Function AddNewFolder( _
            ByVal userID As String, _
            ByVal conventionID As Int64, _
            ByVal folderId As Int64, _
            ByVal typeOfFolder As String, _
            ByVal title As String, _
            ByVal description As String, _
            ByVal UACode As String, _
            ByVal rulerCode As String, _
            ByVal confidentialityLevel As String, _
            ByVal openingDate As String, _
            ByVal closingDate As String, _
            ByVal financialYear As String, _
            ByVal state As String, _
            ByVal copy As String) As String


        ' Like CreateDocument, passes verifSecurity as False and returns either the new folder ID
        ' or a negative status as text. There is no Try here, so exceptions raised while the
        ' session is being opened reach the caller unchanged.
        Return CMISService.AddNewFolderWithSecurity(userID, conventionID, folderId, typeOfFolder, title, description, UACode, rulerCode, confidentialityLevel, openingDate, closingDate, financialYear, state, copy, False).ToString()

    End Function

    Public Shared Sub DeleteObject(ByVal userID As String, ByVal repositoryId As Long, ByVal objectId As Long)

        ' This session is used only to read the object's type; each delete helper opens its own
        ' session.
        Dim dalSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Using (dalSession)
            Try
                ' GetObjetSimple is queried up to three times for the same ID. Both folder kinds
                ' (DossierGID and Dossier) go to the folder delete and Fichier goes to the file
                ' delete; any other type is left untouched without an error.
                If (ObjetSysteme.GetObjetSimple(objectId, dalSession).Type = GEDObjetTypes.DossierGID OrElse ObjetSysteme.GetObjetSimple(objectId, dalSession).Type = GEDObjetTypes.Dossier) Then
                    SupprimerDossier(userID, repositoryId, objectId)
                ElseIf (ObjetSysteme.GetObjetSimple(objectId, dalSession).Type = GEDObjetTypes.Fichier) Then
                    SupprimerFichier(userID, repositoryId, objectId)
                End If
            Catch ex As Exception
                ' Carries the translated messages raised by SupprimerDossier and SupprimerFichier
                ' out to the caller.
                Throw ex
            End Try
        End Using

    End Sub

    Public Shared Function GetObject(ByVal userName As String, ByVal repositoryId As Long, ByVal objectId As Long) As GEDObjet

        ' Returns the object only when it exists, is not flagged as deleted, and the caller is an
        ' administrator or holds LECTURE on it. Every other outcome, including any exception,
        ' yields Nothing, so a caller cannot tell a missing object from a refused one.
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objetToReturn As GEDObjet = Nothing
        Using (ds)
            Try
                Dim principal As AlrotoPrincipal = Nothing
                Dim convention As Convention = Convention.GetConvention(repositoryId, ds)
                ' The user name is used as given to load roles; it is not first resolved from an
                ' ID through GetAlrotoUserName.
                principal = GetAlrotoPrincipal(userName, convention, ds)

                objetToReturn = ObjetSysteme.GetObjet(objectId, ds)

                ' An object whose Supprime is "O" is hidden even from administrators, because this
                ' test comes before the permission test.
                If objetToReturn.Supprime = "O" Then
                    Return Nothing
                End If

                If principal.IsAdministrator OrElse principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, objetToReturn, True) Then
                    Return objetToReturn
                End If

            Catch ex As Exception
                ' Any failure, such as an unknown repository or object ID, is swallowed and
                ' reported as Nothing.
                Return Nothing
            End Try

            Return Nothing
        End Using

    End Function


    ''' <summary>
    ''' Récupérer la liste des conventions/dépôt qui appartient à un utilisateur
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRepositories(ByVal userID As String, ByVal hasExternalAuthentification As Boolean) As ConventionsList

        ' Both static factory slots receive the same singleton before the session opens, because
        ' OpenSession below and any command run later read them.
        Dim dalFactory As DALFactory = DALFactory.GetInstance
        GEDEntite.DALFactory = dalFactory
        AbstractCommand.DALFactory = dalFactory
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim conventionList As New ConventionsList
        Using (ds)
            'Charger toutes les conventions existantes
            Dim allConventionsList As ConventionsList = Convention.ObtenirConventionList(ds)

            'Récupérer le nom de l'utilisateur connecté
            Dim username As String = GetAlrotoUserName(userID, hasExternalAuthentification, ds)
            ' When the user ID resolves to no name, the result is an empty list rather than an
            ' error.
            If Not String.IsNullOrEmpty(username) Then
                ' A principal is built for each convention, because roles and settings are
                ' resolved against that convention. A convention is listed only when the user
                ' holds AJOUT on its root folder, so a user with LECTURE alone on that root does
                ' not see it.
                For Each convention As Convention In allConventionsList

                    'Récupérer le dossier racine de la convention 
                    Dim root As Dossier = Dossier.GetDossier(convention.DossierId, ds)

                    'Récupérer l'utilisateur connecté
                    Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(username, convention, ds)

                    'Vérifier si l'utilisateur connecté possède le droit de recherche sur le dossier root 
                    If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, root, True) Then
                        'Ajouter la convention à la liste
                        conventionList.Add(convention)
                    End If
                Next

            End If

            ' The loop has no Try around it, so an exception for any one convention propagates to
            ' the caller and no list is returned.
            Return conventionList

        End Using
    End Function


    ''' <summary>
    ''' Récupérer le dossier parent d'un objet si l'utilisateur possède le droit d'Accès et de lecture dessus
    ''' </summary>
    ''' <param name="conventionID"></param>
    ''' <param name="folderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFolderParent(ByVal conventionID As String, ByVal folderID As String) As GEDObjet

        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objetEnfant As GEDObjet = Nothing
        Dim objetParent As GEDObjet = Nothing

        Using (ds)
            Try

                ' CLng throws on a non-numeric folderID, and the exception is rethrown to the
                ' caller.
                objetEnfant = ObjetSysteme.GetObjet(CLng(folderID), ds)


                If (objetEnfant Is Nothing = False) Then
                    ' The parent is fetched only when GEDObjet.IsParentExist accepts the child's
                    ' IDParent; otherwise, and also when the child is not found, Nothing is
                    ' returned.
                    If GEDObjet.IsParentExist(objetEnfant.IDParent) Then
                        objetParent = ObjetSysteme.GetObjet(objetEnfant.IDParent, ds)
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try

            Return objetParent

        End Using


    End Function

    ''' <summary>
    ''' Retourne le contenu d'un fichier (rendition)
    ''' </summary>
    ''' <param name="conventionID"></param>
    ''' <param name="getThumbnails"></param>
    ''' <param name="fileID"></param>
    ''' <param name="filename"></param>
    ''' <param name="fileByte"></param>
    ''' <param name="mimeType"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' L'internaute qui appelle une méthode publique de cette classe, doit posséder la permission de "Lecture" ainsi que "rendition" sur un fichier ayant un Id = [fileID]
    ''' </remarks>
    Public Shared Function GetContentStream(ByVal userID As String, ByVal conventionID As Int64, _
    ByVal getThumbnails As Boolean, _
    ByVal fileID As Int64, ByRef filename As String, _
    ByRef fileByte() As Byte, ByRef mimeType As String) As Integer

        ' Status 1 means the lookup ran, even if it produced no bytes; -7 means an unknown
        ' convention, -6 a user ID that resolved to no name, and -1 an unexpected failure. Each
        ' later step runs only while the status is still 1.
        Dim returnVal As Integer = 1
        Dim convention As Convention = Nothing

        ' filename and fileByte are cleared up front, but mimeType is not, so it keeps the
        ' caller's value unless a readable version is found.
        filename = String.Empty
        fileByte = Nothing

        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Using (ds)
            Try

                ' Lookup errors are swallowed here, so an unknown conventionID ends as status -7
                ' instead of reaching the outer handler's -1.
                Try
                    convention = Convention.GetConvention(conventionID, ds)
                Catch ex As Exception
                End Try

                If convention Is Nothing Then
                    returnVal = -7
                End If

                Dim userName As String = Nothing
                ' The ID is resolved with external authentication off, so the membership users are
                ' always consulted first and the external-user mapping serves only as a fallback.
                If returnVal = 1 Then userName = GetAlrotoUserName(userID, False, ds)
                If returnVal = 1 AndAlso String.IsNullOrEmpty(userName) Then
                    returnVal = -6
                End If

                If returnVal = 1 Then

                    Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(userName, convention, ds)
                    Dim fichier As Fichier = Nothing
                    Dim miniatureStream As IO.Stream = Nothing
                    Try
                        ' Errors from here on, such as an unknown file or a storage or conversion
                        ' failure, are swallowed. They show up only as an empty fileByte and the
                        ' filename "-1" marker, while the status stays 1.
                        fichier = Fichier.GetFichier(fileID, ds)

                        ' Without LECTURE nothing is loaded, and the caller sees this only through
                        ' filename = "-1".
                        If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, fichier, True) Then
                            Dim currentVers As VersionFichier = fichier.VersionCourrante
                            filename = currentVers.NomFichier
                            mimeType = currentVers.ContentType

                            Dim data As New DataFichier
                            If getThumbnails Then
                                ' A thumbnail exists either as a database row (IdMiniature) or as
                                ' a file on disk (NomMiniatureUnique), and the row wins whenever
                                ' IdMiniature is non-zero. When neither is set, fileByte stays
                                ' Nothing and the code falls through to the full document.
                                If currentVers.IdMiniature > 0 OrElse Not String.IsNullOrEmpty(currentVers.NomMiniatureUnique) Then
                                    'in my database
                                    If currentVers.IdMiniature <> 0 Then
                                        data = data.Get(ds, currentVers.IdMiniature)
                                        fileByte = data.DataToByte

                                    Else
                                        'in my file storage
                                        miniatureStream = AlroToUtils.ReadFileFromDisk(currentVers.NomMiniatureUnique)
                                        Using miniatureStream
                                            fileByte = AlroToUtils.BuildByteArray(miniatureStream)
                                        End Using
                                    End If
                                End If
                            End If

                            ' Reached when no thumbnail was asked for or none was found. The
                            ' current version's raw content comes from the database when IdRawData
                            ' is non-zero, otherwise from disk. It is passed through
                            ' InsertDocumentProperty with the file name and file ID, so the bytes
                            ' returned are that step's output rather than the stored bytes.
                            If fileByte Is Nothing Then
                                Dim asposeConversion As New GALMEZA.ConversionWithAspose.ConversionWithAspose
                                If currentVers.IdRawData <> 0 Then
                                    data = data.Get(ds, currentVers.IdRawData)
                                    miniatureStream = asposeConversion.InsertDocumentProperty(data.Data, filename, fichier.ID, String.Empty, Nothing)
                                    Using miniatureStream
                                        fileByte = AlroToUtils.BuildByteArray(miniatureStream)
                                    End Using
                                Else
                                    ' The source stream and the converted stream are both disposed
                                    ' by nested Using blocks once the bytes have been copied out.
                                    Dim rawStream As IO.Stream = AlroToUtils.ReadFileFromDisk(currentVers.NomFichierUnique)
                                    Using rawStream
                                        miniatureStream = asposeConversion.InsertDocumentProperty(rawStream, filename, fichier.ID, String.Empty, Nothing)
                                        Using miniatureStream
                                            fileByte = AlroToUtils.BuildByteArray(miniatureStream)
                                        End Using
                                    End Using
                                End If
                            End If
                            currentVers = Nothing
                        End If
                    Catch ex As Exception
                    End Try
                    ' filename "-1" is the only sign of a failed read, because the return value is
                    ' still 1 here. For example, a file the user cannot read gives 1, filename
                    ' "-1" and fileByte Nothing, even though filename was briefly set to the
                    ' version's name.
                    If fileByte Is Nothing Then
                        filename = "-1"
                    End If
                End If

            Catch ex As Exception
                ' Only failures outside the inner Try blocks land here, such as the user-name
                ' lookup or building the principal.
                returnVal = -1
            End Try
        End Using

        Return returnVal
    End Function


    ''' <summary>
    ''' Récupérer la liste des objets parents s'il existe s'il ont des enfants
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <param name="repositoryID"></param>
    ''' <param name="folderID"></param>
    ''' <returns></returns>
    ''' <remarks>      
    ''' </remarks>
    Public Shared Function GetChildren( _
     ByVal userName As String, _
     ByVal repositoryID As String, _
     ByVal folderID As String) As DetailParentListe

        ' The list starts empty, so a caller without LECTURE on the folder receives an empty list
        ' rather than an error.
        Dim objetParentList As New DetailParentListe()

        Try

            Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
            Using (ds)
                Dim principal As AlrotoPrincipal = Nothing

                ' Int64.Parse throws on a non-numeric repository or folder ID, and the outer
                ' handler rethrows that exception.
                Dim convention As Convention = Convention.GetConvention(Int64.Parse(repositoryID), ds)
                Dim parametres As Parametres = convention.Params
                Dim objet As GEDObjet = ObjetSysteme.GetObjet(Int64.Parse(folderID), ds)
                principal = GetAlrotoPrincipal(userName, convention, ds)
                If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, objet) Then

                    ' Filtering by the principal's administrative units, confidentiality levels
                    ' and read grants, together with the convention's parameters, is left to
                    ' ObjetSysteme.GetChildren.
                    objetParentList = ObjetSysteme.GetChildren(ds, Int64.Parse(folderID), "", False, principal.SecurityUnitAdmList, principal.ConfidentialityLevelList, principal.SecurUnitAdmGrantReadList, parametres, String.Empty, String.Empty, String.Empty, False)
                End If
                ' When the convention hides denied objects for non-administrators, every child is
                ' still returned. Each child lacking LECTURE has its title replaced in place by a
                ' placeholder and keeps all its other fields. For example, three children with one
                ' unreadable give three entries, one of them titled "*** Objet non autorisé  ***".
                If Not principal.IsAdministrator AndAlso parametres.HideDeniedObjects Then
                    Dim GEDObjetList As New DetailParentListe()
                    For Each item As ObjetSysteme In objetParentList
                        If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, item) Then
                            item.Titre = "*** Objet non autorisé  ***"
                            GEDObjetList.Add(item)
                        ElseIf principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, item) Then
                            GEDObjetList.Add(item)
                        End If
                    Next
                    objetParentList = GEDObjetList
                End If


            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return objetParentList

    End Function

    ''' <summary>
    ''' Récupérer la convention/dépôt 
    ''' </summary>
    ''' <param name="repositoryID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRepository(ByVal repositoryID As String) As Convention

        ' Assigns the shared DAL factory the same way GetRepositories does, so sessions opened
        ' afterwards by the other methods use this singleton.
        Dim dalFactory As DALFactory = DALFactory.GetInstance
        GEDEntite.DALFactory = dalFactory
        AbstractCommand.DALFactory = dalFactory

        Dim convention As Convention = Nothing
        Try
            Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
            Using (ds)
                ' CLng throws on a non-numeric repositoryID, and the exception is rethrown to the
                ' caller.
                convention = Convention.GetConvention(CLng(repositoryID), ds)

            End Using


        Catch ex As Exception
            Throw ex
        End Try

        Return convention
    End Function

    ''' <summary>
    ''' Récupérer l'objet parent s'il existe si l'utilisateur possède les droits sur le dossier enfant
    ''' </summary>
    ''' <param name="conventionID"></param>
    ''' <param name="folderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetObjetParent(ByVal conventionID As String, ByVal folderID As String) As GEDObjet

        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objetEnfant As GEDObjet = Nothing
        Dim objetParent As GEDObjet = Nothing

        Using (ds)
            Try

                ' Does the same lookup as GetFolderParent: the child is read by ID, its parent
                ' only when IsParentExist accepts IDParent, and Nothing is returned when either is
                ' absent.
                objetEnfant = ObjetSysteme.GetObjet(CLng(folderID), ds)


                If (objetEnfant Is Nothing = False) Then
                    If GEDObjet.IsParentExist(objetEnfant.IDParent) Then
                        objetParent = ObjetSysteme.GetObjet(objetEnfant.IDParent, ds)
                    End If
                End If

            Catch ex As Exception
                Throw ex
            End Try

            Return objetParent

        End Using


    End Function


    ''' <summary>
    ''' Récupérer un objet GED par rapport à son path
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <param name="repositoryId"></param>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetObjectByPath(ByVal userName As String, ByVal repositoryId As Long, ByVal path As String) As GEDObjet

        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objetDoc As List(Of GEDObjet) = Nothing
        Using (ds)
            Try
                Dim principal As AlrotoPrincipal = Nothing
                Dim convention As Convention = Convention.GetConvention(repositoryId, ds)

                principal = GetAlrotoPrincipal(userName, convention, ds)

                ' The title is the text after the last "/". For "/A/B/doc.pdf", LastIndexOf gives
                ' 4 and Substring(5, 12 - 1 - 4) gives "doc.pdf"; a path without any "/" is taken
                ' whole.
                Dim Title As String = path.Substring(path.LastIndexOf("/") + 1, path.Length - 1 - path.LastIndexOf("/"))
                ' Candidates are every file, folder or GID folder in the repository with that
                ' title, so same-named objects in different folders are told apart below by
                ' rebuilding each candidate's path.
                objetDoc = ObjetSysteme.GetObjetsByTitle(repositoryId, Title, GEDObjetTypes.Fichier & "," & GEDObjetTypes.Dossier & "," & GEDObjetTypes.DossierGID, ds)
                ' When nothing matches by title and the last segment has an extension known to
                ' MimeTypesUtil, the search is retried on stored file names, so a file can be
                ' found by its file name even when its title differs.
                If objetDoc.Count = 0 AndAlso Not String.IsNullOrEmpty(MimeTypesUtil.FindExtension(Title)) Then
                    objetDoc = ObjetSysteme.GetObjetsByFilename(repositoryId, Title, ds)
                End If

                ' Unreadable candidates are skipped. For a readable one, the path is rebuilt by
                ' prefixing "/" and each ancestor's title while walking up IDParent to the
                ' convention's root folder, whose own title is left out. A missing ancestor stops
                ' the walk early.
                For Each objet As GEDObjet In objetDoc
                    If principal.IsAdministrator OrElse principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, objet, True) Then
                        Dim parentId As Long = objet.IDParent
                        Dim objectPath As String = "/" & Title
                        While parentId <> convention.DossierId
                            Dim folderEnfant As GEDObjet = ObjetSysteme.GetObjet(parentId, ds)
                            If folderEnfant IsNot Nothing Then
                                objectPath = "/" & folderEnfant.Titre & objectPath
                                parentId = folderEnfant.IDParent
                            Else
                                Exit While
                            End If
                        End While

                        ' The rebuilt path must equal the input exactly, including case and the
                        ' leading slash. With root R holding A/B/doc.pdf, only "/A/B/doc.pdf"
                        ' matches, not "A/B/doc.pdf" or "/R/A/B/doc.pdf". The first matching
                        ' candidate is returned.
                        If objectPath = path Then
                            Return objet
                        End If
                    End If
                Next objet

            Catch ex As Exception
                Throw ex
            End Try
            ' Reached when no candidate is both readable and located at the requested path.
            Return Nothing
        End Using

    End Function

    ''' <summary>
    ''' Création d'un nouveau fichier GED
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="conventionID"></param>
    ''' <param name="folderId"></param>
    ''' <param name="filename"></param>
    ''' <param name="description"></param>
    ''' <param name="MIMEType"></param>
    ''' <param name="fileData"></param>
    ''' <param name="UACode"></param>
    ''' <param name="confidentialityLevel"></param>
    ''' <param name="documentDate"></param>
    ''' <param name="state"></param>
    ''' <param name="copy"></param>
    ''' <param name="verifSecurity"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AddNewFileWithSecurity( _
       ByVal userID As String, _
       ByVal conventionID As Int64, _
       ByVal folderId As Int64, _
       ByVal filename As String, _
       ByVal description As String, _
       ByVal MIMEType As String, _
       ByVal fileData() As Byte, _
       ByVal UACode As String, _
       ByVal rulerCode As String, _
       ByVal confidentialityLevel As String, _
       ByVal documentDate As String, _
       ByVal state As String, _
       ByVal copy As String, _
       ByVal verifSecurity As Boolean) As Int64

        ' The logger is used only to record an Office metadata read failure, once the file has
        ' been saved.
        Dim log As Logger = LoggingManager.GetLogger()

        Dim user As String = Nothing
        Dim metadataInstanceList As InstanceMetadonneeList = Nothing
        Dim calendar As Calendrier = Nothing

        'ouvrir une session
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim convention As Convention = Nothing
        Dim folder As Dossier = Nothing
        Dim ruler As RegleConservation = Nothing
        Dim principal As AlrotoPrincipal = Nothing
        Dim fichier As Fichier = Nothing
        Dim fileStream As System.IO.MemoryStream = Nothing
        ' returnVal starts at 0, the Int64 default, and each step below runs only while it is
        ' still 0. The first failing step sets the final code; on success it becomes the new
        ' file's ID.
        Dim returnVal As Int64
        Dim unitAdmID As Int64
        Dim rulerID As Int64
        Dim confidentialityID As Int64
        Using (ds)
            Dim hasPattern As Boolean
            Try
                Try
                    'Obtenir la convention
                    convention = Convention.GetConvention(conventionID, ds)
                    ' Lookup errors are swallowed so that a missing convention is reported as -7.
                    ' hasPattern records IsActivationNoSeqFichier for this convention.
                    hasPattern = convention.Params.IsActivationNoSeqFichier
                Catch ex As Exception
                End Try

                'vérifier si la convention existe
                If convention Is Nothing Then returnVal = -7

                'si pas d'erreur : constituer les informations par hérédité
                If returnVal = 0 Then

                    'constituer les informations par hérédité
                    GetInfoParentFolder(userID, folderId, ds, GEDObjetTypes.Fichier, metadataInstanceList, calendar, user)

                    'verifier si le nom d'utilisateur a été modifié grâce à sa matricule
                    If String.IsNullOrEmpty(user) Then returnVal = -6
                End If

                ' The principal is built from the name that GetInfoParentFolder returns, which is
                ' the userID passed in unchanged, so userID must already be a name the role
                ' provider knows.
                If returnVal = 0 Then principal = GetAlrotoPrincipal(user, convention, ds)

                'verification de la permission de creation chez le parent
                If returnVal = 0 Then
                    If verifSecurity Then  'verifSecurity permet d'ajouter des doc via CMIS sans permissions
                        Try
                            ' When security is checked, -8 means the caller lacks AJOUT on the
                            ' target folder and a lookup error gives -1. The folder loaded here is
                            ' reused below instead of being fetched again.
                            folder = Dossier.GetDossier(folderId, ds)
                            If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, folder, True) Then returnVal = -8
                        Catch ex As Exception
                            returnVal = -1
                        End Try
                    End If
                End If

                'vérifier si les codes entrés existents
                If returnVal = 0 Then returnVal = ValidCodesExist(conventionID, UACode, rulerCode, confidentialityLevel, unitAdmID, rulerID, confidentialityID, ruler, ds, principal)


                'créer le fichier GED
                If returnVal = 0 Then

                    ' The thread principal is set before the Fichier is built and saved, so code
                    ' reading Thread.CurrentPrincipal sees this user. It is not restored
                    ' afterwards.
                    System.Threading.Thread.CurrentPrincipal = principal

                    'vérifier si le gestion de la sécurité basée sur les états est activée
                    If principal.CurrentConvention.Params.IsGenSecurOnState Then
                        ' Runs before the explicit state argument is applied, so a valid "A", "SA"
                        ' or "INA" below overrides the state chosen by state-based security.
                        SetStateInSecurityOnState(principal, calendar)
                    End If

                    'mettre à jour les infos
                    fichier = New Fichier

                    ' calen is the same object as calendar, not a copy, so the changes below land
                    ' on the calendar later given to the file. Setting calen to Nothing afterwards
                    ' only drops the alias.
                    Dim calen As Calendrier = calendar
                    'mettre à jour les données de calendrier
                    If rulerID > 0 Then
                        calen.CalendrierRegleConservation = ruler
                    ElseIf rulerID = 0 Then
                        If rulerCode IsNot Nothing AndAlso rulerCode.ToUpper = "AUCUNE" Then
                            calen.CalendrierRegleConservation = New RegleConservation()
                        End If
                    End If

                    ' The state is trimmed and upper-cased first, so " sa " maps to SEMI_ACTIF.
                    ' Unrecognised values leave the inherited or derived state unchanged.
                    If Not String.IsNullOrEmpty(state) Then
                        state = state.Trim.ToUpper
                        If state = "A" OrElse state = "SA" OrElse state = "INA" Then
                            If state = "A" Then
                                calen.Etat = EtatsCalendrier.Actif
                            ElseIf state = "SA" Then
                                calen.Etat = EtatsCalendrier.SEMI_ACTIF
                            Else
                                calen.Etat = EtatsCalendrier.Inactif
                            End If
                        End If
                    End If

                    ' Only "P" and "S", in any case, change the copy type; any other value is
                    ' ignored.
                    If Not String.IsNullOrEmpty(copy) Then
                        If copy.ToUpper = "P" Then
                            calen.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                        ElseIf copy.ToUpper = "S" Then
                            calen.TypeExemplaire = ExemplaireTypes.SECONDAIRE
                        End If
                    End If

                    calen = Nothing


                    ' When security was not checked above, the parent folder is loaded here,
                    ' because its type and calendar decide whether the file is numbered.
                    If folder Is Nothing Then
                        folder = Dossier.GetDossier(folderId, ds)
                    End If

                    'Test si le paramètrage du patterne est activé 
                    If hasPattern Then
                        'Test si l'objet est de type "dossier GID" 
                        If folder.Type = GEDObjetTypes.DossierGID Then
                            'Test si le dossierGID parent a déjà été validé 
                            If folder.CalendrierConservation IsNot Nothing AndAlso Not String.IsNullOrEmpty(folder.CalendrierConservation.NumeroSequence.Trim) Then
                                ' A GID parent that already has a sequence number turns numbering
                                ' off for the file. Files are therefore numbered only under
                                ' ordinary folders, or under GID folders that have no number yet.
                                hasPattern = False
                            End If
                        End If
                    End If

                    ' The file takes its parent, convention and author fields from the arguments.
                    ' IdUniteAdministrative is set even when it is 0, while confidentiality is set
                    ' only when a level was resolved.
                    With fichier
                        .IDParent = folderId
                        .IdConvention = conventionID
                        .Titre = filename
                        .description = description
                        .CreerPar = user
                        .ModifiePar = user

                        .IdUniteAdministrative = unitAdmID

                        ' A document date is kept only when it parses and differs from
                        ' Date.MinValue, so "0001-01-01" or "n/a" leaves DateDuDocument unset.
                        If IsDate(documentDate) AndAlso Date.Compare(CDate(documentDate), Date.MinValue) <> 0 Then
                            .DateDuDocument = CDate(documentDate)
                        End If

                        If confidentialityID > 0 Then .IdConfidentiality = confidentialityID
                        ' The parent's calendar, as modified above, becomes the file's retention
                        ' calendar.
                        .CalendrierConservation = calendar

                        'Mettre à jour le numéro de séquence
                        If hasPattern AndAlso .CalendrierConservation IsNot Nothing AndAlso .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                            ' The next sequence number comes from the calendar DAL for the
                            ' classification code ID, formatted with the convention's
                            ' MasqueSequence and OpNoSequenceGlobal, with -1 for the three other
                            ' arguments.
                            Dim calendarDal As ICalendrierDAL = CType(GEDEntite.DALFactory.GetDAL(ds, "Calendrier"), ICalendrierDAL)
                            .CalendrierConservation.NumeroSequence = calendarDal.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID, -1, -1, -1, convention.Params.MasqueSequence, convention.Params.OpNoSequenceGlobal)
                        End If

                        'Completer Info calendrier à partir du dossier parent
                        .CalendrierConservation.CompleterInfoCalendrier(fichier, conventionID, ds)
                    End With

                    ' Everything from here to the commit, both the file creation and the metadata
                    ' save, runs in one transaction, which the catch blocks roll back.
                    If ds.TransactionState = DALSession.TransactionStates.NoTransaction Then ds.BeginTransaction()
                    ' The uploaded bytes are copied into one MemoryStream that the Office or EXIF
                    ' reader and the add command all consume. Each of them is preceded by a seek
                    ' to 0, because reading moves the position.
                    fileStream = New IO.MemoryStream
                    fileStream.Write(fileData, 0, fileData.Length)
                    fileStream.Position = 0
                    Dim objectFacade As IObjectFacade = New ObjectFacade

                    'Recuperer les metadonnees office
                    Dim officeMetadataHaveError As String = String.Empty
                    Dim offparamfacade As Parameters.OfficePropertiesParametersFacade = New Parameters.OfficePropertiesParametersFacade
                    ' Office properties are read only for Office file names when at least one
                    ' Office metadata parameter is active. Otherwise, EXIF data is read only for
                    ' image files with active EXIF parameters. At most one of the two runs, and
                    ' its instances are appended to the list inherited from the parent.
                    If offparamfacade.IsOfficeFile(filename) AndAlso offparamfacade.GetNbrActiveMetadataOfficeParameters(ds) > 0 Then
                        fileStream.Seek(0, IO.SeekOrigin.Begin)
                        Dim metadataInstanceListOfficeTmp As New InstanceMetadonneeList

                        Try
                            metadataInstanceListOfficeTmp = offparamfacade.GetOfficeMetadataInstances(ds, fileStream, filename)
                        Catch ex As FileLockedByPassword
                            ' A password-locked document does not block creation: the error text
                            ' is kept and logged once the file has an ID. Any other exception from
                            ' the reader aborts the whole creation with -1.
                            officeMetadataHaveError = ex.ToString()
                        End Try

                        For Each metadataInstance As InstanceMetadonnee In metadataInstanceListOfficeTmp
                            metadataInstanceList.Add(metadataInstance)
                        Next
                    ElseIf objectFacade.IsImageFile(filename) AndAlso ExifMetadataParameter.GetNbrActiveMetadataExifParameters(ds) > 0 Then
                        fileStream.Seek(0, IO.SeekOrigin.Begin)
                        Dim metadataInstanceListExif As List(Of InstanceMetadonnee) = objectFacade.GetExifMetadataInstances(ds, fileStream)
                        For Each metadataInstance As InstanceMetadonnee In metadataInstanceListExif
                            metadataInstanceList.Add(metadataInstance)
                        Next
                    End If

                    fileStream.Seek(0, IO.SeekOrigin.Begin)
                    ' AjouterDocumentCommand receives the stream, its length, MIME type, file
                    ' name, parent folder, user, metadata list and the same session that holds the
                    ' transaction begun above.
                    Dim addDocumentCommand As New Command.AjouterDocumentCommand(fichier, fileStream, fileData.Length, MIMEType, False, filename, folderId, user, metadataInstanceList, ds, "")
                    ' After Executer, fichier.ID and fichier.IdCreatedEvent are read as the new
                    ' file's identity and creation event.
                    addDocumentCommand.Executer()

                    If Not String.IsNullOrEmpty(officeMetadataHaveError) Then
                        log.[Error](officeMetadataHaveError + ", Pour le fichier : " + fichier.ID.ToString())
                    End If

                    'Appliquer la régle de conservation une fois le fichier est crée 
                    returnVal = fichier.ID

                    ' The inherited, model-added and extracted metadata instances are saved as one
                    ' set against the new file and its creation event, before the commit.
                    If metadataInstanceList IsNot Nothing Then
                        metadataInstanceList.SaveListAsMetadataSet(ds, fichier.ID, fichier.IdCreatedEvent)
                    End If

                    If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.CommitTransaction()
                End If

            Catch edgApiComEx As GALMEZA.Weldarex.AlroTo.Commun.DAL.DossierGIDUnitAdmException
                ' -2 reports a DossierGIDUnitAdmException from any step; the transaction is rolled
                ' back first if one was begun.
                If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.RollbackTransaction()
                returnVal = -2

            Catch ex As Exception
                ' Any other exception becomes -1 after the same rollback, so no exception raised
                ' inside this Try reaches the caller.
                If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.RollbackTransaction()
                returnVal = -1
            Finally
                ' All entities loaded or created here are disposed on every path, including
                ' fichier after its ID has been copied into returnVal.
                If fileStream IsNot Nothing Then
                    fileStream.Close()
                    fileStream.Dispose()
                End If
                If folder IsNot Nothing Then folder.Dispose()
                If fichier IsNot Nothing Then fichier.Dispose()
                If ruler IsNot Nothing Then ruler.Dispose()
                If convention IsNot Nothing Then convention.Dispose()
                If calendar IsNot Nothing Then calendar.Dispose()
                If metadataInstanceList IsNot Nothing Then metadataInstanceList.Dispose()
            End Try

        End Using

        Return returnVal

    End Function


    ''' <summary>
    ''' Récupérer les infos (Métadonnées et Calendrier de conservation) à partir de son dossier parent
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="folderID"></param>
    ''' <param name="objSession"></param>
    ''' <param name="objType"></param>
    ''' <param name="objMetadataInstanceList"></param>
    ''' <param name="calenderClone"></param>
    ''' <param name="userName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetInfoParentFolder( _
        ByVal userID As String, _
        ByVal folderID As Int64, _
        ByVal objSession As DALSession, _
        ByVal objType As GEDObjetTypes, _
        ByRef objMetadataInstanceList As InstanceMetadonneeList, _
    ByRef calenderClone As Calendrier, _
        ByRef userName As String, _
   Optional ByVal hasExternalAuthentification As Boolean = False) As Integer


        ' The user name is the userID unchanged and no lookup is made, so an empty userID is what
        ' leads the callers to report -6.
        userName = userID

        ' The parent's calendar is cloned, so the caller can change the state, copy type and rule
        ' without changing the parent's own calendar object. The exception is a parent titled
        ' "root", whose calendar instance is handed out directly.
        Dim dossierParent As Dossier = Dossier.GetDossier(folderID, objSession)
        calenderClone = Nothing
        If dossierParent.Titre <> "root" Then
            calenderClone = CType(dossierParent.CalendrierConservation.Clone, Calendrier)
        Else
            calenderClone = dossierParent.CalendrierConservation
        End If
        ' Metadata instances are inherited from the parent for the given object type, and
        ' GetModelCreationAutoList then adds to that same list.
        objMetadataInstanceList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dossierParent.ID, objType)

        ModeleMetadonneeList.GetModelCreationAutoList(objSession, objType, objMetadataInstanceList)
        ' Always returns 1. Failures appear as exceptions instead, and the creation methods turn
        ' them into -1.
        Return 1

    End Function

    ''' <summary>
    ''' Récupérer le nom de l'utilisateur connecté 
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="hasExternalAuthentification"></param>
    ''' <param name="objSession"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetAlrotoUserName(ByVal userID As String, ByVal hasExternalAuthentification As Boolean, _
            ByVal objSession As DALSession) As String
        Dim userName As String = Nothing
        ' The membership users are consulted when Active Directory or CAS authentication is set to
        ' "TRUE", or when the caller is not externally authenticated. Only an externally
        ' authenticated caller, with neither setting enabled, skips this lookup.
        If ConfigurationManager.AppSettings("ActiveDirectory") = "TRUE" _
        OrElse ConfigurationManager.AppSettings("CASAuthentication") = "TRUE" _
        OrElse Not hasExternalAuthentification Then
            Dim user As MembershipUserData = Nothing
            user = GetDAL(objSession).GetUser(userID)
            If user IsNot Nothing Then
                userName = user.Username
            End If
        End If
        ' Falls back to the external-user mapping when the membership lookup was skipped or found
        ' nothing. The result is never Nothing; an empty string means the ID is unknown.
        If userName Is Nothing Then
            Dim externalUser As ExternalUserID = ExternalUserID.GetExternalUserID(userID, objSession)
            If externalUser Is Nothing OrElse String.IsNullOrEmpty(externalUser.UserName) Then
                userName = String.Empty
            Else
                userName = externalUser.UserName
            End If
        End If
        Return userName
    End Function

    Private Shared Function GetDAL(ByVal ds As DALSession) As IMembershipProviderDAL
        Dim uDal As IMembershipProviderDAL

        ' Resolves the membership DAL by name from the DALFactory singleton, bound to the given
        ' session.
        uDal = CType(DALFactory.GetInstance.GetDAL(ds, "MembershipProvider"), IMembershipProviderDAL)
        Return uDal
    End Function

    ''' <summary>
    ''' Récupérer l'utilisateur connecté 
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <param name="convention"></param>
    ''' <param name="objSession"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetAlrotoPrincipal(ByVal userName As String, ByVal convention As Convention, ByVal objSession As DALSession) As AlrotoPrincipal
        ' Roles come from the role provider for this user name, together with the
        ' GetParamIsCspConv flag for the convention; a Nothing convention counts as False for that
        ' flag.
        Dim gi As IIdentity = New GenericIdentity(userName)
        Dim roleDal As IRoleProviderDAL = CType(DALFactory.GetInstance.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Dim isCspConv As Boolean = False
        If convention IsNot Nothing Then
            isCspConv = Parametres.GetParamIsCspConv(objSession, convention.ID)
        End If

        Dim gp As IPrincipal = New GenericPrincipal(gi, roleDal.GetRolesForUser(userName, isCspConv))
        ' AlrotoPrincipal wraps the generic principal with the convention. Its permission tests,
        ' administrator flag and default values are what the rest of this class relies on.
        Return New AlrotoPrincipal(gp, convention)
    End Function

    ''' <summary>
    ''' vérifier si les codes entrés existents
    ''' </summary>
    ''' <param name="conventionID"></param>
    ''' <param name="UACode"></param>
    ''' <param name="rulerCode"></param>
    ''' <param name="confidentialityLevel"></param>
    ''' <param name="unitAdmID"></param>
    ''' <param name="rulerID"></param>
    ''' <param name="confidentialityID"></param>
    ''' <param name="objRuler"></param>
    ''' <param name="objSession"></param>
    ''' <param name="principal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ValidCodesExist( _
          ByVal conventionID As Int64, _
          ByVal UACode As String, _
          ByVal rulerCode As String, _
          ByVal confidentialityLevel As String, _
    ByRef unitAdmID As Int64, _
    ByRef rulerID As Int64, _
    ByRef confidentialityID As Int64, _
      ByRef objRuler As RegleConservation, _
      ByVal objSession As DALSession, _
      ByVal principal As AlrotoPrincipal) As Int64

        ' The outputs are reset first, so any code left blank keeps its ID at 0 and objRuler at
        ' Nothing. Returns 0 when every supplied code is valid, otherwise the first failure: -3
        ' for the unit, -4 for the rule, -5 for confidentiality, checked in that order.
        objRuler = Nothing
        unitAdmID = 0
        rulerID = 0
        confidentialityID = 0

        ' valider l'unité administrative
        If UACode IsNot Nothing AndAlso Not String.IsNullOrEmpty(UACode.Trim) AndAlso UACode.ToUpper <> "PARAM_USER" Then
            Dim unitadm As UniteAdministrative = Nothing
            Try
                unitadm = UniteAdministrative.GetUnitAdminByCode(objSession, UACode, conventionID)
            Catch ex As Exception
            End Try

            'vérifier si l'unité administrative existe
            If unitadm Is Nothing OrElse Not unitadm.IsActive Then Return -3
            unitAdmID = unitadm.Id

        ElseIf UACode IsNot Nothing AndAlso UACode.ToUpper = "PARAM_USER" Then
            If principal.SecurityUnitAdmDefault > 0 Then
                unitAdmID = principal.SecurityUnitAdmDefault

            End If
        End If

        ' valider la règle de conservation
        If rulerCode IsNot Nothing AndAlso Not String.IsNullOrEmpty(rulerCode.Trim) AndAlso rulerCode.ToUpper <> "AUCUNE" Then
            'vérifier si la règle de conservation existe
            Try
                ' Any non-blank rule code other than AUCUNE must name an active retention rule in
                ' the convention, or -4 is returned, and lookup errors count as a missing rule.
                ' AUCUNE leaves rulerID at 0 for the caller to handle.
                objRuler = RegleConservation.GetIdRegleConservation(rulerCode, conventionID, objSession)
            Catch ex As Exception

            End Try

            If objRuler Is Nothing OrElse Not objRuler.IsActive() Then Return -4


            rulerID = objRuler.ID
        End If

        ' valider le niveau de confidentialité
        If confidentialityLevel IsNot Nothing AndAlso Not String.IsNullOrEmpty(confidentialityLevel.Trim) AndAlso confidentialityLevel.ToUpper <> "PARAM_USER" Then
            Try
                'vérifier si le niveau de confidentialité existe
                Dim Confidentialite As Confidentiality = Nothing
                Try
                    ' A non-numeric level such as "high" makes CInt throw. That exception is
                    ' swallowed here and ends as -5, the same as an unknown level.
                    Confidentialite = Confidentiality.GetConfidentialityByLevel(objSession, CInt(confidentialityLevel))
                Catch ex As Exception
                End Try

                If Confidentialite Is Nothing Then Return -5

                confidentialityID = Confidentialite.IDConfidentiality

            Catch ex As Exception
                Return -5
            End Try
        ElseIf confidentialityLevel IsNot Nothing AndAlso confidentialityLevel.ToUpper = "PARAM_USER" Then
            ' PARAM_USER takes the user's default confidentiality when it is positive. Otherwise
            ' confidentialityID stays 0, and the caller then does not set IdConfidentiality.
            If principal.ConfidentialityDefault > 0 Then
                confidentialityID = principal.ConfidentialityDefault
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Mettre à jour le status
    ''' </summary>
    ''' <param name="principal"></param>
    ''' <param name="calender"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetStateInSecurityOnState(ByRef principal As AlrotoPrincipal, ByRef calender As Calendrier)
        ' Only non-administrators who are not allowed the active state are affected. They get
        ' SEMI_ACTIF if allowed that state, else Inactif if allowed that one, and otherwise the
        ' calendar keeps its state.
        If principal.IsAdministrator = False Then
            If principal.IsValidSecurityOnState(EtatsCalendrier.Actif) = False Then
                If principal.IsValidSecurityOnState(EtatsCalendrier.SEMI_ACTIF) Then
                    calender.Etat = EtatsCalendrier.SEMI_ACTIF
                ElseIf principal.IsValidSecurityOnState(EtatsCalendrier.Inactif) Then
                    calender.Etat = EtatsCalendrier.Inactif
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Création d'un nouveau dossier GED
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="conventionID"></param>
    ''' <param name="folderId"></param>
    ''' <param name="typeOfFolder"></param>
    ''' <param name="title"></param>
    ''' <param name="description"></param>
    ''' <param name="UACode"></param>
    ''' <param name="rulerCode"></param>
    ''' <param name="confidentialityLevel"></param>
    ''' <param name="openingDate"></param>
    ''' <param name="closingDate"></param>
    ''' <param name="financialYear"></param>
    ''' <param name="state"></param>
    ''' <param name="copy"></param>
    ''' <param name="verifSecurity"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AddNewFolderWithSecurity( _
        ByVal userID As String, _
        ByVal conventionID As Int64, _
        ByVal folderId As Int64, _
        ByVal typeOfFolder As String, _
        ByVal title As String, _
        ByVal description As String, _
        ByVal UACode As String, _
        ByVal rulerCode As String, _
        ByVal confidentialityLevel As String, _
        ByVal openingDate As String, _
        ByVal closingDate As String, _
        ByVal financialYear As String, _
        ByVal state As String, _
        ByVal copy As String, _
        ByVal verifSecurity As Boolean) As Int64


        Dim user As String = Nothing
        Dim metadataInstanceList As InstanceMetadonneeList = Nothing
        Dim calendar As Calendrier = Nothing
        ' Folders default to DossierGID; only typeOfFolder "0" creates a plain Dossier.
        Dim typeFld As GEDObjetTypes = GEDObjetTypes.DossierGID

        'ouvrir une session
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim folder As Dossier = Nothing
        Dim convention As Convention = Nothing
        Dim ruler As RegleConservation = Nothing
        Dim principal As AlrotoPrincipal = Nothing
        '
        Dim hasPattern As Boolean
        Dim returnVal As Int64
        Dim unitAdmID As Int64
        Dim rulerID As Int64
        Dim confidentialityID As Int64
        Using (ds)
            Try
                If typeOfFolder = "0" Then typeFld = GEDObjetTypes.Dossier

                Try
                    'Obtenir la convention
                    convention = Convention.GetConvention(conventionID, ds)
                    ' hasPattern follows IsActivationNoSeqDossierGID here, and numbering is
                    ' further limited to GID folders below.
                    hasPattern = convention.Params.IsActivationNoSeqDossierGID
                Catch ex As Exception
                End Try

                'vérifier si la convention existe
                If convention Is Nothing Then returnVal = -7

                'si pas d'erreur : constituer les informations par hérédité
                If returnVal = 0 Then

                    'constituer les informations par hérédité
                    GetInfoParentFolder(userID, folderId, ds, typeFld, metadataInstanceList, calendar, user)
                    'verifier si le nom d'utilisateur a été modifié grâce à sa matricule
                    If String.IsNullOrEmpty(user) Then returnVal = -6
                End If

                ' This follows the same path as for files: the userID, copied unchanged by
                ' GetInfoParentFolder, is used as the user name.
                If returnVal = 0 Then principal = GetAlrotoPrincipal(user, convention, ds)

                'verification de la permission de creation chez le parent
                If returnVal = 0 Then
                    If verifSecurity Then  'verifSecurity permet d'ajouter des doc via CMIS sans permissions
                        Try
                            ' When security is checked, -8 means the caller lacks AJOUT on the
                            ' parent and a lookup error gives -1.
                            folder = Dossier.GetDossier(folderId, ds)
                            If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, folder, True) Then returnVal = -8
                        Catch ex As Exception
                            returnVal = -1
                        End Try
                    End If
                End If

                'vérifier si les codes entrés existents
                If returnVal = 0 Then returnVal = ValidCodesExist(conventionID, UACode, rulerCode, confidentialityLevel, unitAdmID, rulerID, confidentialityID, ruler, ds, principal)

                'créer le dossier
                If returnVal = 0 Then

                    System.Threading.Thread.CurrentPrincipal = principal

                    'vérifier si le gestion de la sécurité basée sur les états est activée
                    If principal.CurrentConvention.Params.IsGenSecurOnState Then
                        SetStateInSecurityOnState(principal, calendar)
                    End If

                    'mettre à jour les infos
                    folder = New Dossier(typeFld)
                    ' calen is an alias of the parent's calendar, cloned unless the parent is
                    ' "root". Its rule is replaced the same way as for files before the new folder
                    ' is filled in.
                    Dim calen As Calendrier = calendar
                    'mettre à jour les données de calendrier
                    If rulerID > 0 Then
                        calen.CalendrierRegleConservation = ruler
                    ElseIf rulerID = 0 Then
                        If rulerCode IsNot Nothing AndAlso rulerCode.ToUpper = "AUCUNE" Then
                            calen.CalendrierRegleConservation = New RegleConservation()
                        End If
                    End If

                    ' The state and copy arguments apply only to GID folders; a plain Dossier
                    ' keeps the inherited state and copy type.
                    If folder.Type = GEDObjetTypes.DossierGID Then
                        If Not String.IsNullOrEmpty(state) Then
                            state = state.Trim.ToUpper
                            If state = "A" OrElse state = "SA" OrElse state = "INA" Then
                                If state = "A" Then
                                    calen.Etat = EtatsCalendrier.Actif
                                ElseIf state = "SA" Then
                                    calen.Etat = EtatsCalendrier.SEMI_ACTIF
                                Else
                                    calen.Etat = EtatsCalendrier.Inactif
                                End If
                            End If
                        End If

                        If Not String.IsNullOrEmpty(copy) Then
                            If copy.ToUpper = "P" Then
                                calen.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                            ElseIf copy.ToUpper = "S" Then
                                calen.TypeExemplaire = ExemplaireTypes.SECONDAIRE
                            End If
                        End If
                    End If

                    calen = Nothing
                    With folder
                        .IDParent = folderId
                        .IdConvention = conventionID
                        .Titre = title
                        .description = description
                        .CreerPar = user
                        .ModifiePar = user

                        ' The unit, confidentiality, dates and financial year are set only on GID
                        ' folders.
                        If folder.Type = GEDObjetTypes.DossierGID Then
                            .IdUniteAdministrative = unitAdmID

                            If confidentialityID > 0 Then .IdConfidentiality = confidentialityID
                            ' An opening date that does not parse, or equals MinValue, falls back
                            ' to today. A bad closing date only leaves Datefermeture unset.
                            If IsDate(openingDate) AndAlso Date.Compare(CDate(openingDate), Date.MinValue) <> 0 Then
                                .DateOuverture = CDate(openingDate)
                            Else
                                .DateOuverture = Date.Today
                            End If

                            If IsDate(closingDate) AndAlso Date.Compare(CDate(closingDate), Date.MinValue) <> 0 Then .Datefermeture = CDate(closingDate)

                            'La taille de la chaine doit='YYYY-YYYY' et les carat(4) ='-'
                            If Not String.IsNullOrEmpty(financialYear) AndAlso financialYear.Length = 9 AndAlso financialYear(4) = "-" AndAlso IsNumeric(financialYear.Remove(4, 1)) Then
                                ' For example, "2022-2023" passes: its length is 9, "-" is at
                                ' index 4, and "20222023" is numeric once the dash is removed.
                                ' Values such as "2022/2023" or "22-23" are ignored.
                                .AnneeFinanciere = financialYear
                            End If
                        End If

                        .CalendrierConservation = calendar

                        'Ajout de la gestion de l'année financiere si le dossier possède le bon calendrier de conservation 
                        If folder.Type = GEDObjetTypes.DossierGID AndAlso String.IsNullOrEmpty(.AnneeFinanciere) AndAlso .CalendrierConservation IsNot Nothing AndAlso .CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso .CalendrierConservation.CalendrierRegleConservation.ID > 0 Then
                            ' When no financial year was given and the folder's rule has
                            ' ApplyParamRulerCalDates set, a one-year span is built from the
                            ' opening date. This happens only if the rule's date parameter for the
                            ' current state is DateOuverture: CalCalDatPhyASA when active,
                            ' CalCalDatPhySAI otherwise. An opening date in 2024 gives
                            ' "2024-2024".
                            Dim regleConservation As RegleConservation = RegleConservation.GetRegleConservation(.CalendrierConservation.CalendrierRegleConservation.ID, ds)
                            If regleConservation IsNot Nothing AndAlso regleConservation.ApplyParamRulerCalDates Then
                                If (.CalendrierConservation.Etat = EtatsCalendrier.Actif AndAlso regleConservation.CalCalDatPhyASA = parametresdateValidationDossierPhysique.DateOuverture) _
                                        OrElse (.CalendrierConservation.Etat <> EtatsCalendrier.Actif AndAlso regleConservation.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateOuverture) Then
                                    .AnneeFinanciere = .DateOuverture.Year.ToString & "-" & .DateOuverture.Year.ToString
                                End If
                            End If
                        End If

                        'Test si le paramètrage du patterne est activé 
                        If hasPattern AndAlso folder.Type = GEDObjetTypes.DossierGID AndAlso .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                            ' Numbering uses the same DAL call as for files, keyed on the
                            ' calendar's classification code ID, and is skipped when that ID is 0.
                            Dim calendarDal As ICalendrierDAL = CType(GEDEntite.DALFactory.GetDAL(ds, "Calendrier"), ICalendrierDAL)
                            .CalendrierConservation.NumeroSequence = calendarDal.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID, -1, -1, -1, convention.Params.MasqueSequence, convention.Params.OpNoSequenceGlobal)
                        End If
                        'Completer Info calendrier à partir du dossier parent
                        .CalendrierConservation.CompleterInfoCalendrier(folder, conventionID, ds)
                    End With
                    '
                    If ds.TransactionState = DALSession.TransactionStates.NoTransaction Then ds.BeginTransaction()
                    ' Save runs inside the transaction begun just above, and folder.ID, read next,
                    ' is the new folder's identity returned to the caller.
                    folder.Save(ds)
                    returnVal = folder.ID

                    If Not metadataInstanceList Is Nothing Then
                        ' The metadata creation history is recorded unless
                        ' ConserverHistoriqueDetaille is set to a value other than "TRUE"; a
                        ' missing or empty setting counts as enabled.
                        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                            metadataInstanceList.ConserverHistoriqueMetaDonneeCreation(ds, folder.IdCreatedEvent)
                        End If
                        ' The instances are then saved against the new folder and its creation
                        ' event, before the commit.
                        metadataInstanceList.SaveListAsMetadataSet(ds, folder.ID, folder.IdCreatedEvent)
                    End If

                    If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.CommitTransaction()
                End If

            Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.DossierGIDUnitAdmException
                ' -2 reports a DossierGIDUnitAdmException, and -1 below reports any other failure;
                ' each is preceded by a rollback when a transaction is open.
                If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.RollbackTransaction()
                returnVal = -2

            Catch ex As Exception
                If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.RollbackTransaction()
                returnVal = -1

            Finally
                ' All created or loaded entities are disposed on every path; unlike file creation,
                ' there is no content stream to close here.
                If folder IsNot Nothing Then folder.Dispose()
                If ruler IsNot Nothing Then ruler.Dispose()
                If convention IsNot Nothing Then convention.Dispose()
                If calendar IsNot Nothing Then calendar.Dispose()
                If metadataInstanceList IsNot Nothing Then metadataInstanceList.Dispose()
            End Try


        End Using

        Return returnVal

    End Function

    Private Shared Sub SupprimerDossier(ByVal userID As String, ByVal repositoryId As Long, ByVal objectId As Long)

        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Using (ds)
            Try

                Dim principal As AlrotoPrincipal = Nothing
                Dim convention As Convention = Nothing


                convention = Convention.GetConvention(repositoryId, ds)

                ' The userID is used directly as the user name when the principal is built.
                principal = GetAlrotoPrincipal(userID, convention, ds)

                Dim dossier As Dossier = Dossier.GetDossier(objectId, ds)
                ' The principal is attached to the folder before Delete is called, and a refusal
                ' comes back as NoPermissionToDestroyException, which is translated below.
                dossier.AlrotoPrincipal = principal
                dossier.Delete(ds)

            Catch ex As MaxObjSupprException
                ' Known domain exceptions are replaced by plain exceptions carrying a French
                ' message for the user. Only the children error keeps the original message text,
                ' appended after a line break.
                Throw New Exception("Impossible de supprimer cet objet. La liste d'objets supprimés est à pleine capacité.")
            Catch ex As TaskInProgressFoundException
                Throw New Exception("Impossible de supprimer cet objet car il possède une tâche 'En cours'.")
            Catch ex As ChildrenErrorException
                Throw New Exception("Erreur lors de la suppression du contenu : " & vbCrLf & ex.Message)
            Catch ex As NoPermissionToDestroyException
                Throw New Exception("Impossible de supprimer cet objet. Vous ne disposez pas des droits nécessaires pour cet action.")
            Catch ex As Exception
                Throw ex
            Finally
                If ds IsNot Nothing Then ds.Dispose()
            End Try

        End Using

    End Sub

    Private Shared Sub SupprimerFichier(ByVal userID As String, ByVal repositoryId As Long, ByVal objectId As Long)
        Dim ds As DALSession = Nothing
        Try
            ds = GEDEntite.DALFactory.OpenSession()
            ' The file delete runs in an explicit transaction that is committed only after
            ' SupprimerDocumentCommand.Executer returns; every catch rolls back before throwing.
            ds.BeginTransaction()

            Dim documentToDelete As New Command.SupprimerDocumentCommand(objectId, ds)
            documentToDelete.Executer()
            ds.CommitTransaction()

        Catch ex As CommandException
            ' A CommandException is rethrown as is after the rollback, while the other known
            ' exceptions are turned into French messages.
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw ex
        Catch ex As MaxObjSupprException
            If ds.TransactionState = DALSession.TransactionStates.InTransaction Then ds.RollbackTransaction()
            Throw New Exception("Impossible de supprimer cet objet. La liste d'objets supprimés est à pleine capacité.")
        Catch ex As TaskInProgressFoundException
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New Exception("Impossible de supprimer cet objet car il possède une tâche 'En cours'.")
        Catch ex As LockedFileException
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New Exception("Vous n'avez pas l'autorisation de supprimer le document puisqu'il est verrouillé par un autre usager.")
        Catch ex As Exception
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw ex
        Finally
            If ds IsNot Nothing Then ds.Dispose()
        End Try

    End Sub

    Public Shared Sub AddMetadataToObject(ByVal userID As String, ByVal objectID As Int64, ByVal metaName As String, ByVal metaValue As String)
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Using (ds)
        ' Attaches a text metadata value to an object by name, and creates a matching metadata
        ' model on first use of that name.
        Dim i As New InstanceMetadonnee
        Dim md As New ModeleMetadonnee
        i.IdObjetProprietaire = objectID
        i.Type = MetadataTypes.Texte
        i.Nom = metaName
        ' Instances are created as text with a size of 4000, and a newly created model copies that
        ' type and size.
        i.Taille = 4000
        i.Valeur = metaValue
        i.CreerLe = Now()
        i.CreerPar = userID
        i.ModifieLe = Now()
        i.ModifiePar = userID
        ' The model is looked up by its title. When none exists, either Nothing or ID 0, a
        ' non-mandatory one is created and saved first, because the instance must reference its
        ' ID.
        md = ModeleMetadonnee.FetchModeleMetadonneeTitle(ds, metaName)

        If md Is Nothing OrElse md.Id = 0 Then
            If md Is Nothing Then md = New ModeleMetadonnee
            md.Nom = i.Nom
            md.Type = i.Type
            md.Taille = i.Taille
            md.Obligatoire = "0"
            md.CreerLe = i.CreerLe
            md.CreerPar = i.CreerPar
            md.ModifieLe = i.ModifieLe
            md.ModifiePar = i.ModifiePar
            md.Save(ds)
        End If
        i.IDModeleMetadonnee = md.Id
        i.Save(ds)
        i.Dispose()
        md.Dispose()
        End Using
    End Sub

    Public Shared Function GetFichier(id As Int64) As Fichier
        ' The session is closed when the method returns, so the Fichier is handed back detached
        ' from it, or Nothing when the lookup returns none.
        Dim Ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Using (Ds)
        Dim fichier As Fichier
        fichier = Fichier.GetFichier(id, Ds)
        If Not (fichier Is Nothing) Then
            Return fichier
        Else
            Return Nothing
        End If
        End Using
    End Function


End Class
