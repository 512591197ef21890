' Sortable binding list of LocalisationDeBase, the type the context's list query returns; it adds
' nothing to its base.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class LocalisationDeBaseList
    Inherits SortableBindingList(Of LocalisationDeBase)

#Region "Constructeur"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class
