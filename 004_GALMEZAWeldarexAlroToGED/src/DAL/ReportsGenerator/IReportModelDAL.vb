' Declares report model data access on the shared base contract, adding a parameterless DeleteAll.
' It also adds GetAll overloads that filter by the generator type enum or by the imported
' ReportType.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL.ReportsGenerator
    Public Interface IReportModelDAL
        Inherits IBaseDal(Of GED.ReportsGenerator.ReportModel)

        Function DeleteAll() As Boolean

        Overloads Function GetAll(ByVal modelType As Enums.ReportGeneratorType) As SortableBindingList(Of GED.ReportsGenerator.ReportModel)

        Overloads Function GetAll(ByVal reportType As GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.ReportType) As SortableBindingList(Of GED.ReportsGenerator.ReportModel)
    End Interface

End Namespace
