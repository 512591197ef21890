' Declares persistence for SearchQuery records and their SearchCriteria, plus a lookup of
' MetadataCriteria from a list of Strings.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface ISearchQueryDAL

#Region " méthodes d'accès aux données "

        Function FetchSearchQuery(ByVal id As Long) As SearchQuery

        Sub UpdateSearchQuery(ByVal objSearchQuery As SearchQuery)

        Function InsertSearchQuery(ByVal newSearchQuery As SearchQuery) As SearchQuery

        Sub DeleteSearchQuery(ByVal id As Long)

        ''' <summary>
        ''' Takes a user name, an isAdmin flag, a List(Of String) of admin units and a
        ''' SearchQuery.QueryType value.
        ''' </summary>
        Function FetchSearchQueryList(ByVal username As String, ByVal isAdmin As Boolean, ByVal userUnitAdmList As List(Of String), ByVal filter As SearchQuery.QueryType) As SortableBindingList(Of SearchQuery)

        Function FetchSearchCriteriasList(ByVal SearchQueryID As Long) As SortableBindingList(Of SearchCriteria)

        Function InsertSearchCriteria(ByVal newCritera As SearchCriteria) As SearchCriteria

        ''' <summary>
        ''' Criteria are removed all at once per SearchQueryID. No member here deletes or updates a
        ''' single criterion.
        ''' </summary>
        Sub DeleteAllSearchCriterias(ByVal SearchQueryID As Long)

        Function FetchMetadataCriteriaList(ByVal MetadataCriteria As List(Of String)) As List(Of MetadataCriteria)

#End Region

    End Interface
End Namespace
