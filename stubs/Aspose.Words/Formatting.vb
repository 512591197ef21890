' Stand-in for Aspose.Words (paid, not served): character, paragraph, border and page formatting,
' written into the Word XML of the node (w:rPr, w:pPr, w:sectPr).

Friend NotInheritable Class W
    Public Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
    Public Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
End Class

Friend Module WordXml

    Public Function SetVal(parent As XElement, name As String, value As Object) As XElement
        parent.Elements(W.W + name).Remove()
        Dim e As New XElement(W.W + name)
        If value IsNot Nothing Then e.Add(New XAttribute(W.W + "val", value))
        parent.Add(e)
        Return e
    End Function

    Public Function GetVal(parent As XElement, name As String) As String
        If parent Is Nothing Then Return Nothing
        Dim e = parent.Element(W.W + name)
        If e Is Nothing Then Return Nothing
        Dim a = e.Attribute(W.W + "val")
        Return If(a Is Nothing, "true", a.Value)
    End Function

    Public Function IsOn(parent As XElement, name As String) As Boolean
        Dim v = GetVal(parent, name)
        Return v IsNot Nothing AndAlso v <> "0" AndAlso v <> "false" AndAlso v <> "none"
    End Function
End Module

Public Enum Underline
    None = 0
    [Single] = 1
    Words = 2
    [Double] = 3
    Dotted = 4
End Enum

Public Enum LineStyle
    None = 0
    [Single] = 1
    Thick = 2
    [Double] = 3
    Hairline = 5
    Dot = 6
    DashLargeGap = 7
End Enum

Public Enum ParagraphAlignment
    Left = 0
    Center = 1
    Right = 2
    Justify = 3
    Distributed = 4
End Enum

Public Class Border
    Friend Shared Function Xml(name As XName, style As LineStyle, width As Double, color As System.Drawing.Color) As XElement
        Dim val As String = "single"
        Select Case style
            Case LineStyle.None : val = "nil"
            Case LineStyle.Double : val = "double"
            Case LineStyle.Thick : val = "thick"
            Case LineStyle.Dot : val = "dotted"
            Case LineStyle.DashLargeGap : val = "dashed"
        End Select
        Dim c = If(color.IsEmpty OrElse color.A = 0, "auto", String.Format("{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B))
        Return New XElement(name, New XAttribute(W.W + "val", val), New XAttribute(W.W + "sz", CInt(Math.Max(width, 0.25) * 8)),
                            New XAttribute(W.W + "space", 0), New XAttribute(W.W + "color", c))
    End Function
End Class

Public Class BorderCollection
    Private ReadOnly _props As Func(Of XElement)
    Private ReadOnly _name As XName
    Private _style As LineStyle
    Private _width As Double = 0.5
    Private _color As System.Drawing.Color = System.Drawing.Color.Empty

    Friend Sub New(props As Func(Of XElement), name As XName)
        _props = props
        _name = name
    End Sub

    Private Sub Apply()
        Dim p = _props()
        If p Is Nothing Then Return
        p.Elements(_name).Remove()
        If _style = LineStyle.None Then Return
        Dim b As New XElement(_name)
        For Each side In {"top", "left", "bottom", "right"}
            b.Add(Border.Xml(W.W + side, _style, _width, _color))
        Next
        p.Add(b)
    End Sub

    Public Property LineStyle As LineStyle
        Get
            Return _style
        End Get
        Set(value As LineStyle)
            _style = value
            Apply()
        End Set
    End Property

    Public Property Color As System.Drawing.Color
        Get
            Return _color
        End Get
        Set(value As System.Drawing.Color)
            _color = value
            Apply()
        End Set
    End Property

    ''' <summary>
    ''' Shadow is only kept on this object and is never written to the XML, unlike Aspose.Words,
    ''' where it turns on the shadow of the borders.
    ''' </summary>
    Public Property Shadow As Boolean

    Public Sub ClearFormatting()
        LineStyle = LineStyle.None
    End Sub
End Class

''' <summary>Character formatting of a run (w:rPr), or the pending formatting of a DocumentBuilder.</summary>
Public Class Font

    Private ReadOnly _owner As Object
    Friend Pending As XElement

    Friend Sub New(owner As Object)
        _owner = owner
    End Sub

    Friend Sub New()
        Pending = New XElement(W.W + "rPr")
    End Sub

    Friend Function Props() As XElement
        Dim style = TryCast(_owner, Style)
        If style IsNot Nothing Then Return style.RunProperties()
        Dim inline = TryCast(_owner, Inline)
        If inline IsNot Nothing Then
            If inline.RPr Is Nothing Then inline.RPr = New XElement(W.W + "rPr")
            Return inline.RPr
        End If
        Dim para = TryCast(_owner, Paragraph)
        If para IsNot Nothing Then
            If para.PPr Is Nothing Then para.PPr = New XElement(W.W + "pPr")
            Dim r = para.PPr.Element(W.W + "rPr")
            If r Is Nothing Then
                r = New XElement(W.W + "rPr")
                para.PPr.Add(r)
            End If
            Return r
        End If
        Return Pending
    End Function

    Private Sub Toggle(name As String, value As Boolean)
        If value Then
            SetVal(Props(), name, Nothing)
        Else
            Props().Elements(W.W + name).Remove()
        End If
    End Sub

    Public Property Bold As Boolean
        Get
            ' Bold, Italic, Underline, Size and Color read only what is set directly in this
            ' w:rPr, not what a style passes on; Aspose.Words gives the effective value with
            ' styles applied.
            Return IsOn(Props(), "b")
        End Get
        Set(value As Boolean)
            Toggle("b", value)
        End Set
    End Property

    Public Property Italic As Boolean
        Get
            Return IsOn(Props(), "i")
        End Get
        Set(value As Boolean)
            Toggle("i", value)
        End Set
    End Property

    Public Property Underline As Underline
        Get
            Dim v = GetVal(Props(), "u")
            ' Any underline other than none reads back as Single here, even words, double or
            ' dotted, while Aspose.Words returns the kind that is set.
            Return If(v Is Nothing OrElse v = "none", Underline.None, Underline.Single)
        End Get
        Set(value As Underline)
            If value = Underline.None Then
                Props().Elements(W.W + "u").Remove()
            Else
                SetVal(Props(), "u", {"none", "single", "words", "double", "dotted"}(CInt(value)))
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            Dim e = Props().Element(W.W + "rFonts")
            ' With no w:rFonts, Times New Roman is returned whatever the styles say; Aspose.Words
            ' resolves the name through the styles and the document defaults.
            Return If(e Is Nothing, "Times New Roman", CStr(e.Attribute(W.W + "ascii")))
        End Get
        Set(value As String)
            Props().Elements(W.W + "rFonts").Remove()
            Props().Add(New XElement(W.W + "rFonts", New XAttribute(W.W + "ascii", value), New XAttribute(W.W + "hAnsi", value), New XAttribute(W.W + "cs", value)))
        End Set
    End Property

    Public Property Size As Double
        Get
            Dim v = GetVal(Props(), "sz")
            Return If(v Is Nothing, 12, CDbl(v) / 2)
        End Get
        Set(value As Double)
            SetVal(Props(), "sz", CInt(value * 2))
        End Set
    End Property

    Public Property Color As System.Drawing.Color
        Get
            Dim v = GetVal(Props(), "color")
            If v Is Nothing OrElse v = "auto" Then Return System.Drawing.Color.Empty
            Return System.Drawing.ColorTranslator.FromHtml("#" & v)
        End Get
        Set(value As System.Drawing.Color)
            SetVal(Props(), "color", String.Format("{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B))
        End Set
    End Property

    Public Sub ClearFormatting()
        Props().RemoveAll()
    End Sub

End Class

''' <summary>Paragraph formatting (w:pPr), or the pending one of a DocumentBuilder.</summary>
Public Class ParagraphFormat

    Private ReadOnly _para As Paragraph
    Friend Pending As XElement

    Friend Sub New(para As Paragraph)
        _para = para
    End Sub

    Friend Sub New()
        Pending = New XElement(W.W + "pPr")
    End Sub

    Private Function Props() As XElement
        If _para Is Nothing Then Return Pending
        If _para.PPr Is Nothing Then _para.PPr = New XElement(W.W + "pPr")
        Return _para.PPr
    End Function

    Public Property Alignment As ParagraphAlignment
        Get
            Select Case GetVal(Props(), "jc")
                Case "center" : Return ParagraphAlignment.Center
                Case "right", "end" : Return ParagraphAlignment.Right
                Case "both" : Return ParagraphAlignment.Justify
                ' A distribute value reads back as Left here, so Distributed set through the
                ' setter never comes back; Aspose.Words reports Distributed.
                Case Else : Return ParagraphAlignment.Left
            End Select
        End Get
        Set(value As ParagraphAlignment)
            SetVal(Props(), "jc", {"left", "center", "right", "both", "distribute"}(CInt(value)))
        End Set
    End Property

    Friend Property StyleName As String
        Get
            Return GetVal(Props(), "pStyle")
        End Get
        Set(value As String)
            Props().Elements(W.W + "pStyle").Remove()
            Props().AddFirst(New XElement(W.W + "pStyle", New XAttribute(W.W + "val", value.Replace(" ", ""))))
        End Set
    End Property

    ''' <summary>The paragraph's style (Normal when it names none).</summary>
    Public Property Style As Style
        Get
            Dim doc = If(_para Is Nothing, Nothing, TryCast(_para.Document, Document))
            Dim id = If(GetVal(Props(), "pStyle"), "Normal")
            If doc Is Nothing Then Return New Style(Nothing, id)
            Return doc.Styles(id)
        End Get
        Set(value As Style)
            StyleName = value.StyleId
        End Set
    End Property

    ''' <summary>
    ''' KeepTogether and KeepWithNext are held only on this object and never written to w:pPr, and
    ''' each new ParagraphFormat starts them at False; Aspose.Words saves them with the paragraph.
    ''' </summary>
    Public Property KeepTogether As Boolean
    Public Property KeepWithNext As Boolean
    Friend Property PageBreakBefore As Boolean
        Get
            Return IsOn(Props(), "pageBreakBefore")
        End Get
        Set(value As Boolean)
            If value Then SetVal(Props(), "pageBreakBefore", Nothing) Else Props().Elements(W.W + "pageBreakBefore").Remove()
        End Set
    End Property

    Public ReadOnly Property Borders As BorderCollection
        Get
            ' Each call makes a collection with no style or colour, so its getters read None and
            ' Empty whatever the XML holds, and setting only Color drops the existing borders;
            ' Aspose.Words reads and keeps the paragraph's borders.
            Return New BorderCollection(AddressOf Props, W.W + "pBdr")
        End Get
    End Property

    Public Sub ClearFormatting()
        Props().RemoveAll()
    End Sub

End Class

Public Enum Orientation
    Portrait = 1
    Landscape = 2
End Enum

Public Enum PaperSize
    A3 = 0
    A4 = 1
    A5 = 2
    B4 = 3
    B5 = 4
    Executive = 5
    Folio = 6
    Ledger = 7
    Legal = 8
    Letter = 9
    EnvelopeDL = 10
    Quarto = 11
    Statement = 12
    Tabloid = 13
    Paper10x14 = 14
    Paper11x17 = 15
    Custom = 16
End Enum

Public Enum SectionStart
    Continuous = 0
    NewColumn = 1
    NewPage = 2
    EvenPage = 3
    OddPage = 4
End Enum

''' <summary>Page setup of a section (w:sectPr): size, orientation, margins, numbering, start.</summary>
Public Class PageSetup

    Private ReadOnly _section As Section

    Friend Sub New(section As Section)
        _section = section
    End Sub

    Private Function Props() As XElement
        If _section.SectPr Is Nothing Then
            _section.SectPr = New XElement(W.W + "sectPr",
                New XElement(W.W + "pgSz", New XAttribute(W.W + "w", 12240), New XAttribute(W.W + "h", 15840)),
                New XElement(W.W + "pgMar", New XAttribute(W.W + "top", 1440), New XAttribute(W.W + "right", 1440),
                             New XAttribute(W.W + "bottom", 1440), New XAttribute(W.W + "left", 1440),
                             New XAttribute(W.W + "header", 708), New XAttribute(W.W + "footer", 708), New XAttribute(W.W + "gutter", 0)))
        End If
        Return _section.SectPr
    End Function

    Private Function Element(name As String) As XElement
        Dim e = Props().Element(W.W + name)
        If e Is Nothing Then
            e = New XElement(W.W + name)
            Props().Add(e)
        End If
        Return e
    End Function

    Private Function Twips(name As String, attr As String, fallback As Double) As Double
        Dim a = Element(name).Attribute(W.W + attr)
        Return If(a Is Nothing, fallback, CDbl(a.Value) / 20)
    End Function

    Private Sub SetTwips(name As String, attr As String, points As Double)
        Element(name).SetAttributeValue(W.W + attr, CInt(points * 20))
    End Sub

    Public Property PageWidth As Double
        Get
            Return Twips("pgSz", "w", 612)
        End Get
        Set(value As Double)
            SetTwips("pgSz", "w", value)
        End Set
    End Property

    Public Property PageHeight As Double
        Get
            Return Twips("pgSz", "h", 792)
        End Get
        Set(value As Double)
            SetTwips("pgSz", "h", value)
        End Set
    End Property

    Public Property Orientation As Orientation
        Get
            Return If(CStr(Element("pgSz").Attribute(W.W + "orient")) = "landscape", Orientation.Landscape, Orientation.Portrait)
        End Get
        Set(value As Orientation)
            If value <> Orientation Then
                Dim w = PageWidth, h = PageHeight
                PageWidth = h
                PageHeight = w
            End If
            Element("pgSz").SetAttributeValue(W.W + "orient", If(value = Orientation.Landscape, "landscape", Nothing))
        End Set
    End Property

    Public Property PaperSize As PaperSize
        Get
            Dim w = Math.Min(PageWidth, PageHeight), h = Math.Max(PageWidth, PageHeight)
            If Math.Abs(w - 612) < 2 AndAlso Math.Abs(h - 1008) < 2 Then Return PaperSize.Legal
            If Math.Abs(w - 595.3) < 2 AndAlso Math.Abs(h - 841.9) < 2 Then Return PaperSize.A4
            If Math.Abs(w - 612) < 2 AndAlso Math.Abs(h - 792) < 2 Then Return PaperSize.Letter
            ' Only Legal, A4 and Letter are recognised on read, so A3, A5 or Tabloid set below
            ' come back as Custom; Aspose.Words returns the size that was set.
            Return PaperSize.Custom
        End Get
        Set(value As PaperSize)
            Dim size As Double() = Nothing
            Select Case value
                Case PaperSize.Legal : size = {612, 1008}
                Case PaperSize.A4 : size = {595.3, 841.9}
                Case PaperSize.A3 : size = {841.9, 1190.6}
                Case PaperSize.A5 : size = {419.5, 595.3}
                Case PaperSize.Tabloid, PaperSize.Ledger, PaperSize.Paper11x17 : size = {792, 1224}
                Case PaperSize.Letter : size = {612, 792}
            End Select
            ' B4, B5, Executive and the other sizes not listed above leave the page unchanged
            ' here, while Aspose.Words applies them.
            If size Is Nothing Then Return
            If Orientation = Orientation.Landscape Then
                PageWidth = size(1) : PageHeight = size(0)
            Else
                PageWidth = size(0) : PageHeight = size(1)
            End If
        End Set
    End Property

    Friend Property LeftMargin As Double
        Get
            Return Twips("pgMar", "left", 72)
        End Get
        Set(value As Double)
            SetTwips("pgMar", "left", value)
        End Set
    End Property

    Public Property RestartPageNumbering As Boolean
        Get
            ' Restart is read from the presence of w:start, so setting PageStartingNumber also
            ' turns restart on here; in Aspose.Words the two are set apart and the number applies
            ' only when restart is on.
            Return Element("pgNumType").Attribute(W.W + "start") IsNot Nothing
        End Get
        Set(value As Boolean)
            If Not value Then
                Element("pgNumType").SetAttributeValue(W.W + "start", Nothing)
            ElseIf Element("pgNumType").Attribute(W.W + "start") Is Nothing Then
                Element("pgNumType").SetAttributeValue(W.W + "start", 1)
            End If
        End Set
    End Property

    Public Property PageStartingNumber As Integer
        Get
            Dim a = Element("pgNumType").Attribute(W.W + "start")
            Return If(a Is Nothing, 1, CInt(a.Value))
        End Get
        Set(value As Integer)
            Element("pgNumType").SetAttributeValue(W.W + "start", value)
        End Set
    End Property

    Public Property SectionStart As SectionStart
        Get
            Select Case GetVal(Props(), "type")
                Case "continuous" : Return SectionStart.Continuous
                Case "nextColumn" : Return SectionStart.NewColumn
                Case "evenPage" : Return SectionStart.EvenPage
                Case "oddPage" : Return SectionStart.OddPage
                Case Else : Return SectionStart.NewPage
            End Select
        End Get
        Set(value As SectionStart)
            Props().Elements(W.W + "type").Remove()
            Props().AddFirst(New XElement(W.W + "type", New XAttribute(W.W + "val", {"continuous", "nextColumn", "nextPage", "evenPage", "oddPage"}(CInt(value)))))
        End Set
    End Property

End Class

''' <summary>A style of the document (w:style in the styles part); its font is the style's w:rPr.</summary>
Public Class Style

    Friend ReadOnly Element As XElement

    Friend Sub New(element As XElement, styleId As String)
        If element Is Nothing Then
            element = New XElement(W.W + "style", New XAttribute(W.W + "type", "paragraph"), New XAttribute(W.W + "styleId", styleId),
                                   New XElement(W.W + "name", New XAttribute(W.W + "val", styleId)))
        End If
        Me.Element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return If(GetVal(Element, "name"), StyleId)
        End Get
    End Property

    Friend ReadOnly Property StyleId As String
        Get
            Return CStr(Element.Attribute(W.W + "styleId"))
        End Get
    End Property

    Friend Function RunProperties() As XElement
        Dim r = Element.Element(W.W + "rPr")
        If r Is Nothing Then
            r = New XElement(W.W + "rPr")
            Element.Add(r)
        End If
        Return r
    End Function

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property

End Class

''' <summary>The styles of a document, by name or id; a missing one is added.</summary>
Public Class StyleCollection
    Implements IEnumerable(Of Style)

    Friend ReadOnly Root As XElement

    Friend Sub New(root As XElement)
        Me.Root = root
    End Sub

    Default Public ReadOnly Property Item(name As String) As Style
        Get
            Dim e = Root.Elements(W.W + "style").FirstOrDefault(Function(x) String.Equals(CStr(x.Attribute(W.W + "styleId")), name, StringComparison.OrdinalIgnoreCase) OrElse
                                                                    String.Equals(GetVal(x, "name"), name, StringComparison.OrdinalIgnoreCase))
            ' A name that matches no style adds a new paragraph style and returns it, where
            ' Aspose.Words returns null.
            If e Is Nothing Then
                Dim s As New Style(Nothing, name.Replace(" ", ""))
                Root.Add(s.Element)
                Return s
            End If
            Return New Style(e, Nothing)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Root.Elements(W.W + "style").Count()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Style) Implements IEnumerable(Of Style).GetEnumerator
        Return Root.Elements(W.W + "style").Select(Function(e) New Style(e, Nothing)).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
