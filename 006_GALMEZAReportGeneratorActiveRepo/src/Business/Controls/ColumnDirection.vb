' Chooses the fill order of repeated items: down each column first, or across each row first.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum ColumnDirection
        <Description("Colonne par colonne")>
        DownAcross
        <Description("Ligne par ligne")>
        AcrossDown
    End Enum
End Namespace
