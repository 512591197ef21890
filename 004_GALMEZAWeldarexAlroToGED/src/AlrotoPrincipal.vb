Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL


''' <summary>
''' Wrapper sur l'utilisateur courant
''' Contient la fonction de sécurité ajoutée hasPermissions
''' </summary>
''' <remarks></remarks>
''' <history>
''' 	22/03/2007	Created
''' 	20/06/2007	add test state active ou inactive
''' 	02/07/2007	handle blanket authorization for security unit
''' 	08/08/2007	Add ConfidentialityLevelList
''' 	08/08/2007	Add ConfidentialityDefault
''' 	11/08/2007	handle ConfidentialityLevel in IsValidConfidentialityLevel
''' 	10/09/2007	Add SecurityUnitAdmDefault
''' 	20/09/2007	Move acces unite d'adm dans Profile.dbml + ajout des fichier .designer.cs
'''                             dans le code behind + changer  generated.cs à .designer.cs dans Visual GED
'''                     change what is returned by Identity (qd lecture avec ldap, propgation du id convention)
''' </history>
''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">22/03/2007</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">10/09/2007</metadonnee></metadonnees>
Public Class AlrotoPrincipal
    Implements System.Security.Principal.IPrincipal


#Region "define local variable"

    Private m_groupList As Generic.List(Of String)
    Private m_idList As Generic.List(Of Long)
    Private m_idUser As Long
    ''' <summary>
    ''' Units the user has a row for, in read order; m_confidentialityLevelList uses the same
    ''' index. Empty for administrators.
    ''' </summary>
    Private m_securUnitAdmList As New Generic.List(Of Long)
    Private m_securUnitAdmGrantReadList As New Generic.List(Of Long)
    Private m_securUnitAdmGrantAddList As New Generic.List(Of Long)
    Private m_securUnitAdmGrantModifyList As New Generic.List(Of Long)
    Private m_securUnitAdmGrantDeleteList As New Generic.List(Of Long)
    Private m_securUnitAdmDefault As Long
    Private m_securConventionGrantList As New Generic.List(Of Long)
    ''' <summary>
    ''' Filled in step with m_securUnitAdmList, one level per unit at the same index, and only
    ''' when confidentiality security is on. A level of -1 means the unit sets no ceiling.
    ''' </summary>
    Private m_confidentialityLevelList As New Generic.List(Of Integer)
    Private m_originalPrincipal As System.Security.Principal.IPrincipal
    Private m_currentConvention As Convention
    Private m_isAdministrator As Boolean
    Private m_isTasksGrantRead As Boolean
    Private m_isTasksGrantAdd As Boolean
    Private m_isTasksGrantModify As Boolean
    Private m_isTasksGrantDelete As Boolean
    Private m_isStateActiveGrant As Boolean
    Private m_isStateSemiActiveGrant As Boolean
    Private m_isStateInactiveGrant As Boolean
    Private m_userViewingOnly As Boolean

    Private m_confidentialityDefault As Long

    ''' <summary>
    ''' Parallel to m_tasksUsersFunctionsList: entry i pairs a user with the function under
    ''' which that user's tasks are visible, and -1 means any function. A user id may appear
    ''' more than once.
    ''' </summary>
    Private m_tasksUsersList As New Generic.List(Of Long)
    Private m_tasksUsersFunctionsList As New Generic.List(Of Long)

    Private m_typeOfUser As Enums.UserType = Nothing
    Private m_adminAllRepository As Boolean
#End Region


#Region "Properties"

    Public ReadOnly Property SecurityUnitAdmList() As Generic.List(Of Long)
        Get
            Return m_securUnitAdmList
        End Get
    End Property

    Public ReadOnly Property SecurityUnitAdmDefault() As Long
        Get
            Return m_securUnitAdmDefault
        End Get
    End Property

    Public ReadOnly Property SecurUnitAdmGrantReadList() As Generic.List(Of Long)
        Get
            Return m_securUnitAdmGrantReadList
        End Get
    End Property

    Public ReadOnly Property CurrentConvention() As Convention
        Get
            Return m_currentConvention
        End Get
    End Property

    Public ReadOnly Property ConfidentialityLevelList() As Generic.List(Of Integer)
        Get
            Return m_confidentialityLevelList
        End Get
    End Property

    Public ReadOnly Property SecurConventionGrantList() As Generic.List(Of Long)
        Get
            Return m_securConventionGrantList
        End Get
    End Property

    Public ReadOnly Property ConfidentialityDefault() As Long
        Get
            Return m_confidentialityDefault
        End Get
    End Property

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Loads every grant once per principal from the profile and the convention parameters; the
    ''' checks below only read these fields. Each block runs only when its convention switch is
    ''' on, so lists for an unused switch stay empty and the group lists stay Nothing.
    ''' </summary>
    Public Sub New(ByVal currentPrincipal As System.Security.Principal.IPrincipal, ByVal currentConvention As Convention)

        m_originalPrincipal = currentPrincipal
        m_currentConvention = currentConvention

        Dim m_gedFactory As DALFactory = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance()
        Using m_gedSession As DALSession = m_gedFactory.OpenSession
            Dim currentProfileData As ProfileData = Nothing
            Dim profileProviderDAL As GED.DAL.IProfileProviderDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(m_gedSession, "ProfileProvider"), GED.DAL.IProfileProviderDAL)

            ' A missing profile is ignored. Every profile flag then stays False, the user is
            ' not an administrator, and currentProfileData stays Nothing, which the convention
            ' block tests for.
            Try
                currentProfileData = profileProviderDAL.GetProfile(m_originalPrincipal.Identity.Name, False)
                ' Administrator status is read from the profile entry for the current
                ' convention's ID.
                m_isAdministrator = currentProfileData(currentConvention.ID)
                If currentProfileData.TypeOfUser = Enums.UserType.ViewingOnly Then
                    m_userViewingOnly = True
                End If
                m_typeOfUser = currentProfileData.TypeOfUser
                m_adminAllRepository = currentProfileData.AdminAllRepository
                m_isTasksGrantRead = currentProfileData.IsTasksGrantRead
                m_isTasksGrantAdd = currentProfileData.IsTasksGrantAdd
                m_isTasksGrantModify = currentProfileData.IsTasksGrantModify
                m_isTasksGrantDelete = currentProfileData.IsTasksGrantDelete
                ' Add or modify on tasks implies read, so a profile granting only add still
                ' lets the user see tasks.
                If Not m_isTasksGrantRead Then
                    If m_isTasksGrantAdd OrElse m_isTasksGrantModify Then
                        m_isTasksGrantRead = True
                    End If
                End If

                m_isStateActiveGrant = currentProfileData.IsStateActiveGrant
                m_isStateSemiActiveGrant = currentProfileData.IsStateSemiActiveGrant
                m_isStateInactiveGrant = currentProfileData.IsStateInactiveGrant

                m_confidentialityDefault = currentProfileData.DefaultConfidentiality

            Catch ex As RecordInexistantException
            End Try
            Dim currentConventionParams As GED.DAL.Parametres = currentConvention.Params

            ' m_idUser stays 0 unless permissive or workflow security is on, and also when no
            ' user record is found.
            If currentConventionParams.IsManagePermissiveSecurity OrElse currentConventionParams.IsGenSecurOnWorkflow Then
                Dim currentUserData As UserData = UserData.GetUser(m_gedSession, m_originalPrincipal.Identity.Name, 0, 0, False)
                If Not currentUserData Is Nothing Then m_idUser = currentUserData.IdUser
            End If

            If currentConventionParams.IsManagePermissiveSecurity OrElse currentConventionParams.IsGenSecurOnObject Then
                ' FetchGroupListForUserSecurity fills m_idList through its argument while
                ' returning the group names. IsInGroup and the ACL check read m_groupList,
                ' which is only set here.
                Dim groupeDAL As GED.DAL.IGroupeDAL = CType(m_gedFactory.GetDAL(m_gedSession, "Groupe"), GED.DAL.IGroupeDAL)
                m_idList = New Generic.List(Of Long)
                m_groupList = groupeDAL.FetchGroupListForUserSecurity(m_originalPrincipal.Identity.Name, m_idList)
            End If

            If currentConventionParams.IsGenSecurOnUniteAdm Then
                ' Unit 0 goes into every grant list for non-administrators, so an object
                ' linked to no administrative unit passes IsValidSecurityUnitAdmin for every
                ' permission. Administrators get no entries because HasPermissions admits them
                ' before any unit check.
                If Not m_isAdministrator Then
                    m_securUnitAdmGrantReadList.Add(0)
                    m_securUnitAdmGrantAddList.Add(0)
                    m_securUnitAdmGrantModifyList.Add(0)
                    m_securUnitAdmGrantDeleteList.Add(0)
                End If
                Dim uniteAdmSecurityList As UniteAdministrativeSecurityList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(m_originalPrincipal.Identity.Name, m_gedSession, m_currentConvention.ID, False)
                Dim confidentialityList As New Commun.SortableBindingList(Of Confidentiality)
                ' idConfidentialityList and levelConfidentialityList are parallel, so each
                ' id's level sits at the same index.
                Dim idConfidentialityList As New Generic.List(Of Long)
                Dim levelConfidentialityList As New Generic.List(Of Integer)
                If currentConventionParams.IsGenSecurWithConfidentiality AndAlso Not m_isAdministrator Then
                    confidentialityList = Confidentiality.ObtenirConfidentialityList(m_gedSession)
                    For Each uniteAdmSecurity In confidentialityList
                        idConfidentialityList.Add(uniteAdmSecurity.IDConfidentiality)
                        levelConfidentialityList.Add(uniteAdmSecurity.Level)
                    Next
                End If
                For Each uniteAdmSecurity In uniteAdmSecurityList
                    If Not m_isAdministrator Then
                        m_securUnitAdmList.Add(uniteAdmSecurity.Iduniteadministrative)
                        If uniteAdmSecurity.IsGrantRead Then m_securUnitAdmGrantReadList.Add(uniteAdmSecurity.Iduniteadministrative)
                        If uniteAdmSecurity.IsGrantAdd Then m_securUnitAdmGrantAddList.Add(uniteAdmSecurity.Iduniteadministrative)
                        If uniteAdmSecurity.IsGrantModify Then m_securUnitAdmGrantModifyList.Add(uniteAdmSecurity.Iduniteadministrative)
                        If uniteAdmSecurity.IsGrantDelete Then m_securUnitAdmGrantDeleteList.Add(uniteAdmSecurity.Iduniteadministrative)
                        If currentConventionParams.IsGenSecurWithConfidentiality Then
                            ' A unit with no confidentiality (-1), or with an id missing from
                            ' the table, gets -1, which IsValidConfidentialityLevel treats as
                            ' no ceiling.
                            Dim confLevel As Integer = -1
                            If uniteAdmSecurity.IdConfidentiality <> -1 Then
                                Dim indexConfName As Integer = idConfidentialityList.IndexOf(uniteAdmSecurity.IdConfidentiality)
                                If indexConfName > -1 Then
                                    confLevel = levelConfidentialityList(indexConfName)
                                End If
                            End If
                            m_confidentialityLevelList.Add(confLevel)
                        End If
                    End If
                    ' Runs for administrators too. If several units are flagged as default,
                    ' the last one read wins.
                    If uniteAdmSecurity.IsDefault Then m_securUnitAdmDefault = uniteAdmSecurity.Iduniteadministrative
                Next
            End If

            If currentConventionParams.IsGenSecurOnConvention AndAlso Not currentProfileData Is Nothing Then
                ' Administrators over all repositories are granted every convention; other
                ' users get only conventions whose row has IsGrant set.
                If currentProfileData.TypeOfUser = Enums.UserType.Administrator AndAlso currentProfileData.AdminAllRepository Then

                    Dim conventionListAdmin As ConventionsList = Convention.ObtenirConventionList(m_gedSession)
                    For Each conventionSecurity In conventionListAdmin
                        m_securConventionGrantList.Add(conventionSecurity.ID)
                    Next

                Else
                    Dim conventionSecurityList As SortableBindingList(Of ConventionSecurity) = ConventionSecurity.GetAllConventionSecurity(m_originalPrincipal.Identity.Name, m_gedSession)
                    For Each conventionSecurity In conventionSecurityList
                        If conventionSecurity.IsGrant Then
                            m_securConventionGrantList.Add(conventionSecurity.Idconvention)
                        End If
                    Next
                End If
            End If

            Try
                ' The signed-in user is entered first with function -1, so tasks they author
                ' or receive are visible under any function. Each active mandate then adds the
                ' mandator with the one function it covers. An exception leaves both lists as
                ' filled so far.
                If Not m_isAdministrator AndAlso currentConventionParams.IsGenSecurOnWorkflow Then
                    m_tasksUsersList.Add(m_idUser)
                    m_tasksUsersFunctionsList.Add(-1)
                    Dim mandataryList As SortableBindingList(Of Mandatary) = Mandatary.GetAllMandatary(m_idUser, 0, m_gedSession)
                    For Each mandatary In mandataryList
                        If mandatary.IsActive Then
                            m_tasksUsersList.Add(mandatary.MandataryOf)
                            m_tasksUsersFunctionsList.Add(mandatary.MandataryOfUserFunction)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End Using
    End Sub

#End Region


    Public ReadOnly Property Identity() As System.Security.Principal.IIdentity Implements System.Security.Principal.IPrincipal.Identity
        Get
            Return Me.m_originalPrincipal.Identity
        End Get
    End Property

    ''' <summary>
    ''' Administrators hold every role. RoleExist asks the underlying principal without this
    ''' shortcut.
    ''' </summary>
    Public Function IsInRole(ByVal role As String) As Boolean Implements System.Security.Principal.IPrincipal.IsInRole
        Dim result As Boolean = True
        If Not m_isAdministrator Then
            result = m_originalPrincipal.IsInRole(role)
        End If
        Return result
    End Function

    Public Function RoleExist(ByVal role As String) As Boolean
        Return Me.m_originalPrincipal.IsInRole(role)
    End Function

    Public Function IsInGroup(ByVal group As String) As Boolean
        Return Me.m_groupList.Contains(group)
    End Function

    Public ReadOnly Property IsAdministrator() As Boolean
        Get
            Return m_isAdministrator
        End Get
    End Property

    Public Function TypeOfUser() As Enums.UserType
        Return m_typeOfUser
    End Function

    Public Function AdminAllRepository() As Boolean
        Return m_adminAllRepository
    End Function

    Public Function UserViewingOnly() As Boolean
        Return m_userViewingOnly
    End Function

    ''' <summary>
    ''' Détermine si une unité administrative  le droit d'accès
    ''' </summary>
    ''' <param name="idUniteAdministrative"></param>
    ''' <param name="grantType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/03/2007	Created
    ''' 	13/08/2012 Ajout de la vérification dans le cas d'un objet qui n'est pas relié à une U.A.
    '''     2019 - 02-19    Fix Bug: Vie privé / Champ de recherche / Mettre sur 2 lignes pour les champs recherche
    ''' </history>
    Public Function IsValidSecurityUnitAdmin(ByVal idUniteAdministrative As Long, ByVal grantType As PermissionType) As Boolean
        ' A permission type with no list leaves grantList Nothing, and the function then
        ' returns the default False.
        Dim grantList As Generic.List(Of Long) = Nothing
        Select Case grantType
            Case PermissionType.Lecture
                grantList = m_securUnitAdmGrantReadList
            Case PermissionType.Ajout
                grantList = m_securUnitAdmGrantAddList
            Case PermissionType.Modification
                grantList = m_securUnitAdmGrantModifyList
            Case PermissionType.DESTRUCTION
                grantList = m_securUnitAdmGrantDeleteList
        End Select
        If grantList IsNot Nothing AndAlso grantList.IndexOf(idUniteAdministrative) > -1 Then
            Return True
        End If
    End Function


    ''' <summary>
    '''     Test si le niveau de confidentialité de la ressource s'affiche sur l'unité administrative on l'administrateur
    ''' </summary>
    ''' <param name="idUniteAdministrative">Numero de l'unite administrative</param>
    ''' <param name="confidentialityLevelObj">Niveau de confidentialité de l'objet testé.</param>
    ''' <returns>Vrai- si l'on peut afficher l'unîté administrative</returns>
    '''  <metadonnees><metadonnee nom="CreatedDate" datetype="System.DateTime">22/03/2007</metadonnee></metadonnees>
    ''' <remarks>Gestion - Droit d'accès par confidentialité</remarks>
    Public Function IsValidConfidentialityLevel(ByVal idUniteAdministrative As Long, ByVal confidentialityLevelObj As Integer) As Boolean
        ' Example: a unit ceiling of 3 admits object levels up to 3 and refuses 4, and a
        ' ceiling of -1 admits any level. A unit the user has no row for is refused. The level
        ' list is only filled when confidentiality security was on at construction.
        Dim confLevelSecurUA As Integer = -1
        Dim uniteAdmIndex As Integer = m_securUnitAdmList.IndexOf(idUniteAdministrative)
        If uniteAdmIndex = -1 Then Return False
        confLevelSecurUA = m_confidentialityLevelList(uniteAdmIndex)
        If confLevelSecurUA = -1 OrElse confidentialityLevelObj <= confLevelSecurUA Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Détermine si une convention  un droit d'accès
    ''' </summary>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/03/2007	Created
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">22/03/2007</metadonnee><metadonnee nom="Modified" datetype="System.DateTime"></metadonnee></metadonnees>
    Public Function IsValidSecurityConvention(ByVal idConvention As Long) As Boolean

        ' An empty list or an unlisted convention falls through to the default False.
        If m_securConventionGrantList.Count > 0 Then
            If m_securConventionGrantList.IndexOf(idConvention) > -1 Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Détermine si l'utilisateur possde le droit d'action sur la tche
    ''' </summary>
    ''' <param name="grantType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/03/2007	Created
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">22/03/2007</metadonnee><metadonnee nom="Modified" datetype="System.DateTime"></metadonnee></metadonnees>
    Public Function IsValidTaskAction(ByVal grantType As PermissionType) As Boolean
        Dim result As Boolean

        ' Administrators pass before the view-only rule, and view-only users may only read. An
        ' unlisted permission type returns False.
        If m_isAdministrator Then Return True
        If m_userViewingOnly AndAlso grantType <> PermissionType.Lecture Then Return False
        Select Case grantType
            Case PermissionType.Lecture
                result = m_isTasksGrantRead
            Case PermissionType.Ajout
                result = m_isTasksGrantAdd
            Case PermissionType.Modification
                result = m_isTasksGrantModify
            Case PermissionType.DESTRUCTION
                result = m_isTasksGrantDelete
        End Select
        Return result

    End Function

    ''' <summary>
    ''' Valide la sécurité en tenant compte de la Sécurisation par le workflow
    ''' </summary>
    ''' <param name="idTask">Identifiant de la tche qui fait office de route</param>
    ''' <returns>Boolean true s'il a les autorisations sur la tche ou false</returns>
    ''' <remarks></remarks>
    ''' <historique>
    '''     25/08/2006  Created
    '''     2012-07-19  Semblable à IsValidTaskSecurity du ContentTree, retrait de l'utilisation de la task.ID au lieu du groupID à travers toute le procédure.
    ''' </historique>
    Private Function IsValidTaskSecurityWorkflow(ByVal idTask As Long) As Boolean
        ' Visibility is decided on the group task. The group's reference object is tried first
        ' if it can be read, then the authors of the group's tasks, then its recipients. A
        ' task with GroupTask 0 is never visible.
        Dim isValid As Boolean = False
        Using gedSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
            Dim objTask As Task = Task.GetTaskSimple(idTask, gedSession)
            If objTask.GroupTask = 0 Then
                Return False
            End If
            If idTask <> objTask.GroupTask Then objTask = Task.GetTaskSimple(objTask.GroupTask, gedSession)

            If objTask.IdRefPrincipal > 0 Then
                Dim referenceObject As GEDObjet
                Try
                    referenceObject = ObjetSysteme.GetObjet(objTask.IdRefPrincipal, gedSession)
                Catch ex As Exception
                    referenceObject = Nothing
                End Try
                If Not referenceObject Is Nothing Then
                    ' Passing testSecurityOnTask False keeps this read check from running the
                    ' workflow checks again, which would call back into task security for the
                    ' same reference.
                    If Me.HasPermissions(PermissionType.Lecture, referenceObject, True, False) Then
                        isValid = True
                    End If
                End If
            End If

            If Not isValid Then
                Dim allTaskList As SortableBindingList(Of Task) = Nothing
                'récupération du groupe sans task de regroupement
                allTaskList = Task.GetTaskListByGroup(gedSession, objTask.GroupTask, False, False, "")
                For Each aTask As Task In allTaskList
                    If IsValidUserAndFunction(aTask.AuthorId, aTask.AuthorUserFctId) Then
                        Return True
                    End If
                Next
                If Not isValid Then
                    'Les destinataires
                    Dim assignedToList As SortableBindingList(Of TaskAssignedTo) = Task.GetAssignedToListByGroup(gedSession, objTask.GroupTask, False)
                    ' A lone group task with no author, no recipient and no reference object
                    ' is visible to everyone.
                    If assignedToList.Count = 0 AndAlso allTaskList.Count = 1 AndAlso allTaskList(0).AuthorId = 0 AndAlso objTask.IdRefPrincipal = 0 Then
                        Return True
                    End If
                    For Each aTaskRecipient As TaskAssignedTo In assignedToList
                        If IsValidUserAndFunction(aTaskRecipient.IdUser, aTaskRecipient.IdUserFunction) Then
                            Return True
                        End If
                    Next
                End If
            End If
        End Using
        Return isValid
    End Function

    ''' <summary>
    ''' Verifie l'Utilisateur ou le bénéficiaire/mandaté de l'utilisateur connecté et sa fonction (au besoin) dans la visibilité du requêtage du Workflow.
    ''' </summary>
    ''' <param name="idUser">Numéro d'utilisateur à vérifier que l'utilisateur connecter a le droit de voir.</param>
    ''' <param name="idFunction">Id de la fonction avec la quelle il est autorisé à voir le document/dossier ou elle est l'auteur. 
    ''' -1 Si aucune fonction d'autorisée à voir
    ''' 0 Si pas de fonctions et pas de groupes pour qui c'est valide.
    ''' </param>
    ''' <returns>Vrai si l'utilisateur connecter a le droit. Faux sinon.</returns>
    ''' <remarks>Pour appeler cette fonction, l'utilisateur connecté doit toujours avoir des mandats actifs
    ''' et être le mandaté. NE fonctionne pas pour verifier d'autres personnes que l'utilisateur connecté ou ses mandataires</remarks>
    ''' <historique>
    '''     2013-04-29  Ajout les mandats actifs pour l'utilisateur connect dans les donnes valides pour la scurit workflow
    ''' </historique>
    Private Function IsValidUserAndFunction(ByVal idUser As Long, ByVal idFunction As Long) As Boolean

        'Vrifier que la fonction (avec laquelle est auteur) autorise  voir dans le group Workflow.
        'Aucune fonction n'accepte, pas dans le groupe.
        'Quel que soit le groupe, il est Accept
        'Vrifier le groupe recevant
        'Celui pour qui c'est valide...
        Dim tempIndex As Integer = m_tasksUsersList.IndexOf(idUser)
        ' Only the first entry for idUser is tested for -1; later entries must match
        ' idFunction exactly. Example: users [12, 40, 40] and functions [-1, 5, 7]: user 12
        ' passes with any function, user 40 passes with function 7 at the third entry, and
        ' user 40 with function 9 fails.
        If tempIndex > -1 Then
            'Est-ce que l'utilisateur a le droit de voir le message
            'L'utilisateur peut voir le message sans considration des fonctions utilises
            If m_tasksUsersFunctionsList(tempIndex) = -1 Then   'indique si toutes les fonctions, ou 
                Return True
            Else
                Do
                    'Existe tempIndex pour qui une fonction est valide.
                    If m_tasksUsersFunctionsList(tempIndex) = idFunction Then
                        Return True
                    End If
                    tempIndex = m_tasksUsersList.IndexOf(idUser, tempIndex + 1)
                Loop Until tempIndex = -1
            End If
        End If
        Return False
    End Function

#Region "PrincipalIsActiviteValide"
    ''' <summary>
    ''' Vrifie la scurit actuelle pour voir s'il est habilit  consulter l'activit laquelle est reli au document trait.
    ''' On obtient toutes les tches dont l'objet d'o elle est lie est le document en cours de traitement.
    ''' Peut en consulter un et l'on sort de la boucle et de la fonction tel que demand..
    ''' </summary>
    ''' <param name="idobjetRef">Identifiant de l'objet goedtique o on vrifie s'il y a au moins une activit que l'utilisateur peut voir</param>
    ''' <returns>Vrai si au moins une activit est valide</returns>
    ''' <remarks></remarks>
    ''' <historique>
    '''     2015-05-20  Creation Standardisation 80 20 / Avoir droit a l'activite
    '''     2015-07-16  Retourn faux s'il n'y a pas de tche
    ''' </historique>
#End Region
    ''' <summary>
    ''' Returns True as soon as one task referring to the object is visible. A task whose check
    ''' throws counts as not visible, and an object with no tasks gives False.
    ''' </summary>
    Private Function IsValidReferenceSecurityWorkflow(ByVal idobjetRef As Long) As Boolean
        Dim isValid As Boolean = False
        Using gedSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()

            Dim allTaskList As SortableBindingList(Of Task) = Task.GetTasksReferences(gedSession, idobjetRef)
            For Each objTasks As Task In allTaskList
                Try
                    If IsValidTaskSecurityWorkflow(objTasks.ID) Then
                        isValid = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        End Using
        Return isValid
    End Function

    ''' <summary>
    ''' La scurit contrle les tats du calendrier de Conservation
    ''' </summary>
    ''' <param name="currentState"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''<history>
    ''' 	21/06/2007  Created
    '''     08/05/2015  Blindage de la fonction suite à une demande de commercialisation
    ''' </history>
    Public Function IsValidSecurityOnState(ByVal currentState As EtatsCalendrier) As Boolean
        ' Destroyed follows the inactive grant; any other state is allowed.
        Dim result As Boolean = True
        Select Case currentState
            Case EtatsCalendrier.ACTIF
                result = m_isStateActiveGrant
            Case EtatsCalendrier.SEMI_ACTIF
                result = m_isStateSemiActiveGrant
            Case EtatsCalendrier.INACTIF, EtatsCalendrier.Detruit
                result = m_isStateInactiveGrant
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Détermine si l'utilisateur  le droit d'utiliser  chaque
    ''' </summary>
    ''' <param name="permissionMask">Declarer si lecture, modif, delete ...</param>
    ''' <param name="ressource">Objet GED et fonction creer ... </param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/03/2007	Toujours des if pour gerer le Nouveau en fonction des parametres de la ressource ...
    ''' 	16/04/2008 modif are added on and/or in the tests
    ''' 	08/01/2009 read is no longer checked blockable
    ''' 	2009-08-20    ajout de parenthèse pour corrections des opération and et or
    '''     17/05/2011  Les permissions ont des valeurs uniques, pas des bits
    '''     2011-08-24  Contrle de la permission total sur le traitement d'autorisation sans mettre la ressource ou le parent  jour (ObjetSystme >> DocumentPhysique)
    '''     2015-04-24  Evite les erreurs Stackoverflow en bloque le Virbzle Liens des "raccourci" vers eux mme boucle sans fin.
    ''' </history>
    ''' <metadonnees><metadonnee nom="Created" datetype="System.DateTime">22/03/2007</metadonnee><metadonnee nom="Modified" datetype="System.DateTime">22/03/2007</metadonnee></metadonnees>
    Public Function HasPermissions(ByVal permissionMask As Long, ByVal ressource As GED.GEDObjet) As Boolean
        ' With testAllSecurity False the convention check and the task role check are skipped,
        ' and units are checked only for non-read. Workflow checks stay on.
        Return HasPermissions(permissionMask, ressource, False)
    End Function

    ''' <summary>
    ''' Détermine si l'utilisateur  le droit d'utiliser  chaque
    ''' </summary>
    ''' <param name="permissionMask">Droit de lecture, creation, modification, suppression ...</param>
    ''' <param name="ressource">Type GED et ID creer ... </param>
    ''' <param name="testAllSecurity">Boolean</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/03/2007	Created
    '''     10/04/2008  nouvelle methode about_field
    ''' </history>
    ''' <metadonnees>
    ''' <metadonnee nom="Created" datetype="System.DateTime">22/03/2007</metadonnee>
    ''' <metadonnee nom="Modified" datetype="System.DateTime">10/04/2008</metadonnee>
    ''' </metadonnees>
    Public Function HasPermissions(ByVal permissionMask As Long, ByVal ressource As GED.GEDObjet, ByVal testAllSecurity As Boolean) As Boolean
        Return HasPermissions(permissionMask, ressource, testAllSecurity, True)
    End Function


    ''' <summary>
    ''' Checks run in a fixed order and the first refusal or grant ends the call: roles,
    ''' shortcut target, permissive grant, workflow, retention state, convention, administrative
    ''' unit with confidentiality, then the ACL. A grant from permissive security or from
    ''' workflow returns before the later checks run.
    ''' </summary>
    Private Function HasPermissions(ByVal permissionMask As Long, ByVal ressource As GED.GEDObjet, ByVal testAllSecurity As Boolean, ByVal testSecurityOnTask As Boolean) As Boolean


        Dim result As Boolean = True

        '---S'IL EST ADMINISTRATOR ON RETOURNE TRUE
        If m_isAdministrator Then Return True
        ' For view-only users any mask above 1 is refused before a session is opened.
        If permissionMask > 1 AndAlso m_userViewingOnly Then Return False
        Using gedSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()

            Dim currentConventionParams As GED.DAL.Parametres = m_currentConvention.Params
            'determiner si pas autorisation totale de l'objet gedtique (racine) cause de effet domino
            'Se reporte sur le dossier parent ou la racine
            'Le contenant_sommaire se reporte sur la convention
            If ressource.Type = GED.GEDObjetTypes.Contenant OrElse ressource.Type = GED.GEDObjetTypes.ContenuSommaire _
             Then
                ' Containers and summary content require SY00027 at all; holding SY00150 then
                ' limits them to read.
                If Not IsInRole("SY00027") Then Return False  'accs aux armoires
                If permissionMask <> PermissionType.Lecture AndAlso IsInRole("SY00150") Then Return False

            ElseIf ressource.Type = GED.GEDObjetTypes.Task Then
                If testAllSecurity Then
                    If Not IsInRole("SY00034") Then Return False
                End If
            End If

            'Dans le Cas d'une ressource de type Fichier dans le dossier Formulaires, alors on vrifie qu'il a les droits pour crer des formulaires ou modifier (et aussi approuv?)
            If ressource.Type = GED.GEDObjetTypes.Fichier Then
                If permissionMask = PermissionType.Modification OrElse permissionMask = PermissionType.DESTRUCTION Then
                    ' In a CSP convention, changing or deleting a file under the forms folder
                    ' requires SY00135 on the underlying principal.
                    If currentConventionParams.IsCspConv AndAlso Me.IsInFormsFolder(ressource.ID, currentConventionParams.CspFormsID) Then
                        If Not RoleExist("SY00135") Then
                            Return False
                        End If
                    End If
                End If
            End If

            ' Only read on a shortcut is answered by its target, with every check on; other
            ' permissions are judged on the shortcut itself. A shortcut that points at another
            ' shortcut repeats this step.
            If ressource.Type = GED.GEDObjetTypes.Raccourci AndAlso permissionMask = PermissionType.Lecture Then
                'Retourne la scurit sur l'objet dans lequel il est positionn
                Dim objetReference As GED.GEDObjet = GED.ObjetSysteme.GetObjet(GED.Raccourci.GetRaccourciSimple(ressource.ID, gedSession).CibleId, gedSession)
                Return HasPermissions(permissionMask, objetReference, True)
            End If

            Dim idRessource As Long = ressource.ID
            Dim idRessourceParent As Long = ressource.IDParent
            ' The passed object is changed: it takes its parent's unit and retention calendar,
            ' and the permissive check then runs on the parent's ids. Callers that reuse the
            ' object will see these values.
            If ressource.Type = GED.GEDObjetTypes.DocumentPhysique Then
                'Obtenir les informations dans le parent si l'objet est un document physique.
                'Dans la gestion des autorisations, on considre adquat de ne retenir que les autorisations appliques sur le dossier lorsque l'on a des documents physique.
                Dim objetParent As GED.GEDObjet = GED.ObjetSysteme.GetObjet(ressource.IDParent, gedSession)
                ressource.IdUniteAdministrative = objetParent.IdUniteAdministrative
                ressource.CalendrierConservation = objetParent.CalendrierConservation
                idRessource = objetParent.ID
                idRessourceParent = objetParent.IDParent
            End If


            '----- securité permissive - si pas de heritage
            If currentConventionParams.IsManagePermissiveSecurity AndAlso permissionMask <> PermissionType.Ajout Then
                If ressource.Type <> GED.GEDObjetTypes.Contenant AndAlso ressource.Type <> GED.GEDObjetTypes.ContenuSommaire AndAlso ressource.Type <> GED.GEDObjetTypes.Task _
                         Then
                    If PermissiveSecurity.HasPermissiveSecurityPermission(gedSession, idRessource, idRessourceParent, m_idUser, m_idList, permissionMask) Then
                        Return True
                    End If
                End If
            End If

            'securité workflow si actif sur la tche et un mandat
            If testSecurityOnTask Then
                'pour processing : pas de cas de deléguation ???
                '---S'IL A LES DROITS NUMERO WORFLOW SUR L ACTION ( ajout , modif...)
                If ressource.Type = GED.GEDObjetTypes.Task Then
                    If Not IsValidTaskAction(permissionMask) Then
                        Return False
                    End If
                    If currentConventionParams.IsGenSecurOnWorkflow Then
                        If Not IsValidTaskSecurityWorkflow(ressource.ID) Then
                            Return False
                        End If
                    End If
                End If
                ' Document and folder types that can be made readable through a visible
                ' workflow task linked to them.
                Dim arrayTypeGed(6) As Integer
                arrayTypeGed(0) = GED.GEDObjetTypes.DocumentPhysique
                arrayTypeGed(1) = GED.GEDObjetTypes.Fichier
                arrayTypeGed(2) = GED.GEDObjetTypes.Email
                arrayTypeGed(3) = GED.GEDObjetTypes.DossierPhysique
                arrayTypeGed(4) = GED.GEDObjetTypes.URL
                arrayTypeGed(5) = GED.GEDObjetTypes.DossierGID
                arrayTypeGed(6) = GED.GEDObjetTypes.Dossier
                ' Grants read outright, ahead of the unit and ACL checks, when a task
                ' referring to the object is visible.
                If currentConventionParams.IsGenSecurOnWorkflow AndAlso permissionMask = PermissionType.Lecture AndAlso Me.m_isTasksGrantRead Then
                    If arrayTypeGed.Contains(ressource.Type) Then
                        If IsValidReferenceSecurityWorkflow(ressource.ID) Then
                            Return True
                        End If
                    End If
                End If
            End If

            '----- securité calendrier de conservation - s'il est actif
            If result AndAlso currentConventionParams.IsGenSecurOnState AndAlso permissionMask <> PermissionType.Lecture Then
                If Not ressource.CalendrierConservation Is Nothing Then
                    Dim arrayTypeGed(4) As Integer
                    arrayTypeGed(0) = GED.GEDObjetTypes.DossierPhysique
                    arrayTypeGed(1) = GED.GEDObjetTypes.DocumentPhysique
                    arrayTypeGed(2) = GED.GEDObjetTypes.Fichier
                    arrayTypeGed(3) = GED.GEDObjetTypes.DossierGID
                    arrayTypeGed(4) = GED.GEDObjetTypes.Email
                    If arrayTypeGed.Contains(ressource.Type) Then
                        If Not IsValidSecurityOnState(ressource.CalendrierConservation.Etat) Then
                            Return False
                        End If
                    End If
                End If
            End If
            '----- securité par convention - si actif sur la convention
            If result AndAlso currentConventionParams.IsGenSecurOnConvention Then
                ' The convention check only runs when every check is asked for.
                If testAllSecurity Then
                    If Not IsValidSecurityConvention(ressource.IdConvention) Then
                        Return False
                    End If
                End If
            End If
            '----- securité par unite administrative - si actif le paramtre
            If result AndAlso currentConventionParams.IsGenSecurOnUniteAdm AndAlso ressource.Type <> GED.GEDObjetTypes.Task Then
                ' Read is only checked against units when testAllSecurity is set; other
                ' permissions are always checked.
                If testAllSecurity OrElse (Not testAllSecurity AndAlso permissionMask <> PermissionType.Lecture) Then
                    If currentConventionParams.IsGenSecurWithConfidentiality AndAlso ressource.IdUniteAdministrative > 0 Then
                        'CONFIDENTIALITÉ
                        'Si l'objet parent est un dossier physique on utilise sa confidentialit pour le document/fichier ou le dossier physique.
                        If ressource.IDParent > 0 Then
                            Dim objetParent As GED.GEDObjet = GED.ObjetSysteme.GetObjetSimple(ressource.IDParent, gedSession)
                            'Considrer la confidentialité du dossier physique car elle devient la norme de d'objets qu'elle contient (sauf si restreint).
                            If objetParent.Type = GEDObjetTypes.DossierPhysique Then
                                If objetParent.ConfidentialityLevel > ressource.ConfidentialityLevel Then ressource.ConfidentialityLevel = objetParent.ConfidentialityLevel
                                objetParent = GED.ObjetSysteme.GetObjetSimple(objetParent.IDParent, gedSession)
                            End If
                            'Considrer la confidentialité (potentielle) du dossier GID dans lequel le dossier physique est adjaçant (dans lequel on considère la confidentialité du dossier physique comme nulle)
                            'Donc le dossier GID possde toujours son propre niveau de confidentialité! et il prendra le niveau le plus sensible selon les objets qu'il contient!
                            If objetParent.Type = GEDObjetTypes.DossierGID AndAlso objetParent.ConfidentialityLevel > ressource.ConfidentialityLevel Then ressource.ConfidentialityLevel = objetParent.ConfidentialityLevel
                        End If
                        ' Level -1 skips the confidentiality test. A unit the user has no row
                        ' for, or a level over that unit's ceiling, refuses access before the
                        ' grant list is checked.
                        If ressource.ConfidentialityLevel > -1 AndAlso Not IsValidConfidentialityLevel(ressource.IdUniteAdministrative, ressource.ConfidentialityLevel) Then
                            Return False
                        End If
                    End If
                    '2e Unit administrative (bloquante s'il n'y a pas de confidentialit de renseigne 'le niveau -1 toujours accepte' ou que l'unit administrative n'est pas reliee (ID=0))
                    'S'il n'est pas accept selon l'quivalent du niveau de confidentialit accepte, vrifier s'il est accept par une unit administrative valide.
                    If result Then result = IsValidSecurityUnitAdmin(ressource.IdUniteAdministrative, permissionMask)
                End If
            End If
            '----- securité par ACL - si actif pour l'objet ged et type permission
            If result AndAlso currentConventionParams.IsGenSecurOnObject AndAlso ressource.Type <> GED.GEDObjetTypes.Contenant AndAlso ressource.Type <> GED.GEDObjetTypes.ContenuSommaire AndAlso ressource.Type <> GED.GEDObjetTypes.Task Then
                ' m_groupList is loaded at construction whenever IsGenSecurOnObject is on, so
                ' it is set here. The ACL result only decides when the unit checks left result
                ' True.
                result = GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager.GetInstance().PermissionEstAccorde(permissionMask, m_originalPrincipal.Identity.Name, Me.m_groupList.ToArray(), ressource)
            End If

        End Using
        Return result
    End Function

    Public Function IsInFormsFolder(ByVal idObjet As Long, ByVal idFolder As Long) As Boolean
        Dim isTrue As Boolean = False
        Using gedSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
            Dim objetSimple As GED.GEDObjet = GED.ObjetSysteme.GetObjetSimple(idObjet, gedSession)
            ' Ancestors are walked from the direct parent upward, so the object itself is
            ' never compared with idFolder.
            Dim listFolder As GED.DossierList = GetDossierParentList(objetSimple.IDParent, gedSession)
            For Each unDossier As GED.Dossier In listFolder
                If unDossier IsNot Nothing AndAlso unDossier.ID = idFolder Then
                    Return True
                End If
            Next
        End Using
        Return isTrue
    End Function
    ''' <summary>
    ''' Retourne la liste des dossiers parents dans l'ordre de dossier parent au plus proche en premier.
    ''' </summary>
    ''' <param name="idParent">Numro du Dossier directement parent (Indispensable)</param>
    ''' <param name="objSession">Session en cours de traitement </param>
    ''' <returns>Retourne une liste des Dossiers Parents</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	2010-04-27	On utilise GetDossierSimple au lieu de GetDossier
    ''' </history>
    Public Function GetDossierParentList(ByVal idParent As Long, ByVal objSession As DALSession) As GED.DossierList
        Dim dossierList As New GED.DossierList
        ' Nearest ancestor first, ending at id 0. A folder that cannot be read ends the walk
        ' after its Nothing result has been added to the list.
        While idParent <> 0
            Dim dossier As GED.Dossier = GED.Dossier.GetDossierSimple(idParent, objSession)
            dossierList.Add(dossier)
            If Not dossier Is Nothing Then
                idParent = dossier.IDParent
            Else
                idParent = 0
            End If
        End While
        Return dossierList
    End Function

End Class
