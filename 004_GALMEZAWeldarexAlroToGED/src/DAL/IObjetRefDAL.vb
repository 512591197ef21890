' Declares persistence for ObjetRef links between two object ids. Links can be read from either
' side or from both, and removed per object or per pair.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IObjetRefDAL


#Region " méthodes d'accès aux données "

        Function FetchObjetRefObjet1List(ByVal IdObjet As Long) As ObjetRefList

        Function FetchObjetRefObjet2List(ByVal IdObjet As Long) As ObjetRefList

        Function FetchObjetRef(ByVal IDObjet1 As Long, ByVal idObjet2 As Long) As ObjetRef

        Function FetchObjetRefBiDirection(ByVal IDObjet As Long, ByVal typeRef As Integer) As ObjetRefList

        Sub InsertObjetRef(ByVal NewObjetRef As ObjetRef)

        Sub DeleteObjetRef(ByVal idObjet As Long)

        ''' <summary>
        ''' This overload of DeleteObjetRef differs from the one-id version by taking both ids.
        ''' </summary>
        Sub DeleteObjetRef(ByVal idObjet1 As Long, ByVal idObjet2 As Long)

        Function HasReferences(ByVal IDObjet As Long) As Boolean

        ''' <summary>
        ''' Besides the two ids, this carries an isIncludeInDiary Boolean and an Integer rank.
        ''' </summary>
        Sub UpdateObjetRef(ByVal idObjet1 As Long, ByVal idObjet2 As Long, isIncludeInDiary As Boolean, rank As Integer)
#End Region

    End Interface
End Namespace
