' Links a user name to an external identifier and persists the pair through the DAL returned for
' the factory key "ExternalUserID". A lookup goes by the external identifier. Save inserts when Id
' is 0 and updates otherwise. Delete removes the record by Id.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class ExternalUserID
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite


    Private m_id As Long
    Private m_userName As String
    Private m_externalUserID As String

    Public Property Id As Long
        Get
            Return m_id
        End Get
        Set(value As Long)
            m_id = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return m_userName
        End Get
        Set(value As String)
            m_userName = value
        End Set
    End Property

    ''' <summary>
    ''' vl is backed by m_externalUserID and is filled from the externalUserId argument of the
    ''' second constructor.
    ''' </summary>
    Public Property vl As String
        Get
            Return m_externalUserID
        End Get
        Set(value As String)
            m_externalUserID = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves Id at 0, so saving this object inserts a new record.
    ''' </summary>
    Public Sub New(ByVal userName As String, ByVal externalUserId As String)
        Me.UserName = userName
        Me.vl = externalUserId
    End Sub

    Public Shared Function GetExternalUserID(ByVal externalUserID As String, ByVal objSession As DALSession) As ExternalUserID
        Return GetIDAL(objSession).GetExternalUserID(externalUserID)
    End Function

    Public Shared Function GetIDAL(ByVal objSession As DALSession) As IExternalUserIDDAL
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "ExternalUserID"), IExternalUserIDDAL)
    End Function

    ''' <summary>
    ''' Only Id is passed, so an object that was never saved or loaded sends 0.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        GetIDAL(objSession).DeleteExternalUserID(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' Nothing equals 0 for a Long. Id 0 calls SaveExternalUserID, and Id 7 calls
        ' UpdateExternalUserID.
        If Me.Id = Nothing OrElse Me.Id = Nothing Then
            GetIDAL(objSession).SaveExternalUserID(Me)
        Else
            GetIDAL(objSession).UpdateExternalUserID(Me)
        End If
    End Sub
End Class
