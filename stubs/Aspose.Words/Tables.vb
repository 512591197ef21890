' Stand-in for Aspose.Words (paid, not served): tables (Table, Row, Cell) and their formats, kept
' as Word XML (w:tblPr, w:trPr, w:tcPr).

Namespace Tables

    Public Enum AutoFitBehavior
        AutoFitToContents = 0
        AutoFitToWindow = 1
        FixedColumnWidths = 2
    End Enum

    Friend Enum PreferredWidthType
        Auto = 0
        Percent = 1
        Points = 2
    End Enum

    Public Class PreferredWidth
        Private Sub New(type As PreferredWidthType, value As Double)
            Me.Type = type
            Me.Value = value
        End Sub

        Friend ReadOnly Property Type As PreferredWidthType
        Public ReadOnly Property Value As Double

        Public Shared ReadOnly Auto As New PreferredWidth(PreferredWidthType.Auto, 0)

        Public Shared Function FromPercent(percent As Double) As PreferredWidth
            Return New PreferredWidth(PreferredWidthType.Percent, percent)
        End Function

        ''' <summary>
        ''' FromPoints is Friend in this stub, so outside code can build only Auto or percent
        ''' widths, while in Aspose.Words FromPoints is public.
        ''' </summary>
        Friend Shared Function FromPoints(points As Double) As PreferredWidth
            Return New PreferredWidth(PreferredWidthType.Points, points)
        End Function

        Friend Function ToXml(name As XName) As XElement
            Select Case Type
                Case PreferredWidthType.Percent
                    Return New XElement(name, New XAttribute(W.W + "w", CInt(Value * 50)), New XAttribute(W.W + "type", "pct"))
                Case PreferredWidthType.Points
                    Return New XElement(name, New XAttribute(W.W + "w", CInt(Value * 20)), New XAttribute(W.W + "type", "dxa"))
                Case Else
                    Return New XElement(name, New XAttribute(W.W + "w", 0), New XAttribute(W.W + "type", "auto"))
            End Select
        End Function
    End Class

    Public Class Table
        Inherits CompositeNode

        Friend TblPr As XElement
        Friend TblGrid As XElement

        Public Sub New(doc As DocumentBase)
            MyBase.New(doc)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Table
            End Get
        End Property

        Public ReadOnly Property Rows As NodeCollection(Of Row)
            Get
                Return New NodeCollection(Of Row)(Me, NodeType.Row, False)
            End Get
        End Property

        Public ReadOnly Property FirstRow As Row
            Get
                Return Children.OfType(Of Row)().FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property LastRow As Row
            Get
                Return Children.OfType(Of Row)().LastOrDefault()
            End Get
        End Property

        Public Property PreferredWidth As PreferredWidth
            Get
                ' The getter always gives Auto in this stub, whatever the setter or
                ' AutoFit(AutoFitToWindow) wrote into w:tblW, unlike Aspose.Words, where it reads
                ' back the table's preferred width.
                Return PreferredWidth.Auto
            End Get
            Set(value As PreferredWidth)
                Props().Elements(W.W + "tblW").Remove()
                Props().AddFirst(value.ToXml(W.W + "tblW"))
            End Set
        End Property

        Friend Function Props() As XElement
            If TblPr Is Nothing Then TblPr = New XElement(W.W + "tblPr")
            Return TblPr
        End Function

        Public Sub AutoFit(behavior As AutoFitBehavior)
            Props().Elements(W.W + "tblLayout").Remove()
            If behavior = AutoFitBehavior.FixedColumnWidths Then
                Props().Add(New XElement(W.W + "tblLayout", New XAttribute(W.W + "type", "fixed")))
            ElseIf behavior = AutoFitBehavior.AutoFitToWindow Then
                PreferredWidth = PreferredWidth.FromPercent(100)
            End If
        End Sub

        Public Overrides Function GetText() As String
            Return MyBase.GetText()
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Dim t As New Table(doc) With {.TblPr = CopyXml(TblPr), .TblGrid = CopyXml(TblGrid)}
            If deep Then CloneChildrenInto(t, doc)
            Return t
        End Function

    End Class

    Public Class Row
        Inherits CompositeNode

        Friend TrPr As XElement

        Public Sub New(doc As DocumentBase)
            MyBase.New(doc)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Row
            End Get
        End Property

        Public ReadOnly Property Cells As NodeCollection(Of Cell)
            Get
                Return New NodeCollection(Of Cell)(Me, NodeType.Cell, False)
            End Get
        End Property

        Public ReadOnly Property FirstCell As Cell
            Get
                Return Children.OfType(Of Cell)().FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property ParentTable As Table
            Get
                Return TryCast(ParentNode, Table)
            End Get
        End Property

        Public ReadOnly Property IsFirstRow As Boolean
            Get
                Return ParentTable IsNot Nothing AndAlso ParentTable.FirstRow Is Me
            End Get
        End Property

        Public Overrides Function GetText() As String
            Return MyBase.GetText() & ControlChar.Cell
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Dim r As New Row(doc) With {.TrPr = CopyXml(TrPr)}
            If deep Then CloneChildrenInto(r, doc)
            Return r
        End Function

    End Class

    Public Class Cell
        Inherits Story

        Friend TcPr As XElement

        Public Sub New(doc As DocumentBase)
            MyBase.New(doc)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Cell
            End Get
        End Property

        Public ReadOnly Property CellFormat As CellFormat
            Get
                ' Each read builds a fresh CellFormat whose Width and PreferredWidth start at 0
                ' and Auto, so cell.CellFormat.Width reads 0 even after cell.CellFormat.Width = 50
                ' wrote w:tcW, unlike Aspose.Words, which reads the cell's stored formatting back.
                Return New CellFormat(Me)
            End Get
        End Property

        Friend Sub EnsureMinimum()
            If FirstParagraph Is Nothing Then AppendChild(New Paragraph(Document))
        End Sub

        Public Overrides Function GetText() As String
            Dim t = MyBase.GetText()
            If t.EndsWith(ControlChar.Cr) Then t = t.Substring(0, t.Length - 1)
            Return t & ControlChar.Cell
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Dim c As New Cell(doc) With {.TcPr = CopyXml(TcPr)}
            If deep Then CloneChildrenInto(c, doc)
            Return c
        End Function

    End Class

    ''' <summary>Cell formatting written into the cell's w:tcPr.</summary>
    Public Class CellFormat

        Private ReadOnly _cell As Cell
        Private _width As Double
        Private _preferred As PreferredWidth = PreferredWidth.Auto

        Friend Sub New(cell As Cell)
            _cell = cell
        End Sub

        Friend Sub New()
        End Sub

        ''' <summary>Applies the pending format (held by a DocumentBuilder) to a new cell.</summary>
        Friend Sub ApplyTo(cell As Cell)
            Dim target As New CellFormat(cell)
            If _preferred.Type <> PreferredWidthType.Auto Then target.PreferredWidth = _preferred
            If _width > 0 Then target.Width = _width
            If _borders IsNot Nothing AndAlso _borders.LineStyle <> LineStyle.None Then target.Borders.LineStyle = _borders.LineStyle
        End Sub

        Private Function Props() As XElement
            If _cell Is Nothing Then Return Nothing
            If _cell.TcPr Is Nothing Then _cell.TcPr = New XElement(W.W + "tcPr")
            Return _cell.TcPr
        End Function

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                _width = value
                If Props() IsNot Nothing Then
                    Props().Elements(W.W + "tcW").Remove()
                    Props().AddFirst(PreferredWidth.FromPoints(value).ToXml(W.W + "tcW"))
                End If
            End Set
        End Property

        Public Property PreferredWidth As PreferredWidth
            Get
                Return _preferred
            End Get
            Set(value As PreferredWidth)
                _preferred = value
                If Props() IsNot Nothing Then
                    Props().Elements(W.W + "tcW").Remove()
                    Props().AddFirst(value.ToXml(W.W + "tcW"))
                End If
            End Set
        End Property


        Private _borders As BorderCollection
        Public ReadOnly Property Borders As BorderCollection
            Get
                If _borders Is Nothing Then _borders = New BorderCollection(AddressOf Props, W.W + "tcBorders")
                Return _borders
            End Get
        End Property

        Public Sub ClearFormatting()
            _width = 0
            _preferred = PreferredWidth.Auto
            _borders = Nothing
            If _cell IsNot Nothing Then _cell.TcPr = Nothing
        End Sub

    End Class

End Namespace
