Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Reflection
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

' Parts 003 and 008 joined to DALFactory: a "default" connection string whose providerName is
' System.Data.SqlClient selects the SQL Server back-end. No SQL Server runs here, so every test
' stops before a session is opened on the server.
<Collection("AppSettings")>
Public Class MssqlBackendTests
    Implements IDisposable

    Private Const SQLCLIENT_CONNECTION As String = "Data Source=127.0.0.1;Initial Catalog=alroto;User Id=alroto;Password=alroto"

    ' Every name the code passes to GetDAL (core.md Appendix B), less "document", with the class
    ' the SQL Server back-end must give for it.
    Private Shared ReadOnly DAL_NAMES As String(,) = {
            {"AuroraAlroToLien", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlAuroraAlroToLienDAL"},
            {"AuroraAlroToMetadonneee", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlAuroraAlroToMetadonneeeDAL"},
            {"AuroraAlroToStructure", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlAuroraAlroToStructureDAL"},
            {"Calendrier", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlCalendrierDAL"},
            {"CirculationReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlCirculationReportEntityDAL"},
            {"CodeClassification", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlCodeClassificationDAL"},
            {"Confidentiality", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlConfidentialityDAL"},
            {"Config", "GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlConfigDAL"},
            {"containerlink", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContainerLinkDAL"},
            {"Contenant", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContenantDAL"},
            {"ContenantReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContenantReportEntityDAL"},
            {"ContenuDetaille", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContenuDetailleDAL"},
            {"ContenuSommaire", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContenuSommaireDAL"},
            {"ContenuSommaireCirculation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlContenuSommaireCirculationDAL"},
            {"Convention", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlConventionDAL"},
            {"ConventionSecurity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlConventionSecurityDAL"},
            {"CouncilAttachmentNote", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilAttachmentNoteDAL"},
            {"councillor", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncillorDAL"},
            {"CouncilSession", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionDAL"},
            {"councilsessionassemblytype", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionAssemblyTypeDAL"},
            {"CouncilSession_Councillor", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSession_CouncillorDAL"},
            {"councilsessionitem", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionItemDAL"},
            {"councilsessionitemnote", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionItemNoteDAL"},
            {"councilsessionitemvote", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionItemVoteDAL"},
            {"councilsessionkeyphrase", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionKeyPhraseDAL"},
            {"CouncilSessionNotes", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionNotesDAL"},
            {"councilsessionresultvotedescription", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Council.MssqlCouncilSessionResultVoteDescriptionDAL"},
            {"DataFichier", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDataFichierDAL"},
            {"declassementContenant", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDeclassementContenantDAL"},
            {"DelaisConservation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDelaisConservationDAL"},
            {"Depot", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDepotDAL"},
            {"Diffusion", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDiffusionDAL"},
            {"DiffusionSynchro", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDiffusionSynchroDAL"},
            {"documentPhysique", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDocumentPhysiqueDAL"},
            {"DocumentPhysiqueCirculation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDocumentPhysiqueCirculationDAL"},
            {"dossier", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDossierDAL"},
            {"dossierPhysique", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDossierPhysiqueDAL"},
            {"DossierPhysiqueCirculation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDossierPhysiqueCirculationDAL"},
            {"DossierPhysiqueReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDossierPhysiqueReportEntityDAL"},
            {"DossierVirtuelReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlDossierVirtuelReportEntityDAL"},
            {"DynamicForm", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlDynamicFormDAL"},
            {"DynamicFormApprovalUser", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlDynamicFormApprovalUserDAL"},
            {"DynamicFormControl", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlDynamicFormControlDAL"},
            {"DynamicFormLink", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlDynamicFormLinkDAL"},
            {"email", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlEmailDAL"},
            {"Emplacement", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlEmplacementDAL"},
            {"EVDAVEL_ExtractionDates", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlEVDAVEL_ExtractionDatesDAL"},
            {"EVDAVEL_Vues", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlEVDAVEL_VuesDAL"},
            {"evenement", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlEvenementDAL"},
            {"ExternalUserID", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlExternalUserIDDAL"},
            {"FicheDescriptive", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlFicheDescriptiveDAL"},
            {"FichierExtrait", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlFichierExtraitDAL"},
            {"FichierReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlFichierReportEntityDAL"},
            {"fileobjecttrustmodel", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlFileObjectTrustModelDAL"},
            {"Groupe", "GALMEZA.Weldarex.AlroTo.GED.Mssql.MssqlGroupeDAL"},
            {"GrpUniciteInstance", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlGrpUniciteInstanceDAL"},
            {"history", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MSSQLHistoryDAL"},
            {"IndexationServiceMessages", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlIndexationServiceMessagesDAL"},
            {"TaxonomyInstance", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaxonomyInstanceDAL"},
            {"localisationDeBase", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlLocalisationDeBaseDAL"},
            {"LocalisationEtendue", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlLocalisationEtendueDAL"},
            {"MajIndexation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMajIndexationDAL"},
            {"Mandatary", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMandataryDAL"},
            {"MembershipProvider", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMembershipProviderDAL"},
            {"metadataGroupe", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMetadataGroupeDAL"},
            {"metadataInstance", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMetadataInstanceDAL"},
            {"metadataModele", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMetadataModeleDAL"},
            {"MetadataModeleValeur", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlMetadataModeleValeurDAL"},
            {"ModelDocument", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlModelDocumentDAL"},
            {"ModelDynamicControl", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlModelDynamicControlDAL"},
            {"ModelDynamicControlValue", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlModelDynamicControlValueDAL"},
            {"ModelTemplate", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlModelTemplateDAL"},
            {"Objet", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetDAL"},
            {"ObjetRef", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetRefDAL"},
            {"ObjetsReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetsReportEntityDAL"},
            {"ObjetSysteme", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetSystemeDAL"},
            {"ObjetVerrou", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetVerrouDAL"},
            {"office365keys", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlOffice365KeysDAL"},
            {"Parametres", "GALMEZA.Weldarex.AlroTo.GED.Mssql.MssqlParametresDAL"},
            {"parametresexif", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlParametresExifDAL"},
            {"OfficeParameters", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlOfficeParametersDAL"},
            {"PdfParameters", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlPdfParametersDAL"},
            {"Permission", "GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlPermissionDAL"},
            {"PermissiveSecurity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlPermissiveSecurityDAL"},
            {"PlanCollectionRulersReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlPlanCollectionRulersReportEntityDAL"},
            {"PlanRulersReportEntity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlPlanRulersReportEntityDAL"},
            {"ProfileProvider", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlProfileProviderDAL"},
            {"ProfileRechercheSimplifiee", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlProfileRechercheSimplifieeDAL"},
            {"raccourci", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlRaccourciDAL"},
            {"recueilconservation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlRecueilConservationDAL"},
            {"recueilconservationregles", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlRecueilConservationReglesDAL"},
            {"RegleConservation", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlRegleConservationDAL"},
            {"ReportCustom", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.ReportsGenerator.MssqlReportCustomDAL"},
            {"ReportModel", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.ReportsGenerator.MssqlReportModelDAL"},
            {"RoleProvider", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlRoleProviderDAL"},
            {"SearchQuery", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSearchQueryDAL"},
            {"SerieDeContenants", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSerieDeContenantsDAL"},
            {"SerieDeDossier", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSerieDeDossierDAL"},
            {"SourceSharePoint", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSourceSharePointDAL"},
            {"subdgroupe", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSubdGroupeDAL"},
            {"Subdivision", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSubdivisionDAL"},
            {"Support", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlSupportDAL"},
            {"TacheSynchroAurora", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTacheSynchroAuroraDAL"},
            {"Task", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaskDAL"},
            {"TaskModel", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaskModelDAL"},
            {"tasksyncdossier365", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaskSyncDossier365DAL"},
            {"TaskType", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaskTypeDAL"},
            {"taxonomietitre", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTaxonomieTitreDAL"},
            {"trustmodel", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlTrustModelDAL"},
            {"TypeDeContenant", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTypeDeContenantDAL"},
            {"UniciteMetadonnee", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUniciteMetadonneeDAL"},
            {"UniteAdmGroupe", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUniteAdmGroupeDAL"},
            {"UniteAdministrative", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUniteAdministrativeDAL"},
            {"UniteAdministrativeSecurity", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUniteAdministrativeSecurityDAL"},
            {"UnsavedDynamicForm", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Form.MssqlUnsavedDynamicFormDAL"},
            {"url", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlURLDAL"},
            {"UsagerFonctions", "GALMEZA.Weldarex.AlroTo.GED.Mssql.MssqlUsagerFonctionsDAL"},
            {"UserAbsence", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserAbsenceDAL"},
            {"UserData", "GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlUserDataDAL"},
            {"UserDelegate", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserDelegateDAL"},
            {"userlogtime", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserLogTimeDAL"},
            {"userlogtimemfa", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserLogTimeMFADAL"},
            {"UserPreference", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserPreferenceDAL"},
            {"UserToken", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlUserTokenDAL"},
            {"voutemodeledeclassement", "GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlVouteModeleDeclassementDAL"}
    }

    Private ReadOnly m_saved As ConnectionStringSettings
    Private ReadOnly m_savedProvider As String
    Private ReadOnly m_savedConnection As String

    Public Sub New()
        ' ConfigurationManager.ConnectionStrings is read-only once loaded: its read-only flag is
        ' lifted (Mono names the field readOnly, the .NET Framework _bReadOnly) to put a SQL
        ' Server "default" in place, and Dispose puts the previous one back.
        Dim strings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        SetWritable(strings)
        m_saved = strings("default")
        If m_saved Is Nothing Then
            strings.Add(New ConnectionStringSettings("default", SQLCLIENT_CONNECTION, "System.Data.SqlClient"))
        Else
            SetWritable(m_saved)
            m_savedProvider = m_saved.ProviderName
            m_savedConnection = m_saved.ConnectionString
            m_saved.ProviderName = "System.Data.SqlClient"
            m_saved.ConnectionString = SQLCLIENT_CONNECTION
        End If
        ResetDefaultFactory()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim strings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        If m_saved Is Nothing Then
            strings.Remove("default")
        Else
            m_saved.ProviderName = m_savedProvider
            m_saved.ConnectionString = m_savedConnection
        End If
        ResetDefaultFactory()
    End Sub

    Private Shared Sub SetWritable(element As ConfigurationElement)
        For Each name As String In {"readOnly", "_bReadOnly"}
            Dim field As FieldInfo = GetType(ConfigurationElement).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
            If field IsNot Nothing Then
                field.SetValue(element, False)
                Return
            End If
        Next
        Throw New InvalidOperationException("No read-only flag found on ConfigurationElement.")
    End Sub

    ' The factory of "default" is made once per process; it is dropped so that the next
    ' GetInstance reads the connection string in force.
    Private Shared Sub ResetDefaultFactory()
        GetType(DALFactory).GetField("m_instance", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub SqlClientDefault_SelectsMssqlSessionFactory_AndGetDALGivesTheMssqlClassForEachName()
        Dim factory As DALFactory = DALFactory.GetInstance()
        Dim sessionFactory As Object = GetType(DALFactory).GetField("m_sessionFactory", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(factory)
        Assert.Equal("GALMEZA.Weldarex.AlroTo.Commun.Mssql.DAL.MssqlDALSessionFactory", sessionFactory.GetType().FullName)
        Assert.Equal(SQLCLIENT_CONNECTION, DirectCast(sessionFactory, IDALSessionFactory).ConnectionString)

        ' A session on a connection that is never opened: GetDAL only hands it to the DAL.
        Using connection As New SqlConnection(SQLCLIENT_CONNECTION)
            Dim session As New DALSession(connection)
            Dim wrong As New List(Of String)
            For i As Integer = 0 To DAL_NAMES.GetLength(0) - 1
                Dim name As String = DAL_NAMES(i, 0)
                Try
                    Dim dal As Object = factory.GetDAL(session, name)
                    If dal.GetType().FullName <> DAL_NAMES(i, 1) Then wrong.Add(name & " -> " & dal.GetType().FullName)
                Catch ex As Exception
                    wrong.Add(name & " -> " & ex.GetType().Name & ": " & ex.Message)
                End Try
            Next
            Assert.Empty(wrong)
        End Using
    End Sub

    <Fact>
    Public Sub SqlClientDefault_GetTenantConfigDAL_GivesMssqlTenantConfigDAL()
        Dim dal As Object = DALFactory.GetTenantConfigDAL()
        Assert.IsType(Of GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlTenantConfigDAL)(dal)
        Assert.IsAssignableFrom(Of GALMEZA.Weldarex.AlroTo.GED.DAL.ITenantConfigDAL)(dal)
    End Sub

    <Fact>
    Public Sub SqlClientDefault_Document_HasNoSqlServerClass()
        Using connection As New SqlConnection(SQLCLIENT_CONNECTION)
            Dim session As New DALSession(connection)
            Assert.Throws(Of DALException)(Function() DALFactory.GetInstance().GetDAL(session, "document"))
        End Using
    End Sub

End Class
