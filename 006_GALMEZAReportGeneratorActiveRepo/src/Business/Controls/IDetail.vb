' Declares the detail section settings: visibility, print width, whether it repeats to fill, and
' background colour.
Namespace Business.Controls

    Public Interface IDetail
        Inherits IPGControl

        Property Visible As YesNo

        Property PrintWidth As Single

        Property RepeatToFill As YesNo

        Property Backcolor As Drawing.Color

    End Interface
End Namespace
