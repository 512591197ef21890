Namespace DAL
    ''' <summary>
    ''' Both SupprimerUneSerieDeContenants and DeleteSerieDeContenants take the series id as a Long,
    ''' and implementers must provide both. CanDeleteSerieDeContenants can be called before either
    ''' of them.
    ''' </summary>
    Public Interface ISerieDeContenantsDAL
        Sub CreerUneSerieDeContenants(ByVal objet As SerieDeContenants)
        Sub MettreAJourUneSerieDeContenants(ByVal objet As SerieDeContenants)
        Sub SupprimerUneSerieDeContenants(ByVal id As Long)
        Sub DeleteSerieDeContenants(ByVal IDSerieDeContenants As Long)
        ''' <summary>
        ''' The Boolean is the answer, and msg is ByRef so the implementation can write text back.
        ''' Pass a variable: when the argument is a property or an expression, VB writes to a
        ''' temporary and the text is lost.
        ''' </summary>
        Function CanDeleteSerieDeContenants(ByVal IDSerieDeContenants As Long, ByRef msg As String) As Boolean
        Function ObtenirSerieDeContenants(ByVal id As Long) As SerieDeContenants
        ''' <summary>
        ''' This list is limited to one idconvention. ObtenirListeSerieDeContenants takes no filter.
        ''' </summary>
        Function ObtenirSerieDeContenantsPar(ByVal idconvention As Long) As List(Of SerieDeContenants)
        Function ObtenirListeSerieDeContenants() As List(Of SerieDeContenants)
    End Interface
    ''' <summary>
    ''' InsererUneSerieDeDossiers is a Sub and returns nothing. Compare InsererUneSubdivision and
    ''' InsererUnSubdGroupe, which return a Long.
    ''' </summary>
    Public Interface ISerieDeDossiersDAL
        Sub InsererUneSerieDeDossiers(ByVal NewSerieDeDossiers As SerieDeDossiers)
        Function ObtenirUneSerieDeDossiers(ByVal id As Long) As SerieDeDossiers
        Function ObtenirUneSerieDeDossiersList(ByVal idConvention As Long) As SerieDeDossiersList
        ''' <summary>
        ''' Looks up a single series by the pair of convention id and CodeDos, not by id alone.
        ''' </summary>
        Function ObtenirUneSerieDeDossiersCode(ByVal idConvention As Long, ByVal CodeDos As String) As SerieDeDossiers
        Sub MettreAJourUneSerieDeDossiers(ByVal oSerieDeDossiers As SerieDeDossiers)
        Sub SupprimerUneSerieDeDossiers(ByVal idSerieDeDossiers As Long)
    End Interface

    ''' <summary>
    ''' InsertSourceSharePoint returns a SourceSharePoint, so callers can take the stored state from
    ''' the result instead of from newObj.
    ''' </summary>
    Public Interface ISourceSharePointDAL
        Function FetchSourceSharePoint(ByVal id As Long) As SourceSharePoint
        Sub UpdateSourceSharePoint(ByVal obj As SourceSharePoint)
        Function InsertSourceSharePoint(ByVal newObj As SourceSharePoint) As SourceSharePoint
        Sub DeleteSourceSharePoint(ByVal id As Long)
        Function FetchSourceSharePointList() As Commun.SortableBindingList(Of SourceSharePoint)
        ''' <summary>
        ''' Users are identified here by username string, not by numeric id. The assign and remove
        ''' members below use the same string key.
        ''' </summary>
        Function FetchUserListInSource(ByVal idSource As Long) As List(Of String)
        Sub AssignUserToSource(ByVal username As String, ByVal sourceid As Long)
        Sub RemoveUserFromSource(ByVal username As String, ByVal sourceid As Long)
    End Interface
    ''' <summary>
    ''' Insert returns a Long, unlike InsererUneSerieDeDossiers. Classification codes are replaced
    ''' as a whole list of ids through MettreAJourListCodeClassification.
    ''' </summary>
    Public Interface ISubdGroupeDAL

        ''' <summary>Création d'un Sous Groupe</summary>
        ''' <param name="oSubdGroupe">objet métier</param>
        Function InsererUnSubdGroupe(ByVal oSubdGroupe As SubdGroup) As Long

        ''' <summary>Retourner un subd groupe</summary>
        ''' <param name="id">id du subd groupe</param>
        Function ObtenirUnSubdGroupe(ByVal id As Long) As SubdGroup

        ''' <summary>Retourner la liste des subd groupes</summary>
        ''' <param name="idConvention">idConvention de subd groupe</param>
        Function ObtenirSubdGroupeList(ByVal idConvention As Long) As SubdGroupList


        ''' <summary>Retourner une liste de subd groupes selon un critère</summary>
        Function ObtenirSubdGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SubdGroupList


        ''' <summary>Retourner la liste des codes de classification d'un subd groupe</summary>
        ''' <param name="idSubdGroupe">id du subd groupe</param>
        Function ObtenirListeCodeClassification(ByVal idSubdGroupe As Long) As CodeClassificationList

        ''' <summary>Mettre à jour la liste des codes de classification d'un subd groupe</summary>
        ''' <param name="idSubdGroupe">id du subd groupe</param>
        Sub MettreAJourListCodeClassification(ByVal idSubdGroupe As Long, ByVal listOfIdCode As List(Of Long))

        ''' <summary>Le code de classification est associé à un calendrier de cession</summary>
        ''' <param name="idGroupeSubd">id du subd groupe</param>
        Function IsCodeClassificationAssociateWithCalendrier(ByVal idGroupeSubd As Long, ByVal IdCodeClassification As Long) As Boolean


        ''' <summary>Mettre à jour un subd groupe</summary>
        ''' <param name="oSubdGroupe">subd groupe a mettre à jour</param>
        Sub MettreAJourUnSubdGroupe(ByVal oSubdGroupe As SubdGroup)

        ''' <summary>Supprimer un subd groupe</summary>
        ''' <param name="idSubdGroupe">id du subd groupe</param>
        Sub SupprimerUnSubdGroupe(ByVal idSubdGroupe As Long)


    End Interface
    ''' <summary>
    ''' InsererUneSubdivision returns a Long. Conservation rules are replaced as a whole list of ids
    ''' through MettreAjourRegleConservationList.
    ''' </summary>
    Public Interface ISubdivisionDAL
        Function InsererUneSubdivision(ByVal NewSubdivision As Subdivision) As Long
        Function ObtenirUneSubdivision(ByVal idSubdivision As Long) As Subdivision
        Function ObtenirUneSubdivisionList(ByVal idConvention As Long) As SubdivisionList
        ''' <summary>
        ''' typeSearch has no ByVal, but ByVal is the VB default, so all three parameters are passed
        ''' the same way.
        ''' </summary>
        Function ObtenirUneSubdivisionListBy(typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SubdivisionList
        Sub MettreAJourUneSubdivision(ByVal oSubdivision As Subdivision)
        Sub SupprimerUneSubdivision(ByVal idSubdivision As Long)

        ''' <summary>Retourner une liste des subdivisions par type</summary>
        ''' <param name="idconvention">id de la convention a laquelle les subd appartiennent</param>
        ''' <param name="type">type de subdivision (réel ou composé)</param>
        Function ObtenirSubdivisionListPar(ByVal idconvention As Long, ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision) As SubdivisionList

        ''' <summary>Retourner une liste des subdivisions par type et par code de classification</summary>
        ''' <param name="codeClassifID">id du code de classif</param>
        ''' <param name="type">type de subdivision (réel ou composé)</param>
        Function ObtenirSubdivisionListPar(ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision, ByVal codeClassifID As Long) As SubdivisionList

        ''' <summary>Retourner une liste de regles de conservation association à une subdivision</summary>
        ''' <param name="IdSubdivision">id d'une sudbdivision</param>
        Function ObtenirRegleConservationList(ByVal IdSubdivision As Long) As RegleConservationList


        ''' <summary>Mettre à jour la liste des regles de conservation associées à une subdivision</summary>
        ''' <param name="IdSubdivision">id de la subdivision</param>
        ''' <param name="listIdRegle">liste d'id des regles de conservation associer a la subdivision</param>
        Sub MettreAjourRegleConservationList(ByVal IdSubdivision As Long, ByVal listIdRegle As List(Of Long))

        ''' <summary>
        ''' This mirrors ISubdGroupeDAL.IsCodeClassificationAssociateWithCalendrier, with a
        ''' conservation rule id in place of a classification code id.
        ''' </summary>
        Function IsRegleConservationAssociateWithCalendrier(ByVal idSubdivision As Long, ByVal idregle As Long) As Boolean


        ''' <summary>Retourner une liste d'id des subd entre 2 subdivision</summary>
        ''' <param name="fromSubd">Code subdivision de début de slicing</param>
        ''' <param name="toSubd">Code subdivision de fin de slicing</param>
        ''' <param name="typeSubd">type de subdivision</param>
        ''' <param name="idConvList">liste d'id de convention</param>
        Function GetIntervalSubdivisions(ByVal fromSubd As String, ByVal toSubd As String, ByVal typeSubd As String, ByVal idConvList As List(Of Long)) As List(Of String)
        ''' <summary>
        ''' This returns a list even though a single code is given, so callers must handle zero or
        ''' several matches.
        ''' </summary>
        Function ObtenirSubdivisionListByCode(codeSubdivision As String, ByVal idConvention As Long, ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision) As SubdivisionList


    End Interface
    ''' <summary>
    ''' FetchSupport is overloaded on a Long id and a String code. Overload resolution follows the
    ''' argument's static type, so a code held in a String always goes to the code lookup.
    ''' </summary>
    Public Interface ISupportDAL
        Function FetchSupport(ByVal IdSupport As Long) As Support
        Function FetchSupport(ByVal CodeSupport As String) As Support
        Sub DeleteSupport(ByVal IdSupport As Long)
        Function InsertSupport(ByVal NewSupport As Support) As Support
        Sub UpdateSupport(ByVal ObjSupport As Support)
        Function FetchSupportList() As SupportList
        Function FetchSupportListPhys() As SupportList
        Function FetchSupportListNum() As SupportList
        Function FetchSupportListBy(typeSearch As String, ByVal textSearch As String) As SupportList
        ''' <summary>
        ''' The returned IDataReader is IDisposable, so the caller must close or dispose it after
        ''' reading.
        ''' </summary>
        Function FetchSupportReader() As IDataReader
        ''' <summary>
        ''' The Boolean is the answer, and objTitle is ByRef output. A property or expression
        ''' argument loses whatever is written to it.
        ''' </summary>
        Function CanDeleteSupport(ByVal IdSupport As Long, ByRef objTitle As String) As Boolean
    End Interface
    ''' <summary>
    ''' The connection string is supplied through SetConnectionString rather than per call.
    ''' ITenantConfigDAL takes it on each call instead.
    ''' </summary>
    Public Interface IAlroToEmailServiceMessages

        Function FetchNousJoindreMessageList() As AlroToEmailServiceMessageList
        ''' <summary>
        ''' Voeux messages come back in their own list type, separate from the NousJoindre list
        ''' above.
        ''' </summary>
        Function FetchVoeuxMessageList() As AlroToEmailServiceVoeuxList
        Sub DeleteNousJoindreMessage(ByVal ID As Long)
        Sub DeleteVoeuxMessage(ByVal ID As Long)
        Sub SetConnectionString(ByVal ConnectionStr As String)

    End Interface

    ''' <summary>
    ''' Members are used under their names as they stand, including FetcTacheSynchroAuroraList.
    ''' </summary>
    Public Interface ITacheSynchroAurora
        Function FetcTacheSynchroAuroraList() As TacheSynchroAuroraList
        Sub AddTacheSynchroAurora(ByVal objTache As TacheSynchroAurora)
        Sub DeleteTacheSynchroAurora(ByVal tacheId As Long)
        ''' <summary>
        ''' This takes no filter and applies to every TacheSynchroAurora, unlike
        ''' DeleteTacheSynchroAurora, which takes one id.
        ''' </summary>
        Sub DeleteAllTachesSynchroAurora()
    End Interface
    ''' <summary>
    ''' Most list members take currentUser, isAdmin and taskNumberActivate, so each caller must
    ''' supply the caller's identity and access level on every call.
    ''' </summary>
    Public Interface ITaskDAL

#Region "Task"
        ''' <summary>Load one task with all its task and groups tasks if they exist</summary>
        ''' <param name="TaskID">Task ID to return</param>
        ''' <param name="loadAllInfos">Load all in infos</param>
        ''' <param name="currentUser">Current user name</param>
        ''' <param name="isAdmin">Is current user have admin access level</param>
        ''' <returns>Task object</returns>
        Function FetchTask(ByVal TaskID As Long, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal taskNumberActivate As Boolean, ByVal loadCCCUser As Boolean) As Task

        ''' <summary>Charger une tâche</summary>
        ''' <param name="taskID">Task ID to return</param>
        ''' <param name="loadAllInfos">Charger tous les infos ou pas</param>
        ''' <param name="currentUser">Utilisateur encours</param>
        ''' <param name="isAdmin">Is current user have admin access level</param>
        ''' <returns>Objet Task</returns>
        Function FetchTaskWithTitleRefPrinc(ByVal taskID As Long, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal taskNumberActivate As Boolean) As Task


        ''' <summary>
        ''' The delete, permanent delete and restore members below take a GEDObjet, not a Task or an
        ''' id.
        ''' </summary>
        Sub UpdateTask(ByVal objTask As Task)
        ''' <summary>
        ''' InsertTask returns a Task, so callers can take the stored state from the result instead
        ''' of from newTask.
        ''' </summary>
        Function InsertTask(ByVal newTask As Task) As Task
        Sub DeleteTask(ByVal obj As GEDObjet)
        Sub DeleteTaskPermanently(ByVal obj As GEDObjet)
        Sub RestoreTask(ByVal obj As GEDObjet)

        Function GetChildTaskList(ByVal TaskId As Long, ByVal isAdmin As Boolean, ByVal CurrentUser As String, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)

        ''' <summary>
        ''' groupsTaskList and totalDB are ByRef outputs alongside the returned list, so pass
        ''' variables. The Date parameters are not nullable, and passing Nothing yields
        ''' Date.MinValue.
        ''' </summary>
        Function GetTaskListBy(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer),
                               ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
                               ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
                               ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
                               ByVal idList As List(Of Long), ByVal maxResults As Long, ByVal title As String, ByVal description As String,
                               ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String,
                               ByVal isAdmin As Boolean, ByVal CurrentUser As String, ByVal unitAdmList As String,
                               ByVal groupsTaskReturnOnly As Boolean, ByRef groupsTaskList As List(Of Long), ByRef totalDB As Long, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)


        ''' <summary>
        ''' Unlike GetTaskListBy, this has no maxResults and no ByRef outputs. It adds sort,
        ''' idModelMetadata and referenceDate.
        ''' </summary>
        Function GetLateTasksListBy(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer),
                                ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
                                ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
                                ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
                                ByVal idList As List(Of Long),
                                ByVal title As String, ByVal description As String,
                                ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String,
                                ByVal isAdmin As Boolean, ByVal CurrentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As Date, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)

        ''' <summary>
        ''' This has the same parameter list as GetLateTasksListBy. The two are separate members, so
        ''' a signature change must be made to each of them.
        ''' </summary>
        Function GetLateTasksListByEVDAVEL(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer),
                              ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
                              ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
                              ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
                              ByVal idList As List(Of Long),
                              ByVal title As String, ByVal description As String,
                              ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String,
                              ByVal isAdmin As Boolean, ByVal CurrentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As Date, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)


        Function GetAssignedToList(ByVal TaskId As Long, ByVal loadAllInfosUser As Boolean, ByVal loadCCCUser As Boolean) As Commun.SortableBindingList(Of TaskAssignedTo)
        ''' <summary>
        ''' The contract has no per-assignee update or delete. Replacing assignees means calling
        ''' DeleteAllListAssignedTo, then InsertAssignedTo for each one.
        ''' </summary>
        Sub DeleteAllListAssignedTo(ByVal TaskId As Long)
        Sub InsertAssignedTo(ByVal newTaskAssignedTo As TaskAssignedTo)
        ''' <summary>
        ''' The rank is an Integer scoped to idParent.
        ''' </summary>
        Function GetNextRankTask(ByVal idParent As Long) As Integer

        Function GetTaskListByGroup(ByVal groupTask As Long, ByVal loadAllInfos As Boolean, ByVal isAdmin As Boolean, ByVal CurrentUser As String) As Commun.SortableBindingList(Of Task)

        Function GetAssignedToListByGroup(ByVal groupTask As Long, ByVal loadAllInfos As Boolean) As Commun.SortableBindingList(Of TaskAssignedTo)

        ''' <summary>
        ''' Date is not nullable, so an implementation must return some Date even for a group with
        ''' no due dates.
        ''' </summary>
        Function GetMaxDueDate(ByVal groupTask As Long) As Date
        Function GetTasksReferences(ByVal idObject As Long, ByVal isForDelete As Boolean, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)
        ''' <summary>
        ''' This returns a Task, not a Boolean, so callers test the returned object instead of a
        ''' flag.
        ''' </summary>
        Function HasTasksReferences(ByVal idObject As Long) As Task

#End Region

        ''' <summary>
        ''' Retourne une liste des tâches qui ont un type de tâche dans leur configuration
        ''' mais qui ne sont pas encore liées à une tâche parent
        ''' </summary>
        ''' <param name="idConvention">id de la convention</param>
        ''' <param name="idTypeTask">id du type de tâche</param>
        ''' <returns>Une liste de tâches</returns>
        Function GetTasksWithNoChild(ByVal idConvention As Long, ByVal idTypeTask As Long, ByVal taskNumberActivate As Boolean) As Commun.SortableBindingList(Of Task)

        ''' <summary>
        ''' lstIdMandataires widens the lookup beyond idUser. dateModifDe and dateModifA are
        ''' non-nullable Dates.
        ''' </summary>
        Function GetTackListOfUser(ByVal idUser As Long, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal lstIdMandataires As List(Of Long), ByVal taskNumberActivate As Boolean, ByVal loadAllTask As Boolean, ByVal dateModifDe As Date, ByVal dateModifA As Date) As Commun.SortableBindingList(Of Task)

    End Interface
    ''' <summary>
    ''' Links between a model and its parent are addressed by the pair idTaskModel and idParent, not
    ''' by a single key.
    ''' </summary>
    Public Interface ITaskModelDAL
        Function FetchTaskModel(ByVal IdTaskModel As Long) As TaskModel
        Sub UpdateTaskModel(ByVal objTaskModel As TaskModel)
        Function InsertTaskModel(ByVal newTaskModel As TaskModel) As Long
        Sub DeleteTaskModel(ByVal IdTaskModel As Long)
        ''' <summary>
        ''' The Boolean is the answer, and TypeMsg is ByRef output. Pass a variable so that the text
        ''' written back is kept.
        ''' </summary>
        Function CanDeleteTaskModel(ByVal IdTaskModel As Long, ByRef TypeMsg As String) As Boolean

        Function FetchTaskModelList(ByVal idParent As Long, ByVal readFirstLevel As Boolean) As TaskModelList
        Function FetchTaskModelListByTitre(ByVal titre As String, ByVal idParent As Long, ByVal readFirstLevel As Boolean) As TaskModelList
        Function FetchTaskModelDDListAvailable(ByVal idTaskModel As Long, ByVal LLevel As Integer) As TaskModelList

        Sub InsertTaskModelParent(ByVal newTaskModelParent As TaskModelParent)
        Sub DeleteTaskModelParent(ByVal idTaskModel As Long, ByVal idParent As Long)
        Function GetChildThisParent_TaskModelParent(ByVal idParent As Long) As Commun.SortableBindingList(Of TaskModelParent)

        ''' <summary>
        ''' Takes the old pair first and the new pair second. Swapping them would address the wrong
        ''' link.
        ''' </summary>
        Sub UpdateTaskModelParent(ByVal idTaskModel As Long, ByVal idParent As Long, ByVal idTaskModelNew As Long, ByVal idParentNew As Long)

        Function GetTaskModelParentCount(ByVal idTaskModel As Long) As Long
        Function GetTaskModelParentSingleLine(ByVal idParent As Long) As Long
    End Interface
    ''' <summary>
    ''' The fetch is keyed by dosId, while the delete is keyed by taskID, so callers need both
    ''' values.
    ''' </summary>
    Public Interface ITaskSyncDossier365DAL
        Function FetchSyncTask(ByVal dosId As Long) As TaskSyncDossier365
        Sub SaveSynctask(ByVal task As TaskSyncDossier365)
        Sub DeleteSyncTask(ByVal taskID As Long)
    End Interface
    Public Interface ITaskTypeDAL
        Function FetchTaskType(ByVal IdTaskType As Long) As TaskType
        Sub DeleteTaskType(ByVal IdTasktype As Long)
        Function InsertTaskType(ByVal NewTaskType As TaskType) As TaskType
        Sub UpdateTaskType(ByVal ObjTaskType As TaskType)
        Function FetchTaskTypeList() As TaskTypeList
        Function FetchTaskTypeListLLevel(ByVal LLevel As Integer) As TaskTypeList
        ''' <summary>
        ''' The check takes an LLevel Integer, not the IdTasktype that DeleteTaskType takes.
        ''' </summary>
        Function CanDeleteTaskType(ByVal LLevel As Integer, ByRef TypeMsg As String) As Boolean
    End Interface
    Public Interface ITaxonomieTitreDAL
        Function FetchTaxonomieTitre(ByVal taxId As Long) As TaxonomieTitre
        Function FetchTaxonomieTitreList() As Commun.SortableBindingList(Of TaxonomieTitre)
        Sub UpdateTaxonomieTitre(ByVal objTax As TaxonomieTitre)
        ''' <summary>
        ''' UpdateTaxonomieTitre and SaveTaxonomieTitre are separate members with the same parameter
        ''' type, so callers must pick one explicitly.
        ''' </summary>
        Sub SaveTaxonomieTitre(ByVal objTax As TaxonomieTitre)
        Sub DeleteTaxonomieTitre(ByVal taxId As Long)

    End Interface
    ''' <summary>
    ''' The fetch is keyed by ownerId, while the delete is keyed by Id.
    ''' </summary>
    Public Interface ITaxonomyInstanceDAL
        Function FetchInstanceTaxonomy(ByVal ownerId As Long) As InstanceTaxonomy
        Sub UpdatInstanceTaxonomy(ByVal objInstance As InstanceTaxonomy)
        Sub SaveInstanceTaxonomy(ByVal objInstance As InstanceTaxonomy)
        Sub DeleteInstanceTaxonomy(ByVal Id As Long)
    End Interface
    Public Interface ITenantConfigDAL
        ''' <summary>
        ''' The connection string, tenant id and product type are all passed on each call. No state
        ''' is set beforehand.
        ''' </summary>
        Function GetTenantConfig(connectionString As String, tenantID As Long, productType As String) As TenantConfig
    End Interface
    Public Interface ITypeDeContenantDAL
        Function ObtenirListeTypeDeContenant() As List(Of TypeDeContenant)
        Function ObtenirTypeDeContenant(ByVal id As Long) As TypeDeContenant
        Sub CreerUnTypeDeContenant(ByVal aTypeDeContenant As TypeDeContenant)
        Sub MettreAJourUnTypeDeContenant(ByVal aTypeDeContenant As TypeDeContenant)
        Sub SupprimerUnTypeDeContenant(ByVal id As Long)
        Function ObtenirListeTypeDeContenantPar(ByVal idConvetion As Long) As List(Of TypeDeContenant)
    End Interface
    Public Interface IURLDAL
        Function FetchURL(ByVal URLID As Long, ByVal loadAllInfos As Boolean) As URL
        Sub UpdateURL(ByVal objURL As URL)
        Function InsertURL(ByVal newURL As URL) As URL
        ''' <summary>
        ''' Like the task members, delete and restore take a GEDObjet, not a URL or an id.
        ''' </summary>
        Sub DeleteURL(obj As GEDObjet)
        Sub DeleteURLPermanently(ByVal obj As GEDObjet)
        Sub RestoreURL(obj As GEDObjet)
    End Interface
    Public Interface IUniciteMetadonneeDAL


        Function FetchUniciteMetadonnee(ByVal groupID As Long) As GroupeUniciteMetadonnee
        ''' <summary>
        ''' The default of an Optional parameter is compiled into each call site. Changing it here
        ''' leaves existing callers passing Nothing until they are rebuilt.
        ''' </summary>
        Function FetchGroupUniciteMetadonneeList(Optional checkOnlyUseInEditing As String = Nothing) As Commun.SortableBindingList(Of GroupeUniciteMetadonnee)
        Sub UpdateGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee)
        Sub SaveGroupeUniciteMetadonnee(ByVal objMDGroupe As GroupeUniciteMetadonnee)
        Sub DeleteGroupeUniciteMetadonnee(ByVal groupID As Long)

        Sub AddModelToGroup(groupeMetadonneeID As Long, ByVal modeleMetadonneeID As Long)
    End Interface
    Public Interface IUniteAdmGroupeDAL

        ''' <summary>Nouveau UniteAdmGroupe</summary>
        ''' <param name="NewUniteAdmGroupe">objet métier</param>
        Sub InsererUneUniteAdmGroupe(ByVal NewUniteAdmGroupe As UniteAdmGroupe)

        ''' <summary>Récupère un UniteAdmGroupe par id</summary>
        ''' <param name="id">Identifiant du UniteAdmGroupe</param>
        Function ObtenirUneUniteAdmGroupe(ByVal id As Long) As UniteAdmGroupe

        ''' <summary>
        ''' Two title lookups share one signature. Each returns a single group for the pair of title
        ''' and convention.
        ''' </summary>
        Function ObtenirUneUniteAdmGroupeByTitre(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe

        Function ObtenirUneUniteAdmGroupeByTitreMinuscule(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe

        ''' <summary>Récupère les unite admin groupe d'une convention</summary>
        ''' <param name="idConvention">Identifiant de convention</param>
        Function ObtenirUneUniteAdmGroupeList(ByVal idConvention As Long) As UniteAdmGroupeList

        ''' <summary>Récupère les unite admin groupe d'une convention par type</summary>
        ''' <param name="idConvention">Identifiant de convention</param>
        Function ObtenirUneUniteAdmGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As UniteAdmGroupeList

        ''' <summary>Mise à jour des titre et description d'un UniteAdmGroupe</summary>
        ''' <param name="oUniteAdmGroupe">objet métier</param>
        Sub MettreAJourUneUniteAdmGroupe(ByVal oUniteAdmGroupe As UniteAdmGroupe)

        ''' <summary>Supprimer un UniteAdmGroupe</summary>
        ''' <param name="idUniteAdmGroupe">identifiant de la UniteAdmGroupe a supprimer</param>
        Sub SupprimerUneUniteAdmGroupe(ByVal idUniteAdmGroupe As Long)

        ''' <summary>Retourner une liste des unite admin groupe associer a une regle</summary>
        ''' <param name="idRelge">identifiant de la regle</param>
        Function ObtenirListeAdmGroupeSelon(ByVal idRelge As Long) As UniteAdmGroupeList

        ''' <summary>Mettre a jour la liste de groupe association a une regle</summary>
        ''' <param name="idRegle">identifiant de la regle</param>
        ''' <param name="listeGroupeAssocie">Liste de groupe associer a la regle</param>
        Sub MettreAdmGroupeListePour(ByVal idRegle As Long, ByVal listeGroupeAssocie As UniteAdmGroupeList)


        ''' <summary>Mettre a jour la liste de unite admin associer a un groupe</summary>
        ''' <param name="idGroupe">identifiant du groupe</param>
        ''' <param name="idadmunit">Liste des unite associer</param>
        Sub MettreAdmGroupeAAdmUnit(ByVal idGroupe As Long, ByVal idadmunit As List(Of Long))

        ''' <summary>retourne la liste d'id des unite admin associé a un groupe</summary>
        ''' <param name="idGroupe">identifiant du groupe</param>
        Function GetAdmUnitListByIdGroupe(ByVal idGroupe As Long) As List(Of Long)

        ''' <summary>retourne la liste d'id qui n'est pas encore associé a un groupe</summary>
        ''' <param name="idGroupe">identifiant du groupe</param>
        ''' <param name="idConvention">identifiant de convention</param>
        Function GetAdmUnitAvailableByIdGroupe(ByVal idGroupe As Long, ByVal idConvention As Long) As List(Of Long)

    End Interface
    ''' <summary>
    ''' SupprimerUniteAdmininistrative takes the whole object rather than an id, unlike the other
    ''' delete members in this file.
    ''' </summary>
    Public Interface IUniteAdministrativeDAL

        ''' <summary>Chercher l'unité administrative</summary>
        ''' <param name="id">Identifiant de l'unité administrative à afficher</param>
        Function ObtenirUniteAdministrative(ByVal id As Long) As UniteAdministrative

        ''' <summary>Mise a jour de l'unite administrative</summary>
        ''' <param name="unite">Unite administrative a updater</param>
        Sub MettreAJourUniteAdmininistrative(ByVal unite As UniteAdministrative)

        ''' <summary>Insertion de l'unite administrative</summary>
        ''' <param name="unite">Unite administrative a inserer</param>
        Sub CreerUniteAdmininistrative(ByVal unite As UniteAdministrative)

        ''' <summary>Suppression de l'unite administrative</summary>
        ''' <param name="unite">Unite administrative a supprimer</param>
        Sub SupprimerUniteAdmininistrative(ByVal unite As UniteAdministrative)

        ''' <summary>Afficher la liste des unites administratives</summary>
        Function ObtenirListeUniteAdministrative() As Commun.SortableBindingList(Of UniteAdministrative)

        ''' <summary>Afficher la liste des unites administratives par convention</summary>
        ''' <param name="idConvention">identifiant de la convention</param>
        Function ObtenirListeUniteAdministrativePar(ByVal idConvention As Long) As Commun.SortableBindingList(Of UniteAdministrative)

        ''' <summary>Lister les unites administratives associées pour une regle</summary>
        ''' <param name="idregle">identifiant de la regle</param>
        Function ObtenirListeUniteAdministrativesPourRegle(ByVal idregle As Long) As List(Of UniteAdministrative)

        ''' <summary>Rechercher les unites administratives selon un critère</summary>
        ''' <param name="typeSearch">type de recherche</param>
        ''' <param name="textSearch">critère/string de recherche</param>
        ''' <param name="idconvention">id de la convention</param>
        Function FindUnitesAdminBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As Commun.SortableBindingList(Of UniteAdministrative)

        ''' <summary>Lister les unites administratives associées pour un emplacement</summary>
        ''' <param name="idEmplacement">identifiant de l'emplacement</param>
        Function ObtenirListeUniteAdministrativesPourEmplacement(ByVal idEmplacement As Long) As List(Of UniteAdministrative)

        ''' <summary>Retourner une liste codes d'unites admin</summary>
        ''' <param name="fromCode">Code Unite Admin de début de slicing</param>
        ''' <param name="toCode">Code Unite Admin de fin de slicing</param>
        Function GetIntervalCodeUnitAdm(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String)

        ''' <summary>Retourner une unite admin par son code</summary>
        ''' <param name="code">Code Unite Admin</param>
        ''' <param name="idConvention">un id convention</param>
        Function GetUnitAdminByCode(ByVal code As String, ByVal idConvention As Long) As UniteAdministrative

        ''' <summary>TRUE si code exist dans une convention</summary>
        ''' <param name="code">Code Unite Admin</param>
        ''' <param name="idConvention">un id convention</param>
        Function IsUnitAdmCodeExist(ByVal code As String, ByVal idConvention As Long) As Boolean

        ''' <summary>Retourner une liste codes d'unites admin</summary>
        ''' <param name="idList">liste d'id des unite admin a sélectionner</param>
        Function GetUnitAdmCodesList(ByVal idList As List(Of Long)) As List(Of String)
        ''' <summary>Retourne la liste des id qui utilisent une unite admin</summary>
        ''' <param name="idUniteAdmin">identifiant de l'unite admin</param>
        Function GetListeIDUsingUnitAdm(ByVal idUniteAdmin As Long) As List(Of Long)
    End Interface
    ''' <summary>
    ''' DeleteAllUniteAdmSecurity is overloaded as (String, Long) and (Long, Long). The type of the
    ''' first argument decides whether a user name or a group id is used.
    ''' </summary>
    Public Interface IUniteAdministrativeSecurityDAL

        ''' <summary>Récupère un objet de sécurité unité administrative</summary>
        ''' <param name="userName">Nom d'utilisateur</param>
        ''' <param name="idUniteAdministrative">identifiant de l'unité administrative</param>
        Function GetUniteAdmSecurity(ByVal userName As String, ByVal idUniteAdministrative As Long) As UniteAdministrativeSecurity

        ''' <summary>Récupère tous les objets de sécurité unité administrative pour un utilisateur pour une convention</summary>
        ''' <param name="userName">Nom d'utilisateur</param>
        ''' <param name="idConvention">identifiant de la convention</param>
        ''' <param name="getInfosUnitAdm">Lecture direct dans la table unit admin pour avoir l'id et code</param>
        Function GetAllUniteAdmSecurity(ByVal userName As String, ByVal idGroup As Long, ByVal idConvention As Long, ByVal getInfosUnitAdm As Boolean) As UniteAdministrativeSecurityList

        ''' <summary>Sauvegarde un objet de sécurité unité administrative</summary>
        ''' <param name="newObject">Objet de type UniteAdministrativeSecurity</param>
        Function SaveUniteAdmSecurity(ByVal newObject As UniteAdministrativeSecurity) As UniteAdministrativeSecurity

        ''' <summary>Supprimer tous les objets de sécurité unité administrative d'un utilisateur pour une convention</summary>
        ''' <param name="userName">Nom d'utilisateur</param>
        ''' <param name="idConvention">identifiant de la convention</param>
        Sub DeleteAllUniteAdmSecurity(ByVal userName As String, ByVal idConvention As Long)

        ''' <summary>Supprimer tous les objets de sécurité unité administrative d'un groupe pour une convention</summary>
        ''' <param name="idGroup">Identifiant du groupe</param>
        ''' <param name="idConvention">identifiant de la convention</param>
        Sub DeleteAllUniteAdmSecurity(ByVal idGroup As Long, ByVal idConvention As Long)

        ''' <summary>Retourner la liste id des unites admin autorisé par default dans une convention</summary>
        ''' <param name="idConvention">identifiant de la convention</param>
        Function GetAllUniteAdmSecurityDefault(ByVal idConvention As Long) As Commun.SortableBindingList(Of Double)

        ''' <summary>Retourner la secu associer a un user</summary>
        ''' <param name="idConvention">identifiant de la convention</param>
        ''' <param name="userName">username</param>
        Function GetUniteAdmSecurityDefaultForUser(ByVal idConvention As Long, ByVal userName As String) As UniteAdministrativeSecurity

        ''' <summary>Retourner la liste de codes d'unites admin un utilisteur peut lire</summary>
        ''' <param name="idConventionList">liste des id de convention</param>
        ''' <param name="userName">username</param>
        Function GetUniteAdmCodeGrantReadForUser(ByVal idConventionList As List(Of Long), ByVal userName As String) As List(Of String)

        ''' <summary>Mettre à jour la sécurité des unites admin</summary>
        ''' <param name="newObject">un objet UniteAdministrativeSecurity</param>
        Sub UpdateUniteAdmSecurity(ByVal newObject As UniteAdministrativeSecurity)


    End Interface
    ''' <summary>
    ''' CanDeleteUsagerFonction is a Sub, so its answer arrives only through the ByRef canDelete
    ''' argument. A property or expression argument loses it.
    ''' </summary>
    Public Interface IUsagerFonctionsDAL

        ''' <summary>Créer une fonction à associer à un utilisateur</summary>
        ''' <param name="UsagerFcts">objet de type UsagerFonction</param>
        Sub CreerUsagerFonctions(ByVal UsagerFcts As UsagerFonctions)

        ''' <summary>Mise à jour d'une fonction associé à un utilisateur</summary>
        ''' <param name="UsagerFcts">objet de type UsagerFonction</param>
        Sub MettreAJourUsagerFonctions(ByVal UsagerFcts As UsagerFonctions)

        ''' <summary>Valider si la fonction de type UsagerFonction est effaçable</summary>
        ''' <param name="Id">Id de type Long</param>
        ''' <param name="canDelete">Retour Vrai ou Faux de valitation d'effaçage Boolean</param>
        Sub CanDeleteUsagerFonction(ByVal Id As Long, ByRef canDelete As Boolean)

        ''' <summary>Effacer une UsagerFonction</summary>
        ''' <param name="Id">Id de type Long</param>
        Sub DeleteUsagerFonction(ByVal Id As Long)

        ''' <summary>Récuperer la liste des fonctions d'un user</summary>
        ''' <param name="UserName">UserName de type String</param>
        Function FetchUsagerFonctionsList(ByVal UserName As String, ByVal validInactiveDate As Boolean) As Commun.SortableBindingList(Of UsagerFonctions)

        ''' <summary>Récuperer la fonctions d'un user par son id</summary>
        ''' <param name="Id">Id de type Long</param>
        Function FetchUsagerFonction(ByVal Id As Long) As UsagerFonctions

    End Interface
    ''' <summary>
    ''' Absences can be deleted only all at once for an IdUsager. There is no member to delete a
    ''' single absence.
    ''' </summary>
    Public Interface IUserAbsenceDAL


        ''' <summary>retourne toutes les absences d'un usager</summary>
        ''' <param name="IdUsager">Id de l'usager</param>
        Function GetAllUserAbsence(ByVal IdUsager As Long) As Commun.SortableBindingList(Of UserAbsence)

        ''' <summary>Sauvegarde ou créer une nouvelle absence associé à un user</summary>
        ''' <param name="newObject">objet absence a sauvegarder  ou créer</param>
        Function SaveUserAbsence(ByVal newObject As UserAbsence) As UserAbsence

        ''' <summary>Suppression d'une absence</summary>
        ''' <param name="IdUsager">identifiant de l'usager</param>
        Sub DeleteAllUserAbsence(ByVal IdUsager As Long)


    End Interface
    ''' <summary>
    ''' GetAllUserDelegate takes both userId and delegateID. DeleteAllUserDelegate takes only
    ''' userId.
    ''' </summary>
    Public Interface IUserDelegateDAL

        ''' <summary>retourne toutes les délégations d'un usager</summary>
        ''' <param name="delegateID">Id du delegue</param>
        Function GetAllUserDelegate(ByVal userId As Long, ByVal delegateID As Long) As Commun.SortableBindingList(Of UserDelegate)

        ''' <summary>Sauvegarde ou créer une nouvelle délégation associé à un user</summary>
        ''' <param name="newObject">objet deleguation a sauvegarder  ou créer</param>
        Function SaveUserDelegate(ByVal newObject As UserDelegate) As UserDelegate

        ''' <summary>Suppression d'une délégation</summary>
        ''' <param name="userId">identifiant de l'usager</param>
        Sub DeleteAllUserDelegate(ByVal userId As Long)
    End Interface
    ''' <summary>
    ''' GetUserLogTime takes userId as a String, while IUserLogTimeMFADAL takes it as a Long.
    ''' </summary>
    Public Interface IUserLogTimeDAL

        ''' <summary>Récupère la liste des time de login du client</summary>
        Function GetUserLogTimeList() As UserLogTimeList

        ''' <summary>Récupère le nombre d'utilisateur connecter par type</summary>
        Function GetNbrUsersByType(ByVal typeOfUser As String) As Integer

        ''' <summary>Récupère l'objet du time d'un user spécifique connecter par login classic</summary>
        ''' <param name="userId">ID de l'usager</param>
        ''' <param name="userGUID">GUID e l'usager</param>
        Function GetUserLogTime(ByVal userId As String, ByVal userGUID As String) As UserLogTime

        ''' <summary>Récupère l'utilisateur connecté</summary>
        ''' <param name="userGUID">GUID e l'usager</param>
        Function GetUserLogged(userGUID As String) As String

        ''' <summary>TRUE si user Deja connecter par login classic</summary>
        ''' <param name="userGUID">GUID e l'usager</param>
        Function isUserConnected(ByVal userGUID As String) As Boolean

    End Interface
    Public Interface IUserLogTimeMFADAL

        ''' <summary>Récupère la liste des time de login du client</summary>
        Function GetUserLogTimeMFAList() As UserLogTimeMFAList

        ''' <summary>Récupère l'objet du time d'un user spécifique connecter par login MFA</summary>
        ''' <param name="userId">ID de l'usager</param>
        ''' <param name="userGUID">GUID de l'usager</param>
        Function GetUserLogTimeMFA(ByVal userId As Long, ByVal userGUID As String) As UserLogTimeMFA

        ''' <summary>Sauvegarde d'un time de login pour un user loggué par login MFA</summary>
        ''' <param name="userId">ID de l'usager</param>
        ''' <param name="userGUID">GUID de l'usager</param>
        ''' <param name="dateLogIn">date de connection</param>
        Sub SaveUserLogTimeMFA(ByVal userId As Long, ByVal userGUID As String, ByVal dateLogIn As Date)

        ''' <summary>Suppression d'un time de login d'un user loggué par login MFA</summary>
        ''' <param name="userId">ID de l'usager</param>
        ''' <param name="userGUID">GUID de l'usager</param>
        Sub DeleteUserLogTimeMFA(ByVal userId As Long, ByVal userGUID As String)

    End Interface
    ''' <summary>
    ''' Group and key are passed as Integer. UserPreferenceGroup and UserPreferenceKey values widen
    ''' to Integer implicitly, so a member's number, not its name, is what crosses this interface.
    ''' </summary>
    Public Interface IUserPreferenceDAL
        Sub UpdateUserPreference(ByVal userPreference As UserPreference)
        Sub DeleteUserPreference(id As Long)
        Function AddUserPreference(ByVal userPreference As UserPreference) As UserPreference
        Function GetAllByUser(userID As Long) As List(Of UserPreference)
        Function GetAllByUserAndGroup(userID As Long, groupID As Integer) As List(Of UserPreference)
        Function GetByUserGroupAndKey(userID As Long, ByVal group As Integer, ByVal key As Integer) As UserPreference
    End Interface
    ''' <summary>
    ''' Values are explicit. Renumbering a member changes the integer passed to IUserPreferenceDAL
    ''' for it.
    ''' </summary>
    Public Enum UserPreferenceGroup
        WebParts = 1
        IMAP = 2
        Reports = 3
        Email = 4
        Google = 5
        ImportationGala = 6
        GeneratationInCouncil = 7
        Task = 8
        ImportationSharepoint = 9
        CalendrierSeances = 10
        GestionUsagers = 11
        VouteNumerique = 12
        Application = 13

    End Enum
    ''' <summary>
    ''' The numbers 36 and 43 are unused, so a new key cannot be placed by counting members. It must
    ''' be given an explicit value.
    ''' </summary>
    Public Enum UserPreferenceKey
        Layout = 1
        FavoriteFolders = 2
        FavoriteFoldersLastConventionUsed = 3
        SearchCriteriaLastFilterUsed = 4
        SearchCriteriaLastAdminUnitUsed = 5
        HomepageURL = 6
        FavoriteObjectsLastConventionUsed = 7
        FavoriteObjects = 8
        IMAPLastFolderUsed = 9
        Reports_PhysicalsFilesLabels_SortColumn = 10
        Reports_PhysicalsFilesLabels_LastFormatEtiquette = 11
        Reports_PhysicalsFilesLabels_LastMargeHaut = 12
        Reports_PhysicalsFilesLabels_LastMargeGauche = 13
        Reports_PhysicalsFilesLabels_LastCheckSeqNum = 14
        Reports_PhysicalsFilesLabels_LastCheckLocalisation = 15
        Reports_PhysicalsFilesLabels_LastCheckUADescription = 16
        SendEmail_CCC = 17
        EmailFont = 18
        EmailFontSize = 19
        Google_LastClassificationFolder = 20
        Google_LastProductUsed = 21
        Google_LastFolderUsed = 22
        ImportationGala_Recueil = 23
        ImportationGala_RecueilNum = 24
        ImportationGala_RefJuridiques = 25
        ImportationGala_DocAnnexes = 26
        ImportationGala_RemarquesGenerales = 27
        ImportationGala_SysInformatiques = 28
        ImportationGala_RemarquesDelais = 29
        ImportationGala_Numerotation = 30
        ImportationGala_RemActif = 31
        ImportationGala_RemSemiActif = 32
        ImportationGala_RemInactif = 33
        Council_GenerateSchedule_InContinuousTable = 34
        Council_GenerateCustomReport_LastFileName = 35
        Council_GenerateDiary_IncludeScheduleIntoBeginningDocument = 37
        Council_GenerateDiary_IncludeResolutionProject = 38
        Council_GenerateDiary_GenerateResolutions = 39
        Council_GenerateDiary_GenerateAttachments = 40
        Council_GenerateDiary_GeneratePageNumber = 41
        Council_GenerateDiary_LastFileName = 42
        Council_GenerateResolutionReport_IncludeScheduleIntoBeginningDocument = 44
        Council_GenerateResolutionReport_GenerateAttachments = 45
        Council_GenerateResolutionReport_GeneratePageNumber = 46
        Council_GenerateResolutionReport_LastFileName = 47
        Reports_ContainersTransferDocumentSlip_Version = 48
        Reports_BordereauTransfertCDSA_AdresseUA = 49
        Reports_BordereauTransfertCDSA_Responsable = 50
        Reports_BordereauTransfertCDSA_Fonction = 51
        Reports_BordereauTransfertCDSA_Telephone = 52
        Council_GenerateResolution_IDTemplate1 = 53
        Council_GenerateResolution_IDTemplate2 = 54
        Task_LastSearchTask = 55
        Task_LastSearchTaskEdit = 56
        ImportationSharepoint_ConvertPDFa = 57
        ImportationSharepoint_DeleteFiles = 58
        ImportationSharepoint_DeleteFolders = 59
        ApprovalsLastConventionUsed = 60
        CouncilCalendarURL = 61
        DisplayFullTitle = 62
        HideUnapproved = 63
        Voute_DowngradeTableHeaders = 64

    End Enum
    ''' <summary>
    ''' GetUserToken and DeleteUserToken are keyed by IdUsager, not by a token id. Save and Update
    ''' both return a UserToken.
    ''' </summary>
    Public Interface IUserTokenDAL

        ''' <summary> Fetch permet de faire le select d'un UserToken par l'id de Usager</summary>
        ''' <param name="IdUsager">L'id de l'Usager (de type Long)</param>
        Function GetUserToken(ByVal IdUsager As Long) As UserToken

        ''' <summary>Insert un objet UserToken via la connection dans la base par une SP</summary>
        ''' <param name="newObject">Le nouveau token à insérer</param>
        Function SaveUserToken(ByVal newObject As UserToken) As UserToken

        ''' <summary>Met à jour un objet UserToken via la connection dans la base par une SP</summary>
        ''' <param name="newObject">Le token à mettre à jour</param>
        Function UpdateUserToken(ByVal newObject As UserToken) As UserToken

        ''' <summary>Supprimer un objet UserToken dans la base via une SP</summary>
        ''' <param name="IdUsager">L'id de l'Usager (de type Long)</param>
        Sub DeleteUserToken(ByVal IdUsager As Long)


    End Interface


End Namespace
