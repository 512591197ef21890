' Stand-in for Aspose.Words (paid, not served): PDF output. No served package lays out Word
' documents, so the document's text (paragraphs, table rows, pictures) is drawn on pages with
' PDFsharp, section by section with each section's page size.

Imports Aspose.Words.Internal

Friend NotInheritable Class PdfOutput

    Private Sub New()
    End Sub

    Private Shared Function Blocks(doc As Document) As List(Of TextBlock)
        Dim list As New List(Of TextBlock)
        Dim firstSection As Boolean = True
        For Each s In doc.Sections
            Dim breakBefore = Not firstSection AndAlso s.PageSetup.SectionStart <> SectionStart.Continuous
            firstSection = False
            For Each n In s.Body.Children
                Dim b As New TextBlock With {.PageBreakBefore = breakBefore}
                breakBefore = False
                If TypeOf n Is Tables.Table Then
                    b.Text = String.Join(vbLf, DirectCast(n, Tables.Table).Rows.Select(
                        Function(r) String.Join("  |  ", r.Cells.Select(Function(c) TextWriters.VisibleText(c).Replace(vbLf, " ").Trim()))))
                ElseIf TypeOf n Is Paragraph Then
                    Dim p = DirectCast(n, Paragraph)
                    b.Text = TextWriters.VisibleText(p)
                    b.Bold = p.Runs.Count > 0 AndAlso p.Runs.All(Function(r) r.Font.Bold)
                    b.PageBreakBefore = b.PageBreakBefore OrElse p.ParagraphFormat.PageBreakBefore
                    For Each shape In p.Children.OfType(Of Drawing.Shape)().Where(Function(x) x.ImageBytes IsNot Nothing)
                        list.Add(New TextBlock With {.Image = shape.ImageBytes})
                    Next
                    ' A page break inside the text starts a new page.
                    Dim parts = b.Text.Split(ControlChar.PageBreakChar)
                    For i = 0 To parts.Length - 1
                        list.Add(New TextBlock With {.Text = parts(i), .Bold = b.Bold, .PageBreakBefore = If(i = 0, b.PageBreakBefore, True)})
                    Next
                    Continue For
                End If
                list.Add(b)
            Next
        Next
        Return list
    End Function

    Public Shared Function Render(doc As Document) As Byte()
        Dim setup = doc.FirstSection.PageSetup
        Return PdfText.Render(Blocks(doc), setup.PageWidth, setup.PageHeight, Math.Min(setup.LeftMargin, 72))
    End Function

    Public Shared Function CountPages(doc As Document) As Integer
        Return PdfText.PageCount(Render(doc))
    End Function

End Class
