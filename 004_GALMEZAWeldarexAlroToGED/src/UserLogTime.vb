' Carries one user's login record (id, user id, login time, user type, session id and GUID) and
' reads such records through IUserLogTimeDAL. Each instance method opens its own DALSession from
' DALFactory.GetInstance() and disposes it through Using or Finally. None of the instance methods
' read the instance's fields, so any instance can serve as the caller. The shared
' GetNbrUsersByType instead works on a session the caller supplies and leaves it open.
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Public Class UserLogTime

  #Region " Variables "

  Private mID As Long
  Private mUserID As String
  Private mLogInTime As DateTime
  Private mUserType As String
  Private mSessionID As String
  Private mGUID As String
  #End Region

  #Region " Propriétés "

    Public Property ID() As Long
        Get
            Return mID
        End Get
        Set(ByVal value As Long)
            If Not (value = mID) Then
                mID = value
            End If
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return mUserID
        End Get
        Set(ByVal value As String)
            ' Compared before trimming, so setting " ab " while the field holds "ab" still assigns
            ' and stores "ab". VB string equality treats Nothing like "", so Nothing is ignored
            ' when the field is Nothing or empty. Replacing a non-empty value requires a
            ' non-Nothing value, since Trim is called on it.
            If Not (value = mUserID) Then
                mUserID = value.Trim
            End If
        End Set
    End Property

    Public Property LogInTime() As DateTime
        Get
            Return mLogInTime
        End Get
        Set(ByVal value As DateTime)
            If Not (value = mLogInTime) Then
                mLogInTime = value
            End If
        End Set
    End Property

    Public Property UserType() As String
        Get
            Return mUserType
        End Get
        Set(ByVal value As String)
            mUserType = value
        End Set
    End Property

    Public Property SessionID() As String
        Get
            Return mSessionID
        End Get
        Set(ByVal value As String)
            mSessionID = value
        End Set
    End Property

    Public Property UserGUID() As String
        Get
            Return mGUID
        End Get
        Set(ByVal value As String)
            mGUID = value
        End Set
    End Property

  #End Region

  #Region " Methodes "

    ''' <summary>
    ''' Opens a session, lets the DAL build the list, and disposes the session on leaving Using; the
    ''' empty list created first is replaced by the DAL's result.
    ''' </summary>
    Public Function GetUserLogTimeList() As UserLogTimeList

        Dim objUserLogTimeList As UserLogTimeList = New UserLogTimeList()

        Dim objSession As DALSession
        Dim objFactory As DALFactory = DALFactory.GetInstance()
        Dim objUserLogTimeDAL As IUserLogTimeDAL

        objSession = objFactory.OpenSession()

    Using objSession
      objUserLogTimeDAL = CType(objFactory.GetDAL(objSession, "userlogtime"), IUserLogTimeDAL)

      objUserLogTimeList = objUserLogTimeDAL.GetUserLogTimeList()

    End Using

    Return objUserLogTimeList

  End Function

  ''' <summary>
  ''' Returns Nothing unless the DAL yields a record for the user id and GUID pair;
  ''' ValidateUserLogtime treats that Nothing as "no record".
  ''' </summary>
  Public Function GetUserLogTime(ByVal userID As String, ByVal userGUID As String) As UserLogTime

    Dim objUserLogTime As UserLogTime = Nothing

    Dim objSession As DALSession
    Dim objFactory As DALFactory = DALFactory.GetInstance()
    Dim objUserLogTimeDAL As IUserLogTimeDAL

    objSession = objFactory.OpenSession()

    Using objSession
      objUserLogTimeDAL = CType(objFactory.GetDAL(objSession, "userlogtime"), IUserLogTimeDAL)

      objUserLogTime = objUserLogTimeDAL.GetUserLogTime(userID, userGUID)

    End Using

    Return objUserLogTime

  End Function

  ''' <summary>
  ''' Starts from String.Empty but returns whatever the DAL gives back for the GUID.
  ''' </summary>
  Public Function GetUserLogged(ByVal userGUID As String) As String

    Dim strUserID As String = String.Empty

    Dim objSession As DALSession
    Dim objFactory As DALFactory = DALFactory.GetInstance()
    Dim objUserLogTimeDAL As IUserLogTimeDAL

    objSession = objFactory.OpenSession()

    Using objSession
      objUserLogTimeDAL = CType(objFactory.GetDAL(objSession, "userlogtime"), IUserLogTimeDAL)

      strUserID = objUserLogTimeDAL.GetUserLogged(userGUID)

    End Using

    Return strUserID

  End Function

  ''' <summary>
  ''' True only when GetUserLogTime finds a record for id and userGUID, and that call opens its own
  ''' session. Any exception raised inside the Try leaves the result False. The Finally disposes the
  ''' session opened here, even on failure.
  ''' </summary>
  Public Function ValidateUserLogtime(ByVal id As String, ByVal userGUID As String) As Boolean

        Dim isValid As Boolean = False
        Dim objFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = Nothing
        Try
            objSession = DALFactory.GetInstance().OpenSession()
            Dim objUserLogTimeDAL As IUserLogTimeDAL = CType(objFactory.GetDAL(objSession, "userlogtime"), IUserLogTimeDAL)
            Dim objUserLogTime As UserLogTime = GetUserLogTime(id, userGUID)

            If Not objUserLogTime Is Nothing Then
                isValid = True
            End If

        Catch ex As Exception
        Finally
            If Not objSession Is Nothing Then
                objSession.Dispose()
            End If
        End Try
    Return isValid

    End Function
  #End Region

  #Region " Shared Methods "

  ''' <summary>
  ''' Translates the enum into the label the DAL counts by: Administrator becomes "Administrateur",
  ''' and ViewingOnly and RestrictedViewing both become "Consultation seulement", so those two are
  ''' counted together. The session belongs to the caller and is not disposed here.
  ''' </summary>
  Public Shared Function GetNbrUsersByType(ByVal typeOfUser As GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType, ByRef objSession As DALSession) As Integer

    ' Label used for every enum value not matched below, since Case Else leaves it unchanged.
    Dim strTypeOfUser As String = "Usager standard"
    Select Case typeOfUser
      Case GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Administrator
        strTypeOfUser = "Administrateur"
      Case GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.ViewingOnly, GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.RestrictedViewing
        strTypeOfUser = "Consultation seulement"
      Case Else
    End Select

    Dim objDAL As IUserLogTimeDAL = CType(DALFactory.GetInstance.GetDAL(objSession, "userlogtime"), IUserLogTimeDAL)

    Return objDAL.GetNbrUsersByType(strTypeOfUser)

  End Function

  #End Region

End Class
