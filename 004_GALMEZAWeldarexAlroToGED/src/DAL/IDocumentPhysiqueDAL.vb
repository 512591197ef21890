Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
''' <summary>
''' Physical documents. Restore applies to the soft delete; the permanent variant has no restore
''' counterpart.
''' </summary>
Public Interface IDocumentPhysiqueDAL

#Region "Methodes publiques"

    Function InsererDocumentPhysique(ByVal newDocumentPhysique As Commun.DocumentPhysique) As Commun.DocumentPhysique
    Function ObtenirDocumentPhysique(ByVal documentID As Long, ByVal loadAllInfos As Boolean) As Commun.DocumentPhysique
    Sub MettreAJourDocumentPhysique(ByVal objDocumentPhysique As Commun.DocumentPhysique)
    Sub SupprimerDocumentPhysique(ByVal obj As Commun.GEDObjet)
    Sub SupprimerDocumentPhysiquePermanently(ByVal obj As Commun.GEDObjet)
    Sub RestoreDocumentPhysique(ByVal obj As GEDObjet)

#End Region


End Interface
End Namespace
