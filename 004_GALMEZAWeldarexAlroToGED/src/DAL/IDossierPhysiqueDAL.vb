' Declares fetch, insert, update, delete, permanent delete and restore of DossierPhysique records,
' and child listings under a parent id.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL

Public Interface IDossierPhysiqueDAL

#Region "Methodes"

    Function GetDossierPhysique(ByVal IdDossierPhysique As Long, ByVal loadAllInfos As Boolean) As DossierPhysique
    Sub DeleteDossierPhysique(ByVal obj As GEDObjet)
    Sub DeleteDossierPhysiquePermanently(ByVal obj As GEDObjet)
    Sub RestoreDossierPhysique(ByVal obj As GEDObjet)
    Function InsertDossierPhysique(ByVal NewDossierPhysique As DossierPhysique) As DossierPhysique
    Sub UpdateDossierPhysique(ByVal ObjDossierPhysique As DossierPhysique)
    Function GetDossierPhysiqueListe(ByVal idParent As Long) As DossierPhysiqueList
    ''' <summary>
    ''' Returns child ids as List(Of Long), not DossierPhysique objects as GetDossierPhysiqueListe
    ''' does.
    ''' </summary>
    Function GetObjetEnfantPhysiqueListe(ByVal idParent As Long) As List(Of Long)

#End Region

End Interface
End Namespace
