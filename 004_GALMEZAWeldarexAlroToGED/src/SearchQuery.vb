' Models a saved search query with its description, visibility type, selected administrative units
' and list of criteria, and persists it through the ISearchQueryDAL that DALFactory returns for
' the key SearchQuery. Save writes the query first and then rewrites its criteria, each stamped
' with the query's Id. ValidUserUnitAdm compares a user's unit list against the comma- and
' space-separated UnitAdmSelect text.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class SearchQuery : Inherits GEDEntite
#Region "Property and Constructor"
    Private m_id As Long
    Private m_description As String
    ''' <summary>
    ''' New queries default to Private_ visibility.
    ''' </summary>
    Private m_type As QueryType = QueryType.Private_
    Private m_searchCriteriasList As SortableBindingList(Of SearchCriteria)
    Private m_unitAdmSelect As String = String.Empty

    Public Enum QueryType
        None = 0
        Public_ = 1
        Private_ = 2
        UnitAdmin = 3
    End Enum

    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property

    Public Property Type() As QueryType
        Get
            Return m_type
        End Get
        Set(ByVal Value As QueryType)
            m_type = Value
        End Set
    End Property

    Public Property UnitAdmSelect() As String
        Get
            Return m_unitAdmSelect
        End Get
        Set(ByVal Value As String)
            m_unitAdmSelect = Value
        End Set
    End Property

    ''' <summary>
    ''' Splits UnitAdmSelect on commas, then each trimmed piece on spaces, lower-casing every token;
    ''' "Adm1, Adm2 X" gives adm1, adm2 and x, while an empty UnitAdmSelect gives a single empty
    ''' entry.
    ''' </summary>
    Private ReadOnly Property UnitAdmSelectList() As List(Of String)
        Get
            Dim r As New List(Of String)
            For Each item As String In Me.UnitAdmSelect.Split(","c)
                For Each item2 As String In item.Trim.Split(" "c)
                    r.Add(item2.Trim.ToLower)
                Next
            Next

            Return r
        End Get
    End Property

    ''' <summary>
    ''' Each read refetches the criteria by Id and replaces the held list with the fetched one, so a
    ''' Save called after a read writes what was fetched, not what was set earlier.
    ''' </summary>
    Default Public Property SearchCriteriasList(ByVal objSession As DALSession) As SortableBindingList(Of SearchCriteria)
        Get
            m_searchCriteriasList = GetIDAL(objSession).FetchSearchCriteriasList(Me.Id)
            Return m_searchCriteriasList
        End Get
        Set(ByVal Value As SortableBindingList(Of SearchCriteria))
            m_searchCriteriasList = Value
        End Set
    End Property

    Public Sub New()
        ' Starts with an empty list so Save can read its Count without any fetch.
        m_searchCriteriasList = New SortableBindingList(Of SearchCriteria)
    End Sub

    Public Sub New(ByVal id As Long, ByVal description As String)
        m_searchCriteriasList = New SortableBindingList(Of SearchCriteria)

        Me.Id = id
        Me.Description = description
    End Sub
#End Region

#Region "Public Shared Methods"
    Public Shared Function GetSearchQuery(ByVal id As Long, ByVal objSession As DALSession) As SearchQuery
        Return GetIDAL(objSession).FetchSearchQuery(id)
    End Function

    Public Shared Function GetSearchQueryList(ByVal objSession As DALSession, ByVal username As String, ByVal isAdmin As Boolean, ByVal userUnitAdmList As List(Of String), ByVal filter As SearchQuery.QueryType) As SortableBindingList(Of SearchQuery)
        Return GetIDAL(objSession).FetchSearchQueryList(username, isAdmin, userUnitAdmList, filter)
    End Function
#End Region

    Private Shared Function GetIDAL(ByVal objSession As DALSession) As ISearchQueryDAL
        Return CType(DALFactory.GetDAL(objSession, "SearchQuery"), ISearchQueryDAL)
    End Function

#Region "Public Methods"
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        GetIDAL(objSession).DeleteSearchQuery(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        Dim objSearchQueryDAL As ISearchQueryDAL = GetIDAL(objSession)

        ' Id 0 marks an unsaved query; otherwise the query is updated and all its stored criteria
        ' are deleted, so the loop below rewrites the complete set instead of adding duplicates.
        If Me.Id = 0 Then
            objSearchQueryDAL.InsertSearchQuery(Me)
        Else
            objSearchQueryDAL.UpdateSearchQuery(Me)
            objSearchQueryDAL.DeleteAllSearchCriterias(Me.Id)
        End If

        If Me.m_searchCriteriasList.Count > 0 Then

            For Each objSearchCriteria As SearchCriteria In Me.m_searchCriteriasList
                ' IdQuery is read from Me.Id after the insert or update call, so each criterion is
                ' linked to whatever Id the query holds at that point.
                objSearchCriteria.IdQuery = Me.Id
                objSearchQueryDAL.InsertSearchCriteria(objSearchCriteria)
            Next
        End If
    End Sub

    Public Function ValidUserUnitAdm(ByVal userUnitAdmList As List(Of String)) As Boolean
        ' A user with no units never matches, even when UnitAdmSelect is empty.
        If userUnitAdmList.Count = 0 Then Return False

        Dim unitAdmSelectList As List(Of String) = Me.UnitAdmSelectList

        For Each item As String In userUnitAdmList
            ' Only the user's entries are lower-cased here because the tokens are already
            ' lower-cased, so "ADM1" matches "adm1"; user entries are not trimmed, so " adm1" does
            ' not.
            If unitAdmSelectList.IndexOf(item.ToLower) > -1 Then
                Return True
            End If
        Next

        Return False
    End Function
#End Region
End Class
