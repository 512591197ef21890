' Named SortableBindingList of Calendrier items, usable as one concrete collection type.
Imports Microsoft.VisualBasic
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class CalendrierList
    Inherits SortableBindingList(Of Calendrier)
End Class
