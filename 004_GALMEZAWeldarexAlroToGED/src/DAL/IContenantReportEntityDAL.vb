' Declares the data-access contract that builds ContenantReportEntity rows for container reports
' and labels. Each member takes a DALSession first and the convention id second. Filters then
' follow, mostly as de/a pairs of strings or dates, String arrays for multi-valued choices, and on
' most members a List(Of Long) of administrative unit ids. Results come back as a plain List,
' except from GetSerieContenantReport and GetArchivesImprimees, which return a
' SortableBindingList. GetBordereauTransfert is the only member that takes its session and its
' Parametres ByRef, so it can replace the caller's variables.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' -----------------------------------------------------------------------------
''' Project	 : GED.DAL
''' Class	 : IContenantReportEntityDAL
''' -----------------------------------------------------------------------------
Namespace DAL
''' <summary>
''' The date filters are Date, not Nullable(Of Date), so a caller cannot pass Nothing to mean "no
''' bound". An unassigned Date arrives as Date.MinValue, and how that value is read is left to the
''' implementation.
''' </summary>
Public Interface IContenantReportEntityDAL
#Region "Méthodes"
    ''' <summary>
    ''' Takes a single de/a text pair with typeRapport. Because etat is an array, several states can
    ''' be requested in one call, and unitAdmList carries administrative unit ids.
    ''' </summary>
    Function GetContenantReport(ByVal oSession As DALSession, ByVal idConvention As Long,
                                ByVal typeRapport As String, ByVal de As String,
                                ByVal a As String, ByVal etat As String(),
                                ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity)

    ''' <summary>
    ''' Has the widest filter set in this interface: text pairs for number, description and
    ''' conservation address; single strings for the rules and document type; four Date bounds;
    ''' three String arrays; a version string; and a Long tri. The result is a SortableBindingList,
    ''' so a bound grid can sort it.
    ''' </summary>
    Function GetSerieContenantReport(ByVal oSession As DALSession, ByVal idConvention As Long,
                                     ByVal deNoContenant As String, ByVal aNoContenant As String,
                                     ByVal deDescription As String, ByVal aDescription As String,
                                     ByVal deAdrConservation As String, ByVal aAdrConservation As String,
                                     ByVal RegleConservation As String,
                                     ByVal AutreRegle As String,
                                     ByVal TypeDocument As String,
                                     ByVal deDateOuverture As Date, ByVal aDateOuverture As Date,
                                     ByVal deDateDisposition As Date, ByVal aDateDisposition As Date,
                                     ByVal etat As String(),
                                     ByVal serieContenant As String(),
                                     ByVal disposition As String(),
                                     ByVal version As String,
                                     ByVal unitAdmList As List(Of Long),
                                     ByVal tri As Long) As SortableBindingList(Of ContenantReportEntity)

    ''' <summary>
    ''' GetContenuSommaireLabelReport on the next line has the same signature minus the deAdr/aAdr
    ''' pair. Both return ContenantReportEntity rows and take a LabelPosition integer.
    ''' </summary>
    Function GetContenantLabelReport(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal ucDateCreationDe As Date, ByVal ucDateCreationA As Date, ByVal LabelPosition As Integer, ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity)
    Function GetContenuSommaireLabelReport(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal ucDateCreationDe As Date, ByVal ucDateCreationA As Date, ByVal LabelPosition As Integer, ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity)


    ' 6 juillet 2016 - Ajustement bordereau transfert
    ''' <remarks>
    '''     Le paramètre params (page, nbrItemByPage, nbrItemTotalCount) sert à la pagination.
    ''' </remarks>
    Function GetBordereauTransfert(ByRef osession As DALSession, ByVal reportType As String, ByVal idconvention As Long,
                                   ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal RegleConservation As String,
                                   ByVal TypeDocument As String, ByVal AutreRegle As String, ByVal ucDateTraitementPrevueDe As Date, ByVal ucDateTraitementPrevueA As Date,
                                   ByVal ucDateTraitementReelleDe As Date, ByVal ucDateTraitementReelleA As Date, ByVal etat() As String,
                                   ByVal statut() As String, ByVal disposition() As String, ByVal unitAdmList As List(Of Long),
                                   ByVal nbrItemsByPage As Int16, ByRef params As Parametres) As List(Of ContenantReportEntity)
    ''' <summary>
    ''' GetContratsAEcheance and GetContratsAMicrofilmer on the next line have identical parameter
    ''' lists. Unlike most members here, neither takes an administrative unit list.
    ''' </summary>
    Function GetContratsAEcheance(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal statut() As String) As List(Of ContenantReportEntity)
    Function GetContratsAMicrofilmer(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal statut() As String) As List(Of ContenantReportEntity)
    ''' <summary>
    ''' Takes ten de/a pairs, from container number through descripteur, plus typeTri, UnitAdmList
    ''' and a statut array. VB matches positional arguments only by type, so two adjacent strings
    ''' can be swapped without a compile error; named arguments guard against that.
    ''' </summary>
    Function GetDescriptionDocumentFonds(ByVal osession As DALSession, ByVal idconvention As Long, ByVal typeTri As Long, ByVal denocontenant As String, ByVal anocontenant As String, ByVal deCote As String, ByVal aCote As String, ByVal deDateOuverture As Date, ByVal aDateOuverture As Date, ByVal deDateFermeture As Date, ByVal aDateFermeture As Date, ByVal deTitreDateCollation As String, ByVal aTitreDateCollation As String, ByVal dePorteeContenu As String, ByVal aPorteeContenu As String, ByVal deNotes As String, ByVal aNotes As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String, ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal deDescripteur As String, ByVal aDescripteur As String, ByVal UnitAdmList As List(Of Long), ByVal statut() As String) As List(Of ContenantReportEntity)
    ''' <summary>
    ''' Follows the GetDescriptionDocumentFonds pattern: typeTri, then ten de/a string pairs from
    ''' container number through dimension, then UnitAdmList and statut. It adds typeRapport and
    ''' returns a SortableBindingList.
    ''' </summary>
    Function GetArchivesImprimees(ByVal osession As DALSession, ByVal idconvention As Long, ByVal typeRapport As String, ByVal typeTri As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deCote As String, ByVal aCote As String, ByVal deCoteMicrofilm As String, ByVal aCoteMicrofilm As String, ByVal deAuteur As String, ByVal aAuteur As String, ByVal deTitre As String, ByVal aTitre As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String, ByVal deSigleCours As String, ByVal aSigleCours As String, ByVal deOrganisme As String, ByVal aOrganisme As String, ByVal deAnneePublication As String, ByVal aAnneePublication As String, ByVal deDimension As String, ByVal aDimension As String, ByVal UnitAdmList As List(Of Long), ByVal statut() As String) As SortableBindingList(Of ContenantReportEntity)

#End Region
End Interface
End Namespace
