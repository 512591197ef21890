' Defines a metadata model and its collection. A model is a template from which InstanceMetadonnee
' objects are produced by copying its settings. For the ListeValeurs and ListeUsagers types, the
' model lazily loads its selectable values from the DAL the first time ValeurList is read, opening
' a session of its own, and caches the result. Save inserts when Id is 0 and updates otherwise;
' for ListeValeurs it also rewrites the stored value list. ModeleMetadonneeList turns a whole set
' of models into instances and tops up an existing instance list with auto-creation models whose
' names are still missing. Dispose releases the cached values.
Option Strict On
Option Explicit On

Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Modèle sur lequel est basé une instance de métadonnée. Le modèle
''' fournit le pattern qui sera appliqué aux instances
''' </summary>
Public Class ModeleMetadonnee
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " Membres "
    ''' <summary>
    ''' 0 means the model has not been stored yet; Save branches on it.
    ''' </summary>
    Private m_id As Int64
    Private m_nom As String
    Private m_taille As Integer
    Private m_type As MetadataTypes
    ''' <summary>
    ''' Cache for ValeurList. It stays Nothing until the getter loads it or a caller assigns it.
    ''' </summary>
    Private m_valeurList As ModeleMetadonneeValeurList = Nothing
    Private m_editMask As String = String.Empty
    ''' <summary>
    ''' Kept as a string and converted to Boolean only in CreerMetadataInstance: "0" becomes False
    ''' and "1" becomes True, while a non-numeric, non-boolean text throws InvalidCastException.
    ''' </summary>
    Private m_obligatoire As String = "0"
    Private m_uppercase As Boolean
    ''' <summary>
    ''' All the ApplyTo flags start True, so a new model applies to every object kind until a flag
    ''' is cleared.
    ''' </summary>
    Private m_applyTo_folder As Boolean = True
    Private m_applyTo_imdFolder As Boolean = True
    Private m_applyTo_physDoss As Boolean = True
    Private m_applyTo_physDoc As Boolean = True
    Private m_applyTo_file As Boolean = True
    Private m_applyTo_task As Boolean = True
    Private m_applyTo_email As Boolean = True
    Private m_applyTo_contSummary As Boolean = True
    Private m_applyTo_url As Boolean = True
    Private m_applyTo_dos365 As Boolean = True
    Private m_creationAuto As Boolean
    ''' <summary>
    ''' Date.MinValue equals Nothing for Date, which IsActive reads as "no inactive date".
    ''' </summary>
    Private m_inactiveDate As Date = Date.MinValue
    Private m_unique As Boolean
    Private m_multiline As Boolean
    ''' <summary>
    ''' PrintConfidentiality performs a lookup only when this value is above 0, so the default -1
    ''' yields an empty string.
    ''' </summary>
    Private m_IdConfidentiality As Int64 = -1
#End Region

#Region " Propriétés "
    Public Property Id() As Int64
        Get
            Return m_id
        End Get
        Set(ByVal Value As Int64)
            m_id = Value
        End Set
    End Property
    Public Property Nom() As String
        Get
            Return m_nom
        End Get
        Set(ByVal Value As String)
            m_nom = Value
        End Set
    End Property
    Public Property Taille() As Integer
        Get
            Return m_taille
        End Get
        Set(ByVal Value As Integer)
            m_taille = Value
        End Set
    End Property
    Public Property Type() As MetadataTypes
        Get
            Return m_type
        End Get
        Set(ByVal Value As MetadataTypes)
            m_type = Value
        End Set
    End Property

    ''' <summary>
    ''' The two optional arguments only take effect on the first load. Once m_valeurList is cached,
    ''' later calls with different arguments return the same list. For other types the getter
    ''' returns whatever was assigned, which is Nothing by default.
    ''' </summary>
    Public Property ValeurList(Optional ByVal isAddMode As Boolean = False, Optional ByVal insertBlankItem As Boolean = False) As ModeleMetadonneeValeurList

        Get

            If Type = MetadataTypes.ListeValeurs OrElse Type = MetadataTypes.ListeUsagers Then
                If m_valeurList Is Nothing Then
                    ' The session exists only for this load and is disposed before the getter
                    ' returns.
                    Using Session As DALSession = DALFactory.OpenSession()
                        If Type = MetadataTypes.ListeValeurs Then
                            ' Values are fetched by this model's Id. The ListeUsagers branch below
                            ' does not use Id at all.
                            m_valeurList = ModeleMetadonneeValeurList.GetModeleMetadonneeValeurList(Session, Id, insertBlankItem)
                        ElseIf Type = MetadataTypes.ListeUsagers Then
                            m_valeurList = ModeleMetadonneeValeurList.GetModeleMetadonneeUsagerList(Session, isAddMode, insertBlankItem)
                        End If
                    End Using
                End If
            End If
            Return m_valeurList
        End Get
        Set(ByVal Value As ModeleMetadonneeValeurList)
            ' Assigning replaces the cache, and Save writes this list for ListeValeurs models.
            m_valeurList = Value
        End Set
    End Property
    Public Property EditMask() As String
        Get
            Return m_editMask
        End Get
        Set(ByVal Value As String)
            m_editMask = Value
        End Set
    End Property
    Public Property Obligatoire() As String
        Get
            Return m_obligatoire
        End Get
        Set(ByVal Value As String)
            m_obligatoire = Value
        End Set
    End Property
    Public Property UpperCase() As Boolean
        Get
            Return m_uppercase
        End Get
        Set(ByVal Value As Boolean)
            m_uppercase = Value
        End Set
    End Property
    Public Property ApplyToFolder() As Boolean
        Get
            Return m_applyTo_folder
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_folder = Value
        End Set
    End Property
    Public Property ApplyToImdFolder() As Boolean
        Get
            Return m_applyTo_imdFolder
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_imdFolder = Value
        End Set
    End Property
    Public Property ApplyToPhysDoss() As Boolean
        Get
            Return m_applyTo_physDoss
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_physDoss = Value
        End Set
    End Property
    Public Property ApplyToPhysDoc() As Boolean
        Get
            Return m_applyTo_physDoc
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_physDoc = Value
        End Set
    End Property
    Public Property ApplyToFile() As Boolean
        Get
            Return m_applyTo_file
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_file = Value
        End Set
    End Property
    Public Property ApplyToTask() As Boolean
        Get
            Return m_applyTo_task
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_task = Value
        End Set
    End Property
    Public Property ApplyToEmail() As Boolean
        Get
            Return m_applyTo_email
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_email = Value
        End Set
    End Property
    Public Property ApplyToContSummary() As Boolean
        Get
            Return m_applyTo_contSummary
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_contSummary = Value
        End Set
    End Property
    Public Property ApplyToUrl() As Boolean
        Get
            Return m_applyTo_url
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_url = Value
        End Set
    End Property
    Public Property CreationAuto() As Boolean
        Get
            Return m_creationAuto
        End Get
        Set(ByVal Value As Boolean)
            m_creationAuto = Value
        End Set
    End Property

    Public Property InactiveDate() As Date
        Get
            Return m_inactiveDate
        End Get
        Set(ByVal Value As Date)
            m_inactiveDate = Value
        End Set
    End Property

    Public Property Unique() As Boolean
        Get
            Return m_unique
        End Get
        Set(ByVal Value As Boolean)
            m_unique = Value
        End Set
    End Property

    ''' <summary>
    ''' Only this setter calls MarkDirty(True), and only when the value actually changes; the other
    ''' setters store their value without it.
    ''' </summary>
    Public Property MultiLine() As Boolean
        Get
            Return m_multiline
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_multiline Then
                m_multiline = Value
                MarkDirty(True)
            End If
        End Set
    End Property
    Public Property ApplyToDos365() As Boolean
        Get
            Return m_applyTo_dos365
        End Get
        Set(ByVal Value As Boolean)
            m_applyTo_dos365 = Value
        End Set
    End Property
    Public Property IdConfidentiality As Long
        Get
            Return Me.m_IdConfidentiality
        End Get
        Set(value As Long)
            Me.m_IdConfidentiality = value
        End Set
    End Property
    ''' <summary>
    ''' Each read opens its own session and fetches the confidentiality record by Id to return its
    ''' Description.
    ''' </summary>
    Public ReadOnly Property PrintConfidentiality As String
        Get
            If Me.IdConfidentiality > 0 Then
                Using oSession As DALSession = DALFactory.OpenSession()
                    Dim oConfid = Confidentiality.GetConfidentiality(oSession, Me.IdConfidentiality)
                    Return oConfid.Description
                End Using
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region " Constructeurs "
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each of these constructors sets a single field; every other field keeps its initializer
    ''' shown above.
    ''' </summary>
    Public Sub New(ByVal id As Int64)
        Me.Id = id
    End Sub
    Public Sub New(ByVal inactiveDate As Date)
        Me.InactiveDate = inactiveDate
    End Sub
    ''' <summary>
    ''' Création d'un modèle utilisant un type primitif
    ''' </summary>
    Public Sub New(ByVal nom As String, ByVal type As MetadataTypes)
        Me.Nom = nom
        Me.Type = type
    End Sub

#End Region

#Region " BL "
    ''' <summary>
    ''' Uses the caller's session, unlike the ValeurList and PrintConfidentiality getters.
    ''' </summary>
    Public Shared Function GetModeleMetadonnee(ByVal session As DALSession, ByVal id As Int64) As ModeleMetadonnee
        Return GetModèleDAL(session).FetchModeleMetadonnee(id)
    End Function

    ''' <summary>
    ''' Copies name, size, type, model id, mask, required flag, case, uniqueness, creation date,
    ''' inactive date and multi-line into a new instance. The ApplyTo flags, CreationAuto, the
    ''' confidentiality id and the value list are not copied.
    ''' </summary>
    Public Function CreerMetadataInstance() As InstanceMetadonnee
        Dim oMeta As New InstanceMetadonnee()
        With oMeta
            .Nom = m_nom
            .Taille = m_taille
            .Type = m_type
            .IDModeleMetadonnee = m_id
            .EditMask = m_editMask
            ' Writes "0" back into the model itself, so this call leaves a Nothing Obligatoire
            ' permanently set to "0".
            If m_obligatoire Is Nothing Then
                m_obligatoire = "0"
            End If
            .Obligatoire = CType(m_obligatoire, Boolean)
            .UpperCase = m_uppercase
            .Unique = m_unique
            .CreerLe = CreerLe
            .InactiveDate = m_inactiveDate
            .MultiLine = m_multiline
        End With
        Return oMeta
    End Function
    Private Shared Function GetModèleDAL(ByVal session As DALSession) As IMetadataModeleDAL
        Return DirectCast(DALFactory.GetDAL(session, "metadataModele"), IMetadataModeleDAL)
    End Function

#End Region

#Region "Implements"

    ''' <summary>
    ''' Calls DeleteMetadataModele by Id and nothing else; the value list is not touched here.
    ''' </summary>
    Public Overrides Sub Delete(ByVal Session As Commun.DAL.DALSession)

        Dim oDAL As IMetadataModeleDAL = GetModèleDAL(Session)

        oDAL.DeleteMetadataModele(Me.Id)
    End Sub

    ''' <summary>
    ''' The same method serves insert and update, selected by Id = 0.
    ''' </summary>
    Public Overrides Sub Save(ByVal Session As Commun.DAL.DALSession)
        Dim oDAL As IMetadataModeleDAL = GetModèleDAL(Session)
        If Me.Id = 0 Then
            oDAL.SaveMetadataModele(Me)
            If Type = MetadataTypes.ListeValeurs Then
                ' Passes Id as it stands after SaveMetadataModele returns, together with the list
                ' read through the ValeurList getter.
                ModeleMetadonneeValeurList.SaveAllModeleMetadonneeValeur(Session, Id, ValeurList)
            End If
        Else
            oDAL.UpdateMetadataModele(Me)
            If Type = MetadataTypes.ListeValeurs Then
                ' An update replaces the whole value list: the stored values are deleted, then the
                ' current list is saved again. ValeurList is evaluated before the delete runs.
                ' If the list was never read, its getter loads it at that point through its own
                ' session.
                Dim oValeurs As ModeleMetadonneeValeurList = ValeurList
                ModeleMetadonneeValeurList.DeleteListModele(Session, Id)
                ModeleMetadonneeValeurList.SaveAllModeleMetadonneeValeur(Session, Id, oValeurs)
            End If
        End If
    End Sub

#End Region

#Region " Méthodes "

    Public Shared Function FetchModeleMetadonneeTitle(ByVal session As DALSession, ByVal titre As String) As ModeleMetadonnee
        Return GetModèleDAL(session).FetchModeleMetadonneeTitle(titre)
    End Function
#End Region

    ''' <summary>
    ''' Disposes each cached value and then the list. m_valeurList keeps its reference, so a later
    ''' ValeurList read returns this same list instead of reloading it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_valeurList Is Nothing Then
            For Each oVal As ModeleMetadonneeValeur In m_valeurList
                oVal.Dispose()
            Next
            m_valeurList.Dispose()
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The model is inactive from its inactive date onward. Date.MinValue (Nothing) keeps it active
    ''' indefinitely.
    ''' </summary>
    Public Function IsActive() As Boolean
        ' Because Date.Today is midnight, an inactive date set to today at 00:00 already makes the
        ' model inactive today.
        If Date.Today >= m_inactiveDate AndAlso m_inactiveDate <> Nothing Then
            Return False
        End If
        Return True
    End Function

End Class
''' <summary>
''' Collection of models with DAL-backed loaders and conversion to instances.
''' </summary>
Public Class ModeleMetadonneeList
    Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of ModeleMetadonnee)


    ''' <summary>
    ''' Produces one new instance per model, in list order; the models themselves are left
    ''' unchanged.
    ''' </summary>
    Public Function DuplicateAsMetadataInstanceList() As InstanceMetadonneeList
        Dim oList As New InstanceMetadonneeList
        For Each meta As ModeleMetadonnee In Me
            oList.Add(meta.CreerMetadataInstance())
        Next
        Return oList
    End Function
    ''' <summary>
    ''' Passes False as the third DAL argument, whereas GetModelCreationAutoList passes True, True.
    ''' </summary>
    Public Shared Function GetModeleMetadonneeList(ByVal session As DALSession, ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean) As ModeleMetadonneeList
        Return GetDAL(session).FetchModeleMetadonneeList(typeObj, manageInactiveDate, False)

    End Function

    ''' <summary>
    ''' Updates instancesList in place. For example, instances named "Client" and "Dossier" with
    ''' auto models "client" and "Projet" lead to only "Projet" being added, because names are
    ''' compared in lower case.
    ''' </summary>
    Public Shared Sub GetModelCreationAutoList(ByVal session As DALSession, ByVal typeObj As GEDObjetTypes, ByRef instancesList As InstanceMetadonneeList)
        Dim oList As ModeleMetadonneeList = GetDAL(session).FetchModeleMetadonneeList(typeObj, True, True)
        If oList.Count > 0 Then
            Dim valorisees As List(Of String) = New List(Of String)
            Dim vMetas As InstanceMetadonnee
            Dim oM As ModeleMetadonnee

            'Dresser la liste des dossiers existant
            For Each vMetas In instancesList
                ' Each instance's Nom is lower-cased here, so a Nothing Nom would throw at this
                ' point.
                valorisees.Add(vMetas.Nom.ToLower())
            Next

            'Comparer la liste avec les modèles auto
            For Each oM In oList
                ' valorisees is not extended inside this loop, so two auto models with the same
                ' name are both added.
                If valorisees.IndexOf(oM.Nom.ToLower()) = -1 Then
                    instancesList.Add(oM.CreerMetadataInstance)
                End If
            Next
            If valorisees IsNot Nothing Then
                valorisees.Clear()
            End If
        End If


        ' The fetched models are disposed and cleared after use. The added instances are separate
        ' objects built by CreerMetadataInstance.
        If oList IsNot Nothing Then
            For Each oModele As ModeleMetadonnee In oList
                oModele.Dispose()
            Next
            oList.Clear()
        End If


    End Sub

    ''' <summary>
    ''' An instance method that does not use Me; the result comes entirely from the DAL search.
    ''' </summary>
    Public Function ObtenirModeleMetadonneeListBy(ByVal session As DALSession, ByVal typeSearch As String, ByVal textSearch As String) As ModeleMetadonneeList

        Return GetDAL(session).FetchModeleMetadonneeListBy(typeSearch, textSearch)

    End Function

    ''' <summary>
    ''' Returns a new empty list; the session argument is not used.
    ''' </summary>
    Public Shared Function ObtenirModeleMetadonneeList(ByVal oSession As DALSession) As Commun.SortableBindingList(Of ModeleMetadonnee)
        Return New Commun.SortableBindingList(Of ModeleMetadonnee)
    End Function

    Public Shared Function GetModelMetaListWithSpecificTitle(ByVal session As DALSession, ByVal title As String) As ModeleMetadonneeList
        Return GetDAL(session).FetchModelMetaListWithSpecificTitle(title)
    End Function
    ''' <summary>
    ''' The count comes back from the DAL as a Short.
    ''' </summary>
    Public Shared Function CountModeleMetaWithSpecificTitle(ByVal session As DALSession, ByVal title As String) As Short
        Return GetDAL(session).CountModeleMetaWithSpecificTitle(title)
    End Function

    Private Shared Function GetDAL(ByVal session As DALSession) As IMetadataModeleDAL
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(session, "MetadataModele"), IMetadataModeleDAL)
    End Function

End Class
