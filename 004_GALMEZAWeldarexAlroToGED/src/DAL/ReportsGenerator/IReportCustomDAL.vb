' Declares custom report data access on the shared base contract. GetAll is overloaded to filter
' either by the application's report generator type enum or by the ReportType from the report
' generator interfaces namespace.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL.ReportsGenerator
    Public Interface IReportCustomDAL
        Inherits IBaseDal(Of GED.ReportsGenerator.ReportCustom)


        Overloads Function GetAll(ByVal CustomType As Enums.ReportGeneratorType) As SortableBindingList(Of GED.ReportsGenerator.ReportCustom)

        Overloads Function GetAll(ByVal reportType As GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.ReportType) As SortableBindingList(Of GED.ReportsGenerator.ReportCustom)
    End Interface

End Namespace
