''' <summary>
''' Sortable, bindable list of AlroToEmailServiceMessage items with no behaviour of its own.
''' </summary>
Public Class AlroToEmailServiceMessageList
  Inherits Commun.SortableBindingList(Of AlroToEmailServiceMessage)

  Public Sub New()

  End Sub
End Class
