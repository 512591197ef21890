' Declares a control that shows the run date in a chosen DateHourStyle.
Namespace Business.Controls

    Public Interface IDateHours
        Inherits IPGControl

        Property Visible As YesNo

        Property Style As DateHourStyle

    End Interface
End Namespace
