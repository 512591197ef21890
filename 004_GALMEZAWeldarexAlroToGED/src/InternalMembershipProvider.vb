Imports System.Web.Security
Imports System.Configuration.Provider
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Membership provider that keeps users through a session-based data layer and stores passwords
''' either as plain text or through SHAEncoder, depending on the format chosen in Initialize. Each
''' public operation opens its own DALSession, reads the user record, changes it and writes it back.
''' Failures are logged and mostly rethrown as ProviderException. Lockout state is tracked
''' separately for password failures and for password-answer failures.
''' </summary>
Public Class InternalMembershipProvider
    Inherits MembershipProvider

    ''' <summary>
    ''' Shared by every method to log an exception before it is wrapped or rethrown.
    ''' </summary>
    Private ReadOnly m_logger As Logger = LoggingManager.GetLogger()

    Private m_applicationName As String = String.Empty
    Private m_enablePasswordReset As Boolean
    Private m_enablePasswordRetrieval As Boolean
    Private m_passwordFormat As MembershipPasswordFormat
    Private m_minRequiredNonAlphanumericCharacters As Int32
    Private m_maxInvalidPasswordAttempt As Int32
    Private m_minRequiredPasswordLength As Integer
    Private m_passwordAttemptWindow As Int32
    ''' <summary>
    ''' Empty only until Initialize runs. Initialize always replaces it with a non-empty pattern, so
    ''' from then on the regex branches in AdminChangePassword, ChangePassword and CreateUser are
    ''' the ones taken.
    ''' </summary>
    Private m_passwordStrengthRegularExpression As String = String.Empty
    Private m_requiresQuestionAndAnswer As Boolean
    Private m_requiresUniqueEmail As Boolean
    ''' <summary>
    ''' The field starts at 8, but Initialize always overwrites it, using 10 when the
    ''' "newPasswordLength" key is absent. ResetPassword uses it as the generated password length.
    ''' </summary>
    Private m_newPasswordLength As Integer = 8

#Region "Initialization"

    ''' <summary>
    ''' Setup options for this provider.
    ''' </summary>
    ''' <param name="name">Provider Name.</param>
    ''' <param name="config">Configuration Parameter.</param>
    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        ' The provider name doubles as the application name that CreateUser stamps on new records.
        ' The ApplicationName setter can replace it later.
        m_applicationName = name
        ' Convert.ToBoolean and Convert.ToInt32 throw FormatException for values that are not
        ' "true"/"false" or whole numbers, so a bad config value aborts initialization here.
        m_enablePasswordReset = Convert.ToBoolean(GetInitParam("EnablePasswordReset", "false", config))
        m_enablePasswordRetrieval = Convert.ToBoolean(GetInitParam("EnablePasswordRetrieval", "false", config))
        ' The key read here is "maxInvalidPasswordAttempt", in the singular. A config entry
        ' spelled differently is ignored and the default of 3 applies.
        m_maxInvalidPasswordAttempt = Convert.ToInt32(GetInitParam("maxInvalidPasswordAttempt", "3", config))
        m_minRequiredNonAlphanumericCharacters = Convert.ToInt32(GetInitParam("minRequiredNonAlphanumericCharacters", "2", config))
        m_minRequiredPasswordLength = Convert.ToInt32(GetInitParam("minRequiredPasswordLength", "8", config))
        m_passwordAttemptWindow = Convert.ToInt32(GetInitParam("passwordAttemptWindow", "5", config))
        ' The pattern is built from the configured minimum length and is not read from config. It
        ' needs at least one lowercase letter, one uppercase letter, one digit and one of the
        ' listed symbols, and only those characters are allowed. With minRequiredPasswordLength =
        ' 8 the quantifier becomes {8,35}, so "Abcdef1!" (8 characters) matches and "abcdef1!"
        ' fails for lack of an uppercase letter. The length must be set before this line.
        m_passwordStrengthRegularExpression = "^(?=.*[a-z])(?=.*[A-Z])(?=.*\d)(?=.*[@$!%*?&#\-+/])[A-Za-z\d@$!%*?&#\-+/]{" & m_minRequiredPasswordLength.ToString() & ",35}$"
        m_requiresQuestionAndAnswer = Convert.ToBoolean(GetInitParam("requiresQuestionAndAnswer", "true", config))
        m_requiresUniqueEmail = Convert.ToBoolean(GetInitParam("requiresUniqueEmail", "false", config))
        m_newPasswordLength = Convert.ToInt32(GetInitParam("newPasswordLength", "10", config))
        Dim passportFormat As String = GetInitParam("passwordFormat", "Hashed", config)
        ' Only "Hashed" and "Clear" are accepted; any other value, including "Encrypted", throws
        ' ProviderException. Because the throw happens before MyBase.Initialize, the base class is
        ' never initialized in that case.
        Select Case passportFormat
            Case "Hashed"
                m_passwordFormat = MembershipPasswordFormat.Hashed
                Exit Select
            Case "Clear"
                m_passwordFormat = MembershipPasswordFormat.Clear
                Exit Select
            Case Else
                Throw New ProviderException("Password format not supported.")
        End Select
        ' This runs last, after every setting has been parsed. ProviderBase.Initialize sets Name,
        ' which the ToMembershipUser(Name) calls throughout the class depend on.
        MyBase.Initialize(name, config)
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")> _
    Private Function GetInitParam(ByVal name As String, ByVal defaultValue As String, ByVal config As System.Collections.Specialized.NameValueCollection) As String
        Dim val As String = config(name)
        If val Is Nothing Then
            Return defaultValue
        End If
        Return val
    End Function

#End Region

#Region "Properties"

    Public Overrides Property ApplicationName() As String
        Get
            Return m_applicationName
        End Get
        Set(ByVal value As String)
            m_applicationName = value
        End Set
    End Property

    Public Overrides ReadOnly Property MaxInvalidPasswordAttempts() As Integer
        Get
            Return m_maxInvalidPasswordAttempt
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters() As Integer
        Get
            Return m_minRequiredNonAlphanumericCharacters
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredPasswordLength() As Integer
        Get
            Return m_minRequiredPasswordLength
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordAttemptWindow() As Integer
        Get
            Return m_passwordAttemptWindow
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordFormat() As MembershipPasswordFormat
        Get
            Return m_passwordFormat
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordStrengthRegularExpression() As String
        Get
            Return m_passwordStrengthRegularExpression
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresQuestionAndAnswer() As Boolean
        Get
            Return m_requiresQuestionAndAnswer
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresUniqueEmail() As Boolean
        Get
            Return m_requiresUniqueEmail
        End Get
    End Property
#End Region

#Region "Feature Flags"
    Public Overrides ReadOnly Property EnablePasswordReset() As Boolean
        Get
            Return m_enablePasswordReset
        End Get
    End Property

    Public Overrides ReadOnly Property EnablePasswordRetrieval() As Boolean
        Get
            Return m_enablePasswordRetrieval
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Sets a new password without checking the old one. It differs from ChangePassword in two
    ''' ways: a password that fails the strength regex returns False instead of throwing, and no
    ''' failure counters are touched.
    ''' </summary>
    Public Function AdminChangePassword(username As String, newPassword As String) As Boolean
        Dim dsWriter As DALSession = Nothing
        Dim userToEdit As MembershipUserData

        ' Runs only before Initialize has set the pattern. In that case the ValidatingPassword
        ' event decides, and a handler that cancels either supplies its own exception or gets a
        ' generic ProviderException.
        If Me.PasswordStrengthRegularExpression = String.Empty Then
            Dim eventArgs As New ValidatePasswordEventArgs(username, newPassword, False)
            OnValidatingPassword(eventArgs)

            If eventArgs.Cancel Then
                If Not eventArgs.FailureInformation Is Nothing Then
                    Throw eventArgs.FailureInformation
                Else
                    Throw New ProviderException("Change password canceled due to password validation failure.")
                End If
            End If
        Else
            Dim passwordStrengthReg As New Regex(Me.PasswordStrengthRegularExpression)
            If Not passwordStrengthReg.IsMatch(newPassword) Then
                Return False
            End If
        End If

        Try
            dsWriter = OpenSession()
            ' The read and the update share one transaction. Any exception rolls it back and is
            ' rethrown as ProviderException with the original exception as its inner exception.
            dsWriter.BeginTransaction()
            Dim dalUser As IMembershipProviderDAL = GetDAL(dsWriter)
            userToEdit = dalUser.GetUser(username)
            userToEdit.Password = EncodePassword(newPassword)
            ' Resetting DatePassword marks when the password last changed.
            userToEdit.DatePassword = DateTime.Now
            dalUser.UpdateUser(userToEdit)
            dsWriter.CommitTransaction()
            Return True
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If dsWriter IsNot Nothing Then dsWriter.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If dsWriter IsNot Nothing Then
                dsWriter.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored signature JSON verbatim, without parsing or validating it, inside its
    ''' own transaction. Errors are rolled back and wrapped in ProviderException.
    ''' </summary>
    Public Sub ChangeSignature(username As String, signatureJSON As String)
        Dim dsWriter As DALSession = Nothing
        Dim userToEdit As MembershipUserData

        Try
            dsWriter = OpenSession()
            dsWriter.BeginTransaction()
            Dim dalUser As IMembershipProviderDAL = GetDAL(dsWriter)
            userToEdit = dalUser.GetUser(username)
            userToEdit.SignatureJson = signatureJSON
            dalUser.UpdateUser(userToEdit)
            dsWriter.CommitTransaction()
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If dsWriter IsNot Nothing Then dsWriter.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If dsWriter IsNot Nothing Then
                dsWriter.Dispose()
            End If
        End Try
    End Sub

    Public Overrides Function ChangePassword(username As String, oldPassword As String, newPassword As String) As Boolean

        ' ValidateUser has side effects of its own. A wrong old password increments the password
        ' failure count and may lock the account, and a correct one updates the last login date.
        ' Both are committed in a separate session before the new password is even checked.
        If Not ValidateUser(username, oldPassword) Then
            Return False
        End If

        If Me.PasswordStrengthRegularExpression = String.Empty Then
            Dim eventArgs As New ValidatePasswordEventArgs(username, newPassword, False)
            OnValidatingPassword(eventArgs)

            If eventArgs.Cancel Then
                If Not eventArgs.FailureInformation Is Nothing Then
                    Throw eventArgs.FailureInformation
                Else
                    Throw New ProviderException("Change password canceled due to New password validation failure.")
                End If
            End If
        Else
            ' A new password that fails the pattern throws here, whereas AdminChangePassword
            ' returns False in the same case.
            Dim passwordStrengthReg As New Regex(Me.PasswordStrengthRegularExpression)
            If Not passwordStrengthReg.IsMatch(newPassword) Then
                Throw New ProviderException("Change password canceled due to New password validation failure.")
            End If
        End If

        Dim ds As DALSession = Nothing
        Dim userToModify As MembershipUserData

        Try
            ' Opens a fresh session, because the one used by ValidateUser is already disposed.
            ds = OpenSession()
            ds.BeginTransaction()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            userToModify = user.GetUser(username)
            userToModify.Password = EncodePassword(newPassword)
            userToModify.DatePassword = DateTime.Now
            user.UpdateUser(userToModify)
            ds.CommitTransaction()
            Return True
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both the question and the answer can be changed only after ValidateUser accepts the current
    ''' password, with the same side effects as in ChangePassword.
    ''' </summary>
    Public Overrides Function ChangePasswordQuestionAndAnswer(username As String, password As String, newPasswordQuestion As String, newPasswordAnswer As String) As Boolean

        If Not ValidateUser(username, password) Then
            Return False
        End If

        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ds.BeginTransaction()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            Dim userToModify As MembershipUserData = user.GetUser(username)
            userToModify.PasswordQuestion = newPasswordQuestion
            ' The answer is encoded exactly like a password, so that CompareEncodedString in
            ' GetPassword and ResetPassword can check it the same way.
            userToModify.PasswordReponse = EncodePassword(newPasswordAnswer)
            user.UpdateUser(userToModify)
            ds.CommitTransaction()
            Return True
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function


    Public Overrides Function CreateUser(username As String, password As String, email As String, passwordQuestion As String, passwordAnswer As String, isApproved As Boolean, providerUserKey As Object,
            ByRef status As MembershipCreateStatus) As MembershipUser

        ' Checks are ordered: password strength, then email uniqueness, then username uniqueness.
        ' Each failure sets its own status and returns Nothing without touching storage.
        If Me.PasswordStrengthRegularExpression = String.Empty Then
            Dim eventArgs As New ValidatePasswordEventArgs(username, password, True)
            OnValidatingPassword(eventArgs)

            If eventArgs.Cancel Then
                status = MembershipCreateStatus.InvalidPassword
                Return Nothing
            End If
        Else
            Dim passwordStrengthReg As New Regex(Me.PasswordStrengthRegularExpression)
            If Not passwordStrengthReg.IsMatch(password) Then
                status = MembershipCreateStatus.InvalidPassword
                Return Nothing
            End If
        End If

        ' VB string inequality treats Nothing as equal to "", so a lookup that returns Nothing
        ' also counts as "no existing user with this email".
        If RequiresUniqueEmail AndAlso GetUserNameByEmail(email) <> "" Then
            status = MembershipCreateStatus.DuplicateEmail
            Return Nothing
        End If

        ' Passing False means this existence check does not update the activity date of an
        ' existing user.
        Dim user As MembershipUser = GetUser(username, False)
        If user IsNot Nothing Then
            status = MembershipCreateStatus.DuplicateUserName
            Return Nothing
        End If

        ' A single timestamp is used for both DatePassword and DateDerniereActivite, so the two
        ' start out identical.
        Dim now As DateTime = Date.Now

        Dim myNewUser As New MembershipUserData()

        ' A new account begins with zero password and answer failures, not locked and not online.
        ' Only the approval flag comes from the caller.
        myNewUser.NombreEchecPassword = 0
        myNewUser.NombreEchecQuestion = 0
        myNewUser.Application = ApplicationName
        myNewUser.Commentaire = ""
        myNewUser.DatePassword = now
        myNewUser.Email = email
        myNewUser.EstApprouve = isApproved
        myNewUser.EstBarre = False
        myNewUser.EstEnLigne = False
        myNewUser.Password = EncodePassword(password)
        myNewUser.PasswordQuestion = passwordQuestion
        myNewUser.PasswordReponse = EncodePassword(passwordAnswer)
        myNewUser.Username = username
        myNewUser.DateDerniereActivite = now

        Dim dsWriter As DALSession = Nothing
        Dim u As MembershipUser = Nothing

        Try
            ' The insert runs without an explicit transaction, unlike most of the updates in this
            ' class.
            dsWriter = OpenSession()
            Dim dal As IMembershipProviderDAL = GetDAL(dsWriter)
            dal.CreateUser(myNewUser)
            u = myNewUser.ToMembershipUser(Name)
            'MRU, memorization of the last used url
            Try
                ' The preference is written through a separate GEDEntite session, not dsWriter.
                ' Its failure is only logged, so the user stays created and status remains
                ' Success. It keys on myNewUser.Id as read after dal.CreateUser.
                CreateOrUpdatePreferenceURL("~/Council/ManageCalendrierSeances.aspx", UserPreferenceKey.CouncilCalendarURL, myNewUser.Id)
            Catch prefEx As Exception
                m_logger.[Error](prefEx.Message, prefEx)
            End Try
            status = MembershipCreateStatus.Success
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            ' On any failure, u is still Nothing, because the only assignment to u is the last
            ' step that can throw. The caller therefore gets Nothing with ProviderError rather
            ' than an exception.
            status = MembershipCreateStatus.ProviderError
        Finally
            If dsWriter IsNot Nothing Then
                dsWriter.Dispose()
            End If
        End Try

        Return u
    End Function


    Public Overrides Function DeleteUser(username As String, deleteAllRelatedData As Boolean) As Boolean
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' The profile is read through the same session, before the transaction starts, to
            ' decide whether deletion is allowed.
            Dim provider As InternalProfileProvider = New InternalProfileProvider()
            Dim profile As ProfileData = provider.GetProfile(username, ds)

            If profile.IsAdministrator(0) Then
                'Check if there is only one profile admin, if it is than we do not let the deletion
                If (provider.CountUserAdmin(ds) = 1) Then
                    Throw New UserValidationException("Only one administator")
                End If

            End If

            ds.BeginTransaction()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            user.DeleteUser(username)
            ' The deletion event is logged with the same session and transaction, so the delete
            ' and its log entry commit or roll back together.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, profile.ID, GEDEntiteTypes.Usager, username, ds)

            ds.CommitTransaction()
            Return True
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            ' A bare Throw rethrows the original exception with its type intact. Callers therefore
            ' see UserValidationException itself, not a ProviderException.
            Throw
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function FindUsersByEmail(emailToMatch As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection

        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' totalRecords is passed ByRef straight through, so its value comes entirely from the
            ' DAL. Each record is converted with this provider's Name so that the MembershipUser
            ' objects refer back to it.
            Dim users As MembershipUserDataCollection = GetDAL(ds).FindUsersByEmail(emailToMatch, pageSize, pageIndex, totalRecords)

            Dim myUsers As New MembershipUserCollection()
            For i As Integer = 0 To users.Count - 1
                myUsers.Add(users(i).ToMembershipUser(Name))
            Next

            Return myUsers
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function FindUsersByName(usernameToMatch As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' Same conversion as FindUsersByEmail, with the match done on the username by the DAL.
            Dim users As MembershipUserDataCollection = GetDAL(ds).FindUsersByName(usernameToMatch, pageSize, pageIndex, totalRecords)

            Dim myUsers As New MembershipUserCollection()
            For i As Integer = 0 To users.Count - 1
                myUsers.Add(users(i).ToMembershipUser(Name))
            Next

            Return myUsers
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function GetAllUsers(pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection

        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' Here pageIndex comes before pageSize in the DAL call, whereas the two Find methods
            ' pass pageSize first.
            Dim users As MembershipUserDataCollection = GetDAL(ds).GetAllUsers(pageIndex, pageSize, totalRecords)

            Dim myUsers As New MembershipUserCollection()

            For i As Integer = 0 To users.Count - 1
                myUsers.Add(users(i).ToMembershipUser(Name))
            Next

            Return myUsers
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function GetNumberOfUsersOnline() As Integer
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' The online count is computed entirely by the DAL; no activity window is applied
            ' here.
            Return GetDAL(ds).GetNumberOfUserOnline()
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The guards run in order: retrieval must be enabled and the format must not be Hashed. After
    ''' Initialize, that leaves only Clear, where the stored value is the password itself.
    ''' </summary>
    Public Overrides Function GetPassword(username As String, answer As String) As String
        If Not EnablePasswordRetrieval Then
            Throw New ProviderException("Password Retrieval Not Enabled.")
        End If

        If PasswordFormat = MembershipPasswordFormat.Hashed Then
            Throw New ProviderException("Cannot retrieve Hashed passwords.")
        End If

        Dim ds As DALSession = Nothing
        Dim user As MembershipUserData

        Try
            ds = OpenSession()
            ' The session is disposed before the answer check. UpdatePasswordAnswerFailureCount
            ' opens its own session if the answer is wrong.
            user = GetDAL(ds).GetUser(username)
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try

        ' The answer is checked only when RequiresQuestionAndAnswer is set. A wrong answer is
        ' counted toward the answer lockout before the exception is thrown.
        If RequiresQuestionAndAnswer AndAlso Not CompareEncodedString(answer, user.PasswordReponse) Then
            UpdatePasswordAnswerFailureCount(username)
            Throw New MembershipPasswordException("Incorrect password answer.")
        End If

        If PasswordFormat = MembershipPasswordFormat.Encrypted Then
            Throw New NotImplementedException("MembershipPasswordFormat.Encrypted")
        End If

        Return user.Password
    End Function


    Public Overrides Function GetUser(providerUserKey As Object, userIsOnline As Boolean) As MembershipUser

        Dim ds As DALSession = Nothing
        Dim myUser As MembershipUserData = Nothing

        Try
            ds = OpenSession()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            myUser = user.GetUser(providerUserKey)
            ' Returns Nothing for an unknown key without opening a transaction.
            If myUser Is Nothing Then
                Return Nothing
            End If
            ' The MembershipUser is built before the activity date is changed, so the returned
            ' object carries the previous last-activity time.
            Dim u As MembershipUser = myUser.ToMembershipUser(Me.Name)
            If userIsOnline Then
                myUser.DateDerniereActivite = Date.Now
                ' The transaction covers only the activity update.
                ds.BeginTransaction()
                user.UpdateUser(myUser)
                ds.CommitTransaction()
            End If
            Return u
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Behaves like the key-based overload, except that the activity update is written without
    ''' BeginTransaction.
    ''' </summary>
    Public Overrides Function GetUser(username As String, userIsOnline As Boolean) As MembershipUser

        Dim ds As DALSession = Nothing
        Dim u As MembershipUser = Nothing
        Dim myUser As MembershipUserData = Nothing

        Try
            ds = OpenSession()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            myUser = user.GetUser(username)
            If myUser IsNot Nothing Then
                ' As in the other overload, the result is captured before DateDerniereActivite is
                ' set.
                u = myUser.ToMembershipUser(Me.Name)

                If userIsOnline Then
                    myUser.DateDerniereActivite = Date.Now
                    user.UpdateUser(myUser)
                End If
            End If
            Return u
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function


    Public Overrides Function GetUserNameByEmail(email As String) As String
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ' The DAL's result is returned unchanged. CreateUser relies on it being Nothing or ""
            ' when no user has the email.
            Return GetDAL(ds).GetUserNameByEmail(email)
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function ResetPassword(username As String, answer As String) As String
        If Not EnablePasswordReset Then
            Throw New NotSupportedException("Password Reset is not enabled.")
        End If

        ' A missing answer is counted as an answer failure before the user is even looked up, so
        ' repeated null answers can lock the account.
        If answer Is Nothing AndAlso RequiresQuestionAndAnswer Then
            UpdatePasswordAnswerFailureCount(username)
            Throw New ProviderException("Password answer required for password Reset.")
        End If

        ' The password is generated before the lookup, using m_newPasswordLength characters with
        ' at least MinRequiredNonAlphanumericCharacters non-alphanumeric ones.
        ' Membership.GeneratePassword throws ArgumentException if the length is outside 1 to 128
        ' or is smaller than the non-alphanumeric minimum.
        Dim newPassword As String = Membership.GeneratePassword(m_newPasswordLength, MinRequiredNonAlphanumericCharacters)

        Dim ds As DALSession = Nothing

        Try

            ds = OpenSession()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            Dim myUser As MembershipUserData = user.GetUser(username)
            If myUser Is Nothing Then
                Throw New MembershipPasswordException("The supplied user name is not found.")
            Else
                ' A locked account cannot be reset; it has to go through UnlockUser first.
                If myUser.EstBarre Then
                    Throw New MembershipPasswordException("The supplied user is locked out.")
                End If
            End If

            ' The same answer check as in GetPassword, with the failure counted before throwing.
            If RequiresQuestionAndAnswer AndAlso Not CompareEncodedString(answer, myUser.PasswordReponse) Then
                UpdatePasswordAnswerFailureCount(username)
                Throw New MembershipPasswordException("Incorrect password answer.")
            End If

            myUser.Password = EncodePassword(newPassword)
            myUser.DatePassword = DateTime.Now
            ' The update is written without BeginTransaction, and the plain generated password is
            ' returned, since only its encoded form is stored.
            user.UpdateUser(myUser)

            Return newPassword
        Catch e As DALException
            m_logger.[Error](e.Message, e)
            Throw New ProviderException(e.Message, e)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Function UnlockUser(userName As String) As Boolean
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            Dim myUser As MembershipUserData = user.GetUser(userName)
            ' Clears the lock flag and restarts password-failure tracking. With
            ' NombreEchecPassword at 0, the next failure starts a new window regardless of
            ' DateDebutEchecPassword.
            myUser.EstBarre = False
            myUser.DateBarre = DateTime.MinValue
            myUser.NombreEchecPassword = 0
            myUser.DateDebutEchecPassword = DateTime.MinValue
            user.UpdateUser(myUser)
            Return True
        Catch e As DALException
            m_logger.[Error](e.Message, e)
            Throw New ProviderException(e.Message, e)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Overrides Sub UpdateUser(user As MembershipUser)
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ds.BeginTransaction()
            Dim dalUser As IMembershipProviderDAL = GetDAL(ds)
            ' The record is found by ProviderUserKey, and only Email, Comment and IsApproved are
            ' copied from the supplied MembershipUser. Every other stored field keeps its current
            ' value.
            Dim myUser As MembershipUserData = dalUser.GetUser(user.ProviderUserKey)
            myUser.Email = user.Email
            myUser.Commentaire = user.Comment
            myUser.EstApprouve = user.IsApproved
            dalUser.UpdateUser(myUser)
            ds.CommitTransaction()
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Sub

    Public Overrides Function ValidateUser(username As String, password As String) As Boolean
        Dim isValid As Boolean = False

        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            Dim user As IMembershipProviderDAL = GetDAL(ds)
            Dim myUser As MembershipUserData = user.GetUser(username)
            If myUser Is Nothing Then
                ' An unknown username is logged as a warning and rejected without any failure
                ' counting, since there is no record to update.
                LoggingManager.GetLogger().Warn(String.Format(My.Resources.InternalMembershipProvider.ResourceManager.GetString("UserInvalidInAlroTo"), username))
                Return False
            End If

            ' A locked account is rejected before the password is compared, so further attempts
            ' neither count as failures nor extend the lock.
            If myUser.EstBarre Then
                Return False
            End If

            If CompareEncodedString(password, myUser.Password) Then
                ' A correct password on an unapproved account returns False. It records neither a
                ' login nor a failure.
                If myUser.EstApprouve Then
                    isValid = True
                    myUser.DateDernierLogin = DateTime.Now
                    user.UpdateUser(myUser)
                End If
            Else
                ' A wrong password is counted in UpdatePasswordFailureCount's own session and
                ' transaction, which may lock the account.
                UpdatePasswordFailureCount(username)
            End If

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
        Return isValid
    End Function

    ''' <summary>
    ''' Despite its name, returns True only when the user exists and is locked. It returns False for
    ''' unknown users and for unlocked ones.
    ''' </summary>
    Public Function ValidUserLock(username As String) As Boolean

        Dim ds As DALSession = Nothing
        Dim isValid As Boolean = False
        Try
            ds = OpenSession()
            Dim myUser As MembershipUserData = GetDAL(ds).GetUser(username)
            If myUser Is Nothing Then
                isValid = False
            Else
                If myUser.EstBarre Then
                    isValid = True
                End If
            End If

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try

        Return isValid
    End Function


    ''' <summary>
    ''' Clear returns the input as is and Hashed delegates to SHAEncoder.Encode. Every stored
    ''' password and answer passes through here.
    ''' </summary>
    Private Function EncodePassword(password As String) As String
        Dim encodedPassword As String = password

        Select Case PasswordFormat
            Case MembershipPasswordFormat.Clear
                Exit Select
            Case MembershipPasswordFormat.Hashed
                encodedPassword = SHAEncoder.Encode(password)
                Exit Select
            Case MembershipPasswordFormat.Encrypted
                Throw New NotImplementedException("MembershipPasswordFormat.Encrypted not supported")
        End Select
        Return encodedPassword
    End Function

    ''' <summary>
    ''' Upserts one application-group preference for the user. It updates the value when a row
    ''' exists for the user, group and key; otherwise it builds a new row with ID 0. The session it
    ''' opens is disposed even if Save throws.
    ''' </summary>
    Private Sub CreateOrUpdatePreferenceURL(url As String, preference As UserPreferenceKey, userId As Long)
        Dim ds As DALSession = GEDEntite.DALFactory.OpenSession()
        Try
            Dim userPreferenceDAL As IUserPreferenceDAL = CType(GEDEntite.DALFactory.GetDAL(ds, "UserPreference"), IUserPreferenceDAL)
            Dim userPreference As GED.DAL.UserPreference = userPreferenceDAL.GetByUserGroupAndKey(userId, UserPreferenceGroup.Application, CInt(preference))

            If userPreference IsNot Nothing Then
                userPreference.Value = url
            Else
                userPreference = New GED.DAL.UserPreference
                userPreference.ID = 0
                userPreference.UserID = userId
                userPreference.Group = UserPreferenceGroup.Application
                userPreference.Key = CInt(preference)
                userPreference.Value = url
            End If

            userPreference.Save(ds)
        Finally
            ds.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Each call opens a new session, so separate provider calls never share a session or a
    ''' transaction.
    ''' </summary>
    Private Function OpenSession() As DALSession
        Return DALFactory.GetInstance().OpenSession()
    End Function

    Private Function GetDAL(ds As DALSession) As IMembershipProviderDAL
        Return DirectCast(DALFactory.GetInstance().GetDAL(ds, "MembershipProvider"), IMembershipProviderDAL)
    End Function

    ''' <summary>
    ''' Compares a plain input against a stored value using the configured format. In Hashed mode
    ''' the input is re-encoded and compared ordinally, so this works only because EncodePassword
    ''' gives the same output for the same input each time. It returns False for a format value
    ''' outside the three handled cases.
    ''' </summary>
    Private Function CompareEncodedString(plain As String, encoded As String) As Boolean
        Select Case PasswordFormat
            Case MembershipPasswordFormat.Clear
                Return String.CompareOrdinal(plain, encoded) = 0
            Case MembershipPasswordFormat.Hashed
                Return String.CompareOrdinal(EncodePassword(plain), encoded) = 0
            Case MembershipPasswordFormat.Encrypted
                Throw New NotImplementedException("MembershipPasswordFormat.Encrypted not supported")
        End Select
        Return False
    End Function

    Private Sub UpdatePasswordAnswerFailureCount(username As String)
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ds.BeginTransaction()
            Dim user As IMembershipProviderDAL = GetDAL(ds)

            Dim myUser As MembershipUserData = user.GetUser(username)
            If myUser Is Nothing Then
                Throw New ProviderException("Unable to update password answer failure count")
            End If

            ' The window runs PasswordAttemptWindow minutes from the first failure of the current
            ' run, not from the latest failure.
            Dim lastUpdateTime As DateTime = myUser.DateDebutEchecQuestion.AddMinutes(PasswordAttemptWindow)

            ' Worked example with a 5-minute window and a maximum of 3: failures at 10:00, 10:02
            ' and 10:03 give counts 1, 2 and 3. A fourth failure at 10:04 locks the account and
            ' leaves the count at 3. A failure at 10:06 instead restarts the count at 1 with a
            ' start time of 10:06.
            If myUser.NombreEchecQuestion = 0 OrElse DateTime.Compare(DateTime.Now, lastUpdateTime) > 0 Then
                myUser.NombreEchecQuestion = 1
                myUser.DateDebutEchecQuestion = DateTime.Now
            Else
                ' The account locks on the attempt that would exceed the maximum.
                If myUser.NombreEchecQuestion + 1 > MaxInvalidPasswordAttempts Then
                    myUser.EstBarre = True
                    myUser.DateBarre = DateTime.Now
                Else
                    myUser.NombreEchecQuestion += 1
                End If
            End If

            user.UpdateUser(myUser)
            ds.CommitTransaction()
        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Mirrors UpdatePasswordAnswerFailureCount but tracks password failures, which are what
    ''' ValidateUser and UnlockUser read and reset.
    ''' </summary>
    Private Sub UpdatePasswordFailureCount(username As String)
        Dim ds As DALSession = Nothing
        Try
            ds = OpenSession()
            ds.BeginTransaction()
            Dim userDAL As IMembershipProviderDAL = GetDAL(ds)

            Dim user As MembershipUserData = userDAL.GetUser(username)
            If user Is Nothing Then
                Throw New ProviderException("Unable to update password failure count")
            End If

            Dim lastUpdateTime As DateTime = user.DateDebutEchecPassword.AddMinutes(PasswordAttemptWindow)

            ' The count restarts at 1 when there is no current run or the window has expired. For
            ' example, with the start at 10:00 and a 5-minute window, a failure at 10:06 resets
            ' the count.
            If user.NombreEchecPassword = 0 OrElse DateTime.Compare(DateTime.Now, lastUpdateTime) > 0 Then
                user.NombreEchecPassword = 1
                user.DateDebutEchecPassword = DateTime.Now
            Else
                If user.NombreEchecPassword + 1 > MaxInvalidPasswordAttempts Then
                    user.EstBarre = True
                    user.DateBarre = DateTime.Now
                    ' Unlike the answer counter, the password counter is still incremented when
                    ' the account locks. With a maximum of 3, the locking attempt leaves the count
                    ' at 4.
                    user.NombreEchecPassword += 1
                Else
                    user.NombreEchecPassword += 1
                End If
            End If

            userDAL.UpdateUser(user)
            ds.CommitTransaction()
            ' The warning is written only after the commit succeeds, and it includes the updated
            ' failure count.
            LoggingManager.GetLogger().Warn(String.Format(My.Resources.InternalMembershipProvider.ResourceManager.GetString("PasswordInvalid") & "(" & user.NombreEchecPassword.ToString & ")", username))

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            If ds IsNot Nothing Then ds.RollbackTransaction()
            Throw New ProviderException(ex.Message, ex)
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Sub

End Class
