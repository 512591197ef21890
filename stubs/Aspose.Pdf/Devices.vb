' Stand-in for Aspose.Pdf (paid, not served): page-to-image devices. No served package renders PDF
' pages under this runtime, so Process refuses.

Namespace Devices

    Public Class Resolution
        Public Sub New(value As Integer)
            X = value
            Y = value
        End Sub

        Public Sub New(x As Integer, y As Integer)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X As Integer
        Public Property Y As Integer
    End Class

    Public Enum CompressionType
        LZW = 0
        CCITT4 = 1
        CCITT3 = 2
        RLE = 3
        None = 4
    End Enum

    Public Enum ColorDepth
        [Default] = 0
        Format8bpp = 1
        Format4bpp = 2
        Format1bpp = 3
    End Enum

    Public Class TiffSettings
        Public Property Compression As CompressionType
        Public Property Depth As ColorDepth
        Public Property SkipBlankPages As Boolean
        Public Property Shape As Integer
    End Class

    Public Class PngDevice
        Public Sub New(resolution As Resolution)
            Me.Resolution = resolution
        End Sub

        Public ReadOnly Property Resolution As Resolution

        ''' <summary>
        ''' Aspose draws the page as an image into output, but this stub always throws.
        ''' </summary>
        Public Sub Process(page As Page, output As IO.Stream)
            Throw New NotSupportedException("Rendering PDF pages to images is not available in this installation.")
        End Sub
    End Class

End Namespace
