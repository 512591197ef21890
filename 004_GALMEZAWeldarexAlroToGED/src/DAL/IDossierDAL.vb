' Declares access to Dossier folders: fetch, insert, update, delete, permanent delete and restore;
' child listings; convention-wide lists in full and simple forms; searches; and lookups by a
' Microsoft 365 string id.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Interface IDossierDAL

#Region "Methodes"

    Function GetDossier(ByVal dossierID As Long) As Dossier
    Sub UpdateDossier(ByVal objDossier As Dossier)
    Function InsertDossier(ByVal newDossier As Dossier) As Dossier
    Function GetDossierEnfantList(ByVal idParent As Long) As DossierList
    ''' <summary>
    ''' Returns an ObjetEnfantDossierlist, whereas GetDossierEnfantList above returns only child
    ''' Dossier objects as a DossierList.
    ''' </summary>
    Function GetObjetEnfantList(ByVal idParent As Long) As ObjetEnfantDossierlist
    Sub DeleteDossier(ByVal obj As GEDObjet)
    Sub DeleteDossierPermanently(ByVal obj As GEDObjet)
    Sub RestoreDossier(ByVal obj As GEDObjet)
    Function GetDossierListByConvention(ByVal idConvention As Long) As DossierList
    Function GetDossierListByConventionSimple(ByVal idConvention As Long) As DossierList
    Function GetDossierSimple(ByVal dossierID As Long) As Dossier
    ''' <summary>
    ''' Takes the search arguments of GetListOfFoldersBy plus a typesList array, but returns a
    ''' single Long folder id instead of a list.
    ''' </summary>
    Function GetFolderIdToSearch(ByVal idConvention As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long, ByVal typesList As Integer()) As Long
    Function GetListOfFoldersBy(ByVal idConvention As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long) As SortableBindingList(Of Dossier)
    Function GetListOfFoldersByTitle(ByVal idConvention As Long, ByVal valueToSearch As String, ByVal fromFolderId As Long) As SortableBindingList(Of Dossier)
    Function GetIdDossiersList(ByVal idConvention As Long, ByVal searchCriteria As String) As IList(Of Long)
    Function GetDossier365(ByVal microsoft365ID As String) As Dossier
    Function GetDossier365Supprimes() As List(Of Dossier)
#End Region

End Interface
End Namespace
