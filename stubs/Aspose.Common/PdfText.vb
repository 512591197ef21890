' Part of the Aspose stand-ins (stubs/Aspose.*): shared source, compiled into each stand-in assembly.
' Writes plain text on PDF pages with PDFsharp (the "plain but readable" rendering of Word, Excel,
' PowerPoint, e-mail and text files, which no served package lays out faithfully), with a font
' resolver that finds TrueType fonts on Linux (DejaVu, Liberation) and Windows: Sans, Serif, Mono.

Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Internal

    Friend NotInheritable Class SystemFontResolver
        Implements IFontResolver

        Private Shared ReadOnly Folders As String() = {"/usr/share/fonts", "/usr/local/share/fonts",
            Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}

        Private Shared ReadOnly Candidates As String()() = {
            New String() {"DejaVuSans.ttf", "LiberationSans-Regular.ttf", "arial.ttf"},
            New String() {"DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf", "arialbd.ttf"},
            New String() {"DejaVuSans-Oblique.ttf", "LiberationSans-Italic.ttf", "ariali.ttf"},
            New String() {"DejaVuSans-BoldOblique.ttf", "LiberationSans-BoldItalic.ttf", "arialbi.ttf"},
            New String() {"DejaVuSerif.ttf", "LiberationSerif-Regular.ttf", "times.ttf"},
            New String() {"DejaVuSerif-Bold.ttf", "LiberationSerif-Bold.ttf", "timesbd.ttf"},
            New String() {"DejaVuSerif-Italic.ttf", "LiberationSerif-Italic.ttf", "timesi.ttf"},
            New String() {"DejaVuSerif-BoldItalic.ttf", "LiberationSerif-BoldItalic.ttf", "timesbi.ttf"},
            New String() {"DejaVuSansMono.ttf", "LiberationMono-Regular.ttf", "cour.ttf"},
            New String() {"DejaVuSansMono-Bold.ttf", "LiberationMono-Bold.ttf", "courbd.ttf"},
            New String() {"DejaVuSansMono-Oblique.ttf", "LiberationMono-Italic.ttf", "couri.ttf"},
            New String() {"DejaVuSansMono-BoldOblique.ttf", "LiberationMono-BoldItalic.ttf", "courbi.ttf"}}

        ''' <summary>The families asked for by name; Candidates holds four faces of each (regular, bold, italic, bold italic).</summary>
        Private Shared ReadOnly Families As String() = {"Sans", "Serif", "Mono"}

        Private Shared ReadOnly Cache As New Dictionary(Of String, Byte())
        Private Shared ReadOnly Gate As New Object()

        Public Shared Sub Install()
            SyncLock Gate
                If GlobalFontSettings.FontResolver Is Nothing Then
                    Try
                        GlobalFontSettings.FontResolver = New SystemFontResolver()
                    Catch ex As InvalidOperationException
                        ' Another assembly set a resolver first; it is used.
                    End Try
                End If
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim index = Math.Max(Array.IndexOf(Families, familyName), 0) * 4 + If(isBold, 1, 0) + If(isItalic, 2, 0)
            Return New FontResolverInfo("stand-in-face-" & index)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim index = CInt(faceName.Substring(faceName.LastIndexOf("-"c) + 1))
            SyncLock Gate
                Dim data As Byte() = Nothing
                If Cache.TryGetValue(faceName, data) Then Return data
                For Each name In Candidates(index).Concat(Candidates(index - index Mod 4)).Concat(Candidates(0))
                    For Each folder In Folders
                        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Continue For
                        Dim found = Directory.EnumerateFiles(folder, name, SearchOption.AllDirectories).FirstOrDefault()
                        If found IsNot Nothing Then
                            data = File.ReadAllBytes(found)
                            Cache(faceName) = data
                            Return data
                        End If
                    Next
                Next
            End SyncLock
            Throw New FileNotFoundException("No TrueType font found (install fonts-dejavu-core).")
        End Function

    End Class

    ''' <summary>One block of text to lay out: a paragraph, or an image.</summary>
    Friend Class TextBlock
        Public Text As String = String.Empty
        Public Bold As Boolean
        Public Size As Double = 11
        Public PageBreakBefore As Boolean
        Public Image As Byte()
    End Class

    Friend NotInheritable Class PdfText

        Private Sub New()
        End Sub

        ''' <summary>Lays the blocks out on pages (word-wrapped) and returns the PDF file.</summary>
        Public Shared Function Render(blocks As IEnumerable(Of TextBlock), Optional pageWidth As Double = 612, Optional pageHeight As Double = 792, Optional margin As Double = 56) As Byte()
            SystemFontResolver.Install()
            Using pdf As New PdfDocument()
                Dim page As PdfPage = Nothing
                Dim gfx As XGraphics = Nothing
                Dim y As Double = 0
                Dim newPage = Sub()
                                  If gfx IsNot Nothing Then gfx.Dispose()
                                  page = pdf.AddPage()
                                  page.Width = XUnit.FromPoint(pageWidth)
                                  page.Height = XUnit.FromPoint(pageHeight)
                                  gfx = XGraphics.FromPdfPage(page)
                                  y = margin
                              End Sub
                newPage()
                Dim width = pageWidth - 2 * margin
                For Each block In blocks
                    If block.PageBreakBefore AndAlso y > margin Then newPage()
                    If block.Image IsNot Nothing Then
                        Try
                            Using ms As New MemoryStream(block.Image)
                                Using img = XImage.FromStream(ms)
                                    Dim w = Math.Min(width, img.PointWidth), h = img.PointHeight * (w / Math.Max(img.PointWidth, 1))
                                    If h > pageHeight - 2 * margin Then
                                        h = pageHeight - 2 * margin
                                        w = img.PointWidth * (h / Math.Max(img.PointHeight, 1))
                                    End If
                                    If y + h > pageHeight - margin Then newPage()
                                    gfx.DrawImage(img, margin, y, w, h)
                                    y += h + 4
                                End Using
                            End Using
                        Catch ex As Exception
                            ' An image PDFsharp cannot read is left out.
                        End Try
                        Continue For
                    End If
                    Dim font As New XFont("Sans", block.Size, If(block.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
                    Dim lineHeight = font.GetHeight() * 1.15
                    For Each rawLine In block.Text.Replace(vbCrLf, vbLf).Split(ChrW(10), ChrW(11), ChrW(13))
                        For Each line In Wrap(gfx, rawLine.Replace(vbTab, "    "), font, width)
                            If y + lineHeight > pageHeight - margin Then newPage()
                            If line.Length > 0 Then gfx.DrawString(line, font, XBrushes.Black, New XPoint(margin, y + font.GetHeight() * 0.8))
                            y += lineHeight
                        Next
                    Next
                    y += lineHeight * 0.3
                Next
                gfx.Dispose()
                Using output As New MemoryStream()
                    pdf.Save(output, False)
                    Return output.ToArray()
                End Using
            End Using
        End Function

        Private Shared Function Wrap(gfx As XGraphics, text As String, font As XFont, width As Double) As List(Of String)
            Dim lines As New List(Of String)
            If text.Length = 0 Then
                lines.Add(String.Empty)
                Return lines
            End If
            Dim current As String = String.Empty
            For Each word In text.Split(" "c)
                Dim candidate = If(current.Length = 0, word, current & " " & word)
                If gfx.MeasureString(candidate, font).Width <= width OrElse current.Length = 0 Then
                    current = candidate
                Else
                    lines.Add(current)
                    current = word
                End If
                ' A single word wider than the line is cut.
                While gfx.MeasureString(current, font).Width > width AndAlso current.Length > 1
                    Dim cut = current.Length - 1
                    While cut > 1 AndAlso gfx.MeasureString(current.Substring(0, cut), font).Width > width
                        cut -= 1
                    End While
                    lines.Add(current.Substring(0, cut))
                    current = current.Substring(cut)
                End While
            Next
            lines.Add(current)
            Return lines
        End Function

        Public Shared Function PageCount(pdfBytes As Byte()) As Integer
            Using ms As New MemoryStream(pdfBytes)
                Using doc = PdfSharp.Pdf.IO.PdfReader.Open(ms, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                    Return doc.PageCount
                End Using
            End Using
        End Function

    End Class

End Namespace
