' Declares a group header: the DataField it groups on, its page breaks, whether it repeats on
' every page, and its background colour.
Namespace Business.Controls

    Public Interface IGroupHeader
        Inherits IPGControl

        Property Visible As YesNo

        Property DataField As String

        Property NewPage As NewPage

        Property RepeatStyle As StyleRepeat

        Property Backcolor As Drawing.Color

    End Interface
End Namespace
