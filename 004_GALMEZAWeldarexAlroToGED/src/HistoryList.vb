''' <summary>
''' Holds history lines in a sortable, bindable list with no added behaviour.
''' </summary>
Public Class HistoryList
    Inherits Commun.SortableBindingList(Of History)
End Class
