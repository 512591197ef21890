' Reads and writes the tacheIndexation task table on SQL Server through the connection held by the
' inherited Session. It adds tasks unless an untagged one with the same object, action and
' convention exists, and it lists, tags, deletes and counts tasks, bulk-inserts them from a
' caller's query, and stores progress counts on the oldest action 4 or action 6 row of a
' convention. FetchMessageList closes its reader before TrimMessageList prunes duplicate
' conversion tasks through DeleteMessage on the same connection. GenerateMessageListFromQuery,
' UpdateIndexedCount and UpdateOcrCount begin and finish a transaction only when none is open; the
' other methods leave transaction control to the caller. Every failure is logged and rethrown as a
' DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.[DAL]
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' This class manages service <see cref="IndexationServiceMessage"/> data retrieval from sql server
''' </summary>
''' <remarks></remarks>
Public Class MssqlIndexationServiceMessagesDAL
    Inherits BaseDAL
    Implements IIndexationServiceMessages

#Region " Constants "

    ' The following is the format string on which all error messages in this class will be based
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#End Region

#Region " Private Variables "

    ''' <summary>
    ''' Shared, so one logger serves every instance. Each method logs the original exception here,
    ''' then wraps it in a DALException whose message is ERRORMESSAGE filled with the method's name,
    ''' followed by the inner message.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region

#Region " Methods "

    ''' <summary>
    ''' Inserts a task only when no untagged row shares its object, action and convention. For
    ''' example, if an existing row (8, 4, 2) is tagged '1', a new message (8, 4, 2) is still
    ''' inserted, but an existing untagged or NULL-tagged row blocks it. The stored timestamp is
    ''' always the current local time, never objMessage.TimeStamp. The count and the insert run as
    ''' two separate statements.
    ''' </summary>
    Public Sub AddMessage(ByVal objMessage As IndexationServiceMessage) Implements IIndexationServiceMessages.AddMessage
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            With objMessage
                ' Tagged is tested for NULL explicitly because tagged <> '1' alone evaluates to
                ' unknown for NULL, which would leave untagged rows out of the count.
                sqlComm = CreateMssqlTextCommand("select count(*) as nbr from tacheIndexation where idObjet=@objectID and idAction=@taskID and idConvention=@conventionID AND (tagged is null OR tagged <> '1')", DataSourceConnection)

                Session.BindToTransaction(sqlComm)

                AddParamToCommand(sqlComm, "objectID", SqlDbType.BigInt, .ObjectID)
                AddParamToCommand(sqlComm, "taskID", SqlDbType.Int, .Task)
                AddParamToCommand(sqlComm, "conventionID", SqlDbType.BigInt, .ConventionID)
                ' COUNT(*) comes back as an Int32, so the cast to Integer cannot overflow. Any
                ' non-zero count skips the insert without raising an error.
                If CType(sqlComm.ExecuteScalar(), Integer) = 0 Then
                    ' The count command is disposed before the variable is reused, because the
                    ' Finally block only sees, and disposes, whatever command the variable holds
                    ' last.
                    sqlComm.Dispose()
                    sqlComm = CreateMssqlTextCommand( _
                        "INSERT INTO tacheIndexation (idObjet, idAction, idConvention, timestamp) " & _
                                                                "VALUES (@objectID, @taskID, @conventionID, @varTimestamp)", DataSourceConnection)
                    Session.BindToTransaction(sqlComm)
                    AddParamToCommand(sqlComm, "objectID", SqlDbType.BigInt, .ObjectID)
                    AddParamToCommand(sqlComm, "taskID", SqlDbType.Int, .Task)
                    AddParamToCommand(sqlComm, "conventionID", SqlDbType.BigInt, .ConventionID)
                    ' Date.Now is local time, and a SQL datetime column keeps only about 3 ms
                    ' precision. The stored value can therefore differ slightly from the Date
                    ' passed here, which matters because DeleteOCRMessage matches this column
                    ' exactly.
                    AddParamToCommand(sqlComm, "varTimestamp", SqlDbType.DateTime, Date.Now)
                    sqlComm.ExecuteNonQuery()
                End If
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'AddMessage'", ex)
            ' The inner exception is kept as the DALException's cause, and its message is appended
            ' to the formatted text: "...the 'AddMessage' command on the Mssql data source: "
            ' followed by the SQL error text.
            Throw New DALException(String.Format(ERRORMESSAGE, "AddMessage") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the single row whose id matches; an unknown id deletes nothing and raises no error.
    ''' TrimMessageList calls this for each duplicate it drops.
    ''' </summary>
    Public Sub DeleteMessage(ByVal messageId As Long) Implements IIndexationServiceMessages.DeleteMessage
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand("DELETE " & _
                                                            "FROM tacheIndexation WHERE id = @id", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "id", SqlDbType.BigInt, messageId)

            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMessage") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row of the convention whatever its action or tag, so pending untagged tasks
    ''' are removed as well.
    ''' </summary>
    Public Sub DeleteAllMessages(ByVal idConvention As Long) Implements IIndexationServiceMessages.DeleteAllMessages

        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand("DELETE " & _
                                                           "FROM tacheIndexation where IDCONVENTION = @idconvention", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "idConvention", SqlDbType.BigInt, idConvention)

            sqlComm.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllMessages'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllMessages") & ex.Message, ex)

        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()

        End Try
    End Sub


    ''' <summary>
    ''' Returns all rows ordered by id, tagged ones included, then drops duplicate conversion tasks.
    ''' An empty table yields an empty list.
    ''' </summary>
    Public Function FetchMessageList() As IndexationServiceMessageList Implements IIndexationServiceMessages.FetchMessageList
        Dim messageList As New IndexationServiceMessageList
        Dim fields As String = "SELECT id, idObjet, idAction, idConvention, timestamp, tagged, indexedcount " & _
                                                        "FROM tacheIndexation " & _
                                                        "ORDER BY id ASC"

        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand(fields, DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            reader = sqlComm.ExecuteReader()

            While reader.Read
                Dim objMessage As New IndexationServiceMessage
                With objMessage
                    ' The column order in the SELECT fixes these ordinals, so adding or moving a
                    ' column means renumbering every Get call below.
                    .ID = reader.GetInt64(0)                                            'SELECT ID
                    .ObjectID = reader.GetInt64(1)                                      'SELECT OBJECTID
                    ' GetDecimal only works when the action column has a decimal type.
                    ' Convert.ToInt32 then rounds, so a stored 4 gives task 4, and a value outside
                    ' Int32 range throws.
                    .Task = Convert.ToInt32(reader.GetDecimal(2))                       'SELECT TASK
                    .ConventionID = reader.GetInt64(3)                                  'SELECT CONVENTIONID
                    ' The first four columns are read without a null check, so a NULL id, idObjet,
                    ' idAction or idConvention throws and the whole fetch fails as a DALException.
                    ' Only these last three may be NULL, in which case the property is left unset.
                    If Not reader.IsDBNull(4) Then .TimeStamp = reader.GetDateTime(4)   'SELECT TIMESTAMP
                    If Not reader.IsDBNull(5) Then .Tagged = BaseDAL.EncodeString(reader.GetString(5))   'SELECT TAGGED
                    If Not reader.IsDBNull(6) Then .IndexedCount = reader.GetInt64(6)   'SELECT INDEXEDCOUNT
                End With
                messageList.Add(objMessage)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchMessageList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchMessageList") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
            ' The reader must be closed before TrimMessageList runs, because DeleteMessage issues
            ' a new command on the same connection, and a SqlConnection normally refuses a second
            ' command while a reader is open on it.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        ' This call sits outside the Try, so a failure here surfaces as the DALException raised
        ' for 'DeleteMessage' rather than one for 'FetchMessageList'. Rows deleted before the
        ' failure stay deleted unless the caller's transaction is rolled back.
        TrimMessageList(messageList)

        Return messageList
    End Function

    ''' <summary>
    ''' Setting Tagged to '1' removes the row from GetNbrIndexationTasks' count and from
    ''' AddMessage's duplicate check, while FetchMessageList still returns it.
    ''' </summary>
    Public Sub TagMessage(ByVal messageId As Long) Implements IIndexationServiceMessages.TagMessage
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            ' give tag to message
            sqlComm = CreateMssqlTextCommand("Update tacheIndexation set Tagged = '1' where id = @id", DataSourceConnection)

            Session.BindToTransaction(sqlComm)
            AddParamToCommand(sqlComm, "id", SqlDbType.BigInt, messageId)
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateMessage") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns true only when the count of objet rows with this id is exactly 1; a missing object
    ''' gives false.
    ''' </summary>
    Public Function GEDObjectExists(ByVal objectID As Long) As Boolean Implements IIndexationServiceMessages.GEDObjectExists
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        Dim result As Long = 0

        Try
            'check if object still exists in ged
            sqlComm = CreateMssqlTextCommand("SELECT COUNT(*) FROM objet WHERE id = @id", DataSourceConnection)

            Session.BindToTransaction(sqlComm)
            AddParamToCommand(sqlComm, "id", SqlDbType.BigInt, objectID)

            ' COUNT(*) returns an Int32 boxed in Object, which CType widens to Long.
            result = CType(sqlComm.ExecuteScalar(), Long)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GEDObjectExists'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GEDObjectExists") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try

        Return (result = 1)
    End Function

    ''' <summary>
    ''' Counts rows whose Tagged is NULL or anything other than '1', using the same condition as
    ''' AddMessage's duplicate check. Although Private, it is still callable through the
    ''' IIndexationServiceMessages interface.
    ''' </summary>
    Private Function GetNbrIndexationTasks() As Long Implements IIndexationServiceMessages.GetNbrIndexationTasks
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand("SELECT COUNT(*) FROM TACHEINDEXATION WHERE TAGGED <> '1' or TAGGED IS NULL", DataSourceConnection)

            Session.BindToTransaction(sqlComm)
            Return CType(sqlComm.ExecuteScalar(), Long)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrIndexationTasks'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNbrIndexationTasks") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Bulk-inserts action 5 tasks from a caller-supplied SELECT, optionally limited to the given
    ''' conventions. The query text is concatenated directly into the command rather than passed as
    ''' parameters.
    ''' </summary>
    Private Sub GenerateMessageListFromQuery(query As String, ByVal indexedConventionList As List(Of Long)) Implements IIndexationServiceMessages.GenerateMessageListFromQuery
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        Dim wasInTransaction As Boolean
        Dim finalQuery As String = String.Empty

        ' wasInTransaction is set when no transaction was open, meaning this method began one and
        ' must commit or roll it back. When the caller already holds a transaction, finishing it
        ' is left to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            wasInTransaction = True
            Session.BeginTransaction()
        End If
        Try
            ' The replacement turns the select list into the four insert columns. For example,
            ' "select id, idconvention from objet where ..." becomes "select id, 5, getdate(),
            ' idconvention from objet where ...", which fills IDOBJET, IDACTION, TIMESTAMP and
            ' IDCONVENTION. String.Replace is exact and case-sensitive, so the query must contain
            ' "id, idconvention" with that spacing and case; otherwise the column counts differ
            ' and the insert fails.
            query = query.Replace("id, idconvention", "id, 5, getdate(), idconvention")

            finalQuery = "insert into TACHEINDEXATION (IDOBJET, IDACTION, TIMESTAMP, IDCONVENTION) " & query


            ' The filter is appended after the whole query, so the query must end where an AND on
            ' OBJET.IDCONVENTION is valid, such as inside a WHERE clause over objet. For [3, 7]
            ' the text ends with " AND OBJET.IDCONVENTION IN (3,7)"; an empty list adds nothing
            ' and leaves the insert unfiltered.
            If indexedConventionList.Count > 0 Then
                Dim sbConvFilter As New System.Text.StringBuilder()
                sbConvFilter.Append(" AND OBJET.IDCONVENTION IN (")
                For Each conv As Long In indexedConventionList
                    sbConvFilter.Append(conv.ToString + ",")
                Next

                ' Each id is followed by a comma, so the last comma is dropped here. The list is
                ' known to be non-empty at this point, so there is always one to remove.
                sbConvFilter.Remove(sbConvFilter.Length - 1, 1) ' Enleve la derniere virgule
                sbConvFilter.Append(")")

                finalQuery += sbConvFilter.ToString
            End If

            sqlComm = CreateMssqlTextCommand(finalQuery, DataSourceConnection)


            Session.BindToTransaction(sqlComm)

            sqlComm.ExecuteNonQuery()

            If wasInTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            ' Only a transaction this method began is rolled back; a caller's transaction is left
            ' for the caller to decide.
            If wasInTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'GenerateMessageListFromQuery'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GenerateMessageListFromQuery") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes indexedCount on the convention's oldest action 4 row by timestamp; if there is no
    ''' such row, nothing changes and no error is raised. When several rows share the oldest
    ''' timestamp, SQL Server picks which one TOP 1 returns.
    ''' </summary>
    Public Sub UpdateIndexedCount(ByVal indexedCount As Long, ByVal idConvention As Long) Implements IIndexationServiceMessages.UpdateIndexedCount
        Dim wasInTransaction As Boolean
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            ' The transaction is begun inside the Try here, so a failure to begin it is also
            ' wrapped as a DALException.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                wasInTransaction = True
                Session.BeginTransaction()
            End If


            sqlComm = CreateMssqlTextCommand("Update tacheIndexation set indexedCount=@indexedCount where id in (select top 1 id from tacheindexation where idconvention=@idconvention and idaction=4 order by timestamp asc)", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "indexedCount", SqlDbType.BigInt, indexedCount)
            AddParamToCommand(sqlComm, "idconvention", SqlDbType.BigInt, idConvention)

            sqlComm.ExecuteNonQuery()

            If wasInTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If wasInTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIndexedCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIndexedCount") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the indexedcount stored on the same oldest action 4 row that UpdateIndexedCount
    ''' writes.
    ''' </summary>
    Public Function GetIndexedCount(ByVal idConvention As Long) As Long Implements IIndexationServiceMessages.GetIndexedCount
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        Dim _indexedCount As Long = 0

        Try
            'we take the top 1 indexedcount of idaction = 4
            'because it's the first step of indexation
            sqlComm = CreateMssqlTextCommand("select top 1 indexedcount from tacheindexation where idconvention=@idconvention and idaction=4 order by timestamp asc", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "idconvention", SqlDbType.BigInt, idConvention)
            ' ExecuteScalar gives Nothing when no row matches, which converts to 0. A NULL
            ' value throws on conversion and is swallowed, leaving 0. Failures of the query
            ' itself reach the outer handler.
            Try
                'indexedcount can be like n/N for each convention. ex. 1/5, 2/5, 3/5,....
                'thus conversion may failed
                _indexedCount = CType(sqlComm.ExecuteScalar(), Long)
            Catch ex As InvalidCastException
            End Try

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIndexedCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIndexedCount") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try

        ' Returned after the Try, so a swallowed cast failure still yields the initial 0.
        Return _indexedCount
    End Function


    ''' <summary>
    ''' Works like UpdateIndexedCount but targets the oldest action 6 row, storing the value passed
    ''' as pourcent in the same indexedCount column.
    ''' </summary>
    Public Sub UpdateOcrCount(ByVal pourcent As Long, ByVal idConvention As Long) Implements IIndexationServiceMessages.UpdateOcrCount
        Dim wasInTransaction As Boolean
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                wasInTransaction = True
                Session.BeginTransaction()
            End If


            sqlComm = CreateMssqlTextCommand("Update tacheIndexation set indexedCount=@indexedCount where id in (select top 1 id from tacheindexation where idconvention=@idconvention and idaction=6 order by timestamp asc)", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "indexedCount", SqlDbType.BigInt, pourcent)
            AddParamToCommand(sqlComm, "idconvention", SqlDbType.BigInt, idConvention)

            sqlComm.ExecuteNonQuery()

            If wasInTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If wasInTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateOcrCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateOcrCount") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors GetIndexedCount for action 6, reading back what UpdateOcrCount stored in the shared
    ''' indexedcount column.
    ''' </summary>
    Public Function GetOcrCount(ByVal idConvention As Long) As Long Implements IIndexationServiceMessages.GetOcrCount
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        Dim _indexedCount As Long = 0

        Try
            'we take the top 1 indexedcount of idaction = 6
            sqlComm = CreateMssqlTextCommand("select top 1 indexedcount from tacheindexation where idconvention=@idconvention and idaction=6 order by timestamp asc", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "idconvention", SqlDbType.BigInt, idConvention)
            ' Same as GetIndexedCount: no row or a NULL returns 0; query failures reach the outer handler.
            Try
                'indexedcount can be like n/N for each convention. ex. 1/5, 2/5, 3/5,....
                'thus conversion may failed
                _indexedCount = CType(sqlComm.ExecuteScalar(), Long)
            Catch ex As InvalidCastException
            End Try

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOcrCount'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetOcrCount") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try

        Return _indexedCount
    End Function

    ''' <summary>
    ''' Deletes every action 6 row whose timestamp equals the given value exactly, across all
    ''' conventions. A value that differs from the stored one matches nothing.
    ''' </summary>
    Public Sub DeleteOCRMessage(dateTimeCreation As Date) Implements IIndexationServiceMessages.DeleteOCRMessage
        Dim sqlComm As SqlClient.SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand("DELETE " & _
                                                            "FROM tacheIndexation WHERE timestamp = @timestamp and idaction = 6", DataSourceConnection)

            Session.BindToTransaction(sqlComm)

            AddParamToCommand(sqlComm, "timestamp", SqlDbType.DateTime, dateTimeCreation)

            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteOCRMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteOCRMessage") & ex.Message, ex)
        Finally
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one conversion task per object and convention and deletes the others from both the
    ''' table and the list. The list arrives ordered by id, so walking from the end keeps the
    ''' highest id of each key. OCRDataSourceDocumentsWithImages and OCRDataSourceDocuments build the same key, so an
    ''' image task and a PDF task for one object count as duplicates. Tagged tasks are included.
    ''' </summary>
    Private Sub TrimMessageList(ByRef messageList As IndexationServiceMessageList)
        Dim message As IndexationServiceMessage
        Dim tempHashTable As Hashtable = New Hashtable()
        If messageList.Count <> 0 Then
            Dim cledoc As String
            ' Walking backwards also keeps RemoveAt correct, because removing index m shifts only
            ' items already visited. For example, ids 10, 12 and 15 for object 8 in convention 2
            ' keep 15 and delete 12, then 10.
            For m As Integer = messageList.Count - 1 To 0 Step -1
                message = messageList.Item(m)
                ' Only these two actions are deduplicated; every other task is kept even when
                ' repeated.
                If (message.Task = IndexationServiceMessage.IndexationTasks.OCRDataSourceDocumentsWithImages) Or (message.Task = IndexationServiceMessage.IndexationTasks.OCRDataSourceDocuments) Then
                    cledoc = message.ObjectID.ToString & "_" & message.ConventionID.ToString

                    If tempHashTable.ContainsKey(cledoc) Then
                        ' Each row is deleted from the table before it leaves the list, so if a
                        ' delete fails, the list and the table still agree for every row already
                        ' handled.
                        DeleteMessage(message.ID)
                        messageList.RemoveAt(m)
                    Else
                        ' Only the key is used; the stored 0 is never read.
                        tempHashTable.Add(cledoc, 0)
                    End If

                End If
            Next

        End If

    End Sub


    ''' <summary>
    ''' Casts the session's connection to a SqlConnection, and every command in this class is
    ''' created on it. The session must therefore hold a SQL Server connection, or the cast throws.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property
#End Region

End Class
