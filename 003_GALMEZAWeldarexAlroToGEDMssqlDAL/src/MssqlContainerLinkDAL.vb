' Finds the name of the container whose numeric range covers a given link number, using the
' AZURE_CONTAINER_LINK table through the session's SQL Server connection and current transaction.
' The first matching row supplies the name, and String.Empty is returned when no range matches.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient

#End Region

Public Class MssqlContainerLinkDAL
    Inherits BaseDAL
    Implements IContainerLinkDAL

#Region "Constantes"

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' BETWEEN includes both ends, so link number 1000 matches a range of 1000 to 1999. If ranges
    ''' overlap, the first row the server returns wins.
    ''' </summary>
    Private Const SQLFETCHCONTAINERLINK As String = "SELECT ContainerName FROM AZURE_CONTAINER_LINK WHERE @linkNo BETWEEN range_start AND range_end;"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " DataSourceConnection "

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region " FetchContainerLinkNameWithLinkNo "

    Public Function FetchContainerLinkNameWithLinkNo(ByVal linkNo As Long) As String Implements IContainerLinkDAL.FetchContainerLinkNameWithLinkNo

        Dim containerLinkName As String = String.Empty
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHCONTAINERLINK, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "linkNo", SqlDbType.BigInt, linkNo)

            Reader = cmd.ExecuteReader()
            If Reader.Read Then
                ' Only the first row is read, and the name goes through EncodeString before it is
                ' returned.
                containerLinkName = EncodeString(Reader.GetString(0))
            End If

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchContainerLinkNameWithLinkNo'", Ex)
            ' Failures are logged and rethrown as DALException. The empty default is returned only
            ' when the query succeeds with no match.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchContainerLinkNameWithLinkNo") & Ex.Message, Ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (Reader Is Nothing) Then
                If Not Reader.IsClosed Then Reader.Close()
            End If
        End Try

        Return containerLinkName

    End Function

#End Region

End Class
