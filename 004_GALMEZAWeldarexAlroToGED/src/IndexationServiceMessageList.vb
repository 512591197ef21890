''' <summary>
''' Holds indexing-service messages in a sortable, bindable list with no added behaviour.
''' </summary>
Public Class IndexationServiceMessageList
    Inherits Commun.SortableBindingList(Of IndexationServiceMessage)

End Class
