Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL

Public Interface IDossierPhysiqueDAL

#Region "Methodes"

    ''' <summary>
    ''' loadAllInfos controls how much related data is filled on the returned folder.
    ''' </summary>
    Function GetDossierPhysique(ByVal IdDossierPhysique As Long, ByVal loadAllInfos As Boolean) As Commun.DossierPhysique
    Sub DeleteDossierPhysique(ByVal obj As Commun.GEDObjet)
    Sub DeleteDossierPhysiquePermanently(ByVal obj As Commun.GEDObjet)
    Sub RestoreDossierPhysique(ByVal obj As GEDObjet)
    Function InsertDossierPhysique(ByVal NewDossierPhysique As Commun.DossierPhysique) As Commun.DossierPhysique
    Sub UpdateDossierPhysique(ByVal ObjDossierPhysique As Commun.DossierPhysique)
    Function GetDossierPhysiqueListe(ByVal idParent As Long) As Commun.DossierPhysiqueList
    ''' <summary>
    ''' Returns child ids only, as List(Of Long), unlike GetDossierPhysiqueListe which returns full
    ''' folders.
    ''' </summary>
    Function GetObjetEnfantPhysiqueListe(ByVal idParent As Long) As List(Of Long)

#End Region

End Interface
End Namespace
