' Holds groups in a sortable, bindable list with no added behaviour.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class GroupeList
    Inherits SortableBindingList(Of Groupe)

End Class
