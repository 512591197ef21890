' Persistable user preference, identified by ID and owned by UserID, holding a string Value under
' an integer Group and Key pair. Save hands the entity to the DAL resolved for the session under
' the "UserPreference" key, and the ID decides whether that call inserts or updates.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL


Public Class UserPreference
    Inherits GEDEntite

#Region " Champs "

    Private _ID As Long
    Private _UserID As Long
    Private _Group As Integer
    Private _Key As Integer
    Private _Value As String

#End Region

#Region " Propriétés "

    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal Value As Long)
            _ID = Value
        End Set
    End Property

    Public Property UserID() As Long
        Get
            Return _UserID
        End Get
        Set(ByVal Value As Long)
            _UserID = Value
        End Set
    End Property

    Public Property Group() As Integer
        Get
            Return _Group
        End Get
        Set(ByVal Value As Integer)
            _Group = Value
        End Set
    End Property

    Public Property Key() As Integer
        Get
            Return _Key
        End Get
        Set(ByVal Value As Integer)
            _Key = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property


#End Region

#Region " Methodes Publiques "

    Public Overrides Sub Delete(ByVal objSession As DALSession)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' An ID of 0 marks a preference not yet stored, so it is added; any other ID, negatives
        ' included, goes to update.
        If (Me.ID = 0) Then
            GetDAL(objSession).AddUserPreference(Me)
        Else
            GetDAL(objSession).UpdateUserPreference(Me)
        End If
    End Sub

#End Region

#Region " Methodes Privees "

    ''' <summary>
    ''' Resolved anew on each call from the given session; DirectCast throws InvalidCastException if
    ''' the factory's object does not implement IUserPreferenceDAL.
    ''' </summary>
    Private Shared Function GetDAL(ByVal session As DALSession) As IUserPreferenceDAL
        Return DirectCast(DALFactory.GetDAL(session, "UserPreference"), IUserPreferenceDAL)
    End Function

#End Region

End Class

End Namespace
