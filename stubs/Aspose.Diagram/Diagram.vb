' Stand-in for Aspose.Diagram (paid, not served). A Visio drawing saved as PDF: no served package
' draws Visio, so each page's text (the shapes' text of a .vsdx or a .vdx) is written on a PDF page
' with PDFsharp; a binary .vsd gives an empty page. License.SetLicense always refuses.

Imports System.IO
Imports System.IO.Compression
Imports Aspose.Diagram.Internal

Public Class License
    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub
End Class

Public Enum SaveFileFormat
    VSDX = 0
    PDF = 1
    VSD = 2
End Enum

Public Class Diagram

    Private ReadOnly _pages As New List(Of String)

    Public Sub New(stream As Stream)
        Dim ms As New MemoryStream()
        stream.CopyTo(ms)
        ms.Position = 0
        Try
            Using zip As New ZipArchive(ms, ZipArchiveMode.Read)
                For Each entry In zip.Entries.Where(Function(e) e.FullName.StartsWith("visio/pages/page", StringComparison.OrdinalIgnoreCase) AndAlso e.FullName.EndsWith(".xml")).OrderBy(Function(e) e.FullName)
                    Using s = entry.Open()
                        _pages.Add(PageText(XDocument.Load(s)))
                    End Using
                Next
            End Using
        Catch ex As InvalidDataException
            ' Not zipped: a Visio XML drawing (.vdx) holds its pages in one XML document; a binary .vsd gives no text.
            Try
                _pages.AddRange(XDocument.Load(New MemoryStream(ms.ToArray())).Descendants().Where(Function(x) x.Name.LocalName = "Page").Select(AddressOf PageText))
            Catch notXml As Xml.XmlException
            End Try
        End Try
        If _pages.Count = 0 Then _pages.Add(String.Empty)
    End Sub

    ''' <summary>The text of a page's shapes, one line per shape.</summary>
    Private Shared Function PageText(page As XContainer) As String
        Return String.Join(vbLf, page.Descendants().Where(Function(x) x.Name.LocalName = "Text").Select(Function(x) x.Value.Trim()).Where(Function(t) t.Length > 0))
    End Function

    Public Sub New(fileName As String)
        Me.New(New MemoryStream(File.ReadAllBytes(fileName)))
    End Sub

    Public Sub Save(fileName As String, format As SaveFileFormat)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            Save(fs, format)
        End Using
    End Sub

    Public Sub Save(stream As Stream, format As SaveFileFormat)
        If format <> SaveFileFormat.PDF Then Throw New NotSupportedException("The stand-in saves drawings as PDF only.")
        Dim bytes = PdfText.Render(_pages.Select(Function(p, i) New TextBlock With {.Text = p, .PageBreakBefore = i > 0}), 842, 595, 36)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Class
