' Sets whether a group header repeats on pages; All is explicitly 3, not 1.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum StyleRepeat
        <Description("Aucun")>
        None = 0
        <Description("Toutes les pages")>
        All = 3
    End Enum
End Namespace
