' Stand-in for Aspose.Words (paid, not served): fields. A field is, as in Word, a FieldStart, the
' runs of its code, a FieldSeparator, the runs of its result and a FieldEnd, inside a paragraph.

Imports System.Text
Imports System.Text.RegularExpressions

Namespace Fields

    Public Enum FieldType
        FieldNone = 0
        FieldRef = 3
        FieldIndexEntry = 4
        FieldSet = 6
        FieldIf = 7
        FieldIndex = 8
        FieldTOCEntry = 9
        FieldStyleRef = 10
        FieldTOC = 13
        FieldSequence = 12
        FieldInfo = 14
        FieldTitle = 15
        FieldSubject = 16
        FieldAuthor = 17
        FieldKeyword = 18
        FieldComments = 19
        FieldLastSavedBy = 20
        FieldCreateDate = 21
        FieldSaveDate = 22
        FieldPrintDate = 23
        FieldRevisionNum = 24
        FieldEditTime = 25
        FieldNumPages = 26
        FieldNumWords = 27
        FieldNumChars = 28
        FieldFileName = 29
        FieldTemplate = 30
        FieldDate = 31
        FieldTime = 32
        FieldPage = 33
        FieldQuote = 35
        FieldPageRef = 37
        FieldMergeField = 59
        FieldHyperlink = 88
        FieldUnknown = 1000
    End Enum

    ''' <summary>Base of the three field marks.</summary>
    Public MustInherit Class FieldChar
        Inherits Inline

        Protected Sub New(doc As DocumentBase, type As FieldType)
            MyBase.New(doc)
            FieldType = type
        End Sub

        Public Property FieldType As FieldType

        ''' <summary>
        ''' This stub looks only at earlier siblings under the same parent, so a mark whose
        ''' FieldStart sits in another paragraph gives Nothing. Aspose.Words resolves fields that
        ''' span paragraphs, such as a TOC.
        ''' </summary>
        Public Function GetField() As Field
            Dim start As Node = Me
            Dim depth As Integer = 0
            While start IsNot Nothing
                If TypeOf start Is FieldEnd AndAlso start IsNot Me Then depth += 1
                If TypeOf start Is FieldStart Then
                    If depth = 0 Then Return New Field(DirectCast(start, FieldStart))
                    depth -= 1
                End If
                start = start.PreviousSibling
            End While
            Return Nothing
        End Function

    End Class

    Public Class FieldStart
        Inherits FieldChar

        Public Sub New(doc As DocumentBase, type As FieldType)
            MyBase.New(doc, type)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.FieldStart
            End Get
        End Property

        Public Overrides Function GetText() As String
            Return ChrW(19)
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Return New FieldStart(doc, FieldType) With {.RPr = CopyXml(RPr)}
        End Function

    End Class

    Public Class FieldSeparator
        Inherits FieldChar

        Public Sub New(doc As DocumentBase, type As FieldType)
            MyBase.New(doc, type)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.FieldSeparator
            End Get
        End Property

        Public Overrides Function GetText() As String
            Return ChrW(20)
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Return New FieldSeparator(doc, FieldType) With {.RPr = CopyXml(RPr)}
        End Function

    End Class

    Public Class FieldEnd
        Inherits FieldChar

        Public Sub New(doc As DocumentBase, type As FieldType)
            MyBase.New(doc, type)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.FieldEnd
            End Get
        End Property

        Public Overrides Function GetText() As String
            Return ChrW(21)
        End Function

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Return New FieldEnd(doc, FieldType) With {.RPr = CopyXml(RPr)}
        End Function

    End Class

    ''' <summary>One field, from its start to its end mark.</summary>
    Public Class Field

        Friend Sub New(start As FieldStart)
            Me.Start = start
        End Sub

        Public ReadOnly Property Start As FieldStart

        Public ReadOnly Property Type As FieldType
            Get
                Return Start.FieldType
            End Get
        End Property

        Public ReadOnly Property [End] As FieldEnd
            Get
                Return Nodes().OfType(Of FieldEnd)().LastOrDefault()
            End Get
        End Property

        ''' <summary>The nodes from the start to the matching end, both included.</summary>
        Friend Function Nodes() As List(Of Node)
            ' This walk follows NextSibling only, so for a field that runs past its paragraph the
            ' list stops at the parent's last node. End, Result and Remove then see only that
            ' part, unlike Aspose.Words, which follows the field across paragraphs.
            Dim result As New List(Of Node)
            Dim depth As Integer = 0
            Dim n As Node = Start
            While n IsNot Nothing
                result.Add(n)
                If TypeOf n Is FieldStart Then depth += 1
                If TypeOf n Is FieldEnd Then
                    depth -= 1
                    If depth = 0 Then Exit While
                End If
                n = n.NextSibling
            End While
            Return result
        End Function

        Friend Function GetFieldCode() As String
            Dim sb As New StringBuilder()
            For Each n In Nodes().Skip(1)
                If TypeOf n Is FieldSeparator OrElse TypeOf n Is FieldEnd Then Exit For
                sb.Append(n.GetText())
            Next
            Return sb.ToString()
        End Function

        Public Property Result As String
            Get
                Dim sb As New StringBuilder()
                Dim inResult As Boolean = False
                For Each n In Nodes()
                    If TypeOf n Is FieldSeparator Then
                        inResult = True
                    ElseIf TypeOf n Is FieldEnd Then
                        Exit For
                    ElseIf inResult Then
                        sb.Append(n.GetText())
                    End If
                Next
                Return sb.ToString()
            End Get
            Set(value As String)
                Dim nodes = Me.Nodes()
                Dim sep = nodes.OfType(Of FieldSeparator)().FirstOrDefault()
                Dim fend = nodes.OfType(Of FieldEnd)().LastOrDefault()
                If fend Is Nothing Then Return
                If sep Is Nothing Then
                    sep = New FieldSeparator(Start.Document, Type)
                    fend.ParentNode.InsertBefore(sep, fend)
                Else
                    Dim inResult As Boolean = False
                    For Each n In nodes
                        If n Is sep Then
                            inResult = True
                        ElseIf n Is fend Then
                            Exit For
                        ElseIf inResult Then
                            n.Remove()
                        End If
                    Next
                End If
                fend.ParentNode.InsertBefore(New Run(Start.Document, value), fend)
            End Set
        End Property

        ''' <summary>
        ''' In this stub Remove returns nothing. Aspose.Words' Field.Remove returns the node that
        ''' follows the removed field.
        ''' </summary>
        Public Sub Remove()
            For Each n In Nodes()
                n.Remove()
            Next
        End Sub

        ''' <summary>
        ''' In this stub Update has an empty body, so the result text stays as it was. Aspose.Words'
        ''' Field.Update recalculates the result from the field code.
        ''' </summary>
        Public Sub Update()
        End Sub

        ''' <summary>For a MERGEFIELD, the field name of its code.</summary>
        Friend ReadOnly Property MergeFieldName As String
            Get
                Return ParseMergeFieldName(GetFieldCode())
            End Get
        End Property

        Friend Shared Function ParseMergeFieldName(code As String) As String
            Dim m = Regex.Match(code, "^\s*MERGEFIELD\s+(""(?<n>[^""]*)""|(?<n>\S+))", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups("n").Value, Nothing)
        End Function

        Friend Shared Function TypeOfCode(code As String) As FieldType
            Dim m = Regex.Match(code, "^\s*(\S+)")
            If Not m.Success Then Return FieldType.FieldNone
            Select Case m.Groups(1).Value.ToUpperInvariant()
                Case "MERGEFIELD" : Return FieldType.FieldMergeField
                Case "PAGE" : Return FieldType.FieldPage
                Case "NUMPAGES" : Return FieldType.FieldNumPages
                Case "DATE" : Return FieldType.FieldDate
                Case "TIME" : Return FieldType.FieldTime
                Case "REF" : Return FieldType.FieldRef
                Case "PAGEREF" : Return FieldType.FieldPageRef
                Case "HYPERLINK" : Return FieldType.FieldHyperlink
                Case "TOC" : Return FieldType.FieldTOC
                Case "IF" : Return FieldType.FieldIf
                Case "SEQ" : Return FieldType.FieldSequence
                Case "AUTHOR" : Return FieldType.FieldAuthor
                Case "TITLE" : Return FieldType.FieldTitle
                Case "FILENAME" : Return FieldType.FieldFileName
                Case Else : Return FieldType.FieldUnknown
            End Select
        End Function

    End Class

    Public Class FieldCollection
        Implements IEnumerable(Of Field)

        Private ReadOnly _root As Node

        Friend Sub New(root As Node)
            _root = root
        End Sub

        Private Function All() As List(Of Field)
            Dim composite = TryCast(_root, CompositeNode)
            If composite Is Nothing Then Return New List(Of Field)
            Return composite.Descendants().OfType(Of FieldStart)().Select(Function(s) New Field(s)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Field
            Get
                Return All()(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Field) Implements IEnumerable(Of Field).GetEnumerator
            Return All().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
