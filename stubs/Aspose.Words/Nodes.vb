' Stand-in for Aspose.Words (paid, not served): the document node tree (Node, CompositeNode and the
' node kinds the project walks). Each node keeps the Word XML of its formatting (w:pPr, w:rPr,
' w:tblPr...) so a .docx read and written back keeps its look; opaque content (pictures...) is kept
' as raw XML in its run.

Imports System.Text
Imports Aspose.Words.Tables
Imports Aspose.Words.Fields

Public Enum NodeType
    Any = 0
    Document = 1
    Section = 2
    Body = 3
    HeaderFooter = 4
    Table = 5
    Row = 6
    Cell = 7
    Paragraph = 8
    BookmarkStart = 9
    BookmarkEnd = 10
    Shape = 18
    GroupShape = 19
    Run = 21
    FieldStart = 22
    FieldSeparator = 23
    FieldEnd = 24
    FormField = 25
    Comment = 26
    SpecialChar = 27
    CommentRangeStart = 28
    CommentRangeEnd = 29
End Enum

Public Module ControlChar
    Public Const Cell As String = ChrW(7)
    Friend Const Tab As String = ChrW(9)
    Friend Const LineFeed As String = ChrW(10)
    Public Const LineBreak As String = ChrW(11)
    Friend Const PageBreak As String = ChrW(12)
    Public Const SectionBreak As String = ChrW(12)
    Friend Const ParagraphBreak As String = ChrW(13)
    Public Const Cr As String = ChrW(13)
    Public Const CrLf As String = ChrW(13) & ChrW(10)
    Friend Const ColumnBreak As String = ChrW(14)
    Friend Const NonBreakingSpace As String = ChrW(160)
    Friend Const CellChar As Char = ChrW(7)
    Friend Const ParagraphBreakChar As Char = ChrW(13)
    Friend Const LineBreakChar As Char = ChrW(11)
    Friend Const PageBreakChar As Char = ChrW(12)
    Friend Const SectionBreakChar As Char = ChrW(12)
End Module

Public MustInherit Class Node

    Friend _parent As CompositeNode
    Friend _document As DocumentBase

    Protected Sub New(doc As DocumentBase)
        _document = doc
    End Sub

    Public MustOverride ReadOnly Property NodeType As NodeType

    Public ReadOnly Property ParentNode As CompositeNode
        Get
            Return _parent
        End Get
    End Property

    Public Overridable ReadOnly Property Document As DocumentBase
        Get
            Return _document
        End Get
    End Property

    Public ReadOnly Property NextSibling As Node
        Get
            If _parent Is Nothing Then Return Nothing
            Dim i = _parent.Children.IndexOf(Me)
            Return If(i >= 0 AndAlso i + 1 < _parent.Children.Count, _parent.Children(i + 1), Nothing)
        End Get
    End Property

    Friend ReadOnly Property PreviousSibling As Node
        Get
            If _parent Is Nothing Then Return Nothing
            Dim i = _parent.Children.IndexOf(Me)
            Return If(i > 0, _parent.Children(i - 1), Nothing)
        End Get
    End Property

    Public Sub Remove()
        If _parent IsNot Nothing Then
            _parent.Children.Remove(Me)
            _parent = Nothing
        End If
    End Sub

    ''' <summary>The text of the node with Word's control characters (paragraph end, cell end, field marks).</summary>
    Public Overridable Function GetText() As String
        Return String.Empty
    End Function

    Public Overrides Function ToString() As String
        Return GetText()
    End Function

    Public Overloads Function ToString(format As SaveFormat) As String
        Dim text = GetText()
        If format = SaveFormat.Text Then
            Return text.Replace(ControlChar.Cr, Environment.NewLine).Replace(ControlChar.Cell, vbTab).Replace(ControlChar.PageBreak, Environment.NewLine)
        End If
        Return text
    End Function

    Public Function GetAncestor(ancestorType As NodeType) As CompositeNode
        Dim p = _parent
        While p IsNot Nothing AndAlso p.NodeType <> ancestorType
            p = p._parent
        End While
        Return p
    End Function

    Public Function GetAncestor(ancestorType As Type) As CompositeNode
        Dim p = _parent
        While p IsNot Nothing AndAlso Not ancestorType.IsInstanceOfType(p)
            p = p._parent
        End While
        Return p
    End Function

    ''' <summary>The next node in document order (depth first), within <paramref name="rootNode"/>.</summary>
    Public Function NextPreOrder(rootNode As Node) As Node
        Dim composite = TryCast(Me, CompositeNode)
        If composite IsNot Nothing AndAlso composite.Children.Count > 0 Then Return composite.Children(0)
        Dim current As Node = Me
        While current IsNot Nothing AndAlso current IsNot rootNode
            Dim sibling = current.NextSibling
            If sibling IsNot Nothing Then Return sibling
            current = current._parent
        End While
        Return Nothing
    End Function

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Me)
        End Get
    End Property

    Public Function Clone(isCloneChildren As Boolean) As Node
        Return CloneTo(_document, isCloneChildren)
    End Function

    Friend MustOverride Function CloneTo(doc As DocumentBase, deep As Boolean) As Node

    Friend Overridable Sub SetDocument(doc As DocumentBase)
        _document = doc
    End Sub

    Friend Shared Function CopyXml(x As XElement) As XElement
        Return If(x Is Nothing, Nothing, New XElement(x))
    End Function

End Class

Public MustInherit Class CompositeNode
    Inherits Node
    Implements IEnumerable(Of Node)

    Friend ReadOnly Children As New List(Of Node)

    Protected Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public ReadOnly Property HasChildNodes As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property

    Public ReadOnly Property FirstChild As Node
        Get
            Return If(Children.Count > 0, Children(0), Nothing)
        End Get
    End Property

    Friend ReadOnly Property LastChild As Node
        Get
            Return If(Children.Count > 0, Children(Children.Count - 1), Nothing)
        End Get
    End Property

    Public Function GetChildNodes(type As NodeType, isDeep As Boolean) As NodeCollection
        Return New NodeCollection(Me, type, isDeep)
    End Function

    Public Function IndexOf(child As Node) As Integer
        Return Children.IndexOf(child)
    End Function

    Private Sub Adopt(child As Node)
        If child Is Nothing Then Throw New ArgumentNullException("newChild")
        child.Remove()
        ' A node from another document is moved across and re-pointed at this one, and any node
        ' kind is accepted as a child; Aspose.Words throws in both cases and needs ImportNode to
        ' bring nodes between documents.
        If child.Document IsNot Me.Document AndAlso Me.Document IsNot Nothing Then child.SetDocument(Me.Document)
        child._parent = Me
    End Sub

    Public Function AppendChild(newChild As Node) As Node
        Adopt(newChild)
        Children.Add(newChild)
        Return newChild
    End Function

    Friend Function PrependChild(newChild As Node) As Node
        Adopt(newChild)
        Children.Insert(0, newChild)
        Return newChild
    End Function

    Public Function InsertAfter(newChild As Node, refChild As Node) As Node
        If refChild Is Nothing Then Return PrependChild(newChild)
        Adopt(newChild)
        ' When refChild is not a child, IndexOf gives -1 and the node is inserted first;
        ' Aspose.Words throws instead.
        Children.Insert(Children.IndexOf(refChild) + 1, newChild)
        Return newChild
    End Function

    Friend Function InsertBefore(newChild As Node, refChild As Node) As Node
        If refChild Is Nothing Then Return AppendChild(newChild)
        Adopt(newChild)
        Children.Insert(Children.IndexOf(refChild), newChild)
        Return newChild
    End Function

    Public Sub RemoveAllChildren()
        For Each c In Children.ToList()
            c.Remove()
        Next
    End Sub

    Public Overrides Function GetText() As String
        Dim sb As New StringBuilder()
        For Each c In Children
            sb.Append(c.GetText())
        Next
        Return sb.ToString()
    End Function

    Friend Overrides Sub SetDocument(doc As DocumentBase)
        MyBase.SetDocument(doc)
        For Each c In Children
            c.SetDocument(doc)
        Next
    End Sub

    Friend Sub CloneChildrenInto(target As CompositeNode, doc As DocumentBase)
        For Each c In Children
            Dim copy = c.CloneTo(doc, True)
            copy._parent = target
            target.Children.Add(copy)
        Next
    End Sub

    ''' <summary>Every descendant, in document order.</summary>
    Friend Iterator Function Descendants() As IEnumerable(Of Node)
        For Each c In Children.ToList()
            Yield c
            Dim composite = TryCast(c, CompositeNode)
            If composite IsNot Nothing Then
                For Each d In composite.Descendants()
                    Yield d
                Next
            End If
        Next
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
        Return Children.ToList().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>A live list of the nodes of one kind under a node.</summary>
Public Class NodeCollection
    Implements IEnumerable(Of Node)

    Private ReadOnly _container As CompositeNode
    Private ReadOnly _type As NodeType
    Private ReadOnly _deep As Boolean

    Friend Sub New(container As CompositeNode, type As NodeType, deep As Boolean)
        _container = container
        _type = type
        _deep = deep
    End Sub

    Friend Function Snapshot() As List(Of Node)
        Dim source As IEnumerable(Of Node) = If(_deep, _container.Descendants(), _container.Children)
        Return source.Where(Function(n) _type = NodeType.Any OrElse n.NodeType = _type).ToList()
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Snapshot().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Node
        Get
            Dim list = Snapshot()
            If index < 0 Then index += list.Count
            Return If(index >= 0 AndAlso index < list.Count, list(index), Nothing)
        End Get
    End Property

    Public Sub Add(node As Node)
        _container.AppendChild(node)
    End Sub

    Public Sub Insert(index As Integer, node As Node)
        Dim list = Snapshot()
        If index >= list.Count Then _container.AppendChild(node) Else list(index).ParentNode.InsertBefore(node, list(index))
    End Sub

    Public Sub Remove(node As Node)
        node.Remove()
    End Sub

    Public Sub RemoveAt(index As Integer)
        Item(index).Remove()
    End Sub

    Public Sub Clear()
        For Each n In Snapshot()
            n.Remove()
        Next
    End Sub

    Public Function IndexOf(node As Node) As Integer
        Return Snapshot().IndexOf(node)
    End Function

    Public Function Contains(node As Node) As Boolean
        Return Snapshot().Contains(node)
    End Function

    Public Function ToArray() As Node()
        Return Snapshot().ToArray()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
        Return Snapshot().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>A typed live list (SectionCollection, ParagraphCollection, RowCollection...).</summary>
Public Class NodeCollection(Of T As Node)
    Implements IEnumerable(Of T)

    Private ReadOnly _inner As NodeCollection

    Friend Sub New(container As CompositeNode, type As NodeType, deep As Boolean)
        _inner = New NodeCollection(container, type, deep)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _inner.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As T
        Get
            Return DirectCast(_inner(index), T)
        End Get
    End Property

    Public Sub Add(node As T)
        _inner.Add(node)
    End Sub

    Public Sub Insert(index As Integer, node As T)
        _inner.Insert(index, node)
    End Sub

    Public Sub Remove(node As T)
        node.Remove()
    End Sub

    Public Sub RemoveAt(index As Integer)
        _inner.RemoveAt(index)
    End Sub

    Public Sub Clear()
        _inner.Clear()
    End Sub

    Public Function IndexOf(node As T) As Integer
        Return _inner.IndexOf(node)
    End Function

    Public Function ToArray() As T()
        Return _inner.Snapshot().Cast(Of T)().ToArray()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _inner.Snapshot().Cast(Of T)().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

Public Class SectionCollection
    Inherits NodeCollection(Of Section)
    Friend Sub New(container As CompositeNode)
        MyBase.New(container, NodeType.Section, False)
    End Sub
End Class

Public Class ParagraphCollection
    Inherits NodeCollection(Of Paragraph)
    Friend Sub New(container As CompositeNode)
        MyBase.New(container, NodeType.Paragraph, False)
    End Sub
End Class

Public Class RunCollection
    Inherits NodeCollection(Of Run)
    Friend Sub New(container As CompositeNode)
        MyBase.New(container, NodeType.Run, False)
    End Sub
End Class

' ------------------------------------------------------------------------------------ sections

Public Class Section
    Inherits CompositeNode

    ''' <summary>The section's w:sectPr (page size, margins, orientation, header references).</summary>
    Friend SectPr As XElement

    Public Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.Section
        End Get
    End Property

    Public ReadOnly Property Body As Body
        Get
            Return Children.OfType(Of Body)().FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property HeadersFooters As HeaderFooterCollection
        Get
            Return New HeaderFooterCollection(Me)
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return New PageSetup(Me)
        End Get
    End Property

    Public Sub ClearHeadersFooters()
        For Each hf In Children.OfType(Of HeaderFooter)().ToList()
            hf.Remove()
        Next
        If SectPr IsNot Nothing Then
            SectPr.Elements().Where(Function(e) e.Name = W.W + "headerReference" OrElse e.Name = W.W + "footerReference").Remove()
        End If
    End Sub

    Friend Sub EnsureMinimum()
        If Body Is Nothing Then AppendChild(New Body(Document))
        If Body.FirstParagraph Is Nothing Then Body.AppendChild(New Paragraph(Document))
    End Sub

    Public Overrides Function GetText() As String
        Return MyBase.GetText() & ControlChar.SectionBreak
    End Function

    Public Overloads Function Clone() As Section
        Return DirectCast(CloneTo(Document, True), Section)
    End Function

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Dim s As New Section(doc) With {.SectPr = CopyXml(SectPr)}
        If deep Then CloneChildrenInto(s, doc)
        Return s
    End Function

End Class

Public Class HeaderFooterCollection
    Inherits NodeCollection(Of HeaderFooter)

    Private ReadOnly _section As Section

    Friend Sub New(section As Section)
        MyBase.New(section, NodeType.HeaderFooter, False)
        _section = section
    End Sub

    Default Public Overloads ReadOnly Property Item(type As HeaderFooterType) As HeaderFooter
        Get
            Return Me.FirstOrDefault(Function(h) h.HeaderFooterType = type)
        End Get
    End Property

    ''' <summary>
    ''' Linked (True): the section shows the previous section's headers and footers, so its own
    ''' are dropped. Unlinked (False): it keeps its own, copied from the previous section when it
    ''' has none.
    ''' </summary>
    Public Sub LinkToPrevious(isLinkToPrevious As Boolean)
        If isLinkToPrevious Then
            _section.ClearHeadersFooters()
        Else
            Dim previous = TryCast(_section.PreviousSibling, Section)
            If previous IsNot Nothing AndAlso Count = 0 Then
                For Each h In previous.HeadersFooters
                    _section.AppendChild(h.Clone(True))
                Next
            End If
        End If
    End Sub
End Class

Public MustInherit Class Story
    Inherits CompositeNode

    Protected Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public ReadOnly Property Paragraphs As ParagraphCollection
        Get
            Return New ParagraphCollection(Me)
        End Get
    End Property

    Public ReadOnly Property Tables As NodeCollection(Of Table)
        Get
            Return New NodeCollection(Of Table)(Me, NodeType.Table, False)
        End Get
    End Property

    Public ReadOnly Property FirstParagraph As Paragraph
        Get
            Return Children.OfType(Of Paragraph)().FirstOrDefault()
        End Get
    End Property

    Friend ReadOnly Property LastParagraph As Paragraph
        Get
            Return Children.OfType(Of Paragraph)().LastOrDefault()
        End Get
    End Property

End Class

Public Class Body
    Inherits Story

    Public Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.Body
        End Get
    End Property

    Friend Sub EnsureMinimum()
        If FirstParagraph Is Nothing Then AppendChild(New Paragraph(Document))
    End Sub

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Dim b As New Body(doc)
        If deep Then CloneChildrenInto(b, doc)
        Return b
    End Function

End Class

Public Enum HeaderFooterType
    HeaderEven = 0
    HeaderPrimary = 1
    FooterEven = 2
    FooterPrimary = 3
    HeaderFirst = 4
    FooterFirst = 5
End Enum

Public Class HeaderFooter
    Inherits Story

    Public Sub New(doc As DocumentBase, type As HeaderFooterType)
        MyBase.New(doc)
        HeaderFooterType = type
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.HeaderFooter
        End Get
    End Property

    Public ReadOnly Property HeaderFooterType As HeaderFooterType

    Friend ReadOnly Property IsHeader As Boolean
        Get
            Return HeaderFooterType = HeaderFooterType.HeaderPrimary OrElse HeaderFooterType = HeaderFooterType.HeaderFirst OrElse HeaderFooterType = HeaderFooterType.HeaderEven
        End Get
    End Property

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Dim h As New HeaderFooter(doc, HeaderFooterType)
        If deep Then CloneChildrenInto(h, doc)
        Return h
    End Function

End Class

' ------------------------------------------------------------------------------------ paragraphs

Public Class Paragraph
    Inherits CompositeNode

    Friend PPr As XElement

    Public Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.Paragraph
        End Get
    End Property

    Public ReadOnly Property Runs As RunCollection
        Get
            Return New RunCollection(Me)
        End Get
    End Property

    Public ReadOnly Property ParagraphFormat As ParagraphFormat
        Get
            Return New ParagraphFormat(Me)
        End Get
    End Property

    Public ReadOnly Property IsEndOfSection As Boolean
        Get
            Return ParentNode IsNot Nothing AndAlso ParentNode.NodeType = NodeType.Body AndAlso ParentNode.LastChild Is Me
        End Get
    End Property

    Public Overrides Function GetText() As String
        Return MyBase.GetText() & ControlChar.Cr
    End Function

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Dim p As New Paragraph(doc) With {.PPr = CopyXml(PPr)}
        If deep Then CloneChildrenInto(p, doc)
        Return p
    End Function

End Class

''' <summary>Base of the inline nodes that carry character formatting.</summary>
Public MustInherit Class Inline
    Inherits Node

    Friend RPr As XElement

    Protected Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property

End Class

Public Class Run
    Inherits Inline

    Private _text As String = String.Empty

    ''' <summary>Raw w:r content that is not text (a picture, an object); written back as it was.</summary>
    Friend RawContent As List(Of XElement)

    Public Sub New(doc As DocumentBase)
        MyBase.New(doc)
    End Sub

    Public Sub New(doc As DocumentBase, text As String)
        MyBase.New(doc)
        Me.Text = text
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.Run
        End Get
    End Property

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = If(value, String.Empty)
        End Set
    End Property

    Public Overrides Function GetText() As String
        Return _text
    End Function

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Return New Run(doc, _text) With {.RPr = CopyXml(RPr), .RawContent = If(RawContent Is Nothing, Nothing, RawContent.Select(Function(x) New XElement(x)).ToList())}
    End Function

End Class

Public Class BookmarkStart
    Inherits Node

    Public Sub New(doc As DocumentBase, name As String)
        MyBase.New(doc)
        Me.Name = name
    End Sub

    Public Property Name As String

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.BookmarkStart
        End Get
    End Property

    Public ReadOnly Property Bookmark As Bookmark
        Get
            Return New Bookmark(Me)
        End Get
    End Property

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Return New BookmarkStart(doc, Name)
    End Function

End Class

Public Class BookmarkEnd
    Inherits Node

    Public Sub New(doc As DocumentBase, name As String)
        MyBase.New(doc)
        Me.Name = name
    End Sub

    Public Property Name As String

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.BookmarkEnd
        End Get
    End Property

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Return New BookmarkEnd(doc, Name)
    End Function

End Class

''' <summary>A bookmark: the text between its start and end nodes.</summary>
Public Class Bookmark

    Private ReadOnly _start As BookmarkStart

    Friend Sub New(start As BookmarkStart)
        _start = start
    End Sub

    Public Property Name As String
        Get
            Return _start.Name
        End Get
        Set(value As String)
            Dim e = BookmarkEnd
            _start.Name = value
            If e IsNot Nothing Then e.Name = value
        End Set
    End Property

    Public ReadOnly Property BookmarkStart As BookmarkStart
        Get
            Return _start
        End Get
    End Property

    Public ReadOnly Property BookmarkEnd As BookmarkEnd
        Get
            Dim root As Node = _start.Document
            If root Is Nothing Then root = _start.ParentNode
            Return DirectCast(root, CompositeNode).Descendants().OfType(Of BookmarkEnd)().FirstOrDefault(Function(e) e.Name = _start.Name)
        End Get
    End Property

    ''' <summary>The nodes between start and end (document order), not including them.</summary>
    Friend Function Inner() As List(Of Node)
        Dim result As New List(Of Node)
        Dim root = DirectCast(If(CType(_start.Document, Node), _start.ParentNode), CompositeNode)
        Dim inside As Boolean = False
        For Each n In root.Descendants()
            If n Is _start Then
                inside = True
                Continue For
            End If
            If TypeOf n Is BookmarkEnd AndAlso DirectCast(n, BookmarkEnd).Name = _start.Name Then Exit For
            If inside Then result.Add(n)
        Next
        Return result
    End Function

    ''' <summary>The text between the bookmark's start and end (paragraph breaks included).</summary>
    Public Property Text As String
        Get
            Dim sb As New StringBuilder()
            For Each n In Inner()
                If TypeOf n Is Paragraph Then
                    If sb.Length > 0 Then sb.Append(ControlChar.Cr)
                ElseIf Not TypeOf n Is CompositeNode Then
                    sb.Append(n.GetText())
                End If
            Next
            Return sb.ToString()
        End Get
        Set(value As String)
            Dim nodes = Inner()
            Dim leaves = nodes.Where(Function(n) TypeOf n Is Run OrElse TypeOf n Is Fields.FieldChar).ToList()
            For Each n In leaves
                n.Remove()
            Next
            Dim r As New Run(_start.Document, value)
            _start.ParentNode.InsertAfter(r, _start)
        End Set
    End Property

    Public Sub Remove()
        Dim e = BookmarkEnd
        If e IsNot Nothing Then e.Remove()
        _start.Remove()
    End Sub

End Class

Public Class BookmarkCollection
    Implements IEnumerable(Of Bookmark)

    Private ReadOnly _root As Node

    Friend Sub New(root As Node)
        _root = root
    End Sub

    Private Function All() As List(Of Bookmark)
        Dim composite = TryCast(_root, CompositeNode)
        If composite Is Nothing Then Return New List(Of Bookmark)
        Return composite.Descendants().OfType(Of BookmarkStart)().Select(Function(s) s.Bookmark).ToList()
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return All().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As Bookmark
        Get
            Return All().FirstOrDefault(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Bookmark
        Get
            Return All()(index)
        End Get
    End Property

    Public Sub Remove(name As String)
        Dim b = Item(name)
        If b IsNot Nothing Then b.Remove()
    End Sub

    Public Sub Clear()
        For Each b In All()
            b.Remove()
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Bookmark) Implements IEnumerable(Of Bookmark).GetEnumerator
        Return All().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>The text under a node: read, replace, delete, its bookmarks and fields.</summary>
Public Class Range

    Private ReadOnly _node As Node

    Friend Sub New(node As Node)
        _node = node
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return _node.GetText()
        End Get
    End Property

    Public ReadOnly Property Bookmarks As BookmarkCollection
        Get
            Return New BookmarkCollection(_node)
        End Get
    End Property

    Public ReadOnly Property Fields As FieldCollection
        Get
            Return New FieldCollection(_node)
        End Get
    End Property

    Public Sub Delete()
        Dim composite = TryCast(_node, CompositeNode)
        If composite Is Nothing Then
            _node.Remove()
        Else
            composite.RemoveAllChildren()
        End If
    End Sub

    ''' <summary>Replaces every occurrence of a text inside single runs; returns the count.</summary>
    Public Function Replace(pattern As String, replacement As String) As Integer
        Return Replace(pattern, replacement, False, False)
    End Function

    Public Function Replace(pattern As String, replacement As String, isMatchCase As Boolean, isMatchWholeWord As Boolean) As Integer
        Dim count As Integer = 0
        Dim runs As IEnumerable(Of Run) = If(TypeOf _node Is Run, {DirectCast(_node, Run)}, DirectCast(_node, CompositeNode).Descendants().OfType(Of Run)())
        Dim options = If(isMatchCase, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim rx As String = System.Text.RegularExpressions.Regex.Escape(pattern)
        If isMatchWholeWord Then rx = "\b" & rx & "\b"
        ' Matches are sought inside each run on its own, so text split over several runs is never
        ' found or counted; Aspose.Words finds and replaces matches that span runs.
        For Each r In runs.ToList()
            Dim n = System.Text.RegularExpressions.Regex.Matches(r.Text, rx, options).Count
            If n > 0 Then
                r.Text = System.Text.RegularExpressions.Regex.Replace(r.Text, rx, replacement.Replace("$", "$$"), options)
                count += n
            End If
        Next
        Return count
    End Function

    Public Function Replace(pattern As System.Text.RegularExpressions.Regex, replacement As String) As Integer
        Dim count As Integer = 0
        Dim runs As IEnumerable(Of Run) = If(TypeOf _node Is Run, {DirectCast(_node, Run)}, DirectCast(_node, CompositeNode).Descendants().OfType(Of Run)())
        ' As with the string overload, each run is matched alone, so a match across a run boundary
        ' is missed here, where Aspose.Words would find it.
        For Each r In runs.ToList()
            Dim n = pattern.Matches(r.Text).Count
            If n > 0 Then
                r.Text = pattern.Replace(r.Text, replacement)
                count += n
            End If
        Next
        Return count
    End Function

End Class
