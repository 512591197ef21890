' Sortable, bindable collection of UserLogTime records returned by the DAL.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class UserLogTimeList
  Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UserLogTime)

#Region "Constructors"
  Public Sub New()

    End Sub
#End Region

End Class
