' Chooses where a control's caption text goes: no text, above the control or below it.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum CaptionPosition
        <Description("Aucun texte")>
        None
        <Description("Au dessus")>
        Above
        <Description("En dessous")>
        Below
    End Enum
End Namespace
