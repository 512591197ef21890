' Declares a report parameter control that adds only a string Type.
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.Parameters

Namespace Business.Controls

    Public Interface IParamter
        Inherits IPGControl

        Property Type As String

    End Interface
End Namespace
