' Stand-in for Aspose.Words (paid, not served): the document builder, a cursor that moves to merge
' fields, bookmarks, sections, headers and cells, and inserts text, paragraphs, fields, HTML (as
' its text, paragraph by paragraph), pictures and tables at that point.

Imports System.IO
Imports Aspose.Words.Fields
Imports Aspose.Words.Tables

Public Class DocumentBuilder

    Private _doc As Document
    Private _para As Paragraph
    ''' <summary>The node the cursor stands before (Nothing: end of the paragraph).</summary>
    Private _before As Node
    Private _font As New Font()
    Private _paraFormat As New ParagraphFormat()
    Private _cellFormat As New CellFormat()
    Private ReadOnly _tables As New Stack(Of Table)
    Private ReadOnly _rows As New Stack(Of Row)

    Public Sub New()
        Me.New(New Document())
    End Sub

    Public Sub New(doc As Document)
        _doc = doc
        MoveToDocumentStart()
    End Sub

    Public Property Document As Document
        Get
            Return _doc
        End Get
        Set(value As Document)
            _doc = value
            MoveToDocumentStart()
        End Set
    End Property

    Public ReadOnly Property CurrentParagraph As Paragraph
        Get
            Return _para
        End Get
    End Property

    Public ReadOnly Property CurrentSection As Section
        Get
            Return DirectCast(_para.GetAncestor(NodeType.Section), Section)
        End Get
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return _font
        End Get
    End Property

    Public ReadOnly Property ParagraphFormat As ParagraphFormat
        Get
            Return _paraFormat
        End Get
    End Property

    Public ReadOnly Property CellFormat As CellFormat
        Get
            Return _cellFormat
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return If(CurrentSection, _doc.LastSection).PageSetup
        End Get
    End Property

    ' ------------------------------------------------------------------------ moving

    Private Sub MoveToParagraphNode(p As Paragraph, atEnd As Boolean)
        _para = p
        _before = If(atEnd, Nothing, p.FirstChild)
        _paraFormat = New ParagraphFormat() With {.Pending = If(p.PPr Is Nothing, New Xml.Linq.XElement(W.W + "pPr"), New Xml.Linq.XElement(p.PPr))}
    End Sub

    Public Sub MoveToDocumentStart()
        Dim s = _doc.FirstSection
        s.EnsureMinimum()
        Dim p = s.Body.Descendants().OfType(Of Paragraph)().First()
        MoveToParagraphNode(p, False)
    End Sub

    Public Sub MoveToDocumentEnd()
        Dim s = _doc.LastSection
        s.EnsureMinimum()
        Dim p = s.Body.Descendants().OfType(Of Paragraph)().Last()
        MoveToParagraphNode(p, True)
    End Sub

    Public Sub MoveToHeaderFooter(headerFooterType As HeaderFooterType)
        Dim s = CurrentSection
        Dim hf = s.HeadersFooters.FirstOrDefault(Function(h) h.HeaderFooterType = headerFooterType)
        If hf Is Nothing Then
            hf = New HeaderFooter(_doc, headerFooterType)
            s.AppendChild(hf)
        End If
        If hf.FirstParagraph Is Nothing Then hf.AppendChild(New Paragraph(_doc))
        MoveToParagraphNode(hf.LastParagraph, True)
    End Sub

    Public Sub MoveTo(node As Node)
        If TypeOf node Is Paragraph Then
            MoveToParagraphNode(DirectCast(node, Paragraph), False)
        ElseIf TypeOf node Is Story Then
            Dim p = DirectCast(node, Story).FirstParagraph
            If p Is Nothing Then
                p = New Paragraph(_doc)
                DirectCast(node, Story).AppendChild(p)
            End If
            MoveToParagraphNode(p, False)
        ElseIf TypeOf node.ParentNode Is Paragraph Then
            _para = DirectCast(node.ParentNode, Paragraph)
            _before = node
        Else
            Throw New ArgumentException("The node cannot hold the cursor.")
        End If
    End Sub

    ''' <summary>Moves to the merge field of that name and (as Aspose does) removes the field.</summary>
    Public Function MoveToMergeField(fieldName As String) As Boolean
        Return MoveToMergeField(fieldName, False, True)
    End Function

    Public Function MoveToMergeField(fieldName As String, isAfter As Boolean, isDeleteField As Boolean) As Boolean
        Dim field = _doc.Descendants().OfType(Of FieldStart)().
            Where(Function(s) s.FieldType = FieldType.FieldMergeField).
            Select(Function(s) New Field(s)).
            FirstOrDefault(Function(f) String.Equals(f.MergeFieldName, fieldName, StringComparison.OrdinalIgnoreCase))
        If field Is Nothing Then Return False
        Dim nodes = field.Nodes()
        Dim para = TryCast(field.Start.ParentNode, Paragraph)
        If para Is Nothing Then Return False
        Dim after = nodes.Last().NextSibling
        _font = New Font() With {.Pending = If(field.Start.RPr Is Nothing, New Xml.Linq.XElement(W.W + "rPr"), New Xml.Linq.XElement(field.Start.RPr))}
        If isDeleteField Then
            _para = para
            _before = If(isAfter, after, If(nodes.First().NextSibling Is Nothing, Nothing, nodes.Last().NextSibling))
            field.Remove()
        Else
            _para = para
            _before = If(isAfter, after, field.Start)
        End If
        _paraFormat = New ParagraphFormat() With {.Pending = If(para.PPr Is Nothing, New Xml.Linq.XElement(W.W + "pPr"), New Xml.Linq.XElement(para.PPr))}
        Return True
    End Function

    ' ------------------------------------------------------------------------ inserting

    Private Sub InsertInline(node As Node)
        If _before Is Nothing Then
            _para.AppendChild(node)
        Else
            _para.InsertBefore(node, _before)
        End If
    End Sub

    Private Function NewRun(text As String) As Run
        Return New Run(_doc, text) With {.RPr = If(_font.Pending.HasElements, New Xml.Linq.XElement(_font.Pending), Nothing)}
    End Function

    Public Sub Write(text As String)
        If text Is Nothing Then Return
        Dim parts = text.Replace(ControlChar.CrLf, ControlChar.Cr).Split(ControlChar.ParagraphBreakChar)
        For i = 0 To parts.Length - 1
            If i > 0 Then InsertParagraph()
            If parts(i).Length > 0 Then InsertInline(NewRun(parts(i)))
        Next
    End Sub

    Public Sub Writeln(text As String)
        Write(text)
        InsertParagraph()
    End Sub

    Public Sub Writeln()
        InsertParagraph()
    End Sub

    ''' <summary>Ends the current paragraph at the cursor; the cursor goes to the start of the new one.</summary>
    Public Function InsertParagraph() As Paragraph
        Dim newPara As New Paragraph(_doc) With {.PPr = If(_paraFormat.Pending.HasElements, New Xml.Linq.XElement(_paraFormat.Pending), Nothing)}
        Dim moving As New List(Of Node)
        If _before IsNot Nothing Then
            Dim index = _para.IndexOf(_before)
            moving = _para.Children.Skip(index).ToList()
        End If
        _para.ParentNode.InsertAfter(newPara, _para)
        For Each n In moving
            newPara.AppendChild(n)
        Next
        Dim ended = _para
        _para = newPara
        _before = newPara.FirstChild
        Return ended
    End Function

    Public Function InsertField(fieldCode As String) As Field
        Return InsertField(fieldCode, Nothing)
    End Function

    ''' <summary>Inserts a field; a MERGEFIELD shows «name» as its result until merged.</summary>
    Public Function InsertField(fieldCode As String, fieldValue As String) As Field
        Dim type = Field.TypeOfCode(fieldCode)
        Dim rpr = If(_font.Pending.HasElements, New Xml.Linq.XElement(_font.Pending), Nothing)
        Dim start As New FieldStart(_doc, type) With {.RPr = rpr}
        InsertInline(start)
        InsertInline(New Run(_doc, " " & fieldCode.Trim() & " ") With {.RPr = Node.CopyXml(rpr)})
        InsertInline(New FieldSeparator(_doc, type) With {.RPr = Node.CopyXml(rpr)})
        Dim result = fieldValue
        If result Is Nothing Then
            Select Case type
                ' PAGE and NUMPAGES always show 1 in this stub, whereas Aspose.Words updates them
                ' from the page layout.
                Case FieldType.FieldMergeField : result = ChrW(171) & Field.ParseMergeFieldName(fieldCode) & ChrW(187)
                Case FieldType.FieldPage : result = "1"
                Case FieldType.FieldNumPages : result = "1"
                Case FieldType.FieldDate : result = DateTime.Now.ToShortDateString()
                Case Else : result = String.Empty
            End Select
        End If
        If result.Length > 0 Then InsertInline(New Run(_doc, result) With {.RPr = Node.CopyXml(rpr)})
        InsertInline(New FieldEnd(_doc, type) With {.RPr = Node.CopyXml(rpr)})
        Return New Field(start)
    End Function

    ''' <summary>
    ''' updateField is ignored in this stub; Aspose.Words updates the new field only when it is
    ''' True.
    ''' </summary>
    Public Function InsertField(fieldType As FieldType, updateField As Boolean) As Field
        Select Case fieldType
            Case FieldType.FieldPage : Return InsertField("PAGE")
            Case FieldType.FieldNumPages : Return InsertField("NUMPAGES")
            Case FieldType.FieldDate : Return InsertField("DATE")
            Case FieldType.FieldTime : Return InsertField("TIME")
            Case Else : Return InsertField(fieldType.ToString().Replace("Field", "").ToUpperInvariant())
        End Select
    End Function

    ''' <summary>Inserts the text of an HTML fragment, one paragraph per HTML block.</summary>
    Public Sub InsertHtml(html As String)
        InsertHtml(html, False)
    End Sub

    ''' <summary>
    ''' Only the HTML's text is kept, one paragraph per block, and useBuilderFormatting is ignored;
    ''' Aspose.Words also imports the HTML's formatting, tables and images.
    ''' </summary>
    Public Sub InsertHtml(html As String, useBuilderFormatting As Boolean)
        If String.IsNullOrEmpty(html) Then Return
        Dim lines = TextReaders.HtmlToLines(html)
        For i = 0 To lines.Count - 1
            If i > 0 Then InsertParagraph()
            If lines(i).Length > 0 Then InsertInline(NewRun(lines(i)))
        Next
    End Sub

    Public Function InsertImage(image As Byte()) As Drawing.Shape
        Dim shape As New Drawing.Shape(_doc, Drawing.ShapeType.Image) With {.ImageBytes = image}
        Try
            Using ms As New MemoryStream(image)
                Using img = System.Drawing.Image.FromStream(ms)
                    shape.Width = img.Width * 72.0 / Math.Max(img.HorizontalResolution, 1)
                    shape.Height = img.Height * 72.0 / Math.Max(img.VerticalResolution, 1)
                End Using
            End Using
        Catch ex As Exception
            shape.Width = 100
            shape.Height = 100
        End Try
        InsertInline(shape)
        Return shape
    End Function

    Public Function InsertImage(stream As Stream) As Drawing.Shape
        Return InsertImage(Internal.OfficePackage.ReadAll(stream))
    End Function

    Public Function InsertImage(fileName As String) As Drawing.Shape
        Return InsertImage(File.ReadAllBytes(fileName))
    End Function

    Public Function InsertImage(image As System.Drawing.Image) As Drawing.Shape
        Using ms As New MemoryStream()
            image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            Return InsertImage(ms.ToArray())
        End Using
    End Function

    Public Function InsertImage(image As Byte(), width As Double, height As Double) As Drawing.Shape
        Dim s = InsertImage(image)
        s.Width = width
        s.Height = height
        Return s
    End Function

    Public Function InsertImage(stream As Stream, width As Double, height As Double) As Drawing.Shape
        Dim s = InsertImage(stream)
        s.Width = width
        s.Height = height
        Return s
    End Function

    ' ------------------------------------------------------------------------ tables

    Public Function StartTable() As Table
        Dim t As New Table(_doc)
        _para.ParentNode.InsertBefore(t, _para)
        _tables.Push(t)
        Return t
    End Function

    Public Function InsertCell() As Cell
        Dim t = _tables.Peek()
        If _rows.Count = 0 OrElse _rows.Peek().ParentNode IsNot t Then
            Dim r As New Row(_doc)
            t.AppendChild(r)
            _rows.Push(r)
        End If
        Dim c As New Cell(_doc)
        _rows.Peek().AppendChild(c)
        _cellFormat.ApplyTo(c)
        Dim p As New Paragraph(_doc) With {.PPr = If(_paraFormat.Pending.HasElements, New Xml.Linq.XElement(_paraFormat.Pending), Nothing)}
        c.AppendChild(p)
        If Not _tableParagraph.ContainsKey(t) Then _tableParagraph(t) = _para
        _para = p
        _before = Nothing
        Return c
    End Function

    Private ReadOnly _tableParagraph As New Dictionary(Of Table, Paragraph)

    Public Function EndRow() As Row
        Dim r = _rows.Pop()
        Return r
    End Function

    Public Function EndTable() As Table
        Dim t = _tables.Pop()
        While _rows.Count > 0 AndAlso _rows.Peek().ParentNode Is t
            _rows.Pop()
        End While
        Dim p As Paragraph = Nothing
        If _tableParagraph.TryGetValue(t, p) Then
            _tableParagraph.Remove(t)
            _para = p
            _before = p.FirstChild
        End If
        Return t
    End Function

End Class
