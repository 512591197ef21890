' Sortable, bindable list of ExternalGroup objects, the type GetGroupsByUser returns.
Namespace ADUserAuthentication
Public Class ExternalGroupList
    Inherits Commun.SortableBindingList(Of ExternalGroup)


End Class
End Namespace
