Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Web.Security

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Optimization
Imports GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports GALMEZA.AntiXSSProtection

Partial Public Class AlroToWebDALService

    Public Sub New()
        Dim strLogConfigFileValue As String = System.Configuration.ConfigurationManager.AppSettings("LoggerConfigurationFile")
        LoggingManager.Configure(System.AppDomain.CurrentDomain.BaseDirectory & "\" & strLogConfigFileValue)
        m_logger = LoggingManager.GetLogger
        m_logger.Info("Systeme de loging initialise")

        Try
            If ConfigurationManager.ConnectionStrings("default") IsNot Nothing Then
                Dim dal As DALFactory = DALFactory.GetInstance
                GEDEntite.DALFactory = dal
                AbstractCommand.DALFactory = dal
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'initialisation de la DALFactory", ex)
        End Try

        Dim nomGroupeAdmin As String = ConfigurationManager.AppSettings("NomGroupeAdmin")

        DACLManager.GetInstance().Init(nomGroupeAdmin)

    End Sub

    ''' <summary>
    ''' Fonction qui valide si un utilisateur est valide à partir de son UserID
    ''' </summary>
    ''' <param name="userID">UserID</param>
    ''' <returns>Integer selon le code de retour de la fonction Authenticate</returns>
    Public Function IsValidUserID(ByVal userID As String) As Integer
        m_logger.Debug("Début de la fonction IsValidUser (AlroToWebDALService)")

        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Dim userName As String = String.Empty
        Using dal
            userName = GetAlrotoUserName(userID, True, dal)
        End Using

        If String.IsNullOrEmpty(userName) Then
            Return -1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Fonction qui valide si un utilisateur est valide à partir de son Login et password
    ''' </summary>
    ''' <param name="login">Login</param>
    ''' <param name="password">Pasword</param>
    ''' <returns>Integer selon le code de retour de la fonction Authenticate</returns>
    Public Function Authenticate(ByVal login As String, ByVal password As String) As Integer
        m_logger.Debug("Début de la fonction Authenticate (AlroToWebDALService)")

        Dim isAuth As Boolean

        If ConfigurationManager.AppSettings("ActiveDirectory") = "TRUE" Then
            ADDataProvider.ConnectionString = ConfigurationManager.AppSettings("ConnexionAD")
            ADUserDataProvider.GetAllFilter = ConfigurationManager.AppSettings("GetAllFilter")
            ADGroupDataProvider.GetAllGroupFilter = ConfigurationManager.AppSettings("GetAllGroupFilter")
            ADUserDataProvider.GetByUserNameFilter = ConfigurationManager.AppSettings("GetByUserNameFilter")

            ADUserDataProvider.LastNameProperty = ConfigurationManager.AppSettings("LastNameProperty")
            ADUserDataProvider.FirstNameProperty = ConfigurationManager.AppSettings("FirstNameProperty")
            ADUserDataProvider.UserNameProperty = ConfigurationManager.AppSettings("UserNameProperty")
            ADUserDataProvider.UserDomainName = ConfigurationManager.AppSettings("UserDomainName")
            ADUserDataProvider.WhenCreatedProperty = ConfigurationManager.AppSettings("WhenCreatedProperty")
            ADUserDataProvider.WhenChangedProperty = ConfigurationManager.AppSettings("WhenChangedProperty")

            ADDataProvider.UserName = ConfigurationManager.AppSettings("UserName")
            ADDataProvider.Password = ConfigurationManager.AppSettings("Password")
            ADDataProvider.AuthenticationType = ConfigurationManager.AppSettings("AuthenticationTypes")

            ADUserDataProvider.EmailProperty = ConfigurationManager.AppSettings("EmailProperty")

            ADGroupDataProvider.MemberProperty = ConfigurationManager.AppSettings("MemberProperty")
            ADGroupDataProvider.NameProperty = ConfigurationManager.AppSettings("NameProperty")

            '-------------------------------------------------------------------------------------------------
            '                               MODIF PROVISOIRE                                                  '
            '-------------------------------------------------------------------------------------------------
            ADDataProvider.ConnexionAD = ConfigurationManager.AppSettings("ConnexionAD")
            ADGroupDataProvider.GetByGroupNameFilter = ConfigurationManager.AppSettings("GetByGroupNameFilter")
            ADDataProvider.CNProperty = ConfigurationManager.AppSettings("CN")
            ADUserDataProvider.UserAccountControlProperty = ConfigurationManager.AppSettings("UserAccountControl")
            ADUserDataProvider.MemberOfProperty = ConfigurationManager.AppSettings("MemberOfProperty")
            ADGroupDataProvider.MemberOfProperty = ConfigurationManager.AppSettings("MemberOfProperty")
            ADGroupDataProvider.WhenChangedProperty = ConfigurationManager.AppSettings("WhenChangedProperty")
            '-------------------------------------------------------------------------------------------------
            '                               FIN MODIF PROVISOIRE                                              '
            '-------------------------------------------------------------------------------------------------

            ADUserDataProvider.PreLoginString = ConfigurationManager.AppSettings("PreLoginString")
            ADUserDataProvider.PostLoginString = ConfigurationManager.AppSettings("PostLoginString")
            ADUserDataProvider.ADChaineARemplacerPourCN = ConfigurationManager.AppSettings("ADChaineARemplacerPourCN")
            ADUserDataProvider.ADChaineTemporaireDeRemplacementPourCN = ConfigurationManager.AppSettings("ADChaineTemporaireDeRemplacementPourCN")
            ADUserDataProvider.ADChaineDeReplacementPourCN = ConfigurationManager.AppSettings("ADChaineDeReplacementPourCN")

            ADGroupDataProvider.ADChaineARemplacerPourCN = ConfigurationManager.AppSettings("ADChaineARemplacerPourCN")
            ADGroupDataProvider.ADChaineTemporaireDeRemplacementPourCN = ConfigurationManager.AppSettings("ADChaineTemporaireDeRemplacementPourCN")
            ADGroupDataProvider.ADChaineDeReplacementPourCN = ConfigurationManager.AppSettings("ADChaineDeReplacementPourCN")

            Dim dataProvider As New ADUserDataProvider()

            isAuth = dataProvider.ValidateUserAlroTo(login, password, Nothing)
        ElseIf ConfigurationManager.AppSettings("CASAuthentication") = "TRUE" Or (ConfigurationManager.AppSettings.AllKeys.Contains("AzureActiveDirectory") AndAlso ConfigurationManager.AppSettings("AzureActiveDirectory") = "TRUE") Or (ConfigurationManager.AppSettings.AllKeys.Contains("ExternalSSO") AndAlso ConfigurationManager.AppSettings("ExternalSSO") = "TRUE") Then
            Dim mu As MembershipUser = Membership.GetUser(login)
            If mu IsNot Nothing Then
                If mu.IsApproved Then
                    If ConfigurationManager.AppSettings.AllKeys.Contains("AzureActiveDirectory") AndAlso ConfigurationManager.AppSettings("AzureActiveDirectory") = "TRUE" Then
                        Dim azureActiveDirectoryManager As New GraphDataManager()
                        Dim accessToken = azureActiveDirectoryManager.GetUserToken(login)
                        If accessToken IsNot Nothing Then
                            isAuth = True
                        Else
                            isAuth = True
                            Return -2
                        End If
                    Else
                        isAuth = True
                    End If
                End If
            End If
        Else
            isAuth = Membership.ValidateUser(login, password)
        End If

        If isAuth Then
            Return 1
        Else
            'password Incorrect
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Permet de verifier si le userName est présent dans la base de données
    ''' </summary>
    ''' <param name="login">Login</param>
    ''' <returns>OUI si le userName est présent dans la base de données</returns>
    Public Function ValidateUserName(ByVal login As String) As Boolean
        Dim mu As MembershipUser = Membership.GetUser(login)
        If mu IsNot Nothing Then
            If mu.IsApproved Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Permet de savoir si application ne fonctionne plus avec l'annuaire AD mais avec le domaine |
    ''' User = Domaine\UserName
    ''' </summary>
    ''' <returns>Booleen</returns>
    Public Function AuthenticateDomain() As Boolean
        m_logger.Debug("Début de la fonction AuthenticateDomain (AlroToWebDALService)")

        If ConfigurationManager.AppSettings("ActiveDirectory") = "TRUE" AndAlso ConfigurationManager.AppSettings("AskDomainAtLogin") = "TRUE" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Permet d'Inserer ou updater le userID et le username
    ''' </summary>
    ''' <param name="userID">userID</param>
    ''' <param name="login">Login</param>
    ''' <returns>Integer</returns>
    Public Function SetUserID(ByVal userID As String, ByVal login As String) As Integer
        m_logger.Debug("Début de la fonction SetUserID (AlroToWebDALService)")

        Dim codeRetour As Integer = 1
        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Using dal
            Try
                'Recherche le userID
                Dim GEDExternalUserID As ExternalUserID = ExternalUserID.GetExternalUserID(userID, dal)
                If GEDExternalUserID Is Nothing OrElse String.IsNullOrEmpty(GEDExternalUserID.UserName) Then
                    'userID non présent dans la table, donc insertion avec le loginName.
                    Dim newObject As New ExternalUserID(login, userID)
                    newObject.Save(dal)
                ElseIf GEDExternalUserID.UserName <> login Then
                    'Il existe un login associé a ce userid que l'on update
                    GEDExternalUserID.UserName = login
                    GEDExternalUserID.Save(dal)
                End If
            Catch dalEx As DALException
                'Une erreur s'est produite
                codeRetour = -1
            End Try
        End Using
        Return codeRetour
    End Function

    Public Function GetListOfConventions(ByVal userID As String, _
                                         ByRef conventionsID() As Integer, _
                                         ByRef conventionsTitle() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfConventions (AlroToWebDALService)")

        Dim conventionsIDlng() As Long = Nothing

        Dim intResult As Integer = Me.GetListOfConventionsWithParamAuthentification(userID, True, conventionsIDlng, conventionsTitle)

        If conventionsIDlng IsNot Nothing Then
            'utilisation de cols pour contenir la nouvelle collection de conventionsID de type Integer
            Dim cols As New Generic.List(Of Integer)
            For Each item As Long In conventionsIDlng
                cols.Add(item)
            Next
            conventionsID = cols.ToArray
        Else
            conventionsID = Nothing
        End If

        Return intResult
    End Function

    Public Function GetListOfConventions2(ByVal userID As String, _
                                         ByRef conventionsID() As Integer, _
                                         ByRef conventionsTitle() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfConventions2 (AlroToWebDALService)")

        Dim conventionsIDlng() As Long = Nothing

        Dim intResult As Integer = Me.GetListOfConventionsWithParamAuthentification(userID, False, conventionsIDlng, conventionsTitle)

        If conventionsIDlng IsNot Nothing Then
            'utilisation de cols pour contenir la nouvelle collection de conventionsID de type Integer
            Dim cols As New Generic.List(Of Integer)
            For Each item As Long In conventionsIDlng
                cols.Add(item)
            Next
            conventionsID = cols.ToArray
        Else
            conventionsID = Nothing
        End If

        Return intResult
    End Function

    ''' <summary>
    '''   Cette fonction traite une liste de conventions donnée. Voici les différents traitements qu'elle applique,
    '''   dans l'ordre:
    ''' 
    '''   <list type="number">
    '''     <item>Charger toutes les conventions.</item>
    '''     <item>Charger le Principal AlroTo associé à l'utilisateur.</item>
    '''     <item>Pour chaque convention présente dans la liste:<list type="number">
    '''     <item>Charger le dossier racine de la convention.</item>
    '''     <item>Vérifier si l'utilisateur a la permission de lecture sur cette convention en utilisant
    '''     le Principal AlroTo.</item>
    '''     <item>Ajouter la convention à la liste des conventions autorisées.</item></list></item>
    '''   </list>
    ''' </summary>
    ''' <param name="userID">identifiant unique de l'utilisateur.</param>
    ''' <param name="hasExternalAuthentification">Flag déterminant si l'utilisateur s'authentifie via ActiveDirectory (CAS)</param>
    ''' <param name="conventionsID">ByRef. Reçoit la liste des identifiants des conventions provenant du DAL.</param>
    ''' <param name="conventionsTitle">ByRef. Reçoit la liste des codes de conventions présentes dans la base.</param>
    ''' <returns>Code de retour AlroTo.</returns>
    ''' <remarks>
    ''' Ignorer la liste des conventions cachées.
    ''' </remarks>
    Public Function GetListOfConventionsWithParamAuthentification(ByVal userID As String, _
                                                                  ByVal hasExternalAuthentification As Boolean, _
                                                                  ByRef conventionsID() As Long, _
                                                                  ByRef conventionsTitle() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfConventionsWithParamAuthentification (AlroToWebDALService)")

        conventionsID = Nothing
        conventionsTitle = Nothing

        Dim conventionsListID As New Generic.List(Of Long)
        Dim conventionsListTitle As New Generic.List(Of String)

        'Chargement des conventions depuis la base de données.
        Dim cnvList As ConventionsList = Nothing

        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Using dal
            'On Récupère la liste des conventions.
            cnvList = Convention.ObtenirConventionList(dal)

            'Charger le utilisateur AlroTo depuis la base.
            Dim strLogin As String = GetAlrotoUserName(userID, hasExternalAuthentification, dal)
            'Appel de la méthode de la BLL AlroTo pour la vérification de l'accès.
            Dim cnvListFinal As New ConventionsList
            For Each conv As Convention In cnvList
                Dim dfConv As Dossier = Dossier.GetDossier(conv.DossierId, dal)
                If GetAlrotoPrincipal(strLogin, conv, dal).HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, dfConv, True) Then
                    cnvListFinal.Add(conv)
                End If
            Next

            If Not String.IsNullOrEmpty(Parametres.HiddenRepositories) Then
                cnvListFinal = Convention.FilterHiddenRepositories(cnvListFinal)
            End If

            For Each cnv As Convention In cnvListFinal
                'Cette convention est à conserver dans la liste
                conventionsListID.Add(CInt(cnv.ID))
                conventionsListTitle.Add(cnv.Code)
            Next
        End Using

        'Vérification du count de la liste pour déterminer si on retourne un succès ou un fail
        Dim retour As Integer
        If conventionsListID.Count > 0 Then
            conventionsID = conventionsListID.ToArray
            conventionsTitle = conventionsListTitle.ToArray
            retour = 1
        Else
            retour = -1
        End If

        Return retour
    End Function

    Public Function GetListOfFolders(ByVal userID As String, ByVal conventionID As Integer, ByVal folderId As Integer, ByRef foldersID() As Integer, ByRef foldersTitle() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfFolders (AlroToWebDALService)")

        Dim foldersIDlng() As Long = Nothing

        Dim intResult As Integer = Me.GetListOfFoldersWithParamAuthentification(userID, conventionID, folderId, True, foldersIDlng, foldersTitle, True)

        If foldersIDlng IsNot Nothing Then
            'utilisation de cols pour contenir la nouvelle collection de foldersID de type Integer
            Dim cols As New Generic.List(Of Integer)
            For Each item As Long In foldersIDlng
                cols.Add(item)
            Next
            foldersID = cols.ToArray
        Else
            foldersID = Nothing
        End If

        Return intResult
    End Function

    Public Function GetListOfFoldersWithIcon(ByVal userID As String, _
                                             ByVal conventionID As Integer, _
                                             ByVal folderId As Integer, _
                                             ByRef foldersID() As Long, _
                                             ByRef foldersTitle() As String, _
                                             ByRef foldersIcon() As String, _
                                             Optional ByRef foldersDesc() As String = Nothing _
                                            ) As Integer
        m_logger.Debug("Début de la fonction GetListOfFoldersWithIcon (AlroToWebDALService)")

        foldersID = Nothing
        foldersTitle = Nothing

        Dim listeDossiers As DossierList = Nothing
        Dim listeID As New Generic.List(Of Long)
        Dim listeFoldersIcon As New Generic.List(Of String)
        Dim listeTitle As New Generic.List(Of String)
        Dim listeDesc As New Generic.List(Of String)

        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Dim dossierDAL As IDossierDAL = CType(GEDEntite.DALFactory.GetDAL(dal, "dossier"), IDossierDAL)
        Using dal
            Try
                ' CORRECTION 1319 - Nouveau code
                Dim conv As Convention = Convention.GetConvention(conventionID, dal)

                ' CORRECTION 1319 - Nouveau code
                Dim strLogin As String = GetAlrotoUserName(userID, True, dal)

                ' CORRECTION 1319 - Nouvelle ligne ajoutante.
                Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(strLogin, conv, dal)

                listeDossiers = dossierDAL.GetDossierEnfantList(folderId)

                For Each fdr In listeDossiers
                    If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, fdr, True) Then
                        listeID.Add(fdr.ID)
                        listeTitle.Add(fdr.Titre)
                        listeFoldersIcon.Add(fdr.NumeroIcone)
                        listeDesc.Add(fdr.description)
                    End If
                Next

                If listeID.Count > 0 Then
                    foldersID = listeID.ToArray
                    foldersTitle = listeTitle.ToArray
                    foldersIcon = listeFoldersIcon.ToArray
                    foldersDesc = listeDesc.ToArray()
                End If
            Catch ex As Exception
                foldersID = Nothing
                foldersTitle = Nothing
                foldersIcon = Nothing
                Return -1
            End Try
        End Using

        Return 1
    End Function

    Public Function GetListOfFavoriteFoldersWithIcon(ByVal userID As String, _
                                                     ByVal conventionID As Integer, _
                                                     ByRef foldersID() As Long, _
                                                     ByRef foldersTitle() As String, _
                                                     ByRef foldersIcon() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfFavoriteFoldersWithIcon (AlroToWebDALService)")

        foldersID = Nothing
        foldersTitle = Nothing
        foldersIcon = Nothing

        Dim favoriteFolders As List(Of Long) = Nothing

        Dim listeDossiers As New DossierList
        Dim listeID As New Generic.List(Of Long)
        Dim listeFoldersIcon As New Generic.List(Of String)
        Dim listeTitle As New Generic.List(Of String)

        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        'Utilisation de la DAL pour la récupération de la convention

        Dim dossierDAL As IDossierDAL = CType(GEDEntite.DALFactory.GetDAL(dal, "dossier"), IDossierDAL)
        Using dal
            Try
                ' CORRECTION 1319 - Nouveau code
                Dim conv As Convention = Convention.GetConvention(conventionID, dal)

                ' CORRECTION 1319 - Nouveau code
                Dim strLogin As String = GetAlrotoUserName(userID, True, dal)

                Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(strLogin, conv, dal)

                favoriteFolders = GetFavoriteFoldersList(conventionID, strLogin)

                For Each idFavorite As Long In favoriteFolders
                    Try
                        listeDossiers.Add(Dossier.GetDossier(idFavorite, dal))
                    Catch dalEx As Exception
                    End Try
                Next

                For Each fdr In listeDossiers
                    If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, fdr, True) Then
                        listeID.Add(fdr.ID)
                        listeTitle.Add(fdr.Titre)
                        listeFoldersIcon.Add(fdr.NumeroIcone)
                    End If
                Next

                If listeID.Count > 0 Then
                    foldersID = listeID.ToArray
                    foldersTitle = listeTitle.ToArray
                    foldersIcon = listeFoldersIcon.ToArray
                End If
            Catch ex As Exception
                foldersID = Nothing
                foldersTitle = Nothing
                foldersIcon = Nothing
                Return -1
            End Try
        End Using

        Return 1
    End Function

    Private Function GetFavoriteFoldersList(conventionID As Integer, username As String) As Generic.List(Of Long)
        Dim listFavoriteFolders As New Generic.List(Of Long)

        Dim pref As UserPreference = GetUserPreference(username)
        If pref IsNot Nothing Then
            If Not String.IsNullOrEmpty(pref.Value) Then
                Dim listeFavoritesFoldersGroups As List(Of FavoriteFolder) = JsonConvert.DeserializeObject(Of List(Of FavoriteFolder))(AntiXSSProtectionService.DecodeHTML(pref.Value))
                For Each favorite As FavoriteFolder In listeFavoritesFoldersGroups
                    If favorite.ConventionID = conventionID Then
                        listFavoriteFolders = favorite.FoldersID
                        Exit For
                    End If
                Next

                'Le groupe de dossiers associé à la convention est introuvable
            End If
        End If

        Return listFavoriteFolders
    End Function

    Private Function GetUserPreference(userName As String) As UserPreference
        Dim membershipData As MembershipUserData = Nothing
        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Dim membershipDAL As IMembershipProviderDAL = CType(GEDEntite.DALFactory.GetDAL(dal, "MembershipProvider"), IMembershipProviderDAL)
        Using dal
            membershipData = membershipDAL.GetUser(userName)
            If membershipData IsNot Nothing Then
                Dim preferenceDAL As IUserPreferenceDAL = CType(GEDEntite.DALFactory.GetDAL(dal, "UserPreference"), IUserPreferenceDAL)
                Dim pref As UserPreference = preferenceDAL.GetByUserGroupAndKey(membershipData.Id, 1, 2)
                If pref IsNot Nothing Then
                    Return pref
                End If
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    '''   Retourne les dossiers enfant du dossier
    ''' </summary>
    ''' <param name="userID">UserID</param>
    ''' <param name="conventionID">ID de la convention de laquelle les dossiers sont extaits</param>
    ''' <param name="folderId">ID du dossier dont on veut obtenir les dossiers enfants</param>
    ''' <param name="hasExternalAuthentification">Indique si l'utilisateur s'est authentifié à partir du portail</param>
    ''' <param name="foldersID">Liste des ID des dossiers enfants retournés ByRef</param>
    ''' <param name="foldersTitle">Liste des titres des dossiers enfants retournés ByRef</param>
    ''' <returns>1 si des dossiers sont retournés, sinon 0</returns>
    ''' <remarks>
    ''' Ajout du paramètre checkSecurity pour indiquer si on vérifie les droits de l'utilisateur.
    ''' Ajout de Stopwatch pour évaluer le temps d'exécution de la fonction.
    ''' </remarks>
    Public Function GetListOfFoldersWithParamAuthentification(ByVal userID As String, ByVal conventionID As Long, ByVal folderId As Long, ByVal hasExternalAuthentification As Boolean, ByRef foldersID() As Long, ByRef foldersTitle() As String, ByVal checkSecurity As Boolean) As Integer
        Dim stopwatchMesure As Stopwatch = Stopwatch.StartNew

        m_logger.Debug("Début de la fonction GetListOfFoldersWithParamAuthentification (AlroToWebDALService)")
        foldersID = Nothing
        foldersTitle = Nothing

        Dim listeDossiers As DossierList = Nothing
        Dim listeID As New Generic.List(Of Long)
        Dim listeTitle As New Generic.List(Of String)

        Dim dal As DALSession = GEDEntite.DALFactory.OpenSession
        Dim dossierDAL As IDossierDAL = CType(GEDEntite.DALFactory.GetDAL(dal, "dossier"), IDossierDAL)
        Using dal
            Try
                ' CORRECTION 1319 - Nouveau enregistrement
                m_logger.Debug($"Recherche de la conventionID: {conventionID}")
                Dim conv As Convention = Convention.GetConvention(conventionID, dal)

                ' CORRECTION 1319 - Nouveau code
                m_logger.Debug($"Recherche de l'utilisateur : {userID}")
                Dim strLogin As String = GetAlrotoUserName(userID, hasExternalAuthentification, dal)

                ' CORRECTION 1319 - Nouvelle ligne ajoutante.
                Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(strLogin, conv, dal)

                m_logger.Debug($"Recherche des sous dossiers pour le dossier id : {folderId}")
                listeDossiers = dossierDAL.GetDossierEnfantList(folderId)
                If listeDossiers IsNot Nothing Then
                    m_logger.Debug($"Il y a : {listeDossiers.Count} sous dossiers")
                Else
                    m_logger.Debug($"DossierLst is Nothing, aucun sous dossier trouvé")
                End If

                For Each fdr In listeDossiers
                    If checkSecurity Then
                        If principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, fdr, True) Then
                            listeID.Add(fdr.ID)
                            listeTitle.Add(fdr.Titre)
                        End If
                    Else
                        listeID.Add(fdr.ID)
                        listeTitle.Add(fdr.Titre)
                    End If
                Next

                If listeID.Count > 0 Then
                    foldersID = listeID.ToArray
                    foldersTitle = listeTitle.ToArray
                End If
            Catch ex As Exception
                m_logger.Error("Un erreur s'est produite dans la fonction GetListOfFoldersWithParamAuthentification", ex)
                foldersID = Nothing
                foldersTitle = Nothing
            End Try
        End Using

        stopwatchMesure.Stop()

        m_logger.Debug($"Fin de la fonction GetListOfFoldersWithParamAuthentification en {stopwatchMesure.ElapsedMilliseconds} ms")

        If foldersID IsNot Nothing Then
            m_logger.Debug($"La fonction retourne 1, avec : {listeDossiers.Count} sous dossiers")
            Return 1
        End If

        m_logger.Debug("La fonction retourne 0, aucun dossier retourné.")
        Return 0
    End Function

End Class
