' Declares one report query returning a SortableBindingList(Of PlanCollectionRulersReportEntity).
' It takes a Char report type, a deCode to aCode range and several Boolean switches.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IPlanCollectionRulersReportEntity
        Function GetDataReport(ByVal recueil As Long, ByVal IDConvention As Long, ByVal objSession As Commun.DAL.DALSession, ByVal TypeReport As Char, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean) As SortableBindingList(Of PlanCollectionRulersReportEntity)
    End Interface
End Namespace
