' Declares fetch, list, update, save and delete of RecueilConservation records.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IRecueilConservationDAL

#Region " méthodes d'accès aux données "

        Function FetchRecueilConservation(ByVal recId As Long) As RecueilConservation

        Function FetchRecueilConservationList() As SortableBindingList(Of RecueilConservation)

        Sub UpdateRecueilConservation(ByVal objRecueil As RecueilConservation)

        ''' <summary>
        ''' objRecueil is ByRef, so the caller's variable may refer to a different
        ''' RecueilConservation after the call.
        ''' </summary>
        Sub SaveRecueilConservation(ByRef objRecueil As RecueilConservation)

        Sub DeleteRecueilConservation(ByVal recId As Long)

#End Region

    End Interface
End Namespace
