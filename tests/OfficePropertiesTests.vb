Imports System.IO
Imports System.Threading
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports Wp = DocumentFormat.OpenXml.Wordprocessing
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

' Small Office files made by the tests (also used by ConversionTests).
Friend Module OfficeFiles

    Public Function TempPath(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "hlibs-" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' A .docx whose paragraphs are the given texts; "{{NAME}}" becomes a MERGEFIELD NAME, and a text
    ''' starting with "|" becomes a one-row table whose cells are split on "|".
    ''' </summary>
    Public Function MakeDocx(author As String, title As String, ParamArray paragraphs As String()) As String
        Dim file = TempPath(".docx")
        ' WordprocessingDocument.Create writes the package to the path; it is saved and closed
        ' when the Using block ends, so the path is returned only once the file is complete and
        ' can be reopened by the extractors.
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            Dim body As New Wp.Body()
            For Each para In paragraphs
                ' A text such as "|Nom|Montant" loses its leading bar and splits into the cells
                ' "Nom" and "Montant"; a trailing bar would add one more cell, empty.
                If para.StartsWith("|") Then
                    Dim row As New Wp.TableRow()
                    For Each cellText In para.Substring(1).Split("|"c)
                        row.Append(New Wp.TableCell(MakeParagraph(cellText)))
                    Next
                    ' The table gets empty TableProperties and a single row, so every table made
                    ' here is one row long.
                    body.Append(New Wp.Table(New Wp.TableProperties(), row))
                Else
                    body.Append(MakeParagraph(para))
                End If
            Next
            main.Document = New Wp.Document(body)
            ' The package's Creator and Title are what the Docx test later reads back as the
            ' Author and Title properties.
            doc.PackageProperties.Creator = author
            doc.PackageProperties.Title = title
        End Using
        Return file
    End Function

    Private Function MakeParagraph(text As String) As Wp.Paragraph
        Dim p As New Wp.Paragraph()
        ' Because the pattern captures the name, Regex.Split keeps it in the result: "Bonjour
        ' {{NOM}} !" gives {"Bonjour ", "NOM", " !"}, so even indexes hold plain text and odd
        ' indexes hold field names.
        Dim parts = System.Text.RegularExpressions.Regex.Split(text, "\{\{(\w+)\}\}")
        For i = 0 To parts.Length - 1
            If i Mod 2 = 0 Then
                ' Empty pieces, such as the "" before a field that opens the text, add no run;
                ' Preserve keeps the spaces next to a field from being dropped.
                If parts(i).Length > 0 Then p.Append(New Wp.Run(New Wp.Text(parts(i)) With {.Space = SpaceProcessingModeValues.Preserve}))
            Else
                ' The field's shown text is the name between « and », and its instruction is "
                ' MERGEFIELD NOM ", with the spaces around it.
                p.Append(New Wp.SimpleField(New Wp.Run(New Wp.Text(ChrW(171) & parts(i) & ChrW(187)))) With {.Instruction = " MERGEFIELD " & parts(i) & " "})
            End If
        Next
        Return p
    End Function

    ''' <summary>A one-sheet .xlsx with the given rows (inline strings).</summary>
    Public Function MakeXlsx(author As String, ParamArray rows As String()()) As String
        Dim file = TempPath(".xlsx")
        Using doc = SpreadsheetDocument.Create(file, SpreadsheetDocumentType.Workbook)
            Dim wb = doc.AddWorkbookPart()
            wb.Workbook = New S.Workbook()
            Dim ws = wb.AddNewPart(Of WorksheetPart)()
            Dim data As New S.SheetData()
            For r = 0 To rows.Length - 1
                ' Row indexes start at 1, so rows(0) becomes row 1.
                Dim row As New S.Row() With {.RowIndex = CUInt(r + 1)}
                For c = 0 To rows(r).Length - 1
                    ' The column letter counts up from A with the cell index, so rows(1)(1) gets
                    ' the reference "B2"; every value is stored as an inline string rather than in
                    ' a shared string table.
                    row.Append(New S.Cell(New S.InlineString(New S.Text(rows(r)(c)))) With {
                        .CellReference = ChrW(AscW("A"c) + c) & (r + 1).ToString(), .DataType = S.CellValues.InlineString})
                Next
                data.Append(row)
            Next
            ws.Worksheet = New S.Worksheet(data)
            ' The Sheets element is added after the worksheet is in place, and its Id is the
            ' relationship id that links the workbook to that worksheet part.
            wb.Workbook.AppendChild(New S.Sheets(New S.Sheet() With {.Id = wb.GetIdOfPart(ws), .SheetId = 1UI, .Name = "Feuil1"}))
            doc.PackageProperties.Creator = author
        End Using
        Return file
    End Function

    ''' <summary>A binary .ppt (its property sets only) with a binary custom property _PID_GUID, as PowerPoint writes it.</summary>
    Public Function MakePpt(guid As Byte()) As String
        Dim file = TempPath(".ppt")
        Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem()
        ' A zero-filled 64-byte stream named "PowerPoint Document" gives the container the stream
        ' name of a binary presentation; its content is never filled in.
        fs.CreateDocument(New MemoryStream(New Byte(63) {}), "PowerPoint Document")
        Dim summary = NPOI.HPSF.PropertySetFactory.CreateDocumentSummaryInformation()
        Dim custom As New NPOI.HPSF.CustomProperties()
        ' The property id is 2 and its type VT_BLOB, so the given bytes are stored as a binary
        ' custom property rather than as text.
        custom.Put("_PID_GUID", New NPOI.HPSF.CustomProperty(New NPOI.HPSF.Property(2, NPOI.HPSF.Variant.VT_BLOB, guid), "_PID_GUID"))
        summary.CustomProperties = custom
        Dim data As New MemoryStream()
        ' The summary is serialised to memory first because POIFSFileSystem.CreateDocument takes a
        ' stream, which is then stored under the standard DocumentSummaryInformation name.
        summary.Write(data)
        fs.CreateDocument(New MemoryStream(data.ToArray()), NPOI.HPSF.DocumentSummaryInformation.DEFAULT_STREAM_NAME)
        Using output = System.IO.File.Create(file)
            fs.WriteFileSystem(output)
        End Using
        Return file
    End Function

    ''' <summary>An OOXML file saved with a password: an OLE2 container holding EncryptionInfo.</summary>
    Public Function MakeEncrypted(extension As String) As String
        Dim file = TempPath(extension)
        Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem()
        ' Only the stream names EncryptionInfo and EncryptedPackage are set, both zero-filled, so
        ' the OLE2 container has the layout of a password-protected OOXML file under any of the
        ' extensions the caller passes.
        fs.CreateDocument(New MemoryStream(New Byte(63) {}), "EncryptionInfo")
        fs.CreateDocument(New MemoryStream(New Byte(511) {}), "EncryptedPackage")
        Using output = System.IO.File.Create(file)
            fs.WriteFileSystem(output)
        End Using
        Return file
    End Function

End Module

' Part 001: the Office property extractors as 004's Synchroniser365 and 013's
' OfficePropertiesParametersFacade call them (factory by extension, then ExtractAllProperties).
Public Class OfficePropertiesTests

    <Fact>
    Public Sub Factory_ChoosesTheExtractorByExtension()
        ' The checks show the factory ignores the folder and the case of the extension:
        ' "lettre.DOCX" and ".docx" choose the same extractor.
        Dim factory As New PGOfficePropertiesExtractorFactory()
        Assert.IsType(Of PGWordPropertiesExtractor)(factory.CreateExtractor("C:\dossier\lettre.doc"))
        Assert.IsType(Of PGWordExPropertiesExtractor)(factory.CreateExtractor("lettre.DOCX"))
        Assert.IsType(Of PGExcelPropertiesExtractor)(factory.CreateExtractor("budget.xls"))
        Assert.IsType(Of PGExcelExPropertiesExtractor)(factory.CreateExtractor("budget.xlsm"))
        Assert.IsType(Of PGPowerPointPropertiesExtractor)(factory.CreateExtractor("cours.ppt"))
        Assert.IsType(Of PGPowerPointExPropertiesExtractor)(factory.CreateExtractor("cours.pptx"))
        ' A name with no extension raises a plain Exception whose message is checked as written,
        ' not a typed exception.
        Assert.Equal("Fichier sans extension", Assert.Throws(Of Exception)(Function() factory.CreateExtractor("sansextension")).Message)
    End Sub

    <Fact>
    Public Sub Factory_UnsupportedExtension_RaisesUnsupportedFileException()
        Assert.Throws(Of UnsupportedFileException)(Function() New PGOfficePropertiesExtractorFactory().CreateExtractor("image.png"))
    End Sub

    <Fact>
    Public Sub ExtractAllProperties_Docx_ListsTheBuiltInProperties()
        Dim file = OfficeFiles.MakeDocx("Marie Tremblay", "Rapport annuel", "Bonjour")
        Try
            ' This test uses the overload that takes a path; the Xlsx test below uses the one that
            ' takes a stream.
            Dim props = New PGOfficePropertiesExtractorFactory().CreateExtractor(file).ExtractAllProperties(file)
            Assert.Equal("Marie Tremblay", props.Single(Function(p) p.Name = "Author").Value)
            Assert.Equal("Rapport annuel", props.Single(Function(p) p.Name = "Title").Value)
            Assert.Contains(props, Function(p) p.Name = "LastSavedTime")
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ExtractAllProperties_Xlsx_ListsTheBuiltInProperties()
        ' Each row is its own array, so this builds the cells A1 "Nom", B1 "Montant", A2 "Papier"
        ' and B2 "12".
        Dim file = OfficeFiles.MakeXlsx("Jean Gagnon", {"Nom", "Montant"}, {"Papier", "12"})
        Try
            Using stream = IO.File.OpenRead(file)
                Dim props = New PGOfficePropertiesExtractorFactory().CreateExtractor(file).ExtractAllProperties(stream)
                Assert.Equal("Jean Gagnon", props.Single(Function(p) p.Name = "Author").Value)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ExtractAllProperties_PasswordProtected_RaisesFileLockedByPassword()
        ' The same encrypted container is tried under each OOXML extension, since the factory
        ' chooses a different extractor for each one.
        For Each extension In {".docx", ".xlsx", ".pptx"}
            Dim file = OfficeFiles.MakeEncrypted(extension)
            Try
                Dim extractor = New PGOfficePropertiesExtractorFactory().CreateExtractor(file)
                Assert.Throws(Of FileLockedByPassword)(Function() extractor.ExtractAllProperties(file))
            Finally
                IO.File.Delete(file)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub ExtractAllProperties_DamagedFile_IsAGenericFailure()
        Dim file = OfficeFiles.TempPath(".docx")
        ' Twelve bytes that are not a readable package stand in for a damaged file.
        IO.File.WriteAllBytes(file, New Byte() {&H50, &H4B, 3, 4, 1, 2, 3, 4, 5, 6, 7, 8})
        Try
            ' Assert.Throws asks for the exact type Exception, so a subclass escaping from the
            ' extractor would fail this test as well.
            Dim ex = Assert.Throws(Of Exception)(Function() New PGWordExPropertiesExtractor().ExtractAllProperties(file))
            Assert.Equal("Échec de l’extraction des métadonnées du document.", ex.Message)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub GetAvailableOfficeProperty_ReadsTheResources()
        ' Both thread cultures are saved and put back in Finally, so a change made during the
        ' calls cannot spread to later tests on the same thread.
        Dim ui = Thread.CurrentThread.CurrentUICulture, culture = Thread.CurrentThread.CurrentCulture
        Try
            Dim author = AvailableOfficeProperty.GetAvailableOfficeProperty("Author")
            Assert.Equal("Auteur", author.DisplayName)
            Assert.Equal("Nom de l'auteur du document.", author.Description)
            Assert.Equal("String", author.Type)
            ' The names the extractors produce beside the models' own: Bytes, PowerPoint's CreatedTime and Count.
            Assert.Equal("Date de création de la présentation", AvailableOfficeProperty.GetAvailableOfficeProperty("CreatedTime").DisplayName)
            Assert.Equal("Int32", AvailableOfficeProperty.GetAvailableOfficeProperty("Bytes").Type)
            Assert.NotNull(AvailableOfficeProperty.GetAvailableOfficeProperty("Count").Description)
            ' The list of available properties is expected to hold exactly 36 entries, including
            ' the names the extractors add.
            Assert.Equal(36, AvailableOfficeProperty.GetAvailableOfficeProperties().Count)
        Finally
            Thread.CurrentThread.CurrentUICulture = ui
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ExtractAllProperties_DamagedFile_LeavesTheFileClosed()
        For Each extension In {".doc", ".docx", ".xls", ".xlsx", ".ppt", ".pptx"}
            Dim file = OfficeFiles.TempPath(extension)
            ' The same damaged bytes are tried under all six extensions, one extractor each;
            ' ThrowsAny accepts any exception type here.
            IO.File.WriteAllBytes(file, New Byte() {&H50, &H4B, 3, 4, 1, 2, 3, 4, 5, 6, 7, 8})
            Try
                Dim extractor = New PGOfficePropertiesExtractorFactory().CreateExtractor(file)
                Assert.ThrowsAny(Of Exception)(Function() extractor.ExtractAllProperties(file))
                ' The failed extraction has let go of the file: it can be opened for writing, unshared.
                Using IO.File.Open(file, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                End Using
            Finally
                IO.File.Delete(file)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub GetAvailableOfficeProperty_LeavesTheThreadCulturesAsTheyWere()
        Dim ui = Thread.CurrentThread.CurrentUICulture, culture = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.Equal("Auteur", AvailableOfficeProperty.GetAvailableOfficeProperty("Author").DisplayName)
            Assert.Equal("en-US", Thread.CurrentThread.CurrentUICulture.Name)
            Assert.Equal("en-US", Thread.CurrentThread.CurrentCulture.Name)
        Finally
            Thread.CurrentThread.CurrentUICulture = ui
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
