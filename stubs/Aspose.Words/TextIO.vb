' Stand-in for Aspose.Words (paid, not served): plain readers and writers for .txt, .html and .rtf.
' They keep the text and the paragraph breaks (and an .rtf's custom properties); no served package
' converts these formats.

Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class TextReaders

    Private Sub New()
    End Sub

    Private Shared Function NewSection(doc As Document) As Section
        Dim s As New Section(doc)
        doc.AppendChild(s)
        s.AppendChild(New Body(doc))
        Return s
    End Function

    Friend Shared Sub AddParagraphs(doc As DocumentBase, container As CompositeNode, lines As IEnumerable(Of String))
        For Each line In lines
            Dim p As New Paragraph(doc)
            If line.Length > 0 Then p.AppendChild(New Run(doc, line))
            container.AppendChild(p)
        Next
    End Sub

    Public Shared Sub ReadText(doc As Document, text As String)
        Dim s = NewSection(doc)
        AddParagraphs(doc, s.Body, text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10)))
        s.EnsureMinimum()
    End Sub

    ''' <summary>The text of an HTML fragment, one string per block (p, div, br, li, tr, h1-h6).</summary>
    Public Shared Function HtmlToLines(html As String) As List(Of String)
        Dim t = Regex.Replace(html, "<(script|style|head)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "<!--.*?-->", "", RegexOptions.Singleline)
        t = Regex.Replace(t, "\s+", " ")
        t = Regex.Replace(t, "<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
        ' HTML tables lose their structure here: each row ends up as one paragraph with
        ' tab-separated cells, where Aspose.Words loads them as Table nodes.
        t = Regex.Replace(t, "</?(p|div|li|tr|h[1-6]|table|ul|ol|blockquote)(\s[^>]*)?>", vbLf, RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "</t[dh]>", vbTab, RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "<[^>]+>", "")
        t = System.Net.WebUtility.HtmlDecode(t)
        Dim lines = t.Split(ChrW(10)).Select(Function(l) l.Trim(" "c, ChrW(9))).ToList()
        ' Blank lines made only by block boundaries are collapsed.
        Dim result As New List(Of String)
        For Each l In lines
            ' Empty blocks are dropped as well, so an empty <p></p> leaves no empty paragraph,
            ' while Aspose.Words keeps such paragraphs.
            If l.Length > 0 Then result.Add(l)
        Next
        Return result
    End Function

    Public Shared Sub ReadHtml(doc As Document, html As String)
        Dim s = NewSection(doc)
        AddParagraphs(doc, s.Body, HtmlToLines(html))
        s.EnsureMinimum()
    End Sub

    ''' <summary>The text of an RTF file: control words dropped, \par as paragraph, \tab, \'hh and \uN decoded.</summary>
    Public Shared Function RtfToText(rtf As String) As String
        Dim sb As New StringBuilder()
        Dim skipDepth As New Stack(Of Boolean)
        Dim skipping As Boolean = False
        Dim i As Integer = 0
        Dim ansi = Encoding.GetEncoding(1252)
        While i < rtf.Length
            Dim c = rtf(i)
            Select Case c
                Case "{"c
                    skipDepth.Push(skipping)
                    i += 1
                    If i + 1 < rtf.Length AndAlso rtf(i) = "\"c AndAlso rtf(i + 1) = "*"c Then skipping = True
                    Dim m = Regex.Match(rtf.Substring(i, Math.Min(20, rtf.Length - i)), "^\\(fonttbl|colortbl|stylesheet|info|pict|object|header|footer|listtable|listoverridetable|rsidtbl|generator|xmlnstbl|themedata|datastore|latentstyles)")
                    If m.Success Then skipping = True
                Case "}"c
                    skipping = If(skipDepth.Count > 0, skipDepth.Pop(), False)
                    i += 1
                Case "\"c
                    Dim m = Regex.Match(rtf.Substring(i, Math.Min(40, rtf.Length - i)), "^\\([a-zA-Z]+)(-?\d+)? ?|^\\'([0-9a-fA-F]{2})|^\\(.)")
                    If m.Groups(1).Success Then
                        If Not skipping Then
                            Select Case m.Groups(1).Value
                                Case "par", "line", "row" : sb.Append(vbLf)
                                Case "tab", "cell" : sb.Append(vbTab)
                                Case "page", "sect" : sb.Append(vbLf)
                                Case "u"
                                    Dim code = CInt(m.Groups(2).Value)
                                    If code < 0 Then code += 65536
                                    sb.Append(ChrW(code))
                                    ' The replacement character after \uN is skipped.
                                    If i + m.Length < rtf.Length AndAlso rtf(i + m.Length) = "?"c Then i += 1
                            End Select
                        End If
                    ElseIf m.Groups(3).Success Then
                        If Not skipping Then sb.Append(ansi.GetString({Convert.ToByte(m.Groups(3).Value, 16)}))
                    ElseIf m.Groups(4).Success Then
                        If Not skipping AndAlso "\{}".Contains(m.Groups(4).Value) Then sb.Append(m.Groups(4).Value)
                    End If
                    i += Math.Max(m.Length, 1)
                Case ChrW(13), ChrW(10)
                    i += 1
                Case Else
                    ' Only the characters survive: fonts, sizes, bold and other RTF formatting are
                    ' not kept, while Aspose.Words reads them into run and paragraph properties.
                    If Not skipping Then sb.Append(c)
                    i += 1
            End Select
        End While
        Return sb.ToString()
    End Function

    Public Shared Sub ReadRtf(doc As Document, bytes As Byte())
        Dim s = NewSection(doc)
        Dim rtf = Encoding.GetEncoding(1252).GetString(bytes)
        Dim text = RtfToText(rtf)
        AddParagraphs(doc, s.Body, text.TrimEnd(ChrW(10)).Split(ChrW(10)))
        s.EnsureMinimum()
        ' Custom properties: {\propname Name}\proptypeN{\staticval Value} of the \userprops group (3: integer, else text).
        For Each m As Match In Regex.Matches(rtf, "\{\\propname ([^}]*)\}\\proptype(\d+)\s*\{\\staticval ([^}]*)\}")
            If m.Groups(2).Value = "3" Then doc.CustomDocumentProperties.Add(RtfToText(m.Groups(1).Value), CInt(m.Groups(3).Value)) Else doc.CustomDocumentProperties.Add(RtfToText(m.Groups(1).Value), RtfToText(m.Groups(3).Value))
        Next
    End Sub

End Class

Friend NotInheritable Class TextWriters

    Private Sub New()
    End Sub

    Private Shared Iterator Function Blocks(doc As Document) As IEnumerable(Of String)
        For Each s In doc.Sections
            For Each n In s.Body.Children
                If TypeOf n Is Tables.Table Then
                    For Each r In DirectCast(n, Tables.Table).Rows
                        ' Each table row is written as one tab-separated line, so the saved RTF
                        ' and HTML contain no tables, unlike Aspose.Words, which writes them as
                        ' tables.
                        Yield String.Join(vbTab, r.Cells.Select(Function(c) c.GetText().TrimEnd(ControlChar.CellChar).Replace(ControlChar.Cr, " ").Trim()))
                    Next
                Else
                    Yield VisibleText(n)
                End If
            Next
        Next
    End Function

    ''' <summary>The text a reader sees: field codes left out, results kept, control marks dropped.</summary>
    Friend Shared Function VisibleText(n As Node) As String
        Dim sb As New StringBuilder()
        Dim composite = TryCast(n, CompositeNode)
        If composite Is Nothing Then Return n.GetText()
        Dim depthInCode As Integer = 0
        Dim stack As New Stack(Of Boolean)
        For Each d In composite.Descendants()
            Select Case True
                Case TypeOf d Is Fields.FieldStart : stack.Push(True)
                Case TypeOf d Is Fields.FieldSeparator : If stack.Count > 0 Then stack.Pop() : stack.Push(False)
                Case TypeOf d Is Fields.FieldEnd : If stack.Count > 0 Then stack.Pop()
                Case TypeOf d Is Run
                    If Not stack.Contains(True) Then sb.Append(DirectCast(d, Run).Text)
                Case TypeOf d Is Paragraph
                    If sb.Length > 0 AndAlso d IsNot composite Then sb.Append(vbLf)
            End Select
        Next
        Return sb.ToString().Replace(ControlChar.LineBreak, vbLf)
    End Function

    Public Shared Function ToRtf(doc As Document) As String
        ' Every document is written in one font at 12 points with no formatting from its runs;
        ' Aspose.Words writes the document's own fonts and styles.
        Dim sb As New StringBuilder("{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0 Times New Roman;}}{\*\userprops ")
        ' Custom properties, as Word writes them (\proptype 3: integer, 30: text).
        For Each kv In doc.CustomPairs()
            sb.Append("{\propname ").Append(Escape(kv.Key)).Append("}\proptype").Append(If(TypeOf kv.Value Is Integer, 3, 30)).Append("{\staticval ").Append(Escape(Convert.ToString(kv.Value, Globalization.CultureInfo.InvariantCulture))).Append("}")
        Next
        sb.Append("}\f0\fs24 ")
        For Each block In Blocks(doc)
            sb.Append(Escape(block)).Append("\par ")
        Next
        sb.Append("}")
        Return sb.ToString()
    End Function

    ''' <summary>Text as RTF: \ { } escaped, line breaks and tabs as control words, other than ASCII as \uN.</summary>
    Private Shared Function Escape(text As String) As String
        Dim sb As New StringBuilder()
        For Each ch In text
            Select Case ch
                Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                Case ChrW(10) : sb.Append("\line ")
                Case ChrW(9) : sb.Append("\tab ")
                Case Else
                    If AscW(ch) < 128 Then sb.Append(ch) Else sb.Append("\u" & CShort(AscW(ch) - If(AscW(ch) > 32767, 65536, 0)) & "?")
            End Select
        Next
        Return sb.ToString()
    End Function

    Public Shared Function ToHtml(doc As Document) As String
        Dim sb As New StringBuilder("<html><body>")
        For Each block In Blocks(doc)
            sb.Append("<p>").Append(System.Net.WebUtility.HtmlEncode(block).Replace(vbLf, "<br/>")).Append("</p>")
        Next
        sb.Append("</body></html>")
        Return sb.ToString()
    End Function

    Friend Shared Function Lines(doc As Document) As List(Of String)
        Return Blocks(doc).ToList()
    End Function

End Class
