''' <summary>
''' Class used to save time login for a user
''' </summary>
Public Class UserLogTimeMFA

    Private mID As Long
    Public Property ID() As Long
        Get
            Return mID
        End Get
        Set(ByVal Value As Long)
            If Value <> mID Then
                mID = Value
            End If
        End Set
    End Property

    Private mUserID As Long
    Public Property UserID() As Long
        Get
            Return mUserID
        End Get
        Set(ByVal Value As Long)
            If Value <> mUserID Then
                mUserID = Value
            End If
        End Set
    End Property

    Private mLogInTime As DateTime
    Public Property LogInTime() As DateTime
        Get
            Return mLogInTime
        End Get
        Set(ByVal Value As DateTime)
            If Value <> mLogInTime Then
                mLogInTime = Value
            End If
        End Set
    End Property

    Private mGUID As String
    Public Property UserGUID() As String
        Get
            Return mGUID
        End Get
        Set(ByVal Value As String)
            mGUID = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' This and the other instance methods use none of the object's properties. Each one opens its
    ''' own session from the DALFactory singleton and disposes it through Using, so callers need no
    ''' session. Each one also resolves the DAL under the key "userlogtimemfa".
    ''' </summary>
    Public Function GetUserLogTimeListMFA() As GED.UserLogTimeMFAList
        ' This empty list is replaced by whatever the DAL returns.
        Dim objItems As New GED.UserLogTimeMFAList
        Dim objFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance()
        Using objSession As Commun.DAL.DALSession = objFactory.OpenSession()
            objItems = DirectCast(objFactory.GetDAL(objSession, "userlogtimemfa"), DAL.IUserLogTimeMFADAL).GetUserLogTimeMFAList()
        End Using
        Return objItems
    End Function

    ''' <summary>
    ''' The record is looked up by the pair of user id and GUID. The result starts as Nothing and
    ''' becomes whatever the DAL returns.
    ''' </summary>
    Public Function GetUserLogTimeMFA(ByVal userID As Long, ByVal userGUID As String) As GED.UserLogTimeMFA
        Dim objItems As GED.UserLogTimeMFA = Nothing
        Dim objFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance()
        Using objSession As Commun.DAL.DALSession = objFactory.OpenSession()
            objItems = DirectCast(objFactory.GetDAL(objSession, "userlogtimemfa"), DAL.IUserLogTimeMFADAL).GetUserLogTimeMFA(userID, userGUID)
        End Using

        Return objItems
    End Function

    ''' <summary>
    ''' Stores a login time for the user id and GUID pair using the given date, not the LogInTime
    ''' property.
    ''' </summary>
    Public Sub SaveUserLogTimeMFA(ByVal userID As Long, ByVal userGUID As String, ByVal dateLogIn As DateTime)
        Dim objFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance()
        Using objSession As Commun.DAL.DALSession = objFactory.OpenSession()
            DirectCast(objFactory.GetDAL(objSession, "userlogtimemfa"), DAL.IUserLogTimeMFADAL).SaveUserLogTimeMFA(userID, userGUID, dateLogIn)
        End Using
    End Sub

    ''' <summary>
    ''' Removal is keyed by the same user id and GUID pair used by the lookup and save methods.
    ''' </summary>
    Public Sub DeleteUserLogTimeMFA(ByVal userID As Long, ByVal userGUID As String)
        Dim objFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance()
        Using objSession As Commun.DAL.DALSession = objFactory.OpenSession()
            DirectCast(objFactory.GetDAL(objSession, "userlogtimemfa"), DAL.IUserLogTimeMFADAL).DeleteUserLogTimeMFA(userID, userGUID)
        End Using
    End Sub
End Class
