' Stores a token string for a user id through the "UserToken" DAL. Save updates when Id is
' positive and inserts otherwise. The shared SaveUserToken keeps a single token per user: it
' deletes the existing token by user id, then forces an insert. Deleting through the instance is
' not supported; deletion goes through the shared method, keyed by user id.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class UserToken
    Inherits Commun.GEDEntite

    Private m_id As Long
    Public Property Id() As Long
        Get
            Return Me.m_id
        End Get
        Set(ByVal Value As Long)
            Me.m_id = Value
        End Set
    End Property

    Private m_idUsager As Long
    Public Property IdUsager() As Long
        Get
            Return Me.m_idUsager
        End Get
        Set(ByVal Value As Long)
            Me.m_idUsager = Value
        End Set
    End Property

    Private m_token As String
    Public Property Token() As String
        Get
            Return Me.m_token
        End Get
        Set(ByVal Value As String)
            Me.m_token = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.Id = 0
        Me.IdUsager = 0
        Me.Token = String.Empty
    End Sub

    ''' <summary>
    ''' The parameterless base constructor still runs implicitly before these assignments.
    ''' </summary>
    Public Sub New(ByVal ID As Long, ByVal IdUsager As Long, ByVal pToken As String)
        Me.Id = ID
        Me.IdUsager = IdUsager
        Me.Token = pToken
    End Sub

    ''' <summary>
    ''' An Id of zero or less takes the insert path, which is how SaveUserToken forces a new row.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As AlroTo.Commun.DAL.DALSession)
        If Me.Id > 0 Then
            DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "UserToken"), IUserTokenDAL).UpdateUserToken(Me)
        Else
            DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "UserToken"), IUserTokenDAL).SaveUserToken(Me)
        End If
    End Sub

    ''' <summary>
    ''' Always throws NotSupportedException; tokens are removed by user id through DeleteUserToken.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As AlroTo.Commun.DAL.DALSession)
        Throw New NotSupportedException
    End Sub

    Public Shared Function GetUserToken(ByVal IdUsager As Long, ByVal objSession As Commun.DAL.DALSession) As UserToken
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "UserToken"), IUserTokenDAL).GetUserToken(IdUsager)
    End Function

    Public Shared Sub DeleteUserToken(ByVal IdUsager As Long, ByVal objSession As Commun.DAL.DALSession)
        DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "UserToken"), IUserTokenDAL).DeleteUserToken(IdUsager)
    End Sub

    ''' <summary>
    ''' The caller's object is modified. Example: a token with Id 42 is given the new IdUsager and
    ''' reset to Id 0, so Save inserts rather than updates. Deleting first is what leaves only one
    ''' token per user.
    ''' </summary>
    Public Shared Sub SaveUserToken(ByVal objSession As Commun.DAL.DALSession, ByVal IdUsager As Long, ByVal userToken As UserToken)
        UserToken.DeleteUserToken(IdUsager, objSession)
        userToken.IdUsager = IdUsager
        userToken.Id = 0
        userToken.Save(objSession)
    End Sub

End Class
