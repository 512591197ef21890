' Declares deletion of a MajIndexation record by Long id and fetching of all of them as a
' SortableBindingList.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMajIndexationDAL

#Region " méthodes d'accès aux données "

        Sub DeleteMajIndexation(ByVal IdMajIndexation As Long)
        Function FetchMajIndexationList() As SortableBindingList(Of MajIndexation)

#End Region

    End Interface
End Namespace
