' Declares storage operations for ContenuDetaille entries of a container: list, count, fetch one,
' create and delete, plus lookups that connect them to DossierPhysique records.
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces

Namespace DAL
#Region "   IListeContenuDetailleDAL   "
Public Interface IContenuDetailleDAL

#Region "   Méthodes   "

    Function ObtenirListeContenuDetailleParContenant(ByVal idContenant As Long) As List(Of ContenuDetaille)
    Sub Supprimer(ByVal oContenu As ContenuDetaille)
    Sub Creer(ByVal oContenu As ContenuDetaille)
    Function ObtenirContenuDetaillePar(ByVal aDosPhys As DossierPhysique) As ContenuDetaille
    Function ObtenirListeDossierPhysiqueSansAssocie(ByVal iddossierRoot As Long) As DossierPhysiqueList
    Function ObtenirUnContenuDetaille(ByVal IdContenuDetaille As Long) As ContenuDetaille
    ''' <summary>
    ''' Returns a Long count, so callers can get the number of entries without loading the list from
    ''' ObtenirListeContenuDetailleParContenant.
    ''' </summary>
    Function ObtenirNbrContenuDetailleParContenant(ByVal idContenant As Long) As Long
#End Region

End Interface
#End Region

End Namespace
