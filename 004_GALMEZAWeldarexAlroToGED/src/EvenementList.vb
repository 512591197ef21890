' A named list type for Evenement items that gets its sorting and binding from
' SortableBindingList.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class EvenementList
    Inherits SortableBindingList(Of Evenement)

    Public Sub New()

    End Sub
End Class
