Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    ''' <summary>
    ''' Role contract, followed by the security profiles that group roles and are assigned to users
    ''' and groups.
    ''' </summary>
    Public Interface IRoleProviderDAL

        Sub CreateRole(ByVal roleName As String)

        Function DeleteRole(ByVal roleName As String) As Boolean

        ''' <summary>
        ''' The onlyOptCSP flag also appears on GetRolesForUser.
        ''' </summary>
        Function GetAllRoles(ByVal onlyOptCSP As Boolean) As String()

        Function GetRole(ByVal rolename As String) As RoleData

        ''' <summary>
        ''' applModule is an Enums.ApplModule value, and the result is a list of RoleData rather
        ''' than names.
        ''' </summary>
        Function GetRoleByModule(ByVal applModule As Enums.ApplModule) As SortableBindingList(Of RoleData)

        'Return roles for CSP convention . This method Is not part Of the Provider base class
        Function GetRolesCSP() As List(Of String)

        Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()

        Function GetRolesForUser(ByVal username As String, ByVal onlyOptCSP As Boolean) As String()

        Function GetUsersInRole(ByVal roleName As String) As String()

        Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean

        Function RoleExists(ByVal roleName As String) As Boolean


        '-------------------------------------------------------------------
        '--- ASSIGNATION DE ROLE

        'Insert d'un nouveau profile securite
        Function CreateProfileSecurite(ByVal profile As ProfileSecurite) As ProfileSecurite

        'Update
        Sub UpdateProfileSecurite(ByVal profile As ProfileSecurite)

        'Delete a Profil securite
        Function DeleteProfileSecurite(ByVal profileID As Long) As Boolean

        'Return a Profil securite.
        Function GetProfileSecurite(ByVal profileID As Long) As ProfileSecurite

        ''' <summary>
        ''' Overload of GetProfileSecurite keyed by titre. Passing a String or a Long decides which
        ''' overload runs.
        ''' </summary>
        Function GetProfileSecurite(ByVal titre As String) As ProfileSecurite

        'Retourne tous les profils securities.
        Function GetAllProfileSecurite() As ProfileSecuriteList

        ''' <summary>
        ''' This check is separate from DeleteProfileSecurite, which returns its own Boolean.
        ''' </summary>
        Function CanDeleteProfilSecurity(ByVal profileID As Long) As Boolean

        ''' <summary>
        ''' Returns role names as strings, while the add and remove methods take a numeric roleID.
        ''' </summary>
        Function GetRolesForProfileSecurite(ByVal IdProfileSecurite As Long) As String()

        'Assignation de roles aux profiles
        Sub AddRolesToProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long)

        'Suppressoin des roles 
        Sub RemoveRoleFromProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long)
        ''' <summary>
        ''' Takes only roleID, with no profile id.
        ''' </summary>
        Sub RemoveRolesFromAllProfileSecurite(ByVal roleID As Long)

        'WARNING !! Methode recursives : surcharge des logique client et serveur de la securities.
        Function GetProfileSecuriteForUser(ByVal userName As String) As ProfileSecuriteList

        'WARNING !! Methode recursives : surcharge des logique client et serveur de la securities.
        Function GetProfileSecuriteForGroup(ByVal idGroup As Long) As ProfileSecuriteList

        ''' <summary>
        ''' Unlike AddProfileSecuriteTo, there is no idGroup parameter.
        ''' </summary>
        Sub AddProfileSecuriteToUser(ByVal usagerID As Long, ByVal IdProfileSecurite As Long)

        'WARNING !! Methode recursives : surcharge des logique client et serveur de la securities.
        Sub AddProfileSecuriteTo(ByVal usagerID As Long, ByVal IdProfileSecurite As Long, ByVal idGroup As Long)

        ''' <summary>
        ''' Deletes here take numeric ids, while GetProfileSecuriteForUser takes a user name.
        ''' </summary>
        Sub DeleteAllProfileSecuriteFromUser(ByVal usagerID As Long)

        Sub DeleteAllProfileSecurityFromGroup(ByVal idGroup As Long)

    End Interface
End Namespace
