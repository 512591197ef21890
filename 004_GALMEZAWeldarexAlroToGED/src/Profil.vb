Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

#Region " ProfileRechercheSIS "

''' <summary>
''' <para>neant.</para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class ProfileRechercheSIS
    Inherits GEDEntite

    '*********************************************************************
    '
    ' Valeurs par défaut pour les propriétés
    ' Utilisées pour un Reset
    '
    '*********************************************************************

    Private m_id As Long
    Private m_titre As String
    Private m_description As String

    ''' <summary>
    ''' One logger is shared by every instance of the class. It is created when the type is
    ''' first used.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    '*********************************************************************
    '
    ' Constructeurs 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Constructeur par défaut publique requis par la designer.</para>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
    End Sub

    '*********************************************************************
    '
    ' Propriétés 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Obtenir ou définir l'ID.</para> 
    ''' </summary>
    ''' <value>Retourne l'ID</value>
    ''' <remarks>
    ''' </remarks>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Obtenir ou définir le titre.</para> 
    ''' </summary>
    ''' <value>Retourne le titre</value>
    ''' <remarks>
    ''' </remarks>
    Public Property Titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal value As String)
            m_titre = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Obtenir ou définir la description.</para> 
    ''' </summary>
    ''' <value>Retourne la description</value>
    ''' <remarks>
    ''' </remarks>
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            m_description = value
        End Set
    End Property

    '*********************************************************************
    '
    ' Méthodes 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Supprime le profil.</para>
    ''' </summary>
    ''' <param name="objSession">Session</param>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        'Supprime le profil
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' The row is deleted by ID alone, and the other fields are ignored. The caller's
        ' session is used, so the delete joins whatever work that session holds. Disposing the
        ' session is left to the caller.
        objProfileDAL.DeleteProfileRechercheSIS(Me.ID)
    End Sub

    ''' <summary>
    ''' <para>Sauvegarde le profil dans la bd.</para>
    ''' </summary>
    ''' <param name="objSession">Session</param>
    ''' <remarks>     
    ''' </remarks>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' The same key, "ProfileRechercheSimplifiee", is cast to IProfileRechercheSimplifieeDAL
        ' in every method of this class. Changing the key or the interface means changing
        ' every call site here.
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' An ID of 0 means the profile has never been stored, so it is created. A new
        ' ProfileRechercheSIS() has ID 0 because a Long defaults to 0. Any other value,
        ' negative ones included, goes to update. The ID must therefore stay 0 until the
        ' create has assigned one.
        If (Me.ID = 0) OrElse (Me.ID = 0) Then
            'L'objet n'existe pas
            objProfileDAL.CreateProfileRechercheSIS(Me)
        Else
            'L'objet existe
            objProfileDAL.UpdateProfileRechercheSIS(Me)
        End If
    End Sub

    ''' <summary>
    ''' <para>Lecture d'une  option de recherche.</para>
    ''' </summary>
    ''' <param name="optionName">titre de l'option</param>
    ''' <remarks>
    ''' Si l'objet n'existe pas Nothing est retourné.
    ''' </remarks>
    Public Shared Function GetOptionRecherche(ByVal optionName As String) As OptionRechercheData
        Dim objSession As DALSession = Nothing
        ' This method owns the session it opens. The Finally block disposes it whether the
        ' read succeeds, finds nothing or throws.
        objSession = DALFactory.OpenSession
        Dim objOptionRecherche As OptionRechercheData = Nothing
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = CType(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        Try
            objOptionRecherche = objProfileDAL.GetOptionRecherche(optionName)
        Catch ex As RecordInexistantException
            objOptionRecherche = Nothing
        Catch ex As Exception
            ' Any other failure is logged with the option name and then rethrown. A bare Throw
            ' keeps the original exception and its stack trace for the caller.
            m_logger.Error("Erreur lors de la lecture de l'option :" & optionName, ex)
            Throw
        Finally
            ' This runs after either Catch, including the one that rethrows, so the session is
            ' always released before the method exits.
            objSession.Dispose()
        End Try
        Return objOptionRecherche
    End Function

    ''' <summary>
    ''' <para>Lecture d'un profile de recherche en fonction de son ID.</para>
    ''' </summary>
    ''' <param name="id">Identification du profile</param>
    ''' <remarks>
    ''' Si l'objet n'existe pas Nothing est retourné.
    ''' </remarks>
    Public Shared Function GetProfileRecherche(ByVal id As Long) As ProfileRechercheSIS
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Dim objProfileRecherche As ProfileRechercheSIS = Nothing
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = CType(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        Try
            ' The lookup is by ID only. An ID with no matching row gives Nothing through the
            ' next Catch rather than an exception.
            objProfileRecherche = objProfileDAL.GetProfileRechercheSIS(id)
        Catch ex As RecordInexistantException
            objProfileRecherche = Nothing
        Catch ex As Exception
            ' The ID is added to the log text so a failing read can be traced to a single
            ' profile. The exception still reaches the caller.
            m_logger.Error("Erreur lors de la lecture du profile de recherche ID:" & id.ToString, ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return objProfileRecherche
    End Function

#Region " Méthodes d'associations "

    ''' <summary>
    ''' Supprime l'association entre un usager et les profiles de recherche
    ''' </summary>
    ''' <param name="usagerID">id de l'usager</param>
    ''' <param name="objSession">session de connexion à la base de donnée</param>
    ''' <remarks>  
    ''' </remarks>
    Public Shared Sub DeleteProfileRechercheFromUser(ByVal usagerID As Long, ByVal objSession As DALSession)
        ' No try or logging wraps this call. DAL exceptions go straight to the caller, who
        ' owns the session and its cleanup.
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' The user's search-profile links are deleted through the caller's session. The
        ' profiles themselves are deleted by Delete, not here.
        objProfileDAL.DeleteProfileRechercheFromUser(usagerID)
    End Sub

    ''' <summary>
    ''' Supprime l'association entre un groupe et les profiles de recherche
    ''' </summary>
    ''' <param name="groupID">id du groupe</param>
    ''' <param name="objSession">session de connexion à la base de donnée</param>
    ''' <remarks>  
    ''' </remarks>
    Public Shared Sub DeleteProfileRechercheFromGroup(ByVal groupID As Long, ByVal objSession As DALSession)
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' Same rule as the user variant: errors pass through unlogged, and the caller's
        ' session is left open.
        objProfileDAL.DeleteProfileRechercheFromGroup(groupID)
    End Sub

    ''' <summary>
    ''' Associe un profile de recherche à un usager
    ''' </summary>
    ''' <param name="usagerID">Identifiant valide d'un usager </param>
    ''' <param name="IdProfileRecherche">identifiant d'un profile de recherche valide de l'application </param>
    ''' <param name="objSession">Session pour l'accès aux données</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub AddProfileRechercheToUser(ByVal usagerID As Long, ByVal IdProfileRecherche As Long, ByVal objSession As DALSession)
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' The IDs are handed over as they are. Nothing here checks that the user or the
        ' profile exists, or that the link is not already there. Whatever the DAL does with
        ' such input is what the caller gets.
        objProfileDAL.AddProfileRechercheToUser(usagerID, IdProfileRecherche)
    End Sub

    ''' <summary>
    ''' Associe un profile de recherche à un group
    ''' </summary>
    ''' <param name="groupID">Identifiant valide d'un group </param>
    ''' <param name="IdProfileRecherche">identifiant d'un profile de recherche valide de l'application </param>
    ''' <param name="objSession">Session pour l'accès aux données</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub AddProfileRechercheToGroup(ByVal groupID As Long, ByVal IdProfileRecherche As Long, ByVal objSession As DALSession)
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        ' Same contract as the user variant, applied to a group ID.
        objProfileDAL.AddProfileRechercheToGroup(groupID, IdProfileRecherche)
    End Sub

    ''' <summary>
    ''' Permet d'associer une option donnée à un profile de recherche
    ''' </summary>
    ''' <param name="optionID">Identifiant unique de l'option à associer </param>
    ''' <param name="profileRechercheID">Identifiant unique (primary key) pour identifier le profile auquel l'option est associée </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub AddOptionsToProfileRecherche(ByVal optionID As Long, ByVal profileRechercheID As Long)
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Try
            ' This overload gives the session overload a fresh session of its own. The Finally
            ' block disposes it even when the inner call rethrows.
            AddOptionsToProfileRecherche(optionID, profileRechercheID, objSession)
        Finally
            objSession.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Permet d'associer une option donnée à un profile de recherche
    ''' </summary>
    ''' <param name="optionID">Identifiant unique de l'option à associer </param>
    ''' <param name="profileRechercheID">Identifiant unique (primary key) pour identifier le profile auquel l'option est associée </param>
    ''' <param name="objSession">Session de connexion à la db </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub AddOptionsToProfileRecherche(ByVal optionID As Long, ByVal profileRechercheID As Long, ByVal objSession As DALSession)
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        Try
            ' A failure is logged and rethrown unchanged, so the caller can still tell which
            ' exception the DAL raised.
            objProfileDAL.AddOptionsToProfileRecherche(optionID, profileRechercheID)
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'AddRolesToProfileRecherche'", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Permet d'obtenir une liste d'options pour un profile de recherche donné
    ''' </summary>
    ''' <param name="IdProfileRecherche">Identifiant unique d'un profile de recherche valide</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetOptionsForProfileRecherche(ByVal IdProfileRecherche As Long) As String()
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        ' The session opened here is passed to the session overload, which runs the read in
        ' it.
        Try
            Return GetOptionsForProfileRecherche(IdProfileRecherche, objSession)
        Finally
            objSession.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Permet d'obtenir les options pour un profile de recherche donné avec une db session déja ouverte
    ''' </summary>
    ''' <param name="IdProfileRecherche">Identifiant unique d'un profile de recherche valide </param>
    ''' <param name="objSession">Session de connexion a la db </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetOptionsForProfileRecherche(ByVal IdProfileRecherche As Long, ByVal objSession As DALSession) As String()
        Dim options As String() = Nothing
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        Try
            ' The array is returned exactly as the DAL gives it. Unlike the single-item reads,
            ' there is no Catch that turns a missing record into Nothing, so every exception
            ' reaches the caller after logging.
            options = objProfileDAL.GetOptionsForProfileRecherche(IdProfileRecherche)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la méthode 'GetOptionsForProfileRecherche'", ex)
            Throw
        End Try
        Return options
    End Function

    ''' <summary>
    ''' Permet de supprimer l'association entre un profile de recherche donné et une option donnée 
    ''' </summary>
    ''' <param name="optionID">Identifiant unique de l'option</param>
    ''' <param name="profileRechercheID">Identifiant unique du profile de recherche </param>
    ''' <param name="objSession">Session de connexion a la db</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub RemoveOptionsFromProfileRecherche(ByVal optionID As Long, ByVal profileRechercheID As Long, ByVal objSession As DALSession)
        Dim objProfileDAL As IProfileRechercheSimplifieeDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL)
        Try
            ' The caller's session is used and left open. A failure is logged, then rethrown
            ' to the caller.
            objProfileDAL.RemoveOptionsFromProfileRecherche(optionID, profileRechercheID)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la méthode 'RemoveOptionsFromProfileRecherche'", ex)
            Throw
        End Try
    End Sub

#End Region
End Class

''' <summary>
''' <para>Collection de profile de recherche avancée.</para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class ProfileRechercheSISList
    Inherits SortableBindingList(Of ProfileRechercheSIS)

    ''' <summary>
    ''' The list starts empty. Items are added by whatever fills it.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' A plain holder for one search option: its ID and its name. GetOptionRecherche returns it, or
''' Nothing when the option does not exist.
''' </summary>
Public Class OptionRechercheData

    Private m_id As Long
    Private m_OptionRechercheDataName As String


    Public Sub New()
    End Sub


    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property


    Public Property OptionRchercheDataName() As String
        Get
            Return m_OptionRechercheDataName
        End Get
        Set(ByVal value As String)
            m_OptionRechercheDataName = value
        End Set
    End Property

End Class

#End Region

#Region " ProfileSecurite "

''' <summary>
''' <para>neant.</para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class ProfileSecurite
    Inherits GEDEntite

    '*********************************************************************
    '
    ' Valeurs par défaut pour les propriétés
    ' Utilisées pour un Reset
    '
    '*********************************************************************

    Private m_id As Long
    Private m_titre As String
    Private m_description As String

    ''' <summary>
    ''' One logger is shared by every instance of this class as well. It is separate from the
    ''' one in ProfileRechercheSIS.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    '*********************************************************************
    '
    ' Constructeurs 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Constructeur par défaut publique requis par la designer.</para>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
    End Sub

    '*********************************************************************
    '
    ' Propriétés 
    '
    '*********************************************************************

#Region " Public Properties "

    ''' <summary>
    ''' <para>Obtenir ou définir l'ID.</para> 
    ''' </summary>
    ''' <value>Retourne l'ID</value>
    ''' <remarks>
    ''' </remarks>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Obtenir ou définir le titre.</para> 
    ''' </summary>
    ''' <value>Retourne le titre</value>
    ''' <remarks>
    ''' </remarks>
    Public Property Titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal value As String)
            m_titre = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Obtenir ou définir la description.</para> 
    ''' </summary>
    ''' <value>Retourne la description</value>
    ''' <remarks>
    ''' </remarks>
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            m_description = value
        End Set
    End Property

#End Region

    '*********************************************************************
    '
    ' Méthodes 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Supprime le profil.</para>
    ''' </summary>
    ''' <param name="objSession">Session</param>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Sub Delete(ByVal objSession As DALSession)

        'Supprime le profil
        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' Security profiles go through the "RoleProvider" DAL, not a profile-specific one.
        ' Roles and security profiles share IRoleProviderDAL in every method of this class.
        objProfileDAL.DeleteProfileSecurite(Me.ID)

    End Sub

    ''' <summary>
    ''' <para>Sauvegarde le profil dans la bd.</para>
    ''' </summary>
    ''' <param name="objSession">Session</param>
    ''' <remarks>     
    ''' </remarks>
    Public Overrides Sub Save(ByVal objSession As DALSession)

        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' Same rule as for search profiles: an ID of 0 creates and any other value updates. A
        ' default-constructed ProfileSecurite therefore always goes down the create path.
        If (Me.ID = 0) OrElse (Me.ID = 0) Then
            'L'objet n'existe pas
            objProfileDAL.CreateProfileSecurite(Me)
        Else
            'L'objet existe
            objProfileDAL.UpdateProfileSecurite(Me)
        End If

    End Sub

    ''' <summary>
    ''' <para>Lecture d'un Rôle.</para>
    ''' </summary>
    ''' <param name="roleName">Nom du rôle</param>
    ''' <remarks>
    ''' Si l'objet n'existe pas Nothing est retourné.
    ''' </remarks>
    Public Shared Function GetRole(ByVal roleName As String) As RoleData

        Dim objSession As DALSession = Nothing
        ' The Try opens after this point, and the Finally that disposes the session belongs to
        ' it.
        objSession = DALFactory.OpenSession

        Dim objRole As RoleData = Nothing
        Dim objProfileDAL As IRoleProviderDAL = CType(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)

        Try
            'Lecture du rôle
            objRole = objProfileDAL.GetRole(roleName)
        Catch ex As RecordInexistantException
            'Ne rien faire, l'objet n'existe pas
            objRole = Nothing
        Catch ex As Exception
            ' The role name is added to the log text. The exception is still rethrown to the
            ' caller.
            m_logger.Error("Erreur lors de la lecture du rôle :" & roleName, ex)
            Throw
        Finally
            objSession.Dispose()
        End Try

        Return objRole
    End Function

    ''' <summary>
    ''' <para>Lecture d'un profile de sécurité en fonction de son ID.</para>
    ''' </summary>
    ''' <param name="id">Identification du profile</param>
    ''' <remarks>
    ''' Si l'objet n'existe pas Nothing est retourné.
    ''' </remarks>
    Public Shared Function GetProfileSecurite(ByVal id As Long) As ProfileSecurite

        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession

        Dim objProfile As ProfileSecurite = Nothing
        Dim objProfileDAL As IRoleProviderDAL = CType(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)

        Try
            'Lecture du profile
            objProfile = objProfileDAL.GetProfileSecurite(id)
        Catch ex As RecordInexistantException
            'Ne rien faire, l'objet n'existe pas
            objProfile = Nothing
        Catch ex As Exception
            ' The failing ID goes into the log, and the original exception still reaches the
            ' caller.
            m_logger.Error("Erreur lors de la lecture du profile de sécurité ID:" & id.ToString, ex)
            Throw
        Finally
            objSession.Dispose()
        End Try

        Return objProfile
    End Function

#Region " Méthodes d'associations " 'Profile de sécurité

    ''' <summary>
    ''' Permet d'associer un usager et un profile de securite
    ''' </summary>
    ''' <param name="usagerID">Identifiant valide d'un usager </param>
    ''' <param name="IdProfileSecurite">identifiant d'un profile de securité valide de l'application </param>
    ''' <remarks>  
    ''' </remarks>
    Public Shared Sub AddProfileSecuriteToUser(ByVal usagerID As Long, ByVal IdProfileSecurite As Long, ByVal objSession As DALSession)

        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' One DAL call serves both users and groups. Here the user ID comes first and 0 fills
        ' the group position, the third argument.
        objProfileDAL.AddProfileSecuriteTo(usagerID, IdProfileSecurite, 0)

    End Sub

    ''' <summary>
    ''' Permet d'associer un groupe et un profile de securite
    ''' </summary>
    ''' <param name="idgroup">Identifiant valide d'un groupe </param>
    ''' <param name="IdProfileSecurite">identifiant d'un profile de securité valide de l'application </param>
    ''' <remarks>  
    ''' </remarks>
    Public Shared Sub AddProfileSecuriteToGroup(ByVal idgroup As Long, ByVal IdProfileSecurite As Long, ByVal objSession As DALSession)

        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' This mirrors AddProfileSecuriteToUser. 0 fills the user position, and the group ID
        ' goes last. Swapping these arguments would link the profile to the wrong kind of
        ' owner.
        objProfileDAL.AddProfileSecuriteTo(0, IdProfileSecurite, idgroup)

    End Sub

    ''' <summary>
    ''' Permet d'associer un rôle donné à un profile de séecurité
    ''' </summary>
    ''' <param name="roleID">identifiant unique du role à associer </param>
    ''' <param name="profileSecuriteID">Identifiant unique (primary key)  pour identifier le profile auquel le role est associé </param>
    ''' <remarks>        
    ''' </remarks>
    Public Shared Sub AddRolesToProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long)
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Try
            ' The work is delegated to the session overload, and the session is disposed even
            ' if that call throws.
            AddRolesToProfileSecurite(roleID, profileSecuriteID, objSession)
        Finally
            objSession.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Permet d'associer un rôle donné à un profile de séecurité
    ''' </summary>
    ''' <param name="roleID">identifiant unique du role à associer </param>
    ''' <param name="profileSecuriteID">Identifiant unique (primary key)  pour identifier le profile auquel le role est associé </param>
    ''' <remarks>        
    ''' </remarks>
    Public Shared Sub AddRolesToProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long,
      ByVal objSession As DALSession)

        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)

        Try
            ' The role and profile IDs are passed as they are, with no check for an existing
            ' link. On failure, the log entry is written before the rethrow.
            objProfileSecuriteDal.AddRolesToProfileSecurite(roleID, profileSecuriteID)
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'AddRolesToProfileSecurite'", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Permet de supprimer un profile de sécurité.
    ''' </summary>
    ''' <param name="profileID">Identifiant unique du profile </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function DeleteProfileSecurite(ByVal profileID As Long) As Boolean
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Try
            ' The session overload does the delete. This wrapper only owns the session's
            ' lifetime.
            Return DeleteProfileSecurite(profileID, objSession)
        Finally
            objSession.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Permet de supprimer un profile de sécurité.
    ''' </summary>
    ''' <param name="profileID">Identifiant unique du profile </param>
    ''' <param name="objSession">Session de connexion à la base de données</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function DeleteProfileSecurite(ByVal profileID As Long, ByVal objSession As DALSession) As Boolean
        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Try
            ' This is the same DAL delete that the instance Delete uses, reached here by ID
            ' without loading a ProfileSecurite first.
            Return objProfileSecuriteDal.DeleteProfileSecurite(profileID)
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'DeleteProfileSecurite'", ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Permet de récupérer tous les profiles de sécurité
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetAllProfileSecurite() As ProfileSecuriteList
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Dim objProfiles As ProfileSecuriteList = Nothing
        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Try
            ' Every security profile is read in one call and returned as the DAL's
            ' ProfileSecuriteList.
            objProfiles = objProfileSecuriteDal.GetAllProfileSecurite()
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'GetAllProfileSecurite'", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try

        Return objProfiles

    End Function

    ''' <summary>
    ''' Permet de récupérer tous les profiles pour un user donné en argument
    ''' </summary>
    ''' <param name="userName">user Name pour lequel on souhaite obtenir la liste de profile </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetProfileSecuriteForUser(ByVal userName As String) As ProfileSecuriteList
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        Dim objProfiles As ProfileSecuriteList = Nothing
        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Try
            ' If the DAL signals a missing record, the result is Nothing rather than an empty
            ' list. Callers must check for Nothing before iterating.
            objProfiles = objProfileSecuriteDal.GetProfileSecuriteForUser(userName)
        Catch ex As RecordInexistantException
            'Ne rien faire, l'objet n'existe pas
            objProfiles = Nothing
        Catch ex As Exception  ' Any database error.
            ' Any other failure is logged and rethrown, so only the missing-record case is
            ' absorbed.
            m_logger.Error("Erreur à l'exécution de la méthode 'GetProfileSecuriteForUser'", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return objProfiles

    End Function

    ''' <summary>
    ''' Permet d'obtenir les roles pour un profile de securite donné sur une db session non existante
    ''' </summary>
    ''' <param name="IdProfileSecurite">identifiant d'un profile de securité valid de l'application </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetRolesForProfileSecurite(ByVal IdProfileSecurite As Long) As String()
        Dim objSession As DALSession = Nothing
        objSession = DALFactory.OpenSession
        ' The newly opened session is passed to the session overload, which runs the read in
        ' it.
        Try
            Return GetRolesForProfileSecurite(IdProfileSecurite, objSession)
        Finally
            objSession.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Permet d'obtenir les roles pour un profile de securite donné
    ''' </summary>
    ''' <param name="IdProfileSecurite">identifiant d'un profile de securité valid de l'application </param>
    ''' <param name="objSession">Session de connexion a la db </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetRolesForProfileSecurite(ByVal IdProfileSecurite As Long, ByVal objSession As DALSession) As String()

        Dim roles As String() = Nothing
        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)

        Try
            ' The roles come back as a string array straight from the DAL. A missing record is
            ' not turned into Nothing here.
            roles = objProfileSecuriteDal.GetRolesForProfileSecurite(IdProfileSecurite)
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'GetRolesForProfileSecurite'", ex)
            Throw
        End Try
        Return roles
    End Function

    ''' <summary>
    ''' Permet de supprimer l'association entre un profile de sécurité donné et un rôle donné 
    ''' </summary>
    ''' <param name="roleID">identifiant unique du rôle </param>
    ''' <param name="profileSecuriteID">Identifiant unique du profile de sécurité </param>
    ''' <param name="objSession">Session de connexion a la database </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub RemoveRoleFromProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long, ByVal objSession As DALSession)

        Dim objProfileSecuriteDal As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        Try
            ' The caller's session is used and left open. Errors are logged, then rethrown
            ' unchanged.
            objProfileSecuriteDal.RemoveRoleFromProfileSecurite(roleID, profileSecuriteID)
        Catch ex As Exception  ' Any database error.
            m_logger.Error("Erreur à l'exécution de la méthode 'RemoveRoleFromProfileSecurite'", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Permet de récupérer tous les profiles de sécurité
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetAllProfileSecurite(ByVal objSession As DALSession) As SortableBindingList(Of ProfileSecurite)

        Dim listProfileSecurite As New SortableBindingList(Of ProfileSecurite)
        ' The data is read through the parameterless overload, which opens its own session.
        ' The result is then copied into a SortableBindingList(Of ProfileSecurite).
        Dim profiles As ProfileSecuriteList = GetAllProfileSecurite()
        ' Items are copied one by one in the order the DAL returned them. The caller gets a
        ' new list, so changes to it do not touch the ProfileSecuriteList.
        For Each profil As ProfileSecurite In profiles
            listProfileSecurite.Add(profil)
        Next
        Return listProfileSecurite

    End Function

    ''' <summary>
    ''' Suppression d'une association entre un usager et un profile de sécurité
    ''' </summary>
    ''' <param name="usagerID">Identifiant valide d'un usager </param>
    ''' <param name="objSession">Session de connexion a la db </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub DeleteAllProfileSecurityFromUser(ByVal usagerID As Long, ByVal objSession As DALSession)

        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' All security-profile links for the user are removed through the caller's session.
        ' There is no logging here, so DAL exceptions pass straight through.
        objProfileDAL.DeleteAllProfileSecuriteFromUser(usagerID)

    End Sub

    ''' <summary>
    ''' Suppression d'une association entre un groupe et un profile de sécurité
    ''' </summary>
    ''' <param name="idGroup">Identifiant valide du groupe </param>
    ''' <param name="objSession">Session de connexion a la db </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub DeleteAllProfileSecurityFromGroup(ByVal idGroup As Long, ByVal objSession As DALSession)

        Dim objProfileDAL As IRoleProviderDAL = DirectCast(DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)
        ' This is the group counterpart. It runs on the caller's session, which is not
        ' disposed here.
        objProfileDAL.DeleteAllProfileSecurityFromGroup(idGroup)

    End Sub

#End Region

End Class

''' <summary>
''' <para>Collection de profile de sécurité.</para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class ProfileSecuriteList
    Inherits SortableBindingList(Of ProfileSecurite)

    ''' <summary>
    ''' <para>Constructeur avec initialisation de la list.</para>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' <para>neant.</para>
''' </summary>
''' <remarks>
''' </remarks>
Public Class RoleData

    '*********************************************************************
    '
    ' Valeurs par défaut pour les propriétés
    ' Utilisées pour un Reset
    '
    '*********************************************************************

    Private m_id As Long
    ''' <summary>
    ''' RoleData carries a role's ID and name. GetRole returns it, or Nothing when no role has
    ''' that name.
    ''' </summary>
    Private m_roleName As String

    '*********************************************************************
    '
    ' Constructeurs 
    '
    '*********************************************************************

    ''' <summary>
    ''' <para>Constructeur par défaut publique requis par la designer.</para>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
    End Sub

    '*********************************************************************
    '
    ' Propriétés 
    '
    '*********************************************************************

#Region " Public Properties "

    ''' <summary>
    ''' <para>Obtenir ou définir l'ID.</para> 
    ''' </summary>
    ''' <value>Retourne l'ID</value>
    ''' <remarks>
    ''' </remarks>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Obtenir ou définir le nom du rôle.</para> 
    ''' </summary>
    ''' <value>Retourne le nom du rôle</value>
    ''' <remarks>
    ''' </remarks>
    Public Property RoleName() As String
        Get
            Return m_roleName
        End Get
        Set(ByVal value As String)
            m_roleName = value
        End Set
    End Property

#End Region

End Class

#End Region
