' Stand-in for Aspose.Pdf (paid, not served): the facades. Page count and info, concatenation,
' bookmarks (outlines), header and page-number stamps and signature removal hand on to PDFsharp;
' text extraction to PdfPig. Converting pages to TIFF needs a renderer no served package gives here.

Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Aspose.Pdf.Internal

Namespace Facades

    Public Enum FontStyle
        Courier = 0
        CourierBold = 1
        Helvetica = 4
        HelveticaBold = 5
        TimesRoman = 8
        TimesBold = 9
        TimesItalic = 10
        TimesBoldItalic = 11
        Symbol = 12
    End Enum

    Public Enum EncodingType
        Winansi = 0
        Cp1252 = 1
        Identity_h = 2
        Identity_v = 3
        Macroman = 4
    End Enum

    ''' <summary>Text with its colours, font and size, for stamps.</summary>
    Public Class FormattedText
        Public Sub New(text As String)
            Me.Text = text
        End Sub

        ''' <summary>The font is named as the callers name it: a FontStyle's name ("TimesBold", "Courier").</summary>
        Public Sub New(text As String, textColor As System.Drawing.Color, backColor As System.Drawing.Color, fontName As String, encoding As EncodingType, embed As Boolean, fontSize As Single)
            ' The backColor, encoding and embed arguments are ignored in this stub, unlike Aspose,
            ' which uses them for the text's background colour, its encoding and font embedding.
            Me.Text = text
            Me.TextColor = textColor
            Me.FontName = fontName
            Me.FontSize = fontSize
        End Sub

        Public Property Text As String
        Friend Property TextColor As System.Drawing.Color = System.Drawing.Color.Black
        Friend Property FontName As String = "TimesRoman"
        Public Property FontSize As Single = 12

        ''' <summary>The named font's TrueType match (Times: serif, Courier: monospace, else sans), bold and italic as named.</summary>
        Friend Function Font() As XFont
            SystemFontResolver.Install()
            Dim name = If(FontName, String.Empty)
            Dim family = If(name.StartsWith("Times"), "Serif", If(name.StartsWith("Courier"), "Mono", "Sans"))
            Return New XFont(family, Math.Max(FontSize, 1), If(name.Contains("Bold"), XFontStyleEx.Bold, XFontStyleEx.Regular) Or If(name.Contains("Italic"), XFontStyleEx.Italic, XFontStyleEx.Regular))
        End Function
    End Class

    ''' <summary>Base of the facades that work on a bound PDF.</summary>
    Public MustInherit Class Facade
        Implements IDisposable

        Friend Bytes As Byte()

        Public Sub BindPdf(fileName As String)
            Bytes = File.ReadAllBytes(fileName)
        End Sub

        Public Sub BindPdf(stream As Stream)
            Bytes = PdfFiles.ReadAll(stream)
        End Sub

        Public Sub BindPdf(document As Document)
            Bytes = document.ToBytes()
            Bound = document
        End Sub

        Friend Bound As Document

        Friend Shared Sub WriteTo(bytes As Byte(), stream As Stream)
            If stream.CanSeek Then
                stream.Position = 0
                stream.SetLength(0)
            End If
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush()
            If stream.CanSeek Then stream.Position = 0
        End Sub

        Public Overridable Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class PdfFileInfo
        Inherits Facade

        Public Sub New()
        End Sub

        Public Sub New(fileName As String)
            BindPdf(fileName)
        End Sub

        Public Sub New(stream As Stream)
            BindPdf(stream)
        End Sub

        Private Function Open() As PdfDocument
            Return PdfFiles.Open(Bytes, PdfDocumentOpenMode.Import)
        End Function

        Public ReadOnly Property NumberOfPages As Integer
            Get
                Using d = Open()
                    Return d.PageCount
                End Using
            End Get
        End Property

    End Class

    Public Class PdfFileEditor

        ''' <summary>Appends the pages of each input to one output (PDFsharp import).</summary>
        Private Shared Function Merge(inputs As IEnumerable(Of Byte())) As Byte()
            Using output As New PdfDocument()
                For Each pdfBytes In inputs
                    Using source = PdfFiles.Open(pdfBytes, PdfDocumentOpenMode.Import)
                        For Each page As PdfPage In source.Pages
                            output.AddPage(page)
                        Next
                    End Using
                Next
                Return PdfFiles.Save(output)
            End Using
        End Function

        Public Function Concatenate(inputFiles As String(), outputFile As String) As Boolean
            ' In this stub Concatenate either returns True or throws, unlike Aspose, whose
            ' Concatenate returns False when the merge fails unless it is set to throw.
            File.WriteAllBytes(outputFile, Merge(inputFiles.Select(Function(f) File.ReadAllBytes(f)).ToList()))
            Return True
        End Function

        Public Function Concatenate(firstInputFile As String, secInputFile As String, outputFile As String) As Boolean
            Return Concatenate({firstInputFile, secInputFile}, outputFile)
        End Function

        Public Function Concatenate(inputStreams As Stream(), outputStream As Stream) As Boolean
            Dim bytes = Merge(inputStreams.Select(Function(s) PdfFiles.ReadAll(s)).ToList())
            outputStream.Write(bytes, 0, bytes.Length)
            outputStream.Flush()
            Return True
        End Function

        Public Function Concatenate(firstInputStream As Stream, secInputStream As Stream, outputStream As Stream) As Boolean
            Return Concatenate({firstInputStream, secInputStream}, outputStream)
        End Function

    End Class

    Public Class Bookmark
        Public Property Title As String = String.Empty
        Public Property PageNumber As Integer
        Public Property Level As Integer = 1
        Public Property TitleColor As System.Drawing.Color = System.Drawing.Color.Black
        Public Property BoldFlag As Boolean
        Public Property Open As Boolean
        Public Property ChildItems As New Bookmarks()
    End Class

    Public Class Bookmarks
        Inherits List(Of Bookmark)
    End Class

    Public Class PdfBookmarkEditor
        Inherits Facade

        Private _doc As PdfDocument

        Private Function Doc() As PdfDocument
            If _doc Is Nothing Then _doc = PdfFiles.Open(Bytes, PdfDocumentOpenMode.Modify)
            Return _doc
        End Function

        Private Sub AddOutline(parent As PdfOutlineCollection, bookmark As Bookmark)
            Dim d = Doc()
            Dim style = If(bookmark.BoldFlag, PdfOutlineStyle.Bold, PdfOutlineStyle.Regular)
            Dim outline As PdfOutline
            If bookmark.PageNumber >= 1 AndAlso bookmark.PageNumber <= d.PageCount Then
                outline = parent.Add(If(bookmark.Title, String.Empty), d.Pages(bookmark.PageNumber - 1), bookmark.Open, style, XColor.FromArgb(bookmark.TitleColor.ToArgb()))
            Else
                ' A bookmark with no page (0) only groups its children.
                outline = New PdfOutline() With {.Title = If(bookmark.Title, String.Empty), .Style = style, .TextColor = XColor.FromArgb(bookmark.TitleColor.ToArgb())}
                parent.Add(outline)
            End If
            For Each child In bookmark.ChildItems
                AddOutline(outline.Outlines, child)
            Next
        End Sub

        Public Sub CreateBookmarks(bookmark As Bookmark)
            AddOutline(Doc().Outlines, bookmark)
        End Sub

        ''' <summary>One bookmark per page ("Page 1", "Page 2"...).</summary>
        Public Sub CreateBookmarks()
            Dim d = Doc()
            For i = 0 To d.PageCount - 1
                d.Outlines.Add("Page " & (i + 1).ToString(), d.Pages(i))
            Next
        End Sub

        Public Sub DeleteBookmarks()
            Doc().Outlines.Clear()
        End Sub

        Public Sub Save(fileName As String)
            File.WriteAllBytes(fileName, PdfFiles.Save(Doc()))
        End Sub

        Public Sub Save(stream As Stream)
            WriteTo(PdfFiles.Save(Doc()), stream)
        End Sub

        Public Overrides Sub Close()
            If _doc IsNot Nothing Then _doc.Dispose()
            _doc = Nothing
        End Sub
    End Class

    ''' <summary>Adds headers, footers and page numbers to each page.</summary>
    Public Class PdfFileStamp
        Inherits Facade

        Private ReadOnly _headers As New List(Of Tuple(Of FormattedText, Double))
        Private ReadOnly _footers As New List(Of Tuple(Of FormattedText, Double))
        Private ReadOnly _numbers As New List(Of FormattedText)
        Private _outputFile As String

        Public Sub New()
        End Sub

        Public Sub New(inputFile As String, outputFile As String)
            BindPdf(inputFile)
            _outputFile = outputFile
        End Sub

        Public Property StartingNumber As Integer = 1

        Public Sub AddHeader(text As FormattedText, topMargin As Single)
            _headers.Add(Tuple.Create(text, CDbl(topMargin)))
        End Sub

        Public Sub AddHeader(text As FormattedText, topMargin As Single, leftMargin As Single, rightMargin As Single)
            ' The left and right margins are ignored here, unlike Aspose, which keeps the header
            ' between them.
            AddHeader(text, topMargin)
        End Sub

        ''' <summary>Page number at the bottom centre; "#" in the text stands for the number.</summary>
        Public Sub AddPageNumber(text As FormattedText)
            _numbers.Add(text)
        End Sub

        Public Sub AddPageNumber(text As FormattedText, position As Integer)
            ' The position argument is ignored here, so the number always goes at the bottom
            ' centre, unlike Aspose, which places it where asked.
            _numbers.Add(text)
        End Sub

        Public Sub AddPageNumber(text As String)
            _numbers.Add(New FormattedText(text))
        End Sub

        Private Function Stamped() As Byte()
            Using d = PdfFiles.Open(Bytes, PdfDocumentOpenMode.Modify)
                For i = 0 To d.PageCount - 1
                    Dim page = d.Pages(i)
                    Using gfx = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                        Dim w = page.Width.Point, h = page.Height.Point
                        For Each hd In _headers
                            Dim f = hd.Item1.Font()
                            gfx.DrawString(hd.Item1.Text, f, New XSolidBrush(XColor.FromArgb(hd.Item1.TextColor.ToArgb())), New XRect(0, hd.Item2, w, f.GetHeight()), XStringFormats.TopCenter)
                        Next
                        For Each ft In _footers
                            Dim f = ft.Item1.Font()
                            gfx.DrawString(ft.Item1.Text, f, New XSolidBrush(XColor.FromArgb(ft.Item1.TextColor.ToArgb())), New XRect(0, h - ft.Item2 - f.GetHeight(), w, f.GetHeight()), XStringFormats.TopCenter)
                        Next
                        For Each n In _numbers
                            Dim f = n.Font()
                            Dim number = (StartingNumber + i).ToString()
                            Dim text = If(n.Text Is Nothing OrElse Not n.Text.Contains("#"), number, n.Text.Replace("#", number))
                            gfx.DrawString(text, f, New XSolidBrush(XColor.FromArgb(n.TextColor.ToArgb())), New XRect(0, h - 30 - f.GetHeight(), w, f.GetHeight()), XStringFormats.TopCenter)
                        Next
                    End Using
                Next
                Return PdfFiles.Save(d)
            End Using
        End Function

        Public Sub Save(fileName As String)
            File.WriteAllBytes(fileName, Stamped())
        End Sub

        Public Sub Save(stream As Stream)
            WriteTo(Stamped(), stream)
        End Sub

        Public Overrides Sub Close()
            If _outputFile IsNot Nothing AndAlso Bytes IsNot Nothing Then
                Save(_outputFile)
                _outputFile = Nothing
            End If
        End Sub
    End Class

    ''' <summary>The text of a PDF's pages (PdfPig).</summary>
    Public Class PdfExtractor
        Inherits Facade

        Private _text As String = String.Empty

        Public Property StartPage As Integer
        Public Property EndPage As Integer

        Public Sub ExtractText()
            Dim sb As New System.Text.StringBuilder()
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(Bytes)
                Dim first = If(StartPage > 0, StartPage, 1)
                Dim last = If(EndPage > 0, Math.Min(EndPage, pdf.NumberOfPages), pdf.NumberOfPages)
                For i = first To last
                    ' A page without text adds nothing, not even a line break.
                    Dim text = pdf.GetPage(i).Text
                    If text.Length > 0 Then sb.AppendLine(text)
                Next
            End Using
            _text = sb.ToString()
        End Sub

        Public Sub ExtractText(encoding As System.Text.Encoding)
            ' The encoding argument is ignored in this stub, unlike Aspose, which extracts the
            ' text in that encoding.
            ExtractText()
        End Sub

        Public Sub GetText(output As Stream)
            Dim bytes = System.Text.Encoding.Unicode.GetBytes(_text)
            output.Write(bytes, 0, bytes.Length)
            output.Flush()
        End Sub

        Public Sub GetText(fileName As String)
            File.WriteAllText(fileName, _text, System.Text.Encoding.Unicode)
        End Sub
    End Class

    Public Class PdfConverter
        Inherits Facade

        Public Property Resolution As Devices.Resolution

        ''' <summary>
        ''' The body is empty in this stub, unlike Aspose, where DoConvert prepares the pages for
        ''' conversion.
        ''' </summary>
        Public Sub DoConvert()
        End Sub

        Public Sub SaveAsTIFF(output As Stream)
            ' This stub always throws here, unlike Aspose, which renders the pages to a TIFF
            ' image.
            Throw New NotSupportedException("Rendering PDF pages to images is not available in this installation.")
        End Sub

        Public Sub SaveAsTIFF(output As Stream, settings As Devices.TiffSettings)
            SaveAsTIFF(output)
        End Sub
    End Class

    ''' <summary>Signature fields: removing one; signing needs a certificate and is done by PDFsharp's signer.</summary>
    Public Class PdfFileSignature
        Inherits Facade

        Public Sub New()
        End Sub

        Public Sub New(document As Document)
            BindPdf(document)
        End Sub

        Public Property SignatureAppearance As String

        ''' <summary>Removes the named signature field from the bound document.</summary>
        Public Sub RemoveSignature(signName As String)
            Dim field = Bound.Form.Fields.OfType(Of Forms.SignatureField)().FirstOrDefault(Function(f) f.FullName = signName)
            If field IsNot Nothing Then Bound.Form.RemoveField(field.Dict)
        End Sub

        Public Sub Sign(page As Integer, visible As Boolean, annotRect As System.Drawing.Rectangle, signature As Forms.PKCS7)
            ' Both Sign overloads always throw in this stub, unlike Aspose, which signs the
            ' document with the given certificate.
            Throw New NotSupportedException("Digital signing is not available in this installation.")
        End Sub

        Public Sub Sign(page As Integer, visible As Boolean, annotRect As Rectangle, signature As Forms.PKCS7)
            Throw New NotSupportedException("Digital signing is not available in this installation.")
        End Sub

        Public Sub Save(fileName As String)
            Bound.Save(fileName)
        End Sub

        Public Sub Save(stream As Stream)
            Bound.Save(stream)
        End Sub
    End Class

End Namespace
