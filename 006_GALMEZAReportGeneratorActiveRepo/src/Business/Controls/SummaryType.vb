' Chooses which total a summary produces: a grand total, a page total or a group subtotal. None is
' 0, and the other three take 1 to 3.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum SummaryType
        <Description("Aucun")>
        None = 0
        <Description("Grand total")>
        GrandTotal = 1
        <Description("Total par page")>
        PageTotal
        <Description("Sous total par groupe")>
        SubTotal
    End Enum
End Namespace
