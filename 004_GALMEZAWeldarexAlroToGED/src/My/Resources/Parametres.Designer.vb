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
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Activer la visionneuse de fichiers.
        '''</summary>
        Friend Shared ReadOnly Property ActivateFileViewer() As String
            Get
                Return ResourceManager.GetString("ActivateFileViewer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Activer la visionneuse de fichiers dans la gestion des contenants.
        '''</summary>
        Friend Shared ReadOnly Property ActivateFileViewerGC() As String
            Get
                Return ResourceManager.GetString("ActivateFileViewerGC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Activer l&apos;authentification multifacteur.
        '''</summary>
        Friend Shared ReadOnly Property ActivateMFA() As String
            Get
                Return ResourceManager.GetString("ActivateMFA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Activer les métadonnées des modèles de tâches.
        '''</summary>
        Friend Shared ReadOnly Property ActivateTaskModelMetadata() As String
            Get
                Return ResourceManager.GetString("ActivateTaskModelMetadata", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Ajouter les pièces jointes dans l&apos;aperçu de fusion.
        '''</summary>
        Friend Shared ReadOnly Property AddAttachmentsInMergePreview() As String
            Get
                Return ResourceManager.GetString("AddAttachmentsInMergePreview", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Permettre l&apos;ajout de sous-tâches après la date d&apos;échéance.
        '''</summary>
        Friend Shared ReadOnly Property AddChildTaskAfterDueDate() As String
            Get
                Return ResourceManager.GetString("AddChildTaskAfterDueDate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Affichage de la signature 1.
        '''</summary>
        Friend Shared ReadOnly Property Affichagesignature1() As String
            Get
                Return ResourceManager.GetString("Affichagesignature1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Affichage de la signature 2.
        '''</summary>
        Friend Shared ReadOnly Property Affichagesignature2() As String
            Get
                Return ResourceManager.GetString("Affichagesignature2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Afficher la date.
        '''</summary>
        Friend Shared ReadOnly Property Afficherdate() As String
            Get
                Return ResourceManager.GetString("Afficherdate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Afficher le nom en texte.
        '''</summary>
        Friend Shared ReadOnly Property Affichernomtexte() As String
            Get
                Return ResourceManager.GetString("Affichernomtexte", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Verrouiller automatiquement le fichier modifié.
        '''</summary>
        Friend Shared ReadOnly Property AutoLockModifyFile() As String
            Get
                Return ResourceManager.GetString("AutoLockModifyFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Connexion Azure AD avec un compte AlroTo.
        '''</summary>
        Friend Shared ReadOnly Property AzureADAlrotoAccountLogin() As String
            Get
                Return ResourceManager.GetString("AzureADAlrotoAccountLogin", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Bloquer la modification d&apos;un formulaire en approbation.
        '''</summary>
        Friend Shared ReadOnly Property BlockEditFormInApproval() As String
            Get
                Return ResourceManager.GetString("BlockEditFormInApproval", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Calcul des dates des objets Office 365, passage de l&apos;actif au semi-actif.
        '''</summary>
        Friend Shared ReadOnly Property CalCalDatObj365ASA() As String
            Get
                Return ResourceManager.GetString("CalCalDatObj365ASA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Calcul des dates des objets Office 365, passage du semi-actif à l&apos;inactif.
        '''</summary>
        Friend Shared ReadOnly Property CalCalDatObj365SAI() As String
            Get
                Return ResourceManager.GetString("CalCalDatObj365SAI", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Fermer les sous-tâches lorsque la tâche est complétée.
        '''</summary>
        Friend Shared ReadOnly Property CloseSubTasksOnComplete() As String
            Get
                Return ResourceManager.GetString("CloseSubTasksOnComplete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Permettre de fermer une tâche en tout temps.
        '''</summary>
        Friend Shared ReadOnly Property CloseTaskAnytime() As String
            Get
                Return ResourceManager.GetString("CloseTaskAnytime", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer la fiche descriptive.
        '''</summary>
        Friend Shared ReadOnly Property CreateFactSheet() As String
            Get
                Return ResourceManager.GetString("CreateFactSheet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Code du certificat de crédit.
        '''</summary>
        Friend Shared ReadOnly Property CreditCertificatCode() As String
            Get
                Return ResourceManager.GetString("CreditCertificatCode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Prochain numéro de certificat de crédit.
        '''</summary>
        Friend Shared ReadOnly Property CreditCertifNextNumber() As String
            Get
                Return ResourceManager.GetString("CreditCertifNextNumber", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Libellé du certificat de crédit dans les gabarits.
        '''</summary>
        Friend Shared ReadOnly Property CreditCertifWordingInTemplates() As String
            Get
                Return ResourceManager.GetString("CreditCertifWordingInTemplates", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Forcer la consultation avant l&apos;approbation.
        '''</summary>
        Friend Shared ReadOnly Property CspForceViewingBeforeApproval() As String
            Get
                Return ResourceManager.GetString("CspForceViewingBeforeApproval", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Retourner à la boîte de réception après l&apos;enregistrement d&apos;un nouveau formulaire.
        '''</summary>
        Friend Shared ReadOnly Property CspInboxAfterNewFomSave() As String
            Get
                Return ResourceManager.GetString("CspInboxAfterNewFomSave", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Déclassement des objets électroniques confidentiels, de l&apos;actif à l&apos;inactif (sans semi-actif).
        '''</summary>
        Friend Shared ReadOnly Property DeclasConfidentAINA_ELEC() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentAINA_ELEC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Déclassement des objets électroniques confidentiels, de l&apos;actif au semi-actif.
        '''</summary>
        Friend Shared ReadOnly Property DeclasConfidentASA_ELEC() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentASA_ELEC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Déclassement des objets électroniques confidentiels, du semi-actif à l&apos;inactif.
        '''</summary>
        Friend Shared ReadOnly Property DeclasConfidentSAINA_ELEC() As String
            Get
                Return ResourceManager.GetString("DeclasConfidentSAINA_ELEC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Règle de délégation 1.
        '''</summary>
        Friend Shared ReadOnly Property DelegateRule1() As String
            Get
                Return ResourceManager.GetString("DelegateRule1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Règle de délégation 2.
        '''</summary>
        Friend Shared ReadOnly Property DelegateRule2() As String
            Get
                Return ResourceManager.GetString("DelegateRule2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Règle de délégation 3.
        '''</summary>
        Friend Shared ReadOnly Property DelegateRule3() As String
            Get
                Return ResourceManager.GetString("DelegateRule3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Règle de délégation 4.
        '''</summary>
        Friend Shared ReadOnly Property DelegateRule4() As String
            Get
                Return ResourceManager.GetString("DelegateRule4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à La délégation accorde les permissions.
        '''</summary>
        Friend Shared ReadOnly Property DelegationGrantPermissions() As String
            Get
                Return ResourceManager.GetString("DelegationGrantPermissions", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Valeur de métadonnée des agendas.
        '''</summary>
        Friend Shared ReadOnly Property DiaryMetaValue() As String
            Get
                Return ResourceManager.GetString("DiaryMetaValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Désactiver l&apos;ajout de fichiers sur les tâches.
        '''</summary>
        Friend Shared ReadOnly Property DisableFileAddOnTask() As String
            Get
                Return ResourceManager.GetString("DisableFileAddOnTask", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Courriel prédéfini à l&apos;envoi.
        '''</summary>
        Friend Shared ReadOnly Property EnvoieCourrielPredefini() As String
            Get
                Return ResourceManager.GetString("EnvoieCourrielPredefini", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Expiration de l&apos;authentification multifacteur.
        '''</summary>
        Friend Shared ReadOnly Property ExpirationMFA() As String
            Get
                Return ResourceManager.GetString("ExpirationMFA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Signet de dossier.
        '''</summary>
        Friend Shared ReadOnly Property FolderBookmark() As String
            Get
                Return ResourceManager.GetString("FolderBookmark", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Générer les points principaux.
        '''</summary>
        Friend Shared ReadOnly Property GeneratePrincipalPoints() As String
            Get
                Return ResourceManager.GetString("GeneratePrincipalPoints", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Générer les signets des sous-sections.
        '''</summary>
        Friend Shared ReadOnly Property GenerateSubSectionBookmark() As String
            Get
                Return ResourceManager.GetString("GenerateSubSectionBookmark", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Masquer les dossiers IMD dans AlroTo Interface Simplifiée.
        '''</summary>
        Friend Shared ReadOnly Property HideIMDFolderAlrotoIS() As String
            Get
                Return ResourceManager.GetString("HideIMDFolderAlrotoIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Masquer les dossiers IMD dans la gestion des métadonnées.
        '''</summary>
        Friend Shared ReadOnly Property HideIMDFolderGM() As String
            Get
                Return ResourceManager.GetString("HideIMDFolderGM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Masquer les dossiers IMD sur la page d&apos;accueil.
        '''</summary>
        Friend Shared ReadOnly Property HideIMDFolderHomePage() As String
            Get
                Return ResourceManager.GetString("HideIMDFolderHomePage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Libellé des tâches de premier niveau.
        '''</summary>
        Friend Shared ReadOnly Property LabelForFirstLevelTask() As String
            Get
                Return ResourceManager.GetString("LabelForFirstLevelTask", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Retour à la ligne dans les commentaires de résolution.
        '''</summary>
        Friend Shared ReadOnly Property LineReturnCommentReso() As String
            Get
                Return ResourceManager.GetString("LineReturnCommentReso", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Format de la liste des membres des résolutions.
        '''</summary>
        Friend Shared ReadOnly Property ListMembersFormatResolution() As String
            Get
                Return ResourceManager.GetString("ListMembersFormatResolution", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Gérer les exemplaires numériques.
        '''</summary>
        Friend Shared ReadOnly Property ManageNumericCopy() As String
            Get
                Return ResourceManager.GetString("ManageNumericCopy", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Longueur maximale du titre des documents physiques.
        '''</summary>
        Friend Shared ReadOnly Property MaxLengthTitleDocPhysique() As String
            Get
                Return ResourceManager.GetString("MaxLengthTitleDocPhysique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sans période.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais1() As String
            Get
                Return ResourceManager.GetString("MFA_delais1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Deux semaines.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais14() As String
            Get
                Return ResourceManager.GetString("MFA_delais14", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Un mois.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais30() As String
            Get
                Return ResourceManager.GetString("MFA_delais30", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Un an.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais365() As String
            Get
                Return ResourceManager.GetString("MFA_delais365", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Deux mois.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais60() As String
            Get
                Return ResourceManager.GetString("MFA_delais60", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Une semaine.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais7() As String
            Get
                Return ResourceManager.GetString("MFA_delais7", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Trois mois.
        '''</summary>
        Friend Shared ReadOnly Property MFA_delais90() As String
            Get
                Return ResourceManager.GetString("MFA_delais90", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Nouvelle ligne avant une section principale.
        '''</summary>
        Friend Shared ReadOnly Property NewLineBeforeMasterSection() As String
            Get
                Return ResourceManager.GetString("NewLineBeforeMasterSection", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numérotation globale.
        '''</summary>
        Friend Shared ReadOnly Property OptionNbGlobal() As String
            Get
                Return ResourceManager.GetString("OptionNbGlobal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numérotation par séquence.
        '''</summary>
        Friend Shared ReadOnly Property OptionNbSequence() As String
            Get
                Return ResourceManager.GetString("OptionNbSequence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Valeur de métadonnée des procès-verbaux.
        '''</summary>
        Friend Shared ReadOnly Property PVMetaValue() As String
            Get
                Return ResourceManager.GetString("PVMetaValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Mémoriser l&apos;authentification multifacteur.
        '''</summary>
        Friend Shared ReadOnly Property RememberMFA() As String
            Get
                Return ResourceManager.GetString("RememberMFA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Courriel prédéfini à la réponse.
        '''</summary>
        Friend Shared ReadOnly Property ReponseCourrielPredefini() As String
            Get
                Return ResourceManager.GetString("ReponseCourrielPredefini", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Libellé des résolutions dans les procès-verbaux.
        '''</summary>
        Friend Shared ReadOnly Property ResolutionWordingForMinutes() As String
            Get
                Return ResourceManager.GetString("ResolutionWordingForMinutes", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Valeur de métadonnée des résolutions.
        '''</summary>
        Friend Shared ReadOnly Property ResoMetaValue() As String
            Get
                Return ResourceManager.GetString("ResoMetaValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Valeur de métadonnée des ordres du jour.
        '''</summary>
        Friend Shared ReadOnly Property ScheduleMetaValue() As String
            Get
                Return ResourceManager.GetString("ScheduleMetaValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Deuxième langue utilisée.
        '''</summary>
        Friend Shared ReadOnly Property SecondLanguageUsed() As String
            Get
                Return ResourceManager.GetString("SecondLanguageUsed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sécurité sur les dates des tâches.
        '''</summary>
        Friend Shared ReadOnly Property SecurityOnTaskDates() As String
            Get
                Return ResourceManager.GetString("SecurityOnTaskDates", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Afficher l&apos;aperçu du formulaire.
        '''</summary>
        Friend Shared ReadOnly Property ShowFormPreview() As String
            Get
                Return ResourceManager.GetString("ShowFormPreview", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Signature automatique.
        '''</summary>
        Friend Shared ReadOnly Property Signatureautomatique() As String
            Get
                Return ResourceManager.GetString("Signatureautomatique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Autres éléments en gras.
        '''</summary>
        Friend Shared ReadOnly Property StyleOtherItemBold() As String
            Get
                Return ResourceManager.GetString("StyleOtherItemBold", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Autres éléments en italique.
        '''</summary>
        Friend Shared ReadOnly Property StyleOtherItemItalic() As String
            Get
                Return ResourceManager.GetString("StyleOtherItemItalic", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Autres éléments soulignés.
        '''</summary>
        Friend Shared ReadOnly Property StyleOtherItemUnderline() As String
            Get
                Return ResourceManager.GetString("StyleOtherItemUnderline", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections en gras.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionBold() As String
            Get
                Return ResourceManager.GetString("StyleSectionBold", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections en italique.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionItalic() As String
            Get
                Return ResourceManager.GetString("StyleSectionItalic", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections soulignées.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionUnderline() As String
            Get
                Return ResourceManager.GetString("StyleSectionUnderline", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections avec formulaire en gras.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionWithFormBold() As String
            Get
                Return ResourceManager.GetString("StyleSectionWithFormBold", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections avec formulaire en italique.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionWithFormItalic() As String
            Get
                Return ResourceManager.GetString("StyleSectionWithFormItalic", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sections avec formulaire soulignées.
        '''</summary>
        Friend Shared ReadOnly Property StyleSectionWithFormUnderline() As String
            Get
                Return ResourceManager.GetString("StyleSectionWithFormUnderline", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Activer la numérotation des tâches.
        '''</summary>
        Friend Shared ReadOnly Property TaskNumberActivate() As String
            Get
                Return ResourceManager.GetString("TaskNumberActivate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Gabarit des agendas.
        '''</summary>
        Friend Shared ReadOnly Property TemplateDiaryID() As String
            Get
                Return ResourceManager.GetString("TemplateDiaryID", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Gabarit des résolutions.
        '''</summary>
        Friend Shared ReadOnly Property TemplateResolutionID() As String
            Get
                Return ResourceManager.GetString("TemplateResolutionID", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Gabarit des ordres du jour.
        '''</summary>
        Friend Shared ReadOnly Property TemplateScheduleID() As String
            Get
                Return ResourceManager.GetString("TemplateScheduleID", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Modèle de métadonnée du titre.
        '''</summary>
        Friend Shared ReadOnly Property TitleModelMetaCSP() As String
            Get
                Return ResourceManager.GetString("TitleModelMetaCSP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Convention de transfert.
        '''</summary>
        Friend Shared ReadOnly Property TransferConventionCSP() As String
            Get
                Return ResourceManager.GetString("TransferConventionCSP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Transférer les documents vers une autre convention.
        '''</summary>
        Friend Shared ReadOnly Property TransferDocumentConvention() As String
            Get
                Return ResourceManager.GetString("TransferDocumentConvention", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Valider la date de fermeture selon la période ouverte.
        '''</summary>
        Friend Shared ReadOnly Property ValidateClosingDateOpenPeriod() As String
            Get
                Return ResourceManager.GetString("ValidateClosingDateOpenPeriod", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
