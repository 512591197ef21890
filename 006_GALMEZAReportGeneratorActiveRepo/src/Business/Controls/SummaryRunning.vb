' Chooses whether a running summary resets for each group or runs over the whole report.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum SummaryRunning
        <Description("Aucun")>
        None = 0
        <Description("Par groupe")>
        Group
        <Description("Sur tout le rapport")>
        All
    End Enum
End Namespace
