' Depot is an entity derived from Emplacement that carries an id, a code, a description, the
' convention it belongs to and a few pd settings. It reads and writes itself through the IDepotDAL
' that the factory returns for the key "Depot". Save, Delete and the shared location lookup all
' work on the session the caller passes in, while GetDepositListByLocation opens and closes a
' session of its own. New depots are not inserted from here: Save always updates, and creation
' goes through DepotContexte.CreerNouveauDepot.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class Depot
    Inherits Emplacement

#Region "champs"
    Private m_idDepot As Long
    Private m_description As String
    Private m_code As String
    ''' <summary>
    ''' Id of the convention the depot is attached to; DepotContexte overwrites it with the current
    ''' convention before it creates or updates a depot.
    ''' </summary>
    Private m_idConvention As Long
    Private m_pdmasqueNoContenant As String
    Private m_pdmasqueLocalisation As String
    Private m_pdgenererNoContenant As Boolean
#End Region

#Region "ID"
    Public Property DepotId() As Long
        Get
            Return Me.m_idDepot
        End Get

        Set(ByVal Value As Long)
            Me.m_idDepot = Value
        End Set
    End Property
#End Region


#Region "Code"
    Public Property Code() As String
        Get
            Return Me.m_code
        End Get
        Set(ByVal value As String)
            Me.m_code = value
        End Set
    End Property
#End Region

#Region "Description"
    Public Property DepotDescription() As String
        Get
            Return Me.m_description
        End Get
        Set(ByVal value As String)
            Me.m_description = value
        End Set
    End Property
#End Region

#Region "Convention en cours"
    Public Property IdConvention() As Long
        Get
            Return Me.m_idConvention
        End Get
        Set(ByVal value As Long)
            Me.m_idConvention = value
        End Set
    End Property
#End Region

    Public Property pdMasqueNoContenant() As String
        Get
            Return Me.m_pdmasqueNoContenant
        End Get
        Set(ByVal value As String)
            Me.m_pdmasqueNoContenant = value
        End Set
    End Property

    Public Property pdMasqueLocalisation() As String
        Get
            Return Me.m_pdmasqueLocalisation
        End Get
        Set(ByVal value As String)
            Me.m_pdmasqueLocalisation = value
        End Set
    End Property

    Public Property IspdGenererNoContenant() As Boolean
        Get
            Return Me.m_pdgenererNoContenant
        End Get
        Set(ByVal value As Boolean)
            Me.m_pdgenererNoContenant = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only the id and the code; the description, the convention and the pd fields keep their
    ''' defaults of Nothing, 0 and False.
    ''' </summary>
    Public Sub New(ByVal id As Long, ByVal code As String)
        Me.DepotId = id

        Me.Code = code
    End Sub

    'nouvelle interface
    '08/05/2009 : set de l'interface en public
    Public Shared Function GetIDepot(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As IDepotDAL
        ' The DAL is resolved on the given session; CType raises InvalidCastException if the
        ' object the factory returns does not implement IDepotDAL.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Depot"), IDepotDAL)
    End Function

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IDepotDAL = GetIDepot(objSession)
        idal.SupprimerUnDepot(Me)
    End Sub


    'nouvelle interface

    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IDepotDAL = GetIDepot(objSession)
        ' This is always an update, never an insert, whatever the DepotId holds.
        idal.MettreAJourUnDepot(Me)
    End Sub

    Public Function GetDepositListByLocation(ByVal idEmplacement As Long) As List(Of Depot)
        ' The session is opened here rather than passed in, so this call does not use any session
        ' the caller holds; the Using block disposes it even though the Return happens inside.
        Using objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
            Dim oIdepot As IDepotDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Depot"), IDepotDAL)
            Return oIdepot.GetDepositListByLocation(idEmplacement)
        End Using
    End Function

    Public Shared Function GetListLocationByIdDepot(ByVal idDepot As Long, ByVal idConvention As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of Double)
        Dim objIdal As IDepotDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Depot"), IDepotDAL)
        ' Uses the caller's session and leaves it open; the locations come back as doubles in a
        ' sortable list.
        Return objIdal.GetListLocationByIdDepot(idDepot, idConvention)
    End Function

End Class
