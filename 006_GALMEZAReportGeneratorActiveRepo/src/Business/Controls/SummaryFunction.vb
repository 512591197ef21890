' Names the aggregate a summary text box uses. None is -1, which leaves Sum through Max at the
' values 0 to 4.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum SummaryFunction
        <Description("Aucune")>
        None = -1
        <Description("Somme")>
        Sum = 0
        <Description("Moyenne")>
        Avg = 1
        <Description("Nombre d'enregistrement")>
        Count = 2
        <Description("Minimum")>
        Min = 3
        <Description("Maximum")>
        Max = 4
    End Enum
End Namespace
