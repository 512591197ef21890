' ExternalUser holds one directory account's data in two ways: as fields set by the full
' constructor, or as string pairs loaded into a dictionary through AddPropertyValue. Each
' read-only accessor returns its field when one was set and otherwise reads the dictionary key
' named by the matching constant. When membership in the application's user store was not
' supplied, it is looked up through a DAL session on every read. Group membership is attached as
' an ExternalGroupList and can be flattened to text. UserGroup pairs a user name with a group
' name, and both nested list classes give sortable binding lists.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace ADUserAuthentication

#Region "External User class"
	Public Class ExternalUser
    Public Class ExternalUserList
      Inherits SortableBindingList(Of ExternalUser)

    End Class


    Public Const USERNAME_PROPERTY As String = "UserName"
    Public Const LASTNAME_PROPERTY As String = "LastName"
    Public Const FIRSTNAME_PROPERTY As String = "FirstName"
    Public Const EMAIL_PROPERTY As String = "Email"
    Public Const WHENCREATED_PROPERTY As String = "WhenCreated"
    Public Const WHENCHANGED_PROPERTY As String = "WhenChanged"

#Region "Attributes"
    ''' <summary>
    ''' StringDictionary matches keys case-insensitively, stores them in lowercase, and its indexer
    ''' returns Nothing for a missing key.
    ''' </summary>
    Private _dictProperty As New System.Collections.Specialized.StringDictionary
    Private _isSelected As Boolean = False
    Private _isinsyged As Boolean = False

    Private m_userName As String = Nothing
    Private m_lastName As String = Nothing
    Private m_firstName As String = Nothing
    Private m_email As String = Nothing
    ''' <summary>
    ''' Tri-state flag: -1 means unknown, 1 means a member and 0 means not a member. Only the full
    ''' constructor sets it.
    ''' </summary>
    Private m_isInAlroto As Integer = -1
    ''' <summary>
    ''' Assigning Nothing to a Date gives Date.MinValue, so WhenChanged treats MinValue as "not
    ''' supplied".
    ''' </summary>
    Private m_whenChanged As Date = Nothing
    Private _externalgrouplist As ExternalGroupList = Nothing
    Private m_isAccountDisable As Boolean
    Private m_domainPathAD As String = String.Empty
    Private m_isAzureADUser As Boolean = False

#End Region


#Region "Properties"
    Public Property DictProperty() As Specialized.StringDictionary
			Get
				Return _dictProperty
			End Get
			Set(ByVal Value As Specialized.StringDictionary)
				_dictProperty = Value
			End Set
    End Property

    Public ReadOnly Property UserName() As String
      Get
        If m_userName IsNot Nothing Then
          ' A user name must come from the constructor or the UserName key; otherwise ToLower runs
          ' on Nothing and throws NullReferenceException.
          Return m_userName.ToLower()
        Else
          Return Me.GetUserName().ToLower()
        End If
      End Get
    End Property

    Public ReadOnly Property FirstName() As String
      Get
        If m_firstName IsNot Nothing Then
          Return m_firstName
        Else
          Return Me.GetFirstName()
        End If
      End Get
    End Property

    Public ReadOnly Property LastName() As String
      Get
        If m_lastName IsNot Nothing Then
          Return m_lastName
        Else
          Return Me.GetLastName()
        End If
      End Get
    End Property

    Public ReadOnly Property Email() As String
      Get
        If m_email IsNot Nothing Then
          Return m_email
        Else
          Return Me.GetEmail()
        End If
      End Get
    End Property

    Public Property IsSelected() As Boolean
      Get
        Return _isSelected
      End Get
      Set(ByVal Value As Boolean)
        _isSelected = Value
      End Set
    End Property

    Public ReadOnly Property WhenChanged() As Date
      Get
        ' Comparing against Nothing compares against Date.MinValue, so a real date equal to
        ' MinValue also falls through to the dictionary.
        If (m_whenChanged <> Nothing) Then
          Return m_whenChanged
        Else
          Dim dWhen As Date = Nothing
          ' The dictionary text goes through CDate, so its accepted formats follow the current
          ' culture; any parse failure is swallowed and leaves Date.MinValue.
          Try
            dWhen = CDate(Me.GetWhenChanged)
          Catch ex As Exception
          End Try

          Return dWhen
        End If
      End Get
    End Property

    ''' <summary>
    ''' While the state is unknown, every read queries the membership store again; the result is not
    ''' stored back into m_isInAlroto.
    ''' </summary>
    Public ReadOnly Property IsInAlroTo() As Boolean
      Get
        If m_isInAlroto <> -1 Then
          ' Any nonzero value counts as membership.
          Return m_isInAlroto <> 0
        Else
          Return CheckUserAlroTo()
        End If
      End Get
    End Property

    Public Property ExternalGroupList() As ExternalGroupList
      Get
        Return _externalgrouplist
      End Get
      Set(ByVal Value As ExternalGroupList)
        _externalgrouplist = Value
      End Set
    End Property

    ''' <summary>
    ''' Reads only the dictionary, never the constructor fields. For example, "Tremblay" and " Marie
    ''' " give "Tremblay, Marie"; with no last name the result is ", Marie".
    ''' </summary>
    Public ReadOnly Property FullName() As String
      Get
        Dim sb As New System.Text.StringBuilder
        sb.Append(Me.GetLastName())
        Dim firstname As String = If(Me.GetFirstName(), String.Empty).Trim()
        If Not String.IsNullOrEmpty(firstname) Then
          sb.Append(", " + firstname)
        End If
        Return sb.ToString().Trim()
      End Get
    End Property

    Public ReadOnly Property ExternalGroupListText() As String
      Get
        Dim sb As New System.Text.StringBuilder
        If Me.ExternalGroupList IsNot Nothing Then
          For Each group As ExternalGroup In Me.ExternalGroupList
            ' For groups A and B this builds "A, B, "; the step below strips the trailing
            ' separator to give "A, B".
            sb.Append(group.Name + ", ")
          Next
        End If
        If Not String.IsNullOrEmpty(sb.ToString()) Then
          sb.Remove(sb.Length - 2, 2)
        End If
        Return sb.ToString().Trim()
      End Get
    End Property

    Public Property IsAccountDisable() As Boolean
      Get
        Return m_isAccountDisable
      End Get
      Set(ByVal Value As Boolean)
        m_isAccountDisable = Value
      End Set
    End Property

		Public Property DomainPathAD() As String
			Get
				Return Me.m_domainPathAD
			End Get
			Set(ByVal value As String)
				Me.m_domainPathAD = value
			End Set
		End Property

    Public Property IsAzureADUser() As Boolean
      Get
        Return Me.m_isAzureADUser
      End Get
      Set(ByVal value As Boolean)
        Me.m_isAzureADUser = value
      End Set
    End Property

#End Region

#Region "Constructors"

		Public Sub New()

		End Sub

		Public Sub New(ByVal userName As String, ByVal firstName As String, ByVal lastName As String, ByVal email As String, _
      ByVal isInAlroto As Boolean, ByVal whenChanged As Date, ByVal domainPathAD As String)

			Me.m_userName = userName
			Me.m_firstName = firstName
			Me.m_lastName = lastName
			Me.m_email = email
			' IIf returns Object, so CInt turns the chosen 1 or 0 back into an Integer for the
			' tri-state flag.
			Me.m_isInAlroto = CInt(IIf(isInAlroto, 1, 0))
			Me.m_whenChanged = whenChanged
			Me.m_domainPathAD = domainPathAD

		End Sub

#End Region

#Region "Methods"

    Public Sub AddPropertyValue(ByVal prop As String, ByVal value As String)
      ' Add throws ArgumentException when the key already exists, comparing case-insensitively, so
      ' reloading requires ClearAllProperties first.
      _dictProperty.Add(prop, value)

    End Sub

    Public Sub AddExternalGroupList(ByVal list As ExternalGroupList)
      Me.ExternalGroupList = list
    End Sub

		Public Sub ClearAllProperties()
			_dictProperty.Clear()
		End Sub

		Public Function GetValue(ByVal prop As String) As String
			' Returns Nothing when the key is absent.
			Return _dictProperty(prop)
		End Function

    Public Function GetUserName() As String
      Return Me._dictProperty(ExternalUser.USERNAME_PROPERTY)
    End Function

    Public Function GetLastName() As String
      Return Me._dictProperty(ExternalUser.LASTNAME_PROPERTY)
    End Function

    Public Function GetFirstName() As String
      Return Me._dictProperty(ExternalUser.FIRSTNAME_PROPERTY)
    End Function

    Public Function GetEmail() As String
      Return Me._dictProperty(ExternalUser.EMAIL_PROPERTY)
    End Function

    Public Function GetWhenChanged() As String
      Return Me._dictProperty(ExternalUser.WHENCHANGED_PROPERTY)
    End Function

    Public Function GetListOfProperty() As ICollection(Of String)
      ' Keys come back lowercased by StringDictionary, not as they were added.
      Return Me._dictProperty.Keys.Cast(Of String)().ToList()
    End Function

#End Region


#Region "Non-public methods"

    ''' <summary>
    ''' Opens its own session, resolves the membership DAL by name and looks up the lowercased
    ''' dictionary user name. Any exception, including a missing UserName key, is swallowed and
    ''' reported as not a member.
    ''' </summary>
    Private Function CheckUserAlroTo() As Boolean
      Dim member As Commun.MembershipUserData = Nothing
      Try
        Using session As Commun.DAL.DALSession = Commun.GEDEntite.DALFactory.OpenSession()
          Dim dalMem As DAL.IMembershipProviderDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(session, "MembershipProvider"), DAL.IMembershipProviderDAL)
          member = dalMem.GetUser(Me.GetUserName().ToLower)
        End Using
      Catch ex As Exception

      End Try

      If (member Is Nothing) Then
        Return False
      Else
        Return True
      End If
    End Function

#End Region


  End Class
#End Region

  ''' <summary>
  ''' Plain pairing of a user name and a group name; both start as empty strings rather than
  ''' Nothing.
  ''' </summary>
  Public Class UserGroup
    Public Class ListUserGroup
      Inherits SortableBindingList(Of UserGroup)


    End Class

    Private _username As String = String.Empty
    Private _name As String = String.Empty

#Region "Properties"
    Public Property UserName() As String
      Get
        Return _username
      End Get
      Set(ByVal Value As String)
        _username = Value
      End Set
    End Property

    Public Property Name() As String
      Get
        Return _name
      End Get
      Set(ByVal Value As String)
        _name = Value
      End Set
    End Property
#End Region

  End Class


End Namespace
