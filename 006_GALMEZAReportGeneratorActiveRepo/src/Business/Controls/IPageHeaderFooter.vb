' Declares the visibility and background colour of a page header or footer section.
Namespace Business.Controls

    Public Interface IPageHeaderFooter
        Inherits IPGControl

        Property Visible As YesNo

        Property Backcolor As Drawing.Color

    End Interface
End Namespace
