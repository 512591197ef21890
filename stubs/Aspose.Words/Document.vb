' Stand-in for Aspose.Words (paid, not served): the document. Loads .docx (DocumentFormat.OpenXml
' package, body read into the node tree), .rtf/.html/.txt (their text), .doc (its properties through
' NPOI; no served package reads the .doc body); saves .docx, .rtf, .txt, .html, and PDF (the text on
' pages, drawn with PDFsharp). A .doc is saved back as the original file with its custom properties
' updated when it was loaded from one, else as .docx content.

Imports System.IO
Imports Aspose.Words.Internal
Imports Aspose.Words.Properties

Public MustInherit Class DocumentBase
    Inherits CompositeNode

    Protected Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Overrides ReadOnly Property Document As DocumentBase
        Get
            Return Me
        End Get
    End Property

    Public Function ImportNode(srcNode As Node, isImportChildren As Boolean) As Node
        Return srcNode.CloneTo(Me, isImportChildren)
    End Function

    ''' <summary>
    ''' importFormatMode is ignored here; in Aspose.Words it decides how the imported node's styles
    ''' are mapped into this document.
    ''' </summary>
    Public Function ImportNode(srcNode As Node, isImportChildren As Boolean, importFormatMode As ImportFormatMode) As Node
        Return srcNode.CloneTo(Me, isImportChildren)
    End Function

End Class

Public Enum ImportFormatMode
    UseDestinationStyles = 0
    KeepSourceFormatting = 1
    KeepDifferentStyles = 2
End Enum

Public Class LoadOptions
    Public Sub New()
    End Sub

    Public Property Encoding As Text.Encoding
End Class

Public Class NodeImporter
    Private ReadOnly _dst As DocumentBase

    Public Sub New(srcDoc As DocumentBase, dstDoc As DocumentBase, importFormatMode As ImportFormatMode)
        _dst = dstDoc
    End Sub

    Public Function ImportNode(srcNode As Node, isImportChildren As Boolean) As Node
        Return srcNode.CloneTo(_dst, isImportChildren)
    End Function
End Class

Public Class Document
    Inherits DocumentBase

    ''' <summary>The file the document was read from (a .docx package or a .doc), kept to save back into.</summary>
    Friend SourceBytes As Byte()
    Friend SourceFormat As LoadFormat = LoadFormat.Docx

    Private ReadOnly _builtIn As New BuiltInDocumentProperties()
    Private ReadOnly _custom As New CustomDocumentProperties()
    Private ReadOnly _mailMerge As MailMerging.MailMerge

    ''' <summary>A blank document: one section with one empty paragraph.</summary>
    Public Sub New()
        MyBase.New()
        _mailMerge = New MailMerging.MailMerge(Me)
        Dim s As New Section(Me)
        AppendChild(s)
        s.EnsureMinimum()
        _builtIn.Load(New KeyValuePair(Of String, Object)() {
            New KeyValuePair(Of String, Object)("Author", String.Empty),
            New KeyValuePair(Of String, Object)("Title", String.Empty),
            New KeyValuePair(Of String, Object)("CreateTime", DateTime.Now)})
    End Sub

    Public Sub New(fileName As String)
        Me.New(fileName, Nothing)
    End Sub

    Public Sub New(fileName As String, loadOptions As LoadOptions)
        MyBase.New()
        _mailMerge = New MailMerging.MailMerge(Me)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("Le fichier n'existe pas.", fileName)
        Load(File.ReadAllBytes(fileName), loadOptions)
    End Sub

    Public Sub New(stream As Stream)
        Me.New(stream, Nothing)
    End Sub

    Public Sub New(stream As Stream, loadOptions As LoadOptions)
        MyBase.New()
        _mailMerge = New MailMerging.MailMerge(Me)
        Load(OfficePackage.ReadAll(stream), loadOptions)
    End Sub

    Private Sub Load(bytes As Byte(), options As LoadOptions)
        Dim info = FileFormatUtil.Detect(bytes)
        If info.IsEncrypted Then Throw New IncorrectPasswordException("The document password is incorrect.")
        Dim format = info.LoadFormat
        SourceFormat = format
        Select Case format
            Case LoadFormat.Docx, LoadFormat.Docm, LoadFormat.Dotx
                SourceBytes = bytes
                DocxReader.Read(Me, bytes)
            ' The .doc body is not read in this stub: the document gets one blank section plus the
            ' properties loaded below, unlike Aspose.Words, which loads the whole .doc content.
            Case LoadFormat.Doc, LoadFormat.Dot
                SourceBytes = bytes
                Dim s As New Section(Me)
                AppendChild(s)
                s.EnsureMinimum()
            Case LoadFormat.Rtf
                TextReaders.ReadRtf(Me, bytes)
            Case LoadFormat.Html
                Dim enc = If(options IsNot Nothing AndAlso options.Encoding IsNot Nothing, options.Encoding, Text.Encoding.UTF8)
                TextReaders.ReadHtml(Me, enc.GetString(bytes))
            Case Else
                Dim enc = If(options IsNot Nothing AndAlso options.Encoding IsNot Nothing, options.Encoding, Text.Encoding.UTF8)
                TextReaders.ReadText(Me, enc.GetString(bytes))
        End Select
        If SourceBytes IsNot Nothing Then
            _builtIn.Load(OfficePackage.ReadBuiltIn(SourceBytes))
            _custom.Load(OfficePackage.ReadCustom(SourceBytes))
        End If
        If Sections.Count = 0 Then
            Dim s As New Section(Me)
            AppendChild(s)
            s.EnsureMinimum()
        End If
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
        Get
            Return NodeType.Document
        End Get
    End Property

    Public ReadOnly Property BuiltInDocumentProperties As BuiltInDocumentProperties
        Get
            Return _builtIn
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As CustomDocumentProperties
        Get
            Return _custom
        End Get
    End Property

    ''' <summary>The styles part of the document (read from the .docx; an empty set otherwise).</summary>
    Friend StylesXml As Xml.Linq.XElement

    Public ReadOnly Property Styles As StyleCollection
        Get
            If StylesXml Is Nothing Then StylesXml = New Xml.Linq.XElement(W.W + "styles")
            Return New StyleCollection(StylesXml)
        End Get
    End Property

    Public ReadOnly Property MailMerge As MailMerging.MailMerge
        Get
            Return _mailMerge
        End Get
    End Property

    Public ReadOnly Property Sections As SectionCollection
        Get
            Return New SectionCollection(Me)
        End Get
    End Property

    Public ReadOnly Property FirstSection As Section
        Get
            Return Children.OfType(Of Section)().FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property LastSection As Section
        Get
            Return Children.OfType(Of Section)().LastOrDefault()
        End Get
    End Property

    ''' <summary>The number of pages of the document laid out as its PDF output.</summary>
    Public ReadOnly Property PageCount As Integer
        Get
            ' The count comes from this stub's own text-only PDF layout, so it can differ from
            ' Aspose.Words, which counts pages of the fully formatted layout.
            Return PdfOutput.CountPages(Me)
        End Get
    End Property

    ''' <summary>
    ''' Only stored; nothing in this stub reads it, unlike Aspose.Words, where it asks for styles to
    ''' be refreshed from the attached template.
    ''' </summary>
    Public Property AutomaticallyUpdateSyles As Boolean

    ''' <summary>Appends the sections of another document (deep copies).</summary>
    Public Sub AppendDocument(srcDoc As Document, importFormatMode As ImportFormatMode)
        For Each s In srcDoc.Sections.ToList()
            Dim copy = DirectCast(s.CloneTo(Me, True), Section)
            DocxReader.DropForeignReferences(copy)
            AppendChild(copy)
        Next
    End Sub

    Public Overloads Function Clone() As Document
        Dim d As New Document()
        d.RemoveAllChildren()
        d.SourceBytes = SourceBytes
        d.SourceFormat = SourceFormat
        d.StylesXml = Node.CopyXml(StylesXml)
        d._builtIn.Load(_builtIn.Pairs())
        d._custom.Load(_custom.Pairs())
        CloneChildrenInto(d, d)
        Return d
    End Function

    Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
        Return Clone()
    End Function

    ' ------------------------------------------------------------------------ saving

    Public Sub Save(fileName As String)
        Save(fileName, FormatOfName(fileName))
    End Sub

    Public Sub Save(fileName As String, saveFormat As SaveFormat)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            Save(fs, saveFormat)
        End Using
    End Sub

    Public Sub Save(stream As Stream, saveFormat As SaveFormat)
        Dim bytes As Byte()
        Select Case saveFormat
            Case SaveFormat.Pdf
                bytes = PdfOutput.Render(Me)
            Case SaveFormat.Rtf
                bytes = Text.Encoding.ASCII.GetBytes(TextWriters.ToRtf(Me))
            Case SaveFormat.Text
                bytes = Text.Encoding.UTF8.GetBytes(ToString(SaveFormat.Text))
            Case SaveFormat.Html
                bytes = Text.Encoding.UTF8.GetBytes(TextWriters.ToHtml(Me))
            ' No .doc is written here: a loaded .doc comes back as its original bytes with only
            ' the custom properties rewritten, anything else as .docx content, unlike
            ' Aspose.Words, which writes the current tree in .doc format.
            Case SaveFormat.Doc, SaveFormat.Dot
                If SourceFormat = LoadFormat.Doc AndAlso SourceBytes IsNot Nothing Then
                    bytes = OfficePackage.WriteCustom(SourceBytes, _custom.Pairs())
                Else
                    bytes = DocxWriter.Write(Me)
                End If
            Case Else
                bytes = DocxWriter.Write(Me)
        End Select
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Friend Function CustomPairs() As List(Of KeyValuePair(Of String, Object))
        Return _custom.Pairs()
    End Function

    Private Shared Function FormatOfName(fileName As String) As SaveFormat
        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".pdf" : Return SaveFormat.Pdf
            Case ".rtf" : Return SaveFormat.Rtf
            Case ".txt" : Return SaveFormat.Text
            Case ".htm", ".html" : Return SaveFormat.Html
            Case ".doc" : Return SaveFormat.Doc
            Case ".dot" : Return SaveFormat.Dot
            Case Else : Return SaveFormat.Docx
        End Select
    End Function

End Class
