' Sortable, bindable list of delay types, filled by the DelaisConservationTypes builders.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class DelaisConservationTypesList
    Inherits SortableBindingList(Of DelaisConservationTypes)

    Public Sub New()
    End Sub

End Class
