' Declares a check box control's bound field, caption, checked state and box position, with Yes/No
' flags typed as the YesNo enum.
Namespace Business.Controls

    Public Interface ICheckBox
        Inherits IPGControl

        Property Visible As YesNo

        Property DataField As String

        Property Text As String

        Property Checked As YesNo

        Property CheckAlignment As Alignment

    End Interface
End Namespace
