' Declares the report header's visibility, page-break placement and background colour.
Namespace Business.Controls

    Public Interface IReportHeader
        Inherits IPGControl

        Property Visible As YesNo

        Property NewPage As NewPage

        Property Backcolor As Drawing.Color

    End Interface
End Namespace
