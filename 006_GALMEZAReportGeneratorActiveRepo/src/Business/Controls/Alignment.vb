' Lists nine anchor positions, each tagged with a French Description text. The values are distinct
' powers of two: the top row is 1 to 4, the middle row is 16 to 64 and the bottom row is 256 to
' 1024.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum Alignment
        <Description("En bas au centre")>
        BottomCenter = 512
        <Description("En bas à gauche")>
        BottomLeft = 256
        <Description("En bas à droite")>
        BottomRight = 1024
        <Description("Au centre")>
        MiddleCenter = 32
        <Description("Au milieu à gauche")>
        MiddleLeft = 16
        <Description("Au milieu à droite")>
        MiddleRight = 64
        <Description("En haut au centre")>
        TopCenter = 2
        <Description("En haut à gauche")>
        TopLeft = 1
        <Description("En haut à droite")>
        TopRight = 4
    End Enum
End Namespace
