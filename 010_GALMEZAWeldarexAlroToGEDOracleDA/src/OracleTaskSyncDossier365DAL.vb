' Stores and retrieves TACHESYNCHRO rows, each holding a dossier ID (dosID) and a timestamp, for
' ITaskSyncDossier365DAL. SaveSynctask inserts a row stamped with the current local time.
' FetchSyncTask looks a row up by dosID and maps it through CreateSynTaskFromReader, and
' DeleteSyncTask removes a row by its own id. Each command is attached to the inherited Session's
' transaction. Failures other than a missing row are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports Oracle.DataAccess.Client


Public Class OracleTaskSyncDossier365DAL
    Inherits BaseDAL
    Implements ITaskSyncDossier365DAL


#Region "Private Constants"

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const SQLFETCHTASK As String = "SELECT id, dosID , TimeStamp FROM TACHESYNCHRO"

    ''' <summary>
    ''' Only dosID and the timestamp are inserted; id is not in the column list.
    ''' </summary>
    Private Const SQLINSERT As String = "insert into TACHESYNCHRO (dosID , TimeStamp) values (:dosID , :varTimestamp)"

#End Region

#Region "Private Fields"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Private Properties"

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' The task's own TimeStamp is not used. The row is stamped with Date.Now, the local clock at
    ''' insert time, sent as an Oracle Date, so fractions of a second are dropped.
    ''' </summary>
    Public Sub SaveSynctask(task As TaskSyncDossier365) Implements ITaskSyncDossier365DAL.SaveSynctask
        Dim objCommand As OracleCommand = Nothing
        Try
            With task
                objCommand = OracleCommon.CreateOracleTextCommand(SQLINSERT, DataSourceConnection)
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "dosID", OracleDbType.Int64, .DosID)
                OracleCommon.AddParamToCommand(objCommand, "varTimestamp", OracleDbType.Date, Date.Now)
                objCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveSynctask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveSynctask") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Deletes by the row's id, not by dosID; an id with no match deletes nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub DeleteSyncTask(taskID As Long) Implements ITaskSyncDossier365DAL.DeleteSyncTask
        Dim objCommand As OracleCommand = Nothing
        Try

            objCommand = OracleCommon.CreateOracleTextCommand("DELETE FROM TACHESYNCHRO where id = :taskId", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "taskId", OracleDbType.Int64, taskID)

            objCommand.ExecuteNonQuery()


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSyncTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSyncTask") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Matches on dosID, not id. If several rows share the dosID, only the first returned is used,
    ''' and with no ORDER BY which row comes first is not fixed.
    ''' </summary>
    Public Function FetchSyncTask(ByVal dosId As Long) As TaskSyncDossier365 Implements ITaskSyncDossier365DAL.FetchSyncTask
        Dim appResults As New TaskSyncDossier365
        Dim sqlText As String = "SELECT id, dosID , TimeStamp FROM TACHESYNCHRO WHERE dosID = :dosID"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "dosID", OracleDbType.Int64, dosId)
            objReader = objCommand.ExecuteReader()

            If objReader.Read() Then
                appResults = CreateSynTaskFromReader(objReader)
            Else
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            ' A missing row becomes a Nothing result, so callers must test for Nothing rather than
            ' catch an exception. The Finally block still disposes the command and closes the
            ' reader before the return.
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSyncTask'", ex)

            Throw
        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSyncTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSyncTask") & ex.Message, ex)

        Finally

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If

        End Try
        Return appResults
    End Function

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Maps columns by position to id, dosID and TimeStamp, in the SELECT order. id must be
    ''' non-null, while a NULL dosID or TimeStamp leaves that property at its default.
    ''' </summary>
    Private Function CreateSynTaskFromReader(ByRef objReader As OracleDataReader) As TaskSyncDossier365
        Dim syncTask As New TaskSyncDossier365
        With objReader
            syncTask.ID = .GetInt64(0)

            If Not .IsDBNull(1) Then
                syncTask.DosID = .GetInt64(1)
            End If
            If Not .IsDBNull(2) Then
                syncTask.TimeStamp = objReader.GetDateTime(2)
            End If
        End With

        Return syncTask
    End Function

#End Region


End Class
