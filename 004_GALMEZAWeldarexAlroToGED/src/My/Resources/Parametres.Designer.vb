Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Parametres
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Parametres", GetType(Parametres).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property ActivationNoSeqDossierGID() As String
            Get
                Return ResourceManager.GetString("ActivationNoSeqDossierGID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActivationNoSeqDossierPhysique() As String
            Get
                Return ResourceManager.GetString("ActivationNoSeqDossierPhysique", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActivationNoSeqFichier() As String
            Get
                Return ResourceManager.GetString("ActivationNoSeqFichier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AffichageMiniatures() As String
            Get
                Return ResourceManager.GetString("AffichageMiniatures", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AffichageVolume() As String
            Get
                Return ResourceManager.GetString("AffichageVolume", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AnneeFinanciere() As String
            Get
                Return ResourceManager.GetString("AnneeFinanciere", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoBuildSendEmail() As String
            Get
                Return ResourceManager.GetString("AutoBuildSendEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoGenerateResolutionNumber() As String
            Get
                Return ResourceManager.GetString("AutoGenerateResolutionNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoLockTask() As String
            Get
                Return ResourceManager.GetString("AutoLockTask", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BordereauDescripOrganismePub() As String
            Get
                Return ResourceManager.GetString("BordereauDescripOrganismePub", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BordereauNoCalendrier() As String
            Get
                Return ResourceManager.GetString("BordereauNoCalendrier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BordereauNoOrganismePublic() As String
            Get
                Return ResourceManager.GetString("BordereauNoOrganismePublic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalCalDatElectASA() As String
            Get
                Return ResourceManager.GetString("CalCalDatElectASA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalCalDatElectSAI() As String
            Get
                Return ResourceManager.GetString("CalCalDatElectSAI", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalCalDatPhyASA() As String
            Get
                Return ResourceManager.GetString("CalCalDatPhyASA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalCalDatPhySAI() As String
            Get
                Return ResourceManager.GetString("CalCalDatPhySAI", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalMoisDebutAnnneeFinanciere() As String
            Get
                Return ResourceManager.GetString("CalMoisDebutAnnneeFinanciere", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CantAddTaskOnObjet() As String
            Get
                Return ResourceManager.GetString("CantAddTaskOnObjet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CspFormsID() As String
            Get
                Return ResourceManager.GetString("CspFormsID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CspInboxID() As String
            Get
                Return ResourceManager.GetString("CspInboxID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateDeCreation() As String
            Get
                Return ResourceManager.GetString("DateDeCreation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateDeModification() As String
            Get
                Return ResourceManager.GetString("DateDeModification", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateDuDocument() As String
            Get
                Return ResourceManager.GetString("DateDuDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateFermeture() As String
            Get
                Return ResourceManager.GetString("DateFermeture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateOuverture() As String
            Get
                Return ResourceManager.GetString("DateOuverture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeclasConfidentAINA() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentAINA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeclasConfidentASA() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentASA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeclasConfidentSAINA() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentSAINA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepDelaiEmprunt() As String
            Get
                Return ResourceManager.GetString("DepDelaiEmprunt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepGenererNoContenant() As String
            Get
                Return ResourceManager.GetString("DepGenererNoContenant", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepMasqueLocalisation() As String
            Get
                Return ResourceManager.GetString("DepMasqueLocalisation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepMasqueNoContenant() As String
            Get
                Return ResourceManager.GetString("DepMasqueNoContenant", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepNbreSegments() As String
            Get
                Return ResourceManager.GetString("DepNbreSegments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepValiderLocalisation() As String
            Get
                Return ResourceManager.GetString("DepValiderLocalisation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DureeConservationNbanneeTampon() As String
            Get
                Return ResourceManager.GetString("DureeConservationNbanneeTampon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExtractContentForm() As String
            Get
                Return ResourceManager.GetString("ExtractContentForm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenererTitreAuto() As String
            Get
                Return ResourceManager.GetString("GenererTitreAuto", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenererTitreAutoNiv1() As String
            Get
                Return ResourceManager.GetString("GenererTitreAutoNiv1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenererTitreAutoNiv2() As String
            Get
                Return ResourceManager.GetString("GenererTitreAutoNiv2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurOnConvention() As String
            Get
                Return ResourceManager.GetString("GenSecurOnConvention", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurOnObject() As String
            Get
                Return ResourceManager.GetString("GenSecurOnObject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurOnState() As String
            Get
                Return ResourceManager.GetString("GenSecurOnState", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurOnUniteAdm() As String
            Get
                Return ResourceManager.GetString("GenSecurOnUniteAdm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurOnWorkflow() As String
            Get
                Return ResourceManager.GetString("GenSecurOnWorkflow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenSecurWithConfidentiality() As String
            Get
                Return ResourceManager.GetString("GenSecurWithConfidentiality", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HideDeniedObjects() As String
            Get
                Return ResourceManager.GetString("HideDeniedObjects", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InformationsParDepot() As String
            Get
                Return ResourceManager.GetString("InformationsParDepot", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InheritPermissiveSecurity() As String
            Get
                Return ResourceManager.GetString("InheritPermissiveSecurity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FirstLanguageUsed() As String
            Get
                Return ResourceManager.GetString("FirstLanguageUsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListMembersFormat() As String
            Get
                Return ResourceManager.GetString("ListMembersFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ManageContainer() As String
            Get
                Return ResourceManager.GetString("ManageContainer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ManagePermissiveSecurity() As String
            Get
                Return ResourceManager.GetString("ManagePermissiveSecurity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ManualRuleOnObject() As String
            Get
                Return ResourceManager.GetString("ManualRuleOnObject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MasqueCodeClass() As String
            Get
                Return ResourceManager.GetString("MasqueCodeClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MasqueSequence() As String
            Get
                Return ResourceManager.GetString("MasqueSequence", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxObjSuppr() As String
            Get
                Return ResourceManager.GetString("MaxObjSuppr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ModelTask() As String
            Get
                Return ResourceManager.GetString("ModelTask", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ModifPeriodesCons() As String
            Get
                Return ResourceManager.GetString("ModifPeriodesCons", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MunicipalCouncil() As String
            Get
                Return ResourceManager.GetString("MunicipalCouncil", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MustHaveOpenCloseDate() As String
            Get
                Return ResourceManager.GetString("MustHaveOpenCloseDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NextNumPageMinutes() As String
            Get
                Return ResourceManager.GetString("NextNumPageMinutes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NombreEtiquettesDefaut() As String
            Get
                Return ResourceManager.GetString("NombreEtiquettesDefaut", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NotDefined() As String
            Get
                Return ResourceManager.GetString("NotDefined", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PropagatePermissiveSecurity() As String
            Get
                Return ResourceManager.GetString("PropagatePermissiveSecurity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberNbrCharacter() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberNbrCharacter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberNextNumber() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberNextNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberProposedBy() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberProposedBy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberStaticPart() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberStaticPart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberStaticPartIsPrefix() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberStaticPartIsPrefix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberStaticPartIsSuffix() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberStaticPartIsSuffix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionNumberStaticPartPosition() As String
            Get
                Return ResourceManager.GetString("ResolutionNumberStaticPartPosition", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResolutionWording() As String
            Get
                Return ResourceManager.GetString("ResolutionWording", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectionNon() As String
            Get
                Return ResourceManager.GetString("SelectionNon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectionOui() As String
            Get
                Return ResourceManager.GetString("SelectionOui", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SequenceSeparator() As String
            Get
                Return ResourceManager.GetString("SequenceSeparator", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StartTimeAndDuration() As String
            Get
                Return ResourceManager.GetString("StartTimeAndDuration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubdNominative() As String
            Get
                Return ResourceManager.GetString("SubdNominative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubdNominativeMasque() As String
            Get
                Return ResourceManager.GetString("SubdNominativeMasque", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubdSpecifique() As String
            Get
                Return ResourceManager.GetString("SubdSpecifique", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubdSpecifiqueMasque() As String
            Get
                Return ResourceManager.GetString("SubdSpecifiqueMasque", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubdUniforme() As String
            Get
                Return ResourceManager.GetString("SubdUniforme", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SubUniformeMasque() As String
            Get
                Return ResourceManager.GetString("SubUniformeMasque", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SynchroWithAD() As String
            Get
                Return ResourceManager.GetString("SynchroWithAD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TemplateMinutesID() As String
            Get
                Return ResourceManager.GetString("TemplateMinutesID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitreParametres() As String
            Get
                Return ResourceManager.GetString("TitreParametres", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateDateDocument() As String
            Get
                Return ResourceManager.GetString("UpdateDateDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidateGIDUnitAdm() As String
            Get
                Return ResourceManager.GetString("ValidateGIDUnitAdm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidationCodePlanClass() As String
            Get
                Return ResourceManager.GetString("ValidationCodePlanClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidationDureeCal() As String
            Get
                Return ResourceManager.GetString("ValidationDureeCal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidMainDocTask() As String
            Get
                Return ResourceManager.GetString("ValidMainDocTask", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VerrouEdition() As String
            Get
                Return ResourceManager.GetString("VerrouEdition", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
