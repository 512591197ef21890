' Drives the viewing of a report. It exposes the report name, a SkipLabel count, the data source
' and the parameters, and then builds an ActiveReport or a PDF MemoryStream. Each output comes
' either from its own parameters or from a supplied list that carries values.
Imports DataDynamics.ActiveReports
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.Parameters

Namespace Services


    Public Interface IControllerViewer

        ReadOnly Property ReportName As String

        Property SkipLabel As Integer

        ReadOnly Property OnDataSource As Object

        ReadOnly Property OnParameters As IList(Of IParameter)

        ReadOnly Property NeedDisplayParamter As Boolean

        Property ReportParameters As IList(Of IParameter)

        ReadOnly Property GroupDatafield As IList(Of String)

        ''' <summary>
        ''' This property is marked Default, so indexing the controller with a parameter name
        ''' returns that parameter's combo definition.
        ''' </summary>
        Default ReadOnly Property OnComboDefinition(parameterName As String) As IComboDefinition

        Function BuildReportForViewer() As ActiveReport

        Function BuildReportForViewer(reportParametersWithValue As IList(Of IParameter)) As ActiveReport

        Function ExportReportToPDF() As IO.MemoryStream

        Function ExportReportToPDF(reportParametersWithValue As IList(Of IParameter)) As IO.MemoryStream

    End Interface
End Namespace
