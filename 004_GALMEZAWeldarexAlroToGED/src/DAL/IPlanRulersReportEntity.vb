' Declares four report queries that return SortableBindingList(Of PlanRulersReportEntity). Two of
' them take a Commun.DAL.DALSession, and three take a deCode and aCode String range.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IPlanRulersReportEntity
        Function GetDataPlanRulersReport(ByVal IDConvention As Long, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal actif As Boolean, ByVal inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity)
        ''' <summary>
        ''' Besides the code range, this takes an IList(Of Int32) named selectedRulerId and a Char
        ''' TypeReport, like the Char report type in IPlanCollectionRulersReportEntity.
        ''' </summary>
        Function GetDataRulersReport(ByVal objSession As Commun.DAL.DALSession, ByVal IDConvention As Long, ByVal TypeReport As Char, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal includeCalender As Boolean, ByVal selectedRulerId As IList(Of Int32), ByVal Remarque As String, ByVal processusActivite As Boolean) As SortableBindingList(Of PlanRulersReportEntity)
        ''' <summary>
        ''' Takes the same actif and inactif Booleans as GetDataPlanRulersReport, with a typeRapp
        ''' String added.
        ''' </summary>
        Function GetDataPlanClassificationReport(ByVal IDConvention As Long, ByVal typeRapp As String, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal actif As Boolean, ByVal inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity)
        ''' <summary>
        ''' This query has no code range. regleGenerique is a Long, and isprintedform is a Boolean
        ''' that none of the other three queries take.
        ''' </summary>
        Function GetDataCollectionRulersReport(ByVal objSession As Commun.DAL.DALSession, ByVal IDConvention As Long, ByVal includeRemarks As Boolean, ByVal isprintedform As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean, ByVal regleGenerique As Long) As SortableBindingList(Of PlanRulersReportEntity)
    End Interface
End Namespace
