''' <summary>
''' Sortable binding list of AlroToEmailServiceVoeux items; it adds no members of its own.
''' </summary>
Public Class AlroToEmailServiceVoeuxList
    Inherits Commun.SortableBindingList(Of AlroToEmailServiceVoeux)

End Class
