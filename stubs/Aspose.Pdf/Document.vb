' Stand-in for Aspose.Pdf (paid, not served): PDF documents, pages and their content. Reading,
' writing and page content hand on to PDFsharp; new pages' paragraphs (text, images) are drawn with
' PDFsharp when the document is saved (GIF and TIFF images read through System.Drawing, a page per
' TIFF frame). PDF/A conversion and page rendering to images are not done by any served package:
' Convert reports failure, the devices refuse. License.SetLicense always refuses: no licence can be
' had here.

Imports System.IO
Imports System.Drawing.Imaging
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf.IO
Imports Aspose.Pdf.Internal

Public Class License
    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub

    Public Sub SetLicense(stream As Stream)
        Throw New InvalidOperationException("No Aspose licence is available (stand-in).")
    End Sub
End Class

''' <summary>
''' Friend here, so callers can catch it only as a plain Exception, whereas Aspose's
''' InvalidPdfFileFormatException is public.
''' </summary>
Friend Class InvalidPdfFileFormatException
    Inherits Exception
    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class

Public Enum PdfFormat
    PDF_A_1A = 0
    PDF_A_1B = 1
    PDF_A_2A = 2
    PDF_A_2B = 3
    PDF_A_3A = 4
    PDF_A_3B = 5
    v_1_4 = 10
    v_1_7 = 13
    PDF = 20
End Enum

Public Enum ConvertErrorAction
    Delete = 0
    None = 1
End Enum

''' <summary>Opens PDF files with PDFsharp.</summary>
Friend NotInheritable Class PdfFiles
    Private Sub New()
    End Sub

    Public Shared Function ReadAll(stream As Stream) As Byte()
        If stream.CanSeek Then stream.Position = 0
        Dim ms As New MemoryStream()
        stream.CopyTo(ms)
        Return ms.ToArray()
    End Function

    Public Shared Function Open(bytes As Byte(), mode As PdfDocumentOpenMode) As PdfSharp.Pdf.PdfDocument
        Try
            Return PdfReader.Open(New MemoryStream(bytes), mode)
        Catch ex As Exception
            Throw New InvalidPdfFileFormatException("The file is not a valid PDF: " & ex.Message, ex)
        End Try
    End Function

    Public Shared Function Save(doc As PdfSharp.Pdf.PdfDocument) As Byte()
        Using ms As New MemoryStream()
            doc.Save(ms, False)
            Return ms.ToArray()
        End Using
    End Function
End Class

Public Class Document
    Implements IDisposable

    Friend Inner As PdfSharp.Pdf.PdfDocument
    Private ReadOnly _pages As PageCollection
    Private ReadOnly _info As DocumentInfo

    ''' <summary>An empty document.</summary>
    Public Sub New()
        Inner = New PdfSharp.Pdf.PdfDocument()
        _pages = New PageCollection(Me)
        _info = New DocumentInfo(Me)
    End Sub

    Public Sub New(fileName As String)
        Me.New(File.ReadAllBytes(fileName))
    End Sub

    Public Sub New(stream As Stream)
        Me.New(PdfFiles.ReadAll(stream))
    End Sub

    Friend Sub New(bytes As Byte())
        Inner = PdfFiles.Open(bytes, PdfDocumentOpenMode.Modify)
        ' PDFsharp dates a document opened for modification with the time of opening: the file's own date is put back.
        Using original = PdfFiles.Open(bytes, PdfDocumentOpenMode.Import)
            Dim modDate = original.Info.Elements.GetString("/ModDate")
            If modDate.Length > 0 Then Inner.Info.Elements.SetString("/ModDate", modDate) Else Inner.Info.Elements.Remove("/ModDate")
        End Using
        _pages = New PageCollection(Me)
        For Each p As PdfSharp.Pdf.PdfPage In Inner.Pages
            _pages.Items.Add(New Page(Me, p))
        Next
        _info = New DocumentInfo(Me)
    End Sub

    Public ReadOnly Property Pages As PageCollection
        Get
            Return _pages
        End Get
    End Property

    Public ReadOnly Property Info As DocumentInfo
        Get
            Return _info
        End Get
    End Property

    Public ReadOnly Property Form As Forms.Form
        Get
            Return New Forms.Form(Me)
        End Get
    End Property

    Friend Sub DrawPending()
        For Each p In _pages.Items
            p.DrawParagraphs()
        Next
    End Sub

    Friend Function ToBytes() As Byte()
        DrawPending()
        If Inner.PageCount = 0 Then Inner.AddPage()
        Return PdfFiles.Save(Inner)
    End Function

    Public Sub Save(fileName As String)
        File.WriteAllBytes(fileName, ToBytes())
    End Sub

    Public Sub Save(stream As Stream)
        Dim bytes = ToBytes()
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Public Sub Save(fileName As String, format As SaveFormat)
        ' The format argument is ignored and a PDF is always written, whereas Aspose saves in the
        ' format given.
        Save(fileName)
    End Sub

    ''' <summary>PDF/A conversion: no served package makes PDF/A, so nothing is converted and False is returned.</summary>
    Public Function Convert(outputLogFileName As String, format As PdfFormat, action As ConvertErrorAction) As Boolean
        File.WriteAllText(outputLogFileName, "PDF/A conversion (" & format.ToString() & ") is not available in this installation." & Environment.NewLine)
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub

End Class

Public Enum SaveFormat
    Pdf = 0
End Enum

''' <summary>Title, author, subject, keywords and dates of a PDF (its Info dictionary).</summary>
Public Class DocumentInfo

    Private ReadOnly _doc As Document

    Public Sub New(document As Document)
        _doc = document
    End Sub

    Private ReadOnly Property Inner As PdfSharp.Pdf.PdfDocumentInformation
        Get
            Return _doc.Inner.Info
        End Get
    End Property

    Public Property Title As String
        Get
            Return Inner.Title
        End Get
        Set(value As String)
            Inner.Title = If(value, String.Empty)
        End Set
    End Property

    Public Property Author As String
        Get
            Return Inner.Author
        End Get
        Set(value As String)
            Inner.Author = If(value, String.Empty)
        End Set
    End Property

    Public Property Subject As String
        Get
            Return Inner.Subject
        End Get
        Set(value As String)
            Inner.Subject = If(value, String.Empty)
        End Set
    End Property

    Public Property Keywords As String
        Get
            Return Inner.Keywords
        End Get
        Set(value As String)
            Inner.Keywords = If(value, String.Empty)
        End Set
    End Property

    Public Property Creator As String
        Get
            Return Inner.Creator
        End Get
        Set(value As String)
            Inner.Creator = If(value, String.Empty)
        End Set
    End Property

    Public Property CreationDate As DateTime
        Get
            Return Inner.CreationDate
        End Get
        Set(value As DateTime)
            Inner.CreationDate = value
        End Set
    End Property

    Public Property ModDate As DateTime
        Get
            Return Inner.ModificationDate
        End Get
        Set(value As DateTime)
            Inner.ModificationDate = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Inner.Elements.Count
        End Get
    End Property

End Class

''' <summary>The pages of a document, numbered from 1 as in Aspose.</summary>
Public Class PageCollection
    Implements IEnumerable(Of Page)

    Private ReadOnly _doc As Document
    Friend ReadOnly Items As New List(Of Page)

    Friend Sub New(doc As Document)
        _doc = doc
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Page
        Get
            Return Items(index - 1)
        End Get
    End Property

    Public Function Add() As Page
        Dim p As New Page(_doc, _doc.Inner.AddPage())
        p.Inner.Width = XUnit.FromPoint(595)
        p.Inner.Height = XUnit.FromPoint(842)
        Items.Add(p)
        Return p
    End Function

    Public Sub Delete(index As Integer)
        _doc.Inner.Pages.RemoveAt(index - 1)
        Items.RemoveAt(index - 1)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

End Class

Public Class Rectangle
    Public Sub New(llx As Double, lly As Double, urx As Double, ury As Double)
        Me.LLX = llx
        Me.LLY = lly
        Me.URX = urx
        Me.URY = ury
    End Sub

    Public Property LLX As Double
    Public Property LLY As Double
    Public Property URX As Double
    Public Property URY As Double

    Public ReadOnly Property Width As Double
        Get
            Return URX - LLX
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return URY - LLY
        End Get
    End Property
End Class

Public Class MarginInfo
    Public Property Top As Double
    Public Property Bottom As Double
    Public Property Left As Double
    Public Property Right As Double

    Public Sub New()
    End Sub

    Public Sub New(left As Double, bottom As Double, right As Double, top As Double)
        Me.Left = left
        Me.Bottom = bottom
        Me.Right = right
        Me.Top = top
    End Sub
End Class

Public Class PageInfo
    Private ReadOnly _page As Page

    Friend Sub New(page As Page)
        _page = page
    End Sub

    Public Property Margin As New MarginInfo(72, 72, 72, 72)

    Public Property Width As Double
        Get
            Return _page.Inner.Width.Point
        End Get
        Set(value As Double)
            _page.Inner.Width = XUnit.FromPoint(value)
        End Set
    End Property

    Public Property Height As Double
        Get
            Return _page.Inner.Height.Point
        End Get
        Set(value As Double)
            _page.Inner.Height = XUnit.FromPoint(value)
        End Set
    End Property

    Public Property IsLandscape As Boolean
        Get
            Return Width > Height
        End Get
        Set(value As Boolean)
            If value <> IsLandscape Then
                Dim w = Width
                Width = Height
                Height = w
            End If
        End Set
    End Property
End Class

Public Class Page

    Friend ReadOnly Inner As PdfSharp.Pdf.PdfPage
    Private ReadOnly _doc As Document
    Private ReadOnly _info As PageInfo
    Private ReadOnly _paragraphs As New Paragraphs()
    Private ReadOnly _stamps As New List(Of ImageStamp)

    Friend Sub New(doc As Document, inner As PdfSharp.Pdf.PdfPage)
        _doc = doc
        Me.Inner = inner
        _info = New PageInfo(Me)
    End Sub

    Public ReadOnly Property PageInfo As PageInfo
        Get
            Return _info
        End Get
    End Property

    Public ReadOnly Property Paragraphs As Paragraphs
        Get
            Return _paragraphs
        End Get
    End Property

    Public ReadOnly Property Rect As Rectangle
        Get
            Return New Rectangle(0, 0, Inner.Width.Point, Inner.Height.Point)
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return _doc.Pages.Items.IndexOf(Me) + 1
        End Get
    End Property

    Public Sub AddStamp(stamp As ImageStamp)
        _stamps.Add(stamp)
    End Sub

    ''' <summary>Draws the added paragraphs (text flowing within the margins, images) and stamps.</summary>
    Friend Sub DrawParagraphs()
        If _paragraphs.Items.Count = 0 AndAlso _stamps.Count = 0 Then Return
        SystemFontResolver.Install()
        Using gfx = XGraphics.FromPdfPage(Inner, XGraphicsPdfPageOptions.Append)
            Dim m = _info.Margin
            Dim y = m.Top
            Dim width = _info.Width - m.Left - m.Right
            For Each item In _paragraphs.Items
                If TypeOf item Is Image Then
                    Dim img = DirectCast(item, Image)
                    Dim frames = img.Frames()
                    For f = 0 To frames.Count - 1
                        ' Each further frame (of a multi-page TIFF) gets a page of its own after this one.
                        Dim page = Inner
                        If f > 0 Then
                            page = _doc.Inner.Pages.Insert(_doc.Inner.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().ToList().IndexOf(Inner) + f)
                            page.Width = Inner.Width
                            page.Height = Inner.Height
                            y = m.Top
                        End If
                        Using ms As New MemoryStream(frames(f)), x = XImage.FromStream(ms), extra = If(f = 0, Nothing, XGraphics.FromPdfPage(page))
                            Dim w = If(img.FixWidth > 0, img.FixWidth, Math.Min(x.PointWidth, width))
                            Dim h = If(img.FixHeight > 0, img.FixHeight, x.PointHeight * (w / Math.Max(x.PointWidth, 1)))
                            Call If(extra, gfx).DrawImage(x, m.Left + img.Margin.Left, y + img.Margin.Top, w, h)
                            ' An image is never moved to a new page when y passes the bottom
                            ' margin, whereas Aspose puts a paragraph that does not fit on the
                            ' next page.
                            y += h + img.Margin.Top + img.Margin.Bottom
                        End Using
                    Next
                ElseIf TypeOf item Is Text.TextFragment Then
                    Dim t = DirectCast(item, Text.TextFragment)
                    Dim font As New XFont("Sans", t.TextState.FontSize, XFontStyleEx.Regular)
                    Dim lh = font.GetHeight() * 1.15
                    For Each line In t.Text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                        ' Lines below the bottom margin are dropped, together with the rest of
                        ' this fragment, whereas Aspose carries text that does not fit onto a new
                        ' page.
                        If y + lh > _info.Height - m.Bottom Then Exit For
                        ' Each line is drawn as one run with no wrapping at the margin width,
                        ' whereas Aspose wraps text within the page margins.
                        gfx.DrawString(line.Replace(vbTab, "    "), font, XBrushes.Black, New XPoint(m.Left, y + font.GetHeight() * 0.8))
                        y += lh
                    Next
                End If
            Next
            For Each s In _stamps
                Dim data = s.Data()
                Using ms As New MemoryStream(data)
                    Using x = XImage.FromStream(ms)
                        Dim w = If(s.Width > 0, s.Width, x.PointWidth), h = If(s.Height > 0, s.Height, x.PointHeight)
                        ' Stamp positions are measured from the bottom-left corner, as in PDF.
                        gfx.DrawImage(x, s.XIndent, _info.Height - s.YIndent - h, w, h)
                    End Using
                End Using
            Next
        End Using
        _paragraphs.Items.Clear()
        _stamps.Clear()
    End Sub

End Class

Public Class Paragraphs
    Friend ReadOnly Items As New List(Of BaseParagraph)

    Public Sub Add(paragraph As BaseParagraph)
        Items.Add(paragraph)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
End Class

Public MustInherit Class BaseParagraph
    Public Property Margin As New MarginInfo()
End Class

Public Class Image
    Inherits BaseParagraph

    Public Property ImageStream As Stream
    Public Property File As String
    Public Property FixWidth As Double
    Public Property FixHeight As Double

    Friend Function Data() As Byte()
        If ImageStream IsNot Nothing Then Return PdfFiles.ReadAll(ImageStream)
        If Not String.IsNullOrEmpty(File) Then Return IO.File.ReadAllBytes(File)
        Return Nothing
    End Function

    ''' <summary>The image to draw, one per frame: a GIF or TIFF (which PDFsharp does not read) as PNG through System.Drawing, each page of a TIFF; other formats as they are.</summary>
    Friend Function Frames() As List(Of Byte())
        Dim bytes = Data()
        If bytes Is Nothing Then Return New List(Of Byte())
        ' Told apart by their first bytes (GIF8, II*0, MM0*), so other images are not decoded here.
        Dim head = System.Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(4, bytes.Length))
        Dim tiff = head = "II*" & ChrW(0) OrElse head = "MM" & ChrW(0) & "*"
        If Not tiff AndAlso Not head.StartsWith("GIF8") Then Return New List(Of Byte()) From {bytes}
        Using bmp As New System.Drawing.Bitmap(New MemoryStream(bytes))
            Return Enumerable.Range(0, If(tiff, bmp.GetFrameCount(FrameDimension.Page), 1)).Select(
                Function(i)
                    If i > 0 Then bmp.SelectActiveFrame(FrameDimension.Page, i)
                    Using png As New MemoryStream()
                        bmp.Save(png, ImageFormat.Png)
                        Return png.ToArray()
                    End Using
                End Function).ToList()
        End Using
    End Function
End Class

Public Class ImageStamp
    Public Sub New(stream As Stream)
        _data = PdfFiles.ReadAll(stream)
    End Sub

    Public Sub New(fileName As String)
        _data = IO.File.ReadAllBytes(fileName)
    End Sub

    Private ReadOnly _data As Byte()

    Friend Function Data() As Byte()
        Return _data
    End Function

    Public Property XIndent As Double
    Public Property YIndent As Double
    Public Property Width As Double
    Public Property Height As Double
End Class

''' <summary>A colour (for bookmark titles and stamps).</summary>
Public Class Color
    Private Sub New(c As System.Drawing.Color)
        Value = c
    End Sub

    Friend ReadOnly Value As System.Drawing.Color

    Public Shared Function FromArgb(r As Integer, g As Integer, b As Integer) As Color
        Return New Color(System.Drawing.Color.FromArgb(r, g, b))
    End Function

    Public Shared Function FromArgb(a As Integer, r As Integer, g As Integer, b As Integer) As Color
        Return New Color(System.Drawing.Color.FromArgb(a, r, g, b))
    End Function

    Public Shared ReadOnly Property Black As Color
        Get
            Return New Color(System.Drawing.Color.Black)
        End Get
    End Property

    Public Shared Widening Operator CType(c As Color) As System.Drawing.Color
        Return c.Value
    End Operator

    Public Shared Widening Operator CType(c As System.Drawing.Color) As Color
        Return New Color(c)
    End Operator
End Class

Namespace Text

    Friend Class TextState
        Public Property FontSize As Single = 11
    End Class

    Public Class TextFragment
        Inherits BaseParagraph

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Property Text As String = String.Empty
        ''' <summary>
        ''' Friend here and holding only a font size, so callers outside this stub cannot change how
        ''' a fragment looks, whereas Aspose's TextFragment.TextState is public and settable.
        ''' </summary>
        Friend ReadOnly Property TextState As New TextState()
    End Class

End Namespace
