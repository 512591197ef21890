' Describes one row of file report data. A row carries file naming, classification and sequence
' fields, three optional dates, an administrative unit code and description, and totals for file
' count, version count and size, plus a checksum and a version id. Nothing in the class fills
' these properties: lists of populated instances come only from its three shared query methods.
' Each query method resolves an IFichierReportEntityDAL through the private GetDAL under the key
' "FichierReportEntity", then passes the same session on again as the first argument of the DAL
' call. Callers therefore supply a DALSession to every query, but need no instance.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class FichierReportEntity
    Inherits GEDObjet

#Region "Fields"

    ''' <summary>
    ''' Backs the OSession property. The shared query methods never read it; they take the session
    ''' as a parameter.
    ''' </summary>
    Private m_osession As DALSession
    Private m_convention As String
    Private m_titrefichier As String
    Private m_nomfichier As String
    Private m_etat As String
    Private m_codeclass As String
    Private m_coderegle As String
    Private m_numerosequence As String
    Private m_exemplaire As String
    Private m_typeexemplaire As String
    Private m_codeunitadmin As String
    ''' <summary>
    ''' These three dates are nullable, so a missing date stays Nothing instead of becoming
    ''' Date.MinValue.
    ''' </summary>
    Private m_datecreation? As Date
    Private m_datemodification? As Date
    Private m_datetransfert? As Date
    Private m_CalendrierCodeClassComplet As String
    Private m_UACode As String
    Private m_UADescription As String
    ''' <summary>
    ''' These three totals are Int64 and default to 0 until the DAL sets them; the matching
    ''' properties declare Long, which is the same type in Visual Basic.
    ''' </summary>
    Private m_NbreFichiers As Int64
    Private m_NbreVersionsFichiers As Int64
    Private m_TotalTaille As Int64
    Private m_checkSum As String
    Private m_IdVersion As Int64

#End Region

#Region "Properties"

    Public Property OSession() As DALSession
        Get
            Return m_osession
        End Get
        Set(ByVal value As DALSession)
            m_osession = value
        End Set
    End Property

    Public Property Convention() As String
        Get
            Return m_convention
        End Get
        Set(ByVal value As String)
            m_convention = value
        End Set
    End Property

    Public Property TitreFichier() As String
        Get
            Return m_titrefichier
        End Get
        Set(ByVal value As String)
            m_titrefichier = value
        End Set
    End Property

    Public Property NomFichier() As String
        Get
            Return m_nomfichier
        End Get
        Set(ByVal value As String)
            m_nomfichier = value
        End Set
    End Property

    Public Property Etat() As String
        Get
            Return m_etat
        End Get
        Set(ByVal value As String)
            m_etat = value
        End Set
    End Property

    Public Property CodeClass() As String
        Get
            Return m_codeclass
        End Get
        Set(ByVal value As String)
            m_codeclass = value
        End Set
    End Property

    Public Property CodeRegle() As String
        Get
            Return m_coderegle
        End Get
        Set(ByVal value As String)
            m_coderegle = value
        End Set
    End Property

    Public Property NumeroSequence() As String
        Get
            Return m_numerosequence
        End Get
        Set(ByVal value As String)
            m_numerosequence = value
        End Set
    End Property

    Public Property Exemplaire() As String
        Get
            Return m_exemplaire
        End Get
        Set(ByVal value As String)
            m_exemplaire = value
        End Set
    End Property

    Public Property TypeExemplaire() As String
        Get
            Return m_typeexemplaire
        End Get
        Set(ByVal value As String)
            m_typeexemplaire = value
        End Set
    End Property

    Public Property CodeUnitAdmin() As String
        Get
            Return m_codeunitadmin
        End Get
        Set(ByVal value As String)
            m_codeunitadmin = value
        End Set
    End Property

    Public Property DateCreation() As Date?
        Get
            Return m_datecreation
        End Get
        Set(ByVal value As Date?)
            m_datecreation = value
        End Set
    End Property

    Public Property DateModification() As Date?
        Get
            Return m_datemodification
        End Get
        Set(ByVal value As Date?)
            m_datemodification = value
        End Set
    End Property

    Public Property DateTransfert() As Date?
        Get
            Return m_datetransfert
        End Get
        Set(ByVal value As Date?)
            m_datetransfert = value
        End Set
    End Property
    

    ''' <summary>
    ''' Plain pass-through property; no code here derives it from CodeClass or the other
    ''' classification fields.
    ''' </summary>
    Public Property CalendrierCodeClassComplet() As String
        Get
            Return m_CalendrierCodeClassComplet
        End Get
        Set(ByVal value As String)
            m_CalendrierCodeClassComplet = value
        End Set
    End Property

    Public Property UACode As String
        Get
            Return m_UACode
        End Get
        Set(value As String)
            m_UACode = value
        End Set
    End Property

    Public Property UADescription As String
        Get
            Return m_UADescription
        End Get
        Set(value As String)
            m_UADescription = value
        End Set
    End Property

    Public Property NbreFichiers As Long
        Get
            Return m_NbreFichiers
        End Get
        Set(value As Long)
            m_NbreFichiers = value
        End Set
    End Property

    Public Property NbreVersionsFichiers As Long
        Get
            Return m_NbreVersionsFichiers
        End Get
        Set(value As Long)
            m_NbreVersionsFichiers = value
        End Set
    End Property

    Public Property TotalTaille As Long
        Get
            Return m_TotalTaille
        End Get
        Set(value As Long)
            m_TotalTaille = value
        End Set
    End Property

    Public Property Checksum As String
        Get
            Return m_checkSum
        End Get
        Set(value As String)
            m_checkSum = value
        End Set
    End Property

    Public Property IdVersion As Long
        Get
            Return m_IdVersion
        End Get
        Set(value As Long)
            m_IdVersion = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves every field at its default: strings and dates Nothing, counts 0, and no session.
    ''' </summary>
    Public Sub New()
        'Nothing to define here
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' All filters are forwarded unchanged. The range bounds de, a, seqDe and seqA arrive as
    ''' strings, so any parsing or validation is left to the DAL. The etat array and the unitAdmList
    ''' list are passed by reference, not copied.
    ''' </summary>
    Public Shared Function GetFichierListeRapport(oSession As DALSession, idConvention As Long, typeRapport As String, de As String, a As String, seqDe As String, seqA As String, etat() As String, exemplaire As String, unitAdmList As List(Of Long)) As List(Of FichierReportEntity)
        Return GetDAL(oSession).GetFichierListeRapport(oSession, idConvention, typeRapport, de, a, seqDe, seqA, etat, exemplaire, unitAdmList)
    End Function

    ''' <summary>
    ''' The one place where the factory key and the cast are written for this class. A wrong key or
    ''' an object that does not implement the interface shows up here as an InvalidCastException,
    ''' while a Nothing from the factory passes through as Nothing and fails at the caller's method
    ''' call.
    ''' </summary>
    Private Shared Function GetDAL(session As DALSession) As IFichierReportEntityDAL
        Return CType(GEDEntite.DALFactory.GetDAL(session, "FichierReportEntity"), IFichierReportEntityDAL)
    End Function

    ''' <summary>
    ''' Forwards the Parametres object and the unit list as given; loadNoUnitAdm is only passed
    ''' through, and its effect is decided inside the DAL.
    ''' </summary>
    Public Shared Function GetStatsSpaceUnits(oSession As DALSession, idConvention As Long, params As Parametres, lstAdminUnits As SortableBindingList(Of UniteAdministrative), loadNoUnitAdm As Boolean) As List(Of FichierReportEntity)
        Return GetDAL(oSession).GetStatsSpaceUnits(oSession, idConvention, params, lstAdminUnits, loadNoUnitAdm)
    End Function

    ''' <summary>
    ''' Takes only the session and the convention id, so no other filter can narrow this query from
    ''' here.
    ''' </summary>
    Public Shared Function GetDoublonFichier(oSession As DALSession, idConvention As Long) As List(Of FichierReportEntity)
        Return GetDAL(oSession).GetDoublonFichier(oSession, idConvention)
    End Function

#End Region

End Class
