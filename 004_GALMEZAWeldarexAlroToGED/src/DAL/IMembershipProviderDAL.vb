Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    ' Weldarex access methods.
    Public Interface IMembershipProviderDAL
        'Create a new entry In the aspnet_Users table. Validate uniqueness of username based on the combination of username And applicationId in the database. 
        Sub CreateUser(ByVal user As MembershipUserData)

        'Delete a Single user (based on username) From the aspnet_Users table. The user will Not be deleted If they are currently logged In. The deleteAllRelatedData parameter Is always false And ignored.
        Sub DeleteUser(ByVal username As String)

        'Returns all users in the aspnet_Users table For an application
        Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection

        'Return the number of users currently online, for an application, based on the LastActivityDate being greater than the current DateTime minus the UserIsOnlineTimeWindow. 
        Function GetNumberOfUserOnline() As Integer

        'Overload of Gets user from the aspnet_Users table matching the userId supplied.
        Function GetUser(ByVal username As String) As MembershipUserData

        'Gets User object from the database matching the providerKey supplied.
        Function GetUser(ByVal providerKey As Object) As MembershipUserData

        'Gets the username matching the email address supplied. 
        'This method is not part of the Provider base class
        Function GetUserNameByEmail(ByVal email As String) As String

        'Updates the information for a user in the aspnet_Users table. The userId specified must match an existing entry in the aspnet_Users table. The LastActivityDate will also be set to the current date-time.
        Sub UpdateUser(ByVal user As MembershipUserData)

        'Locates and returns all users in the aspnet_Users table matching the pattern or text supplied against their username. Wildcard characters %. One or more characters, matching items whose property values contain a item beginning with the characters specified 
        Function FindUsersByName(ByVal username As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection
        'Locates And returns all users In the aspnet_Users table matching the pattern Or text supplied against their email address.
        Function FindUsersByEmail(ByVal email As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection

    End Interface
End Namespace
