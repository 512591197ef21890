' Names five anchor points for an image inside its box, with implicit values 0 to 4; unlike
' Alignment, it has no edge-middle or top and bottom centre positions.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum PictureAlignment
        <Description("En haut à gauche")>
        TopLeft
        <Description("En haut à droite")>
        TopRight
        <Description("Au centre")>
        Center
        <Description("En bas à gauche")>
        BottomLeft
        <Description("En bas à droite")>
        BottomRight
    End Enum
End Namespace
