Imports System.Configuration
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Role provider that reads and writes roles through the IRoleProviderDAL that DALFactory returns
''' for the key "RoleProvider". Each method that reaches the database opens its own DALSession and
''' disposes it before returning. The DAL-backed methods log any error through the shared logger and
''' then rethrow it, so callers still see the original exception.
''' </summary>
Public Class InternalRoleProvider
    Inherits System.Web.Security.RoleProvider

#Region " ATTRIBUTS "

    ''' <summary>
    ''' Default application name, used until Initialize replaces it with the configured value or the
    ''' virtual path.
    ''' </summary>
    Private m_applicationName As String = "AlroTo"
    ''' <summary>
    ''' Shared by every instance of the provider, so all error messages go to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " PROPRIETES "

    Public Overrides Property ApplicationName() As String
        Get
            Return Me.m_applicationName
        End Get
        Set(ByVal value As String)
            Me.m_applicationName = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the "ActiveDirectory" app setting on every access. GetAllRoles uses it to decide
    ''' whether roles in the Active Directory category are exposed.
    ''' </summary>
    Public Shared ReadOnly Property IsSecurWithActiveDirectory As Boolean
        Get
            Dim res As Boolean
            Try
                ' A value such as "true" converts to True. A missing setting gives False, and a
                ' value that cannot convert throws, which the Catch below also turns into False.
                res = CType(ConfigurationManager.AppSettings("ActiveDirectory"), Boolean)
            Catch ex As Exception
                res = False
            End Try
            Return res
        End Get
    End Property

#End Region

#Region " METHODES "

#Region " RoleProvider "

    ''' <summary>
    ''' Called once by the provider infrastructure with the settings from configuration. The base
    ''' class must be initialised before the application name is resolved.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        ' Vérification des paramètres 
        If config Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        ' Initialiser les valeurs de la base du Provider  
        MyBase.Initialize(name, config)

        ' A missing, empty or whitespace-only applicationName, for example "  ", falls back to the
        ' hosting virtual path instead of keeping the default.
        If config.Item("applicationName") Is Nothing OrElse config.Item("applicationName").Trim = "" Then
            Me.m_applicationName = HostingEnvironment.ApplicationVirtualPath
        Else
            Me.m_applicationName = config.Item("applicationName")
        End If
    End Sub

    ''' <summary>
    ''' Role membership cannot be changed through this provider. Every call throws
    ''' NotImplementedException, whatever the arguments.
    ''' </summary>
    Public Overrides Sub AddUsersToRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Throw New NotImplementedException("Cette méthode n'est plus utilisable à cause des Profils de sécurité")
    End Sub

    ''' <summary>
    ''' Rejects names containing a comma and names that already exist before any write happens.
    ''' RoleExists opens and disposes its own session, so the existence check and the insert run in
    ''' separate sessions.
    ''' </summary>
    Public Overrides Sub CreateRole(ByVal roleName As String)

        ' The factory is fetched up front, but the session is only opened after both checks pass,
        ' so a rejected name never opens a session.
        Dim daof As DALFactory = DALFactory.GetInstance

        ' Vérification
        If roleName.IndexOf(",") >= 0 Then
            Throw New ArgumentException("Le nom du rôle ne peut pas contenir de virgule.")
        End If
        If Me.RoleExists(roleName) Then
            Throw New Provider.ProviderException("Le rôle existe déjà.")
        End If

        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        ' The session is disposed in Finally, so it is released whether CreateRole on the DAL
        ' succeeds or throws.
        Try
            objDAL.CreateRole(roleName)
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'ajout du rôle '" & roleName & "'", ex)
            Throw
        Finally
            session.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fails with ProviderException when the role does not exist. It returns True whenever it
    ''' returns at all, so a failed deletion reaches the caller as an exception, never as False.
    ''' </summary>
    Public Overrides Function DeleteRole(ByVal roleName As String, ByVal throwOnPopulatedRole As Boolean) As Boolean

        Dim daof As DALFactory = DALFactory.GetInstance

        ' Vérification
        If Not Me.RoleExists(roleName) Then
            Throw New Provider.ProviderException("Le rôle '" + roleName + "' est inexsitant")
        End If
        ' The populated-role check calls GetUsersInRole, which opens its own session. When
        ' throwOnPopulatedRole is False, the role is deleted without looking at its members.
        If throwOnPopulatedRole Then
            If Me.GetUsersInRole(roleName).Length > 0 Then
                Throw New Provider.ProviderException("Vous ne pouvez détruire un rôle ayant des usagers associés.")
            End If
        End If

        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            objDAL.DeleteRole(roleName)
        Catch ex As Exception
            m_logger.Error("Erreur lors de la suppression du rôle '" & roleName & "'", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Passes both arguments straight to the DAL. The empty array is returned only if the DAL call
    ''' completes without assigning a new result.
    ''' </summary>
    Public Overrides Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()
        Dim lstUsername() As String = New String() {}

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            lstUsername = objDAL.FindUsersInRole(roleName, usernameToMatch)
        Catch ex As Exception
            m_logger.Error("Erreur à la récupération des rôles pour l'usager '" & usernameToMatch & "'", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return lstUsername
    End Function

    ''' <summary>
    ''' The standard RoleProvider entry point delegates to the overload with onlyOptCSP set to
    ''' False.
    ''' </summary>
    Public Overrides Function GetAllRoles() As String()
        Return GetAllRoles(False)
    End Function

    ''' <summary>
    ''' Returns the DAL's role list filtered by module licensing. Each role is matched against the
    ''' RoleSysteme categories. A categorised role is kept only when its module's stored value, once
    ''' decrypted, equals that module's exact "-acquis" string. The Active Directory category is the
    ''' exception: it depends on the app setting instead. Roles that fall in no category are always
    ''' kept.
    ''' </summary>
    Public Overloads Function GetAllRoles(ByVal onlyOptCSP As Boolean) As String()
        Dim lstRoles() As String = New String() {}
        Dim lstLibres As New List(Of String)
        Dim lstContenantDiffusion As List(Of String)
        Dim lstContenantLienGala As List(Of String)
        Dim lstContenantVuePersoGC As List(Of String)
        Dim lstContenantTaches As List(Of String)
        Dim lstContenantContenants As List(Of String)
        Dim lstContenantLienGoogleEtImap As List(Of String)
        Dim lstContenantSecurityWithActiveDirectory As List(Of String)
        Dim lstContenantCreationObjetParFichierExcel As New List(Of String)
        Dim lstContenantAlroToInterfaceSimplifiee As New List(Of String)
        Dim lstContenantRechercheThesaurus As List(Of String)
        Dim lstContenantLienSharepoint As List(Of String)
        Dim lstContenantTaxonomie As List(Of String)

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            ' onlyOptCSP is passed through unchanged, so the DAL decides which roles the flag
            ' includes before any module filtering happens here.
            lstRoles = objDAL.GetAllRoles(onlyOptCSP)

            ' All category lists are derived from one RoleSystemeList fetched once, rather than
            ' loading the system roles again for each category.
            Dim roleSysList As RoleSystemeList = RoleSysteme.GetAllSystemRoles()
            lstContenantDiffusion = RoleSysteme.GetAllDiffusionRoles(roleSysList)
            lstContenantLienGala = RoleSysteme.GetAllLienGALARoles(roleSysList)
            lstContenantVuePersoGC = RoleSysteme.GetAllVuePersoGCRoles(roleSysList)
            lstContenantTaches = RoleSysteme.GetAllTachesRoles(roleSysList)
            lstContenantContenants = RoleSysteme.GetAllContenantsRoles(roleSysList)
            lstContenantLienGoogleEtImap = RoleSysteme.GetAllLienGoogleEtImapRoles(roleSysList)
            lstContenantSecurityWithActiveDirectory = RoleSysteme.GetAllSecurityWithActiveDirectoryRoles(roleSysList)
            lstContenantCreationObjetParFichierExcel = RoleSysteme.GetAllCreationObjetParExcelRoles(roleSysList)
            lstContenantAlroToInterfaceSimplifiee = RoleSysteme.GetAllAlroToInterfaceSimplifieeRoles(roleSysList)
            lstContenantRechercheThesaurus = RoleSysteme.GetAllRechercheThesaurusRoles(roleSysList)
            lstContenantLienSharepoint = RoleSysteme.GetAllLienSharepointRoles(roleSysList)
            lstContenantTaxonomie = RoleSysteme.GetAllTaxonomieRoles(roleSysList)

            'Ajoute les roels systemes correspondants aux modèles
            Dim modDiffusion As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Diffusion", session))
            Dim modLienGala As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Lien GALA", session))
            Dim modVuePersoGC As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Vue perso GC", session))
            Dim modTaches As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Taches", session))
            Dim modContenants As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Contenants", session))
            Dim modLienGoogleEtImap As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Lien Google et Imap", session))
            ' Unlike the other modules, this one is not read from the "Module" configuration
            ' group. It comes from the ActiveDirectory app setting through
            ' IsSecurWithActiveDirectory.
            Dim modSecurWithActiveDirectory As Boolean = IsSecurWithActiveDirectory
            Dim modCreationEnquetes As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Creation enquetes", session))
            Dim modCreationObjetParFichierExcel As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Creation objets par fichier excel", session))
            Dim modAlroToInterfaceSimplifiee As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "AlroTo Interface Simplifiee", session))
            Dim modAlroToInterfaceSimplifieeClassement As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "AlroTo Interface Simplifiee Classement", session))
            Dim modRechercheThesaurus As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Recherche Thesaurus", session))
            Dim modLienSharepoint As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Lien Sharepoint", session))
            Dim modTaxonomie As String = CryptoUtils.DecryptTripleDES(Config.ObtenirValeurParGroupeCle("Module", "Taxonomie", session))

            ' The ElseIf chain stops at the first category that contains the role. A role listed
            ' in two categories is judged only by the earlier one, and the literal-code check
            ' below applies only if no earlier category matched. The string comparisons are exact
            ' and case-sensitive. For example, a decrypted value of "Diffusion-acquis" keeps the
            ' Diffusion roles, and anything else drops them.
            For Each role In lstRoles
                If lstContenantDiffusion.IndexOf(role) > -1 Then
                    If modDiffusion = "Diffusion-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantLienGala.IndexOf(role) > -1 Then
                    If modLienGala = "Lien GALA-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantVuePersoGC.IndexOf(role) > -1 Then
                    If modVuePersoGC = "Vue perso GC-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantTaches.IndexOf(role) > -1 Then
                    If modTaches = "Tâches-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantContenants.IndexOf(role) > -1 Then
                    If modContenants = "Contenants-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantLienGoogleEtImap.IndexOf(role) > -1 Then
                    If modLienGoogleEtImap = "Lien Google et Imap-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantSecurityWithActiveDirectory.IndexOf(role) > -1 Then
                    If modSecurWithActiveDirectory Then lstLibres.Add(role)
                ElseIf role = "SY00151" Then
                    If modCreationEnquetes = "Creation enquetes-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantCreationObjetParFichierExcel.IndexOf(role) > -1 Then
                    If modCreationObjetParFichierExcel = "Creation objets par fichier excel-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantAlroToInterfaceSimplifiee.IndexOf(role) > -1 Then
                    ' Within the simplified-interface category, SY00162 and SY00156 depend on one
                    ' module and SY00161 depends on the "Classement" module. Any other role in
                    ' that category is dropped, whatever the module values are.
                    If (role = "SY00162" OrElse role = "SY00156") AndAlso modAlroToInterfaceSimplifiee = "AlroTo Interface Simplifiee-acquis" Then
                        lstLibres.Add(role)
                    ElseIf role = "SY00161" AndAlso modAlroToInterfaceSimplifieeClassement = "AlroTo Interface Simplifiee Classement-acquis" Then
                        lstLibres.Add(role)
                    End If
                ElseIf lstContenantRechercheThesaurus.IndexOf(role) > -1 Then
                    If modRechercheThesaurus = "Recherche Thesaurus-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantLienSharepoint.IndexOf(role) > -1 Then
                    If modLienSharepoint = "Lien Sharepoint-acquis" Then lstLibres.Add(role)
                ElseIf lstContenantTaxonomie.IndexOf(role) > -1 Then
                    If modTaxonomie = "Module Taxonomie-acquis" Then lstLibres.Add(role)
                Else ' rôle non classé dans une liste, il ne provient pas d'un module
                    ' Roles outside every module category are never filtered.
                    lstLibres.Add(role)
                End If
            Next

        Catch ex As Exception
            ' Any failure is logged and rethrown, including a configuration lookup or decryption
            ' error, so no partial list is returned.
            m_logger.Error("Erreur à la récupération de tous les rôles", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        ' Kept roles stay in the order the DAL returned them.
        Return lstLibres.ToArray
    End Function


    ''' <summary>
    ''' Resolves the current convention ID, then picks the user's roles by profile type.
    ''' Administrators get all licensed roles, members get a fixed single role, and everyone else
    ''' gets their assigned roles. CSP-exclusive roles are then removed when the convention is not a
    ''' CSP convention.
    ''' </summary>
    Public Overrides Function GetRolesForUser(ByVal username As String) As String()

        Dim lstRoles() As String

        'Contrôle le profil Csp de la convention courante
        Dim currentConvID As Long = 0
        ' Stays False when no convention can be found, which makes this method skip CSP filtering
        ' entirely.
        Dim isCspConv As Boolean = False

        Dim currentCookie As HttpCookie = Nothing
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        Using session
            Try
                Dim oSession As HttpSessionState = HttpContext.Current.Session
                ' The Convention object stored in the ASP.NET session takes priority. The
                ' "CurrentConventionForRoles" cookie is consulted only when the session holds no
                ' Convention.
                If oSession IsNot Nothing AndAlso oSession("_ged_convention_") IsNot Nothing AndAlso TypeOf (oSession("_ged_convention_")) Is Convention Then
                    currentConvID = CType(oSession("_ged_convention_"), Convention).ID
                Else
                    If HttpContext.Current.Request.Cookies("CurrentConventionForRoles") IsNot Nothing Then
                        currentCookie = HttpContext.Current.Request.Cookies("CurrentConventionForRoles")
                        ' A cookie value such as "42" gives ID 42, while a non-numeric value
                        ' leaves the ID at 0.
                        If IsNumeric(currentCookie.Value) Then
                            currentConvID = Long.Parse(currentCookie.Value)
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
            ' Any exception while reading the session or cookie, such as there being no current
            ' HttpContext, is swallowed and leaves currentConvID at 0. With 0 the CSP lookup is
            ' skipped.
            If currentConvID > 0 Then isCspConv = DAL.Parametres.GetParamIsCspConv(session, currentConvID)

            'Verifie si l'usager est admin 
            Dim reqUserProfile As IProfileProviderDAL = CType(GEDEntite.DALFactory.GetDAL(session, "ProfileProvider"), IProfileProviderDAL)
            ' The profile comes from the profile DAL on the same session that this method's Using
            ' block disposes.
            Dim pdata As ProfileData = reqUserProfile.GetProfile(username, False)
            ' Administrator status is evaluated per convention. When no convention was found, 0 is
            ' passed.
            Dim isAdmin As Boolean = pdata.IsAdministrator(currentConvID)

            Dim isMemberUser As Boolean = pdata.TypeOfUser = Enums.UserType.Member

            ' The order of these checks sets the precedence: administrator first, then member,
            ' then the user's own assigned roles.
            If isAdmin Then
                ' Administrators receive every role that survives module licensing, not just the
                ' roles assigned to them. The CSP flag of the convention is passed as onlyOptCSP.
                lstRoles = Me.GetAllRoles(isCspConv)
            ElseIf isMemberUser Then
                lstRoles = Me.GetRolesForMember()
            Else
                lstRoles = Me.GetRolesForUser(username, isCspConv)
            End If

            ' Filtering applies only when a convention ID was found and that convention is not
            ' CSP. Without a convention, the roles are returned as selected above.
            If currentConvID > 0 AndAlso Not isCspConv Then
                Dim lstNoCSPRoles As New List(Of String)
                Dim csprolesExc As List(Of String) = RoleSysteme.GetAllCSPExclusive()
                For Each role As String In lstRoles
                    If csprolesExc.IndexOf(role) = -1 Then
                        lstNoCSPRoles.Add(role)
                    End If
                Next
                lstRoles = lstNoCSPRoles.ToArray

                'Enleve roles visibles pour les administrateurs parametrés en Cle dans le web.config
                If isAdmin Then
                    ' RolesNotVisible is a comma-separated list whose entries are trimmed, so "A,
                    ' B" hides both "A" and "B". It is applied only to administrators, and only
                    ' inside the non-CSP convention branch.
                    Dim strRolesNotVisible As String = ConfigurationManager.AppSettings("RolesNotVisible")
                    If Not String.IsNullOrEmpty(strRolesNotVisible) Then
                        Dim roleVis As String() = strRolesNotVisible.Split(","c)
                        Dim lstRolNotVis As New List(Of String)
                        For Each rvis In roleVis
                            lstRolNotVis.Add(rvis.Trim())
                        Next
                        lstNoCSPRoles = New List(Of String)
                        For Each role As String In lstRoles
                            If lstRolNotVis.IndexOf(role) = -1 Then
                                lstNoCSPRoles.Add(role)
                            End If
                        Next
                        lstRoles = lstNoCSPRoles.ToArray
                    End If
                End If
            End If
        End Using

        ' Every path through the If chain above assigns lstRoles before it is returned.
        Return lstRoles
    End Function

    'Fonction ajoutée pour obtenir les roles d'un membre (Cf GALMEZA.Weldarex.AlroTo.GED.Convention) ayant acces direct à des objet
    Private Function GetRolesForMember() As String()
        ' Members get this one fixed role code no matter which convention is current.
        Dim lstRoles() As String = {"SY00141"} 'Seul droit du membre
        Return lstRoles
    End Function


    ''' <summary>
    ''' Roles actually assigned to the user, as the DAL returns them for the given CSP flag. Errors
    ''' are logged and rethrown.
    ''' </summary>
    Private Overloads Function GetRolesForUser(ByVal username As String, ByVal onlyOptCSP As Boolean) As String()
        Dim lstRoles() As String = New String() {}

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            lstRoles = objDAL.GetRolesForUser(username, onlyOptCSP)
        Catch ex As Exception
            m_logger.Error("Erreur à la récupération des rôles d'un usager.", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return lstRoles
    End Function

    ''' <summary>
    ''' Also used by DeleteRole to decide whether a role still has users when throwOnPopulatedRole
    ''' is set.
    ''' </summary>
    Public Overrides Function GetUsersInRole(ByVal roleName As String) As String()
        Dim lstUsername() As String = New String() {}

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            lstUsername = objDAL.GetUsersInRole(roleName)
        Catch ex As Exception
            m_logger.Error("Erreur à la récupération des usagers pour le rôle '" & roleName & "'", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return lstUsername
    End Function

    ''' <summary>
    ''' Asks the DAL directly and does not go through GetRolesForUser. The administrator expansion,
    ''' the member role and the CSP filtering therefore do not affect this answer.
    ''' </summary>
    Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean
        Dim userInRole As Boolean = False

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            userInRole = objDAL.IsUserInRole(username, roleName)
        Catch ex As Exception
            m_logger.Error("Erreur à la vérification si l'usager '" & username & "' a le rôle '" & roleName & "'", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return userInRole
    End Function

    ''' <summary>
    ''' Like AddUsersToRoles, every call throws NotImplementedException.
    ''' </summary>
    Public Overrides Sub RemoveUsersFromRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Throw New NotImplementedException("Cette méthode n'est plus utilisable à cause des Profils de sécurité")
    End Sub

    ''' <summary>
    ''' Used by CreateRole and DeleteRole as a precondition. Each call opens and disposes its own
    ''' session.
    ''' </summary>
    Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
        Dim exists As Boolean = False

        Dim daof As DALFactory = DALFactory.GetInstance
        Dim session As DALSession = DALFactory.GetInstance.OpenSession

        ' Instanciation du DAL
        Dim objDAL As IRoleProviderDAL = DirectCast(daof.GetDAL(session, "RoleProvider"), IRoleProviderDAL)

        Try
            exists = objDAL.RoleExists(roleName)
        Catch ex As Exception
            m_logger.Error("Erreur à la vérification si le rôle '" & roleName & "' existe", ex)
            Throw
        Finally
            session.Dispose()
        End Try

        Return exists
    End Function

#End Region

#End Region

End Class
