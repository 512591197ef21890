' Is the base that every control interface here inherits. It links a control to its ActiveReport,
' its parent object and its designer controller, and it carries the control's name and size.
' Centimetre and inch conversions are exposed as parameterised read-only properties.
Imports System.ComponentModel
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Services
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface IPGControl
        Property Report As ActiveReport
        Property Parent As Object

        Property Name As String

        Property Height As Single
        Property Width As Single

        ''' <summary>
        ''' This property is marked Default, so indexing an instance directly, as in control(2.54),
        ''' calls the cm-to-inch conversion; the overload with digitNumber adds a digit count.
        ''' </summary>
        Default ReadOnly Property ConvertCmToInche(valueInche As Single) As Single

        Default ReadOnly Property ConvertCmToInche(valueInche As Single, digitNumber As Integer) As Single

        ReadOnly Property ConvertIncheToCm(valueInche As Single) As Single

        ReadOnly Property ConvertIncheToCm(valueInche As Single, digitNumber As Integer) As Single

#Region "Override"
        Property ParentControllerDesigner As IControllerDesigner
#End Region


    End Interface
End Namespace
