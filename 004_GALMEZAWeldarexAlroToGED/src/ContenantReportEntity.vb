Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Objet

''' <summary>
''' Report row for containers and their contents. It carries the columns that report queries fill
''' and that labels print, the computed Delais code, and shared methods that fetch each report
''' listing from the data layer. CalendrierConservation, which Delais writes, comes from the base
''' class.
''' </summary>
Public Class ContenantReportEntity
    Inherits GEDObjet

#Region "Fields Get"
    ''' <summary>
    ''' Text fields start as String.Empty, so report bindings get empty text rather than Nothing.
    ''' _TitreContenu and _CalendrierCodeClassComplet have no initializer and start as Nothing.
    ''' </summary>
    Private _Convention As String = String.Empty
    ''' <summary>
    ''' The default of 0 keeps a new row out of the detailed schedule branch of Delais until a
    ''' caller stores a positive id, even when TypeContainer is DETAILLE.
    ''' </summary>
    Private _IdObjet As Int64
    Private _IdParentObjet As Int64
    Private _TitreObjet As String = String.Empty
    ''' <summary>
    ''' Declares both _TypeObjet and _IdconventionObjet, and both start at 0.
    ''' </summary>
    Private _TypeObjet, _IdconventionObjet As Int64
    Private _DescriptionObjet As String = String.Empty
    Private _Idcontenant As Int64
    Private _NoContenant As String = String.Empty
    Private _IdTypeDeContenant As Int64
    Private _TypeContenu As String = String.Empty
    Private _Statut As String = String.Empty
    Private _Etat As String = String.Empty
    Private _IdSerieDeContenants As Int64
    Private _IdLocalisationEtendue As Int64
    Private _Capacite As String = String.Empty
    Private _CodeUniteAdm As String = String.Empty
    Private _DescriptionUniteAdm As String = String.Empty
    Private _DescriptionUniteAdministrative As String = String.Empty
    Private _CodeLocalisationEtendue As String = String.Empty
    Private _Disposition As String = String.Empty
    ''' <summary>
    ''' Being Nullable, a container with no disposition date keeps HasValue = False rather than
    ''' holding DateTime.MinValue. Reading Value while HasValue is False throws
    ''' InvalidOperationException, so report code has to test HasValue first.
    ''' </summary>
    Private _DateDisposition As Nullable(Of DateTime)
    Private _IdContenuSommaire As Int64
    ''' <summary>
    ''' Starts at 0, which fails the Regle &gt; 0 test in Delais. A summary row whose query never
    ''' sets it therefore yields an empty Delais code rather than an error.
    ''' </summary>
    Private _Regle As Int64
    ''' <summary>
    ''' The explicit = Nothing gives the same start as the date fields with no initializer, such as
    ''' _DateDisposition: HasValue is False until a value is stored.
    ''' </summary>
    Private _DateOuverture As System.Nullable(Of DateTime) = Nothing
    Private _DateFermeture As System.Nullable(Of DateTime) = Nothing
    Private _TitreContenu As String
    Private _RegleConservation As String = String.Empty
    Private _DelaiConservation As String = String.Empty
    Private _DelaiConservationDescr As String = String.Empty
    Private _CodeSerieDeDossiers As String = String.Empty
    Private _DescriptionSerieDeDossiers As String = String.Empty
    ''' <summary>
    ''' Int64 fields start at 0, so a row whose query does not fill this column reports 0 rather
    ''' than a blank.
    ''' </summary>
    Private _Quantite As Int64
    Private _Support As String = String.Empty
    Private _NoContenantDebut As String = String.Empty
    Private _NoContenantFin As String = String.Empty
    ''' <summary>
    ''' Like the other Int64 counters, this starts at 0 and no range is enforced, so a negative
    ''' count from the query is kept as given.
    ''' </summary>
    Private _NbrDocumentsPhysiques As Int64
    Private _NoPage As Int64
    Private _DescriptionDossier As String = String.Empty
    Private _CodeClassification As String = String.Empty
    Private _NumeroSequence As String = String.Empty
    Private _DateAvis As System.Nullable(Of DateTime)
    Private _AutrePartie As String = String.Empty
    Private _CoteContrat As String = String.Empty
    Private _Remarque As String = String.Empty
    Private _Langue As String = String.Empty
    Private _Cote As String = String.Empty
    Private _AnneePublication As String = String.Empty
    Private _CoteMicrofilm As String = String.Empty
    Private _Auteur As String = String.Empty
    Private _TypeSupport As String = String.Empty
    Private _Sigle As String = String.Empty
    Private _Organisme As String = String.Empty
    Private _Dimension As String = String.Empty
    Private _DateCreation As System.Nullable(Of DateTime)
    Private _DateModification As System.Nullable(Of DateTime)
    Private _Identificateur As String = String.Empty
    Private _Descripteur As String = String.Empty
    Private _CalendrierCodeClassComplet As String
    Private _AutreRegle As String = String.Empty
    Private _TypeDocument As String = String.Empty
    Private _DateReelle As Nullable(Of DateTime)
    Private _TitreMeta As String = String.Empty
    Private _ValeurMeta As String = String.Empty
    Private _Depot As String = String.Empty
    Private _Responsable As String = String.Empty
    Private _TitreDossier As String = String.Empty
    Private _DateTransfert As System.Nullable(Of DateTime)
    Private _IdDepot As Int64
    ''' <summary>
    ''' Defaults to SOMMAIRE, so Delais uses the rule in Regle unless a caller sets DETAILLE.
    ''' </summary>
    Private _TypeContainer As Contenant.TYPECONTENU = Contenant.TYPECONTENU.SOMMAIRE
    Private _DateDe As Nullable(Of DateTime) = Nothing
    Private _DateA As Nullable(Of DateTime) = Nothing
    Private _AnneeFinanciere As String = String.Empty
    ''' <summary>
    ''' Has no default. Delais passes this session to every lookup it makes.
    ''' </summary>
    Private _OSession As DALSession
    ''' <summary>
    ''' Separate storage from _DateDisposition. Writing one of the two dates never changes the
    ''' other, so a row can carry a container date and a content date that differ.
    ''' </summary>
    Private _DateDispositionContenu As System.Nullable(Of DateTime) = Nothing
#End Region

    ''' <summary>
    ''' Field initializers supply all the defaults, and nothing is loaded here.
    ''' </summary>
    Public Sub New()
        'Cette classe est utilisee pour les rapports
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The text stored here is independent of IdconventionObjet. Neither setter touches the other
    ''' field, so a row can hold a name and an id that do not match.
    ''' </summary>
    Public Property Convention() As String
        Get
            Return _Convention
        End Get
        Set(ByVal value As String)
            _Convention = value
        End Set
    End Property

    ''' <summary>
    ''' When TypeContainer is DETAILLE, Delais loads the schedule by this id. A value of 0 or less
    ''' sends Delais to the rule branch instead.
    ''' </summary>
    Public Property IdObjet() As Int64
        Get
            Return _IdObjet
        End Get
        Set(ByVal Value As Int64)
            ' VB identifiers ignore case, so value here is the Value parameter declared on the
            ' setter. The same holds for every setter below that declares Value and assigns value.
            _IdObjet = value
        End Set
    End Property

    Public Property IdParentObjet() As Int64
        Get
            Return _IdParentObjet
        End Get
        Set(ByVal Value As Int64)
            _IdParentObjet = value
        End Set
    End Property

    Public Property TitreObjet() As String
        Get
            Return _TitreObjet
        End Get
        Set(ByVal Value As String)
            _TitreObjet = value
        End Set
    End Property

    Public Property TypeObjet() As Int64
        Get
            Return _TypeObjet
        End Get
        Set(ByVal Value As Int64)
            _TypeObjet = value
        End Set
    End Property

    Public Property DescriptionObjet() As String
        Get
            Return _DescriptionObjet
        End Get
        Set(ByVal Value As String)
            _DescriptionObjet = value
        End Set
    End Property

    ''' <summary>
    ''' The numeric counterpart kept apart from the Convention text. Nothing in this class derives
    ''' one from the other.
    ''' </summary>
    Public Property IdconventionObjet() As Int64
        Get
            Return _IdconventionObjet
        End Get
        Set(ByVal Value As Int64)
            _IdconventionObjet = value
        End Set
    End Property

    Public Property Idcontenant() As Int64
        Get
            Return _Idcontenant
        End Get
        Set(ByVal Value As Int64)
            _Idcontenant = value
        End Set
    End Property

    Public Property NoContenant() As String
        Get
            Return _NoContenant
        End Get
        Set(ByVal Value As String)
            _NoContenant = value
        End Set
    End Property

    Public Property IdTypeDeContenant() As Int64
        Get
            Return _IdTypeDeContenant
        End Get
        Set(ByVal Value As Int64)
            _IdTypeDeContenant = value
        End Set
    End Property

    Public Property TypeContenu() As String
        Get
            Return _TypeContenu
        End Get
        Set(ByVal Value As String)
            _TypeContenu = value
        End Set
    End Property

    Public Property Statut() As String
        Get
            Return _Statut
        End Get
        Set(ByVal Value As String)
            _Statut = value
        End Set
    End Property

    Public Property Etat() As String
        Get
            Return _Etat
        End Get
        Set(ByVal Value As String)
            _Etat = value
        End Set
    End Property

    Public Property IdSerieDeContenants() As Int64
        Get
            Return _IdSerieDeContenants
        End Get
        Set(ByVal Value As Int64)
            _IdSerieDeContenants = value
        End Set
    End Property

    Public Property IdLocalisationEtendue() As Int64
        Get
            Return _IdLocalisationEtendue
        End Get
        Set(ByVal Value As Int64)
            _IdLocalisationEtendue = value
        End Set
    End Property

    Public Property Capacite() As String
        Get
            Return _Capacite
        End Get
        Set(ByVal Value As String)
            _Capacite = value
        End Set
    End Property

    Public Property CodeUniteAdm() As String
        Get
            Return _CodeUniteAdm
        End Get
        Set(ByVal Value As String)
            _CodeUniteAdm = value
        End Set
    End Property

    ''' <summary>
    ''' Has its own backing field, separate from DescriptionUniteAdministrative. Assigning one
    ''' leaves the other at its earlier text, so a report bound to the other name keeps seeing the
    ''' old value.
    ''' </summary>
    Public Property DescriptionUniteAdm() As String
        Get
            Return _DescriptionUniteAdm
        End Get
        Set(ByVal Value As String)
            _DescriptionUniteAdm = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of DescriptionUniteAdm above; the two setters never copy into each other.
    ''' </summary>
    Public Property DescriptionUniteAdministrative() As String
        Get
            Return _DescriptionUniteAdministrative
        End Get
        Set(ByVal Value As String)
            _DescriptionUniteAdministrative = value
        End Set
    End Property

    Public Property CodeLocalisationEtendue() As String
        Get
            Return _CodeLocalisationEtendue
        End Get
        Set(ByVal Value As String)
            _CodeLocalisationEtendue = value
        End Set
    End Property

    Public Property Disposition() As String
        Get
            Return _Disposition
        End Get
        Set(ByVal Value As String)
            _Disposition = value
        End Set
    End Property

    ''' <summary>
    ''' Stored apart from DateDispositionContenu; neither setter writes the other field.
    ''' </summary>
    Public Property DateDisposition() As Nullable(Of DateTime)
        Get
            Return _DateDisposition
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DateDisposition = value
        End Set
    End Property

    Public Property IdContenuSommaire() As Int64
        Get
            Return _IdContenuSommaire
        End Get
        Set(ByVal Value As Int64)
            _IdContenuSommaire = value
        End Set
    End Property

    ''' <summary>
    ''' Id of the rule Delais falls back to. It must be positive for that branch to produce a code.
    ''' </summary>
    Public Property Regle() As Int64
        Get
            Return _Regle
        End Get
        Set(ByVal Value As Int64)
            _Regle = value
        End Set
    End Property

    ''' <summary>
    ''' No check ties this to DateFermeture, so a closing date earlier than the opening date is
    ''' stored as given.
    ''' </summary>
    Public Property DateOuverture() As System.Nullable(Of DateTime)
        Get
            Return _DateOuverture
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateOuverture = value
        End Set
    End Property

    Public Property DateFermeture() As System.Nullable(Of DateTime)
        Get
            Return _DateFermeture
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateFermeture = value
        End Set
    End Property

    ''' <summary>
    ''' The field behind this has no initializer, so on a new row the getter returns Nothing.
    ''' Calling a String method such as Trim on that result throws NullReferenceException until the
    ''' setter has run.
    ''' </summary>
    Public Property TitreContenu() As String
        Get
            Return _TitreContenu
        End Get
        Set(ByVal Value As String)
            _TitreContenu = value
        End Set
    End Property

    ''' <summary>
    ''' Text column for the report, separate from the Regle id that Delais reads.
    ''' </summary>
    Public Property RegleConservation() As String
        Get
            Return _RegleConservation
        End Get
        Set(ByVal Value As String)
            _RegleConservation = value
        End Set
    End Property

    Public Property DelaiConservation() As String
        Get
            Return _DelaiConservation
        End Get
        Set(ByVal Value As String)
            _DelaiConservation = value
        End Set
    End Property

    Public Property DelaiConservationDescr() As String
        Get
            Return _DelaiConservationDescr
        End Get
        Set(ByVal Value As String)
            _DelaiConservationDescr = value
        End Set
    End Property

    Public Property CodeSerieDeDossiers() As String
        Get
            Return _CodeSerieDeDossiers
        End Get
        Set(ByVal Value As String)
            _CodeSerieDeDossiers = value
        End Set
    End Property

    Public Property DescriptionSerieDeDossiers() As String
        Get
            Return _DescriptionSerieDeDossiers
        End Get
        Set(ByVal Value As String)
            _DescriptionSerieDeDossiers = value
        End Set
    End Property

    ''' <summary>
    ''' No range check is applied, so a negative quantity from the query is stored and reported
    ''' unchanged.
    ''' </summary>
    Public Property Quantite() As Int64
        Get
            Return _Quantite
        End Get
        Set(ByVal Value As Int64)
            _Quantite = value
        End Set
    End Property

    Public Property Support() As String
        Get
            Return _Support
        End Get
        Set(ByVal Value As String)
            _Support = value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no link to NoContenantFin. Nothing here checks that the start number comes
    ''' before the end number.
    ''' </summary>
    Public Property NoContenantDebut() As String
        Get
            Return _NoContenantDebut
        End Get
        Set(ByVal Value As String)
            _NoContenantDebut = value
        End Set
    End Property

    Public Property NoContenantFin() As String
        Get
            Return _NoContenantFin
        End Get
        Set(ByVal Value As String)
            _NoContenantFin = value
        End Set
    End Property

    Public Property NbrDocumentsPhysiques() As Int64
        Get
            Return _NbrDocumentsPhysiques
        End Get
        Set(ByVal Value As Int64)
            _NbrDocumentsPhysiques = value
        End Set
    End Property

    Public Property NoPage() As Int64
        Get
            Return _NoPage
        End Get
        Set(ByVal Value As Int64)
            _NoPage = value
        End Set
    End Property

    Public Property DescriptionDossier() As String
        Get
            Return _DescriptionDossier
        End Get
        Set(ByVal Value As String)
            _DescriptionDossier = value
        End Set
    End Property

    Public Property CodeClassification() As String
        Get
            Return _CodeClassification
        End Get
        Set(ByVal Value As String)
            _CodeClassification = value
        End Set
    End Property

    Public Property NumeroSequence() As String
        Get
            Return _NumeroSequence
        End Get
        Set(ByVal Value As String)
            _NumeroSequence = value
        End Set
    End Property

    Public Property DateAvis() As System.Nullable(Of DateTime)
        Get
            Return _DateAvis
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateAvis = value
        End Set
    End Property

    Public Property AutrePartie() As String
        Get
            Return _AutrePartie
        End Get
        Set(ByVal Value As String)
            _AutrePartie = value
        End Set
    End Property

    Public Property CoteContrat() As String
        Get
            Return _CoteContrat
        End Get
        Set(ByVal Value As String)
            _CoteContrat = value
        End Set
    End Property

    Public Property Remarque() As String
        Get
            Return _Remarque
        End Get
        Set(ByVal Value As String)
            _Remarque = value
        End Set
    End Property

    Public Property Langue() As String
        Get
            Return _Langue
        End Get
        Set(ByVal Value As String)
            _Langue = value
        End Set
    End Property

    Public Property Cote() As String
        Get
            Return _Cote
        End Get
        Set(ByVal Value As String)
            _Cote = value
        End Set
    End Property

    Public Property AnneePublication() As String
        Get
            Return _AnneePublication
        End Get
        Set(ByVal Value As String)
            _AnneePublication = value
        End Set
    End Property

    Public Property CoteMicrofilm() As String
        Get
            Return _CoteMicrofilm
        End Get
        Set(ByVal Value As String)
            _CoteMicrofilm = value
        End Set
    End Property

    Public Property Auteur() As String
        Get
            Return _Auteur
        End Get
        Set(ByVal Value As String)
            _Auteur = value
        End Set
    End Property

    Public Property TypeSupport() As String
        Get
            Return _TypeSupport
        End Get
        Set(ByVal Value As String)
            _TypeSupport = value
        End Set
    End Property

    Public Property Sigle() As String
        Get
            Return _Sigle
        End Get
        Set(ByVal Value As String)
            _Sigle = value
        End Set
    End Property

    Public Property Organisme() As String
        Get
            Return _Organisme
        End Get
        Set(ByVal Value As String)
            _Organisme = value
        End Set
    End Property

    Public Property Dimension() As String
        Get
            Return _Dimension
        End Get
        Set(ByVal Value As String)
            _Dimension = value
        End Set
    End Property

    Public Property DateCreation() As System.Nullable(Of DateTime)
        Get
            Return _DateCreation
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateCreation = value
        End Set
    End Property

    Public Property DateModification() As System.Nullable(Of DateTime)
        Get
            Return _DateModification
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateModification = value
        End Set
    End Property

    Public Property Identificateur() As String
        Get
            Return _Identificateur
        End Get
        Set(ByVal Value As String)
            _Identificateur = value
        End Set
    End Property

    Public Property Descripteur() As String
        Get
            Return _Descripteur
        End Get
        Set(ByVal Value As String)
            _Descripteur = value
        End Set
    End Property

    ''' <summary>
    ''' Like TitreContenu, this can return Nothing on a row where the setter was never called,
    ''' because its field starts uninitialised.
    ''' </summary>
    Public Property CalendrierCodeClassComplet() As String
        Get
            Return _CalendrierCodeClassComplet
        End Get
        Set(ByVal Value As String)
            _CalendrierCodeClassComplet = value
        End Set
    End Property

    Public Property AutreRegle() As String
        Get
            Return _AutreRegle
        End Get
        Set(ByVal Value As String)
            _AutreRegle = value
        End Set
    End Property

    Public Property TypeDocument() As String
        Get
            Return _TypeDocument
        End Get
        Set(ByVal Value As String)
            _TypeDocument = value
        End Set
    End Property

    Public Property DateReelle() As Nullable(Of DateTime)
        Get
            Return _DateReelle
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DateReelle = value
        End Set
    End Property

    Public Property TitreMeta() As String
        Get
            Return _TitreMeta
        End Get
        Set(ByVal Value As String)
            _TitreMeta = value
        End Set
    End Property

    Public Property ValeurMeta() As String
        Get
            Return _ValeurMeta
        End Get
        Set(ByVal Value As String)
            _ValeurMeta = value
        End Set
    End Property

    Public Property Depot() As String
        Get
            Return _Depot
        End Get
        Set(ByVal Value As String)
            _Depot = value
        End Set
    End Property

    Public Property Responsable() As String
        Get
            Return _Responsable
        End Get
        Set(ByVal Value As String)
            _Responsable = value
        End Set
    End Property

    Public Property TitreDossier() As String
        Get
            Return _TitreDossier
        End Get
        Set(ByVal Value As String)
            _TitreDossier = value
        End Set
    End Property

    Public Property DateTransfert() As System.Nullable(Of DateTime)
        Get
            Return _DateTransfert
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))
            _DateTransfert = value
        End Set
    End Property

    Public Property IdDepot() As Int64
        Get
            Return _IdDepot
        End Get
        Set(ByVal Value As Int64)
            _IdDepot = value
        End Set
    End Property

    ''' <summary>
    ''' Selects which branch Delais uses. Only DETAILLE together with a positive IdObjet reads the
    ''' object's own schedule.
    ''' </summary>
    Public Property TypeContainer() As Contenant.TYPECONTENU
        Get
            Return _TypeContainer
        End Get
        Set(ByVal value As Contenant.TYPECONTENU)
            _TypeContainer = value
        End Set
    End Property

    ''' <summary>
    ''' Starts with no value. Nothing here checks that DateDe falls on or before DateA, so reversed
    ''' bounds are kept as set.
    ''' </summary>
    Public Property DateDe() As Nullable(Of DateTime)
        Get
            Return _DateDe
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DateDe = value
        End Set
    End Property

    Public Property DateA() As Nullable(Of DateTime)
        Get
            Return _DateA
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _DateA = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so no numeric format or range is enforced on the year value.
    ''' </summary>
    Public Property AnneeFinanciere() As String
        Get
            Return _AnneeFinanciere
        End Get
        Set(ByVal value As String)
            _AnneeFinanciere = value
        End Set
    End Property

    ''' <summary>
    ''' Must hold a session before Delais is read on this row.
    ''' </summary>
    Public Property OSession() As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession
        Get
            ' Returns the stored reference with no null check. Delais reads this getter for each
            ' lookup it makes, so the session in place at the time of the read is the one used.
            Return _OSession
        End Get
        Set(ByVal value As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
            _OSession = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from DateDisposition above; setting either date leaves the other unchanged.
    ''' </summary>
    Public Property DateDispositionContenu() As System.Nullable(Of DateTime)
        Get
            Return _DateDispositionContenu
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _DateDispositionContenu = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the retention period code shown on reports by joining up to three period codes with
    ''' "-", in the order active, semi-active, inactive. Example: active code "2", semi-active code
    ''' "5" and an inactive period with an empty code of type VIGUEUR give "2-5-888". Nothing is
    ''' cached, so every read queries the data layer again. OSession must be set first, because
    ''' every lookup is given it.
    ''' </summary>
    Public ReadOnly Property Delais() As String
        Get
            ' Starts empty and is returned unchanged when neither branch applies. A SOMMAIRE row
            ' with Regle = 0, or a DETAILLE row with IdObjet = 0 and Regle = 0, both read as an
            ' empty string.
            Dim oresult As String = String.Empty
            ' Reused for each of the up to three period lookups in whichever branch runs. Every
            ' use assigns it first, so a period fetched earlier never leaks into a later step.
            Dim ocalendrierDC As DelaisConservation
            ' The whole computation sits inside this block, so an exception from any lookup ends
            ' the read before anything is returned.
            Try
                'Si Contenu sommaire detaillé
                If Me.TypeContainer = Contenant.TYPECONTENU.DETAILLE AndAlso Me.IdObjet > 0 Then
                    ' Reading this property overwrites the inherited CalendrierConservation with a
                    ' freshly loaded schedule, so a value a caller set there does not survive a
                    ' read of Delais.
                    Me.CalendrierConservation = Calendrier.GetCalendrier(Me.IdObjet, OSession)
                    ' With evaluates Me.CalendrierConservation once, so every member access inside
                    ' reads from the schedule just loaded rather than going back through the
                    ' property each time.
                    With Me.CalendrierConservation
                        ' Any copy type other than Primaire takes the secondary copy's periods in
                        ' the Else branch.
                        If .TypeExemplaire = ExemplaireTypes.Primaire Then
                            ' An id of 0 means there is no period of that kind, and the period is
                            ' skipped without adding a separator. A lookup that returns Nothing is
                            ' skipped the same way.
                            If .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Then
                                ' Each period is a separate data-layer call. A primary copy with
                                ' all three ids set costs three lookups on top of GetCalendrier,
                                ' and they are repeated on every read of Delais.
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
                                If Not ocalendrierDC Is Nothing Then
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' The active period opens the result, so it is assigned rather
                                    ' than appended.
                                    oresult = ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' Trace for a primary copy with active id 0, semi-active code "5" and
                            ' an empty inactive code of type VIGUEUR: oresult stays "", becomes
                            ' "5", then becomes "5-888".
                            If .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' The dash is added only when the result already holds text,
                                    ' so a skipped first period leaves no leading separator.
                                    If oresult <> String.Empty Then
                                        ' The dash goes in before the code is fetched and
                                        ' substituted. An empty code of a type that
                                        ' GetDelaiCodeEmpty does not replace would therefore leave
                                        ' a trailing dash, as in "5-".
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' ToString on a String returns the same text. The code
                                    ' appended here is the value GetDelaiCodeEmpty just wrote back
                                    ' into ocalendrierDC.Code, so the fetched object itself now
                                    ' holds the substitute.
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' The inactive period is tested last, so whenever its code is present
                            ' it ends the string.
                            If .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' Same guard as for the semi-active period: the dash is added
                                    ' only after earlier text, so an inactive-only schedule gives
                                    ' just its code.
                                    If oresult <> String.Empty Then
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' Appends the inactive code. With all three periods present,
                                    ' the result has two dashes, for example "2-5-10".
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                        Else
                            ' Same three periods in the same order as the primary copy, read from
                            ' ExemplaireSecondaire.
                            If .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0 Then
                                ' The secondary copy opens its result by assignment as well.
                                ' Because the primary and secondary branches exclude each other,
                                ' oresult is still empty at this point.
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
                                If Not ocalendrierDC Is Nothing Then
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' Assigning here instead of appending means nothing from
                                    ' another source can sit ahead of the active code.
                                    oresult = ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' Trace for a secondary copy with active code "1", no semi-active id
                            ' and inactive code "3": this test fails, and the inactive step then
                            ' makes "1-3".
                            If .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' The dash rule is the same as in the primary branch, so the
                                    ' secondary copy also never starts with a separator.
                                    If oresult <> String.Empty Then
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' As in the primary branch, the substituted code has already
                                    ' been written into ocalendrierDC.Code before it is appended.
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' The inactive period closes the secondary copy's string, as it does
                            ' for the primary copy.
                            If .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' Guard against a leading dash when neither earlier period
                                    ' produced text.
                                    If oresult <> String.Empty Then
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' Last append of the secondary branch. Control then leaves the
                                    ' With block, and oresult is returned after the Try.
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                        End If
                    End With
                    'CAS sommaire et serie
                ElseIf Me.Regle > 0 Then
                    ' The class has a String property named RegleConservation, so a bare
                    ' RegleConservation in an expression would bind to that property. The full
                    ' Global path makes the call reach the type's shared GetRegleConservation
                    ' instead.
                    Dim o_Regle As RegleConservation = Global.GALMEZA.Weldarex.AlroTo.GED.RegleConservation.GetRegleConservation(Me.Regle,
                                                                                                       OSession)
                    ' A rule lookup that returns Nothing leaves oresult empty and raises no
                    ' exception.
                    If Not o_Regle Is Nothing Then
                        ' Only ExemplairePrimaire is read in this branch, and TypeExemplaire is
                        ' not consulted, so a row that goes through Regle never shows
                        ' secondary-copy periods.
                        With o_Regle
                            ' Same order and separator rule as the schedule branch above.
                            If .ExemplairePrimaire.IDDelaisActif <> 0 Then
                                ' Example: Regle = 12 with active id 0, a semi-active code "3" and
                                ' an empty inactive code of type VERIFICATION. This test fails,
                                ' and the next two steps give "3" and then "3-777".
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .ExemplairePrimaire.IDDelaisActif)
                                If Not ocalendrierDC Is Nothing Then
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' The active code opens the string by assignment, matching the
                                    ' schedule branch.
                                    oresult = ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' The semi-active period follows the active one, and each is a
                            ' separate lookup with the same OSession.
                            If .ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .ExemplairePrimaire.IDDelaisSemiActif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' The dash is added only after existing text, so a rule with
                                    ' no active period does not start with a separator.
                                    If oresult <> String.Empty Then
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' Appends the code after substitution. A code that is already
                                    ' non-empty goes in exactly as the lookup returned it.
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                            ' The inactive period is last here too, keeping the active,
                            ' semi-active, inactive order that a report reader relies on.
                            If .ExemplairePrimaire.IDDelaisInactif <> 0 Then
                                ocalendrierDC = DelaisConservation.GetDelaisConservation(OSession, .ExemplairePrimaire.IDDelaisInactif)
                                If Not ocalendrierDC Is Nothing Then
                                    ' Same separator guard as the earlier steps.
                                    If oresult <> String.Empty Then
                                        oresult &= "-"
                                    End If
                                    'Verifier si le delai est vide(Vrai-si code Verification; faux-si code vigueur)
                                    ocalendrierDC.Code = GetDelaiCodeEmpty(ocalendrierDC.Code, ocalendrierDC.TypeDelais)
                                    ' Last append of the rule branch. With all three periods
                                    ' present, the result looks like "2-5-10".
                                    oresult &= ocalendrierDC.Code.ToString()
                                End If
                            End If
                        End With
                    End If
                End If
            Catch ex As Exception
                ' Throw with no operand rethrows the caught exception with its original stack
                ' trace. Any lookup failure reaches the report caller, and the partly built
                ' oresult is discarded.
                Throw
            End Try
            ' Reached only when no exception occurred. The string may be empty, a single code, or
            ' up to three codes joined by dashes.
            Return oresult
        End Get
    End Property

    ''' <summary>
    ''' Each query method asks the factory for the DAL registered as "ContenantReportEntity" and
    ''' casts it with DirectCast. The cast throws InvalidCastException if that object does not
    ''' implement IContenantReportEntityDAL. No argument is checked here, so Nothing lists, empty
    ''' arrays and reversed bounds reach the data layer as given.
    ''' </summary>
    Public Shared Function GetContenantReport(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
           ByVal idConvention As Int64, ByVal typeRapport As String, ByVal de As String, ByVal a As String, ByVal etat As String(),
           ByVal unitAdmList As List(Of Int64)) As List(Of ContenantReportEntity)
        ' Typed as the interface, so the call below binds to
        ' IContenantReportEntityDAL.GetContenantReport whatever concrete class the factory
        ' returns.
        Dim oDao As IContenantReportEntityDAL
        ' The factory is asked on every call, and this class keeps no DAL between calls, so each
        ' report fetch does its own lookup with the session it is given.
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' oSession goes both to the factory and to the query. The list comes back exactly as the
        ' DAL built it, with no filtering or sorting here.
        Return oDao.GetContenantReport(oSession, idConvention, typeRapport, de, a, etat, unitAdmList)
    End Function


    ''' <summary>
    ''' Returns a SortableBindingList rather than a List, for callers that bind and sort the result.
    ''' The tri argument is passed through untouched.
    ''' </summary>
    Public Shared Function GetSerieContenantReport(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
        ByVal idConvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deDescription As String,
        ByVal aDescription As String, ByVal deAdrConservation As String, ByVal aAdrConservation As String,
        RegleConservation As String, ByVal AutreRegle As String, ByVal TypeDocument As String, ByVal deDateOuverture As Date,
        ByVal aDateOuverture As Date, ByVal deDateDisposition As Date, ByVal aDateDisposition As Date, ByVal etat As String(),
        ByVal serieContenant As String(), ByVal disposition As String(), ByVal version As String,
        ByVal unitAdmList As List(Of Int64), ByVal tri As Int64) As SortableBindingList(Of ContenantReportEntity)
        ' Same lookup and cast as GetContenantReport, under the same registration key.
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)
        ' Inside this shared method, the parameters RegleConservation, AutreRegle and TypeDocument
        ' hide the properties of the same names, so these names forward the arguments. The Date
        ' bounds are plain Date, and passing Nothing for one gives Date.MinValue.
        Return oDao.GetSerieContenantReport(oSession, idConvention, deNoContenant, aNoContenant, deDescription,
                                            aDescription, deAdrConservation, aAdrConservation, RegleConservation,
                                            AutreRegle, TypeDocument, deDateOuverture, aDateOuverture, deDateDisposition,
                                            aDateDisposition, etat, serieContenant, disposition, version,
                                            unitAdmList, tri)
    End Function

    ''' <summary>
    ''' LabelPosition is handed to the data layer unchanged, and this class does not read it.
    ''' </summary>
    Public Shared Function GetContenantLabelReport(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
           ByVal idconvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String,
           ByVal aAdr As String, ByVal ucDateCreationDe As Date, ByVal ucDateCreationA As Date, ByVal LabelPosition As Integer,
           ByVal unitAdmList As List(Of Int64)) As List(Of ContenantReportEntity)
        ' The lookup here is the same as in the other query methods; only the DAL method called
        ' differs.
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' Both creation-date bounds are Date rather than Nullable, so the caller always supplies a
        ' concrete range.
        Return oDao.GetContenantLabelReport(oSession, idconvention, deNoContenant, aNoContenant, deAdr, aAdr, ucDateCreationDe, ucDateCreationA, LabelPosition, unitAdmList)
    End Function


    ''' <summary>
    ''' Takes the same arguments as GetContenantLabelReport except the two address bounds, and calls
    ''' the DAL's GetContenuSommaireLabelReport instead.
    ''' </summary>
    Public Shared Function GetContenuSommaireLabelReport(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
          ByVal idconvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String,
          ByVal ucDateCreationDe As Date, ByVal ucDateCreationA As Date, ByVal LabelPosition As Integer,
          ByVal unitAdmList As List(Of Int64)) As List(Of ContenantReportEntity)
        ' Same factory lookup and DirectCast as the other methods, with the same
        ' InvalidCastException if the registered object does not implement the interface.
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' LabelPosition and unitAdmList go through unchanged, as in the container label report.
        Return oDao.GetContenuSommaireLabelReport(oSession, idconvention, deNoContenant, aNoContenant, ucDateCreationDe, ucDateCreationA, LabelPosition, unitAdmList)
    End Function


    ''' <summary>
    ''' params is taken ByRef. If the data layer's parameter is ByRef as well, what the data layer
    ''' assigns reaches the caller. nbrItemsByPage is an Int16, so it cannot exceed 32767.
    ''' </summary>
    Public Shared Function GetBordereauTransfert(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
        ByVal reportType As String, ByVal idconvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String,
        ByVal RegleConservation As String, ByVal TypeDocument As String, ByVal AutreRegle As String,
        ByVal ucDateTraitementPrevueDe As Date, ByVal ucDateTraitementPrevueA As Date, ByVal ucDateTraitementReelleDe As Date,
        ByVal ucDateTraitementReelleA As Date, ByVal etat As String(), ByVal statut As String(), ByVal disposition As String(),
        ByVal unitAdmList As List(Of Int64), ByVal nbrItemsByPage As Int16, ByRef params As Parametres) As List(Of ContenantReportEntity)
        ' The lookup happens before any use of params, so a failing cast leaves the caller's
        ' params untouched.
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' The three String arrays etat, statut and disposition and unitAdmList are reference types
        ' passed ByVal, so the data layer receives the caller's own arrays and list rather than
        ' copies.
        Return oDao.GetBordereauTransfert(oSession, reportType, idconvention, deNoContenant, aNoContenant, RegleConservation, TypeDocument, AutreRegle, ucDateTraitementPrevueDe, ucDateTraitementPrevueA, ucDateTraitementReelleDe, ucDateTraitementReelleA, etat, statut, disposition, unitAdmList, nbrItemsByPage, params)
    End Function

    ''' <summary>
    ''' Takes exactly the same parameters as GetContratsAMicrofilmer below. The two differ only in
    ''' which DAL method they call.
    ''' </summary>
    Public Shared Function GetContratsAEcheance(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
         ByVal idconvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String,
         ByVal aAdr As String, ByVal statut As String()) As List(Of ContenantReportEntity)
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' The statut array is forwarded as is. A Nothing or empty array reaches the data layer
        ' unchanged.
        Return oDao.GetContratsAEcheance(oSession, idconvention, deNoContenant, aNoContenant, deAdr, aAdr, statut)
    End Function

    ''' <summary>
    ''' Parameter list identical to GetContratsAEcheance; only the DAL query called differs.
    ''' </summary>
    Public Shared Function GetContratsAMicrofilmer(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
          ByVal idconvention As Int64, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String,
          ByVal aAdr As String, ByVal statut As String()) As List(Of ContenantReportEntity)
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(oSession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)

        ' The arguments are forwarded in the same order as they are declared.
        Return oDao.GetContratsAMicrofilmer(oSession, idconvention, deNoContenant, aNoContenant, deAdr, aAdr, statut)
    End Function

    ''' <summary>
    ''' typeTri is an Int64 sort selector passed straight through. Each de/a pair bounds one column,
    ''' so a caller supplies both ends of every range.
    ''' </summary>
    Public Shared Function GetDescriptionDocumentFonds(ByVal osession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
    ByVal idconvention As Int64, ByVal typeTri As Int64, ByVal denocontenant As String, ByVal anocontenant As String,
    ByVal deCote As String, ByVal aCote As String, ByVal deDateOuverture As Date, ByVal aDateOuverture As Date,
    ByVal deDateFermeture As Date, ByVal aDateFermeture As Date, ByVal deTitreDateCollation As String,
    ByVal aTitreDateCollation As String, ByVal dePorteeContenu As String, ByVal aPorteeContenu As String,
    ByVal deNotes As String, ByVal aNotes As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String,
    ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal deDescripteur As String,
    ByVal aDescripteur As String, ByVal UnitAdmList As List(Of Int64), ByVal statut As String()) As List(Of ContenantReportEntity)
        ' Factory lookup and cast written inline, as in the other methods above.
        Dim oDao As IContenantReportEntityDAL
        oDao = DirectCast(GEDEntite.DALFactory.GetDAL(osession, "ContenantReportEntity"),
                          IContenantReportEntityDAL)
        ' All 25 arguments are forwarded in declared order. Nothing here reorders or defaults
        ' them, so swapping two bounds at the call site swaps them in the query.
        Return oDao.GetDescriptionDocumentFonds(osession, idconvention, typeTri, denocontenant, anocontenant, deCote,
        aCote, deDateOuverture, aDateOuverture, deDateFermeture, aDateFermeture, deTitreDateCollation,
        aTitreDateCollation, dePorteeContenu, aPorteeContenu, deNotes, aNotes, deCodeSupport, aCodeSupport,
        deIdentificateur, aIdentificateur, deDescripteur, aDescripteur, UnitAdmList, statut)
    End Function

    ''' <summary>
    ''' Gets its DAL through GetDAL, the same factory lookup and cast that the other methods write
    ''' inline. Like GetSerieContenantReport, it returns a SortableBindingList.
    ''' </summary>
    Public Shared Function GetArchivesImprimees(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
        ByVal idconvention As Int64, ByVal typeRapport As String, ByVal typeTri As Int64, ByVal deNoContenant As String,
        ByVal aNoContenant As String, ByVal deCote As String, ByVal aCote As String, ByVal deCoteMicrofilm As String,
        ByVal aCoteMicrofilm As String, ByVal deAuteur As String, ByVal aAuteur As String, ByVal deTitre As String,
        ByVal aTitre As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String, ByVal deSigleCours As String,
        ByVal aSigleCours As String, ByVal deOrganisme As String, ByVal aOrganisme As String, ByVal deAnneePublication As String,
        ByVal aAnneePublication As String, ByVal deDimension As String, ByVal aDimension As String,
        ByVal UnitAdmList As List(Of Int64), ByVal statut As String()) As SortableBindingList(Of ContenantReportEntity)
        ' The GetDAL helper below replaces the inline factory call, but it performs the same
        ' lookup and cast, so failures surface here the same way.
        Return GetDAL(oSession).GetArchivesImprimees(oSession, idconvention, typeRapport, typeTri, deNoContenant,
        aNoContenant, deCote, aCote, deCoteMicrofilm, aCoteMicrofilm, deAuteur, aAuteur, deTitre, aTitre,
        deCodeSupport, aCodeSupport, deSigleCours, aSigleCours, deOrganisme, aOrganisme, deAnneePublication,
        aAnneePublication, deDimension, aDimension, UnitAdmList, statut)
    End Function

    ''' <summary>
    ''' Shared lookup for the report DAL. The key must match the name registered with the factory,
    ''' or the lookup does not yield this interface.
    ''' </summary>
    Private Shared Function GetDAL(ByVal session As DALSession) As IContenantReportEntityDAL
        ' One place for the key used by GetArchivesImprimees. A registration under another name
        ' makes DirectCast throw InvalidCastException, or leaves Nothing if the factory finds
        ' nothing.
        Return DirectCast(GEDEntite.DALFactory.GetDAL(session, "ContenantReportEntity"), IContenantReportEntityDAL)
    End Function

    ''' <summary>
    ''' Replaces an empty period code according to the period's type: VERIFICATION gives "777",
    ''' MISEAJOUR gives "999" and VIGUEUR gives "888". A non-empty code is returned unchanged. An
    ''' empty code of any other type stays empty.
    ''' </summary>
    Private Shared Function GetDelaiCodeEmpty(ByVal code As String, ByVal type As DelaisType) As String
        ' Starts as the input, so every path that makes no replacement returns the code exactly as
        ' given.
        Dim result As String
        result = code
        ' With the VB = operator a Nothing string equals String.Empty, so a null code is replaced
        ' too.
        If code = String.Empty Then
            ' There is no Case Else. A Nothing code of any other type therefore comes back as
            ' Nothing, not as String.Empty, and a code of only spaces never matches String.Empty
            ' and is kept.
            Select Case type
                'Verification
                Case DelaisType.VERIFICATION
                    ' Example: code "" with type VERIFICATION gives "777", while code "4" with the
                    ' same type gives "4".
                    result = "777"
                    'Mise a jour
                Case DelaisType.MISEAJOUR
                    ' Example: an empty code of type MISEAJOUR gives "999".
                    result = "999"
                    'Vigueur
                Case DelaisType.VIGUEUR
                    ' Example: an empty code of type VIGUEUR gives "888". This value is the one
                    ' that completes the "2-5-888" case traced in Delais.
                    result = "888"
            End Select
        End If
        ' The caller assigns this back into the period's Code before appending it to the Delais
        ' string.
        Return result
    End Function

End Class
