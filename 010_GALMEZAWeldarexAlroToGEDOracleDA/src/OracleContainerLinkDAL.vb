' Resolves a link number to the container name recorded in AZURE_CONTAINER_LINK by finding the row
' whose range_start to range_end interval contains that number. It runs one parameterised query on
' the session connection, enlisted in the session's transaction. It returns an empty string when
' no range matches.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleContainerLinkDAL
    Inherits BaseDAL
    Implements IContainerLinkDAL

#Region "Constants"

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#End Region

#Region "Properties"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Private Members"

    Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
        Get
            Return CType(MyBase.Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' BETWEEN includes both ends, so a row with range 100 to 199 matches linkNo 100 and linkNo 199
    ''' alike; with no ORDER BY, overlapping ranges yield whichever row the database returns first.
    ''' </summary>
    Private Const SQLFETCHCONTAINERLINK As String = "SELECT ContainerName FROM AZURE_CONTAINER_LINK WHERE :linkNo BETWEEN range_start AND range_end"

    Public Function FetchContainerLinkNameWithLinkNo(linkNo As Long) As String Implements IContainerLinkDAL.FetchContainerLinkNameWithLinkNo
        ' Déclaration des objets de la classe
        Dim containerLinkName As String = String.Empty
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim objCommand As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            ' Affectation du reader
            objCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHCONTAINERLINK, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(objCommand)

            ' Mapping des paramètres
            OracleCommon.AddParamToCommand(objCommand, "linkNo", Global.Oracle.DataAccess.Client.OracleDbType.Int64, linkNo)

            ' Execution de la requete 
            objReader = objCommand.ExecuteReader()

            ' Lecture du résultat de la requête 
            If (objReader.Read()) Then
                ' Only the first matching row is read; a DBNull ContainerName makes GetString
                ' throw, and the call then ends in DALException.
                containerLinkName = BaseDAL.EncodeString(objReader.GetString(0))
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchContainerLinkNameWithLinkNo'", ex)
            ' Any failure, from the connection cast to the read, is logged and wrapped, so callers
            ' see DALException rather than a raw Oracle exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchContainerLinkNameWithLinkNo") + ex.Message, ex)
        Finally
            If (objCommand IsNot Nothing) Then
                objCommand.Dispose()
            End If
            If (objReader IsNot Nothing AndAlso Not (objReader.IsClosed)) Then
                objReader.Close()
            End If
        End Try

        ' String.Empty here means no range held linkNo, so callers have to test for it.
        Return containerLinkName
    End Function

End Class
