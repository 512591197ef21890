' Removes each outermost "[{ ... }]" block from a text and puts a quoted placeholder in its place,
' returning the removed blocks from left to right. StoreDataLists runs the loop, and FindBlockEnd
' finds each block's matching closer by counting nesting depth.
Imports System
Imports System.Collections.Generic

Public Class JsonDataStringBuilder

    ''' <summary>
    ''' This is a shared field rather than a Const, so it can be reassigned; StoreDataLists reads it
    ''' at each replacement.
    ''' </summary>
    Public Shared CONST_DATA_STRING As String = "5+1u45"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The caller's string is changed in place through ByRef. For {"a":[{"x":1}],"b":2}, the list
    ''' gets [{"x":1}] and str keeps "a" and "b" with a quoted placeholder where the array was.
    ''' </summary>
    Public Shared Function StoreDataLists(ByRef str As String) As List(Of String)

        Dim list As New List(Of String)
        Dim i As Integer = str.IndexOf("[{")
        While i > -1
            ' The text must have every "[{" closed by a matching "}]". Nested blocks stay inside
            ' the outer block that is extracted.
            Dim j As Integer = FindBlockEnd(str, i)
            list.Add(str.Substring(i, j - i))
            str = str.Remove(i, j - i)
            str = str.Insert(i, """" & CONST_DATA_STRING & """")
            ' Each search starts again from index 0 because the replacement shifts all later
            ' positions.
            i = str.IndexOf("[{")
        End While
        Return list
    End Function

    ''' <summary>
    ''' Returns the index just past the }] that closes the [{ at start, counting nested blocks, or -1.
    ''' </summary>
    Private Shared Function FindBlockEnd(str As String, start As Integer) As Integer
        Dim depth As Integer = 0
        Dim k As Integer = start
        ' The loop stops one character early because each test reads two characters, k and k+1.
        While k < str.Length - 1
            If String.CompareOrdinal(str, k, "[{", 0, 2) = 0 Then
                depth += 1
                ' Both bracket characters are skipped. For "[{}]" starting at 0, depth becomes 1
                ' at k=2, then returns to 0 and the method returns 4, the full length.
                k += 2
            ElseIf String.CompareOrdinal(str, k, "}]", 0, 2) = 0 Then
                depth -= 1
                k += 2
                If depth = 0 Then Return k
            Else
                k += 1
            End If
        End While
        Return -1
    End Function

End Class
