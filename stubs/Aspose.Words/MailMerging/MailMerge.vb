' Stand-in for Aspose.Words (paid, not served): mail merge. Each MERGEFIELD whose name is given is
' replaced by the value, as text carrying the field's formatting.

Imports Aspose.Words.Fields

Namespace MailMerging

    <Flags>
    Public Enum MailMergeCleanupOptions
        None = 0
        RemoveEmptyParagraphs = 1
        RemoveUnusedRegions = 2
        RemoveUnusedFields = 4
        RemoveContainingFields = 8
        RemoveStaticFields = 16
        RemoveEmptyTableRows = 32
    End Enum

    Public Class MailMerge

        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Property CleanupOptions As MailMergeCleanupOptions
        Friend Property TrimWhitespaces As Boolean = True

        Private Function MergeFields() As List(Of Field)
            Return _doc.Descendants().OfType(Of FieldStart)().
                Where(Function(s) s.FieldType = FieldType.FieldMergeField).
                Select(Function(s) New Field(s)).ToList()
        End Function

        ''' <summary>The names of the merge fields of the document, in document order (repeats kept).</summary>
        Public Function GetFieldNames() As String()
            Return MergeFields().Select(Function(f) f.MergeFieldName).Where(Function(n) n IsNot Nothing).ToArray()
        End Function

        Public Sub Execute(fieldNames As String(), values As Object())
            Dim map As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To Math.Min(fieldNames.Length, values.Length) - 1
                map(fieldNames(i)) = values(i)
            Next
            Merge(map)
        End Sub

        Public Sub Execute(row As DataRow)
            Dim map As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each c As DataColumn In row.Table.Columns
                map(c.ColumnName) = row(c)
            Next
            Merge(map)
        End Sub

        Public Sub Execute(table As DataTable)
            ' Only the first row is merged into this document; Aspose.Words merges every row and
            ' repeats the document's content for each one.
            If table.Rows.Count > 0 Then Execute(table.Rows(0))
        End Sub

        Private Sub Merge(values As Dictionary(Of String, Object))
            For Each f In MergeFields()
                Dim name = f.MergeFieldName
                Dim value As Object = Nothing
                If name IsNot Nothing AndAlso values.TryGetValue(name, value) Then
                    Dim text = If(value Is Nothing OrElse value Is DBNull.Value, String.Empty, Convert.ToString(value))
                    Dim parent = f.Start.ParentNode
                    Dim paragraph = TryCast(parent, Paragraph)
                    parent.InsertBefore(New Run(_doc, If(TrimWhitespaces, text.Trim(), text)) With {.RPr = Node.CopyXml(f.Start.RPr)}, f.Start)
                    f.Remove()
                    If text.Length = 0 AndAlso paragraph IsNot Nothing AndAlso (CleanupOptions And MailMergeCleanupOptions.RemoveEmptyParagraphs) <> 0 AndAlso
                       TextWriters.VisibleText(paragraph).Trim().Length = 0 AndAlso paragraph.ParentNode IsNot Nothing AndAlso paragraph.ParentNode.Children.OfType(Of Paragraph)().Count() > 1 Then
                        paragraph.Remove()
                    End If
                ElseIf (CleanupOptions And MailMergeCleanupOptions.RemoveUnusedFields) <> 0 Then
                    f.Remove()
                End If
            Next
        End Sub

    End Class

End Namespace
