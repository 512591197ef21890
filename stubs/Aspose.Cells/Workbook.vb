' Stand-in for Aspose.Cells (paid, not served): workbook, worksheets and cells. Cell values are read
' by the served ExcelDataReader package; document properties by the shared OfficePackage
' (DocumentFormat.OpenXml / NPOI HPSF). Saving writes the original file back with its custom
' properties updated (no format conversion); PDF output is the sheets' text on pages (PDFsharp).
' License.SetLicense always refuses: no licence can be had here.

Imports System.IO
Imports Aspose.Cells.Internal
Imports Aspose.Cells.Properties

''' <summary>
''' Both overloads always throw, whatever file or stream is given, unlike Aspose.Cells, which
''' applies a valid licence and throws only for an invalid one.
''' </summary>
Public Class License
    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub

    Public Sub SetLicense(stream As Stream)
        Throw New InvalidOperationException("No Aspose licence is available (stand-in).")
    End Sub
End Class

Public Class CellsException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class

Public Enum SaveFormat
    Auto = 0
    CSV = 1
    Xlsx = 6
    Xlsm = 7
    Excel97To2003 = 5
    Pdf = 13
    Html = 12
End Enum

Public Class Workbook

    Private ReadOnly _bytes As Byte()
    Private ReadOnly _worksheets As WorksheetCollection
    Private ReadOnly _builtIn As New BuiltInDocumentPropertyCollection()

    Public Sub New(fileName As String)
        Me.New(File.ReadAllBytes(fileName))
    End Sub

    Public Sub New(stream As Stream)
        Me.New(OfficePackage.ReadAll(stream))
    End Sub

    Private Sub New(bytes As Byte())
        ' Any encrypted file is refused here, and no constructor takes a password, unlike
        ' Aspose.Cells, which opens such a file when load options supply the password.
        If OfficePackage.IsEncrypted(bytes) Then Throw New CellsException("Invalid password.")
        _bytes = bytes
        _worksheets = New WorksheetCollection()
        Try
            Using ms As New MemoryStream(bytes, False)
                ' Only formats ExcelDataReader reads can be loaded; each sheet keeps just its cell
                ' values as row arrays, with no formulas or styles.
                Using reader = ExcelDataReader.ExcelReaderFactory.CreateReader(ms)
                    Do
                        Dim sheet As New Worksheet(reader.Name)
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            For i = 0 To reader.FieldCount - 1
                                row(i) = reader.GetValue(i)
                            Next
                            sheet.Cells.Rows.Add(row)
                        End While
                        _worksheets.Items.Add(sheet)
                    Loop While reader.NextResult()
                End Using
            End Using
        Catch ex As ExcelDataReader.Exceptions.ExcelReaderException
            Throw New CellsException(ex.Message, ex)
        Catch ex As NotSupportedException
            Throw New CellsException("The file is not an Excel workbook.", ex)
        End Try
        _builtIn.Load(OfficePackage.ReadBuiltIn(bytes))
        _worksheets.CustomDocumentProperties.Load(OfficePackage.ReadCustom(bytes))
    End Sub

    Public ReadOnly Property Worksheets As WorksheetCollection
        Get
            Return _worksheets
        End Get
    End Property

    Public ReadOnly Property BuiltInDocumentProperties As BuiltInDocumentPropertyCollection
        Get
            Return _builtIn
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As CustomDocumentPropertyCollection
        Get
            Return _worksheets.CustomDocumentProperties
        End Get
    End Property

    Public Sub Save(fileName As String, saveFormat As SaveFormat)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            Save(fs, saveFormat)
        End Using
    End Sub

    Public Sub Save(fileName As String)
        ' Only a .pdf name changes the format; any other extension, .csv or .xlsx included, gets
        ' the loaded file's own bytes, unlike Aspose.Cells, which picks the format from the
        ' extension.
        Save(fileName, If(Path.GetExtension(fileName).ToLowerInvariant() = ".pdf", SaveFormat.Pdf, SaveFormat.Auto))
    End Sub

    Public Sub Save(stream As Stream, saveFormat As SaveFormat)
        Dim bytes As Byte()
        If saveFormat = SaveFormat.Pdf Then
            Dim blocks As New List(Of TextBlock)
            For Each sheet In _worksheets.Items
                blocks.Add(New TextBlock With {.Text = sheet.Name, .Bold = True, .Size = 13, .PageBreakBefore = blocks.Count > 0})
                For Each row In sheet.Cells.Rows
                    blocks.Add(New TextBlock With {.Text = String.Join("  |  ", row.Select(Function(v) If(v Is Nothing, String.Empty, Convert.ToString(v))))})
                Next
            Next
            bytes = PdfText.Render(blocks, 842, 595, 36)
        ElseIf saveFormat = SaveFormat.CSV Then
            bytes = Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, _worksheets(0).Cells.Rows.Select(Function(r) String.Join(",", r.Select(Function(v) Convert.ToString(v))))))
        Else
            ' Xlsx, Xlsm, Excel97To2003, Html and Auto all write the loaded file back unconverted,
            ' with only its custom properties replaced; changes to built-in properties are not
            ' saved.
            bytes = OfficePackage.WriteCustom(_bytes, _worksheets.CustomDocumentProperties.Pairs())
        End If
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

End Class

Public Class WorksheetCollection
    Implements IEnumerable(Of Worksheet)

    Friend ReadOnly Items As New List(Of Worksheet)
    Private ReadOnly _custom As New CustomDocumentPropertyCollection()

    Default Public ReadOnly Property Item(index As Integer) As Worksheet
        Get
            Return Items(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As Worksheet
        Get
            Return Items.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As CustomDocumentPropertyCollection
        Get
            Return _custom
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

End Class

Public Class Worksheet

    Friend Sub New(name As String)
        Me.Name = name
        Cells = New Cells()
    End Sub

    Public Property Name As String
    Public ReadOnly Property Cells As Cells

End Class

Public Class Cells

    Friend ReadOnly Rows As New List(Of Object())

    ''' <summary>Index of the last row holding a value (zero-based); -1 for an empty sheet.</summary>
    Public ReadOnly Property MaxRow As Integer
        Get
            For i = Rows.Count - 1 To 0 Step -1
                If Rows(i).Any(Function(v) v IsNot Nothing AndAlso Convert.ToString(v).Length > 0) Then Return i
            Next
            Return -1
        End Get
    End Property

    ''' <summary>Index of the last column holding a value (zero-based); -1 for an empty sheet.</summary>
    Public ReadOnly Property MaxDataColumn As Integer
        Get
            Dim max = -1
            For Each row In Rows
                For i = row.Length - 1 To 0 Step -1
                    If row(i) IsNot Nothing AndAlso Convert.ToString(row(i)).Length > 0 Then
                        max = Math.Max(max, i)
                        Exit For
                    End If
                Next
            Next
            Return max
        End Get
    End Property

    Private Function Value(row As Integer, column As Integer) As Object
        If row < Rows.Count AndAlso column < Rows(row).Length Then Return Rows(row)(column)
        Return Nothing
    End Function

    Public Function ExportDataTable(firstRow As Integer, firstColumn As Integer, totalRows As Integer, totalColumns As Integer) As DataTable
        Return ExportDataTable(firstRow, firstColumn, totalRows, totalColumns, False)
    End Function

    ''' <summary>
    ''' The cells of the block as a table of strings. With <paramref name="exportColumnName"/>, the
    ''' block's first row gives the column names; else the columns are Column1, Column2...
    ''' </summary>
    Public Function ExportDataTable(firstRow As Integer, firstColumn As Integer, totalRows As Integer, totalColumns As Integer, exportColumnName As Boolean) As DataTable
        Dim table As New DataTable()
        Dim start = firstRow
        For c = 0 To totalColumns - 1
            Dim name = "Column" & (c + 1).ToString()
            If exportColumnName Then
                Dim header = Convert.ToString(Value(firstRow, firstColumn + c))
                If Not String.IsNullOrEmpty(header) AndAlso Not table.Columns.Contains(header) Then name = header
            End If
            table.Columns.Add(name, GetType(String))
        Next
        If exportColumnName Then start += 1
        For r = start To firstRow + totalRows - 1
            Dim values(totalColumns - 1) As Object
            For c = 0 To totalColumns - 1
                Dim v = Value(r, firstColumn + c)
                values(c) = If(v Is Nothing, CObj(DBNull.Value), Convert.ToString(v, Globalization.CultureInfo.CurrentCulture))
            Next
            table.Rows.Add(values)
        Next
        Return table
    End Function

End Class
