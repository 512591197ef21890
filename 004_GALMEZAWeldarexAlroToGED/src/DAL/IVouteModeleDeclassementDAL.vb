' Data access contract for declassement models: listing them, fetching one by id, inserting,
' updating and deleting by id. VouteModeleDeclassement obtains an implementation from the DAL
' factory and delegates to it.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL
    Partial Public Interface IVouteModeleDeclassementDAL
        Function FetchVouteModeleDeclassementList() As SortableBindingList(Of VouteModeleDeclassement)
        Function FetchVouteModeleDeclassement(ByVal idModele As Long) As VouteModeleDeclassement
        Sub SaveVouteModeleDeclassement(ByVal modeleDeclassement As VouteModeleDeclassement)
        Sub UpdateVouteModeleDeclassement(ByVal modeleDeclassement As VouteModeleDeclassement)
        Sub DeleteVouteModeleDeclassement(ByVal idModele As Long)
    End Interface
End Namespace
