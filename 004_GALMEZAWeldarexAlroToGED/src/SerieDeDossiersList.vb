' Sortable, bindable list of SerieDeDossiers, the type the folder-series list lookup returns.
Imports System.Int64
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Log

Public Class SerieDeDossiersList
  Inherits Commun.SortableBindingList(Of SerieDeDossiers)

  Public Sub New()
  End Sub
End Class
