' Names the styles for lines and outlines, from Transparent through dash-dot-dot, with French
' Description texts; the values run from 0 to 5 in declared order, so Transparent is 0.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum LineStyle
        <Description("Transparent")>
        Transparent
        <Description("Pleine")>
        Solid
        <Description("Tiret")>
        Dash
        <Description("Point")>
        Dot
        <Description("Tiret, point")>
        DashDot
        <Description("Tiret, point, point")>
        DashDotDot
    End Enum
End Namespace
