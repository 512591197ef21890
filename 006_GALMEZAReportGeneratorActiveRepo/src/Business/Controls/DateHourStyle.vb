' Picks which run-date format, if any, a date control shows; each member's Description spells out
' its format pattern.
Imports System.ComponentModel

Namespace Business.Controls

    Public Enum DateHourStyle
        <Description("Aucun")>
        None = 10
        <Description("Date du jour (dd-MM-yyyy)")>
        RunDateTime1 = 1
        <Description("Date du jour (dd-MM-yyyy HH:mm)")>
        RunDateTime2
        <Description("Date du jour (dd-MM-yyyy HH:mm ss)")>
        RunDateTime3
        <Description("Date du jour (MM-dd-yyyy)")>
        RunDateTime4
        <Description("Date du jour (MM-dd-yyyy HH:mm)")>
        RunDateTime5
        <Description("Date du jour (MM-dd-yyyy HH:mm ss)")>
        RunDateTime6
        <Description("Date du jour (dd MMM yyyy)")>
        RunDateTime7
        <Description("Date du jour (dd MMM yyyy HH:mm)")>
        RunDateTime8
        <Description("Date du jour (dd MMM yyyy HH:mm ss)")>
        RunDateTime9
    End Enum
End Namespace
