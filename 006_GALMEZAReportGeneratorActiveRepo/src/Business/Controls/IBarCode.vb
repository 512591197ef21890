' Declares the editable properties of a barcode control on top of the shared IPGControl members;
' its Yes/No switches such as Visible and AutoSize use the YesNo enum rather than Boolean.
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface IBarCode
        Inherits IPGControl

        Property Visible As YesNo

        Property DataField As String

        Property Style As BarCodeStyle

        Property AutoSize As YesNo

        Property BarWidth As Single

        Property Text As String

        Property TextPosition As CaptionPosition

        Property Direction As Direction

    End Interface
End Namespace
