' Holds the data of one virtual-folder label row (convention, folder title, class code, sequence
' number and full calendar class code) along with a DAL session. A shared loader builds lists of
' these rows by passing its filter arguments to a data-access object. That object comes from the
' shared factory under the key "DossierVirtuelReportEntity" and is cast to
' IDossierVirtuelReportEntityDAL. The properties are plain get/set wrappers with no validation.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class DossierVirtuelReportEntity

    Inherits GEDObjet

#Region "Attributs :"

    ''' <summary>
    ''' Per-instance session; the shared loader does not read it and uses its own session argument
    ''' instead.
    ''' </summary>
    Private m_osession As DALSession
    Private m_convention As String
    Private m_titreDossier As String
    Private m_codeclass As String
    Private m_numerosequence As String
    Private m_CalendrierCodeClassComplet As String
#End Region

#Region "Proprietes :"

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

    Public Property TitreDossier() As String
        Get
            Return m_titreDossier
        End Get
        Set(ByVal value As String)
            m_titreDossier = value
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


    Public Property NumeroSequence() As String
        Get
            Return m_numerosequence
        End Get
        Set(ByVal value As String)
            m_numerosequence = value
        End Set
    End Property


    Public Property CalendrierCodeClassComplet() As String
        Get
            Return m_CalendrierCodeClassComplet
        End Get
        Set(ByVal value As String)
            m_CalendrierCodeClassComplet = value
        End Set
    End Property


#End Region

#Region "Function"

    ''' <summary>
    ''' Charge l'étiquette
    ''' </summary>
    Public Overloads Shared Function GetDossierVirtuelLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal Choix As String, ByVal deCode As String, ByVal aCode As String, ByVal seqDe As String, ByVal seqA As String, ByVal selectionMult As List(Of String), ByVal LabelPosition As Integer) As List(Of DossierVirtuelReportEntity)
        ' All nine arguments pass through unchanged, so range, choice and multi-selection
        ' filtering are left entirely to the DAL. The same session both selects the DAL and is
        ' handed to it.
        Return GetDAL(oSession).GetDossierVirtuelLabel(oSession, idConvention, Choix, deCode, aCode, seqDe, seqA, selectionMult, LabelPosition)
    End Function

#End Region

#Region "private"

    ''' <summary>
    ''' Récupération DALS.
    ''' </summary>
    ''' <param name="session">session DAL.</param>
    ''' <returns>IDossierVirtuelReportEntityDAL.</returns>
    Private Overloads Shared Function GetDAL(ByVal session As Commun.DAL.DALSession) As DAL.IDossierVirtuelReportEntityDAL
        ' DirectCast raises InvalidCastException if the factory returns an object not implementing
        ' the interface. A Nothing result passes the cast and only fails when the caller invokes
        ' it.
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(session, "DossierVirtuelReportEntity"), DAL.IDossierVirtuelReportEntityDAL)
    End Function

#End Region

End Class
