' Declares the report footer's visibility, page-break placement, background colour and whether it
' prints at the page bottom.
Namespace Business.Controls

    Public Interface IReportFooter
        Inherits IPGControl

        Property Visible As YesNo

        Property NewPage As NewPage

        Property Backcolor As Drawing.Color

        Property PrintAtBottom As YesNo

    End Interface
End Namespace
