' A name/value pair whose natural order is by Name, so collections of them can be sorted.
Imports System
Public Class PdfProperty : Implements IComparable
    Public Sub New()
        Name = String.Empty
        Value = String.Empty
    End Sub
    Public Sub New(ByVal Name As String, ByVal Value As String)
        Me.Name = Name
        Me.Value = Value
    End Sub

    Public Property Name() As String
    Public Property Value() As String

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Try
            ' If obj is Nothing or not a PdfProperty, the cast or the Name access throws, and the
            ' Catch returns 0, so the pair counts as equal.
            Return String.Compare(Name, CType(obj, PdfProperty).Name)
        Catch ex As Exception
            Return 0
        End Try

    End Function
    Public Overrides Function ToString() As String
        Return "Name='" & Name & "' Value='" & Value & "'"
    End Function
End Class
