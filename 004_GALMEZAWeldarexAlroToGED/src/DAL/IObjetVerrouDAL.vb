' Declares storage of ObjetVerrou records keyed by object id. IsLocked answers with a Boolean,
' while IsObjetLocked returns an ObjetVerrou.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IObjetVerrouDAL

        Function IsLocked(ByVal objetId As Long) As Boolean

        Function IsObjetLocked(ByVal objetId As Long) As ObjetVerrou

        ''' <summary>
        ''' The parameter is named NewObjetRef, but its type is ObjetVerrou.
        ''' </summary>
        Sub InsertObjetVerrou(ByVal NewObjetRef As ObjetVerrou)

        Sub DeleteObjetVerrou(ByVal objetId As Long)

        Sub UpdateObjetVerrou(objVerrou As ObjetVerrou)

        Function GetListeObjetVerrou() As SortableBindingList(Of ObjetVerrou)

        Function GetListeObjetVerrouPar(ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of ObjetVerrou)

    End Interface
End Namespace
