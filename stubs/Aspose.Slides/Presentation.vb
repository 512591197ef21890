' Stand-in for Aspose.Slides (paid, not served): presentation, slides and document properties.
' The slides of a .pptx (count, hidden flag, text) are read with DocumentFormat.OpenXml; a .ppt gives
' its counts from its property sets (NPOI HPSF). Saving writes the original file back with its custom
' properties updated; PDF output is each slide's text on a page (PDFsharp). License.SetLicense always
' refuses: no licence can be had here.

Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Aspose.Slides.Internal

Public Class License
    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub

    Public Sub SetLicense(stream As Stream)
        Throw New InvalidOperationException("No Aspose licence is available (stand-in).")
    End Sub
End Class

Public Class InvalidPasswordException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Namespace Export
    Public Enum SaveFormat
        Ppt = 0
        Pdf = 1
        Pps = 4
        Pptx = 5
        Ppsx = 6
        Pptm = 7
    End Enum
End Namespace

Public Interface ISlide
    Property Hidden As Boolean
End Interface

Public Class Slide
    Implements ISlide

    Friend Text As String = String.Empty

    Public Property Hidden As Boolean Implements ISlide.Hidden
End Class

Public Class SlideCollection
    Implements IEnumerable(Of ISlide)

    Friend ReadOnly Items As New List(Of Slide)

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As ISlide
        Get
            Return Items(index)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of ISlide) Implements IEnumerable(Of ISlide).GetEnumerator
        Return Items.Cast(Of ISlide)().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class Presentation
    Implements IDisposable

    Private ReadOnly _bytes As Byte()
    Private ReadOnly _slides As New SlideCollection()
    Private ReadOnly _properties As DocumentProperties

    ''' <summary>An empty presentation.</summary>
    Public Sub New()
        ' This empty presentation has no slides, unlike Aspose, where a new presentation starts
        ' with one blank slide.
        _properties = New DocumentProperties(New List(Of KeyValuePair(Of String, Object)), New List(Of KeyValuePair(Of String, Object)))
    End Sub

    Public Sub New(fileName As String)
        Me.New(File.ReadAllBytes(fileName), True)
    End Sub

    Public Sub New(stream As Stream)
        Me.New(OfficePackage.ReadAll(stream), True)
    End Sub

    Private Sub New(bytes As Byte(), read As Boolean)
        If OfficePackage.IsEncrypted(bytes) Then Throw New InvalidPasswordException("The presentation is protected by a password.")
        _bytes = bytes
        Dim builtIn = OfficePackage.ReadBuiltIn(bytes)
        _properties = New DocumentProperties(builtIn, OfficePackage.ReadCustom(bytes))
        Select Case OfficePackage.Container(bytes)
            Case OfficeContainer.Zip
                Dim a As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
                Using ms As New MemoryStream(bytes, False)
                    Using pkg = PresentationDocument.Open(ms, False)
                        Dim part = pkg.PresentationPart
                        Dim xml As XDocument
                        Using s = part.GetStream(FileMode.Open, FileAccess.Read)
                            xml = XDocument.Load(s)
                        End Using
                        Dim p As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
                        Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
                        For Each id In xml.Root.Descendants(p + "sldId")
                            Dim slidePart = DirectCast(part.GetPartById(CStr(id.Attribute(r + "id"))), SlidePart)
                            Dim slideXml As XDocument
                            Using s = slidePart.GetStream(FileMode.Open, FileAccess.Read)
                                slideXml = XDocument.Load(s)
                            End Using
                            Dim show = CStr(slideXml.Root.Attribute("show"))
                            Dim texts = slideXml.Descendants(a + "p").Select(Function(x) String.Concat(x.Descendants(a + "t").Select(Function(t) t.Value))).Where(Function(t) t.Length > 0)
                            _slides.Items.Add(New Slide With {.Hidden = show = "0" OrElse show = "false", .Text = String.Join(vbLf, texts)})
                        Next
                    End Using
                End Using
            Case OfficeContainer.Ole2
                ' The binary format's slides are not read; their count and hidden count come from the properties.
                Dim count = CInt(builtIn.First(Function(kv) kv.Key = "Slides").Value)
                Dim hidden = CInt(builtIn.First(Function(kv) kv.Key = "HiddenSlides").Value)
                For i = 1 To count
                    ' Aspose reads each slide's own hidden flag, but here the hidden ones are
                    ' taken to be the last slides: for example, with 10 slides and 2 hidden,
                    ' slides 9 and 10 are marked hidden.
                    _slides.Items.Add(New Slide With {.Hidden = i > count - hidden})
                Next
            Case Else
                Throw New InvalidDataException("The file is not a presentation.")
        End Select
    End Sub

    Public ReadOnly Property DocumentProperties As DocumentProperties
        Get
            Return _properties
        End Get
    End Property

    Public ReadOnly Property Slides As SlideCollection
        Get
            Return _slides
        End Get
    End Property

    Public Sub Save(fileName As String, format As Export.SaveFormat)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            Save(fs, format)
        End Using
    End Sub

    Public Sub Save(stream As Stream, format As Export.SaveFormat)
        Dim bytes As Byte()
        If format = Export.SaveFormat.Pdf Then
            Dim blocks = _slides.Items.Select(Function(s, i) New TextBlock With {.Text = s.Text, .Size = 16, .PageBreakBefore = i > 0}).ToList()
            If blocks.Count = 0 Then blocks.Add(New TextBlock())
            bytes = PdfText.Render(blocks, 720, 540, 48)
        ElseIf _bytes Is Nothing Then
            Throw New NotSupportedException("An empty presentation can only be saved as PDF by this stand-in.")
        Else
            ' Every format but Pdf writes the original bytes back with the custom properties
            ' updated, so the file is not converted to Ppt, Pptx or any other requested format,
            ' unlike Aspose, which saves in the format asked.
            bytes = OfficePackage.WriteCustom(_bytes, _properties.CustomPairs())
        End If
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>Built-in properties (typed) and custom properties (by name) of a presentation.</summary>
Public Class DocumentProperties

    Private ReadOnly _builtIn As Dictionary(Of String, Object)
    Private ReadOnly _custom As New List(Of KeyValuePair(Of String, Object))

    Friend Sub New(builtIn As IEnumerable(Of KeyValuePair(Of String, Object)), custom As IEnumerable(Of KeyValuePair(Of String, Object)))
        _builtIn = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In builtIn
            _builtIn(kv.Key) = kv.Value
        Next
        _custom.AddRange(custom)
    End Sub

    Friend Function CustomPairs() As List(Of KeyValuePair(Of String, Object))
        Return _custom.ToList()
    End Function

    Private Function Str(name As String) As String
        Dim v As Object = Nothing
        Return If(_builtIn.TryGetValue(name, v) AndAlso v IsNot Nothing, v.ToString(), String.Empty)
    End Function

    Private Function Num(name As String) As Integer
        Dim v As Object = Nothing
        Return If(_builtIn.TryGetValue(name, v) AndAlso v IsNot Nothing, Convert.ToInt32(v), 0)
    End Function

    Private Function Dat(name As String) As DateTime
        Dim v As Object = Nothing
        Return If(_builtIn.TryGetValue(name, v) AndAlso TypeOf v Is DateTime, CDate(v), DateTime.MinValue)
    End Function

    ''' <summary>
    ''' The built-in properties are read-only in this stub, unlike Aspose, where they can also be
    ''' set.
    ''' </summary>
    Public ReadOnly Property Author As String
        Get
            Return Str("Author")
        End Get
    End Property
    Public ReadOnly Property Category As String
        Get
            Return Str("Category")
        End Get
    End Property
    Public ReadOnly Property Comments As String
        Get
            Return Str("Comments")
        End Get
    End Property
    Public ReadOnly Property Company As String
        Get
            Return Str("Company")
        End Get
    End Property
    Public ReadOnly Property ContentStatus As String
        Get
            Return Str("ContentStatus")
        End Get
    End Property
    Public ReadOnly Property ContentType As String
        Get
            Return Str("ContentType")
        End Get
    End Property
    Public ReadOnly Property CreatedTime As DateTime
        Get
            Return Dat("CreateTime")
        End Get
    End Property
    Public ReadOnly Property Keywords As String
        Get
            Return Str("Keywords")
        End Get
    End Property
    Public ReadOnly Property LastPrinted As DateTime
        Get
            Return Dat("LastPrinted")
        End Get
    End Property
    Public ReadOnly Property LastSavedBy As String
        Get
            Return Str("LastSavedBy")
        End Get
    End Property
    Public ReadOnly Property LastSavedTime As DateTime
        Get
            Return Dat("LastSavedTime")
        End Get
    End Property
    Public ReadOnly Property Manager As String
        Get
            Return Str("Manager")
        End Get
    End Property
    Public ReadOnly Property NameOfApplication As String
        Get
            Return Str("NameOfApplication")
        End Get
    End Property
    Public ReadOnly Property PresentationFormat As String
        Get
            Return Str("PresentationFormat")
        End Get
    End Property
    Public ReadOnly Property RevisionNumber As Integer
        Get
            Return Num("RevisionNumber")
        End Get
    End Property
    Public ReadOnly Property SharedDoc As Boolean
        Get
            Dim v As Object = Nothing
            Return _builtIn.TryGetValue("SharedDoc", v) AndAlso TypeOf v Is Boolean AndAlso CBool(v)
        End Get
    End Property
    Public ReadOnly Property Subject As String
        Get
            Return Str("Subject")
        End Get
    End Property
    Public ReadOnly Property ApplicationTemplate As String
        Get
            Return Str("Template")
        End Get
    End Property
    Public ReadOnly Property Title As String
        Get
            Return Str("Title")
        End Get
    End Property
    Public ReadOnly Property TotalEditingTime As TimeSpan
        Get
            Return TimeSpan.FromMinutes(Num("TotalEditingTime"))
        End Get
    End Property

    Public ReadOnly Property CountOfCustomProperties As Integer
        Get
            Return _custom.Count
        End Get
    End Property

    ''' <summary>A custom property's value; reading one that does not exist throws, as the callers expect.</summary>
    Default Public Property Item(name As String) As Object
        Get
            Dim index = _custom.FindIndex(Function(kv) String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New ArgumentException("The custom property """ & name & """ does not exist.")
            Return _custom(index).Value
        End Get
        Set(value As Object)
            Dim index = _custom.FindIndex(Function(kv) String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase))
            Dim pair As New KeyValuePair(Of String, Object)(name, value)
            If index < 0 Then _custom.Add(pair) Else _custom(index) = pair
        End Set
    End Property

    Public Function RemoveCustomProperty(name As String) As Boolean
        Return _custom.RemoveAll(Function(kv) String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase)) > 0
    End Function

End Class
