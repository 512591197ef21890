''' <summary>
''' Sortable, bindable list of SubdGroup objects, the type the subdivision-group list lookups
''' return.
''' </summary>
Public Class SubdGroupList
  Inherits Commun.SortableBindingList(Of SubdGroup)

  Public Sub New()
  End Sub
End Class
