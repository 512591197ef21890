' Shared helpers for building ODP.NET commands: a text-command factory with a configurable
' timeout, a parameter builder that coerces values to the declared Oracle type, and conversions
' between Boolean and the '1'/'0' character form. The timeout is read from app settings once and
' cached in module state shared by all callers.
Imports Oracle.DataAccess.Client
Imports System.Configuration

Public Module OracleCommon

    ' Attributes  ---------------------------------------------------------
    Private m_logger As Logger = LoggingManager.GetLogger()

#Region "Propriétés"
    ''' <summary>
    ''' -1 marks the timeout as not yet read; the first read replaces it.
    ''' </summary>
    Private m_CommandTimeOutSelect As Int32 = -1

    Private ReadOnly Property CommandTimeOutSelect() As Integer
        Get
            ' A missing or unconvertible setting falls back to 3600 seconds: for example "abc"
            ' makes CInt throw and yields 3600, while "120" yields 120.
            If m_CommandTimeOutSelect = -1 Then
                If ConfigurationManager.AppSettings("CommandTimeOutSelect") IsNot Nothing Then
                    Try
                        m_CommandTimeOutSelect = CInt(ConfigurationManager.AppSettings("CommandTimeOutSelect"))
                    Catch ex As Exception
                        m_CommandTimeOutSelect = 3600
                    End Try
                Else
                    m_CommandTimeOutSelect = 3600
                End If
            End If
            Return m_CommandTimeOutSelect
        End Get
    End Property
#End Region

#Region "Methodes Communes"


    Public Function CreateOracleTextCommand(ByVal sqlString As String, ByVal objConnection As OracleConnection) As OracleCommand

        ' BindByName makes parameters match their :NAME placeholders whatever order they are added
        ' in.
        Return New OracleCommand With {.CommandType = CommandType.Text, _
                                       .Connection = objConnection, _
                                       .CommandText = sqlString, _
                                       .CommandTimeout = CommandTimeOutSelect, _
                                       .BindByName = True}

    End Function

    ''' <summary>
    ''' Ajoute un paramètre dans la commande Oracle
    ''' </summary>
    ''' <param name="objCommand">Objet command oracle</param>
    ''' <param name="name">Nom du paramètre</param>
    ''' <param name="Type">Type du paramètre</param>
    ''' <param name="Value">Valeur du paramètre</param>
    ''' <remarks></remarks>
    Public Sub AddParamToCommand(ByVal objCommand As OracleCommand, ByVal name As String, ByVal Type As OracleDbType, ByVal Value As Object)

        Dim objParam As New OracleParameter(name, Type)

        'Alimentation du paramètre Value suivant son Type
        With objParam

            ' Nothing and DBNull are stored without conversion, so a null value skips the type
            ' switch and never reaches the unsupported-type error.
            If Value Is Nothing Then
                .Value = Nothing
            ElseIf Value Is System.DBNull.Value Then
                .Value = System.DBNull.Value
            Else
                ' Other values are coerced to the CLR type the declared Oracle type expects, e.g.
                ' the string "42" with Int32 becomes 42; a value that cannot convert throws the
                ' conversion's exception, and any type not listed throws.
                Select Case Type
                    Case OracleDbType.Int64
                        .Value = CLng(Value)
                    Case OracleDbType.Int32
                        .Value = CInt(Value)
                    Case OracleDbType.Int16
                        .Value = CShort(Value)
                    Case OracleDbType.Date, OracleDbType.TimeStamp
                        .Value = CDate(Value)
                    Case OracleDbType.Decimal
                        .Value = CDec(Value)
                    Case OracleDbType.Char, OracleDbType.Varchar2, OracleDbType.NVarchar2
                        .Value = Value.ToString
                    Case OracleDbType.Blob
                        .Value = Value
                    Case OracleDbType.Byte
                        .Value = Convert.ToByte(Value)
                    Case Else
                        Throw New Exception("Type de donnée non géré")
                End Select
            End If

        End With

        'Ajout du paramètre à la commande
        objCommand.Parameters.Add(objParam)

    End Sub

    Public Function GetCharFromBoolean(ByVal value As Boolean) As Char
        If value Then
            Return "1"c
        Else
            Return "0"c
        End If
    End Function

    ''' <summary>
    ''' Only the exact string "1" gives True; "0", "true", an empty string or Nothing all give
    ''' False, which makes this the inverse of GetCharFromBoolean.
    ''' </summary>
    Public Function SetBooleanFromChar(ByVal value As String) As Boolean
        Return value = "1"
    End Function

#End Region

End Module
