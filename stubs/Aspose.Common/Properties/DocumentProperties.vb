' Stand-in for Aspose.Words and Aspose.Cells (paid, not served): the document properties both share,
' compiled into each of the two. Their values are read from and written to the file by the shared
' OfficePackage (DocumentFormat.OpenXml / NPOI HPSF).

Namespace Properties

    Public Class DocumentProperty

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As Object

        Public Function ToDouble() As Double
            Return Convert.ToDouble(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function ToDateTime() As DateTime
            Return Convert.ToDateTime(Value)
        End Function

        Public Overrides Function ToString() As String
            If Value Is Nothing Then Return String.Empty
            If TypeOf Value Is Array Then Return String.Join(" ", DirectCast(Value, Array).Cast(Of Object)())
            Return Value.ToString()
        End Function

    End Class

    Public MustInherit Class DocumentPropertyCollection
        Implements IEnumerable(Of DocumentProperty)

        Friend ReadOnly Items As New List(Of DocumentProperty)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>The property of that name (case-insensitive), or Nothing.</summary>
        Default Public Overridable ReadOnly Property Item(name As String) As DocumentProperty
            Get
                Return Items.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DocumentProperty
            Get
                Return Items(index)
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function

        Public Sub Remove(name As String)
            Items.RemoveAll(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Sub RemoveAt(index As Integer)
            Items.RemoveAt(index)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Friend Function Pairs() As List(Of KeyValuePair(Of String, Object))
            Return Items.Select(Function(p) New KeyValuePair(Of String, Object)(p.Name, p.Value)).ToList()
        End Function

        Friend Sub Load(pairs As IEnumerable(Of KeyValuePair(Of String, Object)))
            Items.Clear()
            For Each kv In pairs
                Items.Add(New DocumentProperty(kv.Key, kv.Value))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DocumentProperty) Implements IEnumerable(Of DocumentProperty).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

    End Class

    Public MustInherit Class BuiltInPropertyCollection
        Inherits DocumentPropertyCollection

        Private Function GetValue(name As String) As Object
            Dim p = Item(name)
            Return If(p Is Nothing, Nothing, p.Value)
        End Function

        Private Sub SetValue(name As String, value As Object)
            Dim p = Item(name)
            If p Is Nothing Then Items.Add(New DocumentProperty(name, value)) Else p.Value = value
        End Sub

        Public Property Author As String
            Get
                Return CStr(GetValue("Author"))
            End Get
            Set(value As String)
                SetValue("Author", value)
            End Set
        End Property

        Public Property Title As String
            Get
                Return CStr(GetValue("Title"))
            End Get
            Set(value As String)
                SetValue("Title", value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Return CStr(GetValue("Subject"))
            End Get
            Set(value As String)
                SetValue("Subject", value)
            End Set
        End Property

    End Class

    Public MustInherit Class CustomPropertyCollection
        Inherits DocumentPropertyCollection

        Public Function Add(name As String, value As String) As DocumentProperty
            Return AddValue(name, value)
        End Function

        Public Function Add(name As String, value As Integer) As DocumentProperty
            Return AddValue(name, value)
        End Function

        Public Function Add(name As String, value As Long) As DocumentProperty
            ' Stored as a 32-bit number where it fits (as Word does), else as a double.
            If value >= Integer.MinValue AndAlso value <= Integer.MaxValue Then Return AddValue(name, CInt(value))
            Return AddValue(name, CDbl(value))
        End Function

        Public Function Add(name As String, value As Double) As DocumentProperty
            Return AddValue(name, value)
        End Function

        Public Function Add(name As String, value As Boolean) As DocumentProperty
            Return AddValue(name, value)
        End Function

        Public Function Add(name As String, value As DateTime) As DocumentProperty
            Return AddValue(name, value)
        End Function

        Private Function AddValue(name As String, value As Object) As DocumentProperty
            Remove(name)
            Dim p As New DocumentProperty(name, value)
            Items.Add(p)
            Return p
        End Function

    End Class

End Namespace
