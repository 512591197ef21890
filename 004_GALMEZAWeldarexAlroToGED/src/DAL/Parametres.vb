Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.VO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.Commun.AlroToUtils
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Namespace DAL

    ''' <summary>
    ''' Settings of one convention, identified by IdConvention. Instance properties hold what was
    ''' loaded. Shared members read process-wide configuration or go straight to the DAL.
    ''' </summary>
    Public Class Parametres
        Inherits GEDEntite
        Implements IDisposable


#Region " Enumeration "

        ''' <summary>
        ''' Members take implicit values, Blanc = 0 through AnneFinanciere = 3. Inserting or
        ''' reordering members changes the number behind each name.
        ''' </summary>
        Public Enum calendrierDateOuvFer
            ''' <summary>
            ''' Blanc is 0, which is also the value any calendrierDateOuvFer variable or field holds
            ''' before it is assigned, so an unset value reads as Blanc.
            ''' </summary>
            Blanc
            ''' <summary>
            ''' DateOuverture is 1 and DateFermeture is 2. Code that stores these as numbers depends
            ''' on this declaration order.
            ''' </summary>
            DateOuverture
            DateFermeture
            ''' <summary>
            ''' AnneFinanciere is the last member. A member appended after it takes 4 and leaves the
            ''' existing numbers as they are.
            ''' </summary>
            AnneFinanciere
        End Enum

#End Region

#Region " Fields "

        ''' <summary>
        ''' These shared caches are filled on first read and kept for the life of the process, for
        ''' every instance and convention. -1 and "-1" mean "not read yet". A configured value equal
        ''' to the marker looks unread, so the configuration is read again on every access.
        ''' </summary>
        Private Shared m_CommandTimeOutSelect As Integer = -1
        ''' <summary>
        ''' Only the CommandTimeOutInsertUpdate getter reads or writes this field. After its first
        ''' read it holds 1800 or the converted setting, and no other member touches it.
        ''' </summary>
        Private Shared m_CommandTimeOutInsertUpdate As Integer = -1
        ''' <summary>
        ''' Compared with "-1" by ordinary string equality. After the first read it holds either an
        ''' empty string or the setting text. An empty configured value is cached like any other, so
        ''' it is not read again.
        ''' </summary>
        Private Shared m_HiddenRepositories As String = "-1"

#End Region
        ''' <summary>
        ''' Repeats the field initializers, and its values win because the constructor runs after
        ''' them. Keep both lists in step when a setting is added or a default changes.
        ''' </summary>
        Public Sub New()
            ' Both flags start as "N", which IsGenSecurOnConvention and IsGenSecurOnState read as
            ' False. Setting those Boolean properties later writes "O" or "N" back here.
            _GenSecurOnConvention = "N"
            _GenSecurOnState = "N"

            ' Both identifiers start at 0. A Parametres built with New keeps 0 until its setters
            ' are called.
            _IdParametres = 0
            _IdConvention = 0
            ' Among the Long settings, all start at 0 except NombreEtiquettesDefaut and
            ' CreditCertifNextNumber at 1, MaxLengthTitleDocPhysique at 4000, and the six Declas
            ' fields at -1.
            _GenDureeConservation = 0
            ' The general display and security switches assigned here all start False.
            _IsGenAffichageDuVolume = False
            _IsGenSecurOnWorkflow = False
            _IsGenSecurOnUniteAdm = False
            _IsGenSecurOnObject = False
            _IsGenSecurWithConfidentiality = False
            ' String.Empty and the field initializer "" are the same value, so the string settings
            ' start empty rather than Nothing.
            _ClasMasqueCodeClassification = String.Empty
            ' One of eight Boolean defaults set to True in this constructor. The others are
            ' IsClasValidDureeAvecCalendrier, IsValidMainDocTask, AutoLockModifyFile,
            ' RegleDelegation1, OpNoSequenceClassification, AffichageSignature1 and
            ' BlockEditFormInApproval.
            _IsClasValidCodeAvecPlan = True
            ' The three title-generation flags start False independently. Nothing here ties Niv1
            ' or Niv2 to IsClasGenererTitrePlan.
            _IsClasGenererTitrePlan = False
            _IsClasGenererTitrePlanNiv1 = False
            _IsClasGenererTitrePlanNiv2 = False
            ' Sequence numbering for physical folders, GID folders and files starts off for all
            ' three.
            _IsActivationNoSeqDossierPhysique = False
            _IsActivationNoSeqDossierGID = False
            _IsActivationNoSeqFichier = False
            _IsClasModifPeriodesConservation = False
            _IsClasValidDureeAvecCalendrier = True
            ' All three subdivision modes start off, with empty masks and level 0. The class lets
            ' any combination be set, including more than one mode at once.
            _IsSubdUniforme = False
            _IsSubdNominative = False
            _IsSubdSpecifique = False
            _SubUniformeMasque = String.Empty
            _SubdNominativeMasque = String.Empty
            _SubdSpecifiqueMasque = String.Empty
            _SubdUniformeNiveau = 0
            _SubdNominativeNiveau = 0
            _SubdSpecifiqueNiveau = 0
            ' Stored as a Long with 0 as the starting value. The property enforces no range.
            _CalMoisDebutAnnneeFinanciere = 0
            ' These four enum-typed fields receive 0, which is the default of any enum whether or
            ' not a member is named for that value.
            _CalCalDatPhyASA = 0
            _CalCalDatPhySAI = 0
            _CalCalDatElectASA = 0
            _CalCalDatElectSAI = 0
            ' These give the character '0' once assigned to the Char fields, matching the field
            ' initializers.
            _CalTypeSaisieDateOuverture = CStr(0)
            _CalTypeSaisieDateFermeture = CStr(0)
            _CalTypeSaisieAnneeFinanciere = CStr(0)
            ' The container number and location masks start empty, and the loan delay and segment
            ' count start at 0.
            _DepMasqueNoContenant = String.Empty
            _DepMasquelocalisation = String.Empty
            _DepDelaiEmprunt = 0
            _IsDepGenererNoContenant = False
            _IsDepValiderLocalisation = False
            _DepNbreSegments = 0
            ' MasqueSequence and SequenceSeparator start empty. GetParamSequenceSeparator reads
            ' the stored separator directly and does not consult this field.
            _MasqueSequence = String.Empty
            _SequenceSeparator = String.Empty
            ' The task-related switches start off, except IsValidMainDocTask, which starts True.
            _IsManageContainer = False
            _IsModelTask = False
            _CantAddTaskOnObjet = False
            _IsAutoLockTask = False
            _IsValidMainDocTask = True
            ' The calendar number and the public body number and description start empty.
            _NumeroCalendrier = String.Empty
            _NumeroOrganismePublic = String.Empty
            _DescriptionOrganismePublic = String.Empty
            _IsSynchroWithAD = False
            _IsValidateGIDUnitAdm = False
            _IsVerrouEdition = False
            _AffichageMiniatures = False
            ' Both counters start at 0. UpdateNbrObjSuppr changes only the stored count, so
            ' NbrObjSuppr here changes only through its setter or a reload.
            _MaxObjSuppr = 0
            _NbrObjSuppr = 0
            _IsAutoBuildSendEmail = False
            ' Starts at 1 rather than 0, so the default label count is one.
            _NombreEtiquettesDefaut = 1
            _ManualRuleOnObject = False 'By default, the manual rule on object is disabled
            _IsInformationsParDepot = False
            ' The paper-side declassification values start at -1 rather than 0, like the three
            ' _ELEC fields further down.
            _DeclasConfidentASA = -1
            _DeclasConfidentAINA = -1
            _DeclasConfidentSAINA = -1
            ' Permissive security and hiding denied objects start off. GetParamsPermissiveSecurity
            ' reads the stored flag without using this instance.
            _IsManagePermissiveSecurity = False
            _HideDeniedObjects = False
            _IsUpdateDateDocument = False
            ' The CSP switch starts off, and its inbox and forms identifiers start at 0.
            _IsCspConv = False
            _CspInboxID = 0
            _CspFormsID = 0
            ' Resolution numbering starts disabled, with no static part, zero width and a next
            ' number of 0.
            _AutoGenerateResolutionNumber = False
            _ResolutionNumberStaticPart = String.Empty
            _ResolutionNumberNbrCharacter = 0
            _ResolutionNumberStaticPartIsPrefix = False
            _ResolutionNumberNextNumber = 0
            _NextNumPageMinutes = 0
            _ResolutionNumberProposedBy = False
            _ResolutionWording = String.Empty
            _StartTimeAndDuration = False
            _MunicipalCouncil = False
            _ExtractContentForm = False
            _ListMembersFormat = String.Empty
            ' The template identifiers for minutes, resolutions, schedule and diary all start at
            ' 0.
            _TemplateMinutesID = 0
            _TemplateResolutionID = 0
            _ListMembersFormatResolution = String.Empty
            _ResolutionWordingMinutes = String.Empty
            _TemplateScheduleId = 0
            ' The section, form-section and other-item style flags assigned here start False.
            _StyleSectionBold = False
            _StyleSectionUnderline = False
            _StyleSectionItalic = False
            _StyleSectionWithFormBold = False
            _StyleSectionWithFormUnderline = False
            _StyleOtherItemBold = False
            _StyleOtherItemUnderline = False
            _StyleOtherItemItalic = False
            _NewLineBeforeMasterSection = False
            ' Electronic counterparts of the Declas values, which also start at -1.
            _DeclasConfidentASA_ELEC = -1
            _DeclasConfidentAINA_ELEC = -1
            _DeclasConfidentSAINA_ELEC = -1
            _GenerateSubSectionBookmark = False
            _HideIMDFolderHomePage = False
            ' Starts True here. GetParamAutoLockModifyFile reads the stored value directly, so it
            ' can differ from this field on an instance that was not reloaded after a change.
            _AutoLockModifyFile = True
            _TemplateDiaryID = 0
            ' These default metadata values stay in effect until loaded settings replace them.
            _TitleModelMetaCSP = "TypeDocumentSéance"
            _ScheduleMetaValue = "Ordre du jour"
            _DiaryMetaValue = "Agenda"
            _ResoMetaValue = "Résolution"
            _PVMetaValue = "PV"
            _LineReturnCommentReso = False
            ' Both cross-convention identifiers, ConvIdGD and ConvIdCSP, start at 0.
            _ConvIdGD = 0
            _CreditCertifCode = String.Empty
            ' The credit certificate counter starts at 1, while ResolutionNumberNextNumber starts
            ' at 0.
            _CreditCertifNextNumber = 1
            ' With CSP_Language_1 at "Fr-CA" and CSP_Language_2 empty, GetLanguageCSPList on a
            ' fresh instance returns a list with one entry.
            _CSP_Language_1 = "Fr-CA"
            _CSP_Language_2 = String.Empty
            _IsBilingualCouncil = False
            ' Task numbering starts off, with "No seq." ready as the first-level label.
            _TaskNumberActivate = False
            _LabelForFirstLevelTask = "No seq."
            _CreditCertificateWording = String.Empty
            _CreateFactSheet = False
            _PdfPreviewFolderBookmark = False
            _SecurityOnTaskDates = False
            _AddChildTaskAfterDueDate = False
            _CloseTaskAnytime = False
            _ManageNumericCopy = False
            ' This one is a String and starts empty, unlike HideIMDFolderHomePage and
            ' HideIMDFolderAlrotoIS, which are Booleans.
            _HideIMDFolderGM = String.Empty
            _ShowFormPreview = False
            _GeneratePrincipalPoints = False
            ' The predefined reply and send e-mail texts start empty.
            _ReponseCourrielPredefini = String.Empty
            _EnvoieCourrielPredefini = String.Empty
            _ActivateFileViewer = False
            _ValidateClosingDateOpenPeriod = False
            _ConvIdCSP = 0
            _ActivateFileViewerGC = False
            _ActivateTaskModelMetadata = False
            ' Starts at 4000, the one large numeric default in the class.
            _MaxLengthTitleDocPhysique = 4000
            ' The four delegation rules are independent Booleans. Only the first starts True, and
            ' nothing in this class keeps them mutually exclusive.
            _RegleDelegation1 = True
            _RegleDelegation2 = False
            _RegleDelegation3 = False
            _RegleDelegation4 = False
            _DisableFileAddOnTask = False
            _HideIMDFolderAlrotoIS = False
            ' Classification-level sequence numbering starts on and global numbering starts off.
            ' The class does not prevent both from being True.
            _OpNoSequenceClassification = True
            _OpNoSequenceGlobal = False
            _CspInboxAfterNewFomSave = False
            _CspForceViewingBeforeApproval = False
            ' Automatic signature and the date and name-text display options start off, while
            ' AffichageSignature1 starts True and AffichageSignature2 starts False.
            _SignatureAutomatique = False
            _AfficherDate = False
            _AfficherNomTexte = False
            _AffichageSignature1 = True
            _AffichageSignature2 = False
            _CloseSubTasksOnComplete = False
            ' MFA starts off and not remembered, and its expiration is set a few lines below.
            _ActivateMFA = False
            _RememberMFA = False
            ' The MFA expiration starts at parametresDelaisMFA.UnJour until loaded settings replace
            ' it.
            _ExpirationMFA = parametresDelaisMFA.UnJour
            ' The Office 365 date validation types start at 0, like the electronic and physical
            ' ones.
            _CalCalDatObj365ASA = 0
            _CalCalDatObj365SAI = 0
            _DelegationGrantPermissions = False
            _AddAttachmentsInMergePreview = False
            _AzureADAlrotoAccountLogin = False
            _PropagatePermissiveSecurity = False
            ' The last setting assigned, and one of the eight that start True.
            _BlockEditFormInApproval = True
        End Sub

        ''' <summary>
        ''' Not cached, so the "ActiveDirectory" app setting is read on every access. The string
        ''' converts implicitly to Boolean, and a missing key or a value that fails to convert falls
        ''' into the catch and yields False.
        ''' </summary>
        Public Shared ReadOnly Property IsSecurWithActiveDirectory() As Boolean
            Get
                Try
                    ' The implicit conversion accepts "True" or "False" in any letter case, and
                    ' numeric text, where "0" gives False and any other number gives True. "Yes"
                    ' or an empty value throws and ends in the catch.
                    Return ConfigurationManager.AppSettings("ActiveDirectory")
                Catch ex As Exception
                    ' The catch takes every exception type, so a failure to read the configuration
                    ' also reads as False rather than propagating.
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Instance view of the process-wide setting. It gives the same answer for every
        ''' convention.
        ''' </summary>
        Public ReadOnly Property IsGenSecurWithActiveDirectory() As Boolean
            Get
                ' Calls the Shared getter each time, so the configuration is read on every access
                ' here too.
                Return IsSecurWithActiveDirectory
            End Get
        End Property

        ''' <summary>
        ''' One-character flag where "O" means on. Every other value, including "N", an empty string
        ''' and lowercase "o", reads as off through IsGenSecurOnConvention.
        ''' </summary>
        Private _GenSecurOnConvention As String = "N"
        ''' <summary>
        ''' The setter stores any string as given, including Nothing or lowercase text, and this
        ''' property returns it unchanged.
        ''' </summary>
        Public Property GenSecurOnConvention() As String
            Get
                Return _GenSecurOnConvention
            End Get
            Set(ByVal value As String)
                _GenSecurOnConvention = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean view of GenSecurOnConvention. A Nothing flag throws on ToString and is caught,
        ''' so it reads False. The setter always writes exactly "O" or "N".
        ''' </summary>
        Public Property IsGenSecurOnConvention() As Boolean
            Get
                Try
                    ' IIf evaluates both branches and returns an Object, which is converted back
                    ' to Boolean on return. With "O" the result is True, and with "N", "" or "o"
                    ' it is False.
                    Return IIf(GenSecurOnConvention.ToString() = "O", True, False)
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal value As Boolean)
                ' Writing True and then reading GenSecurOnConvention gives "O". Writing False
                ' gives "N", replacing whatever string was stored before.
                GenSecurOnConvention = (IIf(value, "O", "N")).ToString()
            End Set
        End Property

        ''' <summary>
        ''' One-character flag where "O" means on. It follows the same rules as
        ''' GenSecurOnConvention.
        ''' </summary>
        Private _GenSecurOnState As String = "N"
        ''' <summary>
        ''' Stored as given, with no check on length or case.
        ''' </summary>
        Public Property GenSecurOnState() As String
            Get
                Return _GenSecurOnState
            End Get
            Set(ByVal value As String)
                _GenSecurOnState = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean view of GenSecurOnState. Nothing or any value other than "O" reads False, and
        ''' the setter writes only "O" or "N".
        ''' </summary>
        Public Property IsGenSecurOnState() As Boolean
            Get
                Try
                    ' ToString on a String gives the same text, so its only effect here is to
                    ' throw on Nothing, which the catch turns into False.
                    Return IIf(GenSecurOnState.ToString() = "O", True, False)
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal value As Boolean)
                ' The IIf result is an Object holding "O" or "N", and ToString turns it back into
                ' the String the property expects.
                GenSecurOnState = (IIf(value, "O", "N")).ToString()
            End Set
        End Property

        ''' <summary>
        ''' Read once from the "CommandTimeOutSelect" app setting, with 3600 as the fallback. With
        ''' the key absent the value is 3600, with "600" it is 600, and with "abc" the conversion
        ''' throws, is swallowed, and 3600 stays.
        ''' </summary>
        Public Shared ReadOnly Property CommandTimeOutSelect As Integer
            Get
                ' No lock guards the first read. Concurrent first calls may each read the
                ' configuration, but they store the same value.
                If m_CommandTimeOutSelect = -1 Then
                    ' The default is stored before the conversion is tried, so a value that fails
                    ' to convert leaves 3600 in place rather than -1.
                    m_CommandTimeOutSelect = 3600

                    ' The key is looked up twice. This test only tells whether the key exists, and
                    ' the second lookup inside the Try supplies the text to convert.
                    If ConfigurationManager.AppSettings("CommandTimeOutSelect") IsNot Nothing Then
                        Try
                            ' The String converts implicitly to Integer. "600" gives 600 and
                            ' decimal text such as "12.6" is rounded to 13. Text beyond the
                            ' Integer range throws OverflowException, which the empty catch
                            ' absorbs, leaving 3600.
                            m_CommandTimeOutSelect = ConfigurationManager.AppSettings("CommandTimeOutSelect")
                        Catch ex As Exception

                        End Try
                    End If
                End If
                ' Later calls skip the whole block and return the stored value, so this process
                ' does not see a configuration change.
                Return m_CommandTimeOutSelect
            End Get
        End Property

        ''' <summary>
        ''' Same caching as CommandTimeOutSelect, with a fallback of 1800. With the key absent or
        ''' unconvertible the value is 1800, and with "900" it is 900.
        ''' </summary>
        Public Shared ReadOnly Property CommandTimeOutInsertUpdate As Integer
            Get
                ' Same marker test as CommandTimeOutSelect but on its own field, so the two
                ' settings are read and cached independently.
                If m_CommandTimeOutInsertUpdate = -1 Then
                    m_CommandTimeOutInsertUpdate = 1800

                    If ConfigurationManager.AppSettings("CommandTimeOutInsertUpdate") IsNot Nothing Then
                        Try
                            ' Converted the same way as CommandTimeOutSelect. A failure leaves the
                            ' 1800 assigned just above.
                            m_CommandTimeOutInsertUpdate = ConfigurationManager.AppSettings("CommandTimeOutInsertUpdate")
                        Catch ex As Exception

                        End Try
                    End If
                End If
                Return m_CommandTimeOutInsertUpdate
            End Get
        End Property

        ''' <summary>
        ''' Read once from the "HiddenRepositories" app setting. With the key absent the value is an
        ''' empty string, never Nothing.
        ''' </summary>
        Public Shared ReadOnly Property HiddenRepositories As String
            Get
                ' A plain string comparison with the "-1" marker decides whether the configuration
                ' is read.
                If m_HiddenRepositories = "-1" Then
                    ' Set before the lookup, so an absent key leaves an empty string cached and
                    ' later calls do not read the configuration again.
                    m_HiddenRepositories = String.Empty
                    If ConfigurationManager.AppSettings("HiddenRepositories") IsNot Nothing Then
                        Try
                            ' ToString on the String returns the same text. The value is stored
                            ' exactly as configured, without trimming or splitting.
                            m_HiddenRepositories = ConfigurationManager.AppSettings("HiddenRepositories").ToString()
                        Catch ex As Exception

                        End Try
                    End If
                End If
                ' Returns the raw text. This class does not split or parse it.
                Return m_HiddenRepositories
            End Get
        End Property

        ''' <summary>
        ''' Each public property below reads and writes exactly one of these fields with no checks.
        ''' Any value of the field's type can be stored, including negative counts and Nothing
        ''' strings.
        ''' </summary>
        Private _IdParametres As Long = 0
        Private _IdConvention As Long = 0
        Private _GenDureeConservation As Long = 0
        Private _IsGenAffichageDuVolume As Boolean = False
        Private _IsGenSecurOnWorkflow As Boolean = False
        Private _IsGenSecurOnUniteAdm As Boolean = False
        Private _IsGenSecurOnObject As Boolean = False
        Private _IsGenSecurWithConfidentiality As Boolean = False
        Private _ClasMasqueCodeClassification As String = ""
        Private _IsClasValidCodeAvecPlan As Boolean = True
        Private _IsClasGenererTitrePlan As Boolean = False
        Private _IsClasGenererTitrePlanNiv1 As Boolean = False
        Private _IsClasGenererTitrePlanNiv2 As Boolean = False
        Private _IsActivationNoSeqDossierPhysique As Boolean = False
        Private _IsActivationNoSeqDossierGID As Boolean = False
        Private _IsActivationNoSeqFichier As Boolean = False
        Private _IsClasModifPeriodesConservation As Boolean = False
        Private _IsClasValidDureeAvecCalendrier As Boolean = True
        Private _IsSubdUniforme As Boolean = False
        Private _IsSubdNominative As Boolean = False
        Private _IsSubdSpecifique As Boolean = False
        Private _SubUniformeMasque As String = ""
        Private _SubdNominativeMasque As String = ""
        Private _SubdSpecifiqueMasque As String = ""
        Private _SubdUniformeNiveau As Long = 0
        Private _SubdNominativeNiveau As Long = 0
        Private _SubdSpecifiqueNiveau As Long = 0
        Private _CalMoisDebutAnnneeFinanciere As Long = 0
        ''' <summary>
        ''' The two physical-folder fields use parametresdateValidationDossierPhysique. The
        ''' electronic and Office 365 fields use ParametresDateValidationTypes.
        ''' </summary>
        Private _CalCalDatPhyASA As parametresdateValidationDossierPhysique = 0
        Private _CalCalDatPhySAI As parametresdateValidationDossierPhysique = 0
        Private _CalCalDatElectASA As ParametresDateValidationTypes = 0
        Private _CalCalDatElectSAI As ParametresDateValidationTypes = 0
        ''' <summary>
        ''' CStr(0) is the string "0", so these three start as the character '0', not Chr(0).
        ''' </summary>
        Private _CalTypeSaisieDateOuverture As Char = CStr(0)
        Private _CalTypeSaisieDateFermeture As Char = CStr(0)
        Private _CalTypeSaisieAnneeFinanciere As Char = CStr(0)
        Private _DepMasqueNoContenant As String = ""
        Private _DepMasquelocalisation As String = ""
        Private _DepDelaiEmprunt As Long = 0
        Private _IsDepGenererNoContenant As Boolean = False
        Private _IsDepValiderLocalisation As Boolean = False
        Private _DepNbreSegments As Long = 0
        Private _MasqueSequence As String = ""
        Private _SequenceSeparator As String = ""
        Private _IsManageContainer As Boolean = False
        Private _IsModelTask As Boolean = False
        Private _CantAddTaskOnObjet As Boolean = False
        Private _IsAutoLockTask As Boolean = False
        Private _IsValidMainDocTask As Boolean = True
        ''' <summary>
        ''' Not assigned in the constructor and has no initializer, so it starts False as the
        ''' Boolean default.
        ''' </summary>
        Private _IsMustHaveOpenCloseDate As Boolean
        Private _NumeroCalendrier As String = ""
        Private _NumeroOrganismePublic As String = ""
        Private _DescriptionOrganismePublic As String = ""
        Private _IsSynchroWithAD As Boolean = False
        Private _IsValidateGIDUnitAdm As Boolean = False
        Private _IsVerrouEdition As Boolean = False
        Private _AffichageMiniatures As Boolean = False
        Private _MaxObjSuppr As Long = 0
        Private _NbrObjSuppr As Long = 0
        Private _IsAutoBuildSendEmail As Boolean = False
        ''' <summary>
        ''' The only Long field initialized to 1 besides _CreditCertifNextNumber.
        ''' </summary>
        Private _NombreEtiquettesDefaut As Long = 1
        Private _ManualRuleOnObject As Boolean = False 'By default, the manual rule on object is disabled
        Private _IsInformationsParDepot As Boolean = False
        ''' <summary>
        ''' Six Declas fields start at -1, three here and three with the _ELEC suffix. Every other
        ''' Long field starts at 0 or a positive value.
        ''' </summary>
        Private _DeclasConfidentASA As Long = -1
        Private _DeclasConfidentAINA As Long = -1
        Private _DeclasConfidentSAINA As Long = -1
        Private _IsManagePermissiveSecurity As Boolean = False
        Private _HideDeniedObjects As Boolean = False
        Private _IsUpdateDateDocument As Boolean = False
        Private _IsCspConv As Boolean = False
        Private _CspInboxID As Long = 0
        Private _CspFormsID As Long = 0
        Private _AutoGenerateResolutionNumber As Boolean = False
        Private _ResolutionNumberStaticPart As String = String.Empty
        Private _ResolutionNumberNbrCharacter As Long = 0
        Private _ResolutionNumberStaticPartIsPrefix As Boolean = False
        ''' <summary>
        ''' Starts at 0 while _CreditCertifNextNumber starts at 1. UpdateNextResolutionNumber writes
        ''' the stored counter without changing this field.
        ''' </summary>
        Private _ResolutionNumberNextNumber As Long = 0
        Private _NextNumPageMinutes As Long = 0
        Private _ResolutionNumberProposedBy As Boolean = False
        Private _ResolutionWording As String = String.Empty
        Private _StartTimeAndDuration As Boolean = False
        Private _MunicipalCouncil As Boolean = False
        Private _ExtractContentForm As Boolean = False
        Private _ListMembersFormat As String = String.Empty
        Private _TemplateMinutesID As Long = 0
        Private _TemplateResolutionID As Long = 0
        Private _ListMembersFormatResolution As String = String.Empty
        Private _ResolutionWordingMinutes As String = String.Empty
        Private _TemplateScheduleId As Long = 0
        Private _StyleSectionBold As Boolean = False
        Private _StyleSectionUnderline As Boolean = False
        Private _StyleSectionItalic As Boolean = False
        Private _StyleSectionWithFormBold As Boolean = False
        Private _StyleSectionWithFormUnderline As Boolean = False
        ''' <summary>
        ''' The only style flag the constructor does not reset. It relies on this initializer for
        ''' False.
        ''' </summary>
        Private _StyleSectionWithFormItalic As Boolean = False
        Private _StyleOtherItemBold As Boolean = False
        Private _StyleOtherItemUnderline As Boolean = False
        Private _StyleOtherItemItalic As Boolean = False
        Private _NewLineBeforeMasterSection As Boolean = False
        Private _DeclasConfidentASA_ELEC As Long = -1
        Private _DeclasConfidentAINA_ELEC As Long = -1
        Private _DeclasConfidentSAINA_ELEC As Long = -1
        Private _GenerateSubSectionBookmark As Boolean = False
        Private _HideIMDFolderHomePage As Boolean = False
        Private _AutoLockModifyFile As Boolean = True
        Private _TemplateDiaryID As Long = 0
        ''' <summary>
        ''' These five metadata strings start with fixed text rather than empty, and the constructor
        ''' assigns the same text again.
        ''' </summary>
        Private _TitleModelMetaCSP As String = "TypeDocumentSéance"
        Private _ScheduleMetaValue As String = "Ordre du jour"
        Private _DiaryMetaValue As String = "Agenda"
        Private _ResoMetaValue As String = "Résolution"
        Private _PVMetaValue As String = "PV"
        Private _LineReturnCommentReso As Boolean = False
        Private _ConvIdGD As Long = 0
        Private _CreditCertifCode As String = String.Empty
        Private _CreditCertifNextNumber As Long = 1
        Private _CSP_Language_1 As String = "Fr-CA"
        Private _CSP_Language_2 As String = String.Empty
        Private _IsBilingualCouncil As Boolean = False
        Private _TaskNumberActivate As Boolean = False
        Private _LabelForFirstLevelTask As String = "No seq."
        Private _CreditCertificateWording As String = String.Empty
        Private _CreateFactSheet As Boolean = False
        Private _PdfPreviewFolderBookmark As Boolean = False
        Private _SecurityOnTaskDates As Boolean = False
        Private _AddChildTaskAfterDueDate As Boolean = False
        Private _CloseTaskAnytime As Boolean = False
        Private _ManageNumericCopy As Boolean = False
        Private _HideIMDFolderGM As String = String.Empty
        Private _ShowFormPreview As Boolean = False
        Private _GeneratePrincipalPoints As Boolean = False
        Private _ReponseCourrielPredefini As String = String.Empty
        Private _EnvoieCourrielPredefini As String = String.Empty
        Private _ActivateFileViewer As Boolean = False
        Private _ValidateClosingDateOpenPeriod As Boolean = False
        Private _ConvIdCSP As Long = 0
        Private _ActivateFileViewerGC As Boolean = False
        Private _ActivateTaskModelMetadata As Boolean = False
        Private _MaxLengthTitleDocPhysique As Long = 4000
        Private _RegleDelegation1 As Boolean = True
        Private _RegleDelegation2 As Boolean = False
        Private _RegleDelegation3 As Boolean = False
        Private _RegleDelegation4 As Boolean = False
        Private _DisableFileAddOnTask As Boolean = False
        Private _HideIMDFolderAlrotoIS As Boolean = False
        Private _OpNoSequenceClassification As Boolean = True
        Private _OpNoSequenceGlobal As Boolean = False
        Private _CspInboxAfterNewFomSave As Boolean = False
        Private _CspForceViewingBeforeApproval As Boolean = False
        Private _SignatureAutomatique As Boolean = False
        Private _AfficherDate As Boolean = False
        Private _AfficherNomTexte As Boolean = False
        Private _AffichageSignature1 As Boolean = True
        Private _AffichageSignature2 As Boolean = False
        Private _CloseSubTasksOnComplete As Boolean = False
        Private _ActivateMFA As Boolean = False
        Private _RememberMFA As Boolean = False
        ''' <summary>
        ''' Initialized from the named member UnJour rather than 0, unlike the other enum-typed
        ''' fields.
        ''' </summary>
        Private _ExpirationMFA As parametresDelaisMFA = parametresDelaisMFA.UnJour
        Private _CalCalDatObj365ASA As ParametresDateValidationTypes = 0
        Private _CalCalDatObj365SAI As ParametresDateValidationTypes = 0
        Private _DelegationGrantPermissions As Boolean = False
        Private _AddAttachmentsInMergePreview As Boolean = False
        Private _AzureADAlrotoAccountLogin As Boolean = False
        Private _PropagatePermissiveSecurity As Boolean = False
        Private _BlockEditFormInApproval As Boolean = True

        ''' <summary>
        ''' Set by whoever fills the instance. No member of this class derives or checks it.
        ''' </summary>
        Public Property IdParametres() As Long
            Get
                Return _IdParametres
            End Get
            Set(ByVal Value As Long)
                _IdParametres = Value
            End Set
        End Property

        ''' <summary>
        ''' The Shared methods take their convention as a parameter and never read this property, so
        ''' passing IdConvention to them is up to the caller.
        ''' </summary>
        Public Property IdConvention() As Long
            Get
                Return _IdConvention
            End Get
            Set(ByVal Value As Long)
                _IdConvention = Value
            End Set
        End Property

        Public Property GenDureeConservation() As Long
            Get
                Return _GenDureeConservation
            End Get
            Set(ByVal Value As Long)
                _GenDureeConservation = Value
            End Set
        End Property

        Public Property IsGenAffichageDuVolume() As Boolean
            Get
                Return _IsGenAffichageDuVolume
            End Get
            Set(ByVal Value As Boolean)
                _IsGenAffichageDuVolume = Value
            End Set
        End Property

        Public Property IsGenSecurOnWorkflow() As Boolean
            Get
                Return _IsGenSecurOnWorkflow
            End Get
            Set(ByVal Value As Boolean)
                _IsGenSecurOnWorkflow = Value
            End Set
        End Property

        Public Property IsGenSecurOnUniteAdm() As Boolean
            Get
                Return _IsGenSecurOnUniteAdm
            End Get
            Set(ByVal Value As Boolean)
                _IsGenSecurOnUniteAdm = Value
            End Set
        End Property

        Public Property IsGenSecurOnObject() As Boolean
            Get
                Return _IsGenSecurOnObject
            End Get
            Set(ByVal Value As Boolean)
                _IsGenSecurOnObject = Value
            End Set
        End Property

        Public Property IsGenSecurWithConfidentiality() As Boolean
            Get
                Return _IsGenSecurWithConfidentiality
            End Get
            Set(ByVal Value As Boolean)
                _IsGenSecurWithConfidentiality = Value
            End Set
        End Property

        ''' <summary>
        ''' Mask text stored as given. This class does not validate it against any format.
        ''' </summary>
        Public Property ClasMasqueCodeClassification() As String
            Get
                Return _ClasMasqueCodeClassification
            End Get
            Set(ByVal Value As String)
                _ClasMasqueCodeClassification = Value
            End Set
        End Property

        Public Property IsClasValidCodeAvecPlan() As Boolean
            Get
                Return _IsClasValidCodeAvecPlan
            End Get
            Set(ByVal Value As Boolean)
                _IsClasValidCodeAvecPlan = Value
            End Set
        End Property

        Public Property IsClasGenererTitrePlan() As Boolean
            Get
                Return _IsClasGenererTitrePlan
            End Get
            Set(ByVal Value As Boolean)
                _IsClasGenererTitrePlan = Value
            End Set
        End Property

        Public Property IsClasGenererTitrePlanNiv1() As Boolean
            Get
                Return _IsClasGenererTitrePlanNiv1
            End Get
            Set(ByVal Value As Boolean)
                _IsClasGenererTitrePlanNiv1 = Value
            End Set
        End Property

        Public Property IsClasGenererTitrePlanNiv2() As Boolean
            Get
                Return _IsClasGenererTitrePlanNiv2
            End Get
            Set(ByVal Value As Boolean)
                _IsClasGenererTitrePlanNiv2 = Value
            End Set
        End Property

        Public Property IsActivationNoSeqDossierPhysique() As Boolean
            Get
                Return _IsActivationNoSeqDossierPhysique
            End Get
            Set(ByVal Value As Boolean)
                _IsActivationNoSeqDossierPhysique = Value
            End Set
        End Property

        Public Property IsActivationNoSeqDossierGID() As Boolean
            Get
                Return _IsActivationNoSeqDossierGID
            End Get
            Set(ByVal Value As Boolean)
                _IsActivationNoSeqDossierGID = Value
            End Set
        End Property

        Public Property IsActivationNoSeqFichier() As Boolean
            Get
                Return _IsActivationNoSeqFichier
            End Get
            Set(ByVal Value As Boolean)
                _IsActivationNoSeqFichier = Value
            End Set
        End Property

        Public Property IsClasModifPeriodesConservation() As Boolean
            Get
                Return _IsClasModifPeriodesConservation
            End Get
            Set(ByVal Value As Boolean)
                _IsClasModifPeriodesConservation = Value
            End Set
        End Property

        Public Property IsClasValidDureeAvecCalendrier() As Boolean
            Get
                Return _IsClasValidDureeAvecCalendrier
            End Get
            Set(ByVal Value As Boolean)
                _IsClasValidDureeAvecCalendrier = Value
            End Set
        End Property

        Public Property IsSubdUniforme() As Boolean
            Get
                Return _IsSubdUniforme
            End Get
            Set(ByVal Value As Boolean)
                _IsSubdUniforme = Value
            End Set
        End Property

        Public Property IsSubdNominative() As Boolean
            Get
                Return _IsSubdNominative
            End Get
            Set(ByVal Value As Boolean)
                _IsSubdNominative = Value
            End Set
        End Property

        Public Property IsSubdSpecifique() As Boolean
            Get
                Return _IsSubdSpecifique
            End Get
            Set(ByVal Value As Boolean)
                _IsSubdSpecifique = Value
            End Set
        End Property

        Public Property SubUniformeMasque() As String
            Get
                Return _SubUniformeMasque
            End Get
            Set(ByVal Value As String)
                _SubUniformeMasque = Value
            End Set
        End Property

        Public Property SubdNominativeMasque() As String
            Get
                Return _SubdNominativeMasque
            End Get
            Set(ByVal Value As String)
                _SubdNominativeMasque = Value
            End Set
        End Property

        Public Property SubdSpecifiqueMasque() As String
            Get
                Return _SubdSpecifiqueMasque
            End Get
            Set(ByVal Value As String)
                _SubdSpecifiqueMasque = Value
            End Set
        End Property

        Public Property SubdUniformeNiveau() As Long
            Get
                Return _SubdUniformeNiveau
            End Get
            Set(ByVal Value As Long)
                _SubdUniformeNiveau = Value
            End Set
        End Property

        Public Property SubdNominativeNiveau() As Long
            Get
                Return _SubdNominativeNiveau
            End Get
            Set(ByVal Value As Long)
                _SubdNominativeNiveau = Value
            End Set
        End Property

        Public Property SubdSpecifiqueNiveau() As Long
            Get
                Return _SubdSpecifiqueNiveau
            End Get
            Set(ByVal Value As Long)
                _SubdSpecifiqueNiveau = Value
            End Set
        End Property

        ''' <summary>
        ''' No range check, so 0, 13 or a negative number is stored as given.
        ''' </summary>
        Public Property CalMoisDebutAnnneeFinanciere() As Long
            Get
                Return _CalMoisDebutAnnneeFinanciere
            End Get
            Set(ByVal Value As Long)
                _CalMoisDebutAnnneeFinanciere = Value
            End Set
        End Property

        ''' <summary>
        ''' Typed as parametresdateValidationDossierPhysique. Any integer converted to that enum can
        ''' be stored, whether or not it is a defined member.
        ''' </summary>
        Public Property CalCalDatPhyASA() As parametresdateValidationDossierPhysique
            Get
                Return _CalCalDatPhyASA
            End Get
            Set(ByVal Value As parametresdateValidationDossierPhysique)
                _CalCalDatPhyASA = Value
            End Set
        End Property

        Public Property CalCalDatPhySAI() As parametresdateValidationDossierPhysique
            Get
                Return _CalCalDatPhySAI
            End Get
            Set(ByVal Value As parametresdateValidationDossierPhysique)
                _CalCalDatPhySAI = Value
            End Set
        End Property

        Public Property CalCalDatElectASA() As ParametresDateValidationTypes
            Get
                Return _CalCalDatElectASA
            End Get
            Set(ByVal Value As ParametresDateValidationTypes)
                _CalCalDatElectASA = Value
            End Set
        End Property

        Public Property CalCalDatElectSAI() As ParametresDateValidationTypes
            Get
                Return _CalCalDatElectSAI
            End Get
            Set(ByVal Value As ParametresDateValidationTypes)
                _CalCalDatElectSAI = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds one Char. A String assigned through implicit conversion keeps only its first
        ''' character, so "AB" stores 'A'.
        ''' </summary>
        Public Property CalTypeSaisieDateOuverture() As Char
            Get
                Return _CalTypeSaisieDateOuverture
            End Get
            Set(ByVal Value As Char)
                _CalTypeSaisieDateOuverture = Value
            End Set
        End Property

        Public Property CalTypeSaisieDateFermeture() As Char
            Get
                Return _CalTypeSaisieDateFermeture
            End Get
            Set(ByVal Value As Char)
                _CalTypeSaisieDateFermeture = Value
            End Set
        End Property

        Public Property CalTypeSaisieAnneeFinanciere() As Char
            Get
                Return _CalTypeSaisieAnneeFinanciere
            End Get
            Set(ByVal Value As Char)
                _CalTypeSaisieAnneeFinanciere = Value
            End Set
        End Property

        Public Property DepMasqueNoContenant() As String
            Get
                Return _DepMasqueNoContenant
            End Get
            Set(ByVal Value As String)
                _DepMasqueNoContenant = Value
            End Set
        End Property

        Public Property DepMasquelocalisation() As String
            Get
                Return _DepMasquelocalisation
            End Get
            Set(ByVal Value As String)
                _DepMasquelocalisation = Value
            End Set
        End Property

        Public Property DepDelaiEmprunt() As Long
            Get
                Return _DepDelaiEmprunt
            End Get
            Set(ByVal Value As Long)
                _DepDelaiEmprunt = Value
            End Set
        End Property

        Public Property IsDepGenererNoContenant() As Boolean
            Get
                Return _IsDepGenererNoContenant
            End Get
            Set(ByVal Value As Boolean)
                _IsDepGenererNoContenant = Value
            End Set
        End Property

        Public Property IsDepValiderLocalisation() As Boolean
            Get
                Return _IsDepValiderLocalisation
            End Get
            Set(ByVal Value As Boolean)
                _IsDepValiderLocalisation = Value
            End Set
        End Property

        Public Property DepNbreSegments() As Long
            Get
                Return _DepNbreSegments
            End Get
            Set(ByVal Value As Long)
                _DepNbreSegments = Value
            End Set
        End Property

        ''' <summary>
        ''' Mask text for sequences, stored as given. Nothing in this class applies it or joins it
        ''' with SequenceSeparator.
        ''' </summary>
        Public Property MasqueSequence() As String
            Get
                Return _MasqueSequence
            End Get
            Set(ByVal Value As String)
                _MasqueSequence = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds the separator on a loaded instance. GetParamSequenceSeparator returns the stored
        ''' separator for a convention without going through this property.
        ''' </summary>
        Public Property SequenceSeparator() As String
            Get
                Return _SequenceSeparator
            End Get
            Set(ByVal Value As String)
                _SequenceSeparator = Value
            End Set
        End Property

        Public Property IsManageContainer() As Boolean
            Get
                Return _IsManageContainer
            End Get
            Set(ByVal Value As Boolean)
                _IsManageContainer = Value
            End Set
        End Property

        Public Property IsModelTask() As Boolean
            Get
                Return _IsModelTask
            End Get
            Set(ByVal Value As Boolean)
                _IsModelTask = Value
            End Set
        End Property

        Public Property CantAddTaskOnObjet() As Boolean
            Get
                Return _CantAddTaskOnObjet
            End Get
            Set(ByVal Value As Boolean)
                _CantAddTaskOnObjet = Value
            End Set
        End Property

        Public Property IsAutoLockTask() As Boolean
            Get
                Return _IsAutoLockTask
            End Get
            Set(ByVal Value As Boolean)
                _IsAutoLockTask = Value
            End Set
        End Property

        Public Property IsValidMainDocTask() As Boolean
            Get
                Return _IsValidMainDocTask
            End Get
            Set(ByVal Value As Boolean)
                _IsValidMainDocTask = Value
            End Set
        End Property

        Public Property IsMustHaveOpenCloseDate() As Boolean
            Get
                Return _IsMustHaveOpenCloseDate
            End Get
            Set(ByVal Value As Boolean)
                _IsMustHaveOpenCloseDate = Value
            End Set
        End Property

        Public Property NumeroCalendrier() As String
            Get
                Return _NumeroCalendrier
            End Get
            Set(ByVal Value As String)
                _NumeroCalendrier = Value
            End Set
        End Property

        Public Property NumeroOrganismePublic() As String
            Get
                Return _NumeroOrganismePublic
            End Get
            Set(ByVal Value As String)
                _NumeroOrganismePublic = Value
            End Set
        End Property

        Public Property DescriptionOrganismePublic() As String
            Get
                Return _DescriptionOrganismePublic
            End Get
            Set(ByVal Value As String)
                _DescriptionOrganismePublic = Value
            End Set
        End Property

        Public Property IsSynchroWithAD() As Boolean
            Get
                Return _IsSynchroWithAD
            End Get
            Set(ByVal Value As Boolean)
                _IsSynchroWithAD = Value
            End Set
        End Property

        ''' <summary>
        ''' A per-instance value. GetParamIsValidateGIDUnitAdm reads a separate application-wide
        ''' entry with no convention, so the two can disagree.
        ''' </summary>
        Public Property IsValidateGIDUnitAdm() As Boolean
            Get
                Return _IsValidateGIDUnitAdm
            End Get
            Set(ByVal Value As Boolean)
                _IsValidateGIDUnitAdm = Value
            End Set
        End Property

        Public Property IsVerrouEdition() As Boolean
            Get
                Return _IsVerrouEdition
            End Get
            Set(ByVal Value As Boolean)
                _IsVerrouEdition = Value
            End Set
        End Property

        Public Property AffichageMiniatures() As Boolean
            Get
                Return _AffichageMiniatures
            End Get
            Set(ByVal Value As Boolean)
                _AffichageMiniatures = Value
            End Set
        End Property

        ''' <summary>
        ''' No member of this class compares it with NbrObjSuppr.
        ''' </summary>
        Public Property MaxObjSuppr() As Long
            Get
                Return _MaxObjSuppr
            End Get
            Set(ByVal Value As Long)
                _MaxObjSuppr = Value
            End Set
        End Property

        Public Property NbrObjSuppr() As Long
            Get
                Return _NbrObjSuppr
            End Get
            Set(ByVal Value As Long)
                _NbrObjSuppr = Value
            End Set
        End Property

        Public Property IsAutoBuildSendEmail() As Boolean
            Get
                Return _IsAutoBuildSendEmail
            End Get
            Set(ByVal Value As Boolean)
                _IsAutoBuildSendEmail = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 1, and the setter also accepts 0 or negative counts.
        ''' </summary>
        Public Property NombreEtiquettesDefaut() As Long
            Get
                Return _NombreEtiquettesDefaut
            End Get
            Set(ByVal Value As Long)
                _NombreEtiquettesDefaut = Value
            End Set
        End Property

        Public Property ManualRuleOnObject() As Boolean
            Get
                Return _ManualRuleOnObject
            End Get
            Set(ByVal Value As Boolean)
                _ManualRuleOnObject = Value
            End Set
        End Property

        Public Property IsInformationsParDepot() As Boolean
            Get
                Return _IsInformationsParDepot
            End Get
            Set(ByVal Value As Boolean)
                _IsInformationsParDepot = Value
            End Set
        End Property

        ''' <summary>
        ''' -1 is the starting value for all three paper-side values, and the setter accepts any
        ''' Long.
        ''' </summary>
        Public Property DeclasConfidentASA() As Long
            Get
                Return _DeclasConfidentASA
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentASA = value
            End Set
        End Property

        Public Property DeclasConfidentAINA() As Long
            Get
                Return _DeclasConfidentAINA
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentAINA = value
            End Set
        End Property

        Public Property DeclasConfidentSAINA() As Long
            Get
                Return _DeclasConfidentSAINA
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentSAINA = value
            End Set
        End Property

        ''' <summary>
        ''' The instance copy of the flag. GetParamsPermissiveSecurity reads it from storage, so it
        ''' can return a different value after a change.
        ''' </summary>
        Public Property IsManagePermissiveSecurity() As Boolean
            Get
                Return _IsManagePermissiveSecurity
            End Get
            Set(ByVal value As Boolean)
                _IsManagePermissiveSecurity = value
            End Set
        End Property

        Public Property HideDeniedObjects() As Boolean
            Get
                Return _HideDeniedObjects
            End Get
            Set(ByVal value As Boolean)
                _HideDeniedObjects = value
            End Set
        End Property

        Public Property IsUpdateDateDocument() As Boolean
            Get
                Return _IsUpdateDateDocument
            End Get
            Set(ByVal value As Boolean)
                _IsUpdateDateDocument = value
            End Set
        End Property

        ''' <summary>
        ''' The instance copy. GetParamIsCspConv asks the DAL for the stored flag of a given
        ''' convention instead.
        ''' </summary>
        Public Property IsCspConv() As Boolean
            Get
                Return _IsCspConv
            End Get
            Set(ByVal value As Boolean)
                _IsCspConv = value
            End Set
        End Property

        Public Property CspInboxID() As Long
            Get
                Return _CspInboxID
            End Get
            Set(ByVal value As Long)
                _CspInboxID = value
            End Set
        End Property

        Public Property CspFormsID() As Long
            Get
                Return _CspFormsID
            End Get
            Set(ByVal value As Long)
                _CspFormsID = value
            End Set
        End Property

        ''' <summary>
        ''' A plain flag. The numbering itself is described by ResolutionNumberStaticPart,
        ''' ResolutionNumberNbrCharacter, ResolutionNumberStaticPartIsPrefix and
        ''' ResolutionNumberNextNumber, which this class stores but never combines.
        ''' </summary>
        Public Property AutoGenerateResolutionNumber() As Boolean
            Get
                Return _AutoGenerateResolutionNumber
            End Get
            Set(ByVal value As Boolean)
                _AutoGenerateResolutionNumber = value
            End Set
        End Property

        Public Property ResolutionNumberStaticPart() As String
            Get
                Return _ResolutionNumberStaticPart
            End Get
            Set(ByVal value As String)
                _ResolutionNumberStaticPart = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as given. This class does not pad or truncate numbers to this width.
        ''' </summary>
        Public Property ResolutionNumberNbrCharacter() As Long
            Get
                Return _ResolutionNumberNbrCharacter
            End Get
            Set(ByVal value As Long)
                _ResolutionNumberNbrCharacter = value
            End Set
        End Property

        Public Property ResolutionNumberStaticPartIsPrefix() As Boolean
            Get
                Return _ResolutionNumberStaticPartIsPrefix
            End Get
            Set(ByVal value As Boolean)
                _ResolutionNumberStaticPartIsPrefix = value
            End Set
        End Property

        Public Property ResolutionNumberNextNumber() As Long
            Get
                Return _ResolutionNumberNextNumber
            End Get
            Set(ByVal value As Long)
                _ResolutionNumberNextNumber = value
            End Set
        End Property

        Public Property NextNumPageMinutes() As Long
            Get
                Return _NextNumPageMinutes
            End Get
            Set(ByVal value As Long)
                _NextNumPageMinutes = value
            End Set
        End Property

        Public Property ResolutionNumberProposedBy() As Boolean
            Get
                Return _ResolutionNumberProposedBy
            End Get
            Set(ByVal value As Boolean)
                _ResolutionNumberProposedBy = value
            End Set
        End Property

        Public Property ResolutionWording() As String
            Get
                Return _ResolutionWording
            End Get
            Set(ByVal value As String)
                _ResolutionWording = value
            End Set
        End Property

        Public Property StartTimeAndDuration() As Boolean
            Get
                Return _StartTimeAndDuration
            End Get
            Set(ByVal value As Boolean)
                _StartTimeAndDuration = value
            End Set
        End Property

        Public Property MunicipalCouncil() As Boolean
            Get
                Return _MunicipalCouncil
            End Get
            Set(ByVal value As Boolean)
                _MunicipalCouncil = value
            End Set
        End Property

        ''' <summary>
        ''' GetParamExtractContentForm reads the same setting from storage for a convention without
        ''' loading an instance.
        ''' </summary>
        Public Property ExtractContentForm() As Boolean
            Get
                Return _ExtractContentForm
            End Get
            Set(ByVal value As Boolean)
                _ExtractContentForm = value
            End Set
        End Property

        Public Property ListMembersFormat() As String
            Get
                Return _ListMembersFormat
            End Get
            Set(ByVal value As String)
                _ListMembersFormat = value
            End Set
        End Property

        ''' <summary>
        ''' The template identifiers are plain Longs. 0 is their starting value, and nothing here
        ''' checks that a template exists.
        ''' </summary>
        Public Property TemplateMinutesID() As Long
            Get
                Return _TemplateMinutesID
            End Get
            Set(ByVal value As Long)
                _TemplateMinutesID = value
            End Set
        End Property

        Public Property TemplateResolutionID() As Long
            Get
                Return _TemplateResolutionID
            End Get
            Set(ByVal value As Long)
                _TemplateResolutionID = value
            End Set
        End Property

        Public Property ListMembersFormatResolution() As String
            Get
                Return _ListMembersFormatResolution
            End Get
            Set(ByVal value As String)
                _ListMembersFormatResolution = value
            End Set
        End Property

        Public Property ResolutionWordingMinutes() As String
            Get
                Return _ResolutionWordingMinutes
            End Get
            Set(ByVal value As String)
                _ResolutionWordingMinutes = value
            End Set
        End Property

        Public Property TemplateScheduleId() As Long
            Get
                Return _TemplateScheduleId
            End Get
            Set(ByVal value As Long)
                _TemplateScheduleId = value
            End Set
        End Property

        Public Property StyleSectionBold() As Boolean
            Get
                Return _StyleSectionBold
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionBold = value
            End Set
        End Property

        Public Property StyleSectionUnderline() As Boolean
            Get
                Return _StyleSectionUnderline
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionUnderline = value
            End Set
        End Property

        Public Property StyleSectionItalic() As Boolean
            Get
                Return _StyleSectionItalic
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionItalic = value
            End Set
        End Property

        Public Property StyleSectionWithFormBold() As Boolean
            Get
                Return _StyleSectionWithFormBold
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionWithFormBold = value
            End Set
        End Property

        Public Property StyleSectionWithFormUnderline() As Boolean
            Get
                Return _StyleSectionWithFormUnderline
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionWithFormUnderline = value
            End Set
        End Property

        Public Property StyleSectionWithFormItalic() As Boolean
            Get
                Return _StyleSectionWithFormItalic
            End Get
            Set(ByVal value As Boolean)
                _StyleSectionWithFormItalic = value
            End Set
        End Property

        Public Property StyleOtherItemBold() As Boolean
            Get
                Return _StyleOtherItemBold
            End Get
            Set(ByVal value As Boolean)
                _StyleOtherItemBold = value
            End Set
        End Property

        Public Property StyleOtherItemUnderline() As Boolean
            Get
                Return _StyleOtherItemUnderline
            End Get
            Set(ByVal value As Boolean)
                _StyleOtherItemUnderline = value
            End Set
        End Property

        Public Property StyleOtherItemItalic() As Boolean
            Get
                Return _StyleOtherItemItalic
            End Get
            Set(ByVal value As Boolean)
                _StyleOtherItemItalic = value
            End Set
        End Property

        Public Property NewLineBeforeMasterSection() As Boolean
            Get
                Return _NewLineBeforeMasterSection
            End Get
            Set(ByVal value As Boolean)
                _NewLineBeforeMasterSection = value
            End Set
        End Property

        Public Property DeclasConfidentASA_ELEC() As Long
            Get
                Return _DeclasConfidentASA_ELEC
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentASA_ELEC = value
            End Set
        End Property

        Public Property DeclasConfidentAINA_ELEC() As Long
            Get
                Return _DeclasConfidentAINA_ELEC
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentAINA_ELEC = value
            End Set
        End Property

        Public Property DeclasConfidentSAINA_ELEC() As Long
            Get
                Return _DeclasConfidentSAINA_ELEC
            End Get
            Set(ByVal value As Long)
                _DeclasConfidentSAINA_ELEC = value
            End Set
        End Property

        Public Property GenerateSubSectionBookmark() As Boolean
            Get
                Return _GenerateSubSectionBookmark
            End Get
            Set(ByVal value As Boolean)
                _GenerateSubSectionBookmark = value
            End Set
        End Property

        Public Property HideIMDFolderHomePage() As Boolean
            Get
                Return _HideIMDFolderHomePage
            End Get
            Set(ByVal value As Boolean)
                _HideIMDFolderHomePage = value
            End Set
        End Property

        Public Property AutoLockModifyFile() As Boolean
            Get
                Return _AutoLockModifyFile
            End Get
            Set(ByVal value As Boolean)
                _AutoLockModifyFile = value
            End Set
        End Property

        Public Property TemplateDiaryID() As Long
            Get
                Return _TemplateDiaryID
            End Get
            Set(ByVal value As Long)
                _TemplateDiaryID = value
            End Set
        End Property

        Public Property TitleModelMetaCSP() As String
            Get
                Return _TitleModelMetaCSP
            End Get
            Set(ByVal value As String)
                _TitleModelMetaCSP = value
            End Set
        End Property

        Public Property ScheduleMetaValue() As String
            Get
                Return _ScheduleMetaValue
            End Get
            Set(ByVal value As String)
                _ScheduleMetaValue = value
            End Set
        End Property

        Public Property DiaryMetaValue() As String
            Get
                Return _DiaryMetaValue
            End Get
            Set(ByVal value As String)
                _DiaryMetaValue = value
            End Set
        End Property

        Public Property ResoMetaValue() As String
            Get
                Return _ResoMetaValue
            End Get
            Set(ByVal value As String)
                _ResoMetaValue = value
            End Set
        End Property

        Public Property PVMetaValue() As String
            Get
                Return _PVMetaValue
            End Get
            Set(ByVal value As String)
                _PVMetaValue = value
            End Set
        End Property

        ''' <summary>
        ''' GetParamLineReturnCommentReso reads the stored setting through the DAL member named
        ''' GetLineReturnCommentReso.
        ''' </summary>
        Public Property LineReturnCommentReso() As Boolean
            Get
                Return _LineReturnCommentReso
            End Get
            Set(ByVal value As Boolean)
                _LineReturnCommentReso = value
            End Set
        End Property

        Public Property ConvIdGD() As Long
            Get
                Return _ConvIdGD
            End Get
            Set(ByVal value As Long)
                _ConvIdGD = value
            End Set
        End Property

        Public Property CreditCertifCode() As String
            Get
                Return _CreditCertifCode
            End Get
            Set(ByVal value As String)
                _CreditCertifCode = value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 1. GetNextNumberCreditCertificate asks the DAL for the stored next number and
        ''' does not read this property.
        ''' </summary>
        Public Property CreditCertifNextNumber() As Long
            Get
                Return _CreditCertifNextNumber
            End Get
            Set(ByVal value As Long)
                _CreditCertifNextNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The first form language. When it is empty, GetLanguageCSPList returns an empty list
        ''' whatever CSP_Language_2 holds.
        ''' </summary>
        Public Property CSP_Language_1() As String
            Get
                Return _CSP_Language_1
            End Get
            Set(ByVal value As String)
                _CSP_Language_1 = value
            End Set
        End Property

        ''' <summary>
        ''' The second form language. It is listed only when CSP_Language_1 is set and the two
        ''' values differ.
        ''' </summary>
        Public Property CSP_Language_2() As String
            Get
                Return _CSP_Language_2
            End Get
            Set(ByVal value As String)
                _CSP_Language_2 = value
            End Set
        End Property

        Public Property IsBilingualCouncil() As Boolean
            Get
                Return _IsBilingualCouncil
            End Get
            Set(ByVal value As Boolean)
                _IsBilingualCouncil = value
            End Set
        End Property

        Public Property TaskNumberActivate() As Boolean
            Get
                Return _TaskNumberActivate
            End Get
            Set(ByVal value As Boolean)
                _TaskNumberActivate = value
            End Set
        End Property

        Public Property LabelForFirstLevelTask() As String
            Get
                Return _LabelForFirstLevelTask
            End Get
            Set(ByVal value As String)
                _LabelForFirstLevelTask = value
            End Set
        End Property

        Public Property CreditCertificateWording() As String
            Get
                Return _CreditCertificateWording
            End Get
            Set(ByVal value As String)
                _CreditCertificateWording = value
            End Set
        End Property

        ''' <summary>
        ''' GetCreateFactSheet returns the stored flag for a convention and does not consult this
        ''' instance.
        ''' </summary>
        Public Property CreateFactSheet() As Boolean
            Get
                Return _CreateFactSheet
            End Get
            Set(ByVal value As Boolean)
                _CreateFactSheet = value
            End Set
        End Property

        Public Property PdfPreviewFolderBookmark() As Boolean
            Get
                Return _PdfPreviewFolderBookmark
            End Get
            Set(ByVal value As Boolean)
                _PdfPreviewFolderBookmark = value
            End Set
        End Property

        Public Property SecurityOnTaskDates() As Boolean
            Get
                Return _SecurityOnTaskDates
            End Get
            Set(ByVal value As Boolean)
                _SecurityOnTaskDates = value
            End Set
        End Property

        Public Property AddChildTaskAfterDueDate() As Boolean
            Get
                Return _AddChildTaskAfterDueDate
            End Get
            Set(ByVal value As Boolean)
                _AddChildTaskAfterDueDate = value
            End Set
        End Property

        Public Property CloseTaskAnytime() As Boolean
            Get
                Return _CloseTaskAnytime
            End Get
            Set(ByVal value As Boolean)
                _CloseTaskAnytime = value
            End Set
        End Property

        Public Property ManageNumericCopy() As Boolean
            Get
                Return _ManageNumericCopy
            End Get
            Set(ByVal value As Boolean)
                _ManageNumericCopy = value
            End Set
        End Property

        Public Property HideIMDFolderGM() As String
            Get
                Return _HideIMDFolderGM
            End Get
            Set(ByVal value As String)
                _HideIMDFolderGM = value
            End Set
        End Property

        Public Property ShowFormPreview() As Boolean
            Get
                Return _ShowFormPreview
            End Get
            Set(ByVal value As Boolean)
                _ShowFormPreview = value
            End Set
        End Property

        Public Property GeneratePrincipalPoints() As Boolean
            Get
                Return _GeneratePrincipalPoints
            End Get
            Set(ByVal value As Boolean)
                _GeneratePrincipalPoints = value
            End Set
        End Property

        Public Property ReponseCourrielPredefini() As String
            Get
                Return _ReponseCourrielPredefini
            End Get
            Set(ByVal value As String)
                _ReponseCourrielPredefini = value
            End Set
        End Property

        Public Property EnvoieCourrielPredefini() As String
            Get
                Return _EnvoieCourrielPredefini
            End Get
            Set(ByVal value As String)
                _EnvoieCourrielPredefini = value
            End Set
        End Property

        Public Property ActivateFileViewer() As Boolean
            Get
                Return _ActivateFileViewer
            End Get
            Set(ByVal value As Boolean)
                _ActivateFileViewer = value
            End Set
        End Property

        Public Property ValidateClosingDateOpenPeriod() As Boolean
            Get
                Return _ValidateClosingDateOpenPeriod
            End Get
            Set(ByVal value As Boolean)
                _ValidateClosingDateOpenPeriod = value
            End Set
        End Property

        Public Property ConvIdCSP() As Long
            Get
                Return _ConvIdCSP
            End Get
            Set(ByVal value As Long)
                _ConvIdCSP = value
            End Set
        End Property

        Public Property ActivateFileViewerGC() As Boolean
            Get
                Return _ActivateFileViewerGC
            End Get
            Set(ByVal value As Boolean)
                _ActivateFileViewerGC = value
            End Set
        End Property

        Public Property ActivateTaskModelMetadata() As Boolean
            Get
                Return _ActivateTaskModelMetadata
            End Get
            Set(ByVal value As Boolean)
                _ActivateTaskModelMetadata = value
            End Set
        End Property

        Public Property MaxLengthTitleDocPhysique() As Long
            Get
                Return _MaxLengthTitleDocPhysique
            End Get
            Set(ByVal value As Long)
                _MaxLengthTitleDocPhysique = value
            End Set
        End Property

        Public Property RegleDelegation1() As Boolean
            Get
                Return _RegleDelegation1
            End Get
            Set(ByVal value As Boolean)
                _RegleDelegation1 = value
            End Set
        End Property

        Public Property RegleDelegation2() As Boolean
            Get
                Return _RegleDelegation2
            End Get
            Set(ByVal value As Boolean)
                _RegleDelegation2 = value
            End Set
        End Property

        Public Property RegleDelegation3() As Boolean
            Get
                Return _RegleDelegation3
            End Get
            Set(ByVal value As Boolean)
                _RegleDelegation3 = value
            End Set
        End Property

        Public Property RegleDelegation4() As Boolean
            Get
                Return _RegleDelegation4
            End Get
            Set(ByVal value As Boolean)
                _RegleDelegation4 = value
            End Set
        End Property

        Public Property DisableFileAddOnTask() As Boolean
            Get
                Return _DisableFileAddOnTask
            End Get
            Set(ByVal value As Boolean)
                _DisableFileAddOnTask = value
            End Set
        End Property

        Public Property HideIMDFolderAlrotoIS() As Boolean
            Get
                Return _HideIMDFolderAlrotoIS
            End Get
            Set(ByVal value As Boolean)
                _HideIMDFolderAlrotoIS = value
            End Set
        End Property

        ''' <summary>
        ''' OpNoSequenceClassification and OpNoSequenceGlobal are separate flags, and setting one
        ''' does not clear the other.
        ''' </summary>
        Public Property OpNoSequenceClassification() As Boolean
            Get
                Return _OpNoSequenceClassification
            End Get
            Set(ByVal value As Boolean)
                _OpNoSequenceClassification = value
            End Set
        End Property

        Public Property OpNoSequenceGlobal() As Boolean
            Get
                Return _OpNoSequenceGlobal
            End Get
            Set(ByVal value As Boolean)
                _OpNoSequenceGlobal = value
            End Set
        End Property
        Public Property CspInboxAfterNewFomSave() As Boolean
            Get
                Return _CspInboxAfterNewFomSave
            End Get
            Set(ByVal value As Boolean)
                _CspInboxAfterNewFomSave = value
            End Set
        End Property
        Public Property CspForceViewingBeforeApproval() As Boolean
            Get
                Return _CspForceViewingBeforeApproval
            End Get
            Set(ByVal value As Boolean)
                _CspForceViewingBeforeApproval = value
            End Set
        End Property

        Public Property SignatureAutomatique() As Boolean
            Get
                Return _SignatureAutomatique
            End Get
            Set(ByVal value As Boolean)
                _SignatureAutomatique = value
            End Set
        End Property

        Public Property AfficherDate() As Boolean
            Get
                Return _AfficherDate
            End Get
            Set(ByVal value As Boolean)
                _AfficherDate = value
            End Set
        End Property

        Public Property AfficherNomTexte() As Boolean
            Get
                Return _AfficherNomTexte
            End Get
            Set(ByVal value As Boolean)
                _AfficherNomTexte = value
            End Set
        End Property

        Public Property AffichageSignature1() As Boolean
            Get
                Return _AffichageSignature1
            End Get
            Set(ByVal value As Boolean)
                _AffichageSignature1 = value
            End Set
        End Property

        Public Property AffichageSignature2() As Boolean
            Get
                Return _AffichageSignature2
            End Get
            Set(ByVal value As Boolean)
                _AffichageSignature2 = value
            End Set
        End Property

        Public Property CloseSubTasksOnComplete() As Boolean
            Get
                Return _CloseSubTasksOnComplete
            End Get
            Set(ByVal value As Boolean)
                _CloseSubTasksOnComplete = value
            End Set
        End Property

        ''' <summary>
        ''' A per-convention copy. GetParamActiveMFA reads an application-wide "MFA" entry with no
        ''' convention.
        ''' </summary>
        Public Property ActivateMFA() As Boolean
            Get
                Return _ActivateMFA
            End Get
            Set(ByVal value As Boolean)
                _ActivateMFA = value
            End Set
        End Property

        Public Property RememberMFA() As Boolean
            Get
                Return _RememberMFA
            End Get
            Set(ByVal value As Boolean)
                _RememberMFA = value
            End Set
        End Property

        ''' <summary>
        ''' Any parametresDelaisMFA value can be stored, whether or not it is a defined member.
        ''' </summary>
        Public Property ExpirationMFA() As parametresDelaisMFA
            Get
                Return _ExpirationMFA
            End Get
            Set(ByVal value As parametresDelaisMFA)
                _ExpirationMFA = value
            End Set
        End Property
        ''' <summary>
        ''' Same enum type as the electronic date validation settings, starting at 0.
        ''' </summary>
        Public Property CalCalDatObj365ASA() As ParametresDateValidationTypes
            Get
                Return _CalCalDatObj365ASA
            End Get
            Set(ByVal Value As ParametresDateValidationTypes)
                _CalCalDatObj365ASA = Value
            End Set
        End Property
        Public Property CalCalDatObj365SAI() As ParametresDateValidationTypes
            Get
                Return _CalCalDatObj365SAI
            End Get
            Set(ByVal Value As ParametresDateValidationTypes)
                _CalCalDatObj365SAI = Value
            End Set
        End Property

        Public Property DelegationGrantPermissions As Boolean
            Get
                Return _DelegationGrantPermissions
            End Get
            Set(value As Boolean)
                _DelegationGrantPermissions = value
            End Set
        End Property

        Public Property AddAttachmentsInMergePreview As Boolean
            Get
                Return _AddAttachmentsInMergePreview
            End Get
            Set(value As Boolean)
                _AddAttachmentsInMergePreview = value
            End Set
        End Property

        ''' <summary>
        ''' GetParamAzureADAlrotoAccountLogin reads the application-wide "AZUREAD" entry instead of
        ''' this field.
        ''' </summary>
        Public Property AzureADAlrotoAccountLogin As Boolean
            Get
                Return _AzureADAlrotoAccountLogin
            End Get
            Set(value As Boolean)
                _AzureADAlrotoAccountLogin = value
            End Set
        End Property

        Public Property PropagatePermissiveSecurity As Boolean
            Get
                Return _PropagatePermissiveSecurity
            End Get
            Set(value As Boolean)
                _PropagatePermissiveSecurity = value
            End Set
        End Property

        ''' <summary>
        ''' Starts True, one of the eight settings whose default is on.
        ''' </summary>
        Public Property BlockEditFormInApproval As Boolean
            Get
                Return _BlockEditFormInApproval
            End Get
            Set(value As Boolean)
                _BlockEditFormInApproval = value
            End Set
        End Property

        ''' <summary>
        ''' Throws on every call, so this entity is never saved through the GEDEntite Save path. The
        ''' Shared Update methods below write single values instead.
        ''' </summary>
        Public Overrides Sub Save(ByVal oSessionDal As DALSession)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Throws on every call. No member of this class removes stored settings.
        ''' </summary>
        Public Overrides Sub Delete(ByVal oSessionDal As DALSession)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Loads the full settings of one convention. This method keeps no cache, so every call
        ''' goes through the DAL.
        ''' </summary>
        Public Shared Function GetParameters(ByVal objSession As DALSession, ByVal idConvention As Long) As Parametres
            ' Whatever ObtenirParametreSelonConvention returns is handed back unchanged. No
            ' defaults are applied and IdConvention is not set here.
            Return ObtenirIParametresDal(objSession).ObtenirParametreSelonConvention(idConvention)
        End Function

        ''' <summary>
        ''' DirectCast throws InvalidCastException if the object registered under "Parametres" does
        ''' not implement IParametresDAL.
        ''' </summary>
        Private Shared Function ObtenirIParametresDal(ByVal objSession As DALSession) As IParametresDAL
            ' Every DAL call in this class goes through here with the key "Parametres". If the
            ' factory returns Nothing, DirectCast passes it through, and the member call that
            ' follows throws NullReferenceException.
            Return DirectCast(DALFactory.GetDAL(objSession, "Parametres"), IParametresDAL)
        End Function

        ''' <summary>
        ''' Writes through the DAL only. Parametres instances already loaded keep their old
        ''' NbrObjSuppr until reloaded through GetParameters. Incr is not checked here.
        ''' </summary>
        Public Shared Sub UpdateNbrObjSuppr(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal Incr As Integer)
            ObtenirIParametresDal(objSession).UpdateNbrObjSuppr(idConvention, Incr)
        End Sub

        ''' <summary>
        ''' Persists the counter through the DAL. It does not touch ResolutionNumberNextNumber on
        ''' any loaded instance.
        ''' </summary>
        Public Shared Sub UpdateNextResolutionNumber(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal NextResolutionNumber As Long)
            ' NextResolutionNumber is passed as given. No comparison with the current stored
            ' number happens here.
            ObtenirIParametresDal(objSession).UpdateNextResolutionNumber(idConvention, NextResolutionNumber)
        End Sub

        ''' <summary>
        ''' Persists through the DAL only. Loaded instances keep their old
        ''' ResolutionNumberStaticPart.
        ''' </summary>
        Public Shared Sub UpdateResolutionNumberStaticPart(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal resolutionNumberStaticPart As String)
            ObtenirIParametresDal(objSession).UpdateResolutionNumberStaticPart(idConvention, resolutionNumberStaticPart)
        End Sub

        ''' <summary>
        ''' No property of this class holds the council session number. The value goes to the DAL as
        ''' a String and is not kept here.
        ''' </summary>
        Public Shared Sub UpdateCouncilSessionNumber(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal CouncilSessionNumber As String)
            ObtenirIParametresDal(objSession).UpdateCouncilSessionNumber(idConvention, CouncilSessionNumber)
        End Sub

        Public Shared Function GetParamSequenceSeparator(ByVal objSession As DALSession, ByVal idConvention As Long) As String
            ' A single-setting read, where the DAL answers for the given idConvention without
            ' building a Parametres.
            Return ObtenirIParametresDal(objSession).GetParamSequenceSeparator(idConvention)
        End Function

        Public Shared Function GetParamAutoLockModifyFile(ByVal objSession As DALSession, ByVal idConvention As Long) As Boolean
            ' The same single-setting pattern, for AutoLockModifyFile.
            Return ObtenirIParametresDal(objSession).GetParamAutoLockModifyFile(idConvention)
        End Function

        ''' <summary>
        ''' These getters read application-wide values by group and key, with no convention. The
        ''' literal group and key strings must match the stored entries.
        ''' </summary>
        Public Shared Function GetParamAffichageMiniature(ByVal objSession As DALSession) As Boolean
            ' Unrelated to the AffichageMiniatures property of a loaded instance. This getter
            ' reads the shared configuration directly each time.
            Return SetBooleanFromChar(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("Gestion", "Miniatures photos", objSession))
        End Function

        Public Shared Function GetParamIsValidateGIDUnitAdm(ByVal objSession As DALSession) As Boolean
            ' Uses group "Dossier GID" and key "Validate unit adm". The result comes from
            ' SetBooleanFromChar on the stored value, as in the other Boolean getters of this
            ' group.
            Return SetBooleanFromChar(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("Dossier GID", "Validate unit adm", objSession))
        End Function

        Public Shared Function GetParamActiveMFA(ByVal objSession As DALSession) As Boolean
            ' The two MFA switches share the "MFA" group and differ only in key, "Activate" and
            ' "Remember".
            Return SetBooleanFromChar(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("MFA", "Activate", objSession))
        End Function

        Public Shared Function GetParamRememberMFA(ByVal objSession As DALSession) As Boolean
            Return SetBooleanFromChar(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("MFA", "Remember", objSession))
        End Function

        ''' <summary>
        ''' CInt runs on the stored string, and the integer is then taken as a parametresDelaisMFA.
        ''' A non-numeric value throws InvalidCastException. A number not defined in the enum is
        ''' returned as is, because enum conversion does not check membership.
        ''' </summary>
        Public Shared Function GetParamExpirationMFA(ByVal objSession As DALSession) As parametresDelaisMFA
            ' Unlike the Boolean MFA getters, this one does not go through SetBooleanFromChar.
            Return CInt(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("MFA", "Expiration", objSession))
        End Function

        Public Shared Function GetParamAzureADAlrotoAccountLogin(ByVal objSession As DALSession) As Boolean
            ' Application-wide like the MFA getters. The per-instance AzureADAlrotoAccountLogin is
            ' not consulted.
            Return SetBooleanFromChar(GALMEZA.Weldarex.AlroTo.Commun.Config.ObtenirValeurParGroupeCle("AZUREAD", "Activate loging with AlroTo account", objSession))
        End Function

        ''' <summary>
        ''' Reads this single flag through the DAL, without loading the full settings.
        ''' </summary>
        Public Shared Function GetParamIsCspConv(ByVal objSession As DALSession, ByVal idConvention As Long) As Boolean
            Return ObtenirIParametresDal(objSession).GetParamIsCspConv(idConvention)
        End Function

        ''' <summary>
        ''' isManagePermissiveSecurity is passed ByRef, so the DAL call can overwrite the caller's
        ''' variable as well as return a value.
        ''' </summary>
        Public Shared Function GetParamsPermissiveSecurity(ByVal objSession As DALSession, ByVal idConvention As Long, ByRef isManagePermissiveSecurity As Boolean) As Boolean
            ' Both the return value and the ByRef argument come from the DAL. This wrapper adds
            ' nothing and stores neither on an instance.
            Return ObtenirIParametresDal(objSession).GetParamsPermissiveSecurity(idConvention, isManagePermissiveSecurity)
        End Function

        Public Shared Function GetParamExtractContentForm(ByVal objSession As DALSession, ByVal idConvention As Long) As Boolean
            Return ObtenirIParametresDal(objSession).GetParamExtractContentForm(idConvention)
        End Function

        Public Shared Function GetParamLineReturnCommentReso(ByVal objSession As DALSession, ByVal idConvention As Long) As Boolean
            ' The wrapper name and the DAL member name differ: this calls
            ' GetLineReturnCommentReso.
            Return ObtenirIParametresDal(objSession).GetLineReturnCommentReso(idConvention)
        End Function

        Public Shared Function HasCspConvInBD(ByVal objSession As DALSession) As Boolean
            ' Takes no convention, so the question put to the DAL concerns the store as a whole.
            Return ObtenirIParametresDal(objSession).HasCspConvInBD()
        End Function

        Public Shared Function GetNextNumberCreditCertificate(ByVal objSession As DALSession, ByVal idConvention As Long) As Long
            ' Returns whatever the DAL reports for the convention. This call does not update
            ' CreditCertifNextNumber on loaded instances.
            Return ObtenirIParametresDal(objSession).GetNextNumberCreditCertificate(idConvention)
        End Function

        ''' <summary>
        ''' Builds the list of form languages from CSP_Language_1 and CSP_Language_2, in that order.
        ''' With "Fr-CA" and "" the list has one entry, and with "Fr-CA" and "En-CA" it has two.
        ''' With "" and "En-CA" the list is empty, and with "Fr-CA" and "Fr-CA" it has one.
        ''' </summary>
        Public Function GetLanguageCSPList() As LangueList
            ' A new list is built on each call, so a caller can change it without affecting later
            ' calls.
            Dim languageList As New LangueList

            ' IsNullOrEmpty treats a space as present, so " " would be passed to Langue.GetLangage
            ' and listed.
            If Not String.IsNullOrEmpty(CSP_Language_1) Then
                ' Each entry pairs the result of Langue.GetLangage with the raw code it came from.
                Dim cspLang1 As New Langue(Langue.GetLangage(CSP_Language_1), CSP_Language_1)
                languageList.Add(cspLang1)
            End If

            ' The second language is added only alongside a first one and only when the two
            ' differ, so it never appears alone or twice.
            If Not String.IsNullOrEmpty(CSP_Language_2) AndAlso Not String.IsNullOrEmpty(CSP_Language_1) AndAlso CSP_Language_1 <> CSP_Language_2 Then
                Dim cspLang2 As New Langue(Langue.GetLangage(CSP_Language_2), CSP_Language_2)
                languageList.Add(cspLang2)
            End If

            ' Never Nothing. The list is empty when CSP_Language_1 is empty or Nothing.
            Return languageList
        End Function

        Public Shared Function GetCreateFactSheet(ByVal objSession As DALSession, ByVal idConvention As Long) As Boolean
            ' Reads the stored flag for the convention. CreateFactSheet on loaded instances is not
            ' consulted.
            Return ObtenirIParametresDal(objSession).GetCreateFactSheet(idConvention)
        End Function

#Region "dispose"


        ''' <summary>
        ''' The class holds no unmanaged state. Dispose only suppresses finalization, and repeated
        ''' calls have no further effect.
        ''' </summary>
        Public Sub [Dispose]() Implements IDisposable.Dispose
            ' SuppressFinalize only affects a finalizer, and this class declares no Finalize.
            ' Disposing leaves every property readable.
            System.GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
