' Records, looks up and deletes per-dossier sync requests in the TACHESYNCHRO table on SQL Server.
' Saving writes only the dossier ID and stamps the row with the current local time. The lookup
' goes by dossier ID and returns Nothing when no row matches, while the delete goes by the row's
' own id. Each command is bound to the session's transaction, and errors are logged and rethrown
' as DALException.
Option Explicit On
Option Infer On

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTaskSyncDossier365DAL
    Inherits BaseDAL
    Implements ITaskSyncDossier365DAL

#Region "Private members"

    Private Const ERRORMESSAGE As String = _
    "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const SQLFETCHTASK = "SELECT id, dosID , TimeStamp FROM TACHESYNCHRO"

    Private Const SQLINSERT = _
    "insert into TACHESYNCHRO (dosID , TimeStamp) values (@dosID , @varTimestamp)"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Public interface"
    ''' <summary>
    ''' Only DosID is taken from the task. The timestamp is the local clock at insert time
    ''' (DateTime.Now), so any TimeStamp already on the task is ignored, and the row's id is not
    ''' written back to the task.
    ''' </summary>
    Public Sub SaveSynctask(ByVal task As TaskSyncDossier365) Implements ITaskSyncDossier365DAL.SaveSynctask

        Dim command As SqlCommand = Nothing

        Try

            With task

                command = CreateMssqlTextCommand(SQLINSERT, DataSourceConnection)
                MyBase.Session.BindToTransaction(command)

                AddParamToCommand(command, "dosID", SqlDbType.BigInt, .DosID)
                AddParamToCommand(command, "varTimestamp", SqlDbType.DateTime, DateTime.Now)

                command.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'SaveSynctask'", ex)
            Throw New DALException([String].Format(ERRORMESSAGE, "SaveSynctask") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes by the row's id, not by dosID; a value that matches nothing passes silently.
    ''' </summary>
    Public Sub DeleteSyncTask(ByVal taskID As Long) Implements ITaskSyncDossier365DAL.DeleteSyncTask

        Dim command As SqlCommand = Nothing

        Try

            command = CreateMssqlTextCommand("DELETE FROM TACHESYNCHRO where id = @taskId", DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            AddParamToCommand(command, "taskId", SqlDbType.BigInt, taskID)
            command.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteSyncTask'", ex)
            Throw New DALException([String].Format(ERRORMESSAGE, "DeleteSyncTask") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Looks up by dosID and maps only the first row read. With several rows for one dossier, the
    ''' query has no ORDER BY, so which row comes back is not fixed.
    ''' </summary>
    Public Function FetchSyncTask(ByVal dosId As Long) As TaskSyncDossier365 Implements ITaskSyncDossier365DAL.FetchSyncTask

        Dim taskSync As New TaskSyncDossier365
        Const SQLFETCHTASK As String = "SELECT id, dosID , TimeStamp FROM TACHESYNCHRO WHERE dosID = @dosID"
        Dim databaseReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try

            command = CreateMssqlTextCommand(SQLFETCHTASK, DataSourceConnection)
            MyBase.Session.BindToTransaction(command)

            AddParamToCommand(command, "dosID", SqlDbType.BigInt, dosId)

            databaseReader = command.ExecuteReader()

            If (databaseReader.Read()) Then
                taskSync = CreateSynTaskFromReader(databaseReader)
            Else
                ' A missing row is signalled by this exception only so the Catch below can turn it
                ' into a Nothing return.
                Throw New RecordInexistantException("No record")

            End If

        Catch ex As RecordInexistantException
            ' Returning from a Catch still runs the Finally, so the command and reader are
            ' released before Nothing reaches the caller.
            Return Nothing

        Catch ex As DALException
            m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchSyncTask'", ex)
            Throw

        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchSyncTask'", ex)
            Throw New DALException([String].Format(ERRORMESSAGE, "FetchSyncTask") & ex.Message, ex)
        Finally

            If (Not command Is Nothing) Then command.Dispose()
            If (Not databaseReader Is Nothing) AndAlso (Not databaseReader.IsClosed) Then databaseReader.Close()
        End Try

        Return taskSync
    End Function
#End Region
    ''' <summary>
    ''' Maps columns by position (id, dosID, TimeStamp). A NULL dosID or TimeStamp leaves that
    ''' property at its default, but a NULL id throws.
    ''' </summary>
    Private Function CreateSynTaskFromReader(ByRef objReader As SqlDataReader) As TaskSyncDossier365
        Dim synctask As New TaskSyncDossier365
        With objReader
            synctask.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then synctask.DosID = .GetInt64(1)
            If Not .IsDBNull(2) Then synctask.TimeStamp = objReader.GetDateTime(2)
        End With
        Return synctask
    End Function
End Class
