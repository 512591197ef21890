' Converts documents through Aspose: the constructor loads the Aspose licenses, two private
' helpers normalise dotted numbers and parse HTML tables into a DataTable, HtmlToPdf renders HTML
' to PDF through Aspose.Words, and BuildDiary passes its arguments on to MergeDiskFilePDF. The
' class is declared Partial, so these members share one instance with the rest of the class.
' Creating an instance is what registers the licenses, so the conversion methods run on an
' instance built by this constructor.
Imports Aspose.Cells
Imports Aspose.Words

Imports Aspose.Email

Imports System.Drawing
Imports Aspose.Pdf
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Web
Imports System.Data.OleDb
Imports System.Drawing.Imaging

Imports GALMEZA.Weldarex.AlroTo.Commun.BO
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Util
Imports GALMEZA.Weldarex.AlroTo.Commun.Enumeration
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.BO
Imports GALMEZA.AntiXSSProtection
Imports System.Text
Imports Aspose.Pdf.Text
Imports Aspose.Slides

Partial Public Class ConversionWithAspose
#Region "Member"
    Private Const EMPTY_VALUE As String = "____________"
    Private Const EMPTY_VALUE_SIGNATURE As String = "________________________"
#End Region
#Region ""
    ''' <summary>
    ''' constructor for charge license aspose
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Each component (PDF, Words, Cells, Slides, Diagram, Email) is licensed separately. Any
        ' exception from loading a license file is caught and discarded, so construction never
        ' fails because of a license, and any license calls after the failing one are not made.
        Try
            Dim licPdf As Aspose.Pdf.License = New Aspose.Pdf.License
            licPdf.SetLicense("Aspose.Total.NET.lic")

            Dim asposeWord As Aspose.Words.License = New Aspose.Words.License
            asposeWord.SetLicense("Aspose.Total.lic")

            Dim licCell As Aspose.Cells.License = New Aspose.Cells.License
            licCell.SetLicense("Aspose.Total.NET.lic")

            Dim licPresentation As Aspose.Slides.License = New Aspose.Slides.License
            licPresentation.SetLicense("Aspose.Total.NET.lic")

            Dim licDiagram As Aspose.Diagram.License = New Aspose.Diagram.License
            licDiagram.SetLicense("Aspose.Total.NET.lic")

            Dim licMsg As Aspose.Email.License = New Aspose.Email.License
            licMsg.SetLicense("Aspose.Total.NET.lic")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Method to remove zeros to number like this 01.01.0001 to 1.1.1
    ''' </summary>
    ''' <param name="number"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RemoveZerosToNumber(ByVal number As String) As String
        ' Starts as the input so that any exception in the loop returns the string unchanged. For
        ' example, a numeric segment too large for Long makes Long.Parse throw, and the original
        ' text comes back.
        Dim result As String = number
        Try
            Dim resultSt As New System.Text.StringBuilder
            ' Empty segments are dropped, so "1..2" becomes "1.2". Each kept segment is rejoined
            ' with a single dot.
            Dim splitString() As String = number.Split("."c)
            For Each subString As String In splitString
                If Not String.IsNullOrEmpty(subString) Then
                    ' A segment of exactly "00" is kept as "0" and is not stripped to nothing.
                    If subString = "00" Then
                        subString = Long.Parse(subString).ToString
                        If resultSt.Length > 0 Then
                            resultSt.Append(".")
                        End If
                        resultSt.Append(subString)
                    Else
                        ' Numeric segments lose all leading zeros through Long.Parse, so
                        ' "01.01.0001" becomes "1.1.1".
                        If IsNumeric(subString) Then
                            subString = Long.Parse(subString).ToString
                        End If
                        ' Non-numeric segments have at most two leading zeros removed by these two
                        ' checks, so "00A" becomes "A" and "000A" becomes "0A".
                        If subString.Length >= 1 AndAlso subString.Chars(0) = "0" Then
                            subString = subString.Substring(1)
                        End If

                        If subString.Length >= 1 AndAlso subString.Chars(0) = "0" Then
                            subString = subString.Substring(1)
                        End If
                        If resultSt.Length > 0 Then
                            resultSt.Append(".")
                        End If
                        resultSt.Append(subString)
                    End If
                End If
            Next
            result = resultSt.ToString

        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Method to convert to dataset HTML tables
    ''' </summary>
    ''' <param name="html"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertHTMLTablesToDataSet(ByVal HTML As String) As DataTable
        Dim ds As New DataSet()
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        ' Singleline lets "." cross line breaks, and the lazy "(.*?)" stops each match at the
        ' first closing tag. Group 1 holds the inner HTML.
        Dim TABLE_PATTERN As String = "<table[^>]*>(.*?)</table>"
        Dim TH_PATTERN As String = "<th\b[^>]*>(.*?)</th>"
        Dim TR_PATTERN As String = "<tr[^>]*>(.*?)</tr>"
        Dim TD_PATTERN As String = "<td[^>]*>(.*?)</td>"
        Dim skipFirstRow As Boolean = False
        Dim columnsCount As Integer = 0
        Dim rowCount As Integer = 0

        For Each itableMatch As Match In Regex.Matches(HTML, TABLE_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

            rowCount = 0
            ' Reset for each table, because a header row is only assumed when that table contains
            ' th cells.
            skipFirstRow = False

            '*********************************** Construct de Table ********************************
            dt = New DataTable()
            Dim thMatches As MatchCollection = Regex.Matches(itableMatch.Value, TH_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)
            If thMatches.Count > 0 Then
                ' All th cells are assumed to sit in the table's first tr, which is skipped when
                ' the data rows are read.
                skipFirstRow = True

                For Each iThRevValues As Match In thMatches
                    ' A header text that is already a column name is skipped, so duplicate headers
                    ' give a single column.
                    If Not dt.Columns.Contains(iThRevValues.Groups(1).ToString) Then
                        dt.Columns.Add(iThRevValues.Groups(1).ToString.Replace("&nbsp;", ""))
                    End If
                Next
            Else
                ' Without headers, the column count comes from the td cells of the first tr. For
                ' example, a first row of three cells gives "Column 1" to "Column 3".
                Dim countColumn As Integer = Regex.Matches(Regex.Match(itableMatch.Value, TR_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline).Value, TD_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline).Count
                For i As Integer = 1 To countColumn
                    dt.Columns.Add("Column " & i)
                Next
            End If


            '*************************************** construct the values ********************************
            Dim matchCollection As MatchCollection = Regex.Matches(itableMatch.Value, TR_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)
            For Each iRowMatch As Match In matchCollection
                If rowCount = 0 And skipFirstRow Then
                    'skip first row that contains th tag
                Else
                    dr = dt.NewRow
                    columnsCount = 0
                    Dim tdCollection As MatchCollection = Regex.Matches(iRowMatch.Value, TD_PATTERN, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

                    '*** row fields
                    For Each iTdValue As Match In tdCollection
                        ' Cells past the last column are dropped, but the counter still advances.
                        ' A row with fewer cells than columns leaves the rest of the row empty.
                        If dt.Columns.Count > columnsCount Then
                            ' The cell value keeps any inner HTML markup. Only "&nbsp;" is
                            ' removed.
                            dr(columnsCount) = Convert.ToString(iTdValue.Groups(1)).Replace("&nbsp;", "")
                        End If
                        columnsCount = columnsCount + 1
                    Next
                    dt.Rows.Add(dr)
                End If
                rowCount = rowCount + 1
            Next

            ds.Tables.Add(dt)
        Next
        ' Every table is added to the DataSet, but only the first one parsed is returned.
        Return ds.Tables(0)
    End Function
#End Region
#Region "Pdf Edit"

    ''' <summary>
    ''' try to convert html to pdf
    ''' </summary>
    ''' <param name="content"></param>
    ''' <returns></returns>
    Public Function HtmlToPdf(content As String) As MemoryStream
        Dim pdfStream As MemoryStream
        Using stream As New MemoryStream()
            ' The HTML is encoded as UTF-8, and the load options use the same encoding so that
            ' non-ASCII characters survive the round trip.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(content)
            stream.Write(byteArray, 0, byteArray.Count())
            Dim loadOptions As New Aspose.Words.LoadOptions
            loadOptions.Encoding = Encoding.UTF8
            Dim doc As Aspose.Words.Document = New Aspose.Words.Document(stream, loadOptions)
            ' The PDF stream is created outside the Using block so that it outlives the input
            ' stream. The caller owns it and must dispose of it.
            pdfStream = New MemoryStream()
            doc.Save(pdfStream, Aspose.Words.SaveFormat.Pdf)
        End Using
        Return pdfStream
    End Function

    ''' <summary>
    ''' convert to pdf
    ''' </summary>
    ''' <param name="TmpFileList">temp file path</param>
    ''' <param name="fileName">file name</param>
    ''' <param name="stream">file stream</param>
    ''' <param name="objSession">session</param>
    ''' <param name="tmpFileInError">file in error </param>
    ''' <param name="numberOfPage">number of page</param>
    ''' <remarks>The idea of this function is, because of the heavy load, seperate convert to pdf from building the diary</remarks>
    Public Sub BuildDiary(ByRef TmpFileList As List(Of String), _
                                 ByVal fileName As String, _
                                 ByVal stream As Stream, _
                                 ByVal objSession As DALSession, _
                                 ByRef tmpFileInError As List(Of String), _
                                 Optional ByRef numberOfPage As Integer = 0)
        Dim pdfEdit As New Aspose.Pdf.Facades.PdfFileEditor

        Dim tmp_p(TmpFileList.Count - 1) As String
        ' The file list and the error list are passed ByRef, and the page count is passed through
        ' as well, so any changes MergeDiskFilePDF makes reach the caller of BuildDiary.
        MergeDiskFilePDF(TmpFileList, fileName, stream, numberOfPage, tmpFileInError, False)
    End Sub

#End Region


End Class
