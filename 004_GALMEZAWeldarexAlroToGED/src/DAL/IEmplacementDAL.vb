Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
''' <summary>
''' Locations. Creating one returns nothing, so the caller keeps the instance it passed in.
''' </summary>
Public Interface IEmplacementDAL
    Function ObtenirUnEmplacement(ByVal id As Long) As Commun.Emplacement
    ''' <summary>
    ''' Lookup by title is scoped to one convention.
    ''' </summary>
    Function ObtenirUnEmplacementBy(ByVal idConvention As Long, ByVal titre As String) As Commun.Emplacement
    Sub MettreAJourUnEmplacement(ByVal unite As Commun.Emplacement)
    Sub CreerUnEmplacement(ByVal unite As Commun.Emplacement)
    Sub SupprimerUnEmplacement(ByVal unite As Commun.Emplacement)
    Function GetListeEmplacements() As Commun.SortableBindingList(Of Emplacement)
    Function GetListeEmplacementsPar(ByVal idConvention As Long) As Commun.SortableBindingList(Of Commun.Emplacement)
    ''' <summary>
    ''' Overload adding a search type and text to the per-convention list.
    ''' </summary>
    Function GetListeEmplacementsPar(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As Commun.SortableBindingList(Of Commun.Emplacement)

End Interface
End Namespace
