' Declares a shape control whose Style picks a ShapeType, along with a rounding radius and an
' outline colour, style and weight.
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface IShape
        Inherits IPGControl

        Property Visible As YesNo

        Property Style As ShapeType

        Property RoundingRadius As Single

        Property LineColor As Drawing.Color

        Property LineStyle As LineStyle

        Property LineWeight As Single

    End Interface
End Namespace
