' Stand-in for ODP.NET (Oracle.DataAccess.dll) on MySqlConnector/MariaDB: OracleDataReader. The
' MySqlConnector reader is read to the end when the command runs (only the first row with
' CommandBehavior.SingleRow), so another command may run on the connection while this reader is
' open, as on Oracle. NUMBER columns arrive as Decimal; the typed getters convert them.

Imports System.Globalization
Imports MySqlConnector

Namespace Client

    Public NotInheritable Class OracleDataReader
        Inherits DbDataReader

        Private NotInheritable Class ResultSet
            Public Names As String()
            Public Types As Type()
            Public TypeNames As String()
            Public ReadOnly Rows As New List(Of Object())
        End Class

        Private ReadOnly m_results As New List(Of ResultSet)
        Private m_result As Integer
        Private m_row As Integer = -1
        Private m_closed As Boolean
        Private m_recordsAffected As Integer = -1
        Private m_behavior As CommandBehavior
        Private m_connection As OracleConnection

        Private Sub New()
        End Sub

        Friend Shared Function Load(ByVal reader As MySqlDataReader, ByVal behavior As CommandBehavior, ByVal connection As OracleConnection) As OracleDataReader
            Dim result As New OracleDataReader With {.m_behavior = behavior, .m_connection = connection}
            Dim singleRow As Boolean = (behavior And CommandBehavior.SingleRow) = CommandBehavior.SingleRow
            Do
                Dim rs As New ResultSet()
                Dim count As Integer = reader.FieldCount
                ReDim rs.Names(count - 1)
                ReDim rs.Types(count - 1)
                ReDim rs.TypeNames(count - 1)
                For i As Integer = 0 To count - 1
                    rs.Names(i) = reader.GetName(i)
                    rs.Types(i) = reader.GetFieldType(i)
                    rs.TypeNames(i) = reader.GetDataTypeName(i)
                Next
                If count > 0 Then
                    While reader.Read()
                        Dim values(count - 1) As Object
                        reader.GetValues(values)
                        rs.Rows.Add(values)
                        If singleRow Then Exit While
                    End While
                End If
                If count > 0 OrElse result.m_results.Count = 0 Then result.m_results.Add(rs)
                If singleRow Then Exit Do
            Loop While reader.NextResult()
            reader.Close()
            result.m_recordsAffected = reader.RecordsAffected
            If result.m_results.Count > 1 AndAlso result.m_results(0).Names.Length = 0 Then result.m_results.RemoveAt(0)
            Return result
        End Function

        Private ReadOnly Property Current As ResultSet
            Get
                Return m_results(m_result)
            End Get
        End Property

        Private Function Value(ByVal ordinal As Integer) As Object
            If m_closed Then Throw New InvalidOperationException("The reader is closed.")
            If m_row < 0 OrElse m_row >= Current.Rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return Current.Rows(m_row)(ordinal)
        End Function

        Private Function NotNull(ByVal ordinal As Integer) As Object
            Dim v As Object = Value(ordinal)
            If v Is DBNull.Value Then Throw New InvalidCastException("Column contains NULL data")
            Return v
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Current.Names.Length
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Current.Rows.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_closed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return m_recordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return Value(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Value(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            If m_closed Then Throw New InvalidOperationException("The reader is closed.")
            If m_row < Current.Rows.Count Then m_row += 1
            Return m_row < Current.Rows.Count
        End Function

        Public Overrides Function NextResult() As Boolean
            If m_result + 1 >= m_results.Count Then Return False
            m_result += 1
            m_row = -1
            Return True
        End Function

        Public Overrides Sub Close()
            If m_closed Then Return
            m_closed = True
            If (m_behavior And CommandBehavior.CloseConnection) = CommandBehavior.CloseConnection AndAlso m_connection IsNot Nothing Then
                m_connection.Close()
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return Current.Names(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Dim names As String() = Current.Names
            For i As Integer = 0 To names.Length - 1
                If String.Equals(names(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException("Unable to find specified column in result set: " & name)
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return Current.Types(ordinal)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return Current.TypeNames(ordinal)
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return Value(ordinal) Is DBNull.Value
        End Function

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return Value(ordinal)
        End Function

        Public Overrides Function GetValues(ByVal values As Object()) As Integer
            Dim count As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To count - 1
                values(i) = Value(i)
            Next
            Return count
        End Function

        ''' <summary>Text columns only, as with ODP.NET: another column type is an InvalidCastException.</summary>
        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Dim v As Object = NotNull(ordinal)
            If TypeOf v Is String Then Return DirectCast(v, String)
            If TypeOf v Is Char Then Return CStr(v)
            Throw New InvalidCastException("Column " & GetName(ordinal) & " is not a text column (" & v.GetType().Name & ").")
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return Convert.ToInt64(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return Convert.ToInt32(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return Convert.ToInt16(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return Convert.ToByte(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return Convert.ToBoolean(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return Convert.ToDecimal(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return Convert.ToDouble(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return Convert.ToSingle(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Return Convert.ToDateTime(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return GetString(ordinal)(0)
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Dim v As Object = NotNull(ordinal)
            If TypeOf v Is Guid Then Return DirectCast(v, Guid)
            Return New Guid(v.ToString())
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim data As Byte() = DirectCast(NotNull(ordinal), Byte())
            If buffer Is Nothing Then Return data.Length
            Dim count As Integer = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
            Array.Copy(data, dataOffset, buffer, bufferOffset, count)
            Return count
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Char(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim data As Char() = GetString(ordinal).ToCharArray()
            If buffer Is Nothing Then Return data.Length
            Dim count As Integer = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
            Array.Copy(data, dataOffset, buffer, bufferOffset, count)
            Return count
        End Function

        Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
            Return New DbEnumerator(Me)
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Dim table As New DataTable("SchemaTable")
            table.Columns.Add("ColumnName", GetType(String))
            table.Columns.Add("ColumnOrdinal", GetType(Integer))
            table.Columns.Add("DataType", GetType(Type))
            table.Columns.Add("AllowDBNull", GetType(Boolean))
            For i As Integer = 0 To FieldCount - 1
                table.Rows.Add(GetName(i), i, GetFieldType(i), True)
            Next
            Return table
        End Function

    End Class

End Namespace
