' Is a Boolean-like choice with French labels, where Oui is 1 and Non is 0.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum YesNo
        <Description("Oui")>
        Oui = 1
        <Description("Non")>
        Non = 0
    End Enum
End Namespace
