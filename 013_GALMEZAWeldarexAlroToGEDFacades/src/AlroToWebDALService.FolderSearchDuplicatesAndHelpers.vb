' Serves folder search, ancestor-path building, duplicate checks, licence checks and user creation
' or deactivation; every public method opens its own DAL session from GEDEntite.DALFactory and
' releases it before returning. Most public methods return a Long status: 0 means success, -1 an
' exception, -6 no user, -7 no convention, and -11 or -12 problems creating a user. A folder
' search resolves the caller to a user name with GetAlrotoUserName and builds a principal with
' GetAlrotoPrincipal. It keeps only folders that pass the add-permission check and turns each kept
' folder into a display path with BuildMenuParent, which walks the ancestors through
' GetDossierParentList. GetDossierParentList, GetAlrotoUserName and GetAlrotoPrincipal reuse the
' caller's open session, whereas BuildMenuParent opens a separate one.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration
Imports System.Web.Security
Imports System.Security.Principal

Partial Public Class AlroToWebDALService

#Region "Function AddAxioneConfig"


#Region "Expose fonctions"

    ''' <summary>
    ''' Obtenir la valeur d'un item de la table CONFIG
    ''' </summary>
    ''' <param name="Group">Le groupe de l'item</param>
    ''' <param name="sKey">La clé de l'item dont on cherche la valeur</param>
    ''' <returns>La valeur de l'item</returns>
    Public Function GetConfigByGroupKey(ByVal Group As String, ByVal sKey As String) As String
        m_logger.Debug("Début de la fonction GetConfigByGroupKey (AlroToWebDALService)")
        Dim sValue As String
        ' The session lives only for the lookup; the Using block disposes it before the value is
        ' returned.
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            sValue = GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle(Group, sKey, objSession)
        End Using
        Return sValue
    End Function

#End Region


#End Region

#Region "Folders functions"

    ''' <summary>
    ''' Returns 0 and fills folders with one display path per matching folder on which the user
    ''' holds the AJOUT permission. It returns -7 when the convention is not found, -6 when no user
    ''' name resolves, and -1 on any exception. Folders is assigned only on success, so on failure
    ''' the caller's array keeps its previous contents.
    ''' </summary>
    Public Function SearchFoldersByTitle(userID As String, conventionID As Long, valueToSearch As String, fromFolderId As Long, ByRef folders() As String, Optional searchDescription As Boolean = False) As Long
        m_logger.Debug("Début de la fonction SearchFoldersByTitle (AlroToWebDALService)")
        Dim listOfFoldersResult As New SortableBindingList(Of Dossier)
        Dim databaseResult As Long = 0
        m_logger.Debug("Fonction SearchFoldersByTitle : Avant OpenSession")
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim currentConvention As Convention = Nothing
            Try
                ' The inner Try swallows lookup errors, so a failing GetConvention is reported as
                ' a missing convention (-7) instead of the generic -1.
                Try
                    m_logger.Debug("Fonction SearchFoldersByTitle : Avant GetConvention")
                    currentConvention = Convention.GetConvention(conventionID, objSession)
                Catch e As Exception
                End Try
                If currentConvention Is Nothing Then
                    databaseResult = -7
                    m_logger.Debug("Fonction SearchFoldersByTitle : Pas de convention trouvé l'id suivant : " & conventionID.ToString())
                End If
                Dim username As String
                m_logger.Debug("Fonction SearchFoldersByTitle : Avant GetAlrotoUserName username : " & userID)
                'get user name
                username = GetAlrotoUserName(userID, True, objSession)

                ' The user check runs even when the convention check has already failed. When both
                ' fail, -6 overwrites -7. Passing True earlier means the membership lookup is
                ' tried only when the ActiveDirectory or CASAuthentication setting is "TRUE";
                ' otherwise the external-user mapping is used.
                If String.IsNullOrEmpty(username) Then
                    databaseResult = -6
                    m_logger.Debug("Fonction SearchFoldersByTitle : Pas de user trouvé")
                End If
                If databaseResult = 0 Then
                    m_logger.Debug("Fonction SearchFoldersByTitle : Avant Dossier.SearchFoldersByTitle, ConventionID : " & conventionID.ToString() & ", valueToSearch : " & valueToSearch & ", fromFolderId : " & fromFolderId.ToString())

                    Dim folderList As New List(Of String)
                    ' The principal is built once here and reused for every permission check in
                    ' either branch.
                    Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(username, currentConvention, objSession)
                    If searchDescription Then
                        ' The description search uses currentConvention.Id and ignores
                        ' fromFolderId, and it loads each folder by id one at a time. The title
                        ' search passes conventionID and fromFolderId to GetListOfFoldersByTitle.
                        Dim listIdFolders As IList(Of Long) = Dossier.GetIdDossiersList(currentConvention.Id, valueToSearch, objSession)
                        For Each idFolder As Long In listIdFolders
                            Dim folder As Dossier = Dossier.GetDossier(idFolder, objSession)
                            If (principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, folder, True)) Then
                                ' BuildMenuParent opens a separate session for each kept folder,
                                ' in addition to objSession.
                                folderList.Add(BuildMenuParent(folder.Id))
                            End If
                        Next
                    Else
                        listOfFoldersResult = Dossier.GetListOfFoldersByTitle(conventionID, valueToSearch, fromFolderId, objSession)
                        For Each folder As Dossier In listOfFoldersResult
                            If (principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, folder, True)) Then
                                folderList.Add(BuildMenuParent(folder.Id))
                            End If
                        Next
                    End If
                    folders = folderList.ToArray()
                End If
            Catch ex As Exception
                m_logger.Error("Fonction SearchFoldersByTitle, l'erreur suivante est survenu : " & ex.Message)
                databaseResult = -1
            End Try
        End Using
        m_logger.Debug("Fonction SearchFoldersByTitle, le resultat est : " & databaseResult.ToString())
        Return databaseResult
    End Function

    ''' <summary>
    ''' Builds a " / "-separated path of objectID's ancestors from the top down and sets pathObject
    ''' only when the result is 0. Example: with parents A (immediate), then B, then root, the list
    ''' is [A, B, root]; the loop runs from index 2 down, the root is replaced by convention title
    ''' C, and the path becomes " / C / B / A". Passing False makes GetAlrotoUserName always try the
    ''' membership lookup first.
    ''' </summary>
    Public Function BuildMenuParent2(ByVal userID As String, ByVal objectID As Long, ByRef pathObject As String) As Long

        Dim databaseResult As Long = 0
        Dim parentList As GEDObjet
        Dim dossiersParentList As DossierList
        Dim titreParent As String
        Dim path As String = String.Empty
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Try
                'Get user name
                Dim username As String = GetAlrotoUserName(userID, False, objSession)
                If String.IsNullOrEmpty(username) Then
                    databaseResult = -6
                End If

                If databaseResult = 0 Then
                    parentList = ObjetSysteme.GetObjetSimple(objectID, objSession)
                    dossiersParentList = GetDossierParentList(parentList.IDParent, objSession)
                    For i As Integer = dossiersParentList.Count - 1 To 0 Step -1
                        ' Renaming the root entry changes the Dossier held in the list, so the
                        ' next test lets its new title into the path. IdConvention is read as an
                        ' object id for GetObjetSimple.
                        If dossiersParentList(i).Titre = "root" Then
                            dossiersParentList(i).Titre = ObjetSysteme.GetObjetSimple(dossiersParentList(i).IdConvention, objSession).Titre
                        End If

                        If dossiersParentList(i).Titre <> "root" Then
                            If dossiersParentList.Count > 4 Then
                                titreParent = dossiersParentList(i).Titre
                                path = path & " / " & titreParent
                            Else
                                titreParent = dossiersParentList(i).Titre
                                path = path & " / " & titreParent
                            End If
                        End If
                    Next
                    pathObject = path
                End If
            Catch ex As Exception
                databaseResult = -1
            End Try
        End Using
        Return databaseResult
    End Function

#Region "Duplicates Management"


    ''' <summary>
    ''' Returns 1 only when the decrypted "Module"/"Gestion doublons" config value equals the fixed
    ''' text and the convention has ManageDuplicate set; otherwise it returns 0. The Return inside
    ''' Using still disposes the session.
    ''' </summary>
    Public Function IsDuplicateManagementActivated(ByVal idConvention As Long) As Integer
        Dim _convention As Convention = Nothing

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            _convention = Convention.GetConvention(idConvention, objSession)
            ' AndAlso means the convention flag is read only after the module value matches.
            If CryptoUtils.DecryptTripleDES(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("Module", "Gestion doublons", objSession)) = "Utilitaire Gestion doublons-acquis" AndAlso _convention.ManageDuplicate Then
                Return 1
            End If
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 when the document DAL finds a sequence for the checksum and 0 when it returns
    ''' Nothing or an empty string. There is no Catch, so exceptions reach the caller after Finally
    ''' disposes the session.
    ''' </summary>
    Public Function IsFileDuplicate(ByVal checksum As String) As Integer
        Dim objSession As DALSession = Nothing

        Dim duplicate As Integer = 0

        objSession = GEDEntite.DALFactory.OpenSession()
        Try
        Dim _Numseq As String = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL).GetDuplicateFileSequence(checksum, 0)
        If Not String.IsNullOrEmpty(_Numseq) Then
            duplicate = 1
        Else
            duplicate = 0
        End If

        Finally
        If objSession IsNot Nothing Then
            objSession.Dispose()
            objSession = Nothing
        End If
        End Try
        Return duplicate
    End Function

    ''' <summary>
    ''' Works like IsFileDuplicate but asks the email DAL. It returns 1 for a non-empty sequence and
    ''' 0 otherwise, and lets exceptions propagate after the session is disposed.
    ''' </summary>
    Public Function IsEmailDuplicate(ByVal checksum As String) As Integer
        Dim objSession As DALSession = Nothing
        Dim duplicate As Integer = 0
        objSession = GEDEntite.DALFactory.OpenSession()
        Try
        Dim _Numseq As String = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "email"), IEmailDAL).GetDuplicateEmailSequence(checksum)
        If Not String.IsNullOrEmpty(_Numseq) Then
            duplicate = 1
        Else
            duplicate = 0
        End If

        Finally
        If objSession IsNot Nothing Then
            objSession.Dispose()
            objSession = Nothing
        End If
        End Try

        Return duplicate
    End Function

#End Region

#End Region

#Region "DossierList functions"

#Region "MUST MOVED TO COMMON COMPONENT"

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    ' Fonction: BuildMenuParent
    '           Construit toute la structure du path
    ' Param(s): ID du dossier parent
    ' Return  : path
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Private Function BuildMenuParent(ByVal idParent As Long) As String
        Dim dossiersParentList As DossierList
        Dim path As String = String.Empty
        Dim titreParent As String
        ' Opens its own session, so the caller's session is not used for this ancestor walk.
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            dossiersParentList = GetDossierParentList(idParent, objSession)
        End Using
        ' Index 0 is the folder itself, so the path starts with its title and id. For example,
        ' folder 42 titled "Factures" gives "Factures  (No seq :42)       ". An empty chain yields
        ' an empty string.
        If dossiersParentList.Count > 0 Then
            path = dossiersParentList(0).Titre & "  (No seq :" & idParent.ToString & ")       "
        End If
        ' The loop stops at index 1 so the folder is not repeated. Ancestors are appended from the
        ' topmost down, and entries titled "root" are skipped rather than replaced by the
        ' convention title.
        For i As Integer = dossiersParentList.Count - 1 To 1 Step -1
            If dossiersParentList(i).Titre <> "root" Then
                ' Trimming applies only when the chain holds more than four entries and the title
                ' exceeds 20 characters. A 26-character title then becomes its first 20 characters
                ' followed by "...".
                If dossiersParentList.Count > 4 AndAlso dossiersParentList(i).Titre.Length > 20 Then
                    titreParent = dossiersParentList(i).Titre.Substring(0, 20) & "..."
                    path = path & " / " & titreParent

                Else
                    titreParent = dossiersParentList(i).Titre
                    path = path & " / " & titreParent
                End If
            End If
        Next
        Return path
    End Function

    ' Cette fonction retourne une liste des dossiers parents d'un dossier.
    Private Function GetDossierParentList(ByVal idParent As Long, ByVal objSession As DALSession) As DossierList
        ' Returns the starting folder first, then each parent upward, stopping when IDParent is 0.
        ' Example: id 42 with parent 7, whose parent is 0, gives [42, 7]. An idParent of 0 gives
        ' an empty list. A folder that GetDossierSimple returns as Nothing is still added, and the
        ' walk then ends.
        Dim dossiersParentList As New DossierList
        Dim parentDossier As Dossier
        While idParent <> 0
            parentDossier = Dossier.GetDossierSimple(idParent, objSession)
            dossiersParentList.Add(parentDossier)
            If parentDossier IsNot Nothing Then
                idParent = parentDossier.IDParent
            Else
                idParent = 0
            End If
        End While
        Return dossiersParentList
    End Function

    ''' <summary>
    ''' Returns String.Empty, never Nothing, when neither the membership store nor the external-user
    ''' mapping knows the id.
    ''' </summary>
    Private Function GetAlrotoUserName(ByVal userID As String, hasExternalAuthentification As Boolean, ByVal objSession As DALSession) As String
        m_logger.Debug("Début de la fonction GetAlrotoUserName pour le userid: " & userID)
        Dim userName As String = Nothing
        ' The settings are compared to the exact text "TRUE". When hasExternalAuthentification is
        ' False, the membership lookup runs regardless of the settings.
        If ConfigurationManager.AppSettings("ActiveDirectory") = "TRUE" OrElse ConfigurationManager.AppSettings("CASAuthentication") = "TRUE" OrElse hasExternalAuthentification = False Then
            Dim u As MembershipUser = Membership.GetUser(userID)
            If u IsNot Nothing Then
                userName = u.UserName
            End If
        End If

        ' The external mapping is the fallback both when the membership lookup was skipped and
        ' when it found no user.
        If userName Is Nothing Then
            Dim externalUser As GALMEZA.Weldarex.AlroTo.GED.ExternalUserID = GALMEZA.Weldarex.AlroTo.GED.ExternalUserID.GetExternalUserID(userID, objSession)
            If externalUser Is Nothing OrElse String.IsNullOrEmpty(externalUser.UserName) Then
                userName = String.Empty
            Else
                userName = externalUser.UserName
            End If
        End If
        m_logger.Debug("Fin de la fonction GetAlrotoUserName pour le userid: " & userID & "Le retour de la fonction est: " & userName)
        Return userName
    End Function

    ''' <summary>
    ''' Fonction qui set le status si necessaire
    ''' </summary>
    Private Sub SetStateInSecurityOnState(ByRef principal As AlrotoPrincipal, ByRef calender As Calendrier)
        m_logger.Debug("Début de la sub SetStateInSecurityOnState")
        ' Applies only to non-administrators who lack rights on the active state. Semi-active
        ' is preferred over inactive, and if neither is allowed the state is left unchanged.
        If Not principal.IsAdministrator AndAlso Not principal.IsValidSecurityOnState(EtatsCalendrier.ACTIF) Then
            If principal.IsValidSecurityOnState(EtatsCalendrier.SEMI_ACTIF) Then
                calender.Etat = EtatsCalendrier.SEMI_ACTIF
            ElseIf principal.IsValidSecurityOnState(EtatsCalendrier.INACTIF) Then
                calender.Etat = EtatsCalendrier.INACTIF

            End If
        End If

    End Sub

    ''' <summary>
    ''' The convention may be Nothing, in which case isCspConv stays False. Roles come from the
    ''' RoleProvider DAL through the same session and are wrapped in a GenericPrincipal together
    ''' with the convention.
    ''' </summary>
    Private Function GetAlrotoPrincipal(userName As String, currentConvention As Convention, objSession As DALSession) As AlrotoPrincipal
        m_logger.Debug("Début de la fonction GetAlrotoPrincipal")
        Dim identity As New GenericIdentity(userName)
        Dim roleProvider As IRoleProviderDAL = DirectCast(DALFactory.GetInstance().GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Dim isCspConv As Boolean = False

        If currentConvention IsNot Nothing Then
            isCspConv = Parametres.GetParamIsCspConv(objSession, currentConvention.Id)
        End If


        Dim sygedroles As String() = roleProvider.GetRolesForUser(userName, isCspConv)
        Dim principalGeneric As IPrincipal = New GenericPrincipal(identity, sygedroles)

        Return New AlrotoPrincipal(principalGeneric, currentConvention)
    End Function

    ''' <summary>
    ''' Get info for parent folder to use when creating a new folder
    ''' </summary>
    Private Function GetInfoParentFolder(userID As String, _
                                         folderID As Long, _
                                         objSession As DALSession, _
                                         objType As GEDObjetTypes, _
                                         ByRef objMetadataInstanceList As InstanceMetadonneeList, _
                                         ByRef calenderClone As Calendrier, _
                                         ByRef userName As String, _
                                         hasExternalAuthentification As Boolean, _
                                         getMetadataFromParent As Boolean) As Integer

        ' Always returns 1. Its real outputs are the ByRef userName, calenderClone and
        ' objMetadataInstanceList.
        m_logger.Debug("Début de la fonction GetInfoParentFolder")


        ' Obtenir le nom de l'utilisateur AlroTo
        userName = GetAlrotoUserName(userID, hasExternalAuthentification, objSession)


        ' Obtenir le dossier parent
        Dim parentFolder As Dossier = Dossier.GetDossier(folderID, objSession)

        calenderClone = Nothing
        ' For a non-root parent, the retention calendar is cloned so that caller changes do not
        ' reach the parent's object. For the root, the same calendar object is handed back.
        If parentFolder.Titre <> "root" Then
            calenderClone = DirectCast(parentFolder.CalendrierConservation.Clone(), Calendrier)
        Else
            calenderClone = parentFolder.CalendrierConservation
        End If

        ' When getMetadataFromParent is False, the caller's incoming list is kept, or an empty one
        ' is created if it was Nothing. That list is then passed to GetModelCreationAutoList.
        If getMetadataFromParent Then
            objMetadataInstanceList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, parentFolder.Id, objType)
        End If
        If objMetadataInstanceList Is Nothing Then
            objMetadataInstanceList = New InstanceMetadonneeList
        End If
        'Get model with automatic creation
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, objType, objMetadataInstanceList)

        Return 1
    End Function

    Private Function GetUniteAdministrativeDefault(principal As AlrotoPrincipal, _currentConvention As Convention) As Long
        m_logger.Debug("Début de la fonction GetUniteAdministrativeDefault")
        Dim securityAdmin As Long
        ' The principal's default unit wins when it is positive. Otherwise a unit is chosen only
        ' when the convention has exactly one. In every other case the result is 0, the Long
        ' default.
        If principal.SecurityUnitAdmDefault > 0 Then
            securityAdmin = principal.SecurityUnitAdmDefault
        Else
            Dim listUniteAdmistrative As SortableBindingList(Of UniteAdministrative) = (New UniteAdministrativeContexte With {.Convention = _currentConvention}).ObtenirUniteAdministrativeParConvention()
            If listUniteAdmistrative.Count = 1 Then
                securityAdmin = listUniteAdmistrative(0).Id
            End If
        End If
        Return securityAdmin
    End Function

    Public Function GetFolderByTitle(userID As String, conventionID As Long, folderID As Long, folderTitle As String) As Long
        Dim databaseResult As Long
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Try
            ' Returns the id from GetFolderIdToSearch for a "TITLE" search, or -1 on any
            ' exception. Finally always disposes the session.
            databaseResult = Dossier.GetFolderIdToSearch(conventionID, "TITLE", folderTitle, String.Empty, folderID, objSession)
        Catch ex As Exception
            databaseResult = -1

        Finally
            objSession.Dispose()
        End Try
        Return databaseResult
    End Function

    ''' <summary>
    ''' Get file extension
    ''' </summary>
    Private Function GetExtension(ByVal nomFichier As String) As String
        Dim extension As String = ""


        ' Returns the text after the last dot. For example, "rapport.final.pdf" gives "pdf" and
        ' "archive." gives "". An empty name or a name without a dot also gives "".
        If Not String.IsNullOrEmpty(nomFichier) AndAlso nomFichier.Contains(".") Then
            extension = nomFichier.Substring(nomFichier.LastIndexOf(".") + 1, nomFichier.Length - (nomFichier.LastIndexOf(".") + 1))
        End If
        Return extension
    End Function

    ''' <summary>
    ''' Merges the two metadata lists and updates the metadata values of the new list
    ''' </summary>
    ''' <returns>updated metadata list</returns>
    Private Function MergeAndUpdateMetadataList(ByVal oldList As InstanceMetadonneeList, ByVal newList As InstanceMetadonneeList) As InstanceMetadonneeList
        ' Changes oldList in place and returns it. Found stays True until a name matches. Every
        ' old entry with the same name, compared case-sensitively, takes the new value, and
        ' unmatched new entries are appended. Example: old {A=1, B=2} merged with new {B=5, C=3}
        ' gives {A=1, B=5, C=3}.
        For Each instance As InstanceMetadonnee In newList
            Dim found As Boolean = True
            For Each oldInstance As InstanceMetadonnee In oldList
                If String.Equals(instance.Nom, oldInstance.Nom) Then
                    oldInstance.Valeur = instance.Valeur
                    found = False
                End If
            Next
            If found Then
                'add new instance
                oldList.Add(instance)
            End If
        Next
        Return oldList
    End Function




#End Region

#End Region

#Region "Folder rule  Web service"
    Public Function ValidateFolderRule(ByVal folderID As Long) As Long
        Dim databaseResult As Long
        Dim objSession As DALSession
        objSession = GEDEntite.DALFactory.OpenSession()
        Try
        Dim currentFolder As Dossier
        currentFolder = Dossier.GetDossier(folderID, objSession)
        Dim folderConvention As Convention = Convention.GetConvention(currentFolder.IdConvention, objSession)
        ' When the folder's convention has AllowNoRuleFolderAddin equal to "0", the result is the
        ' rule ID of the folder's retention calendar; otherwise it is 1. Exceptions propagate
        ' after Finally disposes the session.
        If folderConvention.AllowNoRuleFolderAddin = "0" Then
            databaseResult = currentFolder.CalendrierConservation.CalendrierRegleConservation.ID
        Else
            databaseResult = 1
        End If
        Finally
            objSession.Dispose()
        End Try
        Return databaseResult
    End Function
#End Region

#Region "Validate Api licence"
    ''' <summary>
    ''' Validate the API licence
    ''' </summary>
    Public Function ValidateApiLicence() As Boolean
        Dim result As Boolean = False
        Dim objSession As DALSession
        objSession = GEDEntite.DALFactory.OpenSession()
        Dim valeur As String = GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("Module", "Licence Api AlroTo", objSession)
        ' Returns True only when the "Module"/"Licence Api AlroTo" value exists and decrypts to
        ' the fixed text. The Nothing check keeps DecryptTripleDES from being called on a missing
        ' value.
        If valeur IsNot Nothing AndAlso CryptoUtils.DecryptTripleDES(valeur) = "Licence Api AlroTo-acquis" Then
            result = True
        End If
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Returns 0 after committing, -11 when the user name already exists in membership, -12 when
    ''' CreateUser returns Nothing, and -1 on any exception after a rollback.
    ''' </summary>
    Public Function CreateNewUser(ByVal prenom As String, ByVal nom As String, ByVal userName As String, ByVal email As String, ByVal pwd As String) As Long
        m_logger.Debug("Début de la fonction CreateNewUser (AlroToWebDALService)")
        Dim mpUser As MembershipUser = Nothing
        Dim createStatus As MembershipCreateStatus
        Dim objProfileData As ProfileData = Nothing
        Dim databaseResult As Long = 0

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim profileproviderDAL = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL)
        Try
            ' The profile insert or update and the history record run inside this transaction. The
            ' membership calls go through Membership.Provider rather than objSession.
            objSession.BeginTransaction()

            Dim objProfileHistoUtils As New ProfileUserHistoUtils()

            Dim isApprouved As Boolean = True

            'Vérifier si le user existe dans la table de membership
            mpUser = Membership.Provider.GetUser(userName, False)

            If mpUser Is Nothing Then
                ' The password question and answer are empty, and the user name is passed as the
                ' provider user key.
                mpUser = Membership.Provider.CreateUser(userName, pwd, email, "", "", isApprouved, userName, createStatus)
                If mpUser Is Nothing Then
                    databaseResult = -12
                End If
            Else
                databaseResult = -11
            End If

            If databaseResult = 0 Then
                'update user
                mpUser.Email = email
                mpUser.IsApproved = isApprouved
                Membership.Provider.UpdateUser(mpUser)

                'Check if Profile data exist
                'if profile data doesn't exist create it
                Try
                    ' A RecordInexistantException yields a fresh ProfileData, which takes the
                    ' insert branch below when its ID is less than 1.
                    objProfileData = profileproviderDAL.GetProfile(mpUser.UserName, True)
                Catch ex As RecordInexistantException
                    objProfileData = New ProfileData
                End Try

                objProfileData.Prenom = prenom
                objProfileData.Nom = nom
                objProfileData.UserName = mpUser.UserName
                objProfileData.TypeOfUser = Enums.UserType.Standard
                objProfileData.AdminAllRepository = True


                'insert user
                If objProfileData.ID = 0 OrElse objProfileData.ID < 1 Then
                    ' The insert result replaces objProfileData, so the history entry below uses
                    ' the ID it returns.
                    objProfileData = profileproviderDAL.InsertProfileData(objProfileData, objProfileHistoUtils, True, True)
                Else

                    'update user
                    profileproviderDAL.UpdateProfileData(objProfileData, objProfileHistoUtils, True, True)

                End If
                'Save histo
                Dim saveDeatailsHistoInProfile As Boolean = False
                ' Detailed history is kept when the setting is absent or exactly "TRUE".
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    saveDeatailsHistoInProfile = True
                End If

                If saveDeatailsHistoInProfile Then
                    objProfileHistoUtils.SaveHisto(objSession, TypeEvenement.Ajouter, objProfileData.ID, objProfileData.UserName, GEDEntiteTypes.Usager, "")
                End If
                objSession.CommitTransaction()
            Else
                ' Reached for -11 or -12, so nothing written in this transaction is kept.
                objSession.RollbackTransaction()
            End If

        Catch ex As Exception
            objSession.RollbackTransaction()
            m_logger.Error("Fonction CreateNewUser, l'erreur suivante est survenu : " & ex.Message)
            databaseResult = -1

        Finally

            objSession.Dispose()

        End Try
        Return databaseResult
    End Function


    ''' <summary>
    ''' Deactivates by setting IsApproved to False rather than deleting the account. Returns -6 when
    ''' the membership user is missing and -1 on any exception, including a failed profile lookup.
    ''' It opens no transaction.
    ''' </summary>
    Public Function DeactivateUser(ByVal userName As String) As Long
        Dim databaseResult As Long = 0
        Dim objSession As DALSession = Nothing
        Try
            objSession = GEDEntite.DALFactory.OpenSession()
            Dim mpUser As MembershipUser
            Dim profile As ProfileData = Nothing
            Dim mpAncientUser As MembershipUser = Nothing

            mpUser = Membership.Provider.GetUser(userName, False)
            If mpUser Is Nothing Then
                databaseResult = -6
            End If

            If databaseResult = 0 Then
                profile = (DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL)).GetProfile(mpUser.UserName, True)
                Dim isToSaveDetails As Boolean = False
                Dim profileUserHisto As New ProfileUserHistoUtils()

                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    isToSaveDetails = True
                End If

                If isToSaveDetails Then
                    ' This is fetched before IsApproved changes so it can be passed alongside the
                    ' updated user to ValiderModificationsUsager ahead of saving the Supprimer
                    ' history entry.
                    mpAncientUser = Membership.Provider.GetUser(userName, False)
                End If
                'update user
                mpUser.IsApproved = False
                Membership.Provider.UpdateUser(mpUser)
                If isToSaveDetails Then
                    'validate user updated
                    profileUserHisto.ValiderModificationsUsager(mpAncientUser, mpUser)
                    'save histo
                    profileUserHisto.SaveHisto(objSession, TypeEvenement.Supprimer, profile.ID, userName, GEDEntiteTypes.Usager, "")
                End If
            End If

        Catch ex As Exception
            m_logger.Error("Fonction DeactivateUser, l'erreur suivante est survenu : " & ex.Message)
            databaseResult = -1
        Finally
            If objSession IsNot Nothing Then
                objSession.Dispose()
            End If
        End Try
        Return databaseResult
    End Function

End Class
