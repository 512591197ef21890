''' <summary>
''' Sortable list type for Support entities, adding no members of its own.
''' </summary>
Public Class SupportList : Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of Support)
End Class
