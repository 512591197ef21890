Imports System.Text.RegularExpressions
Imports Aspose.Words

''' <summary>
''' A MERGEFIELD of a Word document seen from its FieldStart: its name can be read and changed. The
''' name is rewritten in the field code (" MERGEFIELD name ") and in the displayed result («name»).
''' For a field that is not a MERGEFIELD the name is empty and setting it does nothing.
''' </summary>
Friend Class MergeField

    Private ReadOnly _fieldStart As Fields.FieldStart

    Friend Sub New(fieldStart As Fields.FieldStart)
        _fieldStart = fieldStart
    End Sub

    ''' <summary>The runs of the field code (between the start and the separator or end).</summary>
    Private Function CodeRuns() As List(Of Run)
        Dim runs As New List(Of Run)
        Dim node As Node = _fieldStart.NextSibling
        While node IsNot Nothing AndAlso node.NodeType <> NodeType.FieldSeparator AndAlso node.NodeType <> NodeType.FieldEnd
            If node.NodeType = NodeType.Run Then runs.Add(DirectCast(node, Run))
            node = node.NextSibling
        End While
        Return runs
    End Function

    ''' <summary>The runs of the field result (between the separator and the end).</summary>
    Private Function ResultRuns() As List(Of Run)
        Dim runs As New List(Of Run)
        Dim node As Node = _fieldStart.NextSibling
        While node IsNot Nothing AndAlso node.NodeType <> NodeType.FieldSeparator AndAlso node.NodeType <> NodeType.FieldEnd
            node = node.NextSibling
        End While
        If node Is Nothing OrElse node.NodeType = NodeType.FieldEnd Then Return runs
        node = node.NextSibling
        While node IsNot Nothing AndAlso node.NodeType <> NodeType.FieldEnd
            If node.NodeType = NodeType.Run Then runs.Add(DirectCast(node, Run))
            node = node.NextSibling
        End While
        Return runs
    End Function

    Private Shared ReadOnly CodePattern As New Regex("^(\s*MERGEFIELD\s+)(""[^""]*""|\S+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Friend Property Name As String
        Get
            If _fieldStart.FieldType <> Fields.FieldType.FieldMergeField Then Return String.Empty
            Dim m = CodePattern.Match(String.Concat(CodeRuns().Select(Function(r) r.Text)))
            If Not m.Success Then Return String.Empty
            Return m.Groups(2).Value.Trim(""""c)
        End Get
        Set(value As String)
            If _fieldStart.FieldType <> Fields.FieldType.FieldMergeField Then Return
            Dim runs = CodeRuns()
            If runs.Count = 0 Then Return
            Dim code = String.Concat(runs.Select(Function(r) r.Text))
            Dim m = CodePattern.Match(code)
            If Not m.Success Then Return
            Dim oldName = m.Groups(2).Value.Trim(""""c)
            ' The whole code goes into the first run; the others are emptied.
            runs(0).Text = m.Groups(1).Value & value & m.Groups(3).Value
            For i = 1 To runs.Count - 1
                runs(i).Text = String.Empty
            Next
            For Each r In ResultRuns()
                r.Text = r.Text.Replace(oldName, value)
            Next
        End Set
    End Property

End Class
