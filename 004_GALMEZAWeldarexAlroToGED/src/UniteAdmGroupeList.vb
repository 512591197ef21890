''' <summary>
''' Objet permettant de retourner une liste d'objets UniteAdmGroupe.
''' </summary>
''' <remarks></remarks>
Public Class UniteAdmGroupeList
    Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UniteAdmGroupe)
End Class
