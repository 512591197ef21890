' Declares insert, fetch, update, delete, permanent delete and restore for DocumentPhysique.
' Insert returns the stored object, and the delete-family calls take a GEDObjet.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Interface IDocumentPhysiqueDAL

#Region "Methodes publiques"

    Function InsererDocumentPhysique(ByVal newDocumentPhysique As DocumentPhysique) As DocumentPhysique
    Function ObtenirDocumentPhysique(ByVal documentID As Long, ByVal loadAllInfos As Boolean) As DocumentPhysique
    Sub MettreAJourDocumentPhysique(ByVal objDocumentPhysique As DocumentPhysique)
    Sub SupprimerDocumentPhysique(ByVal obj As GEDObjet)
    Sub SupprimerDocumentPhysiquePermanently(ByVal obj As GEDObjet)
    Sub RestoreDocumentPhysique(ByVal obj As GEDObjet)

#End Region


End Interface
End Namespace
