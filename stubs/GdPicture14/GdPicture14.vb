' Stand-in for GdPicture14 (a paid PDF/OCR toolkit that no registry serves), with only the members that
' part 013 calls (ObjectFacade.AddOcrVersion). No licence can be had here: LicenseManager.RegisterKEY
' never registers a key, and every PDF/OCR call answers GdPictureStatus.LicenseError and does nothing,
' so the OCR gate stays shut.

Public Enum GdPictureStatus
    OK = 0
    LicenseError = 1
End Enum

Public Class LicenseManager

    ''' <summary>Never registers: no key is accepted by this stand-in.</summary>
    Public Function RegisterKEY(ByVal key As String) As Boolean
        Return False
    End Function

End Class

Public Class GdPicturePDF
    Implements IDisposable

    Public Function LoadFromStream(ByVal stream As IO.Stream, ByVal ownStream As Boolean) As GdPictureStatus
        Return GdPictureStatus.LicenseError
    End Function

    Public Function GetPageCount() As Integer
        Return 0
    End Function

    Public Function SelectPage(ByVal page As Integer) As GdPictureStatus
        Return GdPictureStatus.LicenseError
    End Function

    Public Function OcrPage(ByVal dictionary As String, ByVal dictionaryPath As String, ByVal charWhiteList As String, ByVal resolution As Integer) As GdPictureStatus
        Return GdPictureStatus.LicenseError
    End Function

    Public Function SaveToFile(ByVal path As String, ByVal includeAlreadySaved As Boolean) As GdPictureStatus
        Return GdPictureStatus.LicenseError
    End Function

    Public Function CloseDocument() As GdPictureStatus
        Return GdPictureStatus.LicenseError
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
