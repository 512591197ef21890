' Keeps the Oracle table tacheIndexation, a queue of indexing tasks keyed by object, action and
' convention, and also checks objects in the table objet. Every command is built on the session's
' connection, enlisted with Session.BindToTransaction, and disposed in a Finally block. Any
' failure is logged and rethrown as a DALException that names the command. FetchMessageList reads
' the whole queue in id order and then hands it to TrimMessageList, which deletes surplus
' ServiceStart/ServiceEnd rows from both the table and the list. GenerateMessageListFromQuery,
' UpdateIndexedCount and UpdateOcrCount open and commit their own transaction only when the
' session has none, so an open caller transaction decides the outcome.
Option Strict On

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon

Public Class OracleIndexationServiceMessagesDAL
    Inherits BaseDAL
    Implements IIndexationServiceMessages

#Region " Members "

    ''' <summary>
    ''' Format template for every DALException message. {0} receives the command name and the inner
    ''' exception's message is appended after the colon, giving for example "...execute the
    ''' 'DeleteMessage' command on the Oracle data source: " followed by the Oracle error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Shared by all instances, so each error from any method of this class goes to one logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

#End Region

#Region " CRUD Functions "

    ''' <summary>
    ''' Inserts a task only when no unprocessed row with the same object, action and convention
    ''' exists. A row tagged '1' does not block a new insert, so a task that was already handled can
    ''' be queued again. The check and the insert run as two separate statements on the same session
    ''' transaction.
    ''' </summary>
    Public Sub AddMessage(ByVal objMessage As IndexationServiceMessage) Implements IIndexationServiceMessages.AddMessage
        Dim cmd As OracleCommand = Nothing
        Try
            'Vérifier si un message concernant cet objet n'existe pas déjà
            With objMessage
                ' The IS NULL branch is required because NULL <> '1' is not true in SQL, so
                ' untagged rows would otherwise be left out of the count and duplicated.
                cmd = CreateOracleTextCommand("select count(*) as nbr from tacheIndexation where idObjet=:objectID and idAction=:taskID and idConvention=:conventionID AND (tagged is null OR tagged <> '1')", DataSourceConnection)
                Me.Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "objectID", OracleDbType.Int64, .ObjectID)
                AddParamToCommand(cmd, "taskID", OracleDbType.Int32, .Task)
                AddParamToCommand(cmd, "conventionID", OracleDbType.Int64, .ConventionID)
                ' COUNT(*) comes back as an Oracle number, and CInt converts it. The With block is
                ' still active here, so the insert below reuses the same message fields.
                Dim nbrExistingTasks As Integer = CInt(cmd.ExecuteScalar())
                'Si la tache n'existe pas, itnserer une nouvelle tache
                If nbrExistingTasks = 0 Then
                    'nouveau record
                    cmd.Dispose()
                    ' The count command was disposed just above because reassigning cmd would
                    ' otherwise lose it, and the Finally block disposes only the command cmd
                    ' refers to last.
                    cmd = CreateOracleTextCommand("INSERT INTO tacheIndexation (idObjet, idAction, idConvention, timestamp) VALUES (:objectID, :taskID, :conventionID, :varTimestamp)", DataSourceConnection)
                    Session.BindToTransaction(cmd)
                    AddParamToCommand(cmd, "objectID", OracleDbType.Int64, .ObjectID)
                    AddParamToCommand(cmd, "taskID", OracleDbType.Int32, .Task)
                    AddParamToCommand(cmd, "conventionID", OracleDbType.Int64, .ConventionID)
                    ' The timestamp is the client's local clock and not the database's sysdate.
                    ' DeleteOCRMessage later finds rows by exact equality on this column.
                    AddParamToCommand(cmd, "varTimestamp", OracleDbType.TimeStamp, DateTime.Now)
                    cmd.ExecuteNonQuery()
                End If
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'AddMessage'", ex)
            ' The original exception stays as the inner exception, and its message is also
            ' appended to the formatted text.
            Throw New DALException(String.Format(ERRORMESSAGE, "AddMessage") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one row by its primary id. An id that matches nothing raises no error.
    ''' TrimMessageList also uses this to remove duplicates.
    ''' </summary>
    Public Sub DeleteMessage(ByVal messageId As Long) Implements IIndexationServiceMessages.DeleteMessage
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = CreateOracleTextCommand("DELETE FROM tacheIndexation WHERE id = :id", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "id", OracleDbType.Int64, messageId)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMessage") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every task of the convention, whether tagged or not.
    ''' </summary>
    Public Sub DeleteAllMessages(idConvention As Long) Implements IIndexationServiceMessages.DeleteAllMessages
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = CreateOracleTextCommand("DELETE FROM tacheIndexation where IDCONVENTION = :idconvention", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DEleteAllMessages'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllMessages") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns every row, tagged and untagged, in ascending id order, which TrimMessageList relies
    ''' on to keep the latest row. The result is trimmed before it is returned, so the database
    ''' loses the duplicate rows as a side effect of reading.
    ''' </summary>
    Public Function FetchMessageList() As IndexationServiceMessageList Implements IIndexationServiceMessages.FetchMessageList

        Dim objMessageList As New IndexationServiceMessageList

        Dim cmdText As String = "SELECT id, idObjet, idAction, idConvention, timestamp, tagged, indexedcount FROM tacheIndexation ORDER BY id ASC"

        Dim dataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = CreateOracleTextCommand(cmdText, DataSourceConnection)
            Session.BindToTransaction(cmd)

            dataReader = cmd.ExecuteReader

            While dataReader.Read
                Dim objMessage As New IndexationServiceMessage
                With objMessage
                    ' The first four columns are read without null checks. A NULL in any of them
                    ' throws here and surfaces as a DALException.
                    .ID = dataReader.GetInt64(0)
                    .ObjectID = dataReader.GetInt64(1)
                    ' The stored integer is cast to the enum without a range check, so an unknown
                    ' action number still loads.
                    .Task = CType(dataReader.GetInt32(2), IndexationServiceMessage.IndexationTasks)
                    .ConventionID = dataReader.GetInt64(3)

                    ' Nullable columns are assigned only when present. Otherwise the message keeps
                    ' its default values.
                    If Not dataReader.IsDBNull(4) Then .TimeStamp = dataReader.GetDateTime(4)
                    If Not dataReader.IsDBNull(5) Then .Tagged = BaseDAL.EncodeString(dataReader.GetString(5))
                    If Not dataReader.IsDBNull(6) Then .IndexedCount = dataReader.GetInt64(6)
                End With

                objMessageList.Add(objMessage)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchMessageList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchMessageList") & ex.Message, ex)
        Finally
            ' The reader is closed only if still open, and then disposed, before the command
            ' itself is disposed.
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' This runs after the reader and command are released and outside the Try, so a
        ' DALException raised by its deletes reaches the caller without being wrapped again.
        TrimMessageList(objMessageList)

        Return objMessageList

    End Function

#End Region

#Region " Business Functions "

    ''' <summary>
    ''' Marks a task as processed. Tagged rows are ignored by the duplicate check in AddMessage and
    ''' by GetNbrIndexationTasks, but FetchMessageList still returns them.
    ''' </summary>
    Public Sub TagMessage(ByVal messageId As Long) Implements IIndexationServiceMessages.TagMessage
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = CreateOracleTextCommand("Update tacheIndexation set Tagged = '1' where id = :id", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "id", OracleDbType.Int64, messageId)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateMessage") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when exactly one object row has this id. Zero rows gives False, and so
    ''' would any count above one.
    ''' </summary>
    Public Function GEDObjectExists(ByVal objectID As Long) As Boolean Implements IIndexationServiceMessages.GEDObjectExists

        Dim cmd As OracleCommand = Nothing
        Dim nbrObjects As Long = 0

        Try

            cmd = CreateOracleTextCommand("SELECT COUNT(*) FROM objet WHERE id = :id", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "id", OracleDbType.Int64, objectID)
            ' CType converts the boxed Oracle number from COUNT(*) to Long.
            nbrObjects = CType(cmd.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GEDObjectExists'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GEDObjectExists") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return (nbrObjects = 1)
    End Function

    ''' <summary>
    ''' cette fonction retourne le nombre de taches d'indexation (batch) 
    '''  encore non traitées i.e. : le champ tagged est différent de 1 ou nul
    ''' </summary>
    Private Function GetNbrIndexationTasks() As Long Implements IIndexationServiceMessages.GetNbrIndexationTasks

        Dim cmd As OracleCommand = Nothing

        Try

            ' The WHERE clause mirrors AddMessage's filter, so NULL and any value other than '1'
            ' both count as pending. The Return inside Try still lets Finally dispose the command.
            cmd = CreateOracleTextCommand("SELECT COUNT(*) FROM TACHEINDEXATION WHERE TAGGED <> '1' or TAGGED IS NULL", DataSourceConnection)
            Session.BindToTransaction(cmd)

            Return CType(cmd.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrIndexationTasks'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNbrIndexationTasks") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a caller's SELECT into an INSERT ... SELECT that queues action 5 for each selected
    ''' object. For example, "select id, idconvention from objet where x=1" becomes "insert into
    ''' TACHEINDEXATION (IDOBJET, IDACTION, TIMESTAMP, IDCONVENTION) select id, 5, sysdate,
    ''' idconvention from objet where x=1".
    ''' </summary>
    Private Sub GenerateMessageListFromQuery(ByVal query As String, ByVal indexedConventionList As List(Of Long)) Implements IIndexationServiceMessages.GenerateMessageListFromQuery
        Dim cmd As OracleCommand = Nothing
        Dim IsTransaction As Boolean
        Dim st As String = String.Empty

        'Start a Transaction to ensure atomic statement execution
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' Remembers whether this method started the transaction, so that commit and rollback
            ' happen only here and never end a transaction the caller owns.
            IsTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Replace is case-sensitive and affects every occurrence of the exact text "id,
            ' idconvention". A query written differently keeps two columns, and the four-column
            ' insert then fails.
            query = query.Replace("id, idconvention", "id, 5, sysdate, idconvention")
            st = "insert into TACHEINDEXATION (IDOBJET, IDACTION, TIMESTAMP, IDCONVENTION) " & query

            ' The filter is appended to the very end of the statement, so the query must finish
            ' inside a WHERE clause over a table named or aliased OBJET. For a list {3, 7} the
            ' suffix is " AND OBJET.IDCONVENTION IN (3,7)". An empty list adds no filter at all.
            If indexedConventionList.Count > 0 Then
                Dim strConvLst As New System.Text.StringBuilder

                strConvLst.Append(" AND OBJET.IDCONVENTION IN (")
                For Each convId As Long In indexedConventionList
                    ' Convention ids are inlined as Long text rather than bound as parameters, so
                    ' only numeric digits reach the SQL.
                    strConvLst.Append(convId.ToString & ",")
                Next
                ' Drops the trailing comma left by the loop before the closing parenthesis.
                strConvLst.Remove(strConvLst.Length - 1, 1)
                strConvLst.Append(")")
                st &= strConvLst.ToString
            End If

            cmd = CreateOracleTextCommand(st, DataSourceConnection)
            Session.BindToTransaction(cmd)
            cmd.ExecuteNonQuery()

            'if here no exception was thrown then commit changes
            If IsTransaction Then Session.CommitTransaction()
        Catch ex As Exception

            'Exception raised => rollback all changes
            If IsTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'GenerateMessageListFromQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GenerateMessageListFromQuery") & ex.Message, ex)

        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a progress value for a convention's action-4 task. GetIndexedCount reads it back with
    ''' the same earliest-timestamp selection, so both methods address the same row.
    ''' </summary>
    Public Sub UpdateIndexedCount(indexedCount As Long, idConvention As Long) Implements IIndexationServiceMessages.UpdateIndexedCount
        Dim IsTransaction As Boolean
        Dim cmd As OracleCommand = Nothing

        Try
            'Start a Transaction to ensure atomic statement execution
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                IsTransaction = True
                Session.BeginTransaction()
            End If

            ' Stores the count on the earliest task-4 row for the convention, since rownum=1
            ' limits the update to one row. When no such row exists, nothing changes and no
            ' error is raised.
            cmd = CreateOracleTextCommand("Update tacheIndexation set indexedCount=:indexedCount where id in (select id from (select id from tacheindexation where idconvention=:idconvention and idaction=4 order by timestamp asc) where rownum=1) ", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "indexedCount", OracleDbType.Int64, indexedCount)
            AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)

            cmd.ExecuteNonQuery()

            'if here no exception was thrown then commit changes
            If IsTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            'Exception raised => rollback all changes
            If IsTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIndexedCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIndexedCount") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the value stored by UpdateIndexedCount from the earliest action-4 row of the
    ''' convention.
    ''' </summary>
    Public Function GetIndexedCount(idConvention As Long) As Long Implements IIndexationServiceMessages.GetIndexedCount
        Dim cmd As OracleCommand = Nothing
        ' Starts at 0 and keeps that value when the cast below fails.
        Dim pourcent As Long

        Try
            cmd = CreateOracleTextCommand("select indexedcount from (select indexedcount from tacheindexation where idconvention=:idconvention and idaction=4 order by timestamp asc) where rownum=1", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)
            ' Returns 0 when no row matches or when indexedcount is NULL. Failures of the
            ' query itself reach the outer handler.
            Try
                pourcent = CLng(cmd.ExecuteScalar)
            Catch ex As InvalidCastException
                'Aucun enregistrement - on retounre zero
            End Try

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIndexedCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIndexedCount") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return pourcent
    End Function

    ''' <summary>
    ''' Same row-selection rule as UpdateIndexedCount but for action 6. The value goes into the same
    ''' indexedCount column, so action-4 and action-6 rows each hold their own count.
    ''' </summary>
    Public Sub UpdateOcrCount(pourcent As Long, idConvention As Long) Implements IIndexationServiceMessages.UpdateOcrCount
        Dim IsTransaction As Boolean
        Dim cmd As OracleCommand = Nothing

        Try
            'Start a Transaction to ensure atomic statement execution
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                IsTransaction = True
                Session.BeginTransaction()
            End If

            cmd = CreateOracleTextCommand("Update tacheIndexation set indexedCount=:indexedCount where id in (select id from (select id from tacheindexation where idconvention=:idconvention and idaction=6 order by timestamp asc) where rownum=1) ", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "indexedCount", OracleDbType.Int64, pourcent)
            AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)

            cmd.ExecuteNonQuery()

            'if here no exception was thrown then commit changes
            If IsTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            'Exception raised => rollback all changes
            If IsTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateOcrCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateOcrCount") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of GetOcrCount's writer UpdateOcrCount, reading the earliest action-6 row of the
    ''' convention.
    ''' </summary>
    Public Function GetOcrCount(idConvention As Long) As Long Implements IIndexationServiceMessages.GetOcrCount
        Dim cmd As OracleCommand = Nothing
        Dim pourcent As Long

        Try

            cmd = CreateOracleTextCommand("select indexedcount from (select indexedcount from tacheindexation where idconvention=:idconvention and idaction=6 order by timestamp asc) where rownum=1", DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "idconvention", OracleDbType.Int64, idConvention)
            Try
                ' As in GetIndexedCount, an empty or NULL result leaves 0, and a failed query
                ' reaches the outer handler.
                pourcent = CLng(cmd.ExecuteScalar)
            Catch ex As InvalidCastException
                'Aucun enregistrement - on retounre zero
            End Try

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOcrCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetOcrCount") & ex.Message, ex)
        Finally

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return pourcent
    End Function

    ''' <summary>
    ''' supprimer le message de type id=6 (OCR)
    ''' </summary>
    Public Sub DeleteOCRMessage(ByVal dateTimeCreation As Date) Implements IIndexationServiceMessages.DeleteOCRMessage
        Dim cmd As OracleCommand = Nothing

        Try
            ' The timestamp is the only key, so every action-6 row with exactly this value is
            ' removed. A value that differs from the stored one at the column's precision matches
            ' nothing and raises no error.
            cmd = CreateOracleTextCommand("DELETE FROM tacheIndexation WHERE timestamp = :timestamp AND idaction = 6", DataSourceConnection)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "timestamp", OracleDbType.TimeStamp, dateTimeCreation)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteOCRMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteOCRMessage") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' supprimer tous les taches d'indexation successives igale à celle ci
    ''' </summary>
    Private Sub TrimMessageList(ByRef messageList As IndexationServiceMessageList)

        Dim textMessage As IndexationServiceMessage
        Dim Hashtable As New Hashtable
        Dim key As String

        ' An empty list needs no work. The loop below would also skip it, since it would run from
        ' -1 down to 0.
        If messageList.Count = 0 Then Exit Sub

        ' Walks from the highest id down, so for each object and convention the most recent
        ' ServiceStart/ServiceEnd row is kept and older ones are removed, whatever rows lie
        ' between them. Iterating backwards keeps the indexes still to visit valid after RemoveAt.
        For index As Integer = messageList.Count - 1 To 0 Step -1
            textMessage = messageList(index)
            If textMessage.Task = IndexationServiceMessage.IndexationTasks.ServiceStart Or _
               textMessage.Task = IndexationServiceMessage.IndexationTasks.ServiceEnd Then

                ' The key omits the task. A ServiceStart and a ServiceEnd for the same pair
                ' therefore count as duplicates: with id 10 = ServiceStart and id 11 = ServiceEnd,
                ' both for object 1 and convention 2, key "1_2" is stored at id 11 and id 10 is
                ' deleted.
                key = textMessage.ObjectID.ToString & "_" & textMessage.ConventionID.ToString
                If Hashtable.ContainsKey(key) Then
                    ' The row is deleted in the database at once, inside the session's
                    ' transaction, before it leaves the in-memory list.
                    DeleteMessage(textMessage.ID)
                    messageList.RemoveAt(index)
                Else
                    ' Only the presence of the key matters. The stored value is never read.
                    Hashtable.Add(key, 0)
                End If
            End If
        Next index

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Every command in this class runs on this connection. If the session's connection is not an
    ''' OracleConnection, CType throws InvalidCastException, which each method catches and wraps in
    ''' a DALException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

End Class
