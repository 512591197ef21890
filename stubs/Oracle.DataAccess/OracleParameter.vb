' Stand-in for ODP.NET (Oracle.DataAccess.dll) on MySqlConnector/MariaDB: OracleParameter and
' OracleParameterCollection, with the constructors and Add overloads the back-end calls. The command
' turns them into MySqlConnector parameters when it runs (see OracleCommand).

Namespace Client

    Public NotInheritable Class OracleParameter
        Inherits DbParameter

        Private m_name As String = String.Empty
        Private m_type As OracleDbType = OracleDbType.Varchar2
        Private m_direction As ParameterDirection = ParameterDirection.Input
        Private m_value As Object
        Private m_size As Integer
        Private m_nullable As Boolean = True
        Private m_sourceColumn As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal type As OracleDbType)
            m_name = parameterName
            m_type = type
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal type As OracleDbType, ByVal size As Integer)
            Me.New(parameterName, type)
            m_size = size
        End Sub

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            m_name = parameterName
            m_value = value
            m_type = TypeFromValue(value)
        End Sub

        Public Property OracleDbType As OracleDbType
            Get
                Return m_type
            End Get
            Set(ByVal value As OracleDbType)
                m_type = value
            End Set
        End Property

        Public Overrides Property DbType As DbType
            Get
                Select Case m_type
                    Case OracleDbType.Int64 : Return DbType.Int64
                    Case OracleDbType.Int32 : Return DbType.Int32
                    Case OracleDbType.Int16 : Return DbType.Int16
                    Case OracleDbType.Byte : Return DbType.Byte
                    Case OracleDbType.Decimal : Return DbType.Decimal
                    Case OracleDbType.Date, OracleDbType.TimeStamp : Return DbType.DateTime
                    Case OracleDbType.Blob : Return DbType.Binary
                    Case OracleDbType.Char : Return DbType.AnsiStringFixedLength
                    Case Else : Return DbType.String
                End Select
            End Get
            Set(ByVal value As DbType)
                Select Case value
                    Case DbType.Int64, DbType.UInt64 : m_type = OracleDbType.Int64
                    Case DbType.Int32, DbType.UInt32 : m_type = OracleDbType.Int32
                    Case DbType.Int16, DbType.UInt16 : m_type = OracleDbType.Int16
                    Case DbType.Byte, DbType.SByte, DbType.Boolean : m_type = OracleDbType.Byte
                    Case DbType.Decimal, DbType.Double, DbType.Single, DbType.Currency, DbType.VarNumeric : m_type = OracleDbType.Decimal
                    Case DbType.Date : m_type = OracleDbType.Date
                    Case DbType.DateTime, DbType.DateTime2, DbType.DateTimeOffset, DbType.Time : m_type = OracleDbType.TimeStamp
                    Case DbType.Binary : m_type = OracleDbType.Blob
                    Case DbType.AnsiStringFixedLength, DbType.StringFixedLength : m_type = OracleDbType.Char
                    Case Else : m_type = OracleDbType.Varchar2
                End Select
            End Set
        End Property

        Public Overrides Property Direction As ParameterDirection
            Get
                Return m_direction
            End Get
            Set(ByVal value As ParameterDirection)
                m_direction = value
            End Set
        End Property

        Public Overrides Property IsNullable As Boolean
            Get
                Return m_nullable
            End Get
            Set(ByVal value As Boolean)
                m_nullable = value
            End Set
        End Property

        Public Overrides Property ParameterName As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Overrides Property Size As Integer
            Get
                Return m_size
            End Get
            Set(ByVal value As Integer)
                m_size = value
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return m_sourceColumn
            End Get
            Set(ByVal value As String)
                m_sourceColumn = value
            End Set
        End Property

        Public Overrides Property SourceColumnNullMapping As Boolean

        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current

        Public Overrides Property Value As Object
            Get
                Return m_value
            End Get
            Set(ByVal value As Object)
                m_value = value
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            m_type = OracleDbType.Varchar2
        End Sub

        ''' <summary>The name as bind markers write it: without a leading ':' (one caller writes ":Id").</summary>
        Friend ReadOnly Property BindName As String
            Get
                Return If(m_name, String.Empty).Trim().TrimStart(":"c).Trim()
            End Get
        End Property

        ''' <summary>
        ''' The value handed to MariaDB. Oracle stores an empty string as NULL, so an empty text value
        ''' is sent as NULL, as it would be on Oracle.
        ''' </summary>
        Friend Function ValueForServer() As Object
            If m_value Is Nothing OrElse m_value Is DBNull.Value Then
                Return DBNull.Value
            End If
            If TypeOf m_value Is String AndAlso CStr(m_value).Length = 0 Then
                Select Case m_type
                    Case OracleDbType.Varchar2, OracleDbType.NVarchar2, OracleDbType.Char, OracleDbType.Long
                        Return DBNull.Value
                End Select
            End If
            Return m_value
        End Function

        Private Shared Function TypeFromValue(ByVal value As Object) As OracleDbType
            If TypeOf value Is Long Then Return OracleDbType.Int64
            If TypeOf value Is Integer Then Return OracleDbType.Int32
            If TypeOf value Is Short Then Return OracleDbType.Int16
            If TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single Then Return OracleDbType.Decimal
            If TypeOf value Is Date Then Return OracleDbType.Date
            If TypeOf value Is Byte() Then Return OracleDbType.Blob
            If TypeOf value Is Boolean OrElse TypeOf value Is Byte Then Return OracleDbType.Byte
            Return OracleDbType.Varchar2
        End Function

    End Class

    Public NotInheritable Class OracleParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly m_items As New List(Of OracleParameter)

        Public Overloads Function Add(ByVal param As OracleParameter) As OracleParameter
            m_items.Add(param)
            Return param
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal value As Object) As OracleParameter
            Return Add(New OracleParameter(name, value))
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal dbType As OracleDbType) As OracleParameter
            Return Add(New OracleParameter(name, dbType))
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal dbType As OracleDbType, ByVal size As Integer) As OracleParameter
            Return Add(New OracleParameter(name, dbType, size))
        End Function

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            m_items.Add(DirectCast(value, OracleParameter))
            Return m_items.Count - 1
        End Function

        Default Public Shadows Property Item(ByVal index As Integer) As OracleParameter
            Get
                Return m_items(index)
            End Get
            Set(ByVal value As OracleParameter)
                m_items(index) = value
            End Set
        End Property

        Default Public Shadows Property Item(ByVal name As String) As OracleParameter
            Get
                Return m_items(IndexOf(name))
            End Get
            Set(ByVal value As OracleParameter)
                m_items(IndexOf(name)) = value
            End Set
        End Property

        Friend ReadOnly Property Items As List(Of OracleParameter)
            Get
                Return m_items
            End Get
        End Property

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return m_items
            End Get
        End Property

        Public Overrides ReadOnly Property IsFixedSize As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        Public Overrides Sub Clear()
            m_items.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return m_items.Contains(TryCast(value, OracleParameter))
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(m_items, System.Collections.ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
            Return m_items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return m_items(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return m_items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return m_items.IndexOf(TryCast(value, OracleParameter))
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Dim wanted As String = If(parameterName, String.Empty).Trim().TrimStart(":"c).Trim()
            Return m_items.FindIndex(Function(p) String.Equals(p.BindName, wanted, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            m_items.Insert(index, DirectCast(value, OracleParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            m_items.Remove(DirectCast(value, OracleParameter))
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            m_items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            m_items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            m_items(index) = DirectCast(value, OracleParameter)
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            m_items(IndexOf(parameterName)) = DirectCast(value, OracleParameter)
        End Sub

    End Class

End Namespace
