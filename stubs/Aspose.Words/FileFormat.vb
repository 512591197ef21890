' Stand-in for Aspose.Words (paid, not served): file formats, format detection and the password
' exception. Detection reads the file's signature; encryption is found by the shared OfficePackage.

Imports Aspose.Words.Internal

Friend Enum LoadFormat
    Auto = 0
    Doc = 10
    Dot = 11
    Docx = 20
    Docm = 21
    Dotx = 22
    Rtf = 30
    Html = 50
    Text = 62
    Unknown = 255
End Enum

Public Enum SaveFormat
    Unknown = 0
    Doc = 10
    Dot = 11
    Docx = 20
    Docm = 21
    Rtf = 30
    Html = 50
    Text = 70
    Pdf = 40
End Enum

Public Class FileFormatInfo
    Friend Property LoadFormat As LoadFormat
    Public Property IsEncrypted As Boolean
End Class

Public NotInheritable Class FileFormatUtil

    Private Sub New()
    End Sub

    Public Shared Function DetectFileFormat(stream As IO.Stream) As FileFormatInfo
        Dim start As Long = If(stream.CanSeek, stream.Position, 0)
        Dim bytes = OfficePackage.ReadAll(stream)
        If stream.CanSeek Then stream.Position = start
        Return Detect(bytes)
    End Function

    Public Shared Function DetectFileFormat(fileName As String) As FileFormatInfo
        Return Detect(IO.File.ReadAllBytes(fileName))
    End Function

    Friend Shared Function Detect(bytes As Byte()) As FileFormatInfo
        Dim info As New FileFormatInfo With {.LoadFormat = LoadFormat.Unknown}
        Select Case OfficePackage.Container(bytes)
            Case OfficeContainer.Zip
                ' Every ZIP package is reported as Docx in this stub, even a macro-enabled
                ' document or a template, which Aspose.Words reports as Docm, Dotx or Dotm.
                info.LoadFormat = LoadFormat.Docx
            Case OfficeContainer.Ole2
                info.LoadFormat = LoadFormat.Doc
                info.IsEncrypted = OfficePackage.IsEncrypted(bytes)
            Case Else
                Dim head = Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(bytes.Length, 512)).TrimStart()
                If head.StartsWith("{\rtf") Then
                    info.LoadFormat = LoadFormat.Rtf
                ElseIf head.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 OrElse head.StartsWith("<!DOCTYPE", StringComparison.OrdinalIgnoreCase) OrElse
                       (head.StartsWith("<") AndAlso Text.RegularExpressions.Regex.IsMatch(head, "<(body|p|div|span|table|br|h[1-6]|b|i|u|ul|ol|font)\b", Text.RegularExpressions.RegexOptions.IgnoreCase)) Then
                    info.LoadFormat = LoadFormat.Html
                Else
                    info.LoadFormat = LoadFormat.Text
                End If
        End Select
        Return info
    End Function

End Class

Public Class IncorrectPasswordException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
