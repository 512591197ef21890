' Stand-in for Aspose.Words (paid, not served): reads the body of a .docx into the node tree and
' writes the tree back, through the DocumentFormat.OpenXml package (the rest of the package - styles,
' numbering, headers - is kept as it was).

Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Aspose.Words.Fields
Imports Aspose.Words.Tables
Imports Aspose.Words.Internal

Friend NotInheritable Class DocxReader

    Private Sub New()
    End Sub

    Private Shared ReadOnly WN As XNamespace = W.W

    Public Shared Sub Read(doc As Document, bytes As Byte())
        Dim xml As XDocument
        Using ms As New MemoryStream(bytes, False)
            Using pkg = WordprocessingDocument.Open(ms, False)
                Using s = pkg.MainDocumentPart.GetStream(FileMode.Open, FileAccess.Read)
                    xml = XDocument.Load(s)
                End Using
                ' Only the main part and the styles part are read; headers and footers stay in the
                ' package and never become nodes, unlike Aspose.Words, which loads them as
                ' HeaderFooter nodes.
                If pkg.MainDocumentPart.StyleDefinitionsPart IsNot Nothing Then
                    Using s = pkg.MainDocumentPart.StyleDefinitionsPart.GetStream(FileMode.Open, FileAccess.Read)
                        doc.StylesXml = XDocument.Load(s).Root
                    End Using
                End If
            End Using
        End Using
        Dim body = xml.Root.Element(WN + "body")
        Dim bookmarkNames As New Dictionary(Of String, String)
        Dim section As New Section(doc)
        doc.AppendChild(section)
        section.AppendChild(New Body(doc))
        For Each e In Flatten(body.Elements())
            If e.Name = WN + "sectPr" Then
                section.SectPr = New XElement(e)
                Continue For
            End If
            Dim node = ReadBlock(doc, e, bookmarkNames)
            If node Is Nothing Then Continue For
            section.Body.AppendChild(node)
            Dim p = TryCast(node, Paragraph)
            If p IsNot Nothing AndAlso p.PPr IsNot Nothing AndAlso p.PPr.Element(WN + "sectPr") IsNot Nothing Then
                section.SectPr = New XElement(p.PPr.Element(WN + "sectPr"))
                p.PPr.Element(WN + "sectPr").Remove()
                section = New Section(doc)
                doc.AppendChild(section)
                section.AppendChild(New Body(doc))
            End If
        Next
        If section.SectPr Is Nothing AndAlso doc.Sections.Count > 1 Then section.SectPr = Node.CopyXml(doc.Sections(doc.Sections.Count - 2).SectPr)
        For Each s In doc.Sections
            s.EnsureMinimum()
        Next
        ResolveFieldTypes(doc)
    End Sub

    ''' <summary>Content controls, insertions and smart tags are read through.</summary>
    Private Shared Iterator Function Flatten(elements As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
        For Each e In elements
            Select Case e.Name.LocalName
                Case "sdt"
                    Dim content = e.Element(WN + "sdtContent")
                    If content IsNot Nothing Then
                        For Each c In Flatten(content.Elements())
                            Yield c
                        Next
                    End If
                ' Hyperlinks are read through as plain runs and content controls as their bare
                ' content, where Aspose.Words keeps hyperlinks as fields and content controls as
                ' structured document tags.
                Case "ins", "smartTag", "customXml", "hyperlink", "dir", "bdo"
                    For Each c In Flatten(e.Elements())
                        Yield c
                    Next
                ' Deleted and moved-from text is dropped and insertions are taken as plain text,
                ' whereas Aspose.Words keeps tracked changes as revisions.
                Case "del", "proofErr", "permStart", "permEnd", "rPr", "pPr", "sdtPr", "sdtEndPr", "moveFrom"
                Case Else
                    Yield e
            End Select
        Next
    End Function

    Private Shared Function ReadBlock(doc As Document, e As XElement, names As Dictionary(Of String, String)) As Node
        Select Case e.Name.LocalName
            Case "p" : Return ReadParagraph(doc, e, names)
            Case "tbl" : Return ReadTable(doc, e, names)
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function ReadTable(doc As Document, e As XElement, names As Dictionary(Of String, String)) As Table
        Dim t As New Table(doc) With {.TblPr = Node.CopyXml(e.Element(WN + "tblPr")), .TblGrid = Node.CopyXml(e.Element(WN + "tblGrid"))}
        For Each tr In Flatten(e.Elements()).Where(Function(x) x.Name = WN + "tr")
            Dim row As New Row(doc) With {.TrPr = Node.CopyXml(tr.Element(WN + "trPr"))}
            t.AppendChild(row)
            For Each tc In Flatten(tr.Elements()).Where(Function(x) x.Name = WN + "tc")
                Dim cell As New Cell(doc) With {.TcPr = Node.CopyXml(tc.Element(WN + "tcPr"))}
                row.AppendChild(cell)
                For Each b In Flatten(tc.Elements())
                    Dim n = ReadBlock(doc, b, names)
                    If n IsNot Nothing Then cell.AppendChild(n)
                Next
                cell.EnsureMinimum()
            Next
        Next
        Return t
    End Function

    Private Shared Function ReadParagraph(doc As Document, e As XElement, names As Dictionary(Of String, String)) As Paragraph
        Dim p As New Paragraph(doc) With {.PPr = Node.CopyXml(e.Element(WN + "pPr"))}
        ReadInlines(doc, p, e.Elements(), names)
        Return p
    End Function

    Private Shared Sub ReadInlines(doc As Document, p As Paragraph, elements As IEnumerable(Of XElement), names As Dictionary(Of String, String))
        For Each c In Flatten(elements)
            Select Case c.Name.LocalName
                Case "r"
                    ReadRun(doc, p, c)
                Case "fldSimple"
                    Dim code = CStr(c.Attribute(WN + "instr"))
                    Dim type = Field.TypeOfCode(code)
                    p.AppendChild(New FieldStart(doc, type))
                    p.AppendChild(New Run(doc, code))
                    p.AppendChild(New FieldSeparator(doc, type))
                    ReadInlines(doc, p, c.Elements(), names)
                    p.AppendChild(New FieldEnd(doc, type))
                Case "bookmarkStart"
                    Dim name = CStr(c.Attribute(WN + "name"))
                    names(CStr(c.Attribute(WN + "id"))) = name
                    p.AppendChild(New BookmarkStart(doc, name))
                Case "bookmarkEnd"
                    Dim name As String = Nothing
                    If names.TryGetValue(CStr(c.Attribute(WN + "id")), name) Then p.AppendChild(New BookmarkEnd(doc, name))
            End Select
        Next
    End Sub

    Private Shared Sub ReadRun(doc As Document, p As Paragraph, r As XElement)
        Dim rPr = r.Element(WN + "rPr")
        Dim text As New Text.StringBuilder()
        Dim flush = Sub()
                        If text.Length > 0 Then
                            p.AppendChild(New Run(doc, text.ToString()) With {.RPr = Node.CopyXml(rPr)})
                            text.Clear()
                        End If
                    End Sub
        For Each c In r.Elements()
            Select Case c.Name.LocalName
                Case "t", "instrText", "delText"
                    If c.Name.LocalName <> "delText" Then text.Append(c.Value)
                Case "tab" : text.Append(ControlChar.Tab)
                Case "br"
                    Dim type = CStr(c.Attribute(WN + "type"))
                    text.Append(If(type = "page", ControlChar.PageBreak, If(type = "column", ControlChar.ColumnBreak, ControlChar.LineBreak)))
                Case "cr" : text.Append(ControlChar.LineBreak)
                Case "noBreakHyphen" : text.Append("-")
                Case "fldChar"
                    flush()
                    Select Case CStr(c.Attribute(WN + "fldCharType"))
                        Case "begin" : p.AppendChild(New FieldStart(doc, FieldType.FieldNone) With {.RPr = Node.CopyXml(rPr)})
                        Case "separate" : p.AppendChild(New FieldSeparator(doc, FieldType.FieldNone) With {.RPr = Node.CopyXml(rPr)})
                        Case "end" : p.AppendChild(New FieldEnd(doc, FieldType.FieldNone) With {.RPr = Node.CopyXml(rPr)})
                    End Select
                Case "rPr"
                Case Else
                    ' Pictures, objects, symbols: kept as they are.
                    flush()
                    p.AppendChild(New Run(doc, String.Empty) With {.RPr = Node.CopyXml(rPr), .RawContent = New List(Of XElement) From {New XElement(c)}})
            End Select
        Next
        flush()
    End Sub

    ''' <summary>Gives each field mark the type read from its code.</summary>
    Friend Shared Sub ResolveFieldTypes(root As CompositeNode)
        Dim stack As New Stack(Of FieldStart)
        For Each n In root.Descendants().ToList()
            If TypeOf n Is FieldStart Then
                Dim start = DirectCast(n, FieldStart)
                start.FieldType = Field.TypeOfCode(New Field(start).GetFieldCode())
                stack.Push(start)
            ElseIf TypeOf n Is FieldSeparator AndAlso stack.Count > 0 Then
                DirectCast(n, FieldChar).FieldType = stack.Peek().FieldType
            ElseIf TypeOf n Is FieldEnd AndAlso stack.Count > 0 Then
                DirectCast(n, FieldChar).FieldType = stack.Pop().FieldType
            End If
        Next
    End Sub


    ''' <summary>Drops what points into another package (header references, embedded pictures).</summary>
    Friend Shared Sub DropForeignReferences(section As Section)
        section.ClearHeadersFooters()
        For Each r In section.Descendants().OfType(Of Run)().Where(Function(x) x.RawContent IsNot Nothing).ToList()
            If r.RawContent.Any(Function(x) x.DescendantsAndSelf().Attributes().Any(Function(a) a.Name.Namespace = W.R)) Then r.Remove()
        Next
    End Sub

End Class

Friend NotInheritable Class DocxWriter

    Private Sub New()
    End Sub

    Private Shared ReadOnly WN As XNamespace = W.W

    Private Const EmptyDocx As String = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture""><w:body/></w:document>"

    Public Shared Function Write(doc As Document) As Byte()
        Dim ms As New MemoryStream()
        If doc.SourceBytes IsNot Nothing AndAlso OfficePackage.Container(doc.SourceBytes) = OfficeContainer.Zip Then
            ms.Write(doc.SourceBytes, 0, doc.SourceBytes.Length)
            ms.Position = 0
            Using pkg = WordprocessingDocument.Open(ms, True)
                WriteMain(doc, pkg.MainDocumentPart)
            End Using
        Else
            Using pkg = WordprocessingDocument.Create(ms, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                Dim main = pkg.AddMainDocumentPart()
                Using s = main.GetStream(FileMode.Create, FileAccess.Write)
                    XDocument.Parse(EmptyDocx).Save(s)
                End Using
                WriteMain(doc, main)
            End Using
        End If
        Return OfficePackage.WriteCustom(ms.ToArray(), doc.CustomPairs())
    End Function

    Private Shared Sub WriteMain(doc As Document, main As MainDocumentPart)
        Dim xml As XDocument
        Using s = main.GetStream(FileMode.Open, FileAccess.Read)
            xml = XDocument.Load(s)
        End Using
        Dim ids As New HashSet(Of String)(main.Parts.Select(Function(p) p.RelationshipId))
        For Each rel In main.ExternalRelationships
            ids.Add(rel.Id)
        Next
        For Each rel In main.HyperlinkRelationships
            ids.Add(rel.Id)
        Next
        Dim body = xml.Root.Element(WN + "body")
        If body Is Nothing Then
            body = New XElement(WN + "body")
            xml.Root.Add(body)
        End If
        body.RemoveNodes()
        Dim ctx As New WriteContext With {.Main = main, .Ids = ids}
        Dim sections = doc.Sections.ToList()
        For i = 0 To sections.Count - 1
            Dim s = sections(i)
            Dim blocks = s.Body.Children.Select(Function(n) WriteBlock(n, ctx)).Where(Function(x) x IsNot Nothing).ToList()
            Dim sectPr = If(s.SectPr Is Nothing, Nothing, New XElement(s.SectPr))
            If sectPr IsNot Nothing Then
                sectPr.Elements().Where(Function(e) (e.Name = WN + "headerReference" OrElse e.Name = WN + "footerReference") AndAlso Not ids.Contains(CStr(e.Attribute(W.R + "id")))).Remove()
            End If
            If s.HeadersFooters.Count > 0 Then
                If sectPr Is Nothing Then sectPr = New XElement(WN + "sectPr")
                WriteHeadersFooters(s, sectPr, ctx)
            End If
            If i < sections.Count - 1 Then
                ' A section ends with a paragraph carrying its w:sectPr.
                Dim last = blocks.LastOrDefault()
                If last Is Nothing OrElse last.Name <> WN + "p" Then
                    last = New XElement(WN + "p")
                    blocks.Add(last)
                End If
                Dim pPr = last.Element(WN + "pPr")
                If pPr Is Nothing Then
                    pPr = New XElement(WN + "pPr")
                    last.AddFirst(pPr)
                End If
                pPr.Add(If(sectPr, New XElement(WN + "sectPr")))
                body.Add(blocks)
            Else
                body.Add(blocks)
                If sectPr IsNot Nothing Then body.Add(sectPr)
            End If
        Next
        Using s = main.GetStream(FileMode.Create, FileAccess.Write)
            xml.Save(s)
        End Using
        If doc.StylesXml IsNot Nothing Then
            Dim part = If(main.StyleDefinitionsPart, main.AddNewPart(Of StyleDefinitionsPart)())
            Using s = part.GetStream(FileMode.Create, FileAccess.Write)
                Dim styles As New XDocument(doc.StylesXml)
                styles.Save(s)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes the headers and footers built in the section (DocumentBuilder.MoveToHeaderFooter) as
    ''' header/footer parts, referenced from the section's w:sectPr in place of any of the same kind.
    ''' </summary>
    Private Shared Sub WriteHeadersFooters(section As Section, sectPr As XElement, ctx As WriteContext)
        For Each hf In section.HeadersFooters
            Dim kind As String
            Select Case hf.HeaderFooterType
                Case HeaderFooterType.HeaderFirst, HeaderFooterType.FooterFirst : kind = "first"
                Case HeaderFooterType.HeaderEven, HeaderFooterType.FooterEven : kind = "even"
                Case Else : kind = "default"
            End Select
            Dim content = hf.Children.Select(Function(n) WriteBlock(n, ctx)).Where(Function(x) x IsNot Nothing).ToList()
            If content.Count = 0 Then content.Add(New XElement(WN + "p"))
            Dim root As New XElement(WN + If(hf.IsHeader, "hdr", "ftr"),
                                     New XAttribute(XNamespace.Xmlns + "w", WN.NamespaceName),
                                     New XAttribute(XNamespace.Xmlns + "r", W.R.NamespaceName), content)
            Dim part As OpenXmlPart
            If hf.IsHeader Then
                part = ctx.Main.AddNewPart(Of HeaderPart)()
            Else
                part = ctx.Main.AddNewPart(Of FooterPart)()
            End If
            Using stream = part.GetStream(FileMode.Create, FileAccess.Write)
                Dim xml As New XDocument(root)
                xml.Save(stream)
            End Using
            Dim rid = ctx.Main.GetIdOfPart(part)
            ctx.Ids.Add(rid)
            Dim refName = WN + If(hf.IsHeader, "headerReference", "footerReference")
            sectPr.Elements(refName).Where(Function(e) CStr(e.Attribute(WN + "type")) = kind).Remove()
            ' References come first in w:sectPr.
            sectPr.AddFirst(New XElement(refName, New XAttribute(WN + "type", kind), New XAttribute(W.R + "id", rid)))
            If kind = "first" AndAlso sectPr.Element(WN + "titlePg") Is Nothing Then sectPr.Add(New XElement(WN + "titlePg"))
        Next
    End Sub

    Private Class WriteContext
        Public Main As MainDocumentPart
        Public Ids As HashSet(Of String)
        Public PictureId As Integer = 1
    End Class

    Private Shared Function WriteBlock(n As Node, ctx As WriteContext) As XElement
        Select Case True
            Case TypeOf n Is Paragraph
                Dim p = DirectCast(n, Paragraph)
                Dim e As New XElement(WN + "p")
                If p.PPr IsNot Nothing Then e.Add(New XElement(p.PPr))
                For Each c In p.Children
                    Dim x = WriteInline(c, ctx)
                    If x IsNot Nothing Then e.Add(x)
                Next
                Return e
            Case TypeOf n Is Table
                Dim t = DirectCast(n, Table)
                Dim e As New XElement(WN + "tbl", If(t.TblPr IsNot Nothing, New XElement(t.TblPr), New XElement(WN + "tblPr")))
                Dim columns = t.Rows.Select(Function(r) r.Cells.Count).DefaultIfEmpty(0).Max()
                If t.TblGrid IsNot Nothing Then
                    e.Add(New XElement(t.TblGrid))
                Else
                    e.Add(New XElement(WN + "tblGrid", Enumerable.Range(0, columns).Select(Function(i) New XElement(WN + "gridCol", New XAttribute(WN + "w", 9000 \ Math.Max(columns, 1))))))
                End If
                For Each r In t.Rows
                    Dim tr As New XElement(WN + "tr")
                    If r.TrPr IsNot Nothing Then tr.Add(New XElement(r.TrPr))
                    For Each c In r.Cells
                        Dim tc As New XElement(WN + "tc")
                        If c.TcPr IsNot Nothing Then tc.Add(New XElement(c.TcPr))
                        Dim content = c.Children.Select(Function(x) WriteBlock(x, ctx)).Where(Function(x) x IsNot Nothing).ToList()
                        If content.Count = 0 OrElse content.Last().Name <> WN + "p" Then content.Add(New XElement(WN + "p"))
                        tc.Add(content)
                        tr.Add(tc)
                    Next
                    e.Add(tr)
                Next
                Return e
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function RunElement(rPr As XElement) As XElement
        Dim r As New XElement(WN + "r")
        If rPr IsNot Nothing AndAlso rPr.HasElements Then r.Add(New XElement(rPr))
        Return r
    End Function

    Private Shared Function WriteInline(n As Node, ctx As WriteContext) As Object
        Select Case True
            Case TypeOf n Is Run
                Dim run = DirectCast(n, Run)
                Dim r = RunElement(run.RPr)
                If run.RawContent IsNot Nothing Then
                    For Each raw In run.RawContent
                        ' Content pointing at relationships this package lacks is left out.
                        If raw.DescendantsAndSelf().Attributes().Any(Function(a) a.Name.Namespace = W.R AndAlso Not ctx.Ids.Contains(a.Value)) Then Continue For
                        r.Add(New XElement(raw))
                    Next
                End If
                Dim inField = IsInFieldCode(run)
                AddText(r, run.Text, If(inField, "instrText", "t"))
                Return r
            Case TypeOf n Is FieldStart
                Return FieldChar(DirectCast(n, Inline).RPr, "begin")
            Case TypeOf n Is FieldSeparator
                Return FieldChar(DirectCast(n, Inline).RPr, "separate")
            Case TypeOf n Is FieldEnd
                Return FieldChar(DirectCast(n, Inline).RPr, "end")
            Case TypeOf n Is BookmarkStart
                Dim id = BookmarkId(DirectCast(n, BookmarkStart).Name)
                Return New XElement(WN + "bookmarkStart", New XAttribute(WN + "id", id), New XAttribute(WN + "name", DirectCast(n, BookmarkStart).Name))
            Case TypeOf n Is BookmarkEnd
                Return New XElement(WN + "bookmarkEnd", New XAttribute(WN + "id", BookmarkId(DirectCast(n, BookmarkEnd).Name)))
            Case TypeOf n Is Drawing.Shape
                Dim shape = DirectCast(n, Drawing.Shape)
                If shape.ImageBytes Is Nothing Then Return Nothing
                Return PictureRun(shape, ctx)
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function BookmarkId(name As String) As Integer
        Return Math.Abs(name.GetHashCode() Mod 100000)
    End Function

    Private Shared Function IsInFieldCode(run As Run) As Boolean
        Dim n As Node = run.PreviousSibling
        While n IsNot Nothing
            If TypeOf n Is FieldSeparator OrElse TypeOf n Is FieldEnd Then Return False
            If TypeOf n Is FieldStart Then Return True
            n = n.PreviousSibling
        End While
        Return False
    End Function

    Private Shared Sub AddText(r As XElement, text As String, elementName As String)
        Dim buffer As New Text.StringBuilder()
        Dim flush = Sub()
                        If buffer.Length > 0 Then
                            r.Add(New XElement(WN + elementName, New XAttribute(XNamespace.Xml + "space", "preserve"), buffer.ToString()))
                            buffer.Clear()
                        End If
                    End Sub
        For Each ch In text
            Select Case ch
                Case ControlChar.Tab(0) : flush() : r.Add(New XElement(WN + "tab"))
                Case ControlChar.LineBreakChar, ChrW(10) : flush() : r.Add(New XElement(WN + "br"))
                Case ControlChar.PageBreakChar : flush() : r.Add(New XElement(WN + "br", New XAttribute(WN + "type", "page")))
                Case ControlChar.ParagraphBreakChar : flush() : r.Add(New XElement(WN + "br"))
                Case Else
                    If AscW(ch) >= 32 OrElse ch = ChrW(9) Then buffer.Append(ch)
            End Select
        Next
        flush()
    End Sub

    Private Shared Function FieldChar(rPr As XElement, type As String) As XElement
        Dim r = RunElement(rPr)
        r.Add(New XElement(WN + "fldChar", New XAttribute(WN + "fldCharType", type)))
        Return r
    End Function

    Private Shared Function PictureRun(shape As Drawing.Shape, ctx As WriteContext) As XElement
        ' Every picture is re-encoded as PNG on save, unlike Aspose.Words, which keeps the image
        ' in its own format.
        Dim part = ctx.Main.AddImagePart(ImagePartType.Png)
        Using s As New MemoryStream(ToPng(shape.ImageBytes))
            part.FeedData(s)
        End Using
        Dim rid = ctx.Main.GetIdOfPart(part)
        ctx.Ids.Add(rid)
        Dim cx = CLng(Math.Max(shape.Width, 1) * 12700), cy = CLng(Math.Max(shape.Height, 1) * 12700)
        Dim wp As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"
        Dim a As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Dim pic As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/picture"
        Dim id = ctx.PictureId
        ctx.PictureId += 1
        Dim r = RunElement(shape.RPr)
        r.Add(New XElement(WN + "drawing",
            New XElement(wp + "inline",
                New XElement(wp + "extent", New XAttribute("cx", cx), New XAttribute("cy", cy)),
                New XElement(wp + "docPr", New XAttribute("id", id), New XAttribute("name", "Picture " & id)),
                New XElement(a + "graphic",
                    New XElement(a + "graphicData", New XAttribute("uri", pic.NamespaceName),
                        New XElement(pic + "pic",
                            New XElement(pic + "nvPicPr", New XElement(pic + "cNvPr", New XAttribute("id", id), New XAttribute("name", "Picture " & id)), New XElement(pic + "cNvPicPr")),
                            New XElement(pic + "blipFill", New XElement(a + "blip", New XAttribute(W.R + "embed", rid)), New XElement(a + "stretch", New XElement(a + "fillRect"))),
                            New XElement(pic + "spPr",
                                New XElement(a + "xfrm", New XElement(a + "off", New XAttribute("x", 0), New XAttribute("y", 0)), New XElement(a + "ext", New XAttribute("cx", cx), New XAttribute("cy", cy))),
                                New XElement(a + "prstGeom", New XAttribute("prst", "rect"), New XElement(a + "avLst")))))))))
        Return r
    End Function

    Friend Shared Function ToPng(bytes As Byte()) As Byte()
        Using input As New MemoryStream(bytes)
            Using img = System.Drawing.Image.FromStream(input)
                Using output As New MemoryStream()
                    img.Save(output, System.Drawing.Imaging.ImageFormat.Png)
                    Return output.ToArray()
                End Using
            End Using
        End Using
    End Function

End Class
