' Extends GEDObjet with the display and print data for one document-management object. It also
' adds shared lookup functions that forward to the IObjetSystemeDAL that DALFactory returns under
' the key "ObjetSysteme". Most properties are plain slots that callers fill. The Print* and Is*
' properties derive text and flags from the inherited CalendrierConservation and fetch retention
' delays through the session held in OSession. Task and reference information loads lazily: a
' count of -1 means "not yet looked up", and the first getter that needs it opens its own
' short-lived session. Dispose releases loaded metadata instances and tasks along with the base
' object.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports System.Web

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Commun.Utilitaire
Imports GALMEZA.Weldarex.AlroTo.Commun.Metier
Imports SysGed_Option
Imports SysGed_Option.SysGed_Commun_Option.Option

''' <summary>
''' Type, ID, Titre, CreerLe and CalendrierConservation are read through Me and come from GEDObjet;
''' the derived properties below combine them with the fields of this class.
''' </summary>
Public Class ObjetSysteme
    Inherits GEDObjet

    ''' <summary>
    ''' Session used by PrintDelaiCodeComplet, IsSemiActiveZeroDelay and IsDeletedOrSortSampling to
    ''' fetch DelaisConservation rows; the task and reference lookups ignore it and open their own
    ''' sessions.
    ''' </summary>
    Private m_osession As Commun.DAL.DALSession

    ''' <summary>
    ''' Exposes the session used by the delay lookups; nothing in this class opens, closes or
    ''' disposes the session assigned here, so its lifetime belongs to whoever sets it.
    ''' </summary>
    Public Property OSession() As Weldarex.AlroTo.Commun.DAL.DALSession
        Get
            Return m_osession
        End Get
        Set(ByVal value As Weldarex.AlroTo.Commun.DAL.DALSession)
            m_osession = value
        End Set
    End Property


    Private m_convention As String
    Private m_exemplaire As String
    Private m_etat As String
    Private m_codeclass As String
    Private m_etatContainer As String
    Private m_box As String
    ''' <summary>
    ''' Starts as True, so an object counts as permitted until a caller explicitly clears the flag.
    ''' </summary>
    Private m_hasPermission As Boolean = True
    Private m_MIMEType As String
    Private m_synopsis As String
    Private m_size As Long
    Private m_conventionTitle As String
    ''' <summary>
    ''' Created along with the object, so PrintMetadata and Dispose start from an empty list unless
    ''' the MetadataList setter replaces it.
    ''' </summary>
    Private m_metadataList As New InstanceMetadonneeList()
    Private m_sortMetadata1 As String
    Private m_sortMetadata2 As String
    Private m_sortMetadata3 As String
    Private m_pathImage As String
    ''' <summary>
    ''' Date fields initialised to Date.MinValue use that value as "not set"; PrintDate,
    ''' ValidationDateString, PrintDate2 and the *Display properties test for it.
    ''' </summary>
    Private m_dateTransferDispo As Date = Date.MinValue
    Private m_printDate As Date = Date.MinValue
    Private m_validationDate As Date = Date.MinValue
    Private m_isRef As Boolean
    Private m_pathEdit As String
    ''' <summary>
    ''' Starts empty, so HasErrorMessage stays False until a message is assigned.
    ''' </summary>
    Private m_ErrorMessage As String = String.Empty
    Private m_idNewRepetitiveFolder As Long

    ''' <summary>
    ''' Starts empty rather than Nothing, so callers can read it as text before anything is
    ''' assigned.
    ''' </summary>
    Private m_pathText As String = String.Empty
    Private m_pathTreeView As String = String.Empty

    Private m_isPhysicalDocument As Boolean
    Private m_openingDate As DateTime = DateTime.MinValue
    Private m_closingDate As DateTime = DateTime.MinValue
    Private m_financialYear As String
    Private m_documentDate As DateTime = DateTime.MinValue
    Private m_medium As String

    Private m_dueDate As DateTime = DateTime.MinValue
    Private m_completedDate As DateTime = DateTime.MinValue

    Private m_isLock As Boolean

    Private m_isRefDossierGID As Boolean
    Private m_retentionAddress As String = String.Empty

    ''' <summary>
    ''' -1 means the task lookup has not run yet; GetInfosTask sets it to 0 or 1, and the
    ''' HasAssociatedTasks setter forces 0 or 1 without querying. HasReferences also reads it to
    ''' decide whether it can skip its own query.
    ''' </summary>
    Private m_countAssociatedTasks As Integer = -1
    ''' <summary>
    ''' Default icon; GetInfosTask switches it to the in-progress icon only when the referencing
    ''' task it finds has status InProgress.
    ''' </summary>
    Private m_pathImageTask As String = "~/Images/objects/TaskCompleted.gif"
    Private m_urlTaskManagement As String = String.Empty
    ''' <summary>
    ''' Nothing until TasksList is first read; the loaded list is then cached, and nothing in this
    ''' class reloads it.
    ''' </summary>
    Private m_tasksList As SortableBindingList(Of Task) = Nothing

    Private m_dateOuvDoc As Date = Date.MinValue
    Private m_isImageFile As Boolean = False

    Private m_filename As String = String.Empty
    ''' <summary>
    ''' Follows the same -1 "not looked up" convention as m_countAssociatedTasks; the HasReferences
    ''' getter resolves it and the HasReferences setter forces it.
    ''' </summary>
    Private m_countReferences As Integer = -1
    Private m_printDepot As String = String.Empty

    Private m_IsModifiable As Boolean

    Private m_DateObjet As Date = Date.MinValue
    Private m_DateTransfert As Date = Date.MinValue
    Private m_DateDisposition As Date = Date.MinValue

    Private m_TitreParent As String = String.Empty
    Private m_CheminObjet As String = String.Empty

    ''' <summary>
    ''' Holds a caller-supplied rule code; PrintCodeRegle returns it only when it cannot take the
    ''' code from the retention calendar's rule.
    ''' </summary>
    Private m_codeRegle As String = String.Empty

#Region " Tasks Properties "

    Private _Checked As Boolean

    Public Property [Checked]() As Boolean
        Get
            Return _Checked
        End Get
        Set(ByVal value As Boolean)
            _Checked = value
        End Set
    End Property


    Private _TaskNumber As Long

    Private _GroupTaskNumber As Long

    Public Property TaskNumber() As Long
        Get
            Return _TaskNumber
        End Get
        Set(ByVal value As Long)
            _TaskNumber = value
        End Set
    End Property


    Public Property GroupTaskNumber() As Long
        Get
            Return _GroupTaskNumber
        End Get
        Set(ByVal value As Long)
            _GroupTaskNumber = value
        End Set
    End Property


    Private _TaskNumberActivate As Boolean

    ''' <summary>
    ''' Decides both which task query TasksList runs and how GetGroupTaskNumber labels the first
    ''' task. TasksList caches its result, so set this before TasksList is first read.
    ''' </summary>
    Public Property TaskNumberActivate() As Boolean
        Get
            Return _TaskNumberActivate
        End Get
        Set(ByVal value As Boolean)
            _TaskNumberActivate = value
        End Set
    End Property


    Private _LabelForFirstLevelTask As String

    ''' <summary>
    ''' GetGroupTaskNumber inserts this text into the "Object.Task.TaskNumber" resource format, but
    ''' only when TaskNumberActivate is True.
    ''' </summary>
    Public Property LabelForFirstLevelTask() As String
        Get
            Return _LabelForFirstLevelTask
        End Get
        Set(ByVal value As String)
            _LabelForFirstLevelTask = value
        End Set
    End Property


#End Region

#Region " MetaValeur1 to 20 "

    ''' <summary>
    ''' Twenty independent string slots, each starting empty; nothing in this class fills them from
    ''' MetadataList, so they hold whatever the caller assigns.
    ''' </summary>
    Private _MetaValeur1 As String = String.Empty
    Private _MetaValeur2 As String = String.Empty
    Private _MetaValeur3 As String = String.Empty
    Private _MetaValeur4 As String = String.Empty
    Private _MetaValeur5 As String = String.Empty
    Private _MetaValeur6 As String = String.Empty
    Private _MetaValeur7 As String = String.Empty
    Private _MetaValeur8 As String = String.Empty
    Private _MetaValeur9 As String = String.Empty
    Private _MetaValeur10 As String = String.Empty
    Private _MetaValeur11 As String = String.Empty
    Private _MetaValeur12 As String = String.Empty
    Private _MetaValeur13 As String = String.Empty
    Private _MetaValeur14 As String = String.Empty
    Private _MetaValeur15 As String = String.Empty
    Private _MetaValeur16 As String = String.Empty
    Private _MetaValeur17 As String = String.Empty
    Private _MetaValeur18 As String = String.Empty
    Private _MetaValeur19 As String = String.Empty
    Private _MetaValeur20 As String = String.Empty
    Property MetaValeur1() As String
        Get
            Return _MetaValeur1
        End Get
        Set(ByVal value As String)
            _MetaValeur1 = value
        End Set
    End Property
    Property MetaValeur2() As String
        Get
            Return _MetaValeur2
        End Get
        Set(ByVal value As String)
            _MetaValeur2 = value
        End Set
    End Property
    Property MetaValeur3() As String
        Get
            Return _MetaValeur3
        End Get
        Set(ByVal value As String)
            _MetaValeur3 = value
        End Set
    End Property
    Property MetaValeur4() As String
        Get
            Return _MetaValeur4
        End Get
        Set(ByVal value As String)
            _MetaValeur4 = value
        End Set
    End Property
    Property MetaValeur5() As String
        Get
            Return _MetaValeur5
        End Get
        Set(ByVal value As String)
            _MetaValeur5 = value
        End Set
    End Property
    Property MetaValeur6() As String
        Get
            Return _MetaValeur6
        End Get
        Set(ByVal value As String)
            _MetaValeur6 = value
        End Set
    End Property
    Property MetaValeur7() As String
        Get
            Return _MetaValeur7
        End Get
        Set(ByVal value As String)
            _MetaValeur7 = value
        End Set
    End Property
    Property MetaValeur8() As String
        Get
            Return _MetaValeur8
        End Get
        Set(ByVal value As String)
            _MetaValeur8 = value
        End Set
    End Property
    Property MetaValeur9() As String
        Get
            Return _MetaValeur9
        End Get
        Set(ByVal value As String)
            _MetaValeur9 = value
        End Set
    End Property
    Property MetaValeur10() As String
        Get
            Return _MetaValeur10
        End Get
        Set(ByVal value As String)
            _MetaValeur10 = value
        End Set
    End Property
    Property MetaValeur11() As String
        Get
            Return _MetaValeur11
        End Get
        Set(ByVal value As String)
            _MetaValeur11 = value
        End Set
    End Property
    Property MetaValeur12() As String
        Get
            Return _MetaValeur12
        End Get
        Set(ByVal value As String)
            _MetaValeur12 = value
        End Set
    End Property
    Property MetaValeur13() As String
        Get
            Return _MetaValeur13
        End Get
        Set(ByVal value As String)
            _MetaValeur13 = value
        End Set
    End Property
    Property MetaValeur14() As String
        Get
            Return _MetaValeur14
        End Get
        Set(ByVal value As String)
            _MetaValeur14 = value
        End Set
    End Property
    Property MetaValeur15() As String
        Get
            Return _MetaValeur15
        End Get
        Set(ByVal value As String)
            _MetaValeur15 = value
        End Set
    End Property
    Property MetaValeur16() As String
        Get
            Return _MetaValeur16
        End Get
        Set(ByVal value As String)
            _MetaValeur16 = value
        End Set
    End Property
    Property MetaValeur17() As String
        Get
            Return _MetaValeur17
        End Get
        Set(ByVal value As String)
            _MetaValeur17 = value
        End Set
    End Property
    Property MetaValeur18() As String
        Get
            Return _MetaValeur18
        End Get
        Set(ByVal value As String)
            _MetaValeur18 = value
        End Set
    End Property
    Property MetaValeur19() As String
        Get
            Return _MetaValeur19
        End Get
        Set(ByVal value As String)
            _MetaValeur19 = value
        End Set
    End Property
    Property MetaValeur20() As String
        Get
            Return _MetaValeur20
        End Get
        Set(ByVal value As String)
            _MetaValeur20 = value
        End Set
    End Property
#End Region

#Region " Override Public Properties "

    Public Property PrintConvention() As String
        Get
            Return m_convention
        End Get
        Set(ByVal value As String)
            m_convention = value
        End Set
    End Property


    Public Property PrintConventionTitle() As String
        Get
            Return m_conventionTitle
        End Get
        Set(ByVal value As String)
            m_conventionTitle = value
        End Set
    End Property


    ''' <summary>
    ''' PrintEtat returns this as-is when the object is a Contenant, in place of the calendar state
    ''' and even when no calendar is attached.
    ''' </summary>
    Public Property EtatContainer() As String
        Get
            Return m_etatContainer
        End Get
        Set(ByVal value As String)
            m_etatContainer = value
        End Set
    End Property

    Public Property PrintBox() As String
        Get
            Return m_box
        End Get
        Set(ByVal value As String)
            m_box = value
        End Set
    End Property


    Public Property PrintMIMEType() As String
        Get
            Return m_MIMEType
        End Get
        Set(ByVal value As String)
            m_MIMEType = value
        End Set
    End Property


    Public Property PrintSynopsis() As String
        Get
            Return m_synopsis
        End Get
        Set(ByVal value As String)
            m_synopsis = value
        End Set
    End Property


    Public Property PrintSize() As Long
        Get
            Return m_size
        End Get
        Set(ByVal value As Long)
            m_size = value
        End Set
    End Property

    ''' <summary>
    ''' Reduces the calendar's copy type to one letter: PRIMAIRE and PRIMAIRE_NUMERIQUE give "P",
    ''' SECONDAIRE and SECONDAIRE_NUMERIQUE give "S". Containers, folders, summary contents,
    ''' shortcuts, tasks, objects without a calendar and any other copy type value give an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property PrintTypeExemplaire() As String
        Get
            Dim result As String = String.Empty
            If Not CalendrierConservation Is Nothing _
            AndAlso Me.Type <> GEDObjetTypes.Contenant _
            AndAlso Me.Type <> GEDObjetTypes.Dossier _
            AndAlso Me.Type <> GEDObjetTypes.ContenuSommaire _
            AndAlso Me.Type <> GEDObjetTypes.Raccourci _
            AndAlso Me.Type <> GEDObjetTypes.Task Then
                ' Paper and numeric copies share a letter, so a numeric primary copy prints as "P"
                ' just like a paper primary one.
                If CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE _
                OrElse CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    result = "P"
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE _
                OrElse CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    result = "S"
                End If
            End If
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Builds the state column text. A Contenant shows EtatContainer. Dossier, Raccourci,
    ''' ContenuSommaire, Task and FicheDescriptive show nothing. Any other type with a calendar
    ''' shows the name of its InitialEtat enum value through ToString, and an object without a
    ''' calendar shows an empty string.
    ''' </summary>
    Public ReadOnly Property PrintEtat() As String
        Get
            Dim result As String

            If Me.Type = GEDObjetTypes.Contenant Then
                result = EtatContainer
            ElseIf Not CalendrierConservation Is Nothing _
            AndAlso Me.Type <> GEDObjetTypes.Dossier _
            AndAlso Me.Type <> GEDObjetTypes.Raccourci _
            AndAlso Me.Type <> GEDObjetTypes.ContenuSommaire _
            AndAlso Me.Type <> GEDObjetTypes.Task _
            AndAlso Me.Type <> GEDObjetTypes.FicheDescriptive Then
                result = CalendrierConservation.InitialEtat.ToString
            Else
                result = String.Empty
            End If

            Return result
        End Get
    End Property


    ''' <summary>
    ''' Joins the codes of the active, semi-active and inactive delays, in that order and separated
    ''' by dashes, for the copy that matches the calendar's TypeExemplaire. A delay ID of 0, or a
    ''' lookup that returns Nothing, drops that segment. Example: active code "2", semi-active code
    ''' empty with type VIGUEUR and inactive ID 0 give "2", then "2-888". Each non-zero ID costs one
    ''' DelaisConservation lookup through OSession.
    ''' </summary>
    Public ReadOnly Property PrintDelaiCodeComplet() As String
        Get
            Dim result As String = String.Empty
            Dim strResult As String = String.Empty

            ' Only Contenant and Dossier are excluded here, so shortcuts, tasks and summary
            ' contents that carry a calendar still get a delay string.
            If Not CalendrierConservation Is Nothing AndAlso Me.Type <> GEDObjetTypes.Contenant _
            AndAlso Me.Type <> GEDObjetTypes.Dossier Then
                Dim delais As DelaisConservation

                ' The four copy types read four different rule members: ExemplairePrimaire,
                ' ExemplaireSecondaire, ExemplaireNumeriquePrimaire and
                ' ExemplaireNumeriqueSecondaire. A copy type outside these four leaves strResult
                ' empty.
                If CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    'Delai Actif Primaire
                    If CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Then
                        ' The fetched delay's Code is overwritten with the substituted value
                        ' before use, so the DelaisConservation object returned by the lookup
                        ' keeps the replacement code afterwards.
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
                        If Not delais Is Nothing Then
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            ' The active segment assigns rather than appends because it always
                            ' comes first. Later segments add a dash only when something precedes
                            ' them, so with no active delay the semi-active code starts the
                            ' string.
                            strResult = delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                        'Delai SemiActif Primaire
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                        If Not delais Is Nothing Then
                            ' This check keeps the number of dashes one less than the number of
                            ' segments, so the result has no leading or doubled separator.
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                        'Delai Inactif Primaire
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)

                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    'Delai Actif Secondaire
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0 Then
                        ' Same three-step assembly as the primary branch, reading the delay IDs of
                        ' the secondary paper copy.
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
                        If Not delais Is Nothing Then
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult = delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif <> 0 Then
                        'Delai SemiActif Secondaire
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                        'Delai Inactif Secondaire
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    'Delai Actif Primaire Numerique
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif <> 0 Then
                        ' Same assembly, reading the delay IDs of the numeric primary copy.
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif)
                        If Not delais Is Nothing Then
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult = delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif <> 0 Then
                        'Delai SemiActif Primaire Numerique
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisInactif <> 0 Then
                        'Delai Inactif Primaire Numerique
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisInactif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    'Delai Actif Secondaire Numerique
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif <> 0 Then
                        ' Same assembly, reading the delay IDs of the numeric secondary copy.
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif)
                        If Not delais Is Nothing Then
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult = delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif <> 0 Then
                        'Delai SemiActif Secondaire Numerique
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisInactif <> 0 Then
                        'Delai Inactif Secondaire Numerique
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                        If Not delais Is Nothing Then
                            If strResult <> String.Empty Then
                                strResult += "-"
                            End If
                            delais.Code = GetDelaiCodeEmpty(delais.Code, delais.TypeDelais)
                            strResult += delais.Code.ToString
                        End If
                    End If
                End If
            Else
                ' Excluded types and objects without a calendar return an empty string
                ' immediately, without any delay lookup.
                result = String.Empty
                Return result
            End If

            result = strResult
            Return result
        End Get
    End Property

    ''' <summary>
    ''' For DossierGID, Fichier and Email objects whose calendar has a rule, the getter returns the
    ''' rule's CodeFormat and ignores any value stored through the setter. In every other case it
    ''' returns m_codeRegle, which starts empty.
    ''' </summary>
    Public Property PrintCodeRegle() As String
        Get

            ' The second test makes sure the calendar has a rule attached before CodeFormat is
            ' read from it.
            If Not CalendrierConservation Is Nothing AndAlso CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso (Me.Type = GEDObjetTypes.DossierGID OrElse _
                Me.Type = GEDObjetTypes.Fichier OrElse Me.Type = GEDObjetTypes.Email) Then

                Return CalendrierConservation.CalendrierRegleConservation.CodeFormat

            Else
                Return m_codeRegle
            End If

        End Get
        Set(ByVal value As String)
            m_codeRegle = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the semi-active delay of the calendar's copy type exists, has a numeric code,
    ''' and that code converts to 0. Example: code "0" gives True, code "12" gives False, and a
    ''' letter code gives False. Containers, folders and objects without a calendar are always
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsSemiActiveZeroDelay() As Boolean
        Get
            If Not CalendrierConservation Is Nothing _
            AndAlso Me.Type <> GEDObjetTypes.Contenant _
            AndAlso Me.Type <> GEDObjetTypes.Dossier Then
                ' Stays Nothing when the copy type matches no branch or the semi-active ID is 0.
                ' The code is used as fetched, without the GetDelaiCodeEmpty substitution that
                ' PrintDelaiCodeComplet applies.
                Dim delais As DelaisConservation = Nothing

                If CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    'Delai SemiActif Secondaire
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif <> 0 Then
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    'Delai SemiActif Primaire
                    If CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    'Delai SemiActif Secondaire Numerique
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif <> 0 Then
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                    End If
                ElseIf CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    'Delai SemiActif Primaire Numerique
                    If CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif <> 0 Then
                        delais = DelaisConservation.GetDelaisConservation(OSession, CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                    End If
                End If

                ' AndAlso short-circuits, so CInt only sees codes that IsNumeric has already
                ' accepted.
                If Not delais Is Nothing AndAlso IsNumeric(delais.Code) AndAlso CInt(delais.Code) = 0 Then
                    Return True
                End If

            End If

            Return False
        End Get
    End Property

    Public Property PrintCodeClass() As String
        Get
            Return m_codeclass
        End Get
        Set(ByVal value As String)
            m_codeclass = value
        End Set
    End Property


    ''' <summary>
    ''' Maps the object type to a localized label from the ObjetSysteme resources. Types without a
    ''' case, FicheDescriptive among them, give an empty string.
    ''' </summary>
    Public ReadOnly Property PrintTypeObject() As String
        Get
            Dim result As String

            Select Case Me.Type
                Case GEDObjetTypes.Fichier
                    ' For files, NumeroIcone is shown directly unless it equals "fichier" in any
                    ' letter case; in that case the generic file label is used instead.
                    If NumeroIcone.ToLower() <> "fichier" Then
                        result = NumeroIcone
                    Else
                        result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.File")
                    End If
                Case GEDObjetTypes.DocumentPhysique
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.PhysicalDocument")
                Case GEDObjetTypes.DossierPhysique
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.PhysicalFile")
                Case GEDObjetTypes.URL
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.URL")
                Case GEDObjetTypes.Dossier
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Folder")
                Case GEDObjetTypes.DossierGID
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.DossierGID")
                Case GEDObjetTypes.Contenant
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Container")
                Case GEDObjetTypes.ContenuSommaire
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.SummaryContents")
                Case GEDObjetTypes.Email
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Email")
                Case GEDObjetTypes.Raccourci
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Shortcut")
                Case GEDObjetTypes.Task
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Task")
                Case GEDObjetTypes.VersionFicher
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.FileVersion")
                Case GEDObjetTypes.Dossier365
                    result = My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Dossier365")
                Case Else
                    result = String.Empty
            End Select

            Return result
        End Get

    End Property

    ''' <summary>
    ''' Puts the title and then the description on separate lines. Example: Titre "Budget" with
    ''' description "Annual plan" gives "Budget", CR LF, "Annual plan". A description equal to the
    ''' title is omitted, and a missing title leaves the description alone with no leading line
    ''' break.
    ''' </summary>
    Public ReadOnly Property PrintTitleDescription() As String
        Get
            Dim title As New System.Text.StringBuilder

            If Not String.IsNullOrEmpty(Titre) Then
                title.Append(Titre)
            End If

            If Not String.IsNullOrEmpty(description) AndAlso (description <> Titre) Then
                If title.Length > 0 Then
                    title.Append(vbCrLf)
                End If

                title.Append(description)
            End If

            Return title.ToString
        End Get
    End Property

    Public Property HasPermission() As Boolean
        Get
            Return m_hasPermission
        End Get
        Set(ByVal value As Boolean)
            m_hasPermission = value
        End Set
    End Property

    Public Property MetadataList() As InstanceMetadonneeList
        Get
            Return m_metadataList
        End Get
        Set(ByVal value As InstanceMetadonneeList)
            m_metadataList = value
        End Set
    End Property

    Public Property SortMetadata1() As String
        Get
            Return m_sortMetadata1
        End Get
        Set(ByVal value As String)
            m_sortMetadata1 = value
        End Set
    End Property

    Public Property SortMetadata2() As String
        Get
            Return m_sortMetadata2
        End Get
        Set(ByVal value As String)
            m_sortMetadata2 = value
        End Set
    End Property

    Public Property SortMetadata3() As String
        Get
            Return m_sortMetadata3
        End Get
        Set(ByVal value As String)
            m_sortMetadata3 = value
        End Set
    End Property

    ''' <summary>
    ''' Lists each metadata instance as "Nom: Valeur", one per line and in list order, with lines
    ''' separated by CR LF. Example: entries Code=A1 and Box=7 give "Code: A1", CR LF, "Box: 7". An
    ''' empty list gives an empty string.
    ''' </summary>
    Public ReadOnly Property PrintMetadata() As String
        Get
            Dim title As New System.Text.StringBuilder

            If m_metadataList.Count > 0 Then

                For Each metadata As InstanceMetadonnee In m_metadataList
                    If title.Length > 0 Then
                        title.Append(vbCrLf)
                    End If

                    title.Append(metadata.Nom & ": " & metadata.Valeur)

                Next
            End If

            Return title.ToString
        End Get
    End Property

    Public Property PathImage() As String
        Get
            Return m_pathImage
        End Get
        Set(ByVal value As String)
            m_pathImage = value
        End Set
    End Property

    Public Property DateTransferDispo() As Date
        Get
            Return m_dateTransferDispo
        End Get
        Set(ByVal value As Date)
            m_dateTransferDispo = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the inherited CreerLe until a value other than Date.MinValue is assigned; assigning
    ''' Date.MinValue again restores that fallback.
    ''' </summary>
    Public Property PrintDate() As Date
        Get
            If m_printDate = Date.MinValue Then
                Return Me.CreerLe
            End If
            Return m_printDate
        End Get
        Set(ByVal value As Date)
            m_printDate = value
        End Set
    End Property

    Public Property ValidationDate() As Date
        Get
            Return m_validationDate
        End Get
        Set(ByVal value As Date)
            m_validationDate = value
        End Set
    End Property

    ''' <summary>
    ''' Shows "N/A" for an unset validation date, otherwise the current culture's short date pattern
    ''' through the "d" format specifier.
    ''' </summary>
    Public ReadOnly Property ValidationDateString() As String
        Get
            If m_validationDate = Date.MinValue Then
                Return "N/A"
            End If

            Return String.Format("{0:d}", m_validationDate)
        End Get
    End Property
    Public Property IsRef() As Boolean
        Get
            Return m_isRef
        End Get
        Set(ByVal value As Boolean)
            m_isRef = value
        End Set
    End Property

    ''' <summary>
    ''' Only DossierPhysique objects report a location to show; every other type returns False.
    ''' </summary>
    Public ReadOnly Property ShowLocation() As Boolean
        Get
            If Me.Type = GEDObjetTypes.DossierPhysique Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public Property PathEdit() As String
        Get
            Return m_pathEdit
        End Get
        Set(ByVal value As String)
            m_pathEdit = value
        End Set
    End Property



    ''' <summary>
    ''' True when the calendar state is Detruit, or when the state is Inactif and the inactive delay
    ''' of the matching copy type has type TRI or ECHANTILLONNAGE. Any other state, an unmatched
    ''' copy type or a missing delay leaves it False. Unlike the print properties, this one does not
    ''' test the object type.
    ''' </summary>
    Public ReadOnly Property IsDeletedOrSortSampling() As Boolean
        Get
            Dim result As Boolean = False

            If Not Me.CalendrierConservation Is Nothing _
            AndAlso Me.CalendrierConservation.InitialEtat = InitialEtatsCalendrier.Detruit Then
                'etat detruit
                result = True
            ElseIf Not Me.CalendrierConservation Is Nothing _
            AndAlso Me.CalendrierConservation.InitialEtat = InitialEtatsCalendrier.Inactif Then
                'cas inactif, si delais tri alors etat detruit
                Dim delais As DelaisConservation
                ' Each branch reads IDDelaisInactif from the rule member that matches the copy
                ' type and fetches that delay through OSession.
                If Me.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    'exemplaire papier original / primaire
                    delais = DelaisConservation.GetDelaisConservation(Me.OSession, Me.CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    If Not delais Is Nothing AndAlso (delais.TypeDelais = DelaisType.TRI OrElse delais.TypeDelais = DelaisType.ECHANTILLONNAGE) Then
                        result = True
                    End If
                ElseIf Me.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    'exemplaire papier implantation / secondaire
                    delais = DelaisConservation.GetDelaisConservation(Me.OSession, Me.CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    If Not delais Is Nothing AndAlso (delais.TypeDelais = DelaisType.TRI OrElse delais.TypeDelais = DelaisType.ECHANTILLONNAGE) Then
                        result = True
                    End If
                ElseIf Me.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    'exemplaire numerique original / primaire
                    delais = DelaisConservation.GetDelaisConservation(Me.OSession, Me.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisInactif)
                    If Not delais Is Nothing AndAlso (delais.TypeDelais = DelaisType.TRI OrElse delais.TypeDelais = DelaisType.ECHANTILLONNAGE) Then
                        result = True
                    End If
                ElseIf Me.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    'exemplaire numerique implantation / secondaire
                    delais = DelaisConservation.GetDelaisConservation(Me.OSession, Me.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                    If Not delais Is Nothing _
                    AndAlso (delais.TypeDelais = DelaisType.TRI OrElse delais.TypeDelais = DelaisType.ECHANTILLONNAGE) Then
                        result = True
                    End If
                End If
            End If

            Return result
        End Get
    End Property


    ''' <summary>
    ''' Loads on the first read, using a session it opens and disposes itself, and then keeps
    ''' returning the same list. The value of TaskNumberActivate at that first read decides the
    ''' query; changing it later has no effect on the cached list.
    ''' </summary>
    Public ReadOnly Property TasksList() As SortableBindingList(Of Task)
        Get

            If m_tasksList Is Nothing Then
                Using s As Commun.DAL.DALSession = Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession

                    m_tasksList = Task.GetTasksReferences(s, Me.ID, TaskNumberActivate)

                End Using
            End If

            Return m_tasksList
        End Get
    End Property

    ''' <summary>
    ''' The first read runs GetInfosTask; later reads answer from the cached count. Example: an
    ''' object never read before, with one referencing task, moves the count from -1 to 1 and
    ''' returns True; later reads make no query.
    ''' </summary>
    Public Property HasAssociatedTasks() As Boolean
        Get
            If m_countAssociatedTasks = -1 Then
                GetInfosTask()
            End If

            If m_countAssociatedTasks > 0 Then
                Return True
            End If

            Return False
        End Get
        Set(ByVal value As Boolean)
            ' Setting True also builds the task management URL from ID. Setting False only zeroes
            ' the count and leaves any URL or icon already stored. Either way the count leaves -1,
            ' so the getters will not run GetInfosTask afterwards.
            If value Then
                m_countAssociatedTasks = 1
                Me.UrlTaskManagement = "GestionTask.aspx?IDREFPRINCIPAL=" & Me.ID.ToString
            Else
                m_countAssociatedTasks = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading this may run the task lookup first. The URL stays empty for Task objects and for
    ''' objects without a referencing task, unless a caller assigns one.
    ''' </summary>
    Public Property UrlTaskManagement() As String
        Get
            If m_countAssociatedTasks = -1 Then
                GetInfosTask()
            End If
            Return m_urlTaskManagement
        End Get
        Set(ByVal value As String)
            m_urlTaskManagement = value
        End Set
    End Property


    ''' <summary>
    ''' Reading this may run the task lookup first, so the returned icon reflects the status of the
    ''' referencing task found, if any.
    ''' </summary>
    Public Property PathImageTask() As String
        Get
            If m_countAssociatedTasks = -1 Then
                GetInfosTask()
            End If

            Return m_pathImageTask
        End Get
        Set(ByVal value As String)
            m_pathImageTask = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return m_ErrorMessage
        End Get
        Set(ByVal value As String)
            m_ErrorMessage = value
        End Set
    End Property

    Public Property IdNewRepetitiveFolder() As Long
        Get
            Return m_idNewRepetitiveFolder
        End Get
        Set(ByVal value As Long)
            m_idNewRepetitiveFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a label of at most 69 characters: the ID prefix plus title, cut at 65 characters with
    ''' " ..." appended.
    ''' </summary>
    Public ReadOnly Property ShortTitle() As String
        Get
            Dim result As String
            Dim shortTitreObjet = Me.Titre
            ' Only a positive ID is prefixed, so an object with ID 0 shows just its title.
            If ID > 0 Then
                shortTitreObjet = ID.ToString() & " - " & Me.Titre
            End If

            ' Example: ID 42 and a 70-character title give 75 characters, which are cut to the
            ' first 65 and followed by " ...", 69 characters in all.
            If shortTitreObjet.Length > 65 Then
                result = shortTitreObjet.Substring(0, 65) & " ..."
            Else
                result = shortTitreObjet
            End If
            Return result
        End Get
    End Property

    Public Property PathText() As String
        Get
            Return m_pathText
        End Get
        Set(ByVal value As String)
            m_pathText = value
        End Set
    End Property

    Public Property PathTreeView() As String
        Get
            Return m_pathTreeView
        End Get
        Set(ByVal value As String)
            m_pathTreeView = value
        End Set
    End Property
    Public Property IsPhysicalDocument() As Boolean
        Get
            Return m_isPhysicalDocument
        End Get
        Set(ByVal value As Boolean)
            m_isPhysicalDocument = value
        End Set
    End Property

    Public Property OpeningDate() As DateTime
        Get
            Return m_openingDate
        End Get
        Set(ByVal value As DateTime)
            m_openingDate = value
        End Set
    End Property

    Public Property ClosingDate() As DateTime
        Get
            Return m_closingDate
        End Get
        Set(ByVal value As DateTime)
            m_closingDate = value
        End Set
    End Property

    Public Property FinancialYear() As String
        Get
            Return m_financialYear
        End Get
        Set(ByVal value As String)
            m_financialYear = value
        End Set
    End Property


    Public Property DocumentDate() As DateTime
        Get
            Return m_documentDate
        End Get
        Set(ByVal value As DateTime)
            m_documentDate = value
        End Set
    End Property

    ''' <summary>
    ''' Prefers the document date. While that is Date.MinValue it returns the opening date, which
    ''' may itself still be Date.MinValue.
    ''' </summary>
    Public ReadOnly Property PrintDate2() As Date
        Get
            If m_documentDate = Date.MinValue Then
                Return m_openingDate
            Else
                Return m_documentDate
            End If
        End Get
    End Property

    Public Property PrintMedium() As String
        Get
            Return m_medium
        End Get
        Set(ByVal value As String)
            m_medium = value
        End Set
    End Property


    Public Property DueDate() As DateTime
        Get
            Return m_dueDate
        End Get
        Set(ByVal value As DateTime)
            m_dueDate = value
        End Set
    End Property

    Public Property CompletedDate() As DateTime
        Get
            Return m_completedDate
        End Get
        Set(ByVal value As DateTime)
            m_completedDate = value
        End Set
    End Property

    Public Property IsLock() As Boolean
        Get
            Return m_isLock
        End Get
        Set(ByVal value As Boolean)
            m_isLock = value
        End Set
    End Property

    Public Property IsRefDossierGID() As Boolean
        Get
            Return m_isRefDossierGID
        End Get
        Set(ByVal value As Boolean)
            m_isRefDossierGID = value
        End Set
    End Property


    ''' <summary>
    ''' True only when IsRef is set and IsRefDossierGID is not; both flags come from the caller.
    ''' </summary>
    Public ReadOnly Property IsShowRefImage() As Boolean
        Get
            If m_isRef AndAlso Not m_isRefDossierGID Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property RetentionAddress() As String
        Get
            Return m_retentionAddress
        End Get
        Set(ByVal value As String)
            m_retentionAddress = value
        End Set
    End Property

    Public Property DateOuvDoc() As Date
        Get
            Return m_dateOuvDoc
        End Get
        Set(ByVal value As Date)
            m_dateOuvDoc = value
        End Set
    End Property


    Public Property IsImageFile() As Boolean
        Get
            Return m_isImageFile
        End Get
        Set(ByVal value As Boolean)
            m_isImageFile = value
        End Set
    End Property


    Public Property Filename() As String
        Get
            Return m_filename
        End Get
        Set(ByVal value As String)
            m_filename = value
        End Set
    End Property

    ''' <summary>
    ''' On the first read, counts an already known associated task as a reference without touching
    ''' the database. Otherwise it opens its own session and asks ObjetRef.HasReferences. The result
    ''' is cached as 0 or 1, so later reads make no query.
    ''' </summary>
    Public Property HasReferences() As Boolean
        Get
            If m_countReferences = -1 Then
                m_countReferences = 0

                ' Only a task count already resolved to 1 short-circuits here. A count still at -1
                ' is not resolved through GetInfosTask, so the reference query runs instead.
                If m_countAssociatedTasks > 0 Then
                    m_countReferences = 1
                Else
                    Using s As Commun.DAL.DALSession = Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession

                        If ObjetRef.HasReferences(s, Me.ID) Then
                            m_countReferences = 1
                        End If

                    End Using
                End If
            End If

            If m_countReferences > 0 Then
                Return True
            End If

            Return False
        End Get
        Set(ByVal value As Boolean)
            ' Forces the cached answer either way, so a later getter call never queries the
            ' database.
            If value Then
                m_countReferences = 1
            Else
                m_countReferences = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' Takes the trimmed inactive-phase remark of the copy and prefixes it with the localized
    ''' "InactiveComment" label and a space. Only PRIMAIRE reads ExemplairePrimaire; every other
    ''' copy type, the numeric ones included, reads ExemplaireSecondaire. Empty remarks, containers,
    ''' folders and objects without a calendar give an empty string.
    ''' </summary>
    Public ReadOnly Property PrintRemarquesInactif() As String
        Get
            Dim result As String = String.Empty

            If Not Me.CalendrierConservation Is Nothing AndAlso Me.Type <> GEDObjetTypes.Contenant AndAlso Me.Type <> GEDObjetTypes.Dossier Then
                If CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    'exemplaire papier original / primaire
                    If Not String.IsNullOrEmpty(Me.CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.RemarqueInactif) Then
                        result = Me.CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.RemarqueInactif.Trim
                    End If
                Else
                    'exemplaire papier implantation / secondaire
                    If Not String.IsNullOrEmpty(Me.CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.RemarqueInactif) Then
                        result = Me.CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.RemarqueInactif.Trim
                    End If
                End If
            End If

            ' The prefix is added only after a non-empty remark is found, so the label never
            ' appears alone; a remark of only spaces trims to empty and also gets no label.
            If Not String.IsNullOrEmpty(result) Then
                result = My.Resources.ObjetSysteme.ResourceManager.GetString("InactiveComment") & " " & result
            End If

            Return result
        End Get
    End Property


    Public Property PrintDepot() As String
        Get
            Return m_printDepot
        End Get
        Set(ByVal value As String)
            m_printDepot = value
        End Set
    End Property

    Public ReadOnly Property HasErrorMessage() As Boolean
        Get
            If Not String.IsNullOrEmpty(ErrorMessage) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Formats as yyyy-MM-dd, except that Date.MinValue, which formats as "0001-01-01", shows as an
    ''' empty string. The test compares the formatted text, so any time of day on that first date is
    ''' hidden as well.
    ''' </summary>
    Public ReadOnly Property DateOuvDocDisplay() As String
        Get
            If Me.DateOuvDoc.ToString("yyyy-MM-dd") = "0001-01-01" Then
                Return String.Empty
            Else
                Return Me.DateOuvDoc.ToString("yyyy-MM-dd")
            End If
        End Get
    End Property

    Public Property IsModifiable() As Boolean
        Get
            Return m_IsModifiable
        End Get
        Set(ByVal value As Boolean)
            m_IsModifiable = value
        End Set
    End Property

    Public Property DateObjet() As Date
        Get
            Return m_DateObjet
        End Get
        Set(ByVal value As Date)
            m_DateObjet = value
        End Set
    End Property

    Public Property DateTransfert() As Date
        Get
            Return m_DateTransfert
        End Get
        Set(ByVal value As Date)
            m_DateTransfert = value
        End Set
    End Property


    ''' <summary>
    ''' Same rule as DateOuvDocDisplay, applied to DateTransfert: an unset date gives an empty
    ''' string, any other date gives yyyy-MM-dd.
    ''' </summary>
    Public ReadOnly Property DateTransfertDisplay() As String
        Get
            If Me.DateTransfert.ToString("yyyy-MM-dd") = "0001-01-01" Then
                Return String.Empty
            Else
                Return Me.DateTransfert.ToString("yyyy-MM-dd")
            End If
        End Get

    End Property

    Public Property DateDisposition() As Date
        Get
            Return m_DateDisposition
        End Get
        Set(ByVal value As Date)
            m_DateDisposition = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule again for DateDisposition, so all three display columns treat Date.MinValue as
    ''' blank.
    ''' </summary>
    Public ReadOnly Property DateDispositionDisplay() As String
        Get
            If Me.DateDisposition.ToString("yyyy-MM-dd") = "0001-01-01" Then
                Return String.Empty
            Else
                Return Me.DateDisposition.ToString("yyyy-MM-dd")
            End If
        End Get

    End Property

    Public Property TitreParent() As String
        Get
            Return m_TitreParent
        End Get
        Set(ByVal value As String)
            m_TitreParent = value
        End Set
    End Property

    Public Property CheminObjet() As String
        Get
            Return m_CheminObjet
        End Get
        Set(ByVal value As String)
            m_CheminObjet = value
        End Set
    End Property


    ''' <summary>
    ''' Reads TasksList, which may load tasks from the database. It sorts the list in place by ID
    ''' with order argument 0 and labels the object from the first task after that sort. An empty or
    ''' missing list gives an empty string.
    ''' </summary>
    Public ReadOnly Property GetGroupTaskNumber() As String
        Get
            If TasksList IsNot Nothing AndAlso Me.TasksList.Count > 0 Then
                Me.TasksList.SortList("ID", 0)

                For Each t As Task In Me.TasksList

                    ' With TaskNumberActivate, the label is the formatted task-number resource
                    ' followed by the task's GroupTaskNumber; otherwise it is the task-ID resource
                    ' followed by the task's ID.
                    If TaskNumberActivate Then
                        Return String.Format(My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Task.TaskNumber"), LabelForFirstLevelTask) & t.GroupTaskNumber.ToString
                    Else
                        Return My.Resources.ObjetSysteme.ResourceManager.GetString("Object.Task.ID") & t.ID.ToString
                    End If

                Next
            End If
            Return String.Empty
        End Get
    End Property

#End Region

#Region " Override Public Methods "

    Public Overrides Sub Delete(ByVal Session As Weldarex.AlroTo.Commun.DAL.DALSession)
        Throw New NotImplementedException("Not Implemented Method")
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Throw New NotImplementedException("Not Implemented Method")
    End Sub

#End Region

#Region " Shared Public Methods "

    ''' <summary>
    ''' Each shared finder below is a one-line forward to the DAL that GetSystemObjectDAL returns
    ''' for the given session; any filtering, paging or security handling takes place in that DAL.
    ''' </summary>
    Public Shared Function GetParent(ByVal id As Long, _
                         ByVal objSession As Commun.DAL.DALSession) As ObjetSysteme
        Return GetSystemObjectDAL(objSession).GetParent(id)
    End Function

    ''' <summary>
    ''' GetObjet and GetObjetSimple call the same DAL method and differ only in the Boolean they
    ''' pass: True here, False in GetObjetSimple.
    ''' </summary>
    Public Shared Function GetObjet(ByVal id As Long, _
                             ByVal objSession As Commun.DAL.DALSession) As GEDObjet
        Return GetSystemObjectDAL(objSession).GetObjet(id, True)
    End Function

    Public Shared Function GetObjetsByTitle(ByVal conventionID As Long, ByVal title As String, ByVal filterByObjectType As String,
                                            ByVal objSession As Commun.DAL.DALSession) As List(Of GEDObjet)
        Return GetSystemObjectDAL(objSession).GetObjetsByTitle(conventionID, title, filterByObjectType)
    End Function

    Public Shared Function GetObjetsByFilename(ByVal conventionID As Long, ByVal filename As String,
                                            ByVal objSession As Commun.DAL.DALSession) As List(Of GEDObjet)
        Return GetSystemObjectDAL(objSession).GetObjetsByFilename(conventionID, filename)
    End Function

    Public Shared Function GetObjetSimple(ByVal id As Long, _
                             ByVal objSession As Commun.DAL.DALSession) As GEDObjet
        Return GetSystemObjectDAL(objSession).GetObjet(id, False)
    End Function

    ''' <summary>
    ''' This overload applies no filters: it passes Nothing for every string and for the type list,
    ''' Date.MinValue for every date bound and 0 for the administrative unit.
    ''' </summary>
    Public Shared Function FetchIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objSession As Commun.DAL.DALSession) As List(Of Long)
        Return GetSystemObjectDAL(objSession).FetchIndexableObjectsFromConvention(conventionID, Nothing, Date.MinValue, Date.MinValue,
                                                                                  Date.MinValue, Date.MinValue, Nothing, Nothing,
                                                                                  Nothing, Nothing, 0)
    End Function

    Public Shared Function FetchIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objSession As Commun.DAL.DALSession,
                                       ByVal objTypeString As String, ByVal creationDateFrom As Date, ByVal creationDateTo As Date,
                                       ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date,
                                       ByVal createdBy As String, ByVal modifiedBy As String,
                                       ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As List(Of Long)
        Return GetSystemObjectDAL(objSession).FetchIndexableObjectsFromConvention(conventionID, objTypeString, creationDateFrom,
                                                                                  creationDateTo, modifiedDateFrom, modifiedDateTo,
                                                                                  createdBy, modifiedBy, classificationCodeFrom,
                                                                                  classificationCodeTo, unitAdm)
    End Function

    ''' <summary>
    ''' Takes the same arguments as the filtered FetchIndexableObjectsFromConvention plus etat, and
    ''' forwards them to a separate DAL method.
    ''' </summary>
    Public Shared Function FetchIndexableObjectsFromConventionExportMassif(ByVal conventionID As Long, ByVal objSession As Commun.DAL.DALSession,
                                      ByVal objTypeString As String, ByVal creationDateFrom As Date, ByVal creationDateTo As Date,
                                      ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date,
                                      ByVal createdBy As String, ByVal modifiedBy As String,
                                      ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long,
                                      ByVal etat As String) As List(Of Long)
        Return GetSystemObjectDAL(objSession).FetchIndexableObjectsFromConventionExportMassif(conventionID, objTypeString, creationDateFrom,
                                                                                  creationDateTo, modifiedDateFrom, modifiedDateTo,
                                                                                  createdBy, modifiedBy, classificationCodeFrom,
                                                                                  classificationCodeTo, unitAdm, etat)
    End Function

    ''' <summary>
    ''' Returns only the count for the same filter set as the filtered
    ''' FetchIndexableObjectsFromConvention, forwarded in the same order.
    ''' </summary>
    Public Shared Function FetchCountIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objSession As Commun.DAL.DALSession,
                                       ByVal objTypeString As String, ByVal creationDateFrom As Date, ByVal creationDateTo As Date,
                                       ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date,
                                       ByVal createdBy As String, ByVal modifiedBy As String,
                                       ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As Long
        Return GetSystemObjectDAL(objSession).FetchCountIndexableObjectsFromConvention(conventionID, objTypeString, creationDateFrom,
                                                                                       creationDateTo, modifiedDateFrom, modifiedDateTo,
                                                                                       createdBy, modifiedBy, classificationCodeFrom,
                                                                                       classificationCodeTo, unitAdm)
    End Function

    ''' <summary>
    ''' Looks up the DAL registered as "ObjetSysteme" for the session. DirectCast throws
    ''' InvalidCastException if the factory returns an object that does not implement
    ''' IObjetSystemeDAL.
    ''' </summary>
    Private Shared Function GetSystemObjectDAL(ByVal session As DALSession) As IObjetSystemeDAL
        Return DirectCast(Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "ObjetSysteme"), GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetSystemeDAL)
    End Function

    Public Shared Function GetListPrintObjetSysteme() As SortableBindingList(Of ObjetSysteme)
        Dim listePrintObjetSysteme As New SortableBindingList(Of ObjetSysteme)

        Return listePrintObjetSysteme
    End Function

    ''' <summary>
    ''' Forwards the security lists, the countInTitle and isAdmin flags, params and loadFromIS
    ''' unchanged. params is taken ByRef, and loadFromIS defaults to False when omitted.
    ''' </summary>
    Public Shared Function GetParentListe(ByVal objSession As Commun.DAL.DALSession,
                                          ByVal idParent As Long,
                                          ByVal securUnitAdmList As List(Of Long),
                                          ByVal confidentialityLevelList As List(Of Integer),
                                          ByVal securUnitAdmGrantReadList As List(Of Long),
                                          ByVal countInTitle As Boolean,
                                          ByVal isAdmin As Boolean,
                                          ByRef params As Parametres,
                                          Optional ByVal loadFromIS As Boolean = False) As ParentListe

        Return GetSystemObjectDAL(objSession).GetParentListe(idParent,
                                                             securUnitAdmList,
                                                             confidentialityLevelList,
                                                             securUnitAdmGrantReadList,
                                                             countInTitle,
                                                             isAdmin, params, loadFromIS)
    End Function

    ''' <summary>
    ''' Paged variant: pageIndex, pageSize, sortColumn and sortOrder are forwarded unchanged,
    ''' together with the security lists and the type, state, title, forms-only and
    ''' administrative-unit filters.
    ''' </summary>
    Public Shared Function GetDetailParentListe(ByVal objSession As Commun.DAL.DALSession,
                                                ByVal idParent As Long,
                                                ByVal pageIndex As Integer, ByVal pageSize As Integer,
                                                ByVal sortColumn As String, ByVal sortOrder As Short,
                                                ByVal securUnitAdmList As List(Of Long),
                                                ByVal confidentialityLevelList As List(Of Integer),
                                                ByVal securUnitAdmGrantReadList As List(Of Long),
                                                ByRef params As Parametres,
                                                ByVal filterByObjectType As String,
                                                ByVal filterByObjectState As String,
                                                ByVal TitleFilter As String,
                                                ByVal formsOnlyFilter As Boolean,
                                                ByVal filterUnitAdm As String) As DetailParentListe

        Return GetSystemObjectDAL(objSession).GetDetailParentListe(idParent,
                                                                   pageIndex, pageSize,
                                                                   sortColumn, sortOrder,
                                                                   securUnitAdmList,
                                                                   confidentialityLevelList,
                                                                   securUnitAdmGrantReadList,
                                                                   params, filterByObjectType,
                                                                   filterByObjectState,
                                                                   TitleFilter,
                                                                   formsOnlyFilter, filterUnitAdm)
    End Function

    ''' <summary>
    ''' Unlike its siblings, it takes no session: it opens one from DALFactory and runs the
    ''' deleted-objects search inside Using, then returns the DAL's list.
    ''' </summary>
    Public Shared Function GetDetailObjetSupprimeListe(ByVal conventionID As Long,
                                                       ByVal typeSearch As String,
                                                        ByVal dtSearchDe As Date,
                                                        ByVal dtSearchA As Date,
                                                        ByVal textSearchDe As String,
                                                        ByVal textSearchA As String) As DetailParentListe

        Dim ltDetailParentListe As New DetailParentListe
        'Crée une connexion
        Dim objSession As Commun.DAL.DALSession = Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
        Using objSession
            ltDetailParentListe = GetSystemObjectDAL(objSession).GetDetailObjetSupprimeListe(conventionID, typeSearch,
                                                                                             dtSearchDe, dtSearchA,
                                                                                             textSearchDe, textSearchA)
        End Using
        If objSession IsNot Nothing Then
            objSession.Dispose()
        End If
        Return ltDetailParentListe
    End Function

    ''' <summary>
    ''' Returns only the IDs of deleted objects for the convention, using the caller's session.
    ''' </summary>
    Public Shared Function GetObjetsSupprimesIDListe(ByVal conventionID As Long,
                                                        ByVal objSession As Commun.DAL.DALSession) As List(Of Long)

        Return GetSystemObjectDAL(objSession).GetObjetsSupprimesIDListe(conventionID)

    End Function

    Public Shared Function GetEnfantListe(ByVal idParent As Long, _
                                         ByVal objSession As Commun.DAL.DALSession) As ParentListe

        Return GetSystemObjectDAL(objSession).GetEnfantListe(idParent)

    End Function

    ''' <summary>
    ''' countAll is forwarded as given; the DAL decides which objects it includes in the count.
    ''' </summary>
    Public Shared Function CountObjectsInParent(ByVal idParent As Long, ByVal countAll As Boolean, _
                                         ByVal objSession As Commun.DAL.DALSession) As Long
        Return GetSystemObjectDAL(objSession).CountObjectsInParent(idParent, countAll)
    End Function

    ''' <summary>
    ''' Declared as an instance method but reads no instance state. It forwards the state and
    ''' excluded-type arrays and the two task-reference flags to the DAL.
    ''' </summary>
    Public Function GetObjectsFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long, _
                                                  ByVal stateList() As Integer, ByVal excludeTypeList() As Integer, _
                                                  ByVal includeRefOnTasks As Boolean, _
                                                  ByVal includePrincipalRefTask As Boolean, _
                                                  ByVal objSession As Commun.DAL.DALSession) As List(Of ObjetSysteme)
        Return GetSystemObjectDAL(objSession).GetObjectsFromFolderRecursive(idConvention, idFolder, stateList, excludeTypeList, includeRefOnTasks, includePrincipalRefTask)
    End Function


    Public Shared Function GetSubFoldersFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long, _
                                                            ByVal objSession As Commun.DAL.DALSession) As List(Of Long)
        Return GetSystemObjectDAL(objSession).GetSubFoldersFromFolderRecursive(idConvention, idFolder)
    End Function

    Public Shared Function GEDObjectExists(ByVal idObjet As Long, ByVal objSession As Commun.DAL.DALSession) As Boolean
        Return GetSystemObjectDAL(objSession).GEDObjectExists(idObjet)
    End Function

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Replaces an empty delay code with a fixed code chosen by delay type: VERIFICATION gives
    ''' "777", VIGUEUR "888" and MISEAJOUR "999". A non-empty code, or an empty code of any other
    ''' type, comes back unchanged. VB's = treats Nothing as equal to String.Empty, so a Nothing
    ''' code of these three types is replaced too.
    ''' </summary>
    Public Function GetDelaiCodeEmpty(ByVal code As String, ByVal type As DelaisType) As String
        Dim result As String = code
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

#Region " Dispose "

    ''' <summary>
    ''' Releases the base object first, then each metadata instance and each task already loaded,
    ''' and finally suppresses finalization. Reading m_tasksList directly means Dispose never
    ''' triggers the lazy task load.
    ''' </summary>
    Public Overrides Sub Dispose()
        DisposeGEDObject()

        If m_metadataList IsNot Nothing AndAlso m_metadataList.Count > 0 Then
            For Each instance As InstanceMetadonnee In m_metadataList
                instance.Dispose()
            Next
        End If

        If m_tasksList IsNot Nothing AndAlso m_tasksList.Count > 0 Then
            For Each t As Task In m_tasksList
                t.Dispose()
            Next
        End If
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Resolves the task sentinel. The count goes to 0 first, so Task objects and objects without a
    ''' referencing task are recorded as looked up and are not queried again. When
    ''' HasTasksReferences returns a task, the count becomes 1, the management URL is built from ID,
    ''' and the icon switches to task.gif if that task is InProgress.
    ''' </summary>
    Private Sub GetInfosTask()
        m_countAssociatedTasks = 0

        If Type <> GEDObjetTypes.Task Then
            Dim taskRef As Task = Nothing
            ' A private session is opened and disposed around this single query, independent of
            ' OSession.
            Using s As Commun.DAL.DALSession = Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession
                taskRef = Task.HasTasksReferences(s, Me.ID)
            End Using

            If Not taskRef Is Nothing Then
                m_countAssociatedTasks = 1

                If taskRef.Status = Task.StatusType.InProgress Then
                    m_pathImageTask = "~/Images/objects/task.gif"
                End If

                m_urlTaskManagement = "GestionTask.aspx?IDREFPRINCIPAL=" & Me.ID.ToString
            End If
        End If

    End Sub

    ''' <summary>
    ''' Forwards the security lists, params and the type, state, title and forms-only filters to the
    ''' DAL's GetChildrens, with no page index or page size.
    ''' </summary>
    Public Shared Function GetChildren(ByVal objSession As Commun.DAL.DALSession,
                                       ByVal idParent As Long,
                                       ByVal sortColumn As String, ByVal sortOrder As Short,
                                       ByVal securUnitAdmList As List(Of Long),
                                       ByVal confidentialityLevelList As List(Of Integer),
                                       ByVal securUnitAdmGrantReadList As List(Of Long),
                                       ByRef params As Parametres,
                                       ByVal filterByObjectType As String,
                                       ByVal filterByObjectState As String,
                                       ByVal TitleFilter As String,
                                       ByVal formsOnlyFilter As Boolean) As DetailParentListe

        Return GetSystemObjectDAL(objSession).GetChildrens(idParent,
                                                                   securUnitAdmList,
                                                                   confidentialityLevelList,
                                                                   securUnitAdmGrantReadList,
                                                                   params, filterByObjectType,
                                                                   filterByObjectState,
                                                                   TitleFilter,
                                                                   formsOnlyFilter)
    End Function
#End Region


End Class
