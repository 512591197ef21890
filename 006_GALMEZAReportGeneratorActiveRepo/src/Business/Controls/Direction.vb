' Names four horizontal and vertical directions, each with a French Description text; the members
' take the implicit values 0 to 3 in declared order.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum Direction
        <Description("De gauche à droite")>
        LeftToRight
        <Description("De droite à gauche")>
        RightToLeft
        <Description("Du haut vers le bas")>
        TopToBottom
        <Description("Du bas vers le haut")>
        BottomToTop
    End Enum
End Namespace
