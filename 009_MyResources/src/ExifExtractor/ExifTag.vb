Namespace GALMEZA.ExifExtractor

    ''' <summary>
    ''' One EXIF tag read from a picture: its numeric id (the EXIF/GDI+ property id), its name and
    ''' description from the PropertyName and PropertyDescription resources, and its value as text.
    ''' </summary>
    Public Class ExifTag

        Public Property Id As Integer

        Public Property Name As String

        Public Property Description As String

        Public Property Value As String

    End Class

End Namespace
