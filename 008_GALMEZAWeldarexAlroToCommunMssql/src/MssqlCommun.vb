' Helpers that build SQL Server text commands and add typed parameters to them. The select timeout
' is read from configuration once and cached in module state, so every command made by
' CreateMssqlTextCommand gets the same value. Two small converters map booleans to the "1"/"0"
' characters used to store them.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Module MssqlCommun

    ''' <summary>
    ''' -1 marks "not read yet"; the first access of CommandTimeOutSelect replaces it with the
    ''' configured or default value.
    ''' </summary>
    Private m_CommandTimeOutSelect As Integer = -1

    Private ReadOnly Property CommandTimeOutSelect() As Integer
        Get
            ' Configuration is read only while the sentinel is present, so a change to the setting
            ' takes effect only after a restart.
            If m_CommandTimeOutSelect = -1 Then
                If System.Configuration.ConfigurationManager.AppSettings("CommandTimeOutSelect") IsNot Nothing Then
                    Try
                        m_CommandTimeOutSelect = CInt(System.Configuration.ConfigurationManager.AppSettings("CommandTimeOutSelect"))
                    Catch ex As Exception
                        ' A setting that CInt cannot parse, such as "abc", falls back to the same
                        ' 3600-second default as a missing one.
                        m_CommandTimeOutSelect = 3600
                    End Try
                Else
                    m_CommandTimeOutSelect = 3600
                End If
            End If

            Return m_CommandTimeOutSelect
        End Get
    End Property

    Public Function CreateMssqlTextCommand(ByVal sqlString As String, ByVal objConnection As SqlClient.SqlConnection) As SqlClient.SqlCommand
        Dim objCommand As New SqlClient.SqlCommand

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = objConnection
        objCommand.CommandText = sqlString
        ' Applies the cached timeout, in seconds, to commands of every kind, not only SELECTs.
        objCommand.CommandTimeout = CommandTimeOutSelect

        Return objCommand
    End Function

    ''' <summary>
    ''' Converts Value to the CLR type matching the SqlDbType before adding the parameter, so a bad
    ''' value fails here rather than at execution.
    ''' </summary>
    Public Sub AddParamToCommand(ByVal objCommand As SqlClient.SqlCommand, ByVal name As String, ByVal Type As System.Data.SqlDbType, ByVal Value As Object)
        Dim objParam As New SqlClient.SqlParameter(name, Type)
        With objParam
            If Value Is Nothing Then
                .Value = Nothing
            ElseIf Value Is DBNull.Value Then
                .Value = DBNull.Value
            Else
                Select Case Type
                    Case SqlDbType.BigInt
                        .Value = CLng(Value)
                    Case SqlDbType.Int
                        .Value = CInt(Value)
                    Case SqlDbType.DateTime
                        ' A Date left at its default (01/01/0001 00:00) is sent as SQL NULL
                        ' instead of being passed to the database as that date.
                        If CDate(Value) = Nothing Then
                            .Value = DBNull.Value
                        Else
                            .Value = CDate(Value)
                        End If
                    Case SqlDbType.Decimal
                        .Value = CDec(Value)
                    Case SqlDbType.Char, SqlDbType.NVarChar, SqlDbType.VarChar
                        .Value = Value.ToString()
                    Case SqlDbType.VarBinary
                        .Value = Value
                    Case SqlDbType.Bit
                        .Value = CBool(Value)
                    ' Types outside this list, such as SmallInt or UniqueIdentifier, are rejected
                    ' even when Value is valid.
                    Case Else
                        Throw New Exception("Type de donnée non géré")
                End Select
            End If

        End With
        objCommand.Parameters.Add(objParam)
    End Sub

    Public Function GetCharFromBoolean(ByVal value As Boolean) As Char

        If value Then
            Return "1"
        End If

        Return "0"
    End Function

    ''' <summary>
    ''' Any string other than exactly "1" gives False, including "0", "" and Nothing.
    ''' </summary>
    Public Function SetBooleanFromChar(ByVal value As String) As Boolean

        Return (value = "1")
    End Function


End Module
