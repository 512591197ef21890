' Declares a control that shows page-number text in a PageNumberStyle format.
Namespace Business.Controls

    Public Interface IPageNumber
        Inherits IPGControl

        Property Visible As YesNo

        Property Style As PageNumberStyle

    End Interface
End Namespace
