' Models a storage container as a GED object that keeps its identifiers, dates, state and status
' and persists itself through the container DAL. Related data (contents, calendars, parameters,
' extended location, depot) is loaded only when Load builds a FieldReference, and References stays
' Nothing until then. Each read of DateExtreme rebuilds the year range from that loaded content.
' Save creates or updates the row, logs an event, stores creation history and asks for indexing.
' Delete removes the children first and gathers their failures, and only then deletes the
' container and sends a removal command.
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Text
Imports System.Web.Security
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Reporting
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class Contenant
    Inherits GEDObjet

    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' States of a container, numbered 0 to 4. EtatCourantShort depends on SHORTETAT using the same
    ''' numbers, and setting DETRUIT through EtatCourant clears the extended location.
    ''' </summary>
    Public Enum ETAT
        ARCHIVES = 4
        DETRUIT = 3
        ACTIF = 2
        SEMI_ACTIF = 1
        INACTIF = 0
    End Enum

    ''' <summary>
    ''' Short codes that match ETAT value for value (H=4 with ARCHIVES, D=3 with DETRUIT, and so
    ''' on), so a plain cast converts between the two.
    ''' </summary>
    Public Enum SHORTETAT
        H = 4
        D = 3
        A = 2
        SA = 1
        INA = 0
    End Enum

    ''' <summary>
    ''' Where the container currently is. ChercherStatuts has display text only for the first three
    ''' values, so AVecPhysique gets an empty label in the creation history.
    ''' </summary>
    Public Enum STATUT
        EN_ENTREPOT = 0
        EN_ENTREPOT_EXTERN = 1
        EN_TRANSIT = 2
        ''' <summary>Containers holding physical records (the Oracle DAL's down-grading search filters on it).</summary>
        AVecPhysique = 3
    End Enum

    ''' <summary>
    ''' Chooses which content list the date-range calculation and Delete work on: summary lines or
    ''' detailed physical folders.
    ''' </summary>
    Public Enum TYPECONTENU
        SOMMAIRE = 0 'Représente le type du contenu Sommaire
        DETAILLE = 1 'Représente le type du contenu Détaillé 
    End Enum

    Private m_noContenant As String
    Private m_idTypeDeContenant As Long
    Private m_typeContenu As TYPECONTENU
    Private m_statut As STATUT
    Private m_etat As ETAT
    Private m_disposition As Long
    Private m_dispositionPrevu As Date
    Private m_dateTransfert As Date
    Private m_dateReel As Date
    ''' <summary>
    ''' Year range as text, e.g. 2015-2020. EstDateExtremeModifiee overwrites it whenever it can
    ''' build a range from loaded content.
    ''' </summary>
    Private m_dateExtreme As String
    Private m_idExpediteur As Long
    Private m_confidentiel As Boolean = False
    Private m_conserverHistorique As Boolean = False
    Private m_idserieDeContenants As Long
    Private m_idLocalisationEtendue As Long
    Private m_Capacite As String
    Private m_CodeLocalisation As String
    Private m_espacedispon As Boolean = False
    Private m_codeDepot As String = String.Empty
    Private m_idDepot As Long
    ''' <summary>
    ''' Read by Delete. When it is False, a container that still has content refuses deletion with
    ''' ChildRecordFoundException instead of deleting its children first. It defaults to True.
    ''' </summary>
    Private m_destroyChildren As Boolean = True
    Private m_updateModifieLe As Boolean = True
    ''' <summary>
    ''' Creation-history entries are built in Save before the row exists. They are saved only after
    ''' the creation event is logged, so each one can carry that event's id.
    ''' </summary>
    Private m_historiqueCreation As HistoryList = Nothing
    ''' <summary>
    ''' Nothing until Load runs. IsReferenceLoaded tests it, and the date-range calculation is
    ''' skipped while it is Nothing.
    ''' </summary>
    Private m_reference As FieldReference

    ''' <summary>
    ''' Snapshot of the data linked to one container, loaded in full by the constructor from the
    ''' session and released by Dispose.
    ''' </summary>
    Public Class FieldReference
        Implements IDisposable

        Private m_listeContenuSommaire As SortableBindingList(Of GED.ContenuSommaire)
        Private m_listeContenuDetaille As SortableBindingList(Of GED.ContenuDetaille)
        Private m_listeCalendrier As SortableBindingList(Of GED.Calendrier)
        Private m_localEtendue As LocalisationEtendue
        Private m_depot As GED.Depot
        Private m_parameter As GED.DAL.Parametres

        ''' <summary>
        ''' Both content lists are loaded whatever the container's content type. One calendar is
        ''' fetched per detailed content through its physical folder, so ListeCalendrier lines up
        ''' with ListeContenuDetaille by position. The extended location and depot are fetched only
        ''' for ids above zero; otherwise those properties return Nothing.
        ''' </summary>
        Public Sub New(ByVal oSession As DALSession, ByVal idContenant As Long, ByVal idConvention As Long, ByVal idlocalEtendue As Long, ByVal iddepot As Long)
            m_listeContenuDetaille = New ContenuDetailleContexte(oSession).ObtenirListeContenuDetailleParContenant(idContenant, True)
            ' The summary list comes from a context built without the session, unlike the other
            ' queries here.
            m_listeContenuSommaire = New ContenuSommaireContexte().ObtenirListeSommaireParContenant(idContenant, True)
            m_listeCalendrier = New SortableBindingList(Of GED.Calendrier)
            For Each contenuD As GED.ContenuDetaille In m_listeContenuDetaille
                ' Needs each detailed content's References.DossierPhysique to be present, since
                ' its id picks the calendar.
                m_listeCalendrier.Add(GED.Calendrier.GetCalendrier(contenuD.References.DossierPhysique.IdDossierPhysique, oSession))
            Next

            ' Parameters are looked up by convention, not by container.
            m_parameter = GED.DAL.Parametres.GetParameters(oSession, idConvention)
            If idlocalEtendue > 0 Then
                m_localEtendue = New LocalisationEtendueContexte(oSession).ObtenirLocalisationEtendue(idlocalEtendue, True)
            End If
            If iddepot > 0 Then
                m_depot = New DepotContexte(oSession).ObtenirUnDepot(iddepot)
            End If

        End Sub

        Public ReadOnly Property ListeContenuSommaire() As SortableBindingList(Of GED.ContenuSommaire)
            Get
                Return m_listeContenuSommaire
            End Get
        End Property

        Public ReadOnly Property ListeContenuDetaille() As SortableBindingList(Of GED.ContenuDetaille)
            Get
                Return m_listeContenuDetaille
            End Get
        End Property

        Public ReadOnly Property LocalisationEtendue() As LocalisationEtendue
            Get
                Return m_localEtendue
            End Get
        End Property

        Public ReadOnly Property ListeCalendrier() As SortableBindingList(Of GED.Calendrier)
            Get
                Return m_listeCalendrier
            End Get
        End Property

        Public ReadOnly Property Parameters() As GED.DAL.Parametres
            Get
                Return m_parameter
            End Get
        End Property

        Public ReadOnly Property Depot() As GED.Depot
            Get
                Return m_depot
            End Get
        End Property

#Region "IDisposable Support"

        ''' <summary>
        ''' Disposes every summary content, detailed content and calendar, then the extended
        ''' location and the parameters. Lists that are Nothing or empty are skipped.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_listeContenuSommaire IsNot Nothing AndAlso m_listeContenuSommaire.Count > 0 Then
                For Each rs As GED.ContenuSommaire In m_listeContenuSommaire
                    rs.Dispose()
                Next
            End If

            If m_listeContenuDetaille IsNot Nothing AndAlso m_listeContenuDetaille.Count > 0 Then
                For Each rs As GED.ContenuDetaille In m_listeContenuDetaille
                    rs.Dispose()
                Next
            End If

            If m_listeCalendrier IsNot Nothing AndAlso m_listeCalendrier.Count > 0 Then
                For Each rs As GED.Calendrier In m_listeCalendrier
                    rs.Dispose()
                Next
            End If

            If m_localEtendue IsNot Nothing Then
                m_localEtendue.Dispose()
            End If

            If m_parameter IsNot Nothing Then
                m_parameter.Dispose()
            End If

            GC.SuppressFinalize(Me)

        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Sets the GED object type and icon key that the base class uses for containers.
    ''' </summary>
    Public Sub New()
        Me.Type = GEDObjetTypes.Contenant
        Me.NumeroIcone = "contenant"
    End Sub

    ''' <summary>
    ''' The container id is the base ID, so IdContenant and ID always agree. Zero means not yet
    ''' saved, which is how Save decides to create.
    ''' </summary>
    Public Property IdContenant() As Long
        Get
            Return ID
        End Get
        Set(ByVal value As Long)
            ID = value
        End Set
    End Property

    Public Property NoContenant() As String
        Get
            Return m_noContenant
        End Get
        Set(ByVal value As String)
            m_noContenant = value
        End Set
    End Property

    Public Property IdTypeDeContenant() As Long
        Get
            Return m_idTypeDeContenant
        End Get
        Set(ByVal value As Long)
            m_idTypeDeContenant = value
        End Set
    End Property

    Public Property TypeContenuCourant() As TYPECONTENU
        Get
            Return m_typeContenu
        End Get
        Set(ByVal value As TYPECONTENU)
            m_typeContenu = value
        End Set
    End Property

    Public Property StatutCourant() As STATUT
        Get
            Return Me.m_statut
        End Get
        Set(ByVal Value As STATUT)
            m_statut = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the state's enum name, e.g. SEMI_ACTIF for value 1, not a translated label.
    ''' </summary>
    Public ReadOnly Property EtatDeclassement() As String
        Get
            Return Me.m_etat.ToString()
        End Get
    End Property

    Public Property EtatCourant() As ETAT
        Get
            Return Me.m_etat
        End Get
        Set(ByVal Value As ETAT)
            m_etat = Value
            ' A destroyed container keeps no extended location. Setting DETRUIT resets
            ' IdLocalisationEtendue to 0, so a later Load fetches no extended location.
            If m_etat = Contenant.ETAT.DETRUIT Then
                Me.IdLocalisationEtendue = 0
            End If
        End Set
    End Property

    Public ReadOnly Property EtatCourantShort() As SHORTETAT
        Get
            ' Works because the two enums share numbers; for example ACTIF (2) becomes A (2).
            Return CType(m_etat, SHORTETAT)
        End Get
    End Property

    Public Property DispositionCourant() As Long
        Get
            Return Me.m_disposition
        End Get
        Set(ByVal Value As Long)
            m_disposition = Value
        End Set
    End Property

    Public Property DispositionPrevu() As Date
        Get

            Return Me.m_dispositionPrevu
        End Get
        Set(ByVal Value As Date)
            m_dispositionPrevu = Value
        End Set
    End Property

    Public Property DateTransfert() As Date
        Get
            Return m_dateTransfert
        End Get
        Set(ByVal value As Date)
            m_dateTransfert = value
        End Set
    End Property

    Public Property DateReelle() As Date
        Get
            Return m_dateReel
        End Get
        Set(value As Date)
            m_dateReel = value
        End Set
    End Property

    Public Property EspaceDisponible() As Boolean
        Get
            Return Me.m_espacedispon
        End Get
        Set(ByVal Value As Boolean)
            If Value <> Me.m_espacedispon Then
                m_espacedispon = Value
            End If
        End Set
    End Property

    Public Property DateExtreme() As String
        Get
            ' Reading the property first rebuilds the range from loaded content. The Boolean
            ' result is discarded, and with no references loaded the stored value comes back
            ' unchanged.
            Me.EstDateExtremeModifiee()
            Return m_dateExtreme
        End Get
        Set(ByVal value As String)
            m_dateExtreme = value
        End Set
    End Property

    ''' <summary>
    ''' Appends one string per summary content to resultat, chosen by calType: the financial year as
    ''' stored, the closing or opening date in the default date format, or an empty string. Other
    ''' calType values add nothing. Load must have run, because References is used without a check.
    ''' </summary>
    Private Sub ItererContenuSommaire(calType As Commun.parametresdateValidationDossierPhysique, resultat As List(Of String))
        For Each rs As GED.ContenuSommaire In Me.References.ListeContenuSommaire
            Select Case calType
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    resultat.Add(rs.AnneeFinanciere)
                Case parametresdateValidationDossierPhysique.dateFermeture
                    resultat.Add(rs.DateFermeture.ToString())
                Case parametresdateValidationDossierPhysique.dateOuverture
                    resultat.Add(rs.DateOuverture.ToString())
                Case parametresdateValidationDossierPhysique.Blanc
                    resultat.Add(String.Empty)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Same walk over detailed contents, but it reads each physical folder and reduces its dates to
    ''' years. The financial-year case adds two entries per folder.
    ''' </summary>
    Private Sub ItererContenuDetaille(calType As Commun.parametresdateValidationDossierPhysique, resultat As List(Of String))
        For Each rs As GED.ContenuDetaille In Me.References.ListeContenuDetaille
            Select Case calType
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    ' Splits the financial year into its first four characters and everything from
                    ' position 5 on, so a value like 2019-2020 adds 2019 and 2020. Substring(5)
                    ' requires the value to be at least five characters long.
                    resultat.Add(rs.References.DossierPhysique.AnneeFinanciere.Substring(0, 4))
                    resultat.Add(rs.References.DossierPhysique.AnneeFinanciere.Substring(5))
                Case parametresdateValidationDossierPhysique.dateFermeture
                    resultat.Add(rs.References.DossierPhysique.DateFermeture.ToString("yyyy"))
                Case parametresdateValidationDossierPhysique.dateOuverture
                    resultat.Add(rs.References.DossierPhysique.DateOuverture.ToString("yyyy"))
                Case parametresdateValidationDossierPhysique.Blanc
                    resultat.Add(String.Empty)
            End Select
        Next
    End Sub

    Public Property IdExpediteur() As Long
        Get
            Return m_idExpediteur
        End Get
        Set(ByVal value As Long)
            m_idExpediteur = value
        End Set
    End Property

    Public Property Confidentiel() As Boolean
        Get
            Return m_confidentiel
        End Get
        Set(ByVal value As Boolean)
            Me.m_confidentiel = value
        End Set
    End Property

    Public Property ConserverHistorique() As Boolean
        Get
            Return m_conserverHistorique
        End Get
        Set(ByVal value As Boolean)
            m_conserverHistorique = value
        End Set
    End Property

    Public Property IdSerieDeContenants() As Long
        Get
            Return m_idserieDeContenants
        End Get
        Set(ByVal value As Long)
            m_idserieDeContenants = value
        End Set
    End Property

    Public Property IdLocalisationEtendue() As Long
        Get
            Return m_idLocalisationEtendue
        End Get
        Set(ByVal Value As Long)
            Me.m_idLocalisationEtendue = Value
        End Set
    End Property

    Public Property Capacite() As String
        Get
            Return m_Capacite
        End Get
        Set(ByVal Value As String)
            m_Capacite = Value
        End Set
    End Property

    Public Property CodeLocalisation() As String
        Get
            Return m_CodeLocalisation
        End Get
        Set(ByVal Value As String)
            m_CodeLocalisation = Value
        End Set
    End Property

    Public Property CodeDepot() As String
        Get
            Return m_codeDepot
        End Get
        Set(ByVal value As String)
            m_codeDepot = value
        End Set
    End Property

    ''' <summary>
    ''' Container number followed by " - " and the description when the description is not blank.
    ''' For example, C-12 with Archives gives "C-12 - Archives"; a whitespace-only description adds
    ''' nothing.
    ''' </summary>
    Public ReadOnly Property NoContenantFormat() As String
        Get
            Dim numeroContenant As New StringBuilder

            numeroContenant.Append(m_noContenant)
            If Not String.IsNullOrEmpty(Me.description.Trim()) Then
                numeroContenant.Append(" - " & Me.description)
            End If

            Return numeroContenant.ToString()

        End Get

    End Property

    Public Property IdDepot() As Long
        Get
            Return m_idDepot
        End Get
        Set(ByVal value As Long)
            m_idDepot = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only switch read by Delete; see m_destroyChildren.
    ''' </summary>
    Public WriteOnly Property DestroyChildren() As Boolean
        Set(ByVal value As Boolean)
            m_destroyChildren = value
        End Set
    End Property

    Public Property UpdateModifieLe() As Boolean
        Get
            Return m_updateModifieLe
        End Get
        Set(ByVal value As Boolean)
            m_updateModifieLe = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds m_dateExtreme as a "first-last" year range from the loaded contents of the current
    ''' type, then reports whether it differs from the value held before. Only dates later than
    ''' Date.MinValue give a year, so unset dates are ignored. When no branch of the final test
    ''' matches, the old value is kept and the result is False. This covers no references, an empty
    ''' list and no usable dates.
    ''' </summary>
    Public Function EstDateExtremeModifiee() As Boolean
        Dim dateExtremePrevu = m_dateExtreme
        If IsReferenceLoaded Then
            If TypeContenuCourant = TYPECONTENU.SOMMAIRE Then
                If References.ListeContenuSommaire.Count > 0 Then
                    ' Initialisation des variables pour les dates extrêmes
                    Dim dateExtremeMax As Integer = 0
                    Dim dateExtremeMin As Integer = 0
                    Dim AFExtremeMax As Integer = 0
                    Dim AFExtremeMin As Integer = 0

                    ' Itération sur la collection pour trouver les dates extrêmes
                    For Each contenuS As GED.ContenuSommaire In Me.References.ListeContenuSommaire
                        Dim dateOuverture As Integer = 0
                        Dim dateFermeture As Integer = 0

                        ' Conversion des dates en années
                        If contenuS.DateOuverture > Date.MinValue Then
                            dateOuverture = contenuS.DateOuverture.Year
                        End If

                        If contenuS.DateFermeture > Date.MinValue Then
                            dateFermeture = contenuS.DateFermeture.Year
                        End If

                        ' Vérification pour dateExtremeMax
                        If dateOuverture > 0 Then
                            If dateExtremeMin = 0 Then
                                dateExtremeMin = dateOuverture
                                dateExtremeMax = dateOuverture
                            Else
                                dateExtremeMin = Math.Min(dateExtremeMin, dateOuverture)
                                dateExtremeMax = Math.Max(dateExtremeMax, dateOuverture)
                            End If
                        End If

                        ' Vérification pour AFextremeMax
                        If dateFermeture > 0 Then
                            ' AFExtremeMin is set from a closing year only while no opening year
                            ' has been seen. It is read only in the closing-only case below, where
                            ' that always holds.
                            If dateExtremeMin = 0 AndAlso AFExtremeMin = 0 Then
                                AFExtremeMin = dateFermeture
                                AFExtremeMax = dateFermeture
                            Else
                                AFExtremeMin = Math.Min(AFExtremeMin, dateFermeture)
                                AFExtremeMax = Math.Max(AFExtremeMax, dateFermeture)
                            End If
                        End If
                    Next

                    ' Construction de la chaîne de caractères pour dateExtreme
                    If dateExtremeMin <> 0 AndAlso AFExtremeMax <> 0 Then
                        m_dateExtreme = dateExtremeMin.ToString() & "-" & AFExtremeMax.ToString()
                    ElseIf dateExtremeMin <> 0 AndAlso AFExtremeMax = 0 AndAlso dateExtremeMax <> 0 Then
                        m_dateExtreme = dateExtremeMin.ToString() & "-" & dateExtremeMax.ToString()
                    ElseIf dateExtremeMin = 0 AndAlso AFExtremeMax <> 0 AndAlso AFExtremeMin <> 0 Then
                        m_dateExtreme = AFExtremeMin.ToString() & "-" & AFExtremeMax.ToString()
                    End If
                End If

            ElseIf TypeContenuCourant = TYPECONTENU.DETAILLE AndAlso References.ListeContenuDetaille.Count > 0 Then
                ' Initialisation des variables pour les dates extrêmes
                Dim annEFextremeMax As Integer = 0
                Dim annEFextremeMin As Integer = 0
                Dim dateOextremeMax As Integer = 0
                Dim dateOextremeMin As Integer = 0

                ' Itération sur la collection pour trouver les dates extrêmes
                For Each contenuD As GED.ContenuDetaille In Me.References.ListeContenuDetaille
                    Dim dateOuvFin As Integer = 0
                    Dim dateFerFin As Integer = 0
                    If contenuD.References.DossierPhysique.DateOuverture > Date.MinValue Then
                        dateOuvFin = contenuD.References.DossierPhysique.DateOuverture.Year
                    End If

                    If contenuD.References.DossierPhysique.DateFermeture > Date.MinValue Then
                        dateFerFin = contenuD.References.DossierPhysique.DateFermeture.Year
                    End If

                    ' Vérification pour dateExtremeMax
                    If dateOuvFin > 0 Then
                        If dateOextremeMin = 0 Then
                            dateOextremeMin = dateOuvFin
                            annEFextremeMax = dateOuvFin
                        Else
                            dateOextremeMin = Math.Min(dateOextremeMin, dateOuvFin)
                            annEFextremeMax = Math.Max(annEFextremeMax, dateOuvFin)
                        End If
                    End If

                    ' Vérification pour AFextremeMax
                    If dateFerFin > 0 Then
                        If dateOextremeMin = 0 AndAlso annEFextremeMin = 0 Then
                            annEFextremeMin = dateFerFin
                            dateOextremeMax = dateFerFin
                        Else
                            annEFextremeMin = Math.Min(annEFextremeMin, dateFerFin)
                            dateOextremeMax = Math.Max(dateOextremeMax, dateFerFin)
                        End If
                    End If
                Next
                    ' Construction de la chaîne de caractères pour dateExtreme
                    If dateOextremeMin <> 0 AndAlso dateOextremeMax <> 0 Then
                        m_dateExtreme = dateOextremeMin.ToString() & "-" & dateOextremeMax.ToString()
                    ElseIf dateOextremeMin <> 0 AndAlso dateOextremeMax = 0 AndAlso annEFextremeMax <> 0 Then
                        m_dateExtreme = dateOextremeMin.ToString() & "-" & annEFextremeMax.ToString()
                    ElseIf dateOextremeMin = 0 AndAlso dateOextremeMax <> 0 AndAlso annEFextremeMin <> 0 Then
                        m_dateExtreme = annEFextremeMin.ToString() & "-" & dateOextremeMax.ToString()
                    End If
            End If
        End If
        ' Compared with the value read on entry, so a rebuild that lands on the same range reports
        ' False.
        Return dateExtremePrevu <> m_dateExtreme
    End Function

#Region "Methode(s) de Base"

    ''' <summary>
    ''' Deletes children before the container itself. With m_destroyChildren off, any child stops
    ''' the whole delete. With it on, each child is deleted in turn and failures are collected, so
    ''' the remaining children are still tried. Any child failure ends the method before the
    ''' container row is touched.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Dim subdestroyError As New List(Of DALException)
        Dim nbrObj As Integer
        Dim myParentChildrenError As New List(Of Long)
        Dim listeCont As New SortableBindingList(Of ContenuDetaille)
        Dim listesort As New SortableBindingList(Of ContenuSommaire)
        ' Children are counted from the list for the current content type only; the other list
        ' stays empty.
        If Me.TypeContenuCourant = TYPECONTENU.SOMMAIRE Then
            Dim contenuS As New ContenuSommaireContexte
            listesort = contenuS.ObtenirListeSommaireParContenant(Me.IdContenant)
            nbrObj = listesort.Count
        Else
            Dim contenuD As New ContenuDetailleContexte
            listeCont = contenuD.ObtenirListeContenuDetailleParContenant(Me.IdContenant, False)
            nbrObj = listeCont.Count
        End If
        If Not m_destroyChildren AndAlso nbrObj > 0 Then
            Throw New ChildRecordFoundException("Child record found for this object.")
        End If
        'Supprimer les objets où le contenant est le conteneur  
        If Me.TypeContenuCourant = TYPECONTENU.DETAILLE Then

            Dim dosPhysique As DossierPhysique = Nothing
            ' Each physical folder is reloaded by id and given this container's AlrotoPrincipal
            ' before its own Delete runs.
            For Each rs As ContenuDetaille In listeCont
                Try
                    dosPhysique = DossierPhysique.ObtenirDossierPhysique(rs.IdDossPhysique, objSession)
                    dosPhysique.AlrotoPrincipal = Me.AlrotoPrincipal
                    dosPhysique.Delete(objSession)

                Catch ex As DALException
                    ' The two lists are filled together, so index n of myParentChildrenError is
                    ' the id of the child whose failure is subdestroyError(n). The message loop
                    ' below depends on that.
                    subdestroyError.Add(ex)
                    myParentChildrenError.Add(rs.IdDossPhysique)
                End Try
            Next
        Else
            For Each rs As ContenuSommaire In listesort

                Try
                    rs.AlrotoPrincipal = Me.AlrotoPrincipal
                    rs.Delete(objSession)
                Catch ex As DALException
                    subdestroyError.Add(ex)
                    myParentChildrenError.Add(rs.Id)
                End Try
            Next
        End If
        ' Counts through myParentChildrenError in step with the failures.
        Dim nbError As Integer
        If subdestroyError.Count > 0 Then
            Try
                ' A MaxObjSupprException among the failures is rethrown as it is, before any
                ' combined message is built.
                For Each myException In subdestroyError
                    If (TypeOf myException Is MaxObjSupprException) Then
                        Throw myException
                    End If
                Next
                Dim sBuilder As StringBuilder
                sBuilder = New StringBuilder
                ' Builds one line per failure as "#id -> message", e.g. "#42 -> ..." for child 42.
                ' The lines are joined with new lines and thrown as one ChildrenErrorException.
                For Each exDal In subdestroyError
                    If sBuilder.Length > 0 Then
                        sBuilder.Append(vbNewLine)
                    End If
                    sBuilder.Append("#" & myParentChildrenError(nbError).ToString() & " -> " & exDal.Message)
                    nbError += 1
                Next
                If sBuilder.Length > 0 Then
                    Throw New ChildrenErrorException(sBuilder.ToString())
                End If
            Catch ex As DALException
                Throw
            End Try
        End If
        Try
            ' Order: delete the container row, then send the removal command, then log the
            ' Supprimer event under the container number.
            Me.GetDAL(objSession).SupprimerUnContenant(Me)

            Dim cmd As New Command.SendObjectRemovalCommand(Me.IdContenant, Me.IdConvention, objSession)
            cmd.Executer()

            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.ID, GEDEntiteTypes.GEDObjet, Me.NoContenant, objSession)
        Catch ex As DALException

            Throw
        End Try
    End Sub

    ''' <summary>
    ''' An ID of zero means a new container. An update also refreshes the base locations of its
    ''' physical folders, and a creation may record a creation history. Both paths store the logged
    ''' event id in IdCreatedEvent and end by sending an indexing request for this ID.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        Try
            Dim e As Evenement
            If Me.ID <> 0 Then
                Me.GetDAL(objSession).MettreAJourUnContenant(Me)
                Me.UpdateChilds(objSession)
                'logguer un événement de modification
                e = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Modifier, Me.ID, GEDEntiteTypes.GEDObjet, Me.NoContenant, objSession)
                Me.IdCreatedEvent = e.IdEvenement
            Else


                ' History is kept when the ConserverHistoriqueDetaille setting is absent or TRUE.
                ' In VB a Nothing string compares equal to an empty one, so an empty setting also
                ' turns it on.
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The history is built before CreerUnContenant, from the values as they stand
                    ' at that moment.
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    ConserverHistoriqueCreationContenant(objSession)
                End If

                Me.GetDAL(objSession).CreerUnContenant(Me)
                'logguer un événement de création 
                e = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Ajouter, Me.ID, GEDEntiteTypes.GEDObjet, Me.NoContenant, objSession)
                Me.IdCreatedEvent = e.IdEvenement

                ' Entries get the creation event id only here, because that id exists only after
                ' the event is logged above.
                If m_historiqueCreation IsNot Nothing Then
                    If m_historiqueCreation.Count > 0 Then
                        For Each rs In m_historiqueCreation
                            rs.IdEvenement = Me.IdCreatedEvent
                            rs.Save(objSession)
                        Next
                    End If
                End If
            End If
            ' Runs after both creation and update.
            Dim cmd As New Command.SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
            cmd.Executer()
        Catch ex As DALException
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Appends one ModificationObjet entry per field to m_historiqueCreation in a fixed order, with
    ''' localized titles and display text from the lookup helpers. m_historiqueCreation must already
    ''' exist; Save creates it just before the call. Depot and conservation-address entries are
    ''' added only when their lookup returns something. Every other field always gets an entry, even
    ''' an empty one.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationContenant(ByVal objSession As DALSession)
        Dim history As New History
        Dim dpContexte As New DepotContexte
        Dim objDepot As Depot = dpContexte.ObtenirUnDepot(Me.IdDepot)
        If objDepot IsNot Nothing Then
            history.IdColumnName = History.HistoryColumnName.ModificationObjet
            history.ColumnTitle = My.Resources.Contenant.Depot
            history.ColumnValue = objDepot.Code
            m_historiqueCreation.Add(history)
        End If

        Dim locEtContexte As New LocalisationEtendueContexte()
        Dim locEtendue As LocalisationEtendue = locEtContexte.ObtenirLocalisationEtendue(Me.IdLocalisationEtendue, True)
        If locEtendue IsNot Nothing Then
            history = New History
            history.IdColumnName = History.HistoryColumnName.ModificationObjet
            history.ColumnTitle = My.Resources.Contenant.AdresseConservation
            ' The conservation-address entry shows the depot code of the extended location, not
            ' the location itself.
            history.ColumnValue = locEtendue.References.Depot.Code
            m_historiqueCreation.Add(history)
        End If

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.NoContenant
        history.ColumnValue = NoContenant
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.TypeContenant
        history.ColumnValue = ChercherTypeDeContenant(Me.IdTypeDeContenant)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.TypeContenu
        history.ColumnValue = ChercherTypeDeContenu(Me.TypeContenuCourant)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Statut
        history.ColumnValue = ChercherStatut(Me.StatutCourant)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.EspaceDispo
        If Me.EspaceDisponible Then
            history.ColumnValue = My.Resources.Contenant.Oui
        Else
            history.ColumnValue = My.Resources.Contenant.Non
        End If
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Capacite
        history.ColumnValue = Me.Capacite
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Etat
        history.ColumnValue = ChercherEtat(Me.EtatCourant)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Confidentiel
        If Me.Confidentiel Then
            history.ColumnValue = My.Resources.Contenant.Oui
        Else
            history.ColumnValue = My.Resources.Contenant.Non
        End If
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.ConserverHistorique
        If Me.ConserverHistorique Then
            history.ColumnValue = My.Resources.Contenant.Oui
        Else
            history.ColumnValue = My.Resources.Contenant.Non
        End If
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Disposition
        history.ColumnValue = ChercherDisposition(Me.DispositionCourant, objSession)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.DispositionPrevue
        ' A date never set holds Date.MinValue and is written in short-date form like any other.
        history.ColumnValue = Me.DispositionPrevu.ToShortDateString
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.DateTransfert
        history.ColumnValue = Me.DateTransfert.ToShortDateString
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.Expediteur
        history.ColumnValue = AffichageExpediteur(Me.IdExpediteur)
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.DateReelle
        history.ColumnValue = Me.DateReelle.ToShortDateString
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.DateExtreme
        ' Reading DateExtreme first rebuilds the range when references are loaded.
        history.ColumnValue = Me.DateExtreme
        m_historiqueCreation.Add(history)

        history = New History
        history.IdColumnName = History.HistoryColumnName.ModificationObjet
        history.ColumnTitle = My.Resources.Contenant.SerieContenant
        history.ColumnValue = FormatSerieContenants(Me.IdSerieDeContenants)
        m_historiqueCreation.Add(history)

    End Sub

    ''' <summary>
    ''' Returns an empty string for id 0 or an unknown series. Otherwise it returns the series code,
    ''' followed by " - " and the description when there is one. The suffix is appended to Code on
    ''' the fetched object itself.
    ''' </summary>
    Protected Function FormatSerieContenants(ByVal id As Long) As String
        Dim SdcContexte As New SerieDeContenantsContexte
        If id = 0 Then
            Return String.Empty
        End If

        Dim ser As SerieDeContenants = SdcContexte.ObtenirSerieDeContenants(id)
        If ser IsNot Nothing AndAlso Not String.IsNullOrEmpty(ser.Description) Then
            ser.Code &= " - " & ser.Description
        End If
        If ser Is Nothing Then
            Return String.Empty
        Else
            Return ser.Code
        End If

    End Function

    ''' <summary>
    ''' Looks up the membership user with the id as provider key. Ids of zero or less and unknown
    ''' users give an empty string.
    ''' </summary>
    Protected Function AffichageExpediteur(ByVal id As Long) As String
        Dim myMembership As MembershipUser
        If id <= 0 Then
            Return String.Empty
        End If

        myMembership = Membership.GetUser(id)
        If myMembership IsNot Nothing Then
            Return myMembership.UserName
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Returns an empty string for id 0 or an unknown retention delay, otherwise that delay's
    ''' description.
    ''' </summary>
    Protected Function ChercherDisposition(ByVal id As Long, ByVal objsession As DALSession) As String
        If id = 0 Then
            Return String.Empty
        End If

        Dim obj As DelaisConservation = DelaisConservation.GetDelaisConservation(objsession, id)
        If obj Is Nothing Then
            Return String.Empty
        Else
            Return obj.Description
        End If
    End Function

    ''' <summary>
    ''' Label table for states. Only DETRUIT, SEMI_ACTIF and INACTIF have rows, so ChercherEtat
    ''' returns an empty string for ACTIF and ARCHIVES.
    ''' </summary>
    Protected Function ObtenirEtats() As DataTable

        Dim dtList As New DataTable
        dtList.Columns.Add("texte")
        ' The lookup helpers filter this column with the enum name that ToString returns.
        dtList.Columns.Add("value", GetType(String))

        dtList.Rows.Add(My.Resources.Contenant.lblDetruit, Contenant.ETAT.DETRUIT)
        dtList.Rows.Add(My.Resources.Contenant.lblSemiActif, Contenant.ETAT.SEMI_ACTIF)
        dtList.Rows.Add(My.Resources.Contenant.lblInActif, Contenant.ETAT.INACTIF)


        Return dtList
    End Function

    Protected Function ChercherEtat(ByVal courant As ETAT) As String
        ' Builds a DataTable filter such as value = 'DETRUIT' and keeps the label of the first
        ' match.
        Return ChercherText(Me.ObtenirEtats().Select("value = '" & courant.ToString() & "'"))
    End Function

    Protected Function ChercherStatut(ByVal courant As STATUT) As String
        Return ChercherText(Me.ChercherStatuts().Select("value = '" & courant.ToString() & "'"))
    End Function

    ''' <summary>
    ''' Label table for statuses. AVecPhysique has no row, so its label comes back empty.
    ''' </summary>
    Protected Function ChercherStatuts() As DataTable

        Dim dtList As New DataTable
        dtList.Columns.Add("texte")
        dtList.Columns.Add("value", GetType(String))

        dtList.Rows.Add(My.Resources.Contenant.lblEnEntrepot, Contenant.STATUT.EN_ENTREPOT)
        dtList.Rows.Add(My.Resources.Contenant.lblEnTransit, Contenant.STATUT.EN_TRANSIT)
        dtList.Rows.Add(My.Resources.Contenant.lblEnEntrepotExterne, Contenant.STATUT.EN_ENTREPOT_EXTERN)

        Return dtList
    End Function

    Private Function ChercherTypeDeContenu(ByVal courant As TYPECONTENU) As String
        Return ChercherText(Me.ChercherTypeDeContenus().Select("value = '" & courant.ToString() & "'"))
    End Function

    ''' <summary>
    ''' Label table for the two content types, read through ChercherTypeDeContenu.
    ''' </summary>
    Private Function ChercherTypeDeContenus() As DataTable
        Dim dtList As New DataTable
        dtList.Columns.Add("texte")
        dtList.Columns.Add("value", GetType(String))

        dtList.Rows.Add(My.Resources.Contenant.lblSommaire, Contenant.TYPECONTENU.SOMMAIRE)
        dtList.Rows.Add(My.Resources.Contenant.lblDetaille, Contenant.TYPECONTENU.DETAILLE)

        Return dtList
    End Function

    ''' <summary>
    ''' Returns the first matching row's texte value, or an empty string when the filter matched
    ''' nothing.
    ''' </summary>
    Private Function ChercherText(ByVal rs() As DataRow) As String
        If rs.Length = 0 Then
            Return String.Empty
        Else
            Return rs(0)("texte").ToString()
        End If
    End Function

    ''' <summary>
    ''' Same pattern as FormatSerieContenants, for the container type. It returns an empty string
    ''' for 0 or an unknown type, otherwise the code with " - description" appended on the fetched
    ''' object.
    ''' </summary>
    Private Function ChercherTypeDeContenant(ByVal courantId As Long) As String
        If courantId = 0 Then
            Return String.Empty
        End If

        Dim ctxContexte As New TypeDeContenantContexte
        Dim ctc As TypeDeContenant = ctxContexte.ObtenirTypeDeContenant(courantId)
        If ctc IsNot Nothing AndAlso Not String.IsNullOrEmpty(ctc.Description) Then
            ctc.Code &= " - " & ctc.Description
        End If
        If ctc Is Nothing Then
            Return String.Empty
        Else
            Return ctc.Code
        End If
    End Function

    ''' <summary>
    ''' Copies this container's depot id onto the base location of each physical folder it holds, so
    ''' a depot change made on the container reaches its folders on the next Save update. Each base
    ''' location is read and written through separate DAL lookups on the same session.
    ''' </summary>
    Private Sub UpdateChilds(ByVal objSession As DALSession)
        '        rechercher les dossiers physiques associés au contenant
        Dim listeDossierSub As List(Of GED.ContenuDetaille) = DirectCast(Me.DALFactory.GetDAL(objSession, "ContenuDetaille"), IContenuDetailleDAL).ObtenirListeContenuDetailleParContenant(Me.ID)

        For Each dossier As GED.ContenuDetaille In listeDossierSub
            '        retrouver les localisations de base
            Dim locBase As LocalisationDeBase = DirectCast(Me.DALFactory.GetDAL(objSession, "LocalisationDeBase"), ILocalisationDeBaseDAL).ObtenirUneLocalisationDeBaseSelonDosPhys(dossier.IdDossPhysique)

            '        mettre à jour la localisation de base avec le depot de la localisation étendue
            locBase.IdDepot = m_idDepot

            '        sauvegarder la localisation de base
            DirectCast(Me.DALFactory.GetDAL(objSession, "LocalisationDeBase"), ILocalisationDeBaseDAL).MettreAJourUneLocalisationDeBase(locBase)
        Next
    End Sub

    ''' <summary>
    ''' Both loaders use the same DAL call and differ only in the Boolean flag: GetContenant passes
    ''' True, GetContenantSimple passes False.
    ''' </summary>
    Public Shared Function GetContenant(ByVal id As Long, ByVal objSession As DALSession) As Contenant
        Return GetDAL(objSession).ObtenirUnContenant(id, True)
    End Function

    Public Shared Function GetContenantSimple(ByVal id As Long, ByVal objSession As DALSession) As Contenant
        Return GetDAL(objSession).ObtenirUnContenant(id, False)
    End Function

    ''' <summary>
    ''' Shadows the base GetDAL so callers get the typed IContenantDAL for the session.
    ''' </summary>
    Public Shared Shadows Function GetDAL(ByVal objSession As DALSession) As IContenantDAL
        Return DirectCast(DALFactory.GetDAL(objSession, "Contenant"), IContenantDAL)
    End Function

#End Region

#Region "Chargement de la référence"

    ''' <summary>
    ''' Nothing until Load is called. Callers such as ItererContenuSommaire use it without checking.
    ''' </summary>
    Public ReadOnly Property References As FieldReference
        Get
            Return Me.m_reference

        End Get
    End Property

    ''' <summary>
    ''' Builds a new FieldReference from the current ids, so the ids must be set first. With
    ''' IdLocalisationEtendue or IdDepot at 0, those references stay Nothing.
    ''' </summary>
    Public Sub Load(ByVal oSession As DALSession)
        Me.m_reference = New FieldReference(oSession, Me.IdContenant, Me.IdConvention, Me.IdLocalisationEtendue, Me.IdDepot)

    End Sub

    Public ReadOnly Property IsReferenceLoaded() As Boolean
        Get
            Return (Not Me.m_reference Is Nothing)
        End Get
    End Property

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Runs the base cleanup, then disposes the loaded references when Load has been called.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.DisposeGEDObject()
        If Me.m_reference IsNot Nothing Then
            Me.m_reference.Dispose()
        End If
        GC.SuppressFinalize(Me)
    End Sub



#End Region

End Class
