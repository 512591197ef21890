' Sortable binding list of ObjetSysteme that adds no members of its own.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class ParentListe
    Inherits SortableBindingList(Of ObjetSysteme)

End Class
