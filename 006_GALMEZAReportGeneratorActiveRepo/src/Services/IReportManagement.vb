' Exposes label layout values as read-only properties: the column count, the line count, and the
' column direction as a plain Integer.
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.Controls

Namespace Services

    Public Interface IReportManagement

#Region "Properties"

        ReadOnly Property GetColumnCount As Integer

        ReadOnly Property GetLineCount As Integer

        ReadOnly Property GetColumnDirection As Integer

#End Region

    End Interface
End Namespace
