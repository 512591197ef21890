' Chooses the page-number text: x, total y, "Page x de y" or "x de y". The values are explicit and
' not in declared order: PageNumber is 1, PageCount is 2 and None is 5.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum PageNumberStyle
        <Description("Nombre total de page (y)")>
        PageCount = 2
        <Description("Numéro de la page (x)")>
        PageNumber = 1
        <Description("Page x de y")>
        PageNumberOfPageCount_1 = 3
        <Description("x de y")>
        PageNumberOfPageCount_2 = 4
        <Description("Aucun")>
        None = 5
    End Enum
End Namespace
