' Declares a page-break control whose only setting of its own is Visible.
Namespace Business.Controls

    Public Interface IPageBreak
        Inherits IPGControl

        Property Visible As YesNo

    End Interface
End Namespace
