Namespace GALMEZA.ExifExtractor

    ''' <summary>
    ''' One EXIF tag read from a picture: its numeric id (the EXIF/GDI+ property id), its name and
    ''' description from the PropertyName and PropertyDescription resources, and its value as text.
    ''' </summary>
    Public Class ExifTag

        Public Property Id As Integer

        ''' <summary>Resource key of the tag (GDI+ PropertyTag name), e.g. "EquipMake".</summary>
        Public Property Key As String

        Public Property Name As String

        Public Property Description As String

        Public Property Value As String

        Public Overrides Function ToString() As String
            Return Name & " : " & Value
        End Function

    End Class

End Namespace
