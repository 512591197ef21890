' Declares persistence and lookup of Depot records: by id, by convention, by location, by exact
' code, and through paged text searches on code, description or emplacement.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IDepotDAL
    Function ObtenirUnDepot(ByVal id As Long) As Depot
    Sub SupprimerUnDepot(ByVal unite As Depot)
    Sub CreerUnDepot(ByVal unite As Depot)
    Function GetListeDepot() As List(Of Depot)
    Sub MettreAJourUnDepot(ByVal unite As Depot)
    Function GetListeDepotPar(ByVal idConvention As Long) As List(Of Depot)
    Function GetDepositListByLocation(ByVal idLocation As Long) As List(Of Depot)
    Function GetListLocationByIdDepot(idDepot As Long, idConventio As Long) As SortableBindingList(Of Double)
    ''' <summary>
    ''' Paged search: pageSize and pageIndex select the page, and totalRecords comes back ByRef with
    ''' the overall match count so the caller can size its pagination. The Description and
    ''' Emplacement variants below follow the same pattern.
    ''' </summary>
    Function FindDepotByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot)
    Function FindDepotByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot)
    Function FindDepotByEmplacement(ByVal Emplacement As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot)
    ''' <summary>
    ''' Returns a single Depot rather than a paged list.
    ''' </summary>
    Function FindDepotByCodeExactly(ByVal Code As String, ByVal idConvention As Long) As Depot

End Interface
End Namespace
