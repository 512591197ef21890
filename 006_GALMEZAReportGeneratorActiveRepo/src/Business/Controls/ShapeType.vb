' Names three shape kinds: rectangle, ellipse and rounded rectangle, with the values 0 to 2.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum ShapeType
        <Description("Rectangle")>
        Rectangle
        <Description("Ovale")>
        Ellipse
        <Description("Rectangle avec coin arrondi")>
        RoundRect
    End Enum
End Namespace
