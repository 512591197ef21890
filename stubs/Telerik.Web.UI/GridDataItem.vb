' Stand-in for Telerik.Web.UI.GridDataItem (Telerik UI for ASP.NET AJAX, not served): a grid row whose
' cells are reached by the unique name of their column, as part 004 (ObjetSharepoint) reads them,
' e.g. row("RelativeUrl").Text. Built on System.Web's TableRow and TableCell.

Imports System.Web.UI.WebControls

Public Class GridDataItem
    Inherits TableRow

    Private ReadOnly _cellsByColumn As New Dictionary(Of String, TableCell)

    ''' <summary>
    ''' The cell of the column with this unique name. Setting it adds the cell to the row.
    ''' </summary>
    Default Public Property Item(ByVal columnUniqueName As String) As TableCell
        Get
            Dim cell As TableCell = Nothing
            If Not _cellsByColumn.TryGetValue(columnUniqueName, cell) Then
                Throw New ArgumentOutOfRangeException(NameOf(columnUniqueName), "Cannot find a cell bound to column name '" & columnUniqueName & "'")
            End If
            Return cell
        End Get
        Set(ByVal value As TableCell)
            Dim previous As TableCell = Nothing
            If _cellsByColumn.TryGetValue(columnUniqueName, previous) Then
                Cells.Remove(previous)
            End If
            _cellsByColumn(columnUniqueName) = value
            Cells.Add(value)
        End Set
    End Property

End Class
