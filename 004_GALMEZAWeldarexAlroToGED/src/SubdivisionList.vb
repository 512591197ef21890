''' <summary>
''' Sortable, bindable list of Subdivision objects, the type the subdivision list lookups return.
''' </summary>
Public Class SubdivisionList
  Inherits Commun.SortableBindingList(Of Subdivision)

  Public Sub New()
  End Sub
End Class
