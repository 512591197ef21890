' Gives ObjetEnfantDossier items a named list type by inheriting SortableBindingList, adding no
' members.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class ObjetEnfantDossierPhysiqueListe
    Inherits SortableBindingList(Of ObjetEnfantDossier)
End Class
