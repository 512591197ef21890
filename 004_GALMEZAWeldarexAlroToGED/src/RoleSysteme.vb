' Defines the fixed catalog of system roles as a two-level tree: thirteen top-level entries whose
' ParentId is 0, and child entries whose ParentId is one of the PARENT_ID_* values.
' GetAllSystemRoles builds a new RoleSystemeList from the code constants. It takes each
' Description from the RoleSysteme resource file and then sorts the list by Description. The
' Shared GetAll...Roles helpers take any RoleSystemeList and return the codes of entries whose
' ParentId or Code matches one group or constant. Their results therefore depend on
' GetAllSystemRoles assigning ids and parent ids that stay in step with the constants. Two further
' methods get role data through a DALFactory by asking it for its "RoleProvider" data-access
' object.
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class RoleSysteme

    ''' <summary>
    ''' Codes of the thirteen top-level entries. They are stored in Code like any child code, but
    ''' GetAllSystemRoles takes their descriptions from separate "ParentRole_..." resource keys
    ''' rather than from these strings.
    ''' </summary>
    Private Const PARENT_GESTION As String = "Parent_Gestion"
    Private Const PARENT_RAPPORT As String = "Parent_Rapport"
    Private Const PARENT_CONTENANT As String = "Parent_Contenant"
    Private Const PARENT_CONFIGURATION As String = "Parent_Configuration"
    Private Const PARENT_OBJET As String = "Parent_Objet"
    Private Const PARENT_TACHE As String = "Parent_Tache"
    Private Const PARENT_PARAMETRE As String = "Parent_Parametre"
    Private Const PARENT_ADMINISTRATION As String = "Parent_Administration"
    Private Const PARENT_ACCUEIL As String = "Parent_Accueil"
    Private Const PARENT_DIFFUSION As String = "Parent_Diffusion"
    Private Const PARENT_CSP As String = "Parent_CSP"
    Private Const PARENT_SHAREPOINT As String = "Parent_Sharepoint"
    Private Const PARENT_SYGEDIS As String = "Parent_SyGEDIS"

    ''' <summary>
    ''' Ids of the top-level entries, spaced by 100 so that a child's id is its parent's id plus a
    ''' small offset. For example, child 1005 sits under CSP 1000. Gestion is the exception: its
    ''' entry is created with the literal 1, which equals this constant, and its children use ids 2
    ''' to 11, all below the report block at 100.
    ''' </summary>
    Private Const PARENT_ID_GESTION As Integer = 1
    Private Const PARENT_ID_RAPPORT As Integer = 100
    Private Const PARENT_ID_CONTENANT As Integer = 200
    Private Const PARENT_ID_CONFIGURATION As Integer = 300
    Private Const PARENT_ID_OBJET As Integer = 400
    Private Const PARENT_ID_TACHE As Integer = 500
    Private Const PARENT_ID_PARAMETRE As Integer = 600
    Private Const PARENT_ID_ADMINISTRATION As Integer = 700
    Private Const PARENT_ID_ACCUEIL As Integer = 800
    Private Const PARENT_ID_DIFFUSION As Integer = 900
    ''' <summary>
    ''' Lower bound of the range test in GetAllCSPExclusive: an entry counts as CSP when its
    ''' ParentId is at least this value.
    ''' </summary>
    Private Const PARENT_ID_CSP As Integer = 1000
    ''' <summary>
    ''' Exclusive upper bound of the CSP range test in GetAllCSPExclusive. No other parent id lies
    ''' between this and PARENT_ID_CSP, so that range test amounts to ParentId = 1000.
    ''' </summary>
    Private Const PARENT_ID_SHAREPOINT As Integer = 1100
    Private Const PARENT_ID_SYGEDIS As Integer = 1200

    'Role de gestion

    Public Const Gestion_CodeClassification As String = "SY00001"
    ''' <summary>
    ''' Each code constant below serves twice in GetAllSystemRoles: as the entry's Code and as the
    ''' resource key passed to GetString for its Description. Changing a value therefore means
    ''' changing the matching resource name as well, or the description comes back as Nothing.
    ''' </summary>
    Public Const Gestion_EditionDelaisConservation As String = "SY00002"
    Public Const Gestion_GestionReglesConservation As String = "SY00003"
    Public Const Gestion_GroupeSubdivisions As String = "SY00004"
    Public Const Gestion_Subdivisions As String = "SY00005"
    ''' <summary>
    ''' Despite the Gestion prefix, GetAllSystemRoles adds this code as entry 314 with ParentId
    ''' PARENT_ID_CONFIGURATION, not under the Gestion parent.
    ''' </summary>
    Public Const Gestion_Depots As String = "SY00006"
    Public Const Gestion_GroupeMetadonnees As String = "SY00007"
    Public Const Gestion_ModeleMetadonnees As String = "SY00008"
    Public Const Gestion_Declassement As String = "SY00010"
    ''' <summary>
    ''' Also filed under PARENT_ID_CONFIGURATION, as entry 315, even though it carries the Gestion
    ''' prefix.
    ''' </summary>
    Public Const Gestion_Emplacements As String = "SY00012"
    ''' <summary>
    ''' Holds the same string as Administration_GestionUsagers. GetAllSystemRoles uses it only as
    ''' the resource key for entry 701, whose Code comes from the other constant, so both names
    ''' resolve to one code and one description. A code filter on either name matches the same
    ''' entry.
    ''' </summary>
    Public Const Gestion_Usagers As String = "SY00028"
    ''' <summary>
    ''' The one code GetAllLienGALARoles searches for. In the built catalog it is entry 10 under the
    ''' Gestion parent (ParentId 1).
    ''' </summary>
    Public Const Gestion_ImportationGALA As String = "SY00145"
    Public Const Gestion_RecueilConservation As String = "SY00172"

    '===================================
    '=== Groupe Configuration
    '===================================
    Public Const Configuration_UnitesAdministratives As String = "SY00013"
    ''' <summary>
    ''' Within each group the code strings are not in numeric order. Declaration order has no effect
    ''' on anything: the catalog's order comes from the sort by Description at the end of
    ''' GetAllSystemRoles, and the filters compare only the string values.
    ''' </summary>
    Public Const Configuration_GroupesUnitesAdministratives As String = "SY00014"
    Public Const Configuration_Supports As String = "SY00015"
    Public Const Configuration_Confidentiality As String = "SY00050"
    Public Const Configuration_CopyPlanClass As String = "SY00037"
    Public Const Configuration_CopyPlanClassToRepository As String = "SY00083"
    Public Const Configuration_MAJLotRegle As String = "SY00065"
    Public Const Configuration_MAJLotUniteAdm As String = "SY00078"
    Public Const Configuration_MAJLotLocDeBase As String = "SY00079"
    Public Const Configuration_MAJLotMetadonnee As String = "SY00090"
    Public Const Configuration_AutomatisationReferences As String = "SY00091"
    Public Const Configuration_MAJLotSuppMetadonnee As String = "SY00096"
    Public Const Configuration_AutomatisationMiniatures As String = "SY00100"
    Public Const Configuration_MAJLotDeleteObjects As String = "SY00110"
    Public Const Configuration_MAJLotConfidentialityLevels As String = "SY00111"
    Public Const Configuration_MAJDossiersPhysNouvAnnee As String = "SY00118"
    Public Const Configuration_MAJLotConvertToPdf As String = "SY00123"
    Public Const Configuration_MAJLotTransferInterConv As String = "SY00126"
    Public Const Configuration_GestionModelDocument As String = "SY00144"
    Public Const Configuration_CreationAutomatiqueEnquetes As String = "SY00151"
    ''' <summary>
    ''' The one code GetAllCreationObjetParExcelRoles searches for; in the built catalog it is entry
    ''' 324 under the configuration parent.
    ''' </summary>
    Public Const Configuration_MAJLotObjectsCreationFromExcel As String = "SY00152"
    ''' <summary>
    ''' The one code GetAllTaxonomieRoles searches for; in the built catalog it is entry 325, the
    ''' last configuration child.
    ''' </summary>
    Public Const Configuration_Taxonomie As String = "SY00170"

    '===================================
    '=== Groupe Parametres
    '===================================
    Public Const Parametres_Conventions As String = "SY00019"
    ''' <summary>
    ''' All eight Parametres_ codes become children 601 to 608 of PARENT_ID_PARAMETRE; no filter in
    ''' this class selects that group.
    ''' </summary>
    Public Const Parametres_Generaux As String = "SY00020"
    Public Const Parametres_Classification As String = "SY00021"
    Public Const Parametres_Subdivisions As String = "SY00022"
    Public Const Parametres_Calendrier As String = "SY00023"
    Public Const Parametres_EXIFMetadata As String = "SY00108"
    Public Const Parametres_OFFICEMetadata As String = "SY00125"
    Public Const Parametres_PDFMetadata As String = "SY00155"

    '===================================
    '=== Groupe Contenants
    '===================================
    Public Const Contenants_Parametres As String = "SY00024"
    ''' <summary>
    ''' All nineteen Contenants_ codes become children 201 to 219 of PARENT_ID_CONTENANT. That
    ''' ParentId is what GetAllContenantsRoles tests, so none of them is matched by code.
    ''' </summary>
    Public Const Contenants_Gestion As String = "SY00027"
    Public Const Contenants_ReportContenant As String = "SY00043"
    Public Const Contenants_ReportSerieContenant As String = "SY00044"
    Public Const Contenants_LabelContenant As String = "SY00046"
    Public Const Contenants_LabelContenuSommaire As String = "SY00047"
    Public Const Contenants_ReportBordereauTransfert As String = "SY00051"
    Public Const Contenants_ReportContratsAEcheance As String = "SY00052"
    Public Const Contenants_ReportContratsAMicrofilmer As String = "SY00053"
    Public Const Contenants_ReportDescriptionDocumentsFonds As String = "SY00055"
    Public Const Contenants_ReportArchivesImprimees As String = "SY00056"
    Public Const Contenants_SeriesContenants As String = "SY00016"
    Public Const Contenants_SeriesDossiers As String = "SY00017"
    Public Const Contenants_TypesContenants As String = "SY00018"
    Public Const Contenants_LocalisationsEtendues As String = "SY00025"
    ''' <summary>
    ''' A separate code from Gestion_Declassement and Gestion_Declassement_Manuel. The three land
    ''' under three different parents (contenant, Gestion and objet), so each is granted on its own.
    ''' </summary>
    Public Const Contenants_Declassement As String = "SY00011"
    Public Const Contenants_CreationRetentionAddressesFromExcel As String = "SY00124"
    Public Const Contenants_MAJCalculDateContenant As String = "SY00109"
    Public Const Contenants_ConsultationSeulement As String = "SY00150"

    '===================================
    '=== Groupe Administration
    '===================================
    Public Const Administration_GestionUsagers As String = "SY00028"
    ''' <summary>
    ''' Administration_ codes become children 701 to 724 of PARENT_ID_ADMINISTRATION, with 705
    ''' unused. Several are also picked out one by one by the code-based filters further down.
    ''' </summary>
    Public Const Administration_GestionProfilSecurite As String = "SY00029"
    Public Const Administration_GestionGroupeUsager As String = "SY00036"
    Public Const Administration_Maintenance As String = "SY00063"
    Public Const Administration_ConsultationObjetSupprime As String = "SY00048"
    Public Const Administration_GestionHistoriqueEvenements As String = "SY00086"
    ''' <summary>
    ''' Matched with Administration_GestionGroupsActiveDirectory by
    ''' GetAllSecurityWithActiveDirectoryRoles; in the built catalog they are entries 708 and 709.
    ''' </summary>
    Public Const Administration_GestionUsersActiveDirectory As String = "SY00049"
    Public Const Administration_GestionGroupsActiveDirectory As String = "SY00042"
    Public Const Administration_SuppressionConvention As String = "SY00066"
    Public Const Administration_EditionMotPasse As String = "SY00069"
    Public Const Administration_UserLogTime As String = "SY00072"
    Public Const Administration_GestionLicences As String = "SY00097"
    Public Const Administration_ConsultationObjetVerrouille As String = "SY00098"
    ''' <summary>
    ''' Paired with Administration_Google in GetAllLienGoogleEtImapRoles, which returns both codes
    ''' (entries 715 and 716) when given the full catalog.
    ''' </summary>
    Public Const Administration_Inbox As String = "SY00133"
    Public Const Administration_Google As String = "SY00142"
    Public Const Administration_DownloadOfficeAddin As String = "SY00143"
    Public Const Administration_GestionDatesExtractionEVDAVEL As String = "SY00149"
    ''' <summary>
    ''' Combined with the six SyGEDIS children in GetAllAlroToInterfaceSimplifieeRoles, even though
    ''' this entry itself (719) lies under PARENT_ID_ADMINISTRATION.
    ''' </summary>
    Public Const Administration_GestionProfileRechercheSimplifiee As String = "SY00156"
    ''' <summary>
    ''' The one code GetAllRechercheThesaurusRoles searches for; entry 720 in the built catalog.
    ''' </summary>
    Public Const Administration_GestionThesaurus As String = "SY00157"
    Public Const Administration_ConsultationFichierVerouille As String = "SY00158"
    Public Const Administration_EditionDelegues As String = "SY00164"
    Public Const Administration_Office365 As String = "SY00169"
    Public Const Administration_LiensGED As String = "SY00177"

    '===================================
    '=== Groupe Rapport 
    '===================================
    Public Const Reports_Rulers As String = "SY00032"
    ''' <summary>
    ''' Not every Reports_ code sits under the report parent. AvisRelance, Mandataires,
    ''' FicheTransmission, SommaireCorrespondance, TasksWithNoChild and LateTasks are added under
    ''' PARENT_ID_TACHE as entries 505 to 510, so they belong to the task group.
    ''' </summary>
    Public Const Reports_PrintedFormRulers As String = "SY00040"
    Public Const Reports_PlanClassification As String = "SY00031"
    Public Const Reports_PlanRulers As String = "SY00033"
    Public Const Reports_ListeDossiers As String = "SY00030"
    Public Const Reports_LabelDossiers As String = "SY00041"
    Public Const Reports_RapportsCirculation As String = "SY00045"
    Public Const Reports_DossiersIconographiques As String = "SY00054"
    Public Const Reports_ReferencesBibliographiques As String = "SY00057"
    Public Const Reports_DossierProcesVerbaux As String = "SY00058"
    Public Const Reports_DossiersCatalographiques As String = "SY00059"
    Public Const Reports_Fichiers As String = "SY00060"
    Public Const Reports_BordereauTransmission As String = "SY00061"
    Public Const Reports_ResumeDocument As String = "SY00062"
    Public Const Reports_LabelDossiersVirtuels As String = "SY00064"
    Public Const Reports_StatsRepondant As String = "SY00067"
    Public Const Reports_StatsEmprunt As String = "SY00068"
    ''' <summary>
    ''' Filed as entry 505 under PARENT_ID_TACHE, so GetAllTachesRoles returns it despite the
    ''' Reports_ prefix.
    ''' </summary>
    Public Const Reports_AvisRelance As String = "SY00074"
    Public Const Reports_Mandataires As String = "SY00081"
    Public Const Reports_StatsElimination As String = "SY00076"
    Public Const Reports_BordereauEmprunt As String = "SY00077"
    Public Const Reports_LabelBinders As String = "SY00026"
    Public Const Reports_FicheTransmission As String = "SY00082"
    Public Const Reports_SommaireCorrespondance As String = "SY00084"
    Public Const Reports_TasksWithNoChild As String = "SY00089"
    Public Const Reports_BordereauTransfertCDSA As String = "SY00092"
    Public Const Reports_DossierPhysiqueToExcel As String = "SY00129"
    Public Const Reports_LateTasks As String = "SY00130"
    Public Const Reports_StatsSpaceUnits As String = "SY00131"
    Public Const Reports_ObjetsToExcel As String = "SY00132"

    '===================================
    '=== Groupe Taches
    '===================================
    Public Const Task_Gestion As String = "SY00034"
    ''' <summary>
    ''' Together with Task_Gestion these become task children 501, 503, 504 and 511.
    ''' Task_Gestion_AddTask takes 502, and the six report codes fill 505 to 510, so the task group
    ''' has eleven children in all.
    ''' </summary>
    Public Const Task_TaskType As String = "SY00071"
    Public Const Task_TaskModel As String = "SY00075"
    Public Const Task_Parametres As String = "SY00080"

    '===================================
    '=== Groupe Diffusion
    '===================================
    Public Const Diffusion_Gestion As String = "SY00107"
    ''' <summary>
    ''' The two Diffusion_ codes become children 901 and 902, which make up the whole result of
    ''' GetAllDiffusionRoles on the full catalog.
    ''' </summary>
    Public Const Diffusion_Destinations As String = "SY00106"

    '===================================
    '=== Groupe CSP
    '===================================
    Public Const CSP_Parametres As String = "SY00112"
    ''' <summary>
    ''' Every CSP_ code becomes a child of PARENT_ID_CSP with ids 1001 to 1021. From the full
    ''' catalog, GetAllCSPExclusive therefore returns all twenty-one of them and no code from any
    ''' other group.
    ''' </summary>
    Public Const CSP_ScheduleManagement As String = "SY00114"
    Public Const CSP_DynamicForms As String = "SY00113"
    Public Const CSP_GestionConseillers As String = "SY00116"
    Public Const CSP_ManageCouncilSession As String = "SY00117"
    Public Const CSP_ViewCouncilSessionsAndResolutions As String = "SY00120"
    Public Const CSP_TrustModel As String = "SY00121"
    Public Const CSP_GenerateCustomReport As String = "SY00122"
    Public Const CSP_ResultVoteDescription As String = "SY00127"
    Public Const CSP_CouncilSessionVote As String = "SY00128"
    Public Const CSP_KeyPhrase As String = "SY00134"
    Public Const CSP_ModifyFormInFormsFolder As String = "SY00135"
    ''' <summary>
    ''' The one code GetAllVuePersoGCRoles searches for. It is entry 1012 under CSP, so it also
    ''' appears in the GetAllCSPExclusive result.
    ''' </summary>
    Public Const CSP_ViewCouncilSessionsAndResolutionsCustom As String = "SY00141"
    Public Const CSP_BoutonSupprimerODJSeance As String = "SY00146"
    Public Const CSP_BoutonRegenererODJDansODJSeance As String = "SY00147"
    Public Const CSP_ModelTemplate As String = "SY00148"
    Public Const CSP_GestionChampFusionLstValeurs As String = "SY00154"
    Public Const CSP_BoutonReactiverSeance As String = "SY00163"
    Public Const CSP_CustomTrustModel As String = "SY00165"
    Public Const CSP_MergerForm As String = "SY00166"
    Public Const CSP_MergeFormApproval As String = "SY00167"

    '===================================
    '=== Groupe Sharepoint
    '===================================
    Public Const Sharepoint_Importation As String = "SY00159"
    ''' <summary>
    ''' Both Sharepoint_ codes become children 1101 and 1102, the full result of
    ''' GetAllLienSharepointRoles on the built catalog.
    ''' </summary>
    Public Const Sharepoint_Sources As String = "SY00160"

    '===================================
    '=== Groupe SyGEDIS (Interface Simplifiée)
    '===================================
    Public Const SyGEDIS_Classement As String = "SY00161"
    ''' <summary>
    ''' The SyGEDIS_ codes become children 1201 to 1206 of PARENT_ID_SYGEDIS, selected by ParentId
    ''' in GetAllAlroToInterfaceSimplifieeRoles. The SyGEDIS parent entry itself has ParentId 0 and
    ''' is not returned.
    ''' </summary>
    Public Const SyGEDIS_Recherche As String = "SY00162"
    Public Const SyGEDIS_EspacePersonnel As String = "SY00173"
    Public Const SyGEDIS_MesApprobations As String = "SY00174"
    Public Const SyGEDIS_MesTaches As String = "SY00175"
    Public Const SyGEDIS_FormulairesEnCours As String = "SY00176"

    '===================================
    '=== Groupe objet
    '===================================
    Public Const Gestion_Declassement_Manuel As String = "SY00070"

    '===================================
    '=== Groupe Tache
    '===================================
    Public Const Task_Gestion_AddTask As String = "SY00085"

    ''' <summary>
    ''' These codes sit in a block with no group header. The AllowAdd_ codes, Send_Email and
    ''' Ajout_Dossier365 go under PARENT_ID_ACCUEIL, and the rest of the block, together with
    ''' Gestion_Declassement_Manuel above, go under PARENT_ID_OBJET.
    ''' </summary>
    Public Const Bouton_Copier As String = "SY00087"
    Public Const Bouton_Couper As String = "SY00088"
    Public Const Gestion_Versions As String = "SY00093"
    Public Const ByPassSecurity As String = "SY00094"
    Public Const Delete_Metadata As String = "SY00095"
    Public Const Propagation_Metadata As String = "SY00099"
    Public Const AllowAdd_Files As String = "SY00101"
    Public Const AllowAdd_ClassificationFoler As String = "SY00102"
    Public Const AllowAdd_IMDFolder As String = "SY00103"
    Public Const AllowAdd_URL As String = "SY00104"
    Public Const AllowAdd_PhysicalFile As String = "SY00105"
    Public Const AllowAdd_Email As String = "SY00115"
    Public Const CustomMarker As String = "SY00119"
    Public Const ButtonCreateReferenceWithModel As String = "SY00136"
    Public Const ButtonOpenEditingWhenEditingReferences As String = "SY00137"
    Public Const ButtonDeleteInDowngrade As String = "SY00138"
    Public Const ButtonDestroyedStateInDowngrade As String = "SY00139"
    Public Const Send_Email As String = "SY00140"
    Public Const Button_Supprimer As String = "SY00153"
    Public Const Ajout_Doublons As String = "SY00168"
    Public Const Ajout_Dossier365 As String = "SY00171"

    ''' <summary>
    ''' Catalog id. In the list GetAllSystemRoles builds, no two entries share an id, because each
    ''' group keeps to its own block: 2 to 11 for Gestion, then parent id plus 1 upward for the
    ''' others.
    ''' </summary>
    Private m_Id As Integer
    ''' <summary>
    ''' Role code. The code-based filters compare this value with a constant, so two constant names
    ''' holding the same string (as with SY00028) match the same entry.
    ''' </summary>
    Private m_code As String
    Private m_description As String
    ''' <summary>
    ''' 0 marks a top-level entry. Otherwise the field holds one of the PARENT_ID_* values, or the
    ''' literal 1 for Gestion children, and the ParentId-based filters test it by equality.
    ''' </summary>
    Private m_ParentId As Integer

    ''' <summary>
    ''' Used by GetAllSystemRoles for every catalog entry. It stores the four values as given and
    ''' does not check that parentId names an existing parent or that id is unused.
    ''' </summary>
    Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal parentId As Integer)
        m_Id = id
        m_code = code
        m_description = description
        m_ParentId = parentId
    End Sub

    ''' <summary>
    ''' Leaves Id and ParentId at 0 and Code and Description at Nothing. Until ParentId is set, such
    ''' an instance therefore looks like a top-level entry to the ParentId-based filters.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Read by every code-based filter and returned in their result lists; a Nothing code never
    ''' equals any of the constants.
    ''' </summary>
    Public Property Code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            m_code = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return m_Id
        End Get
        Set(ByVal Value As Integer)
            m_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by GetAllCSPExclusive and the group filters. Changing it on an entry after
    ''' GetAllSystemRoles has built the list moves that entry to another group for any later filter
    ''' call on the same list.
    ''' </summary>
    Public Property ParentId() As Integer
        Get
            Return m_ParentId
        End Get
        Set(ByVal Value As Integer)
            m_ParentId = Value
        End Set
    End Property

    ''' <summary>
    ''' Instance method that reads no instance state. It calls OpenSession on the factory, hands
    ''' that session and the name "RoleProvider" to GetDAL, and returns whatever GetRoleByModule
    ''' yields for applModule. The local catalog built by GetAllSystemRoles is not consulted.
    ''' </summary>
    Public Function GetRolesByModule(ByVal applModule As ApplModule, ByVal dalFactory As DALFactory) As SortableBindingList(Of RoleData)
        Dim roleProviderDAL As IRoleProviderDAL = dalFactory.GetDAL(dalFactory.OpenSession(), "RoleProvider")
        Return roleProviderDAL.GetRoleByModule(applModule)
    End Function

    ''' <summary>
    ''' Follows the same route as GetRolesByModule but is Shared. Its list of strings comes from the
    ''' data-access layer, whereas GetAllCSPExclusive derives CSP codes from the local catalog.
    ''' </summary>
    Public Shared Function GetRolesCSP(ByVal dalFactory As DALFactory) As List(Of String)
        Dim roleProviderDAL As IRoleProviderDAL = dalFactory.GetDAL(dalFactory.OpenSession, "RoleProvider")
        Return roleProviderDAL.GetRolesCSP
    End Function

    ''' <summary>
    ''' Retourne la liste de tous les rôles system
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllSystemRoles() As RoleSystemeList
        ' A new list is built on every call, so callers may change or re-sort the result without
        ' affecting later calls or other callers.
        Dim lstRoleSystem As New RoleSystemeList
        ' GetString resolves keys for the current UI culture and returns Nothing when a key has no
        ' entry. A code without a resource therefore gets a Nothing description rather than
        ' raising an error, and the final sort order follows the UI language.
        Dim ResourceManager As System.Resources.ResourceManager = My.Resources.RoleSysteme.ResourceManager

        'Ajout du role parent Gestion
        lstRoleSystem.Add(New RoleSysteme(1, PARENT_GESTION, ResourceManager.GetString("ParentRole_Gestion"), 0))

        'Ajout role parent report
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_RAPPORT, PARENT_RAPPORT, ResourceManager.GetString("ParentRole_Report"), 0))

        'Ajout du role parent contenant
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_CONTENANT, PARENT_CONTENANT, ResourceManager.GetString("ParentRole_Container"), 0))

        'Ajout du role parent configuration
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_CONFIGURATION, PARENT_CONFIGURATION, ResourceManager.GetString("ParentRole_Configuration"), 0))

        'Ajout du role parent objet
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_OBJET, PARENT_OBJET, ResourceManager.GetString("ParentRole_Object"), 0))

        'Ajout du role parent tache
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_TACHE, PARENT_TACHE, ResourceManager.GetString("ParentRole_Task"), 0))

        'Ajout du role parent parametre
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_PARAMETRE, PARENT_PARAMETRE, ResourceManager.GetString("ParentRole_Parameters"), 0))

        'Ajout du role parent administration
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_ADMINISTRATION, PARENT_ADMINISTRATION, ResourceManager.GetString("ParentRole_Administration"), 0))

        'Ajout du role parent accueil
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_ACCUEIL, PARENT_ACCUEIL, ResourceManager.GetString("ParentRole_Accueil"), 0))

        'Ajout du role parent diffusion
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_DIFFUSION, PARENT_DIFFUSION, ResourceManager.GetString("ParentRole_Diffusion"), 0))

        'Ajout du role parent CSP
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_CSP, PARENT_CSP, ResourceManager.GetString("ParentRole_CSP"), 0))

        'Ajout du role parent Sharepoint
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_SHAREPOINT, PARENT_SHAREPOINT, ResourceManager.GetString("ParentRole_Sharepoint"), 0))

        'Ajout du role parent SyGEDIS (Interface Simplifiée)
        lstRoleSystem.Add(New RoleSysteme(PARENT_ID_SYGEDIS, PARENT_SYGEDIS, ResourceManager.GetString("ParentRole_SyGEDIS"), 0))

        'Ajout des rôles enfants de gestion
        lstRoleSystem.Add(New RoleSysteme(2, Gestion_CodeClassification, ResourceManager.GetString(Gestion_CodeClassification), 1))
        ' Gestion children pass the literal 1 as parent id, which equals PARENT_ID_GESTION. They
        ' use ids 2 to 11, below the report block at 100, so they cannot collide with another
        ' group.
        lstRoleSystem.Add(New RoleSysteme(3, Gestion_EditionDelaisConservation, ResourceManager.GetString(Gestion_EditionDelaisConservation), 1))
        lstRoleSystem.Add(New RoleSysteme(4, Gestion_GestionReglesConservation, ResourceManager.GetString(Gestion_GestionReglesConservation), 1))
        lstRoleSystem.Add(New RoleSysteme(5, Gestion_GroupeSubdivisions, ResourceManager.GetString(Gestion_GroupeSubdivisions), 1))
        lstRoleSystem.Add(New RoleSysteme(6, Gestion_Subdivisions, ResourceManager.GetString(Gestion_Subdivisions), 1))
        lstRoleSystem.Add(New RoleSysteme(7, Gestion_GroupeMetadonnees, ResourceManager.GetString(Gestion_GroupeMetadonnees), 1))
        lstRoleSystem.Add(New RoleSysteme(8, Gestion_ModeleMetadonnees, ResourceManager.GetString(Gestion_ModeleMetadonnees), 1))
        lstRoleSystem.Add(New RoleSysteme(9, Gestion_Declassement, ResourceManager.GetString(Gestion_Declassement), 1))
        lstRoleSystem.Add(New RoleSysteme(10, Gestion_ImportationGALA, ResourceManager.GetString(Gestion_ImportationGALA), 1))
        lstRoleSystem.Add(New RoleSysteme(11, Gestion_RecueilConservation, ResourceManager.GetString(Gestion_RecueilConservation), 1))

        'Ajout des rôles enfants de rapport
        lstRoleSystem.Add(New RoleSysteme(101, Reports_Rulers, ResourceManager.GetString(Reports_Rulers), PARENT_ID_RAPPORT))
        ' Report children run from 101 to 124 with PARENT_ID_RAPPORT. Within a group the order of
        ' the Add calls does not matter, because the list is re-sorted by Description before it is
        ' returned.
        lstRoleSystem.Add(New RoleSysteme(102, Reports_PrintedFormRulers, ResourceManager.GetString(Reports_PrintedFormRulers), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(103, Reports_PlanClassification, ResourceManager.GetString(Reports_PlanClassification), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(104, Reports_PlanRulers, ResourceManager.GetString(Reports_PlanRulers), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(105, Reports_ListeDossiers, ResourceManager.GetString(Reports_ListeDossiers), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(106, Reports_LabelDossiers, ResourceManager.GetString(Reports_LabelDossiers), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(107, Reports_LabelBinders, ResourceManager.GetString(Reports_LabelBinders), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(108, Reports_RapportsCirculation, ResourceManager.GetString(Reports_RapportsCirculation), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(109, Reports_DossiersIconographiques, ResourceManager.GetString(Reports_DossiersIconographiques), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(110, Reports_ReferencesBibliographiques, ResourceManager.GetString(Reports_ReferencesBibliographiques), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(111, Reports_DossierProcesVerbaux, ResourceManager.GetString(Reports_DossierProcesVerbaux), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(112, Reports_DossiersCatalographiques, ResourceManager.GetString(Reports_DossiersCatalographiques), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(113, Reports_Fichiers, ResourceManager.GetString(Reports_Fichiers), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(114, Reports_BordereauTransmission, ResourceManager.GetString(Reports_BordereauTransmission), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(115, Reports_ResumeDocument, ResourceManager.GetString(Reports_ResumeDocument), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(116, Reports_LabelDossiersVirtuels, ResourceManager.GetString(Reports_LabelDossiersVirtuels), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(117, Reports_StatsRepondant, ResourceManager.GetString(Reports_StatsRepondant), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(118, Reports_StatsEmprunt, ResourceManager.GetString(Reports_StatsEmprunt), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(119, Reports_StatsElimination, ResourceManager.GetString(Reports_StatsElimination), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(120, Reports_BordereauEmprunt, ResourceManager.GetString(Reports_BordereauEmprunt), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(121, Reports_BordereauTransfertCDSA, ResourceManager.GetString(Reports_BordereauTransfertCDSA), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(122, Reports_DossierPhysiqueToExcel, ResourceManager.GetString(Reports_DossierPhysiqueToExcel), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(123, Reports_StatsSpaceUnits, ResourceManager.GetString(Reports_StatsSpaceUnits), PARENT_ID_RAPPORT))
        lstRoleSystem.Add(New RoleSysteme(124, Reports_ObjetsToExcel, ResourceManager.GetString(Reports_ObjetsToExcel), PARENT_ID_RAPPORT))
        'Ajout des rôles enfants de contenant
        lstRoleSystem.Add(New RoleSysteme(201, Contenants_Parametres, ResourceManager.GetString(Contenants_Parametres), PARENT_ID_CONTENANT))
        ' Container children run from 201 to 219 under PARENT_ID_CONTENANT, which is the ParentId
        ' value GetAllContenantsRoles tests.
        lstRoleSystem.Add(New RoleSysteme(202, Contenants_Gestion, ResourceManager.GetString(Contenants_Gestion), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(203, Contenants_ReportContenant, ResourceManager.GetString(Contenants_ReportContenant), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(204, Contenants_ReportSerieContenant, ResourceManager.GetString(Contenants_ReportSerieContenant), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(205, Contenants_LabelContenant, ResourceManager.GetString(Contenants_LabelContenant), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(206, Contenants_LabelContenuSommaire, ResourceManager.GetString(Contenants_LabelContenuSommaire), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(207, Contenants_ReportBordereauTransfert, ResourceManager.GetString(Contenants_ReportBordereauTransfert), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(208, Contenants_ReportContratsAEcheance, ResourceManager.GetString(Contenants_ReportContratsAEcheance), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(209, Contenants_ReportContratsAMicrofilmer, ResourceManager.GetString(Contenants_ReportContratsAMicrofilmer), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(210, Contenants_ReportDescriptionDocumentsFonds, ResourceManager.GetString(Contenants_ReportDescriptionDocumentsFonds), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(211, Contenants_ReportArchivesImprimees, ResourceManager.GetString(Contenants_ReportArchivesImprimees), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(212, Contenants_SeriesContenants, ResourceManager.GetString(Contenants_SeriesContenants), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(213, Contenants_SeriesDossiers, ResourceManager.GetString(Contenants_SeriesDossiers), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(214, Contenants_TypesContenants, ResourceManager.GetString(Contenants_TypesContenants), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(215, Contenants_LocalisationsEtendues, ResourceManager.GetString(Contenants_LocalisationsEtendues), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(216, Contenants_Declassement, ResourceManager.GetString(Contenants_Declassement), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(217, Contenants_CreationRetentionAddressesFromExcel, ResourceManager.GetString(Contenants_CreationRetentionAddressesFromExcel), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(218, Contenants_MAJCalculDateContenant, ResourceManager.GetString(Contenants_MAJCalculDateContenant), PARENT_ID_CONTENANT))
        lstRoleSystem.Add(New RoleSysteme(219, Contenants_ConsultationSeulement, ResourceManager.GetString(Contenants_ConsultationSeulement), PARENT_ID_CONTENANT))

        ' Configuration children run from 301 to 325 with 305 left unused. Gestion_Depots and
        ' Gestion_Emplacements are added here as 314 and 315.
        lstRoleSystem.Add(New RoleSysteme(301, Configuration_UnitesAdministratives, ResourceManager.GetString(Configuration_UnitesAdministratives), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(302, Configuration_GroupesUnitesAdministratives, ResourceManager.GetString(Configuration_GroupesUnitesAdministratives), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(303, Configuration_Supports, ResourceManager.GetString(Configuration_Supports), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(304, Configuration_Confidentiality, ResourceManager.GetString(Configuration_Confidentiality), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(306, Configuration_CopyPlanClass, ResourceManager.GetString(Configuration_CopyPlanClass), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(307, Configuration_CopyPlanClassToRepository, ResourceManager.GetString(Configuration_CopyPlanClassToRepository), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(308, Configuration_MAJLotRegle, ResourceManager.GetString(Configuration_MAJLotRegle), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(309, Configuration_MAJLotUniteAdm, ResourceManager.GetString(Configuration_MAJLotUniteAdm), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(310, Configuration_MAJLotLocDeBase, ResourceManager.GetString(Configuration_MAJLotLocDeBase), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(311, Configuration_MAJLotMetadonnee, ResourceManager.GetString(Configuration_MAJLotMetadonnee), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(312, Configuration_MAJLotSuppMetadonnee, ResourceManager.GetString(Configuration_MAJLotSuppMetadonnee), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(313, Configuration_AutomatisationReferences, ResourceManager.GetString(Configuration_AutomatisationReferences), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(314, Gestion_Depots, ResourceManager.GetString(Gestion_Depots), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(315, Gestion_Emplacements, ResourceManager.GetString(Gestion_Emplacements), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(316, Configuration_AutomatisationMiniatures, ResourceManager.GetString(Configuration_AutomatisationMiniatures), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(317, Configuration_MAJLotDeleteObjects, ResourceManager.GetString(Configuration_MAJLotDeleteObjects), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(318, Configuration_MAJLotConfidentialityLevels, ResourceManager.GetString(Configuration_MAJLotConfidentialityLevels), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(319, Configuration_MAJDossiersPhysNouvAnnee, ResourceManager.GetString(Configuration_MAJDossiersPhysNouvAnnee), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(320, Configuration_MAJLotConvertToPdf, ResourceManager.GetString(Configuration_MAJLotConvertToPdf), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(321, Configuration_MAJLotTransferInterConv, ResourceManager.GetString(Configuration_MAJLotTransferInterConv), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(322, Configuration_GestionModelDocument, ResourceManager.GetString(Configuration_GestionModelDocument), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(323, Configuration_CreationAutomatiqueEnquetes, ResourceManager.GetString(Configuration_CreationAutomatiqueEnquetes), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(324, Configuration_MAJLotObjectsCreationFromExcel, ResourceManager.GetString(Configuration_MAJLotObjectsCreationFromExcel), PARENT_ID_CONFIGURATION))
        lstRoleSystem.Add(New RoleSysteme(325, Configuration_Taxonomie, ResourceManager.GetString(Configuration_Taxonomie), PARENT_ID_CONFIGURATION))

        'Ajout des rôles enfants du module Diffusion
        lstRoleSystem.Add(New RoleSysteme(901, Diffusion_Gestion, ResourceManager.GetString(Diffusion_Gestion), PARENT_ID_DIFFUSION))
        ' The two Diffusion children, 901 and 902, are what GetAllDiffusionRoles collects by
        ' ParentId.
        lstRoleSystem.Add(New RoleSysteme(902, Diffusion_Destinations, ResourceManager.GetString(Diffusion_Destinations), PARENT_ID_DIFFUSION))

        'Ajout des rôles enfants du module Sharepoint
        lstRoleSystem.Add(New RoleSysteme(1101, Sharepoint_Importation, ResourceManager.GetString(Sharepoint_Importation), PARENT_ID_SHAREPOINT))
        ' The two Sharepoint children, 1101 and 1102, are what GetAllLienSharepointRoles collects
        ' by ParentId.
        lstRoleSystem.Add(New RoleSysteme(1102, Sharepoint_Sources, ResourceManager.GetString(Sharepoint_Sources), PARENT_ID_SHAREPOINT))

        'ajout des roles enfants du Module CSP
        lstRoleSystem.Add(New RoleSysteme(1001, CSP_ScheduleManagement, ResourceManager.GetString(CSP_ScheduleManagement), PARENT_ID_CSP))
        ' CSP children carry ids 1001 to 1021, all with ParentId 1000. That places every one of
        ' them inside the range that GetAllCSPExclusive accepts.
        lstRoleSystem.Add(New RoleSysteme(1002, CSP_DynamicForms, ResourceManager.GetString(CSP_DynamicForms), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1003, CSP_GestionConseillers, ResourceManager.GetString(CSP_GestionConseillers), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1004, CSP_ManageCouncilSession, ResourceManager.GetString(CSP_ManageCouncilSession), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1005, CSP_ViewCouncilSessionsAndResolutions, ResourceManager.GetString(CSP_ViewCouncilSessionsAndResolutions), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1006, CSP_TrustModel, ResourceManager.GetString(CSP_TrustModel), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1007, CSP_GenerateCustomReport, ResourceManager.GetString(CSP_GenerateCustomReport), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1008, CSP_ResultVoteDescription, ResourceManager.GetString(CSP_ResultVoteDescription), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1009, CSP_CouncilSessionVote, ResourceManager.GetString(CSP_CouncilSessionVote), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1010, CSP_KeyPhrase, ResourceManager.GetString(CSP_KeyPhrase), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1011, CSP_ModifyFormInFormsFolder, ResourceManager.GetString(CSP_ModifyFormInFormsFolder), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1012, CSP_ViewCouncilSessionsAndResolutionsCustom, ResourceManager.GetString(CSP_ViewCouncilSessionsAndResolutionsCustom), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1013, CSP_BoutonSupprimerODJSeance, ResourceManager.GetString(CSP_BoutonSupprimerODJSeance), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1014, CSP_BoutonRegenererODJDansODJSeance, ResourceManager.GetString(CSP_BoutonRegenererODJDansODJSeance), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1015, CSP_Parametres, ResourceManager.GetString(CSP_Parametres), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1016, CSP_ModelTemplate, ResourceManager.GetString(CSP_ModelTemplate), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1017, CSP_GestionChampFusionLstValeurs, ResourceManager.GetString(CSP_GestionChampFusionLstValeurs), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1018, CSP_BoutonReactiverSeance, ResourceManager.GetString(CSP_BoutonReactiverSeance), PARENT_ID_CSP))
        ' Id 1021 is added ahead of 1019 and 1020. Ids need not follow insertion order, since the
        ' returned order comes from the description sort and the filters look only at ParentId or
        ' Code.
        lstRoleSystem.Add(New RoleSysteme(1021, CSP_CustomTrustModel, ResourceManager.GetString(CSP_CustomTrustModel), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1019, CSP_MergerForm, ResourceManager.GetString(CSP_MergerForm), PARENT_ID_CSP))
        lstRoleSystem.Add(New RoleSysteme(1020, CSP_MergeFormApproval, ResourceManager.GetString(CSP_MergeFormApproval), PARENT_ID_CSP))

        'ajout des rôles enfants de objet
        lstRoleSystem.Add(New RoleSysteme(401, Bouton_Couper, ResourceManager.GetString(Bouton_Couper), PARENT_ID_OBJET))
        ' Object children 401 to 414 come from the unheaded constant block plus
        ' Gestion_Declassement_Manuel. No filter in this class selects PARENT_ID_OBJET.
        lstRoleSystem.Add(New RoleSysteme(402, Bouton_Copier, ResourceManager.GetString(Bouton_Copier), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(403, Gestion_Versions, ResourceManager.GetString(Gestion_Versions), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(404, ByPassSecurity, ResourceManager.GetString(ByPassSecurity), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(405, Delete_Metadata, ResourceManager.GetString(Delete_Metadata), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(406, Gestion_Declassement_Manuel, ResourceManager.GetString(Gestion_Declassement_Manuel), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(407, Propagation_Metadata, ResourceManager.GetString(Propagation_Metadata), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(408, CustomMarker, ResourceManager.GetString(CustomMarker), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(409, ButtonCreateReferenceWithModel, ResourceManager.GetString(ButtonCreateReferenceWithModel), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(410, ButtonOpenEditingWhenEditingReferences, ResourceManager.GetString(ButtonOpenEditingWhenEditingReferences), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(411, ButtonDeleteInDowngrade, ResourceManager.GetString(ButtonDeleteInDowngrade), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(412, ButtonDestroyedStateInDowngrade, ResourceManager.GetString(ButtonDestroyedStateInDowngrade), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(413, Button_Supprimer, ResourceManager.GetString(Button_Supprimer), PARENT_ID_OBJET))
        lstRoleSystem.Add(New RoleSysteme(414, Ajout_Doublons, ResourceManager.GetString(Ajout_Doublons), PARENT_ID_OBJET))

        'ajout des rôles enfants de tache
        lstRoleSystem.Add(New RoleSysteme(501, Task_Gestion, ResourceManager.GetString(Task_Gestion), PARENT_ID_TACHE))
        ' Task children 501 to 511. GetAllTachesRoles returns all eleven from the full catalog,
        ' including the six Reports_ codes added below.
        lstRoleSystem.Add(New RoleSysteme(502, Task_Gestion_AddTask, ResourceManager.GetString(Task_Gestion_AddTask), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(503, Task_TaskType, ResourceManager.GetString(Task_TaskType), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(504, Task_TaskModel, ResourceManager.GetString(Task_TaskModel), PARENT_ID_TACHE))
        ' From here, Reports_ codes are filed under PARENT_ID_TACHE. A test on PARENT_ID_RAPPORT
        ' does not return them, while GetAllTachesRoles does.
        lstRoleSystem.Add(New RoleSysteme(505, Reports_AvisRelance, ResourceManager.GetString(Reports_AvisRelance), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(506, Reports_Mandataires, ResourceManager.GetString(Reports_Mandataires), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(507, Reports_FicheTransmission, ResourceManager.GetString(Reports_FicheTransmission), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(508, Reports_TasksWithNoChild, ResourceManager.GetString(Reports_TasksWithNoChild), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(509, Reports_SommaireCorrespondance, ResourceManager.GetString(Reports_SommaireCorrespondance), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(510, Reports_LateTasks, ResourceManager.GetString(Reports_LateTasks), PARENT_ID_TACHE))
        lstRoleSystem.Add(New RoleSysteme(511, Task_Parametres, ResourceManager.GetString(Task_Parametres), PARENT_ID_TACHE))

        'ajout des rôles enfants de parametre
        lstRoleSystem.Add(New RoleSysteme(601, Parametres_Conventions, ResourceManager.GetString(Parametres_Conventions), PARENT_ID_PARAMETRE))
        ' Parameter children 601 to 608 under PARENT_ID_PARAMETRE.
        lstRoleSystem.Add(New RoleSysteme(602, Parametres_Generaux, ResourceManager.GetString(Parametres_Generaux), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(603, Parametres_Classification, ResourceManager.GetString(Parametres_Classification), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(604, Parametres_Subdivisions, ResourceManager.GetString(Parametres_Subdivisions), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(605, Parametres_Calendrier, ResourceManager.GetString(Parametres_Calendrier), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(606, Parametres_EXIFMetadata, ResourceManager.GetString(Parametres_EXIFMetadata), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(607, Parametres_OFFICEMetadata, ResourceManager.GetString(Parametres_OFFICEMetadata), PARENT_ID_PARAMETRE))
        lstRoleSystem.Add(New RoleSysteme(608, Parametres_PDFMetadata, ResourceManager.GetString(Parametres_PDFMetadata), PARENT_ID_PARAMETRE))

        'ajout des roles enfants de administration
        lstRoleSystem.Add(New RoleSysteme(701, Administration_GestionUsagers, ResourceManager.GetString(Gestion_Usagers), PARENT_ID_ADMINISTRATION))
        ' Administration children run from 701 to 724, with 705 unused. Entry 701, just above,
        ' takes its Code from Administration_GestionUsagers and its resource key from
        ' Gestion_Usagers; both hold the same string, so the description matches the code.
        lstRoleSystem.Add(New RoleSysteme(702, Administration_GestionProfilSecurite, ResourceManager.GetString(Administration_GestionProfilSecurite), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(703, Administration_GestionGroupeUsager, ResourceManager.GetString(Administration_GestionGroupeUsager), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(704, Administration_Maintenance, ResourceManager.GetString(Administration_Maintenance), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(706, Administration_ConsultationObjetSupprime, ResourceManager.GetString(Administration_ConsultationObjetSupprime), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(707, Administration_GestionHistoriqueEvenements, ResourceManager.GetString(Administration_GestionHistoriqueEvenements), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(708, Administration_GestionUsersActiveDirectory, ResourceManager.GetString(Administration_GestionUsersActiveDirectory), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(709, Administration_GestionGroupsActiveDirectory, ResourceManager.GetString(Administration_GestionGroupsActiveDirectory), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(710, Administration_SuppressionConvention, ResourceManager.GetString(Administration_SuppressionConvention), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(711, Administration_EditionMotPasse, ResourceManager.GetString(Administration_EditionMotPasse), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(712, Administration_UserLogTime, ResourceManager.GetString(Administration_UserLogTime), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(713, Administration_GestionLicences, ResourceManager.GetString(Administration_GestionLicences), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(714, Administration_ConsultationObjetVerrouille, ResourceManager.GetString(Administration_ConsultationObjetVerrouille), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(715, Administration_Inbox, ResourceManager.GetString(Administration_Inbox), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(716, Administration_Google, ResourceManager.GetString(Administration_Google), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(717, Administration_DownloadOfficeAddin, ResourceManager.GetString(Administration_DownloadOfficeAddin), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(718, Administration_GestionDatesExtractionEVDAVEL, ResourceManager.GetString(Administration_GestionDatesExtractionEVDAVEL), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(719, Administration_GestionProfileRechercheSimplifiee, ResourceManager.GetString(Administration_GestionProfileRechercheSimplifiee), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(720, Administration_GestionThesaurus, ResourceManager.GetString(Administration_GestionThesaurus), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(721, Administration_ConsultationFichierVerouille, ResourceManager.GetString(Administration_ConsultationFichierVerouille), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(722, Administration_EditionDelegues, ResourceManager.GetString(Administration_EditionDelegues), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(723, Administration_Office365, ResourceManager.GetString(Administration_Office365), PARENT_ID_ADMINISTRATION))
        lstRoleSystem.Add(New RoleSysteme(724, Administration_LiensGED, ResourceManager.GetString(Administration_LiensGED), PARENT_ID_ADMINISTRATION))

        'ajout des roles enfants les rôles de l'écran d'accueil
        lstRoleSystem.Add(New RoleSysteme(802, AllowAdd_Files, ResourceManager.GetString(AllowAdd_Files), PARENT_ID_ACCUEIL))
        ' Home-screen children start at 802, with no 801, and run to 809 under PARENT_ID_ACCUEIL.
        lstRoleSystem.Add(New RoleSysteme(803, AllowAdd_ClassificationFoler, ResourceManager.GetString(AllowAdd_ClassificationFoler), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(804, AllowAdd_IMDFolder, ResourceManager.GetString(AllowAdd_IMDFolder), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(805, AllowAdd_URL, ResourceManager.GetString(AllowAdd_URL), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(806, AllowAdd_PhysicalFile, ResourceManager.GetString(AllowAdd_PhysicalFile), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(807, AllowAdd_Email, ResourceManager.GetString(AllowAdd_Email), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(808, Send_Email, ResourceManager.GetString(Send_Email), PARENT_ID_ACCUEIL))
        lstRoleSystem.Add(New RoleSysteme(809, Ajout_Dossier365, ResourceManager.GetString(Ajout_Dossier365), PARENT_ID_ACCUEIL))

        'ajout des rôles enfants de syGEDIS (Interface simplifiée)
        lstRoleSystem.Add(New RoleSysteme(1201, SyGEDIS_Recherche, ResourceManager.GetString(SyGEDIS_Recherche), PARENT_ID_SYGEDIS))
        ' SyGEDIS children 1201 to 1206. Recherche is added before Classement although its code
        ' string is larger, which has no effect once the list is sorted.
        lstRoleSystem.Add(New RoleSysteme(1202, SyGEDIS_Classement, ResourceManager.GetString(SyGEDIS_Classement), PARENT_ID_SYGEDIS))
        lstRoleSystem.Add(New RoleSysteme(1203, SyGEDIS_EspacePersonnel, ResourceManager.GetString(SyGEDIS_EspacePersonnel), PARENT_ID_SYGEDIS))
        lstRoleSystem.Add(New RoleSysteme(1204, SyGEDIS_MesApprobations, ResourceManager.GetString(SyGEDIS_MesApprobations), PARENT_ID_SYGEDIS))
        lstRoleSystem.Add(New RoleSysteme(1205, SyGEDIS_MesTaches, ResourceManager.GetString(SyGEDIS_MesTaches), PARENT_ID_SYGEDIS))
        lstRoleSystem.Add(New RoleSysteme(1206, SyGEDIS_FormulairesEnCours, ResourceManager.GetString(SyGEDIS_FormulairesEnCours), PARENT_ID_SYGEDIS))

        ' The list is ordered by localized Description, not by Id or Code, so the position of a
        ' role can differ between UI cultures. The property is named by string here, and that
        ' string must stay in step with the Description property.
        lstRoleSystem.SortList("Description", ListSortDirection.Ascending)

        ' The result holds 13 parents plus every child added above. Counting the child blocks
        ' gives 10 + 24 + 19 + 24 + 2 + 2 + 21 + 14 + 11 + 8 + 23 + 8 + 6 = 172 children, so 185
        ' entries in all.
        Return lstRoleSystem
    End Function

    ''' <summary>
    ''' Retourne uniquement la liste de tous les rôles CSP Exclusive System
    ''' ATTENTION : Ce role est crucial pour l'affichage du module CSP, si on ne donne pas ce role à un utilisateur il ne peut avoir accès au module CSP. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllCSPExclusive() As List(Of String)
        ' Codes are collected in the order of the sorted catalog, that is, by localized
        ' description, not by id.
        Dim lstCSPExclusif As New List(Of String)
        ' Unlike the helpers below, this method takes no list and always works on the complete
        ' catalog, rebuilding it and fetching every resource string on each call.
        Dim lstRoleCSP As RoleSystemeList = GetAllSystemRoles()
        For Each objRole As RoleSysteme In lstRoleCSP
            ' Only entries whose ParentId falls in [1000, 1100) qualify. Child 1005 has ParentId
            ' 1000 and is kept, while Sharepoint child 1101 has ParentId 1100 and is excluded. The
            ' CSP parent entry has ParentId 0, so its own code PARENT_CSP is never returned.
            If objRole.ParentId >= PARENT_ID_CSP AndAlso objRole.ParentId < PARENT_ID_SHAREPOINT Then
                lstCSPExclusif.Add(objRole.Code)
            End If
        Next
        Return lstCSPExclusif
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de diffusion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllDiffusionRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' The helpers from here on work on whatever list they receive. An empty list gives an
        ' empty result, and Nothing makes the For Each throw.
        Dim lstRoleDiffusion As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' Tests equality with the diffusion parent id. From the full catalog this yields the
            ' codes of entries 901 and 902; the Diffusion parent itself, with ParentId 0, is not
            ' included.
            If objRole.ParentId = PARENT_ID_DIFFUSION Then
                lstRoleDiffusion.Add(objRole.Code)
            End If
        Next
        Return lstRoleDiffusion
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de lien GALA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllLienGALARoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' The result lists matching codes, not entries, so it tells the caller whether the role is
        ' present in the given list.
        Dim lstRoleGALA As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' Exact equality with one constant, so from the full catalog the result has one
            ' element. If the input holds the same code twice, the code is added twice.
            If objRole.Code = Gestion_ImportationGALA Then
                lstRoleGALA.Add(objRole.Code)
            End If
        Next
        Return lstRoleGALA
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles vue personnalisée Grille de communication system
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllVuePersoGCRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' The same presence pattern as the GALA helper, applied to one CSP code.
        Dim lstRoleVuePersoGC As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' Matches only the custom council-session view code, entry 1012. The non-custom
            ' CSP_ViewCouncilSessionsAndResolutions, a different code, is not returned.
            If objRole.Code = CSP_ViewCouncilSessionsAndResolutionsCustom Then
                lstRoleVuePersoGC.Add(objRole.Code)
            End If
        Next
        Return lstRoleVuePersoGC
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de contenants
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllContenantsRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Selects by parent id rather than by code, so adding a new container child under
        ' PARENT_ID_CONTENANT in GetAllSystemRoles is enough for it to appear here.
        Dim lstRoleDiffusion As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields the nineteen codes of entries 201 to 219.
            ' Container-related constants filed under other parents are not included.
            If objRole.ParentId = PARENT_ID_CONTENANT Then
                lstRoleDiffusion.Add(objRole.Code)
            End If
        Next
        Return lstRoleDiffusion
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de tache
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllTachesRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Like the container helper, this one selects by parent id, so any entry later added under
        ' PARENT_ID_TACHE is returned without changing this method.
        Dim lstRoleTaches As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields eleven codes, six of which are Reports_ constants
            ' filed under the task parent.
            If objRole.ParentId = PARENT_ID_TACHE Then
                lstRoleTaches.Add(objRole.Code)
            End If
        Next
        Return lstRoleTaches
    End Function
    ''' <summary>
    ''' Retourne la liste des rôles system de lien Google et Email
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllLienGoogleEtImapRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Both codes are tested in one pass, so the result holds zero, one or two codes, in the
        ' order they occur in the input list.
        Dim lstRoleGoogle As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' Compares against the Google and Inbox administration codes, entries 716 and 715.
            ' With a list holding only Inbox, the result is that single code.
            If objRole.Code = Administration_Google OrElse objRole.Code = Administration_Inbox Then
                lstRoleGoogle.Add(objRole.Code)
            End If
        Next
        Return lstRoleGoogle
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de gestion d'utilisateur et groupe du Active directory
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllSecurityWithActiveDirectoryRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Both Active Directory codes are tested in one pass; from the full catalog the result
        ' holds the codes of entries 708 and 709.
        Dim lstRoleAdUser As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' The user and group codes are distinct strings, so each matching entry contributes
            ' once. Duplicates in the input list are kept.
            If objRole.Code = Administration_GestionUsersActiveDirectory OrElse objRole.Code = Administration_GestionGroupsActiveDirectory Then
                lstRoleAdUser.Add(objRole.Code)
            End If
        Next

        Return lstRoleAdUser
    End Function

    ''' <summary>
    ''' Retourne la liste de role systeme de creation d'objet par excel
    ''' </summary>
    ''' <returns></returns> 
    Public Shared Function GetAllCreationObjetParExcelRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Same one-constant presence test, aimed at the Excel object-creation configuration code.
        Dim lstRoleObjetExcel As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' Matches entry 324 only. Contenants_CreationRetentionAddressesFromExcel is a
            ' different code and is not returned.
            If objRole.Code = Configuration_MAJLotObjectsCreationFromExcel Then
                lstRoleObjetExcel.Add(objRole.Code)
            End If
        Next

        Return lstRoleObjetExcel
    End Function

    ''' <summary>
    ''' Retourne la liste des rôles system de la Gestion de profile de recherche simplifiée et du premier parent de SyGEDIS 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllAlroToInterfaceSimplifieeRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Mixes a code test and a parent test, so the result can contain an administration code
        ' alongside SyGEDIS codes.
        Dim lstRoleAlroToInterfaceSimp As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields seven codes: entry 719 plus children 1201 to 1206.
            ' The SyGEDIS parent entry, with ParentId 0, fails both conditions.
            If objRole.Code = Administration_GestionProfileRechercheSimplifiee OrElse objRole.ParentId = PARENT_ID_SYGEDIS Then
                lstRoleAlroToInterfaceSimp.Add(objRole.Code)
            End If
        Next
        Return lstRoleAlroToInterfaceSimp
    End Function

    ''' <summary>
    ''' Retourne la liste de Rôle System de la Gestion des thesaurus
    ''' </summary>
    ''' <param name="roleSystemlst">Liste de rôles du système</param>
    ''' <returns>Liste de rôles du système qu'a l'utilsiateur</returns>
    Public Shared Function GetAllRechercheThesaurusRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Same one-constant presence test, aimed at the thesaurus administration code.
        Dim lstRoleGestionThesaurus As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields the single code of entry 720.
            If objRole.Code = Administration_GestionThesaurus Then
                lstRoleGestionThesaurus.Add(objRole.Code)
            End If
        Next

        Return lstRoleGestionThesaurus
    End Function

    ''' <summary>
    ''' Retourne la liste de roles systemes du Lien Sharepoint
    ''' </summary>
    ''' <returns>Liste de rôles du système pour le lien Sharepoint</returns>
    Public Shared Function GetAllLienSharepointRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Selects by parent id, so new children added under PARENT_ID_SHAREPOINT appear here
        ' without changing the method.
        Dim lstLienSharepoint As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields the codes of entries 1101 and 1102. These fall
            ' outside the CSP range used by GetAllCSPExclusive because 1100 is its exclusive upper
            ' bound.
            If objRole.ParentId = PARENT_ID_SHAREPOINT Then
                lstLienSharepoint.Add(objRole.Code)
            End If
        Next
        Return lstLienSharepoint
    End Function

    ''' <summary>
    ''' Retourne la liste de roles systemes de la Taxonomie
    ''' </summary>
    ''' <returns>Liste de rôles du système pour la Taxonomie</returns>
    Public Shared Function GetAllTaxonomieRoles(ByVal roleSystemlst As RoleSystemeList) As List(Of String)
        ' Same one-constant presence test, aimed at the taxonomy configuration code.
        Dim lstLienTaxon As New List(Of String)
        For Each objRole As RoleSysteme In roleSystemlst
            ' From the full catalog this yields the single code of entry 325; other configuration
            ' children are not returned.
            If objRole.Code = Configuration_Taxonomie Then
                lstLienTaxon.Add(objRole.Code)
            End If
        Next
        Return lstLienTaxon
    End Function
End Class
