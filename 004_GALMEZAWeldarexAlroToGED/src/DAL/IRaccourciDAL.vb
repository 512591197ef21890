' Declares persistence for Raccourci records, looked up by their own id or by an IdCible target
' id. Delete, permanent delete and restore take a GEDObjet, like their counterparts in IObjetDAL.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IRaccourciDAL

        Function FetchRaccourci(ByVal RaccourciID As Long, ByVal loadAllInfos As Boolean) As Raccourci

        Sub UpdateRaccourci(ByVal objRaccourci As Raccourci)

        Function InsertRaccourci(ByVal newRaccourci As Raccourci) As Raccourci

        ''' <summary>
        ''' FetchRaccourciListByIdCible, its Supprime variant and FetchRaccourciList each map a Long
        ''' target id to a RaccourcisList.
        ''' </summary>
        Function FetchRaccourciListByIdCible(ByVal IdCible As Long) As RaccourcisList

        Function FetchRaccourciListByIdCibleSupprime(ByVal IdCible As Long) As RaccourcisList

        Sub DeleteRaccourci(ByVal obj As GEDObjet)

        Sub DeleteRaccourciPermanently(ByVal obj As GEDObjet)

        Sub RestoreRaccourci(ByVal obj As GEDObjet)

        Function HasRaccourci(ByVal IDCible As Long) As Boolean

        Function HasRaccourciSupprime(ByVal IDCible As Long) As Boolean

        ''' <summary>
        ''' DeleteAllRaccourci and DeleteAllRaccourciPermanently take a target id, not a GEDObjet.
        ''' </summary>
        Sub DeleteAllRaccourci(ByVal IDCible As Long)

        Sub DeleteAllRaccourciPermanently(ByVal IDCible As Long)

        Function FetchRaccourciList(ByVal IDCible As Long) As RaccourcisList

    End Interface
End Namespace
