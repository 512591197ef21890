' Reads one tenant configuration row by tenant ID and product type from the database named by a
' connection string passed in by the caller. It does not use the session. GetTenantConfig opens
' its own connection, runs a single-row query, maps the row through
' CreateTenantConfigObjectFromDataReader and closes the connection in Finally.
Imports System.Data.Sql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTenantConfigDAL : Inherits MssqlObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITenantConfigDAL

    Public Function GetTenantConfig(connectionString As String, tenantID As Long, productType As String) As TenantConfig Implements ITenantConfigDAL.GetTenantConfig

        Dim myTenantConfig As TenantConfig = Nothing

        ' The connection is opened before the Try block. An error from creating or opening it
        ' therefore reaches the caller unwrapped, and Finally does not run for it.
        Dim objCmd As New SqlClient.SqlCommand
        Dim objReader As SqlClient.SqlDataReader = Nothing

        Dim strSQLFetch As String = "SELECT TenantId, ConnectionString, Username, Password, ProductType FROM TenantConfig " &
                                    "WHERE TenantId = @TenantId and ProductType =@ProductType "

        objCmd.CommandType = CommandType.Text
        Dim objLocalConnection As New SqlClient.SqlConnection(connectionString)
        objLocalConnection.Open()
        objCmd.Connection = objLocalConnection
        objCmd.CommandText = strSQLFetch

        AddParamToCommand(objCmd, "TenantId", SqlDbType.BigInt, tenantID)
        AddParamToCommand(objCmd, "ProductType", SqlDbType.VarChar, productType)
        Try
            ' SingleRow reads at most one row, so if several rows match, only the first is used.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

            If objReader.Read() Then

                myTenantConfig = CreateTenantConfigObjectFromDataReader(objReader)

            Else
                ' A missing row raises RecordInexistantException, which is rethrown unchanged.
                ' Other errors are wrapped in DALException with the original message and are not
                ' logged here.
                Throw New Commun.DAL.RecordInexistantException("Aucun enregistrement ne correspond à la config  TenantID #" & tenantID)
            End If

        Catch dataEx As Commun.DAL.RecordInexistantException
            Throw
        Catch ex As Exception
            Throw New Commun.DAL.DALException(ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed()) Then objReader.Close()
            ' Errors from closing the connection are swallowed, so they cannot replace the result
            ' or the exception already being raised.
            If objLocalConnection IsNot Nothing Then
                Try
                    objLocalConnection.Close()
                Catch ex As Exception
                End Try
            End If
        End Try

        Return myTenantConfig
    End Function

    ''' <summary>
    ''' Reads the columns by ordinal in query order. TenantID and ProductType are read as integers
    ''' and stored as text, and the three string columns pass through EncodeString without null
    ''' checks.
    ''' </summary>
    Private Function CreateTenantConfigObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As TenantConfig
        Dim myTenantConfig As New TenantConfig
        With objReader
            myTenantConfig.TenantID = .GetInt32(0).ToString
            myTenantConfig.ConnectionString = EncodeString(.GetString(1))
            myTenantConfig.UserName = EncodeString(.GetString(2))
            myTenantConfig.Password = EncodeString(.GetString(3))
            myTenantConfig.ProductType = .GetInt32(4).ToString
        End With
        Return myTenantConfig
    End Function


End Class
