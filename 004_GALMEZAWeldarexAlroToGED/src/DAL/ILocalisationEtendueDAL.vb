' Declares access to LocalisationEtendue records: create, update and delete; fetch one; list by
' convention; Libre lists overall or for a depot; paged searches; and an existence check.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface ILocalisationEtendueDAL
    Function ObtenirListeLocalisationEtenduePar(ByVal idconvention As Long) As List(Of LocalisationEtendue)
    Sub CreerLocalisationEtendue(ByVal objet As LocalisationEtendue)
    Sub MettreAJourLocalisationEtendue(ByVal objet As LocalisationEtendue)
    Sub SupprimerLocalisationEtendue(ByVal objet As LocalisationEtendue)
    Function ObtenirLocalisationEtendue(ByVal idLocal As Long) As LocalisationEtendue
    Function ObtenirLocalisationEtendueLibre(ByVal idconvention As Long) As List(Of LocalisationEtendue)
    Function ObtenirLocalisationEtendueLibreParDepot(ByVal idconvention As Long, ByVal depot As Long) As List(Of LocalisationEtendue)
    ''' <summary>
    ''' Paged search: pageSize and pageIndex select the page, and totalRecords is set ByRef to the
    ''' total match count. The Description, Etat and Depot variants below repeat this shape.
    ''' FindLocalisationEtendueByDepot takes the depot as a String, while
    ''' ObtenirLocalisationEtendueLibreParDepot and IsExistLocalisationEtendue take it as a Long.
    ''' </summary>
    Function FindLocalisationEtendueByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As SortableBindingList(Of LocalisationEtendue)
    Function FindLocalisationEtendueByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As SortableBindingList(Of LocalisationEtendue)
    Function FindLocalisationEtendueByEtat(ByVal Etat As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As SortableBindingList(Of LocalisationEtendue)
    Function FindLocalisationEtendueByDepot(ByVal Depot As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As SortableBindingList(Of LocalisationEtendue)

    Function IsExistLocalisationEtendue(ByVal idConvention As Long, ByVal codeLocalisation As String, ByVal idDepot As Long) As Boolean

End Interface
End Namespace
