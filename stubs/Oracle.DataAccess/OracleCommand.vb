' Stand-in for ODP.NET (Oracle.DataAccess.dll) on MySqlConnector/MariaDB: OracleCommand and
' OracleDataAdapter. A command rewrites its Oracle SQL for MariaDB (see OracleSql), binds its
' parameters to the bind markers by name (BindByName = True) or, as ODP.NET does by default, by
' position, and runs on the connection's MySqlConnector connection inside its open transaction.
' Readers are read to the end at once (OracleDataReader), so several may be open on one connection,
' as on Oracle.

Imports MySqlConnector

Namespace Client

    Public NotInheritable Class OracleCommand
        Inherits DbCommand

        Private m_commandText As String = String.Empty
        Private m_commandType As CommandType = CommandType.Text
        Private m_connection As OracleConnection
        Private m_transaction As OracleTransaction
        Private m_timeout As Integer = 0
        Private m_bindByName As Boolean
        Private ReadOnly m_parameters As New OracleParameterCollection()
        Private m_running As MySqlCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String)
            m_commandText = commandText
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OracleConnection)
            m_commandText = commandText
            m_connection = connection
        End Sub

        ''' <summary>True: parameters are matched to the bind markers by name; False (default): by position.</summary>
        Public Property BindByName As Boolean
            Get
                Return m_bindByName
            End Get
            Set(ByVal value As Boolean)
                m_bindByName = value
            End Set
        End Property

        Public Overrides Property CommandText As String
            Get
                Return m_commandText
            End Get
            Set(ByVal value As String)
                m_commandText = If(value, String.Empty)
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return m_timeout
            End Get
            Set(ByVal value As Integer)
                m_timeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return m_commandType
            End Get
            Set(ByVal value As CommandType)
                m_commandType = value
            End Set
        End Property

        Public Shadows Property Connection As OracleConnection
            Get
                Return m_connection
            End Get
            Set(ByVal value As OracleConnection)
                m_connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return m_connection
            End Get
            Set(ByVal value As DbConnection)
                m_connection = DirectCast(value, OracleConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OracleParameterCollection
            Get
                Return m_parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return m_parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return m_transaction
            End Get
            Set(ByVal value As DbTransaction)
                m_transaction = DirectCast(value, OracleTransaction)
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

        Public Overrides Sub Cancel()
            Dim running As MySqlCommand = m_running
            If running IsNot Nothing Then running.Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Public Shadows Function CreateParameter() As OracleParameter
            Return New OracleParameter()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return CreateParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim outParam As OracleParameter = Nothing
            Using cmd As MySqlCommand = BuildCommand(outParam)
                Try
                    m_running = cmd
                    If outParam Is Nothing Then
                        Return cmd.ExecuteNonQuery()
                    End If
                    ' INSERT ... RETURNING col: the returned value goes to the output parameter.
                    Dim affected As Integer
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            outParam.Value = reader.GetValue(0)
                            affected = 1
                        Else
                            outParam.Value = DBNull.Value
                        End If
                    End Using
                    Return affected
                Finally
                    m_running = Nothing
                End Try
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Dim outParam As OracleParameter = Nothing
            Using cmd As MySqlCommand = BuildCommand(outParam)
                Try
                    m_running = cmd
                    Dim value As Object = cmd.ExecuteScalar()
                    If outParam IsNot Nothing Then outParam.Value = If(value, DBNull.Value)
                    Return value
                Finally
                    m_running = Nothing
                End Try
            End Using
        End Function

        Public Shadows Function ExecuteReader() As OracleDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OracleDataReader
            Dim outParam As OracleParameter = Nothing
            Using cmd As MySqlCommand = BuildCommand(outParam)
                Try
                    m_running = cmd
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        ' All rows are read from the server here, before the reader is returned.
                        ' ODP.NET fetches rows as the reader advances, so in this stub a large
                        ' result is held in memory all at once.
                        Return OracleDataReader.Load(reader, behavior, m_connection)
                    End Using
                Finally
                    m_running = Nothing
                End Try
            End Using
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        ''' <summary>
        ''' The MySqlConnector command for this command's text and parameters. outParam receives the
        ''' parameter that takes the value of a RETURNING ... INTO clause.
        ''' </summary>
        Private Function BuildCommand(ByRef outParam As OracleParameter) As MySqlCommand
            If m_connection Is Nothing Then
                Throw New InvalidOperationException("Connection property has not been initialized.")
            End If
            Dim cmd As New MySqlCommand() With {.Connection = m_connection.Inner, .CommandTimeout = m_timeout}
            If m_connection.CurrentTransaction IsNot Nothing Then
                cmd.Transaction = m_connection.CurrentTransaction.Inner
            End If

            If m_commandType = CommandType.StoredProcedure Then
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = m_commandText
                For Each p As OracleParameter In m_parameters.Items
                    ' Stored procedure parameters are always bound by name and sent as inputs
                    ' only, so output and return values are never written back. ODP.NET fills them
                    ' after the call and binds by position unless BindByName is set.
                    cmd.Parameters.AddWithValue("@" & p.BindName, p.ValueForServer())
                Next
                Return cmd
            End If

            Dim rewritten As RewrittenSql = OracleSql.Rewrite(m_commandText)
            Dim inputs As New List(Of OracleParameter)(m_parameters.Items)
            If rewritten.ReturningInto IsNot Nothing Then
                If m_bindByName Then
                    outParam = inputs.FirstOrDefault(Function(p) String.Equals(p.BindName, rewritten.ReturningInto, StringComparison.OrdinalIgnoreCase))
                End If
                If outParam Is Nothing Then outParam = inputs.FirstOrDefault(Function(p) p.Direction <> ParameterDirection.Input)
                If outParam Is Nothing AndAlso inputs.Count > 0 Then outParam = inputs(inputs.Count - 1)
                If outParam IsNot Nothing Then inputs.Remove(outParam)
            End If

            Dim names As New List(Of String)
            OracleSql.ReplaceBindMarkers(rewritten.Text, names, Function(i, name) String.Empty)
            Dim binding As Integer() = BindMarkers(names, inputs)

            cmd.CommandText = OracleSql.ReplaceBindMarkers(rewritten.Text, Nothing, Function(i, name) "@ora_p" & binding(i))
            For Each index As Integer In binding.Distinct()
                cmd.Parameters.AddWithValue("@ora_p" & index, inputs(index).ValueForServer())
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' For each bind marker occurrence, the index of its parameter. By name: the parameter of the
        ''' same name (case ignored). By position: the n-th parameter for the n-th marker, or, where a
        ''' name repeats, for the n-th distinct name; by name when neither count fits.
        ''' </summary>
        Private Function BindMarkers(ByVal names As List(Of String), ByVal inputs As List(Of OracleParameter)) As Integer()
            Dim binding(names.Count - 1) As Integer
            If Not m_bindByName Then
                If inputs.Count = names.Count Then
                    For i As Integer = 0 To names.Count - 1
                        binding(i) = i
                    Next
                    Return binding
                End If
                ' ODP.NET binding by position needs one parameter for each marker occurrence. This
                ' stub also accepts one parameter for each distinct name and reuses it for every
                ' repeat of that name.
                Dim distinctNames As List(Of String) = names.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                If inputs.Count = distinctNames.Count Then
                    For i As Integer = 0 To names.Count - 1
                        Dim wanted As String = names(i)
                        binding(i) = distinctNames.FindIndex(Function(d) String.Equals(d, wanted, StringComparison.OrdinalIgnoreCase))
                    Next
                    Return binding
                End If
            End If
            ' When neither count fits, this stub falls back to matching by name, whereas ODP.NET
            ' binding by position would not look at names.
            For i As Integer = 0 To names.Count - 1
                Dim wanted As String = names(i)
                binding(i) = inputs.FindIndex(Function(p) String.Equals(p.BindName, wanted, StringComparison.OrdinalIgnoreCase))
                If binding(i) < 0 Then
                    Throw New InvalidOperationException("ORA-01008: not all variables bound (:" & wanted & ")")
                End If
            Next
            Return binding
        End Function

    End Class

    ''' <summary>
    ''' Only these two constructors exist here. ODP.NET's adapter also takes a select text with a
    ''' connection or a connection string, and exposes its commands typed as OracleCommand.
    ''' </summary>
    Public NotInheritable Class OracleDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub

    End Class

End Namespace
