' Declares the report queries that return DossierPhysiqueReportEntity rows: listings, labels and
' binder labels, several themed reports, task-driven reports, transfer slips, counts and an Excel
' export. Each member takes a DALSession and the convention id first. Filters are mostly de/a
' pairs. Several members sort by a Long tri or typeTri, while GetDossierPhysiqueLabel sorts by a
' sortColumn string.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Namespace DAL
Public Interface IDossierPhysiqueReportEntityDAL
#Region "Methodes"

    ''' <summary>
    ''' dateOuvDe and dateOuvA are Date values, so they cannot be Nothing. unitAdmin is a single
    ''' string passed alongside the UnitAdmList of ids.
    ''' </summary>
    Function GetDossierPhysiqueListeRapport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String, ByVal de As String, ByVal a As String, ByVal seqDe As String, ByVal seqA As String, ByVal etat As String(), ByVal unitAdmin As String, ByVal dateOuvDe As Date, ByVal dateOuvA As Date, ByVal UnitAdmList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)
    ''' <summary>
    ''' Has the most filters of the label queries: code and sequence pairs, creation and
    ''' modification date bounds, several display flags passed as strings, selectionMult with Choix,
    ''' AnneeDossierRepetitif and etat.
    ''' </summary>
    Function GetDossierPhysiqueLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal Codede As String, ByVal Codea As String, ByVal seqDe As String, ByVal seqA As String, ByVal dateCreationDe As Date, ByVal dateCreationA As Date, ByVal dateModificationDe As Date, ByVal dateModificationA As Date, ByVal affVolume As String, ByVal affTitrePlan As String, ByVal affTitrePlanNiv1 As String, ByVal affTitrePlanNiv2 As String, ByVal LabelPosition As Integer, ByVal UnitAdmList As List(Of Long), ByVal selectionMult As List(Of String), ByVal Choix As String, ByVal AnneeDossierRepetitif As Integer, ByVal etat As String(), ByVal sortColumn As String) As List(Of DossierPhysiqueReportEntity)
    ''' <summary>
    ''' A reduced form of GetDossierPhysiqueLabel that keeps the code and sequence pairs, affVolume,
    ''' UnitAdmList, selectionMult, Choix, etat and LabelPosition, but drops the date bounds and the
    ''' sort argument.
    ''' </summary>
    Function GetDossierPhysiqueLabelBinder(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal Codede As String, ByVal Codea As String, ByVal seqDe As String, ByVal seqA As String, ByVal affVolume As String, ByVal UnitAdmList As List(Of Long), ByVal selectionMult As List(Of String), ByVal Choix As String, ByVal etat As String(), ByVal LabelPosition As Integer) As List(Of DossierPhysiqueReportEntity)


    Function GetDossiersIconographiques(ByVal osession As DALSession, ByVal idconvention As Long,
                                ByVal deCote As String, ByVal aCote As String,
                                ByVal UnitAdmList As List(Of Long)) As List(Of DossierPhysiqueReportEntity)

    ''' <summary>
    ''' Deliberation dates arrive as strings, not Date. There is no UnitAdmList; a deUA/aUA string
    ''' pair is passed instead.
    ''' </summary>
    Function GetDossiersDeliberationProcesVerbaux(ByVal oSession As DALSession, ByVal idConvention As Long,
                                          ByVal deUA As String, ByVal aUA As String,
                                          ByVal deCote As String, ByVal aCote As String,
                                          ByVal deAvis As String, ByVal aAvis As String,
                                          ByVal deDescripteur As String, ByVal aDescripteur As String,
                                          ByVal deDateDeliberation As String, ByVal aDateDeliberation As String,
                                          ByVal deIdentificateur As String, ByVal aIdentificateur As String,
                                          ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)
    Function GetReferencesBibliographiques(ByVal osession As DALSession, ByVal idconvention As Long,
                                           ByVal typeTri As Long, ByVal deAuteur As String,
                                           ByVal aAuteur As String, ByVal DeTitre As String,
                                           ByVal ATitre As String, ByVal DeAdrBiblio As String,
                                           ByVal AAdrBiblio As String) As List(Of DossierPhysiqueReportEntity)
    Function GetDossiersCatalographiques(ByVal osession As DALSession, ByVal idconvention As Long,
                                         ByVal typeTri As Long, ByVal DeTitre As String,
                                         ByVal ATitre As String, ByVal DeAuteur As String, ByVal AAuteur As String,
                                         ByVal DeAnAcquisPubli As String, ByVal AAnAcquisPubli As String, ByVal DeCote As String, ByVal ACote As String) As List(Of DossierPhysiqueReportEntity)

    ''' <summary>
    ''' GetCorrespondances and GetAvisRelance both take TraitementParGestionTaches, a list of task
    ''' ids and a taskNumberActivate flag, in addition to their ordinary filters.
    ''' </summary>
    Function GetCorrespondances(ByVal osession As DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal idconvention As Long, ByVal deTitre As String, ByVal aTitre As String, ByVal deCodeClass As String, ByVal aCodeClass As String, ByVal deSeq As String, ByVal aSeq As String, ByVal etat As String(), ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long), ByVal tri As Long, ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity)

    ''' <summary>
    ''' Filters by one user (typeUsager, IdUsager, IdUsagerFonction), a task type, a Date range and
    ''' a single administrative unit id rather than a list.
    ''' </summary>
    Function GetAvisRelance(ByVal osession As DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal idconvention As Long, ByVal typeUsager As String, ByVal IdUsager As Long, ByVal IdUsagerFonction As Long, ByVal typeTache As String, ByVal dateDe As Date, ByVal dateA As Date, ByVal idUniteAdm As Long, ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity)


    ''' <summary>
    ''' params is passed ByVal here, so the implementation cannot replace the caller's variable,
    ''' unlike the ByRef params of GetBordereauTransfert in the container report interface.
    ''' </summary>
    Function GetBordereauTransfertCDSA(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoBoite As String, ByVal aNoBoite As String, ByVal etat As String(), ByVal idUniteAdm As Long, ByVal params As Parametres) As List(Of DossierPhysiqueReportEntity)    'Bordereau de transfert aux archives institutionnelles (Num 20)

    ''' <summary>
    ''' Takes one NoBoite instead of a de/a pair, and returns a List of report rows rather than a
    ''' number.
    ''' </summary>
    Function GetNbrDossiersPhysiques(ByVal osession As DALSession, ByVal idconvention As Long, ByVal NoBoite As String, ByVal etat As String(), ByVal idUniteAdm As Long) As List(Of DossierPhysiqueReportEntity)

    ''' <summary>
    ''' Selects rows by an explicit id list rather than by range filters, with tri as the only other
    ''' option.
    ''' </summary>
    Function GetDossierPhysiqueExportExcel(ByVal oSession As DALSession,
                                               ByVal idConvention As Long, ByVal idList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)

#End Region
End Interface
End Namespace
