' Named SortableBindingList of Circulation items, returned by
' CirculationContexte.ObtenirListCirculation.
Imports Microsoft.VisualBasic
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class CirculationListe
    Inherits SortableBindingList(Of Circulation)
End Class
