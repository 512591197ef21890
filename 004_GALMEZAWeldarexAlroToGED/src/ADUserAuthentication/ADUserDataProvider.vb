' Reads users and their group memberships from Active Directory, and checks logins against both
' the application's membership store and the directory. ValidateUserAlroTo first looks the user up
' in the membership data, then passes approved users to AuthenticateUser, which builds the bind
' name from the stored profile and the shared login-string settings. Searches take a filter
' template from shared properties, fill it with attribute names and an escaped value, and load a
' fixed attribute set. Each SearchResult is mapped through GetInfosUser, which drops disabled
' accounts unless the caller asks for them. Attribute names and templates are Shared, so a change
' made through any instance applies to all instances; the bind and each search close the
' base-class connection in their Finally blocks.
Imports System
Imports System.DirectoryServices
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports System.Web

Namespace ADUserAuthentication
Public Class ADUserDataProvider
    Inherits ADDataProvider

    ''' <summary>
    ''' Created on first read of GroupDataProvider and kept for the life of this instance.
    ''' </summary>
    Private _groupdataprovider As ADGroupDataProvider

    'AD properties defined
    Private Shared _getAllfilter As String = "(objectClass=*)"
    Private Shared _getByUserNamefilter As String = "(objectClass=*)"
    Private Shared _userNameProperty As String = "SAMaccountname"
    Private Shared _firstNameProperty As String = "givenname"
    Private Shared _lastNameProperty As String = "sn"
    Public Shared _emailProperty As String = "mail"
    Private Shared _memberofproperty As String = "memberof"
    Private Shared _useraccountcontrolproperty As String = "userAccountControl"
    Private Shared _whenCreatedProperty As String = "whenCreated"
    Private Shared _whenChangedProperty As String = "whenChanged"
    Private Shared _userDomainName As String = String.Empty

    ''' <summary>
    ''' Wrapped around the login by AuthenticateUser; a non-empty suffix takes the place of the
    ''' profile's LDAP branch.
    ''' </summary>
    Private Shared _preLoginString As String = String.Empty
    Private Shared _postLoginString As String = String.Empty

    ''' <summary>
    ''' GetUserByCN swaps the temporary string for the replacement in the searched name, and
    ''' GetGroupsByUser passes all three strings to GetCN for each group DN.
    ''' </summary>
    Private Shared _adChaineARemplacerPourCN As String = String.Empty
    Private Shared _adChaineTemporaireDeRemplacementPourCN As String = String.Empty
    Private Shared _adChaineDeReplacementPourCN As String = String.Empty

    'userAccountControl flags
    Private UserAccountControlValues As Long() =
        {1, 2, 8, 16, 32,
        64, 128, 256, 512, 2048,
        4096, 8192, 65536, 131072, 262144,
        524288, 1048576, 2097152, 4194304, 8388608,
        16777216}

#Region "properties"

    Public Shared Property GetAllFilter() As String
        Get
            Return _getAllfilter
        End Get
        Set(ByVal value As String)
            _getAllfilter = value
        End Set
    End Property

    Public Shared Property GetByUserNameFilter() As String
        Get
            Return _getByUserNamefilter
        End Get
        Set(ByVal value As String)
            _getByUserNamefilter = value
        End Set
    End Property

    Public Shared Property UserNameProperty() As String
        Get
            Return _userNameProperty
        End Get
        Set(ByVal value As String)
            _userNameProperty = value
        End Set
    End Property

    Public Shared Property FirstNameProperty() As String
        Get
            Return _firstNameProperty
        End Get
        Set(ByVal value As String)
            _firstNameProperty = value
        End Set
    End Property

    Public Shared Property LastNameProperty() As String
        Get
            Return _lastNameProperty
        End Get
        Set(ByVal value As String)
            _lastNameProperty = value
        End Set
    End Property

    Public Shared Property EmailProperty() As String
        Get
            Return _emailProperty
        End Get
        Set(ByVal value As String)
            _emailProperty = value
        End Set
    End Property

    Public Shared Property MemberOfProperty() As String
        Get
            Return _memberofproperty
        End Get
        Set(ByVal value As String)
            _memberofproperty = value
        End Set
    End Property

    Public Shared Property UserAccountControlProperty() As String
        Get
            Return _useraccountcontrolproperty
        End Get
        Set(ByVal value As String)
            _useraccountcontrolproperty = value
        End Set
    End Property

    Public Shared Property WhenCreatedProperty() As String
        Get
            Return _whenCreatedProperty
        End Get
        Set(ByVal value As String)
            ' Unlike the other setters, this one ignores null or empty, so the date attribute
            ' names asked for by GetPropertiesToLoad cannot become empty through it.
            If Not String.IsNullOrEmpty(value) Then
                _whenCreatedProperty = value
            End If
        End Set
    End Property

    Public Shared Property WhenChangedProperty() As String
        Get
            Return _whenChangedProperty
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                _whenChangedProperty = value
            End If
        End Set
    End Property

    Public ReadOnly Property GroupDataProvider() As ADGroupDataProvider
        Get
            If _groupdataprovider Is Nothing Then
                _groupdataprovider = New ADGroupDataProvider
            End If
            ' The provider is made once, but it receives this instance's current
            ' ValidDirectoryEntry on every read, so it always searches with the entry this
            ' provider holds at that moment.
            _groupdataprovider.ValidDirectoryEntry = Me.ValidDirectoryEntry

            Return _groupdataprovider
        End Get
    End Property

    Public Shared Property UserDomainName() As String
        Get
            Return _userDomainName
        End Get
        Set(ByVal value As String)
            _userDomainName = value
        End Set
    End Property

    Public Shared Property PreLoginString() As String
        Get
            Return _preLoginString
        End Get
        Set(ByVal value As String)
            _preLoginString = value
        End Set
    End Property

    Public Shared Property PostLoginString() As String
        Get
            Return _postLoginString
        End Get
        Set(ByVal value As String)
            _postLoginString = value
        End Set
    End Property

    Public Shared Property ADChaineARemplacerPourCN() As String
        Get
            Return _adChaineARemplacerPourCN
        End Get
        Set(ByVal value As String)
            _adChaineARemplacerPourCN = value
        End Set
    End Property

    Public Shared Property ADChaineTemporaireDeRemplacementPourCN() As String
        Get
            Return _adChaineTemporaireDeRemplacementPourCN
        End Get
        Set(ByVal value As String)
            _adChaineTemporaireDeRemplacementPourCN = value
        End Set
    End Property

    Public Shared Property ADChaineDeReplacementPourCN() As String
        Get
            Return _adChaineDeReplacementPourCN
        End Get
        Set(ByVal value As String)
            _adChaineDeReplacementPourCN = value
        End Set
    End Property

#End Region

#Region "Public Function"

    ''' <summary>
    ''' An unknown user logs a warning and returns False. An unapproved user returns False without
    ''' logging. Any exception is logged and swallowed, so callers get a result rather than an
    ''' error.
    ''' </summary>
    Public Function ValidateUserAlroTo(ByVal username As String, ByVal password As String, ByRef typeOfUser As UserType) As Boolean

        Dim validUser As Boolean = False

        Dim session As Commun.DAL.DALSession = Nothing

        Try
            session = Commun.DAL.DALFactory.GetInstance.OpenSession
            Dim membershipProvider As DAL.IMembershipProviderDAL = Commun.DAL.DALFactory.GetInstance.GetDAL(session, "MembershipProvider")
            Dim currentUser As Commun.MembershipUserData = membershipProvider.GetUser(username)

            If currentUser Is Nothing Then
                Commun.LoggingManager.GetLogger.Warn(String.Format(My.Resources.ADUserDataProvider.UserInvalidInAlroTo, username))
                Return False
            End If

            If currentUser.EstApprouve Then
                If AuthenticateUser(username, password, typeOfUser) Then
                    ' validUser is set before the last-login date is saved, so a failure in
                    ' UpdateUser is logged by the Catch but the method still returns True.
                    validUser = True
                    currentUser.DateDernierLogin = Date.Now()
                    membershipProvider.UpdateUser(currentUser)
                Else
                    Commun.LoggingManager.GetLogger.Warn(String.Format(My.Resources.ADUserDataProvider.ConnectionFailedInAD, username))
                End If
            End If

        Catch ex As Exception
            Commun.LoggingManager.GetLogger.Warn(ex.ToString())
        Finally
            ' Still Nothing when OpenSession itself threw.
            If session IsNot Nothing Then
                session.Dispose()
            End If
        End Try

        Return validUser
    End Function

    ''' <summary>
    ''' Returns True and sets typeOfUser only after the bind succeeds; on every other path
    ''' typeOfUser is left as the caller passed it.
    ''' </summary>
    Public Function AuthenticateUser(ByVal m_username As String, ByVal m_password As String, ByRef typeOfUser As UserType) As Boolean

        Dim isValidUser As Boolean = False

        ' Opened outside the Try, so a failing OpenSession leaves nothing to dispose; the session
        ' is closed before any directory call is made.
        Dim session As Commun.DAL.DALSession = Commun.GEDEntite.DALFactory.OpenSession

        Dim profil As ProfileData = Nothing
        Try
            Dim profilProvider As DAL.IProfileProviderDAL = Commun.GEDEntite.DALFactory.GetDAL(session, "ProfileProvider")

            profil = profilProvider.GetProfile(m_username, True)
        Finally
            session.Dispose()
        End Try

        Try
            ' A Nothing profile would throw NullReferenceException here, which the last Catch
            ' rethrows. If the base-class check returns False, nothing is bound and the result
            ' stays False.
            If IsConnectionParametersValid(m_username, m_password, profil.DomainPathAD) Then

                ' The order matters: domain prefix, then PreLoginString, then either
                ' PostLoginString or the profile's branch. E.g. user jdoe with UserDomainName dom,
                ' both login strings empty and BrancheLDAP ou=x gives dom\jdoe,ou=x.
                If (Not String.IsNullOrEmpty(UserDomainName)) Then
                    m_username = UserDomainName & "\" & m_username
                End If

                If (Not String.IsNullOrEmpty(PreLoginString)) Then
                    m_username = PreLoginString & m_username
                End If

                If (Not String.IsNullOrEmpty(PostLoginString)) Then
                    m_username = m_username & PostLoginString
                ElseIf (Not String.IsNullOrEmpty(profil.BrancheLDAP)) Then
                    m_username = m_username & "," & profil.BrancheLDAP
                End If

                ' isValidUser is set only after GetValidDirectoryEntry returns; a failed bind that
                ' surfaces as a directory COM exception is caught below and leaves the result
                ' False.
                ValidDirectoryEntry = GetValidDirectoryEntry(m_username, m_password, GetAuthenticationTypes(), profil.DomainPathAD)
                isValidUser = True
                typeOfUser = profil.TypeOfUser
            End If
        Catch ex As DirectoryServicesCOMException
            'Do Nothing
        Catch ex As Runtime.InteropServices.COMException
            'Do Nothing
        Catch ex As Exception
            ' Any other exception reaches the caller, after the Finally has closed the connection.
            Throw
        Finally
            CloseConnectionDirectoryEntry()
        End Try

        Return isValidUser
    End Function


    ''' <summary>
    ''' Splices newFilter into the GetAllFilter template around its {0}= and {1}= markers. Type 0
    ''' puts the value after {0}= and a * after {1}=, and type 1 does the reverse. Any other type,
    ''' or an empty newFilter, returns the template unchanged.
    ''' </summary>
    Private Function UpdateFilterParameter(ByVal filterType As Integer, ByVal newFilter As String) As String

        Dim filter As String = GetAllFilter

        If (Not String.IsNullOrEmpty(newFilter)) Then

            ' Escaped first, then braces are doubled, because the value becomes part of the
            ' template that GetAllUser hands to String.Format; a single brace would be read as a
            ' format item.
            newFilter = EscapeLdapFilterValue(newFilter).Replace("{", "{{").Replace("}", "}}")

            Dim beforeLength As Integer = 0
            Dim removeLength As Integer = 0

            Dim builder As Text.StringBuilder = New Text.StringBuilder

            builder.Append(GetAllFilter)

            Select Case filterType

                Case 0
                    'Code Name and Remove {2} and ending
                    'Name
                    beforeLength = InStr(filter, "{0}=") + 3
                    ' InStr is 1-based, so InStr+3 is the 0-based index just after {0}=, and the
                    ' removed span stops two characters before {1}=, keeping a )( separator.
                    ' Traced on (&({0}=*)({1}=*)) with smith: beforeLength 7, removeLength
                    ' 11-3-7=1, giving (&({0}=smith)({1}=*)).
                    removeLength = InStr(filter, "{1}=") - 3 - beforeLength

                    ' An empty value between the markers gives removeLength 0, and this part is
                    ' left as it is.
                    If removeLength > 0 Then
                        builder.Remove(beforeLength, removeLength)
                        builder.Insert(beforeLength, newFilter)
                        filter = builder.ToString()
                    End If

                    'Remove End 
                    beforeLength = InStr(filter, "{1}=") + 3
                    ' Everything after {1}= except the last two characters is replaced, so the
                    ' template must end with the value followed by exactly two closing characters.
                    ' On (&({0}=smith)({1}=*)): length 21, beforeLength 18, removeLength
                    ' 21-2-18=1.
                    removeLength = filter.Length() - 2 - beforeLength

                    ' The InStr test skips this splice when the template has no {1}=, in which
                    ' case beforeLength would have fallen back to 3.
                    If removeLength > 0 AndAlso InStr(filter, "{1}=") > 0 Then
                        builder.Remove(beforeLength, removeLength)
                        builder.Insert(beforeLength, "*")
                        filter = builder.ToString()
                    End If

                ' Mirror of case 0 with the same offset rules: the name value becomes * and
                ' newFilter goes after {1}=.
                Case 1

                    'Code as usual
                    'Remove Name
                    beforeLength = InStr(filter, "{0}=") + 3
                    removeLength = InStr(filter, "{1}=") - 3 - beforeLength

                    If removeLength > 0 Then
                        builder.Remove(beforeLength, removeLength)
                        builder.Insert(beforeLength, "*")
                        filter = builder.ToString()
                    End If

                    'and code End
                    beforeLength = InStr(filter, "{1}=") + 3
                    removeLength = filter.Length() - 2 - beforeLength

                    If removeLength > 0 AndAlso InStr(filter, "{1}=") > 0 Then
                        builder.Remove(beforeLength, removeLength)
                        builder.Insert(beforeLength, newFilter)
                        filter = builder.ToString()
                    End If
            End Select

        End If

        Return filter
    End Function

    ''' <summary>
    ''' Because {0} is the last-name attribute and {1} the first-name attribute, type 0 matches
    ''' newFilter against last name and type 1 against first name. Directory errors reach the
    ''' caller.
    ''' </summary>
    Public Function GetAllUser(ByVal filterType As Integer, ByVal newFilter As String, ByVal returnAccountDisable As Boolean) As ExternalUser.ExternalUserList

        Dim results As New ExternalUser.ExternalUserList

        Dim externalUser As ExternalUser

        Try

            Dim filter As String = UpdateFilterParameter(filterType, newFilter)

            ' Load All users.
            Dim usersFilter As String = String.Format(filter, ADUserDataProvider.LastNameProperty, ADUserDataProvider.FirstNameProperty)

            ' The searcher and the SearchResultCollection are both disposed by Using, which
            ' releases the search results they hold.
            Using myDirectorySearcher As DirectorySearcher = GetDirectorySearcher(usersFilter)

            GetPropertiesToLoad(myDirectorySearcher)

            Dim strDomainPathAD As String = String.Empty

            ' Captured once and stamped on every returned user as its DomainPathAD.
            If Not myDirectorySearcher.SearchRoot Is Nothing Then
                strDomainPathAD = myDirectorySearcher.SearchRoot.Path
            End If

            'Recherche et récupération des resultats
            Using resultCollection As SearchResultCollection = myDirectorySearcher.FindAll()

            'Parcours des resultats de recherche et mapping dans des objets ExternalUser
            For Each aSearchResult As SearchResult In resultCollection

                ' A disabled account that was not asked for comes back as Nothing and is skipped.
                externalUser = GetInfosUser(aSearchResult, returnAccountDisable, strDomainPathAD)

                If (externalUser IsNot Nothing) Then
                    results.Add(externalUser)
                End If

            Next
            End Using
            End Using

        Catch diex As DirectoryServicesCOMException
            Throw
        Catch ex As Exception
            Throw

        Finally
            CloseConnectionDirectoryEntry()

        End Try

        Return results
    End Function
#Region "GetUserByName"

    ''' <summary>
    ''' Matches on UserNameProperty. The escaped name goes in as a Format argument ({3}), not into
    ''' the template, so braces in it need no doubling. A DirectoryServicesCOMException yields
    ''' Nothing, the same result as no match; other exceptions propagate.
    ''' </summary>
    Public Function GetUserByUsername(ByVal _username As String, ByVal returnAccountDisable As Boolean) As ExternalUser

        Dim externalUser As ExternalUser = Nothing

        Try
            Dim accountFilter As String = String.Format(GetByUserNameFilter, LastNameProperty, FirstNameProperty, UserNameProperty, EscapeLdapFilterValue(_username))

            Using myDirectorySearcher As DirectorySearcher = GetDirectorySearcher(accountFilter)

            GetPropertiesToLoad(myDirectorySearcher)

            Dim strDomainPathAD As String = String.Empty

            If Not myDirectorySearcher.SearchRoot Is Nothing Then
                strDomainPathAD = myDirectorySearcher.SearchRoot.Path
            End If

            'Recherche et récupération des resultats
            Using resultCollection As SearchResultCollection = myDirectorySearcher.FindAll()

            ' Only the first hit is mapped, and a disabled account still yields Nothing unless
            ' returnAccountDisable is True.
            If resultCollection.Count > 0 Then
                externalUser = GetInfosUser(resultCollection.Item(0), returnAccountDisable, strDomainPathAD)
            End If
            End Using
            End Using

        Catch DiEx As DirectoryServicesCOMException
            externalUser = Nothing
        Catch ex As Exception
            Throw
        Finally
            CloseConnectionDirectoryEntry()

        End Try

        Return externalUser
    End Function
#End Region


#End Region

#Region "Function de recherche par CN TEMPORAIRE ..."

    ''' <summary>
    ''' The same lookup as GetUserByUsername, but it matches on the base-class CNProperty and traces
    ''' to logger. logger is called unconditionally, so it must not be Nothing.
    ''' </summary>
    Public Function GetUserByCN(ByVal _username As String, ByVal returnAccountDisable As Boolean, ByVal logger As Commun.Logger) As ExternalUser

        Dim externalUser As ExternalUser = Nothing

        Try

            ' The swap needs all three CN settings and a non-empty name, though only the temporary
            ' and replacement strings take part. E.g. with temporary string _x_ and a comma as
            ' replacement, a_x_b is searched as a,b.
            If Not String.IsNullOrEmpty(ADChaineARemplacerPourCN) AndAlso Not String.IsNullOrEmpty(ADChaineTemporaireDeRemplacementPourCN) AndAlso Not String.IsNullOrEmpty(ADChaineDeReplacementPourCN) AndAlso Not String.IsNullOrEmpty(_username) Then
                If _username.Contains(ADChaineTemporaireDeRemplacementPourCN) Then
                    _username = _username.Replace(ADChaineTemporaireDeRemplacementPourCN, ADChaineDeReplacementPourCN)
                End If
            End If


            'Recherche et récupération des resultats
            Dim accountFilter As String = String.Format(GetByUserNameFilter, LastNameProperty, FirstNameProperty, ADDataProvider.CNProperty, EscapeLdapFilterValue(_username))
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetUserByCN, Filtre de l'usager : " & accountFilter)
            Dim myDirectorySearcher As DirectorySearcher = GetDirectorySearcher(accountFilter)

            GetPropertiesToLoad(myDirectorySearcher, logger)

            Dim strDomainPathAD As String = String.Empty

            If Not myDirectorySearcher.SearchRoot Is Nothing Then
                strDomainPathAD = myDirectorySearcher.SearchRoot.Path
            End If

            logger.Debug("ADUserDataProvider.aspx.vb : Function GetUserByCN, avant myDirectorySearcher.FindAll")
            Using resultCollection As SearchResultCollection = myDirectorySearcher.FindAll()

            If resultCollection.Count > 0 Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetUserByCN, myDirectorySearcher.FindAll.count : " & resultCollection.Count.ToString())
                externalUser = GetInfosUser(resultCollection.Item(0), returnAccountDisable, strDomainPathAD, logger)
            End If
            End Using

        Catch DiEx As DirectoryServicesCOMException
            ' Logged, then turned into Nothing, the same result as no match.
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetUserByCN, l'erreur suivante est survenue dans System.DirectoryServices.DirectoryServicesCOMException : " & DiEx.Message)
            externalUser = Nothing
        Catch ex As Exception
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetUserByCN, l'erreur suivante est survenue dans GetUserByCN : " & ex.Message)
            Throw
        Finally
            CloseConnectionDirectoryEntry()

        End Try

        Return externalUser

    End Function

#End Region

#Region "Group"

    'Retourne la liste des groupes de l'annuaire AD

    Public Function GetGroupsByUser(ByVal m_username As String) As ExternalGroupList

        ' Nothing means no such user, no membership attribute, or a directory COM error. An empty
        ' list means memberships exist but none resolved to a group.
        Dim groups As ExternalGroupList = Nothing

        Try
            Dim accountFilter As String = String.Format(GetByUserNameFilter, LastNameProperty, FirstNameProperty, UserNameProperty, EscapeLdapFilterValue(m_username))

            Dim myDirectorySearcher As DirectorySearcher = GetDirectorySearcher(accountFilter)
            ' Only the membership attribute is loaded for this search.
            myDirectorySearcher.PropertiesToLoad.Add(ADUserDataProvider.MemberOfProperty)

            'Recherche et récupération des resultats
            Using resultCollection As SearchResultCollection = myDirectorySearcher.FindAll()

            If resultCollection.Count > 0 Then

                Dim resultPropertyCollection As ResultPropertyCollection = resultCollection(0).Properties

                If resultPropertyCollection.Contains(ADUserDataProvider.MemberOfProperty) Then

                    groups = New ExternalGroupList

                    ' Each value is a group DN. GetCN reduces it using the three CN settings, the
                    ' group provider resolves the name together with its parents, and unresolved
                    ' groups are skipped.
                    For i As Integer = 0 To resultPropertyCollection.Item(ADUserDataProvider.MemberOfProperty).Count - 1

                        Dim strCurrentGroupCN As String = CStr(resultPropertyCollection.Item(ADUserDataProvider.MemberOfProperty)(i))
                        Dim currentGroupCN As String = GetCN(strCurrentGroupCN, ADChaineARemplacerPourCN, ADChaineTemporaireDeRemplacementPourCN, ADChaineDeReplacementPourCN)


                        Dim grp As ExternalGroup = Me.GroupDataProvider.GetGroupByNameAndParents(currentGroupCN)

                        If grp IsNot Nothing Then
                            groups.Add(grp)
                        End If
                    Next

                End If
            End If
            End Using

        Catch DiEx As DirectoryServicesCOMException
            groups = Nothing
        Catch ex As Exception
            Throw
        Finally
            CloseConnectionDirectoryEntry()
        End Try

        Return groups

    End Function
#End Region

#Region "Private Function"

    ''' <summary>
    ''' Replaces backslash, *, both parentheses and NUL with a backslash and two hex digits, so the
    ''' value matches literally and cannot add wildcards or close the filter. E.g. a*(b becomes
    ''' a\2a\28b. Null or empty is returned as is.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Dim builder As New Text.StringBuilder
        For Each c As Char In value
            Select Case c
                Case "\"c
                    builder.Append("\5c")
                Case "*"c
                    builder.Append("\2a")
                Case "("c
                    builder.Append("\28")
                Case ")"c
                    builder.Append("\29")
                Case ChrW(0)
                    builder.Append("\00")
                Case Else
                    builder.Append(c)
            End Select
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' These seven attributes are the ones GetInfosUser reads back; an attribute left out here is
    ''' missing from each result, and its field stays empty.
    ''' </summary>
    Private Sub GetPropertiesToLoad(ByRef myDirectorySearcher As DirectorySearcher, Optional ByVal logger As Commun.Logger = Nothing)
        If (logger IsNot Nothing) Then
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, UserNameProperty : " & UserNameProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, LastNameProperty : " & LastNameProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, FirstNameProperty : " & FirstNameProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, EmailProperty : " & EmailProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, UserAccountControlProperty : " & UserAccountControlProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, WhenCreatedProperty : " & WhenCreatedProperty)
            logger.Debug("ADUserDataProvider.aspx.vb : Function GetPropertiesToLoad, WhenChangedProperty : " & WhenChangedProperty)
        End If

        myDirectorySearcher.PropertiesToLoad.Add(UserNameProperty)
        myDirectorySearcher.PropertiesToLoad.Add(LastNameProperty)
        myDirectorySearcher.PropertiesToLoad.Add(FirstNameProperty)
        myDirectorySearcher.PropertiesToLoad.Add(EmailProperty)
        myDirectorySearcher.PropertiesToLoad.Add(UserAccountControlProperty)
        myDirectorySearcher.PropertiesToLoad.Add(WhenCreatedProperty)
        myDirectorySearcher.PropertiesToLoad.Add(WhenChangedProperty)

    End Sub


    ''' <summary>
    ''' Takes the first value of each attribute, or an empty string when the attribute is missing.
    ''' Values pass through CStr, so non-string attribute values are stored in their string form.
    ''' </summary>
    Private Function GetInfosUser(ByRef aUser As SearchResult, ByVal returnAccountDisable As Boolean, ByVal domainPathAD As String, Optional ByVal logger As Commun.Logger = Nothing) As ExternalUser
        Dim resultPropertyCollection As ResultPropertyCollection = aUser.Properties

        'lire propriétés avec maping
        Dim userName As String = String.Empty
        If resultPropertyCollection.Contains(UserNameProperty) Then
            userName = CStr(resultPropertyCollection(UserNameProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, userName : " & userName)
            End If
        End If

        Dim lastName As String = String.Empty
        If resultPropertyCollection.Contains(LastNameProperty) Then
            lastName = CStr(resultPropertyCollection(LastNameProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, LastNameProperty : " & lastName)
            End If
        End If

        Dim firstName As String = String.Empty
        If resultPropertyCollection.Contains(FirstNameProperty) Then
            firstName = CStr(resultPropertyCollection(FirstNameProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, prenom : " & firstName)
            End If
        End If

        Dim userEmail As String = String.Empty
        If resultPropertyCollection.Contains(EmailProperty) Then
            userEmail = CStr(resultPropertyCollection(EmailProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, email : " & userEmail)
            End If
        End If

        Dim whenCreated As String = String.Empty
        If resultPropertyCollection.Contains(WhenCreatedProperty) Then
            whenCreated = CStr(resultPropertyCollection(WhenCreatedProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, whenCreated : " & whenCreated)
            End If
        End If

        Dim whenChanged As String = String.Empty
        If resultPropertyCollection.Contains(WhenChangedProperty) Then
            whenChanged = CStr(resultPropertyCollection(WhenChangedProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, whenChanged : " & whenChanged)
            End If
        End If


        Dim accountDisable As Boolean = False
        If resultPropertyCollection.Contains(UserAccountControlProperty) Then

            Dim userAccountControl As String = CStr(resultPropertyCollection(UserAccountControlProperty)(0))
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, useraccountcontrol : " & userAccountControl)
            End If

            ' CLng throws on a non-numeric value, and that exception leaves this method.
            accountDisable = CheckIfAccountDisable(userAccountControl)
        End If

        If accountDisable AndAlso Not returnAccountDisable Then
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, l'account est inactif")
            End If
            Return Nothing
        Else

            Dim externalUser As New ExternalUser
            externalUser.AddPropertyValue("UserName", userName)
            externalUser.AddPropertyValue("LastName", lastName)
            externalUser.AddPropertyValue("FirstName", firstName)
            externalUser.AddPropertyValue("Email", userEmail)
            externalUser.AddPropertyValue("WhenCreated", whenCreated)
            externalUser.AddPropertyValue("WhenChanged", whenChanged)
            externalUser.IsAccountDisable = accountDisable
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, accountDisable : " & accountDisable.ToString())
            End If
            externalUser.DomainPathAD = domainPathAD
            If (logger IsNot Nothing) Then
                logger.Debug("ADUserDataProvider.aspx.vb : Function GetInfosUser, DomainPathAD : " & domainPathAD.ToString())
            End If
            Return externalUser

        End If

    End Function

    ''' <summary>
    ''' Treats the account as disabled when Substract leaves more than 1. E.g. 514 leaves 2 and
    ''' counts as disabled; 512 leaves 0 and 513 leaves 1, so both count as enabled.
    ''' </summary>
    Private Function CheckIfAccountDisable(ByVal useraccountcontrol As String) As Boolean

        Dim val As Long = CLng(useraccountcontrol)

        If (Substract(val) > 1) Then
            Return True

        Else
            Return False
        End If

    End Function

    Private Function Substract(ByVal useraccountcontrol As Long) As Long

        ' Greedy subtraction over UserAccountControlValues from index 20 down to index 2: each
        ' entry no larger than the remainder is taken off. Indices 0 and 1 are never subtracted,
        ' so those values stay in the remainder. Trace 66050: 65536 then 512 are removed, leaving
        ' 2.
        For i As Integer = 20 To 2 Step -1
            If useraccountcontrol >= UserAccountControlValues(i) Then
                useraccountcontrol = useraccountcontrol - UserAccountControlValues(i)
            End If
        Next

        Return useraccountcontrol
    End Function

#End Region


End Class
End Namespace
