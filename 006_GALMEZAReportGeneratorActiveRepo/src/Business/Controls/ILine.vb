' Declares a line running from (X1, Y1) to (X2, Y2) with a colour, a dash style and a weight; all
' coordinates are Single values.
Namespace Business.Controls

    Public Interface ILine
        Inherits IPGControl

        Property Visible As YesNo

        Property X1 As Single

        Property X2 As Single

        Property Y1 As Single

        Property Y2 As Single

        Property LineColor As Drawing.Color

        Property LineStyle As LineStyle

        Property LineWeight As Single

    End Interface
End Namespace
