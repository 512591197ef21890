Imports System
Imports System.Collections.Generic

Public Class JsonDataStringBuilder

    Public Shared CONST_DATA_STRING As String = "5+1u45"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Cuts each [{ ... }] block out of str, which is ByRef so the caller's string changes, and
    ''' puts the quoted CONST_DATA_STRING in its place. The blocks are returned in order. Example:
    ''' a:[{x}] becomes a:"marker", and the list is {"[{x}]"}.
    ''' </summary>
    Public Shared Function StoreDataLists(ByRef str As String) As List(Of String)

        Dim list As New List(Of String)
        Dim i As Integer = str.IndexOf("[{")
        While i > -1
            Dim j As Integer = str.IndexOf("}]") + 2
            list.Add(str.Substring(i, j - i))
            str = str.Remove(i, j - i)
            str = str.Insert(i, """" & CONST_DATA_STRING & """")
            i = str.IndexOf("[{")
        End While
        Return list
    End Function

End Class
