' Represents a retention rule belonging to a recueil, with a title, a rule number and a parent id,
' plus a Guid IdTemp assigned at construction. Shared functions fetch one rule by id, the rules of
' a recueil, the rules between two codes, or a rule by recueil and number. Each is delegated to
' the IRecueilConservationReglesDAL resolved from the session. ValiderModifications compares the
' instance with its stored copy, and Save chooses insert or update from Id.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Une règle de conservation d'un recueil.
''' </summary>
Public Class RecueilConservationRegles
    Inherits GEDEntite

    Implements IDisposable

#Region " Variables "

    ' Locals

    Private m_id As Long = 0
    Private m_Titre As String = String.Empty
    Private m_NoRegle As String = String.Empty
    Private m_IdRecueil As Long = 0
#End Region

#Region " Constructeur "

    ''' <summary>
    ''' Every instance created through this constructor gets a fresh Guid, so two rules both still
    ''' at Id 0 can be told apart by IdTemp.
    ''' </summary>
    Public Sub New()
        IdTemp = Guid.NewGuid()
    End Sub

#End Region

#Region " Propriétés "


    ''' <summary>
    ''' Retourne ou assigne la clé primaire.
    ''' </summary>
    ''' <value>
    ''' La clé primaire de l'objet
    ''' </value>
    ''' <returns>
    ''' La clé primaire de l'objet
    ''' </returns>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne le titre
    ''' </summary>
    ''' <value>
    ''' Titre
    ''' </value>
    Public Property Titre() As String
        Get
            Return m_Titre
        End Get
        Set(ByVal Value As String)
            m_Titre = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne le numéro de la règle
    ''' </summary>
    ''' <value>
    ''' No regle
    ''' </value>
    ''' <returns>
    ''' No regle
    ''' </returns>
    Public Property NoRegle() As String
        Get
            Return m_NoRegle
        End Get
        Set(ByVal Value As String)
            m_NoRegle = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne l'id du recueil
    ''' </summary>
    ''' <value>
    ''' L'id du recueil
    ''' </value>
    ''' <returns>
    ''' L'id du recueil
    ''' </returns>
    Public Property IdRecueil() As Long
        Get
            Return m_IdRecueil
        End Get
        Set(ByVal Value As Long)
            m_IdRecueil = Value
        End Set
    End Property
    ''' <summary>
    ''' Set in the constructor; nothing else in this class reads or persists it.
    ''' </summary>
    Private _IdTemp As Guid
    ''' <summary>
    ''' Retourne ou assigne l'id Temp.
    ''' </summary>
    Public Property IdTemp() As Guid
        Get
            Return _IdTemp
        End Get
        Set(ByVal value As Guid)
            _IdTemp = value
        End Set
    End Property

#End Region
#Region "Fonctions Partagées"
    Public Shared Function FetchRecueilConservationRegles(ByVal objSession As DALSession, ByVal regID As Long) As RecueilConservationRegles
        Return GetGroupeDAL(objSession).FetchRecueilConservationRegles(regID)
    End Function

    Public Shared Function FetchRecueilConservationReglesListByRecueilID(ByVal objSession As DALSession, ByVal recId As Long) As SortableBindingList(Of RecueilConservationRegles)
        Return GetGroupeDAL(objSession).FetchRecueilConservationReglesListByRecueilID(recId)
    End Function

    ''' <summary>
    ''' Passes the recueil id and the deCode and aCode bounds straight to the DAL, which decides how
    ''' the bounds are compared.
    ''' </summary>
    Public Shared Function FetchRecueilConservationReglesListByInterval(ByVal objSession As DALSession, ByVal recId As Long, ByVal deCode As String, ByVal aCode As String) As SortableBindingList(Of RecueilConservationRegles)
        Return GetGroupeDAL(objSession).FetchRecueilConservationReglesListByInterval(recId, deCode, aCode)
    End Function

    ''' <summary>
    ''' Returns a whole rule, not an id, looked up by recueil id and rule number through the DAL.
    ''' </summary>
    Public Shared Function GetIdRegleConservationRegleMinuscule(ByVal objSession As DALSession, ByVal recueilID As Long, ByVal regleNumero As String) As RecueilConservationRegles
        Return GetGroupeDAL(objSession).GetIdRegleConservationRegleMinuscule(recueilID, regleNumero)
    End Function

#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Reloads the stored rule by Id and returns True when Titre or NoRegle differ from it; for
    ''' example, stored NoRegle "1" against this NoRegle "2" gives True. When no stored rule comes
    ''' back, codeChange keeps its default False. VB string &lt;&gt; treats Nothing and "" as equal,
    ''' so that pair counts as no change. IdRecueil is not compared.
    ''' </summary>
    Public Function ValiderModifications(ByVal objSession As DALSession) As Boolean
        Dim codeChange As Boolean
        Dim initialRegle As RecueilConservationRegles = RecueilConservationRegles.FetchRecueilConservationRegles(objSession, Me.Id)
        If initialRegle IsNot Nothing Then
            If Me.Titre <> initialRegle.Titre Then
                codeChange = True
            End If
            If Me.NoRegle <> initialRegle.NoRegle Then
                codeChange = True
            End If
        End If
        If codeChange Then
            ValiderModifications = True
        Else
            ValiderModifications = False
        End If
    End Function

#End Region

#Region " Méthodes D'accès au données "

    Public Overrides Sub Delete(ByVal session As DALSession)
        GetGroupeDAL(session).DeleteRecueilConservationRegles(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dal As IRecueilConservationReglesDAL = GetGroupeDAL(session)
        ' Id 0 inserts; any other Id updates.
        If Me.Id = 0 Then
            dal.SaveRecueilConservationRegles(Me)
        Else
            dal.UpdateRecueilConservationRegles(Me)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the DAL by the key "recueilconservationregles"; CType throws InvalidCastException
    ''' if the returned object does not implement IRecueilConservationReglesDAL.
    ''' </summary>
    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IRecueilConservationReglesDAL
        Return CType(DALFactory.GetDAL(session, "recueilconservationregles"), IRecueilConservationReglesDAL)
    End Function
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
