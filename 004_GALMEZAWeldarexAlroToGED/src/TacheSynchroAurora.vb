' Holds one synchronization task record as plain mutable fields behind read/write properties, and
' defines a bindable, sortable collection of such records. A record is built either empty and
' filled through its properties, or in one step through the seven-argument constructor. ID can
' only be set through its property. No property checks or changes the value it receives.
Imports GALMEZA.Weldarex.AlroTo.Commun

''' <summary>
''' Class model of TacheSynchroAurora
''' </summary>
Public Class TacheSynchroAurora

    ''' <summary>
    ''' Neither constructor assigns this field, so it stays 0 until the ID property is set.
    ''' </summary>
    Private mID As Int64
    ''' <summary>
    ''' Defaults to 0, so an instance built with the empty constructor still has a defined object
    ''' identifier.
    ''' </summary>
    Private mIdObjet As Long = 0
    Private mUtilisateur As String
    Private mDateTache As Date
    Private mTache As String
    Private mNoLien As String
    Private mStructureDossier As String
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, while the other string fields stay Nothing
    ''' until they are assigned.
    ''' </summary>
    Private mMetadonnees As String = String.Empty


    ''' <summary>
    ''' Create a new instance of TacheSynchroAurora
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Create a new instance of TacheSynchroAurora
    ''' </summary>
    Public Sub New(IdObjet As Long, Utilisateur As String, DateTache As Date, Tache As String, NoLien As String, StructureDossier As String, Metadonnees As String)
        ' Copies every argument except the ID, which this constructor leaves at 0.
        mIdObjet = IdObjet
        mUtilisateur = Utilisateur
        mDateTache = DateTache
        mTache = Tache
        mNoLien = NoLien
        mStructureDossier = StructureDossier
        mMetadonnees = Metadonnees
    End Sub

    Property ID() As Int64
        Get
            Return mID
        End Get
        Set(ByVal Value As Int64)
            mID = Value
        End Set
    End Property
    Property IdObjet() As Long
        Get
            Return mIdObjet
        End Get
        Set(ByVal Value As Long)
            mIdObjet = Value
        End Set
    End Property
    Property Utilisateur() As String
        Get
            Return mUtilisateur
        End Get
        Set(ByVal Value As String)
            mUtilisateur = Value
        End Set
    End Property
    Property DateTache() As Date
        Get
            Return mDateTache
        End Get
        Set(ByVal Value As Date)
            mDateTache = Value
        End Set
    End Property
    Property Tache() As String
        Get
            Return mTache
        End Get
        Set(ByVal Value As String)
            mTache = Value
        End Set
    End Property
    Property NoLien() As String
        Get
            Return mNoLien
        End Get
        Set(ByVal Value As String)
            mNoLien = Value
        End Set
    End Property

    Property StructureDossier() As String
        Get
            Return mStructureDossier
        End Get
        Set(ByVal Value As String)
            mStructureDossier = Value
        End Set
    End Property
    Property Metadonnees() As String
        Get
            Return mMetadonnees
        End Get
        Set(ByVal Value As String)
            mMetadonnees = Value
        End Set
    End Property
End Class

''' <summary>
''' Adds no members of its own and only gives the generic SortableBindingList a concrete element
''' type for these records.
''' </summary>
Public Class TacheSynchroAuroraList
    Inherits SortableBindingList(Of TacheSynchroAurora)

    ''' <summary>
    ''' Create a new instance of TacheSynchroAurora List
    ''' </summary>
    Public Sub New()

    End Sub

End Class
