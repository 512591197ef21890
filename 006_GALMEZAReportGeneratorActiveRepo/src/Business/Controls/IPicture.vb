' Declares an image control with a bound DataField, a fixed Image and a Title, and with settings
' for how the picture is sized and aligned inside its box.
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface IPicture
        Inherits IPGControl

        Property Visible As YesNo

        Property DataField As String

        Property Title As String

        Property SizeMode As SizeModes

        Property Image As Drawing.Image

        Property PictureAlignment As PictureAlignment

    End Interface
End Namespace
