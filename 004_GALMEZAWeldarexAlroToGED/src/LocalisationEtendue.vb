''' <summary>
''' Holds an extended location record with a code, description, depot id, always-available flag and
''' an occupied or free state, persisted through a DAL that DALFactory resolves by name. Save
''' inserts when IdLocalisationEtendue is zero and updates otherwise, and Delete passes the whole
''' instance to the DAL. References stays Nothing until LoadReferences is called; that call builds a
''' FieldReference, which loads the Depot for the current IdDepot through a DepotContexte on the
''' given session. Dispose disposes that loaded Depot through FieldReference. EtatAdresse exposes
''' the state as an integer, 1 for OCCCUPE and 0 for LIBRE.
''' </summary>
Public Class LocalisationEtendue
    Inherits Commun.GEDEntite
    Implements IDisposable

#Region " Attributs "

    Private m_idLocalEtendu As Int64
    Private m_idConvention As Int64
    Private m_idDepot As Int64
    Private m_code As String
    Private m_description As String = String.Empty
    Private m_etat As ETAT
    Private m_tjrsdisponible As Boolean


    Private m_depot As String
#End Region

#Region " Proprietes "

    Public Property IdLocalisationEtendue() As Int64
        Get
            Return m_idLocalEtendu
        End Get
        Set(ByVal Value As Int64)
            m_idLocalEtendu = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            m_code = Value
        End Set
    End Property

    Public Property EtatCourant() As ETAT
        Get
            Return m_etat
        End Get
        Set(ByVal Value As ETAT)
            m_etat = Value
        End Set
    End Property

    Public Property IdConvention() As Int64
        Get
            Return m_idConvention
        End Get
        Set(ByVal Value As Int64)
            m_idConvention = Value
        End Set
    End Property

    Public Property IdDepot() As Int64
        Get
            Return m_idDepot
        End Get
        Set(ByVal Value As Int64)
            m_idDepot = Value
        End Set
    End Property

    Public Property TjrsDisponible() As Boolean
        Get
            Return m_tjrsdisponible
        End Get
        Set(ByVal Value As Boolean)
            m_tjrsdisponible = Value
        End Set
    End Property

    Public Property Depot() As String
        Get
            Return m_depot
        End Get
        Set(ByVal Value As String)
            m_depot = Value
        End Set
    End Property

#End Region

#Region " Methodes "

    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        GetDAL(objSession).SupprimerLocalisationEtendue(Me)
    End Sub

    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        If Me.IdLocalisationEtendue = 0 Then
            GetDAL(objSession).CreerLocalisationEtendue(Me)
        Else
            GetDAL(objSession).MettreAJourLocalisationEtendue(Me)
        End If
    End Sub

    Public Shared Function GetDAL(ByVal objSession As Commun.DAL.DALSession) As GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationEtendueDAL
        Return DirectCast(DALFactory.GetDAL(objSession, "LocalisationEtendue"), GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationEtendueDAL)
    End Function

    Public Enum ETAT
        OCCCUPE = 1
        LIBRE = 0
    End Enum

#Region " FieldReference "

    Public Class FieldReference
        Implements IDisposable

        Private m_depot As GALMEZA.Weldarex.AlroTo.GED.Depot

        Public Sub New(ByVal oSession As Commun.DAL.DALSession, ByVal idDepot As Int64)
            m_depot = (New DepotContexte(oSession)).ObtenirUnDepot(idDepot)
        End Sub

        Public ReadOnly Property Depot() As GALMEZA.Weldarex.AlroTo.GED.Depot
            Get
                Return m_depot
            End Get
        End Property

#Region " IDisposable Support "

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_depot IsNot Nothing Then
                m_depot.Dispose()
            End If
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class

#End Region

#Region " References "

    Private m_references As FieldReference

    Public ReadOnly Property References() As FieldReference
        Get
            Return m_references
        End Get
    End Property

    Public Sub LoadReferences(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        m_references = New FieldReference(oSession, m_idDepot)
    End Sub

#End Region

#Region " IDisposable Support "

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Me.m_references IsNot Nothing Then
            Me.m_references.Dispose()
        End If
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " DEPRECATED "
    Public ReadOnly Property EtatAdresse() As Integer
        Get
            Return CInt(m_etat)
        End Get
    End Property
#End Region

#End Region

End Class
