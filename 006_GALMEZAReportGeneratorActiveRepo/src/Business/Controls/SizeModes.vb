' Chooses how an image fits its box: clipped at normal size, stretched, or zoomed.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum SizeModes
        <Description("Normal")>
        Clip
        <Description("Étirer")>
        Stretch
        <Description("Agrandi")>
        Zoom
    End Enum
End Namespace
