' Names where a page break goes around a section. None is 0 and Before is 1, then After and
' BeforeAfter follow implicitly as 2 and 3.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum NewPage
        <Description("Avant")>
        Before = 1
        <Description("Après")>
        After
        <Description("Avant et après")>
        BeforeAfter
        <Description("Aucune")>
        None = 0
    End Enum
End Namespace
