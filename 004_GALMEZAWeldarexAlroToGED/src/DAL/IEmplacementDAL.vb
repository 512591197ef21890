' Declares access to Emplacement records: fetch by id or by convention and titre; create, update
' and delete; and lists for all records, for one convention, or filtered by a search type and
' text.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Interface IEmplacementDAL
    Function ObtenirUnEmplacement(ByVal id As Long) As Emplacement
    Function ObtenirUnEmplacementBy(ByVal idConvention As Long, ByVal titre As String) As Emplacement
    Sub MettreAJourUnEmplacement(ByVal unite As Emplacement)
    Sub CreerUnEmplacement(ByVal unite As Emplacement)
    Sub SupprimerUnEmplacement(ByVal unite As Emplacement)
    Function GetListeEmplacements() As Commun.SortableBindingList(Of Emplacement)
    Function GetListeEmplacementsPar(ByVal idConvention As Long) As Commun.SortableBindingList(Of Emplacement)
    Function GetListeEmplacementsPar(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As Commun.SortableBindingList(Of Emplacement)

End Interface
End Namespace
