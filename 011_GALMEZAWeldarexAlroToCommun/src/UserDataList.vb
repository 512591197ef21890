' Sortable binding list of UserData that the user lookups return; it adds no members.
Imports GALMEZA.Weldarex.AlroTo.Commun.GED

Public Class UserDataList
    Inherits SortableBindingList(Of UserData)


End Class
