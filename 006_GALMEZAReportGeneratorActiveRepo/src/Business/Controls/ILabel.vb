' Declares a static text label with its text, a multiline switch and an integer Angle.
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface ILabel
        Inherits IPGControl

        Property Visible As YesNo

        Property Text As String

        Property Multiline As YesNo

        Property Angle As Integer

    End Interface
End Namespace
