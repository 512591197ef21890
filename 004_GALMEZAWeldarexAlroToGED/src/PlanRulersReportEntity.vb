Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Flat report row for one rule of a classification plan. Paper and digital data run side by side.
''' For each of the principal and secondary copies, each phase (active, semi-active, inactive) holds
''' up to three support codes plus a retention code, a retention type, a remark and a reference. The
''' read-only properties below turn these fields into display text. Values come from the data layer
''' through the shared GetData functions.
''' </summary>
Public Class PlanRulersReportEntity
    Inherits GEDEntite


    ''' <summary>
    ''' Long ids such as this one start at 0 rather than Nothing, so a row whose id was never
    ''' assigned reads back as 0, and the type cannot tell that apart from a real id of 0.
    ''' </summary>
    Private _IdConvention As Long
    ''' <summary>
    ''' String fields start as String.Empty, so the display getters, which test against
    ''' String.Empty, treat an unset field as absent. The setters accept Nothing, which the VB
    ''' comparisons treat the same way.
    ''' </summary>
    Private _Convention As String = String.Empty

    ''' <summary>
    ''' Classification code id. Like the other Long ids it has no unset state and stays 0 until a
    ''' value is assigned through its property.
    ''' </summary>
    Private _IdCodeClassification As Long
    ''' <summary>
    ''' Parent of the classification code above, held as a plain Long. With no nullable wrapper, a
    ''' missing parent can only appear as some number, which is 0 by default.
    ''' </summary>
    Private _IdCodeClassificationParent As Long
    Private _CodesClassificationTitre As String = String.Empty
    Private _CodesClassificationRemarque As String = String.Empty
    ''' <summary>
    ''' The classification code, its title and its remark are three independent strings. Setting one
    ''' does not touch the others, and each is returned exactly as stored.
    ''' </summary>
    Private _CodesClassification As String = String.Empty

    ''' <summary>
    ''' PlanCode is the first half of the key built by SortPlanCodeRegleCode; _RegleCode supplies
    ''' the second half.
    ''' </summary>
    Private _PlanCode As String = String.Empty
    Private _PlanTitre As String = String.Empty
    ''' <summary>
    ''' Plan remark and plan descriptor are read by PlanRemarqueAndDescripteur, which labels each
    ''' one and writes them on separate lines, remark first.
    ''' </summary>
    Private _PlanRemarque As String = String.Empty
    Private _PlanDescripteur As String = String.Empty

    ''' <summary>
    ''' Second half of the SortPlanCodeRegleCode key. It is appended directly after PlanCode with no
    ''' separator, so the boundary between the two codes is lost in the key.
    ''' </summary>
    Private _RegleCode As String = String.Empty
    Private _GrpUnAdmTitre As String = String.Empty
    Private _GrpUnAdmDescription As String = String.Empty
    ''' <summary>
    ''' Nullable: Nothing when no approval date is set.
    ''' </summary>
    Private _RegleDateApprobation As Date?
    ''' <summary>
    ''' Held as a String rather than a Boolean, so the setter keeps any text it receives, Nothing
    ''' included. Nothing in this class turns it into a flag.
    ''' </summary>
    Private _RegleIsEssentiel As String = String.Empty


    ''' <summary>
    ''' Three slots per copy and phase. The per-phase getters list the slots in order 1, 2, 3
    ''' through ConcatSupportsCodes, and the merged getters such as SupportsCodesPrincipal start
    ''' from these three active slots.
    ''' </summary>
    Private _SupportCodePrincipalActif1 As String = String.Empty
    Private _SupportCodePrincipalActif2 As String = String.Empty
    Private _SupportCodePrincipalActif3 As String = String.Empty
    Private _SupportCodeSecondaireActif1 As String = String.Empty
    Private _SupportCodeSecondaireActif2 As String = String.Empty
    Private _SupportCodeSecondaireActif3 As String = String.Empty


    ''' <summary>
    ''' Semi-active slots are the second group merged by SupportsCodesPrincipal and
    ''' SupportsCodesSecondaire, so each one is checked against the active codes already written
    ''' before it is added.
    ''' </summary>
    Private _SupportCodePrincipalSemiActif1 As String = String.Empty
    Private _SupportCodePrincipalSemiActif2 As String = String.Empty
    Private _SupportCodePrincipalSemiActif3 As String = String.Empty
    Private _SupportCodeSecondaireSemiActif1 As String = String.Empty
    Private _SupportCodeSecondaireSemiActif2 As String = String.Empty
    Private _SupportCodeSecondaireSemiActif3 As String = String.Empty

    ''' <summary>
    ''' Inactive slots are merged last, after both the active and the semi-active codes, and each is
    ''' skipped when its text already occurs anywhere in the merged string.
    ''' </summary>
    Private _SupportCodePrincipalInactif1 As String = String.Empty
    Private _SupportCodePrincipalInactif2 As String = String.Empty
    Private _SupportCodePrincipalInactif3 As String = String.Empty
    Private _SupportCodeSecondaireInactif1 As String = String.Empty
    Private _SupportCodeSecondaireInactif2 As String = String.Empty
    Private _SupportCodeSecondaireInactif3 As String = String.Empty


    ''' <summary>
    ''' One retention code per copy and phase. Being text, the value keeps leading zeros or letters
    ''' exactly as the data layer sets them.
    ''' </summary>
    Private _DelaisCodePrincipalActif As String = String.Empty
    Private _DelaisCodePrincipalSemiActif As String = String.Empty
    Private _DelaisCodePrincipalInactif As String = String.Empty
    Private _DelaisCodeSecondaireActif As String = String.Empty
    Private _DelaisCodeSecondaireSemiActif As String = String.Empty
    Private _DelaisCodeSecondaireInactif As String = String.Empty


    ''' <summary>
    ''' These retention types start at the enum's zero value until the data layer sets them.
    ''' </summary>
    Private _DelaisTypePrincipalActif As DelaisType = 0
    ''' <summary>
    ''' Each retention type sits beside the retention code of the same copy and phase. The two are
    ''' set through separate properties, and nothing here keeps them in step.
    ''' </summary>
    Private _DelaisTypePrincipalSemiActif As DelaisType = 0
    Private _DelaisTypePrincipalInactif As DelaisType = 0
    Private _DelaisTypeSecondaireActif As DelaisType = 0
    Private _DelaisTypeSecondaireSemiActif As DelaisType = 0
    Private _DelaisTypeSecondaireInactif As DelaisType = 0

    ''' <summary>
    ''' Paper phase remarks. RegleRemarquesConcat lists all six with labels,
    ''' RegleRemarquesConcatForm numbers them with duplicate checks, and RegleRemarquesInactif takes
    ''' only the two inactive ones.
    ''' </summary>
    Private _RegleRemarquePrincipalActif As String = String.Empty
    Private _RegleRemarquePrincipalSemiActif As String = String.Empty
    Private _RegleRemarquePrincipalInactif As String = String.Empty
    Private _RegleRemarqueSecondaireActif As String = String.Empty
    Private _RegleRemarqueSecondaireSemiActif As String = String.Empty
    Private _RegleRemarqueSecondaireInactif As String = String.Empty


    ''' <summary>
    ''' One reference per copy and phase, in the same order as the remark fields above: principal
    ''' active, semi-active and inactive, then the secondary ones.
    ''' </summary>
    Private _RefRemPrincipalActif As String = String.Empty
    Private _RefRemPrincipalSemiActif As String = String.Empty
    Private _RefRemPrincipalInactif As String = String.Empty

    Private _RefRemSecondaireActif As String = String.Empty
    Private _RefRemSecondaireSemiActif As String = String.Empty
    Private _RefRemSecondaireInactif As String = String.Empty

    ''' <summary>
    ''' FLR is written by RegleRemarquesConcat under the "FLR" label, after the document type and
    ''' before the general remark.
    ''' </summary>
    Private _RegleFLR As String = String.Empty
    Private _RegleTitre As String = String.Empty
    ''' <summary>
    ''' RegleRemarque is not part of RegleRemarquesConcat. It appears through RegleRemarquesConcat2
    ''' and RegleRemarqueAndDescripteur, and in both a lone vbNullChar is written without its label.
    ''' </summary>
    Private _RegleRemarque As String = String.Empty
    ''' <summary>
    ''' Rule descriptor. RegleRemarqueAndDescripteur writes it on the line after RegleRemarque, or
    ''' as the first line when the remark is empty.
    ''' </summary>
    Private _RegleDescripteur As String = String.Empty
    ''' <summary>
    ''' The only field RegleCalender reads. Empty or Nothing makes that property return
    ''' String.Empty.
    ''' </summary>
    Private _RegleNumCalender As String = String.Empty

    Private _RegleId As Long
    ''' <summary>
    ''' The fields from _RegleTypeDocument to _RegleNoRegleRecueil each add at most one labelled
    ''' line to RegleRemarquesConcat. The order there is fixed by that getter, not by the order of
    ''' the declarations here.
    ''' </summary>
    Private _RegleTypeDocument As String = String.Empty
    Private _RegleBanqueDonnee As String = String.Empty
    Private _RegleSystemeInfo As String = String.Empty
    Private _RegleNoAnnexe As String = String.Empty
    Private _RegleRecueil As String = String.Empty
    Private _RegleNoRegleRecueil As String = String.Empty
    ''' <summary>
    ''' Text value stored and returned as is, like _RegleIsEssentiel.
    ''' </summary>
    Private _RegleIsConfidentiel As String = String.Empty

    ''' <summary>
    ''' Each field from here on mirrors the paper field of the same name without "Num". The display
    ''' getters process the two sets in parallel, paper first.
    ''' </summary>
    Private _SupportCodePrincipalNumActif1 As String = String.Empty
    Private _SupportCodePrincipalNumActif2 As String = String.Empty
    Private _SupportCodePrincipalNumActif3 As String = String.Empty
    Private _SupportCodeSecondaireNumActif1 As String = String.Empty
    Private _SupportCodeSecondaireNumActif2 As String = String.Empty
    Private _SupportCodeSecondaireNumActif3 As String = String.Empty


    Private _SupportCodePrincipalNumSemiActif1 As String = String.Empty
    Private _SupportCodePrincipalNumSemiActif2 As String = String.Empty
    Private _SupportCodePrincipalNumSemiActif3 As String = String.Empty
    Private _SupportCodeSecondaireNumSemiActif1 As String = String.Empty
    Private _SupportCodeSecondaireNumSemiActif2 As String = String.Empty
    Private _SupportCodeSecondaireNumSemiActif3 As String = String.Empty

    Private _SupportCodePrincipalNumInactif1 As String = String.Empty
    Private _SupportCodePrincipalNumInactif2 As String = String.Empty
    Private _SupportCodePrincipalNumInactif3 As String = String.Empty
    Private _SupportCodeSecondaireNumInactif1 As String = String.Empty
    Private _SupportCodeSecondaireNumInactif2 As String = String.Empty
    Private _SupportCodeSecondaireNumInactif3 As String = String.Empty


    ''' <summary>
    ''' Digital retention codes, held as text in the same copy and phase layout as the paper
    ''' retention codes.
    ''' </summary>
    Private _DelaisCodePrincipalNumActif As String = String.Empty
    Private _DelaisCodePrincipalNumSemiActif As String = String.Empty
    Private _DelaisCodePrincipalNumInactif As String = String.Empty
    Private _DelaisCodeSecondaireNumActif As String = String.Empty
    Private _DelaisCodeSecondaireNumSemiActif As String = String.Empty
    Private _DelaisCodeSecondaireNumInactif As String = String.Empty


    Private _DelaisTypePrincipalNumActif As DelaisType = 0
    Private _DelaisTypePrincipalNumSemiActif As DelaisType = 0
    Private _DelaisTypePrincipalNumInactif As DelaisType = 0
    Private _DelaisTypeSecondaireNumActif As DelaisType = 0
    Private _DelaisTypeSecondaireNumSemiActif As DelaisType = 0
    Private _DelaisTypeSecondaireNumInactif As DelaisType = 0

    ''' <summary>
    ''' Digital phase remarks. In RegleRemarquesConcatForm each is compared with one or two remarks
    ''' of the same phase before it gets a number, so a non-empty value is not always printed there.
    ''' </summary>
    Private _RegleRemarquePrincipalNumActif As String = String.Empty
    Private _RegleRemarquePrincipalNumSemiActif As String = String.Empty
    Private _RegleRemarquePrincipalNumInactif As String = String.Empty
    Private _RegleRemarqueSecondaireNumActif As String = String.Empty
    Private _RegleRemarqueSecondaireNumSemiActif As String = String.Empty
    Private _RegleRemarqueSecondaireNumInactif As String = String.Empty

    Private _RefRemPrincipalNumActif As String = String.Empty
    Private _RefRemPrincipalNumSemiActif As String = String.Empty
    Private _RefRemPrincipalNumInactif As String = String.Empty
    Private _RefRemSecondaireNumActif As String = String.Empty
    Private _RefRemSecondaireNumSemiActif As String = String.Empty
    Private _RefRemSecondaireNumInactif As String = String.Empty

    ''' <summary>
    ''' General remark and collection title are both written near the end of RegleRemarquesConcat,
    ''' under the "RemarqueGenerale" and "TitreRegleRecueil" labels.
    ''' </summary>
    Private _RegleRemarqueGenerale As String = String.Empty
    Private _TitreRecueil As String = String.Empty

    ''' <summary>
    ''' Collection id and rule-in-collection id, both Long and 0 until set. The text getters print
    ''' the collection name and number strings, not these ids.
    ''' </summary>
    Private _IdRecueil As Long
    Private _IdRegleRecueil As Long



#Region "Public Properties"

    Public Property IdConvention() As Long
        Get
            Return _IdConvention
        End Get
        Set(ByVal value As Long)
            _IdConvention = value
        End Set
    End Property

    Public Property Convention() As String
        Get
            Return _Convention
        End Get
        Set(ByVal value As String)
            _Convention = value
        End Set
    End Property

    Public Property IdCodeClassification() As Long
        Get
            Return _IdCodeClassification
        End Get
        Set(ByVal value As Long)
            _IdCodeClassification = value
        End Set
    End Property

    Public Property IdCodeClassificationParent() As Long
        Get
            Return _IdCodeClassificationParent
        End Get
        Set(ByVal value As Long)
            _IdCodeClassificationParent = value
        End Set
    End Property

    Public Property CodesClassificationTitre() As String
        Get
            Return _CodesClassificationTitre
        End Get
        Set(ByVal value As String)
            _CodesClassificationTitre = value
        End Set
    End Property

    Public Property CodesClassificationRemarque() As String
        Get
            Return _CodesClassificationRemarque
        End Get
        Set(ByVal value As String)
            _CodesClassificationRemarque = value
        End Set
    End Property

    Public Property CodesClassification() As String
        Get
            Return _CodesClassification
        End Get
        Set(ByVal value As String)
            _CodesClassification = value
        End Set
    End Property

    ''' <summary>
    ''' PlanCode and RegleCode together make SortPlanCodeRegleCode. That key is rebuilt on every
    ''' read, so changing either property changes the sort key at once.
    ''' </summary>
    Public Property PlanCode() As String
        Get
            Return _PlanCode
        End Get
        Set(ByVal value As String)
            _PlanCode = value
        End Set
    End Property

    Public Property PlanTitre() As String
        Get
            Return _PlanTitre
        End Get
        Set(ByVal value As String)
            _PlanTitre = value
        End Set
    End Property

    Public Property PlanRemarque() As String
        Get
            Return _PlanRemarque
        End Get
        Set(ByVal value As String)
            _PlanRemarque = value
        End Set
    End Property

    Public Property PlanDescripteur() As String
        Get
            Return _PlanDescripteur
        End Get
        Set(ByVal value As String)
            _PlanDescripteur = value
        End Set
    End Property

    ''' <summary>
    ''' Changing RegleCode changes SortPlanCodeRegleCode at once. The key text is RegleCode appended
    ''' directly after PlanCode.
    ''' </summary>
    Public Property RegleCode() As String
        Get
            Return _RegleCode
        End Get
        Set(ByVal value As String)
            _RegleCode = value
        End Set
    End Property

    Public Property GrpUnAdmTitre() As String
        Get
            Return _GrpUnAdmTitre
        End Get
        Set(ByVal value As String)
            _GrpUnAdmTitre = value
        End Set
    End Property

    Public Property GrpUnAdmDescription() As String
        Get
            Return _GrpUnAdmDescription
        End Get
        Set(ByVal value As String)
            _GrpUnAdmDescription = value
        End Set
    End Property


    ''' <summary>
    ''' Readers must test HasValue before using Value, because Value on a Nullable(Of Date) with no
    ''' date throws InvalidOperationException.
    ''' </summary>
    Public Property RegleDateApprobation() As Date?
        Get
            Return _RegleDateApprobation
        End Get
        Set(ByVal value As Date?)
            _RegleDateApprobation = value
        End Set
    End Property

    Public Property RegleIsEssentiel() As String
        Get
            Return _RegleIsEssentiel
        End Get
        Set(ByVal value As String)
            _RegleIsEssentiel = value
        End Set
    End Property


    Public Property SupportCodePrincipalActif1() As String
        Get
            Return _SupportCodePrincipalActif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalActif1 = value
        End Set
    End Property

    Public Property SupportCodePrincipalActif2() As String
        Get
            Return _SupportCodePrincipalActif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalActif2 = value
        End Set
    End Property

    Public Property SupportCodePrincipalActif3() As String
        Get
            Return _SupportCodePrincipalActif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalActif3 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireActif1() As String
        Get
            Return _SupportCodeSecondaireActif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireActif1 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireActif2() As String
        Get
            Return _SupportCodeSecondaireActif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireActif2 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireActif3() As String
        Get
            Return _SupportCodeSecondaireActif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireActif3 = value
        End Set
    End Property


    Public Property SupportCodePrincipalSemiActif1() As String
        Get
            Return _SupportCodePrincipalSemiActif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalSemiActif1 = value
        End Set
    End Property

    Public Property SupportCodePrincipalSemiActif2() As String
        Get
            Return _SupportCodePrincipalSemiActif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalSemiActif2 = value
        End Set
    End Property

    Public Property SupportCodePrincipalSemiActif3() As String
        Get
            Return _SupportCodePrincipalSemiActif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalSemiActif3 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireSemiActif1() As String
        Get
            Return _SupportCodeSecondaireSemiActif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireSemiActif1 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireSemiActif2() As String
        Get
            Return _SupportCodeSecondaireSemiActif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireSemiActif2 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireSemiActif3() As String
        Get
            Return _SupportCodeSecondaireSemiActif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireSemiActif3 = value
        End Set
    End Property

    Public Property SupportCodePrincipalInactif1() As String
        Get
            Return _SupportCodePrincipalInactif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalInactif1 = value
        End Set
    End Property

    Public Property SupportCodePrincipalInactif2() As String
        Get
            Return _SupportCodePrincipalInactif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalInactif2 = value
        End Set
    End Property

    Public Property SupportCodePrincipalInactif3() As String
        Get
            Return _SupportCodePrincipalInactif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalInactif3 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireInactif1() As String
        Get
            Return _SupportCodeSecondaireInactif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireInactif1 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireInactif2() As String
        Get
            Return _SupportCodeSecondaireInactif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireInactif2 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireInactif3() As String
        Get
            Return _SupportCodeSecondaireInactif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireInactif3 = value
        End Set
    End Property


    Public Property DelaisCodePrincipalActif() As String
        Get
            Return _DelaisCodePrincipalActif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalActif = value
        End Set
    End Property

    Public Property DelaisCodePrincipalSemiActif() As String
        Get
            Return _DelaisCodePrincipalSemiActif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalSemiActif = value
        End Set
    End Property

    Public Property DelaisCodePrincipalInactif() As String
        Get
            Return _DelaisCodePrincipalInactif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalInactif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireActif() As String
        Get
            Return _DelaisCodeSecondaireActif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireActif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireSemiActif() As String
        Get
            Return _DelaisCodeSecondaireSemiActif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireSemiActif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireInactif() As String
        Get
            Return _DelaisCodeSecondaireInactif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireInactif = value
        End Set
    End Property


    Public Property DelaisTypePrincipalActif() As DelaisType
        Get
            Return _DelaisTypePrincipalActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalActif = value
        End Set
    End Property

    Public Property DelaisTypePrincipalSemiActif() As DelaisType
        Get
            Return _DelaisTypePrincipalSemiActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalSemiActif = value
        End Set
    End Property

    Public Property DelaisTypePrincipalInactif() As DelaisType
        Get
            Return _DelaisTypePrincipalInactif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalInactif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireActif() As DelaisType
        Get
            Return _DelaisTypeSecondaireActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireActif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireSemiActif() As DelaisType
        Get
            Return _DelaisTypeSecondaireSemiActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireSemiActif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireInactif() As DelaisType
        Get
            Return _DelaisTypeSecondaireInactif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireInactif = value
        End Set
    End Property


    Public Property RegleRemarquePrincipalActif() As String
        Get
            Return _RegleRemarquePrincipalActif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalActif = value
        End Set
    End Property

    Public Property RegleRemarquePrincipalSemiActif() As String
        Get
            Return _RegleRemarquePrincipalSemiActif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalSemiActif = value
        End Set
    End Property

    Public Property RegleRemarquePrincipalInactif() As String
        Get
            Return _RegleRemarquePrincipalInactif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalInactif = value
        End Set
    End Property

    Public Property RegleRemarqueSecondaireActif() As String
        Get
            Return _RegleRemarqueSecondaireActif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireActif = value
        End Set
    End Property

    Public Property RegleRemarqueSecondaireSemiActif() As String
        Get
            Return _RegleRemarqueSecondaireSemiActif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireSemiActif = value
        End Set
    End Property


    Public Property RegleRemarqueSecondaireInactif() As String
        Get
            Return _RegleRemarqueSecondaireInactif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireInactif = value
        End Set
    End Property


    Public Property RefRemPrincipalActif() As String
        Get
            Return _RefRemPrincipalActif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalActif = value
        End Set
    End Property

    Public Property RefRemPrincipalSemiActif() As String
        Get
            Return _RefRemPrincipalSemiActif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalSemiActif = value
        End Set
    End Property

    Public Property RefRemPrincipalInactif() As String
        Get
            Return _RefRemPrincipalInactif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalInactif = value
        End Set
    End Property

    Public Property RefRemSecondaireActif() As String
        Get
            Return _RefRemSecondaireActif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireActif = value
        End Set
    End Property

    Public Property RefRemSecondaireSemiActif() As String
        Get
            Return _RefRemSecondaireSemiActif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireSemiActif = value
        End Set
    End Property

    Public Property RefRemSecondaireInactif() As String
        Get
            Return _RefRemSecondaireInactif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireInactif = value
        End Set
    End Property

    Public Property RegleFLR() As String
        Get
            Return _RegleFLR
        End Get
        Set(ByVal value As String)
            _RegleFLR = value
        End Set
    End Property

    Public Property RegleTitre() As String
        Get
            Return _RegleTitre
        End Get
        Set(ByVal value As String)
            _RegleTitre = value
        End Set
    End Property

    Public Property RegleRemarque() As String
        Get
            Return _RegleRemarque
        End Get
        Set(ByVal value As String)
            _RegleRemarque = value
        End Set
    End Property

    Public Property RegleDescripteur() As String
        Get
            Return _RegleDescripteur
        End Get
        Set(ByVal value As String)
            _RegleDescripteur = value
        End Set
    End Property

    ''' <summary>
    ''' Setting vbNullChar here makes RegleCalender return that single character without the
    ''' "Calendrier" label. Any other non-empty text gets the label and a space in front.
    ''' </summary>
    Public Property RegleNumCalender() As String
        Get
            Return _RegleNumCalender
        End Get
        Set(ByVal value As String)
            _RegleNumCalender = value
        End Set
    End Property


    Public Property RegleId() As Long
        Get
            Return _RegleId
        End Get
        Set(ByVal value As Long)
            _RegleId = value
        End Set
    End Property

    Public Property RegleTypeDocument() As String
        Get
            Return _RegleTypeDocument
        End Get
        Set(ByVal value As String)
            _RegleTypeDocument = value
        End Set
    End Property


    Public Property RegleBanqueDonnee() As String
        Get
            Return _RegleBanqueDonnee
        End Get
        Set(ByVal value As String)
            _RegleBanqueDonnee = value
        End Set
    End Property

    Public Property RegleSystemeInfo() As String
        Get
            Return _RegleSystemeInfo
        End Get
        Set(ByVal value As String)
            _RegleSystemeInfo = value
        End Set
    End Property

    Public Property RegleNoAnnexe() As String
        Get
            Return _RegleNoAnnexe
        End Get
        Set(ByVal value As String)
            _RegleNoAnnexe = value
        End Set
    End Property

    Public Property RegleRecueil() As String
        Get
            Return _RegleRecueil
        End Get
        Set(ByVal value As String)
            _RegleRecueil = value
        End Set
    End Property

    Public Property RegleNoRegleRecueil() As String
        Get
            Return _RegleNoRegleRecueil
        End Get
        Set(ByVal value As String)
            _RegleNoRegleRecueil = value
        End Set
    End Property

    Public Property RegleIsConfidentiel() As String
        Get
            Return _RegleIsConfidentiel
        End Get
        Set(ByVal value As String)
            _RegleIsConfidentiel = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumActif1() As String
        Get
            Return _SupportCodePrincipalNumActif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumActif1 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumActif2() As String
        Get
            Return _SupportCodePrincipalNumActif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumActif2 = value
        End Set
    End Property

    Public Property SupportCodePrincipalNumActif3() As String
        Get
            Return _SupportCodePrincipalNumActif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumActif3 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumActif1() As String
        Get
            Return _SupportCodeSecondaireNumActif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumActif1 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumActif2() As String
        Get
            Return _SupportCodeSecondaireNumActif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumActif2 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumActif3() As String
        Get
            Return _SupportCodeSecondaireNumActif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumActif3 = value
        End Set
    End Property

    Public Property SupportCodePrincipalNumSemiActif1() As String
        Get
            Return _SupportCodePrincipalNumSemiActif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumSemiActif1 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumSemiActif2() As String
        Get
            Return _SupportCodePrincipalNumSemiActif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumSemiActif2 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumSemiActif3() As String
        Get
            Return _SupportCodePrincipalNumSemiActif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumSemiActif3 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumSemiActif1() As String
        Get
            Return _SupportCodeSecondaireNumSemiActif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumSemiActif1 = value
        End Set
    End Property

    Public Property SupportCodeSecondaireNumSemiActif2() As String
        Get
            Return _SupportCodeSecondaireNumSemiActif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumSemiActif2 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumSemiActif3() As String
        Get
            Return _SupportCodeSecondaireNumSemiActif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumSemiActif3 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumInactif1() As String
        Get
            Return _SupportCodePrincipalNumInactif1
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumInactif1 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumInactif2() As String
        Get
            Return _SupportCodePrincipalNumInactif2
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumInactif2 = value
        End Set
    End Property


    Public Property SupportCodePrincipalNumInactif3() As String
        Get
            Return _SupportCodePrincipalNumInactif3
        End Get
        Set(ByVal value As String)
            _SupportCodePrincipalNumInactif3 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumInactif1() As String
        Get
            Return _SupportCodeSecondaireNumInactif1
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumInactif1 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumInactif2() As String
        Get
            Return _SupportCodeSecondaireNumInactif2
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumInactif2 = value
        End Set
    End Property


    Public Property SupportCodeSecondaireNumInactif3() As String
        Get
            Return _SupportCodeSecondaireNumInactif3
        End Get
        Set(ByVal value As String)
            _SupportCodeSecondaireNumInactif3 = value
        End Set
    End Property


    Public Property DelaisCodePrincipalNumActif() As String
        Get
            Return _DelaisCodePrincipalNumActif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalNumActif = value
        End Set
    End Property

    Public Property DelaisCodePrincipalNumSemiActif() As String
        Get
            Return _DelaisCodePrincipalNumSemiActif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalNumSemiActif = value
        End Set
    End Property

    Public Property DelaisCodePrincipalNumInactif() As String
        Get
            Return _DelaisCodePrincipalNumInactif
        End Get
        Set(ByVal value As String)
            _DelaisCodePrincipalNumInactif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireNumActif() As String
        Get
            Return _DelaisCodeSecondaireNumActif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireNumActif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireNumSemiActif() As String
        Get
            Return _DelaisCodeSecondaireNumSemiActif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireNumSemiActif = value
        End Set
    End Property

    Public Property DelaisCodeSecondaireNumInactif() As String
        Get
            Return _DelaisCodeSecondaireNumInactif
        End Get
        Set(ByVal value As String)
            _DelaisCodeSecondaireNumInactif = value
        End Set
    End Property


    Public Property DelaisTypePrincipalNumActif() As DelaisType
        Get
            Return _DelaisTypePrincipalNumActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalNumActif = value
        End Set
    End Property

    Public Property DelaisTypePrincipalNumSemiActif() As DelaisType
        Get
            Return _DelaisTypePrincipalNumSemiActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalNumSemiActif = value
        End Set
    End Property

    Public Property DelaisTypePrincipalNumInactif() As DelaisType
        Get
            Return _DelaisTypePrincipalNumInactif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypePrincipalNumInactif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireNumActif() As DelaisType
        Get
            Return _DelaisTypeSecondaireNumActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireNumActif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireNumSemiActif() As DelaisType
        Get
            Return _DelaisTypeSecondaireNumSemiActif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireNumSemiActif = value
        End Set
    End Property

    Public Property DelaisTypeSecondaireNumInactif() As DelaisType
        Get
            Return _DelaisTypeSecondaireNumInactif
        End Get
        Set(ByVal value As DelaisType)
            _DelaisTypeSecondaireNumInactif = value
        End Set
    End Property


    Public Property RegleRemarquePrincipalNumActif() As String
        Get
            Return _RegleRemarquePrincipalNumActif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalNumActif = value
        End Set
    End Property

    Public Property RegleRemarquePrincipalNumSemiActif() As String
        Get
            Return _RegleRemarquePrincipalNumSemiActif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalNumSemiActif = value
        End Set
    End Property

    Public Property RegleRemarquePrincipalNumInactif() As String
        Get
            Return _RegleRemarquePrincipalNumInactif
        End Get
        Set(ByVal value As String)
            _RegleRemarquePrincipalNumInactif = value
        End Set
    End Property

    Public Property RegleRemarqueSecondaireNumActif() As String
        Get
            Return _RegleRemarqueSecondaireNumActif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireNumActif = value
        End Set
    End Property

    Public Property RegleRemarqueSecondaireNumSemiActif() As String
        Get
            Return _RegleRemarqueSecondaireNumSemiActif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireNumSemiActif = value
        End Set
    End Property


    Public Property RegleRemarqueSecondaireNumInactif() As String
        Get
            Return _RegleRemarqueSecondaireNumInactif
        End Get
        Set(ByVal value As String)
            _RegleRemarqueSecondaireNumInactif = value
        End Set
    End Property


    Public Property RefRemPrincipalNumActif() As String
        Get
            Return _RefRemPrincipalNumActif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalNumActif = value
        End Set
    End Property

    Public Property RefRemPrincipalNumSemiActif() As String
        Get
            Return _RefRemPrincipalNumSemiActif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalNumSemiActif = value
        End Set
    End Property

    Public Property RefRemPrincipalNumInactif() As String
        Get
            Return _RefRemPrincipalNumInactif
        End Get
        Set(ByVal value As String)
            _RefRemPrincipalNumInactif = value
        End Set
    End Property

    Public Property RefRemSecondaireNumActif() As String
        Get
            Return _RefRemSecondaireNumActif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireNumActif = value
        End Set
    End Property

    Public Property RefRemSecondaireNumSemiActif() As String
        Get
            Return _RefRemSecondaireNumSemiActif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireNumSemiActif = value
        End Set
    End Property

    Public Property RefRemSecondaireNumInactif() As String
        Get
            Return _RefRemSecondaireNumInactif
        End Get
        Set(ByVal value As String)
            _RefRemSecondaireNumInactif = value
        End Set
    End Property

    Public Property RegleRemarqueGenerale() As String
        Get
            Return _RegleRemarqueGenerale
        End Get
        Set(ByVal value As String)
            _RegleRemarqueGenerale = value
        End Set
    End Property

    Public Property TitreRecueil() As String
        Get
            Return _TitreRecueil
        End Get
        Set(ByVal value As String)
            _TitreRecueil = value
        End Set
    End Property

    Public Property IdRecueil() As Long
        Get
            Return _IdRecueil
        End Get
        Set(ByVal value As Long)
            _IdRecueil = value
        End Set
    End Property

    Public Property IdRegleRecueil() As Long
        Get
            Return _IdRegleRecueil
        End Get
        Set(ByVal value As Long)
            _IdRegleRecueil = value
        End Set
    End Property


    ''' <summary>
    ''' All non-empty phase remarks in a fixed order: paper principal, paper secondary, digital
    ''' principal, digital secondary, and within each the active, semi-active and inactive phases.
    ''' The collection and rule fields follow. RegleRemarque itself is not included;
    ''' RegleRemarquesConcat2 adds it in front.
    ''' </summary>
    Public ReadOnly Property RegleRemarquesConcat() As String
        Get
            ' The text is rebuilt on every read. Each of the 21 blocks below appends at most one
            ' entry, so the result always matches the current field values and nothing is cached.
            Dim result As New Text.StringBuilder
            ' VB string comparison treats Nothing as equal to String.Empty, so a remark set to
            ' Nothing is skipped here just like an empty one. This block is the only one that can
            ' write first, which is why it has no line-break check.
            If Me.RegleRemarquePrincipalActif <> String.Empty Then
                ' A remark that is exactly vbNullChar is written without its label, but the
                ' character itself is still appended. result.Length therefore becomes 1, and every
                ' later entry is preceded by a line break. Example: PrincipalActif = vbNullChar
                ' and PrincipalSemiActif = "x" give vbNullChar, vbCrLf, the "P-SA" label, a space
                ' and "x".
                If RegleRemarquePrincipalActif <> vbNullChar Then
                    ' GetString looks the key up for the current UI culture and returns Nothing
                    ' for an unknown key. Nothing & " " is just " ", so a renamed or missing
                    ' resource key shows up as a bare leading space rather than an error.
                    result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("P-A") & " ")
                End If
                ' Worked example: PrincipalActif = "abc" gives the "P-A" resource text, a space
                ' and "abc". Any later entry starts on a new line because result.Length is then
                ' above 0.
                result.Append(RegleRemarquePrincipalActif)
            End If

            ' From here on, each entry is preceded by vbCrLf only when something was already
            ' written, so the text never starts or ends with a line break. Unlike the principal
            ' active remark, the other phases keep their label even when their value is
            ' vbNullChar.
            If Me.RegleRemarquePrincipalSemiActif <> String.Empty Then
                ' Worked example: PrincipalActif empty and PrincipalSemiActif = "x" leave
                ' result.Length at 0 here, so no vbCrLf is written and the text begins with the
                ' "P-SA" label.
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' Resource keys are string literals, so a misspelt key still compiles and only
                ' shows up at run time as a missing label.
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("P-SA") & " ")
                result.Append(RegleRemarquePrincipalSemiActif)
            End If

            If Me.RegleRemarquePrincipalInactif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' The inactive remark is written even when the active and semi-active remarks are
                ' empty. In that case it is the first entry and gets no line break in front.
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("P-I") & " ")
                result.Append(RegleRemarquePrincipalInactif)
            End If


            ' Secondary remarks are listed even when they equal the principal remark of the same
            ' phase. Only RegleRemarquesConcatForm drops such repeats.
            If Me.RegleRemarqueSecondaireActif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("S-A") & " ")
                result.Append(RegleRemarqueSecondaireActif)
            End If

            ' Same pattern as the blocks above: an optional line break, the "S-SA" label with a
            ' space, then the remark.
            If Me.RegleRemarqueSecondaireSemiActif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("S-SA") & " ")
                result.Append(RegleRemarqueSecondaireSemiActif)
            End If

            If Me.RegleRemarqueSecondaireInactif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' Last paper entry. The digital remarks below carry their own "PN-" and "SN-"
                ' labels, so a paper remark and a digital remark with the same text both appear.
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("S-I") & " ")
                result.Append(RegleRemarqueSecondaireInactif)
            End If


            'Rubrique pour le Recueil

            If Me.RegleRemarquePrincipalNumActif <> String.Empty Then
                ' Worked example: all paper remarks empty and PrincipalNumActif = "n".
                ' result.Length is 0, so no line break is written and the text starts with the
                ' "PN-A" label, a space and "n".
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If

                ' Only the digital principal active remark repeats the vbNullChar rule of the
                ' paper principal active remark: a lone vbNullChar is written without the "PN-A"
                ' label. This block still checks result.Length because paper remarks may come
                ' before it.
                If RegleRemarquePrincipalNumActif <> vbNullChar Then
                    result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("PN-A") & " ")
                End If
                ' Appended whether or not the label was written. A lone vbNullChar therefore still
                ' adds one character and forces a line break before any later entry.
                result.Append(RegleRemarquePrincipalNumActif)
            End If

            If Me.RegleRemarquePrincipalNumSemiActif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' The digital semi-active and inactive remarks keep their labels even when their
                ' value is vbNullChar, as the paper semi-active and inactive ones do.
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("PN-SA") & " ")
                result.Append(RegleRemarquePrincipalNumSemiActif)
            End If

            ' Worked example: PrincipalNumSemiActif = "s" and PrincipalNumInactif = "i" give the
            ' "PN-SA" label with "s", vbCrLf, then the "PN-I" label with "i".
            If Me.RegleRemarquePrincipalNumInactif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("PN-I") & " ")
                result.Append(RegleRemarquePrincipalNumInactif)
            End If


            ' Digital secondary remarks are not compared with other remarks in this property. Each
            ' non-empty one is written under its own label, even when an earlier entry has the
            ' same text.
            If Me.RegleRemarqueSecondaireNumActif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("SN-A") & " ")
                result.Append(RegleRemarqueSecondaireNumActif)
            End If

            ' Semi-active digital secondary remark, labelled "SN-SA". It is placed after every
            ' principal entry, paper and digital alike.
            If Me.RegleRemarqueSecondaireNumSemiActif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("SN-SA") & " ")
                result.Append(RegleRemarqueSecondaireNumSemiActif)
            End If

            ' Last phase remark. After it, only the collection and rule fields remain.
            If Me.RegleRemarqueSecondaireNumInactif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("SN-I") & " ")
                result.Append(RegleRemarqueSecondaireNumInactif)
            End If

            'Rubrique pour Recueil
            If Me.RegleRecueil <> String.Empty Then
                ' Worked example: only RegleRecueil = "C1" set gives the "Recueil" label, a space
                ' and "C1", with no line break in front.
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' After the phase remarks, the collection, rule number, collection title, document
                ' type, FLR, general remark, annex number, information system and data bank follow
                ' in this fixed order. Each is skipped when empty and labelled by its own resource
                ' key.
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Recueil") & " ")
                result.Append(RegleRecueil)
            End If

            ' The rule number in the collection gets its own labelled line whether or not
            ' RegleRecueil is set, so a number can appear without a collection name.
            If Me.RegleNoRegleRecueil <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("RegleRecueil") & " ")
                result.Append(RegleNoRegleRecueil)
            End If

            ' TitreRecueil is labelled with the key "TitreRegleRecueil", which does not match the
            ' property name. Renaming one does not rename the other.
            If Me.TitreRecueil <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("TitreRegleRecueil") & " ")
                result.Append(TitreRecueil)
            End If

            ' The stored value is appended as is. Only the label comes from the resources and
            ' follows the UI culture.
            If Me.RegleTypeDocument <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("TypeDocument") & " ")
                result.Append(RegleTypeDocument)
            End If
            ' No blank line separates this entry from the previous one. As in every block, its
            ' vbCrLf is written only when the builder already holds text.
            If Me.RegleFLR <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("FLR") & " ")
                result.Append(RegleFLR)
            End If

            ' RegleRemarqueGenerale is a separate field from RegleRemarque, and it is the only one
            ' of the two that this property writes.
            If Me.RegleRemarqueGenerale <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("RemarqueGenerale") & " ")
                result.Append(RegleRemarqueGenerale)
            End If

            ' Annex number, written as text under the "NoAnnexe" label. It is not parsed or
            ' checked as a number.
            If Me.RegleNoAnnexe <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("NoAnnexe") & " ")
                result.Append(RegleNoAnnexe)
            End If

            ' Information system entry, placed just before the data bank. Both values are plain
            ' text with resource labels.
            If Me.RegleSystemeInfo <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("SystemeInfo") & " ")
                result.Append(RegleSystemeInfo)
            End If

            ' Last entry. Unlike RegleRemarquesConcatForm, no line break is written after it.
            If Me.RegleBanqueDonnee <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("BanqueDonnee") & " ")
                result.Append(RegleBanqueDonnee)
            End If

            ' When every field read here is empty or Nothing, the builder stays empty and the
            ' property returns String.Empty, never Nothing.
            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Numbered list "R1 : text", "R2 : text" of the phase remarks. Numbering only advances when a
    ''' line is written, so the numbers have no gaps. Example: only PrincipalSemiActif = "a" and
    ''' SecondaireInactif = "b" set gives "R1 : a" and "R2 : b". Every line, the last included, ends
    ''' with AppendLine, so a non-empty result ends with a newline. No labels are used and
    ''' vbNullChar gets no special handling.
    ''' </summary>
    Public ReadOnly Property RegleRemarquesConcatForm() As String
        Get
            ' No resource labels are used here, so this text is the same whatever the UI culture.
            Dim result As New Text.StringBuilder
            ' Counter of written lines. It starts at 0, so the first line is R1, and at most 12
            ' lines can be written, one per phase remark.
            Dim Numbering As Long = 0
            ' The paper principal remarks are not compared with anything, so each non-empty one
            ' always gets a number.
            If Me.RegleRemarquePrincipalActif <> String.Empty Then
                Numbering = Numbering + 1
                ' "R" & Numbering converts the Long to its default string form; the CStr used in
                ' other blocks gives the same text.
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarquePrincipalActif)
                ' AppendLine adds Environment.NewLine. On Windows that is the same CR LF pair that
                ' vbCrLf gives in the other properties.
                result.AppendLine()
            End If

            If Me.RegleRemarquePrincipalSemiActif <> String.Empty Then
                Numbering = Numbering + 1
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarquePrincipalSemiActif)
                ' The numbers follow the block order, not the phase, so R2 can be an inactive
                ' remark when the semi-active one is empty.
                result.AppendLine()
            End If

            If Me.RegleRemarquePrincipalInactif <> String.Empty Then
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarquePrincipalInactif)
                result.AppendLine()
            End If

            ' A secondary remark is dropped when it equals the principal remark of the same phase,
            ' so a text shared by both is numbered once. Only the same phase is compared; an
            ' identical remark in another phase still gets its own number.
            If Me.RegleRemarqueSecondaireActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireActif <> Me.RegleRemarquePrincipalActif Then
                ' Worked example: PrincipalActif = "a" and SecondaireActif = "a" give only "R1 :
                ' a". With SecondaireActif = "b", the lines are "R1 : a" and "R2 : b".
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarqueSecondaireActif)
                result.AppendLine()
            End If

            If Me.RegleRemarqueSecondaireSemiActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireSemiActif <> Me.RegleRemarquePrincipalSemiActif Then
                ' Worked example: SecondaireSemiActif = "a" is still written when PrincipalActif
                ' is "a" but PrincipalSemiActif is empty, because only the semi-active principal
                ' remark is compared.
                Numbering = Numbering + 1
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarqueSecondaireSemiActif)
                result.AppendLine()
            End If

            If Me.RegleRemarqueSecondaireInactif <> String.Empty AndAlso Me.RegleRemarqueSecondaireInactif <> Me.RegleRemarquePrincipalInactif Then
                ' Secondary inactive remark, numbered only when it differs from the principal
                ' inactive remark.
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarqueSecondaireInactif)
                result.AppendLine()
            End If
            'Rubrique pour le Recueil

            If Me.RegleRemarquePrincipalNumActif <> String.Empty AndAlso Me.RegleRemarquePrincipalNumActif <> Me.RegleRemarquePrincipalActif Then
                ' Reached only when the digital principal active remark differs from the paper
                ' principal active remark. An equal text was already numbered above and does not
                ' get a second number.
                Numbering = Numbering + 1
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarquePrincipalNumActif)
                result.AppendLine()
            End If

            If Me.RegleRemarquePrincipalNumSemiActif <> String.Empty AndAlso Me.RegleRemarquePrincipalNumSemiActif <> Me.RegleRemarquePrincipalSemiActif Then
                ' Same test for the semi-active phase. A digital remark equal to the paper
                ' secondary semi-active remark, but not to the paper principal one, is still
                ' numbered.
                Numbering = Numbering + 1
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarquePrincipalNumSemiActif)
                result.AppendLine()
            End If

            ' The digital principal inactive remark is compared with the paper principal inactive
            ' remark only. Matching the paper secondary inactive remark does not drop it.
            If Me.RegleRemarquePrincipalNumInactif <> String.Empty AndAlso Me.RegleRemarquePrincipalNumInactif <> Me.RegleRemarquePrincipalInactif Then
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarquePrincipalNumInactif)
                result.AppendLine()
            End If


            ' The digital secondary remark is dropped when it equals either the digital principal
            ' remark or the paper secondary remark of the same phase. It is not compared with the
            ' paper principal remark. Example: PrincipalActif = "x", SecondaireActif = "y",
            ' PrincipalNumActif = "z", SecondaireNumActif = "x" gives R1 "x", R2 "y", R3 "z" and
            ' R4 "x".
            If Me.RegleRemarqueSecondaireNumActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumActif <> Me.RegleRemarquePrincipalNumActif AndAlso _
                Me.RegleRemarqueSecondaireNumActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumActif <> Me.RegleRemarqueSecondaireActif Then
                ' Worked example: SecondaireNumActif = "y" with SecondaireActif = "y" is dropped
                ' even when PrincipalNumActif is "z", because either equality is enough to skip
                ' it.
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarqueSecondaireNumActif)
                result.AppendLine()
            End If

            ' Two comparisons decide whether the digital secondary semi-active remark is written:
            ' it has to differ from the digital principal remark and from the paper secondary
            ' remark of that phase.
            If Me.RegleRemarqueSecondaireNumSemiActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumSemiActif <> Me.RegleRemarquePrincipalNumSemiActif AndAlso _
                Me.RegleRemarqueSecondaireNumSemiActif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumSemiActif <> Me.RegleRemarqueSecondaireSemiActif Then
                Numbering = Numbering + 1
                result.Append("R" & Numbering & " : ")
                result.Append(RegleRemarqueSecondaireNumSemiActif)
                result.AppendLine()
            End If

            If Me.RegleRemarqueSecondaireNumInactif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumInactif <> Me.RegleRemarquePrincipalNumInactif AndAlso _
                Me.RegleRemarqueSecondaireNumInactif <> String.Empty AndAlso Me.RegleRemarqueSecondaireNumInactif <> Me.RegleRemarqueSecondaireInactif Then
                ' Reached for the inactive phase only when the digital secondary text matches
                ' neither the digital principal inactive remark nor the paper secondary inactive
                ' remark.
                Numbering = Numbering + 1
                result.Append("R" & CStr(Numbering) & " : ")
                result.Append(RegleRemarqueSecondaireNumInactif)
                result.AppendLine()
            End If

            ' The last line keeps its trailing newline, unlike RegleRemarquesConcat. With no
            ' remark set, the result is String.Empty.
            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' The rule's general remark, labelled with the "Remarque" resource, followed on a new line by
    ''' the full RegleRemarquesConcat text.
    ''' </summary>
    Public ReadOnly Property RegleRemarquesConcat2() As String
        Get
            ' The result is RegleRemarque first, then the full RegleRemarquesConcat text after one
            ' vbCrLf. Either part may be missing, and then no line break is written.
            Dim result As New Text.StringBuilder

            ' String.IsNullOrEmpty here and the VB "<> String.Empty" test elsewhere agree: both
            ' treat Nothing and "" as absent.
            If Not String.IsNullOrEmpty(RegleRemarque) Then
                ' Same vbNullChar rule as in RegleRemarquesConcat: a lone vbNullChar is written
                ' without the label.
                If RegleRemarque <> vbNullChar Then
                    ' The label is followed by one space, as in RegleRemarquesConcat, and not
                    ' joined directly to the text as in RegleRemarqueAndDescripteur.
                    result.Append(My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Remarque") & " ")
                End If
                result.Append(RegleRemarque)
            End If

            ' RegleRemarquesConcat is rebuilt on every read, so this getter builds it twice. Both
            ' builds give the same text because it only reads fields.
            If Not String.IsNullOrEmpty(RegleRemarquesConcat) Then
                ' Worked example: RegleRemarque = "r" and only RegleRecueil = "C" set give the
                ' "Remarque" label, a space, "r", vbCrLf, then the "Recueil" label, a space and
                ' "C".
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' The only line break between the two parts comes from this getter.
                ' RegleRemarquesConcat supplies its own inner breaks and no trailing one.
                result.Append(RegleRemarquesConcat)
            End If

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Principal, then secondary inactive remark, unlabelled, on separate lines. There is no
    ''' duplicate check, so equal texts appear twice.
    ''' </summary>
    Public ReadOnly Property RegleRemarquesInactif() As String
        Get
            ' Only the two paper inactive remarks are read. Digital inactive remarks and resource
            ' labels play no part.
            Dim result As New Text.StringBuilder

            ' Appended without a test: StringBuilder.Append adds nothing for Nothing or "".
            ' result.Length then tells whether a principal inactive remark was written, which
            ' decides the line break below.
            result.Append(Me.RegleRemarquePrincipalInactif)
            If Me.RegleRemarqueSecondaireInactif <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' Worked example: PrincipalInactif empty and SecondaireInactif = "s" give "s"
                ' alone with no leading line break. With "p" and "s", the result is "p", vbCrLf,
                ' "s".
                result.Append(Me.RegleRemarqueSecondaireInactif)
            End If

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Rule remark and rule descriptor on up to two lines, each labelled from the resources. With
    ''' both empty it returns String.Empty.
    ''' </summary>
    Public ReadOnly Property RegleRemarqueAndDescripteur() As String
        Get
            Dim result As New Text.StringBuilder

            If Me.RegleRemarque <> String.Empty Then
                ' A lone vbNullChar is written as is, without the "Remarque" label.
                If (RegleRemarque = vbNullChar) Then
                    result.Append(Me.RegleRemarque)
                Else
                    ' The resource is looked up only when a labelled remark is written, so it is
                    ' not read for an empty or vbNullChar remark.
                    Dim Remarque As String = My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Remarque")
                    ' Label and remark are joined with no space, unlike RegleRemarquesConcat,
                    ' which adds " " after each label. Any separator has to be part of the
                    ' resource text.
                    result.Append(Remarque & Me.RegleRemarque)
                End If
            End If

            ' A vbNullChar remark still sets result.Length to 1, so the descriptor then starts on
            ' a new line.
            If Me.RegleDescripteur <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' The descriptor is always labelled, even when it is vbNullChar.
                Dim Descripteur As String = My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Descripteur")
                ' Worked example: RegleRemarque empty and RegleDescripteur = "d" give the
                ' "Descripteur" resource text followed directly by "d", with no line break in
                ' front.
                result.Append(Descripteur & Me.RegleDescripteur)
            End If

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Single-line text for the calendar number. Only RegleNumCalender is read, so no line break is
    ''' ever written.
    ''' </summary>
    Public ReadOnly Property RegleCalender() As String
        Get
            Dim result As New Text.StringBuilder
            If Me.RegleNumCalender <> String.Empty Then
                ' A lone vbNullChar is copied without the "Calendrier" label, the same rule the
                ' remark getters use.
                If (RegleNumCalender = vbNullChar) Then
                    result.Append(Me.RegleNumCalender)
                Else
                    Dim calendrierLabel As String = My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Calendrier")
                    ' Here a space is added between label and number, unlike
                    ' RegleRemarqueAndDescripteur.
                    result.Append(calendrierLabel & " " & Me.RegleNumCalender)
                End If
            End If

            ' An empty or Nothing RegleNumCalender leaves the builder empty, so the property
            ' returns String.Empty.
            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Text key for ordering rows by plan code and then rule code. It is rebuilt on every read, so
    ''' it follows later changes to either property.
    ''' </summary>
    Public ReadOnly Property SortPlanCodeRegleCode() As String
        Get

            Dim result As New Text.StringBuilder
            ' Sort key made by plain concatenation with no separator, compared as text. PlanCode
            ' "01" with RegleCode "2" and PlanCode "0" with RegleCode "12" both give "012". The &
            ' operator turns a Nothing part into "".
            result.Append(Me.PlanCode & Me.RegleCode)
            ' ToString on the builder means the key is never Nothing, even when both codes are
            ' Nothing.
            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' One phase only. The three codes are listed in slot order with no merging across phases; the
    ''' merged lists are SupportsCodesPrincipal and its siblings.
    ''' </summary>
    Public ReadOnly Property SupportsCodesPrincipalActif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodePrincipalActif1, Me.SupportCodePrincipalActif2, Me.SupportCodePrincipalActif3)
        End Get
    End Property

    ''' <summary>
    ''' Semi-active paper principal codes alone. With all three slots empty, the result is
    ''' String.Empty.
    ''' </summary>
    Public ReadOnly Property SupportsCodesPrincipalSemiActif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodePrincipalSemiActif1, Me.SupportCodePrincipalSemiActif2, Me.SupportCodePrincipalSemiActif3)
        End Get
    End Property

    ''' <summary>
    ''' Inactive paper principal codes. A code repeated in two slots is listed twice, because
    ''' ConcatSupportsCodes does not compare them.
    ''' </summary>
    Public ReadOnly Property SupportsCodesPrincipalInactif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodePrincipalInactif1, Me.SupportCodePrincipalInactif2, Me.SupportCodePrincipalInactif3)
        End Get
    End Property

    ''' <summary>
    ''' Secondary codes are listed apart from the principal ones, and nothing checks whether a code
    ''' appears in both lists.
    ''' </summary>
    Public ReadOnly Property SupportsCodesSecondaireActif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireActif1, Me.SupportCodeSecondaireActif2, Me.SupportCodeSecondaireActif3)
        End Get
    End Property

    ''' <summary>
    ''' Semi-active paper secondary codes, in slot order with ", " between non-empty slots.
    ''' </summary>
    Public ReadOnly Property SupportsCodesSecondaireSemiActif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireSemiActif1, Me.SupportCodeSecondaireSemiActif2, Me.SupportCodeSecondaireSemiActif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesSecondaireInactif() As String
        Get
            ' Inactive paper secondary codes. An empty slot 1 followed by a set slot gives a
            ' leading ", ".
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireInactif1, Me.SupportCodeSecondaireInactif2, Me.SupportCodeSecondaireInactif3)
        End Get
    End Property


    'SupportDocNum
    Public ReadOnly Property SupportsCodesPrincipalNumActif() As String
        Get
            ' Same per-phase listing for the digital support codes.
            Return ConcatSupportsCodes(Me.SupportCodePrincipalNumActif1, Me.SupportCodePrincipalNumActif2, Me.SupportCodePrincipalNumActif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesPrincipalNumSemiActif() As String
        Get
            ' Digital principal semi-active codes. The paper semi-active codes are not consulted.
            Return ConcatSupportsCodes(Me.SupportCodePrincipalNumSemiActif1, Me.SupportCodePrincipalNumSemiActif2, Me.SupportCodePrincipalNumSemiActif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesPrincipalNumInactif() As String
        Get
            ' Digital principal inactive codes, listed per phase without merging.
            Return ConcatSupportsCodes(Me.SupportCodePrincipalNumInactif1, Me.SupportCodePrincipalNumInactif2, Me.SupportCodePrincipalNumInactif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesSecondaireNumActif() As String
        Get
            ' Digital secondary active codes. An empty slot 1 still gives a leading ", " when slot
            ' 2 or 3 is set.
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireNumActif1, Me.SupportCodeSecondaireNumActif2, Me.SupportCodeSecondaireNumActif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesSecondaireNumSemiActif() As String
        Get
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireNumSemiActif1, Me.SupportCodeSecondaireNumSemiActif2, Me.SupportCodeSecondaireNumSemiActif3)
        End Get
    End Property

    Public ReadOnly Property SupportsCodesSecondaireNumInactif() As String
        Get
            ' Digital secondary inactive codes, in slot order with no duplicate check.
            Return ConcatSupportsCodes(Me.SupportCodeSecondaireNumInactif1, Me.SupportCodeSecondaireNumInactif2, Me.SupportCodeSecondaireNumInactif3)
        End Get
    End Property


    ''' <summary>
    ''' Plan-level counterpart of RegleRemarqueAndDescripteur. It reads PlanRemarque and
    ''' PlanDescripteur instead of the rule fields.
    ''' </summary>
    Public ReadOnly Property PlanRemarqueAndDescripteur() As String
        Get
            Dim result As New Text.StringBuilder

            If Me.PlanRemarque <> String.Empty Then
                ' Same rule as RegleRemarqueAndDescripteur, but with the "RemarquePlan" label: a
                ' lone vbNullChar is written unlabelled, and the label is joined without a space.
                If PlanRemarque = vbNullChar Then
                    result.Append(Me.PlanRemarque)
                Else
                    Dim Remarque As String = My.Resources.PlanRulersReportEntity.ResourceManager.GetString("RemarquePlan")
                    result.Append(Remarque & Me.PlanRemarque)
                End If
            End If

            ' A vbNullChar plan remark still makes result.Length 1, so the descriptor goes on a
            ' new line.
            If Me.PlanDescripteur <> String.Empty Then
                If (result.Length > 0) Then
                    result.Append(vbCrLf)
                End If
                ' Same "Descripteur" key as the rule version, so plan and rule descriptors carry
                ' the same label.
                Dim Descripteur As String = My.Resources.PlanRulersReportEntity.ResourceManager.GetString("Descripteur")
                result.Append(Descripteur & Me.PlanDescripteur)
            End If

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Paper principal codes of all phases in one list: active codes first, then semi-active and
    ''' inactive codes in slot order, each added once.
    ''' </summary>
    Public ReadOnly Property SupportsCodesPrincipal() As String
        Get
            ' The active codes are taken as ConcatSupportsCodes gives them, so two equal active
            ' codes both stay. Only the semi-active and inactive codes are checked against the
            ' text built so far.
            Dim result As String = ConcatSupportsCodes(Me.SupportCodePrincipalActif1, Me.SupportCodePrincipalActif2, Me.SupportCodePrincipalActif3)

            ' The duplicate test is String.Contains, an ordinal, case-sensitive substring match. A
            ' code that occurs inside text already present is skipped; for example, "A" is not
            ' added after "PA", while "pa" is added after "PA". result is never Nothing because it
            ' comes from StringBuilder.ToString. When all active codes are empty, result starts as
            ' "" and the first code added here gets a leading ", ".
            If Me.SupportCodePrincipalSemiActif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalSemiActif1) Then
                ' Worked example: active codes "PA", "", "" and SemiActif1 = "NU" give "PA, NU". A
                ' later Inactif1 = "NU" is then skipped because "PA, NU" contains it.
                result = result & ", " & Me.SupportCodePrincipalSemiActif1
            End If

            ' AndAlso short-circuits, so Contains only ever receives a non-empty code.
            ' String.Contains throws ArgumentNullException for Nothing, and the empty test keeps a
            ' Nothing code away from it.
            If Me.SupportCodePrincipalSemiActif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalSemiActif2) Then
                result = result & ", " & Me.SupportCodePrincipalSemiActif2
            End If

            If Me.SupportCodePrincipalSemiActif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalSemiActif3) Then
                result = result & ", " & Me.SupportCodePrincipalSemiActif3
            End If

            ' Inactive codes are checked against everything gathered so far, the active and the
            ' semi-active codes alike.
            If Me.SupportCodePrincipalInactif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalInactif1) Then
                result = result & ", " & Me.SupportCodePrincipalInactif1
            End If

            If Me.SupportCodePrincipalInactif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalInactif2) Then
                result = result & ", " & Me.SupportCodePrincipalInactif2
            End If

            If Me.SupportCodePrincipalInactif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalInactif3) Then
                result = result & ", " & Me.SupportCodePrincipalInactif3
            End If
            ' The merged text is never Nothing, but it can start with ", " when the first active
            ' slot is empty.
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Same merge and substring duplicate test as SupportsCodesPrincipal, for the paper secondary
    ''' codes.
    ''' </summary>
    Public ReadOnly Property SupportsCodesSecondaire() As String
        Get
            ' Worked example: all active secondary codes empty and SemiActif1 = "NU" give ", NU",
            ' because the start value is "" and the semi-active code is added with its separator.
            Dim result As String = ConcatSupportsCodes(Me.SupportCodeSecondaireActif1, Me.SupportCodeSecondaireActif2, Me.SupportCodeSecondaireActif3)

            If Me.SupportCodeSecondaireSemiActif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireSemiActif1) Then
                result = result & ", " & Me.SupportCodeSecondaireSemiActif1
            End If

            If Me.SupportCodeSecondaireSemiActif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireSemiActif2) Then
                result = result & ", " & Me.SupportCodeSecondaireSemiActif2
            End If

            If Me.SupportCodeSecondaireSemiActif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireSemiActif3) Then
                result = result & ", " & Me.SupportCodeSecondaireSemiActif3
            End If

            ' Inactive secondary codes are skipped when they are contained in any code written
            ' earlier, for example "A" after "PA".
            If Me.SupportCodeSecondaireInactif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireInactif1) Then
                result = result & ", " & Me.SupportCodeSecondaireInactif1
            End If

            If Me.SupportCodeSecondaireInactif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireInactif2) Then
                result = result & ", " & Me.SupportCodeSecondaireInactif2
            End If

            If Me.SupportCodeSecondaireInactif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireInactif3) Then
                result = result & ", " & Me.SupportCodeSecondaireInactif3
            End If
            ' Like the principal merge, the result is never Nothing.
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Same merge and substring duplicate test as SupportsCodesPrincipal, for the digital principal
    ''' codes.
    ''' </summary>
    Public ReadOnly Property SupportsCodesPrincipalNum() As String
        Get
            ' Reads only the digital principal codes. A paper code with the same text has no
            ' effect on this list.
            Dim result As String = ConcatSupportsCodes(Me.SupportCodePrincipalNumActif1, Me.SupportCodePrincipalNumActif2, Me.SupportCodePrincipalNumActif3)

            If Me.SupportCodePrincipalNumSemiActif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumSemiActif1) Then
                result = result & ", " & Me.SupportCodePrincipalNumSemiActif1
            End If

            If Me.SupportCodePrincipalNumSemiActif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumSemiActif2) Then
                result = result & ", " & Me.SupportCodePrincipalNumSemiActif2
            End If

            If Me.SupportCodePrincipalNumSemiActif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumSemiActif3) Then
                result = result & ", " & Me.SupportCodePrincipalNumSemiActif3
            End If

            ' Digital inactive codes are checked against both the digital active and the digital
            ' semi-active codes already merged.
            If Me.SupportCodePrincipalNumInactif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumInactif1) Then
                result = result & ", " & Me.SupportCodePrincipalNumInactif1
            End If

            If Me.SupportCodePrincipalNumInactif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumInactif2) Then
                result = result & ", " & Me.SupportCodePrincipalNumInactif2
            End If

            If Me.SupportCodePrincipalNumInactif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodePrincipalNumInactif3) Then
                result = result & ", " & Me.SupportCodePrincipalNumInactif3
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Same merge and substring duplicate test as SupportsCodesPrincipal, for the digital secondary
    ''' codes.
    ''' </summary>
    Public ReadOnly Property SupportsCodesSecondaireNum() As String
        Get
            ' Digital secondary codes only. As in the other merges, a code contained in a longer
            ' one already present is skipped.
            Dim result As String = ConcatSupportsCodes(Me.SupportCodeSecondaireNumActif1, Me.SupportCodeSecondaireNumActif2, Me.SupportCodeSecondaireNumActif3)

            If Me.SupportCodeSecondaireNumSemiActif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumSemiActif1) Then
                result = result & ", " & Me.SupportCodeSecondaireNumSemiActif1
            End If

            If Me.SupportCodeSecondaireNumSemiActif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumSemiActif2) Then
                result = result & ", " & Me.SupportCodeSecondaireNumSemiActif2
            End If

            If Me.SupportCodeSecondaireNumSemiActif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumSemiActif3) Then
                result = result & ", " & Me.SupportCodeSecondaireNumSemiActif3
            End If

            ' Worked example: merged text "PA, NU" and SecondaireNumInactif1 = "NU" adds nothing;
            ' "nu" would be added, since Contains is case-sensitive.
            If Me.SupportCodeSecondaireNumInactif1 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumInactif1) Then
                result = result & ", " & Me.SupportCodeSecondaireNumInactif1
            End If

            If Me.SupportCodeSecondaireNumInactif2 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumInactif2) Then
                result = result & ", " & Me.SupportCodeSecondaireNumInactif2
            End If

            If Me.SupportCodeSecondaireNumInactif3 <> String.Empty AndAlso Not result.Contains(Me.SupportCodeSecondaireNumInactif3) Then
                result = result & ", " & Me.SupportCodeSecondaireNumInactif3
            End If
            ' The merged digital secondary list, never Nothing.
            Return result
        End Get
    End Property
#End Region
#Region "Methods"

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Throw New NotImplementedException()
    End Sub


    Public Overrides Sub Save(ByVal objSession As DALSession)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Pass-through to the DAL. objSession only selects the DAL here and is not passed on. The DAL
    ''' call takes the remaining arguments in their own order, and deCode/aCode (both String) as
    ''' well as actif/inactif (both Boolean) would still compile if swapped, so keep the positions
    ''' when editing.
    ''' </summary>
    Public Shared Function GetDataPlanRulersReport(ByVal IDConvention As Long, ByVal objSession As DALSession, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal actif As Boolean, ByVal inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity)

        ' The DAL's list is returned as is. This method adds no sorting, filtering or null check
        ' of its own.
        Return GetDAL(objSession).GetDataPlanRulersReport(IDConvention, deCode, aCode, includeRemarks, actif, inactif)
    End Function

    ''' <summary>
    ''' Unlike GetDataPlanRulersReport, objSession is passed both to GetDAL and as the first
    ''' argument of the DAL call. Remarque and the Boolean flags are forwarded in declaration order.
    ''' </summary>
    Public Shared Function GetDataRulersReport(ByVal IDConvention As Long, ByVal objSession As DALSession, ByVal typeReport As Char, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal includeCalender As Boolean, ByVal selectedRulerId As IList(Of Integer), ByVal Remarque As String, ByVal processusActivite As Boolean) As SortableBindingList(Of PlanRulersReportEntity)

        ' selectedRulerId is an IList(Of Integer), while the ids on this entity are Long; the list
        ' is forwarded without conversion. typeReport is a single Char.
        Return GetDAL(objSession).GetDataRulersReport(objSession, IDConvention, typeReport, deCode, aCode, includeRemarks, includeCalender, selectedRulerId, Remarque, processusActivite)
    End Function


    ''' <summary>
    ''' objSession only selects the DAL. typeRapp, deCode and aCode are all String and are forwarded
    ''' by position.
    ''' </summary>
    Public Shared Function GetDataPlanClassificationReport(ByVal IDConvention As Long, ByVal objSession As DALSession, ByVal typeRapp As String, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal actif As Boolean, ByVal inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity)

        ' Same argument list as GetDataPlanRulersReport, with typeRapp inserted after
        ' IDConvention.
        Return GetDAL(objSession).GetDataPlanClassificationReport(IDConvention, typeRapp, deCode, aCode, includeRemarks, actif, inactif)
    End Function

    ''' <summary>
    ''' objSession is passed on to the DAL method as well. includeRemarks, isPrintedForm,
    ''' includeCalender and processusActivite are adjacent Booleans forwarded by position.
    ''' </summary>
    Public Shared Function GetDataCollectionRulersReport(ByVal IDConvention As Long, ByVal objSession As DALSession, ByVal includeRemarks As Boolean, ByVal isPrintedForm As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean, ByVal regleGenerique As Long) As SortableBindingList(Of PlanRulersReportEntity)

        ' regleGenerique, a Long, goes last. Remarque, a String, sits between the Booleans
        ' includeCalender and processusActivite.
        Return GetDAL(objSession).GetDataCollectionRulersReport(objSession, IDConvention, includeRemarks, isPrintedForm, includeCalender, Remarque, processusActivite, regleGenerique)
    End Function


    ''' <summary>
    ''' The DAL is looked up by the literal key "PlanRulersReportEntity", which has to match the key
    ''' the factory knows; renaming the class does not change it. CType throws InvalidCastException
    ''' when the returned object does not implement IPlanRulersReportEntity. If the factory returns
    ''' Nothing, the calling GetData function fails when it calls a member on it.
    ''' </summary>
    Private Shared Function GetDAL(ByVal session As DALSession) As IPlanRulersReportEntity
        ' The DAL is fetched again on every GetData call, and no instance is kept in a shared
        ' field.
        Return CType(GEDEntite.DALFactory.GetDAL(session, "PlanRulersReportEntity"), IPlanRulersReportEntity)
    End Function

    ''' <summary>
    ''' code1 is appended as is, even when empty; code2 and code3 each get a ", " prefix only when
    ''' non-empty. Example: ("PA", "", "NU") gives "PA, NU", and ("", "PA", "") gives ", PA". Codes
    ''' are not deduplicated, and the result is never Nothing.
    ''' </summary>
    Private Function ConcatSupportsCodes(ByVal code1 As String, ByVal code2 As String, ByVal code3 As String) As String
        ' An instance method that reads no field: the callers pass every code explicitly.
        Dim result As New Text.StringBuilder
        ' StringBuilder.Append ignores Nothing, and VB's "<>" treats Nothing as "", so Nothing in
        ' any slot acts like an empty code.
        result.Append(code1)
        ' Worked example: ("", "", "NU") skips code2 and gives ", NU".
        If code2 <> String.Empty Then
            result.Append(", " & code2)
        End If
        If code3 <> String.Empty Then
            ' Worked example: ("PA", "NU", "NU") gives "PA, NU, NU", because the third slot is not
            ' compared with the second.
            result.Append(", " & code3)
        End If
        ' ToString on the builder makes the result String.Empty, not Nothing, when all three codes
        ' are empty.
        Return result.ToString
    End Function

    ''' <summary>
    ''' A non-empty code is returned unchanged. An empty code is replaced only for the three
    ''' DelaisType members below; any other type returns the input as it came. Because VB's "="
    ''' treats Nothing as String.Empty, Nothing also enters the Select and comes back as Nothing
    ''' when no case matches.
    ''' </summary>
    Private Function GetDelaiCode(ByVal code As String, ByVal type As DelaisType) As String
        ' result starts as the input, so both the non-empty path and the unmatched-type path hand
        ' back the caller's value unchanged.
        Dim result As String = code
        ' The retention type fields default to the enum's zero value, so an unset type reaches one
        ' of these cases only if that member has the value 0.
        If code = String.Empty Then
            Select Case type
                Case DelaisType.VERIFICATION
                    result = "777"

                Case DelaisType.VIGUEUR
                    result = "888"

                Case DelaisType.MISEAJOUR
                    result = "999"
            End Select
        End If

        Return result
    End Function
#End Region

End Class
