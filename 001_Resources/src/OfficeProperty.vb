Public Class OfficeProperty
    Implements IComparable

    Private m_Name As String = String.Empty
    Private m_Value As String = String.Empty

    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String, ByVal Value As String)
        Me.Name = Name
        Me.Value = Value

    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property


    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal value As String)
            m_Value = value
        End Set
    End Property

    ''' <summary>
    ''' Orders by Name with a culture-sensitive compare. Nothing or a non-OfficeProperty argument
    ''' raises inside the Try and is reported as equal (0) instead of throwing.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim result As Integer
        Try
            result = String.Compare(Me.Name, CType(obj, OfficeProperty).Name)

        Catch ex As Exception
            result = 0
        End Try
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return "Name='" + Me.Name + "' Value='" + Me.Value + "'"
    End Function

End Class
