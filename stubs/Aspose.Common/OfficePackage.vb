' Part of the Aspose stand-ins (stubs/Aspose.*): shared source, compiled into each stand-in assembly.
' Reads and writes the document properties of Office files by handing on to served packages:
' DocumentFormat.OpenXml for .docx/.xlsx/.pptx (core, extended and custom parts) and NPOI's HPSF for
' the binary .doc/.xls/.ppt (SummaryInformation, DocumentSummaryInformation, custom properties).
' Also tells an encrypted file from a plain one (OOXML in an encrypted OLE2 container, the .doc
' FIB flag, the .xls FILEPASS record, the .ppt encrypted-summary stream).

Imports System.IO
Imports DocumentFormat.OpenXml.Packaging

Namespace Internal

    Friend Enum OfficeContainer
        Unknown
        Zip
        Ole2
    End Enum

    Friend NotInheritable Class OfficePackage

        Private Sub New()
        End Sub

        Private Shared ReadOnly XCustom As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"
        Private Shared ReadOnly XExtended As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/extended-properties"
        Private Shared ReadOnly XVt As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes"
        Private Const CustomFormatId As String = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"

        Public Shared Function ReadAll(stream As Stream) As Byte()
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            Dim ms As New MemoryStream()
            If stream.CanSeek Then stream.Position = 0
            stream.CopyTo(ms)
            Return ms.ToArray()
        End Function

        Public Shared Function Container(bytes As Byte()) As OfficeContainer
            If bytes Is Nothing OrElse bytes.Length < 8 Then Return OfficeContainer.Unknown
            If bytes(0) = &H50 AndAlso bytes(1) = &H4B AndAlso bytes(2) = 3 AndAlso bytes(3) = 4 Then Return OfficeContainer.Zip
            If bytes(0) = &HD0 AndAlso bytes(1) = &HCF AndAlso bytes(2) = &H11 AndAlso bytes(3) = &HE0 AndAlso
               bytes(4) = &HA1 AndAlso bytes(5) = &HB1 AndAlso bytes(6) = &H1A AndAlso bytes(7) = &HE1 Then Return OfficeContainer.Ole2
            Return OfficeContainer.Unknown
        End Function

        ''' <summary>The OLE2 stream names at the root of a compound file.</summary>
        Public Shared Function OleEntries(bytes As Byte()) As List(Of String)
            Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(bytes))
            Return fs.Root.EntryNames.Cast(Of String)().ToList()
        End Function

        Private Shared Function OleStream(bytes As Byte(), name As String) As Byte()
            Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(bytes))
            If Not fs.Root.HasEntry(name) Then Return Nothing
            Using input = fs.CreateDocumentInputStream(name)
                Dim ms As New MemoryStream()
                input.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>True when the file is password-protected (encrypted).</summary>
        Public Shared Function IsEncrypted(bytes As Byte()) As Boolean
            If Container(bytes) <> OfficeContainer.Ole2 Then Return False
            Dim names As List(Of String)
            Try
                names = OleEntries(bytes)
            Catch
                Return False
            End Try
            ' OOXML saved with a password: an OLE2 container holding EncryptionInfo/EncryptedPackage.
            If names.Contains("EncryptionInfo") OrElse names.Contains("EncryptedPackage") Then Return True
            If names.Contains("EncryptedSummary") Then Return True
            If names.Contains("WordDocument") Then
                Dim fib = OleStream(bytes, "WordDocument")
                ' FIB base, offset 0x0A: flags; bit 8 = fEncrypted.
                If fib IsNot Nothing AndAlso fib.Length > 12 AndAlso (BitConverter.ToUInt16(fib, &HA) And &H100) <> 0 Then Return True
            End If
            Dim book As String = If(names.Contains("Workbook"), "Workbook", If(names.Contains("Book"), "Book", Nothing))
            If book IsNot Nothing Then
                Dim data = OleStream(bytes, book)
                ' Records of the first (globals) substream, up to its EOF: FILEPASS (0x2F) means encrypted.
                Dim pos As Integer = 0
                While data IsNot Nothing AndAlso pos + 4 <= data.Length
                    Dim id = BitConverter.ToUInt16(data, pos)
                    Dim len = BitConverter.ToUInt16(data, pos + 2)
                    If id = &H2F Then Return True
                    If id = &HA Then Exit While
                    pos += 4 + len
                End While
            End If
            Return False
        End Function

        ' ---------------------------------------------------------------- built-in properties

        ''' <summary>
        ''' The built-in properties under the names of the Aspose object models (Author, CreateTime,
        ''' LastSavedTime, Pages, ...), in a fixed order, with the values found in the file.
        ''' </summary>
        Public Shared Function ReadBuiltIn(bytes As Byte()) As List(Of KeyValuePair(Of String, Object))
            Select Case Container(bytes)
                Case OfficeContainer.Zip : Return ReadBuiltInOoxml(bytes)
                Case OfficeContainer.Ole2 : Return ReadBuiltInOle(bytes)
                Case Else : Return New List(Of KeyValuePair(Of String, Object))()
            End Select
        End Function

        Private Shared Sub Add(list As List(Of KeyValuePair(Of String, Object)), name As String, value As Object)
            list.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        Private Shared Function OpenPackage(ms As Stream, editable As Boolean) As OpenXmlPackage
            Dim names As New List(Of String)
            Using zip As New System.IO.Compression.ZipArchive(ms, System.IO.Compression.ZipArchiveMode.Read, True)
                names = zip.Entries.Select(Function(e) e.FullName).ToList()
            End Using
            ms.Position = 0
            If names.Any(Function(n) n.StartsWith("word/")) Then Return WordprocessingDocument.Open(ms, editable)
            If names.Any(Function(n) n.StartsWith("xl/")) Then Return SpreadsheetDocument.Open(ms, editable)
            If names.Any(Function(n) n.StartsWith("ppt/")) Then Return PresentationDocument.Open(ms, editable)
            Throw New InvalidDataException("Not an Office Open XML document.")
        End Function

        Private Shared Function PartXml(Of T As OpenXmlPart)(pkg As OpenXmlPackage) As XDocument
            Dim part As T = pkg.GetPartsOfType(Of T)().FirstOrDefault()
            If part Is Nothing Then Return Nothing
            Using s = part.GetStream(FileMode.Open, FileAccess.Read)
                If s.Length = 0 Then Return Nothing
                Return XDocument.Load(s)
            End Using
        End Function

        Private Shared Function ReadBuiltInOoxml(bytes As Byte()) As List(Of KeyValuePair(Of String, Object))
            Dim list As New List(Of KeyValuePair(Of String, Object))
            Using ms As New MemoryStream(bytes, False)
                Using pkg = OpenPackage(ms, False)
                    Dim core = pkg.PackageProperties
                    Dim app = PartXml(Of ExtendedFilePropertiesPart)(pkg)
                    Dim ext = Function(n As String) As String
                                  If app Is Nothing Then Return Nothing
                                  Dim e = app.Root.Element(XExtended + n)
                                  Return If(e Is Nothing, Nothing, e.Value)
                              End Function
                    Dim extInt = Function(n As String) As Integer
                                     Dim v = ext(n)
                                     Dim i As Integer
                                     Return If(Integer.TryParse(v, i), i, 0)
                                 End Function
                    Add(list, "Author", If(core.Creator, String.Empty))
                    Add(list, "Bytes", bytes.Length)
                    Add(list, "Category", If(core.Category, String.Empty))
                    Add(list, "Characters", extInt("Characters"))
                    Add(list, "CharactersWithSpaces", extInt("CharactersWithSpaces"))
                    Add(list, "Comments", If(core.Description, String.Empty))
                    Add(list, "Company", If(ext("Company"), String.Empty))
                    Add(list, "ContentStatus", If(core.ContentStatus, String.Empty))
                    Add(list, "ContentType", If(core.ContentType, String.Empty))
                    Add(list, "CreateTime", If(core.Created, DateTime.MinValue))
                    Add(list, "HeadingPairs", VectorValues(app, "HeadingPairs"))
                    Add(list, "HyperlinkBase", If(ext("HyperlinkBase"), String.Empty))
                    Add(list, "Keywords", If(core.Keywords, String.Empty))
                    Add(list, "LastPrinted", If(core.LastPrinted, DateTime.MinValue))
                    Add(list, "LastSavedBy", If(core.LastModifiedBy, String.Empty))
                    Add(list, "LastSavedTime", If(core.Modified, DateTime.MinValue))
                    Add(list, "Lines", extInt("Lines"))
                    Add(list, "Manager", If(ext("Manager"), String.Empty))
                    Add(list, "NameOfApplication", If(ext("Application"), String.Empty))
                    Add(list, "Pages", extInt("Pages"))
                    Add(list, "Paragraphs", extInt("Paragraphs"))
                    Add(list, "PresentationFormat", If(ext("PresentationFormat"), String.Empty))
                    Dim rev As Integer
                    Integer.TryParse(core.Revision, rev)
                    Add(list, "RevisionNumber", rev)
                    Add(list, "Security", extInt("DocSecurity"))
                    Add(list, "SharedDoc", String.Equals(ext("SharedDoc"), "true", StringComparison.OrdinalIgnoreCase))
                    Add(list, "Slides", extInt("Slides"))
                    Add(list, "HiddenSlides", extInt("HiddenSlides"))
                    Add(list, "Subject", If(core.Subject, String.Empty))
                    Add(list, "Template", If(ext("Template"), String.Empty))
                    Add(list, "Title", If(core.Title, String.Empty))
                    Add(list, "TitlesOfParts", VectorValues(app, "TitlesOfParts"))
                    Add(list, "TotalEditingTime", extInt("TotalTime"))
                    Add(list, "Version", If(ext("AppVersion"), String.Empty))
                    Add(list, "Words", extInt("Words"))
                End Using
            End Using
            Return list
        End Function

        Private Shared Function VectorValues(app As XDocument, name As String) As Object()
            If app Is Nothing Then Return New Object() {}
            Dim e = app.Root.Element(XExtended + name)
            If e Is Nothing Then Return New Object() {}
            Return e.Descendants().Where(Function(x) x.Name.Namespace = XVt AndAlso Not x.HasElements AndAlso x.Name.LocalName <> "vector").
                Select(Function(x) CObj(x.Value)).ToArray()
        End Function

        Private Shared Function OleDocument(bytes As Byte()) As NPOI.HPSF.HPSFPropertiesOnlyDocument
            Return New NPOI.HPSF.HPSFPropertiesOnlyDocument(New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(bytes)))
        End Function

        Private Shared Function ReadBuiltInOle(bytes As Byte()) As List(Of KeyValuePair(Of String, Object))
            Dim list As New List(Of KeyValuePair(Of String, Object))
            Dim doc = OleDocument(bytes)
            Dim si = doc.SummaryInformation
            Dim dsi = doc.DocumentSummaryInformation
            Dim d = Function(v As DateTime?) As Object
                        Return If(v.HasValue, v.Value, DateTime.MinValue)
                    End Function
            Add(list, "Author", If(si Is Nothing, String.Empty, If(si.Author, String.Empty)))
            Add(list, "Bytes", bytes.Length)
            Add(list, "Category", If(dsi Is Nothing, String.Empty, If(dsi.Category, String.Empty)))
            Add(list, "Characters", If(si Is Nothing, 0, si.CharCount))
            Add(list, "CharactersWithSpaces", If(dsi Is Nothing, 0, dsi.CharCountWithSpaces))
            Add(list, "Comments", If(si Is Nothing, String.Empty, If(si.Comments, String.Empty)))
            Add(list, "Company", If(dsi Is Nothing, String.Empty, If(dsi.Company, String.Empty)))
            Add(list, "CreateTime", If(si Is Nothing, DateTime.MinValue, d(si.CreateDateTime)))
            Add(list, "Keywords", If(si Is Nothing, String.Empty, If(si.Keywords, String.Empty)))
            Add(list, "LastPrinted", If(si Is Nothing, DateTime.MinValue, d(si.LastPrinted)))
            Add(list, "LastSavedBy", If(si Is Nothing, String.Empty, If(si.LastAuthor, String.Empty)))
            Add(list, "LastSavedTime", If(si Is Nothing, DateTime.MinValue, d(si.LastSaveDateTime)))
            Add(list, "Lines", If(dsi Is Nothing, 0, dsi.LineCount))
            Add(list, "Manager", If(dsi Is Nothing, String.Empty, If(dsi.Manager, String.Empty)))
            Add(list, "NameOfApplication", If(si Is Nothing, String.Empty, If(si.ApplicationName, String.Empty)))
            Add(list, "Pages", If(si Is Nothing, 0, si.PageCount))
            Add(list, "Paragraphs", If(dsi Is Nothing, 0, dsi.ParCount))
            Add(list, "PresentationFormat", If(dsi Is Nothing, String.Empty, If(dsi.PresentationFormat, String.Empty)))
            Dim rev As Integer
            If si IsNot Nothing Then Integer.TryParse(si.RevNumber, rev)
            Add(list, "RevisionNumber", rev)
            Add(list, "Security", If(si Is Nothing, 0, si.Security))
            Add(list, "Slides", If(dsi Is Nothing, 0, dsi.SlideCount))
            Add(list, "HiddenSlides", If(dsi Is Nothing, 0, dsi.HiddenCount))
            Add(list, "Subject", If(si Is Nothing, String.Empty, If(si.Subject, String.Empty)))
            Add(list, "Template", If(si Is Nothing, String.Empty, If(si.Template, String.Empty)))
            Add(list, "Title", If(si Is Nothing, String.Empty, If(si.Title, String.Empty)))
            ' Edit time is stored in 100 ns units; the models give minutes.
            Add(list, "TotalEditingTime", If(si Is Nothing, 0, CInt(si.EditTime \ 600000000L)))
            Add(list, "Words", If(si Is Nothing, 0, si.WordCount))
            Return list
        End Function

        ' ---------------------------------------------------------------- custom properties

        Public Shared Function ReadCustom(bytes As Byte()) As List(Of KeyValuePair(Of String, Object))
            Dim list As New List(Of KeyValuePair(Of String, Object))
            Select Case Container(bytes)
                Case OfficeContainer.Zip
                    Using ms As New MemoryStream(bytes, False)
                        Using pkg = OpenPackage(ms, False)
                            Dim xml = PartXml(Of CustomFilePropertiesPart)(pkg)
                            If xml IsNot Nothing Then
                                For Each p In xml.Root.Elements(XCustom + "property")
                                    Dim v = p.Elements().FirstOrDefault()
                                    Add(list, CStr(p.Attribute("name")), VtValue(v))
                                Next
                            End If
                        End Using
                    End Using
                Case OfficeContainer.Ole2
                    Dim doc = OleDocument(bytes)
                    If doc.DocumentSummaryInformation IsNot Nothing AndAlso doc.DocumentSummaryInformation.CustomProperties IsNot Nothing Then
                        Dim cp = doc.DocumentSummaryInformation.CustomProperties
                        For Each entry As System.Collections.DictionaryEntry In cp
                            Dim prop = TryCast(entry.Value, NPOI.HPSF.CustomProperty)
                            If prop IsNot Nothing AndAlso prop.Name IsNot Nothing Then Add(list, prop.Name, prop.Value)
                        Next
                    End If
            End Select
            Return list
        End Function

        Private Shared Function VtValue(v As XElement) As Object
            If v Is Nothing Then Return String.Empty
            Select Case v.Name.LocalName
                Case "i4", "int", "i2", "i1", "ui1", "ui2", "ui4", "uint" : Return CInt(v.Value)
                Case "i8", "ui8" : Return CLng(v.Value)
                Case "r4", "r8", "decimal" : Return Double.Parse(v.Value, Globalization.CultureInfo.InvariantCulture)
                Case "bool" : Return v.Value = "1" OrElse String.Equals(v.Value, "true", StringComparison.OrdinalIgnoreCase)
                Case "filetime", "date" : Return DateTime.Parse(v.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal)
                Case Else : Return v.Value
            End Select
        End Function

        Private Shared Function VtElement(value As Object) As XElement
            Select Case True
                Case TypeOf value Is Boolean : Return New XElement(XVt + "bool", If(CBool(value), "true", "false"))
                Case TypeOf value Is Integer, TypeOf value Is Short, TypeOf value Is Byte : Return New XElement(XVt + "i4", CInt(value))
                Case TypeOf value Is Long : Return New XElement(XVt + "i8", CLng(value))
                Case TypeOf value Is Double, TypeOf value Is Single, TypeOf value Is Decimal
                    Return New XElement(XVt + "r8", CDbl(value).ToString(Globalization.CultureInfo.InvariantCulture))
                Case TypeOf value Is DateTime : Return New XElement(XVt + "filetime", CDate(value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ"))
                Case Else : Return New XElement(XVt + "lpwstr", If(value Is Nothing, String.Empty, value.ToString()))
            End Select
        End Function

        ''' <summary>Returns the file with its custom properties replaced by <paramref name="custom"/>.</summary>
        Public Shared Function WriteCustom(bytes As Byte(), custom As IEnumerable(Of KeyValuePair(Of String, Object))) As Byte()
            Select Case Container(bytes)
                Case OfficeContainer.Zip
                    Dim ms As New MemoryStream()
                    ms.Write(bytes, 0, bytes.Length)
                    ms.Position = 0
                    Using pkg = OpenPackage(ms, True)
                        Dim part As CustomFilePropertiesPart = pkg.GetPartsOfType(Of CustomFilePropertiesPart)().FirstOrDefault()
                        If part Is Nothing Then part = pkg.AddNewPart(Of CustomFilePropertiesPart)()
                        Dim root As New XElement(XCustom + "Properties",
                                                 New XAttribute(XNamespace.Xmlns + "vt", XVt.NamespaceName))
                        Dim pid As Integer = 2
                        For Each kv In custom
                            root.Add(New XElement(XCustom + "property",
                                                  New XAttribute("fmtid", CustomFormatId),
                                                  New XAttribute("pid", pid),
                                                  New XAttribute("name", kv.Key),
                                                  VtElement(kv.Value)))
                            pid += 1
                        Next
                        Using s = part.GetStream(FileMode.Create, FileAccess.Write)
                            Dim xdoc As New XDocument(New XDeclaration("1.0", "UTF-8", "yes"), root)
                            xdoc.Save(s)
                        End Using
                    End Using
                    Return ms.ToArray()
                Case OfficeContainer.Ole2
                    Dim doc = OleDocument(bytes)
                    If doc.DocumentSummaryInformation Is Nothing Then doc.CreateInformationProperties()
                    Dim read = If(doc.DocumentSummaryInformation.CustomProperties, New NPOI.HPSF.CustomProperties()).Cast(Of System.Collections.DictionaryEntry)().Select(Function(e) DirectCast(e.Value, NPOI.HPSF.CustomProperty)).ToList()
                    Dim cp As New NPOI.HPSF.CustomProperties()
                    For Each kv In custom
                        Select Case True
                            ' A value read as bytes (_PID_GUID, _PID_HLINKS...) is written back as it was, with its type.
                            Case TypeOf kv.Value Is Byte() : cp.Put(kv.Key, New NPOI.HPSF.CustomProperty(New NPOI.HPSF.Property(cp.Count + 2, read.First(Function(p) p.Name = kv.Key).Type, kv.Value), kv.Key))
                            Case TypeOf kv.Value Is Boolean : cp.Put(kv.Key, CBool(kv.Value))
                            Case TypeOf kv.Value Is Integer : cp.Put(kv.Key, CInt(kv.Value))
                            Case TypeOf kv.Value Is Long : cp.Put(kv.Key, CLng(kv.Value))
                            Case TypeOf kv.Value Is Double : cp.Put(kv.Key, CDbl(kv.Value))
                            Case TypeOf kv.Value Is DateTime : cp.Put(kv.Key, CDate(kv.Value))
                            Case Else : cp.Put(kv.Key, If(kv.Value Is Nothing, String.Empty, kv.Value.ToString()))
                        End Select
                    Next
                    If cp.Count = 0 Then
                        doc.DocumentSummaryInformation.RemoveCustomProperties()
                    Else
                        doc.DocumentSummaryInformation.CustomProperties = cp
                    End If
                    Dim output As New MemoryStream()
                    doc.Write(output)
                    Return output.ToArray()
                Case Else
                    Return bytes
            End Select
        End Function

    End Class

End Namespace
