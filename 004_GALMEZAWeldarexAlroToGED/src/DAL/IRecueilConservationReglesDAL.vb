' Declares persistence for RecueilConservationRegles records. They are fetched by their own id, by
' recueil id, or by recueil id within a deCode to aCode range.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IRecueilConservationReglesDAL

#Region " méthodes d'accès aux données "

        Function FetchRecueilConservationRegles(ByVal regID As Long) As RecueilConservationRegles

        Function FetchRecueilConservationReglesListByRecueilID(ByVal recId As Long) As SortableBindingList(Of RecueilConservationRegles)

        Function FetchRecueilConservationReglesListByInterval(ByVal recId As Long, ByVal deCode As String, ByVal aCode As String) As SortableBindingList(Of RecueilConservationRegles)

        ''' <summary>
        ''' Returns a RecueilConservationRegles object, not an id, for a recueil id and a
        ''' regleNumero String.
        ''' </summary>
        Function GetIdRegleConservationRegleMinuscule(ByVal recueilID As Long, ByVal regleNumero As String) As RecueilConservationRegles

        Sub UpdateRecueilConservationRegles(ByVal objRegles As RecueilConservationRegles)

        ''' <summary>
        ''' Unlike SaveRecueilConservation, the argument here is ByVal, so the callee cannot replace
        ''' the caller's reference.
        ''' </summary>
        Sub SaveRecueilConservationRegles(ByVal objRegles As RecueilConservationRegles)

        Sub DeleteRecueilConservationRegles(ByVal regID As Long)

#End Region

    End Interface
End Namespace
