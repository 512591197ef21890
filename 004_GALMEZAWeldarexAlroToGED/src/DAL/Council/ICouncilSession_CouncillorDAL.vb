' Councillor list read and bulk save for one council session id; unlike the other council DAL
' interfaces here, it inherits no base contract.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSession_CouncillorDAL

#Region "Get"
        Function GetAll(ByVal councilSessionId As Long) As Commun.SortableBindingList(Of Councillor)
#End Region

#Region "Save"
        Sub SaveAll(ByVal entities As Commun.SortableBindingList(Of Councillor), ByVal councilSessionId As Long, Optional ByVal keepInactive As Boolean = True)
#End Region
    End Interface
End Namespace
