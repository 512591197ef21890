' Sortable, bindable collection of classification codes returned by the lookups.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class CodeClassificationList
    Inherits SortableBindingList(Of CodeClassification)

    Public Sub New()
        MyBase.new()
    End Sub

End Class
