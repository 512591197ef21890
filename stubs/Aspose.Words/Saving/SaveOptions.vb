' Stand-in for Aspose.Words (paid, not served): save options (the format only).

Namespace Saving

    Public Class SaveOptions
        Public Property SaveFormat As SaveFormat

        Public Shared Function CreateSaveOptions(saveFormat As SaveFormat) As SaveOptions
            Return New SaveOptions With {.SaveFormat = saveFormat}
        End Function
    End Class

    Public Class PdfSaveOptions
        Inherits SaveOptions
        Public Sub New()
            SaveFormat = SaveFormat.Pdf
        End Sub
    End Class

    Public Class OoxmlSaveOptions
        Inherits SaveOptions
        Public Sub New()
            SaveFormat = SaveFormat.Docx
        End Sub
        Public Sub New(format As SaveFormat)
            SaveFormat = format
        End Sub
    End Class

End Namespace
