' Reads and writes workflow task rows in WOFL_TASK and their recipients in WOFL_TASKASSIGNEDTO
' through the Oracle connection of the shared DAL session, on top of the generic object row
' handled by the inherited SaveObjet, UpdateObjet, FetchObjet, DeleteObjet and RestoreObjet.
' Writes touch the base object first and the task row second, and they start a session transaction
' only when none is open, so they can also run inside a caller's transaction. Searches build one
' SQL text from the filter criteria and run it with a data reader. Each row becomes a Task through
' a row-to-object helper that reads columns by position and may call back into FetchTask for the
' group task. Failures are logged and rethrown as DALException carrying the ERRORMESSAGE text,
' except a missing row in the single-task fetches, which surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Imports Oracle.DataAccess.Client

''' <summary>
''' Classe permettant de manipuler les objets Task au niveau de la base de données
''' </summary>
Public Class OracleTaskDAL
    Inherits OracleObjetDAL
    Implements ITaskDAL

    ''' <summary>
    ''' Formatted with the failing method name in {0}. Each catch block appends the inner exception
    ''' message after it, so the DALException text reads this sentence, then the colon, then the
    ''' original message.
    ''' </summary>
    Private Const ERRORMESSAGE = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Column order here is a contract with the row helpers, which read by position: 0 IDTASK, 1
    ''' RANK, 2 IDTASKTYPE, 3 AUTHORID, 4 STATUS, 5 PRORITY, 6 to 10 the dates and the postponement
    ''' reason, 11 REMARK, 12 AUTHORUSERFCTID, 13 IDTASKMODEL, 14 GROUPTASK, 15 IDREFPRINCIPAL, 16
    ''' TASK_NUMBER, 17 POSTPONEMENTASKED, 18 POSTPONEMENTASKEDBY. Inserting or moving a column
    ''' shifts every positional read below. IDTASK and GROUPTASK are table-qualified because joined
    ''' tables also carry these names.
    ''' </summary>
    Private Const SQLFETCHTASK As String = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK"
    ''' <summary>
    ''' Same nineteen columns as SQLFETCHTASK, with OBJET.IDPARENT added at position 19. A query
    ''' using it has to join OBJET itself, because the FROM clause names only WOFL_TASK.
    ''' </summary>
    Private Const SQLFETCHTASKMEES As String = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY,OBJET.IDPARENT FROM WOFL_TASK"

    ''' <summary>
    ''' Differs from SQLFETCHTASK from position 17 on: the two postponement columns are replaced by
    ''' OBJET.IDPARENT. CreateTaskObjectFromDataReader expects this layout when its loadAllInfosUser
    ''' argument is False. DISTINCT is needed because a join with the recipient table can return one
    ''' row per recipient for the same task.
    ''' </summary>
    Private Const SQLFETCHTASKOFUSER As String = "SELECT DISTINCT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, OBJET.IDPARENT FROM WOFL_TASK"
    ''' <summary>
    ''' Read by position in CreateTaskAssignedToObjectFromDataReader: 0 assignment id, 1 task id, 2
    ''' user id, 3 user function, 4 group task, 5 CC, 6 CCC. The WHERE and ORDER BY parts are
    ''' appended by each caller.
    ''' </summary>
    Private Const SQLFETCHTASKASSIGNEDTO As String = "SELECT IDTASKASSIGNEDTO, IDTASK, IDUSER, IDUSERFUNCTION, GROUPTASK, CC, CCC FROM WOFL_TASKASSIGNEDTO"
    ''' <summary>
    ''' One logger shared by all instances of the class. Every catch block below logs the exception
    ''' here before it wraps and rethrows it.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' The session owns the connection. This cast throws an invalid cast exception when the
            ' session was opened on another provider, so every command built in this class assumes
            ' an Oracle session.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Supprime un objet Task de la base de données
    ''' </summary>
    ''' <param name="obj">tâche à supprimer</param>
    ''' <remarks></remarks>
    Private Sub DeleteTask(ByVal obj As GED.GEDObjet) Implements ITaskDAL.DeleteTask

        ' Deletion goes entirely through the inherited DeleteObjet. This method runs no
        ' task-specific SQL and opens no transaction of its own.
        Try
            ' Effacer l'objet
            Me.DeleteObjet(obj)

        Catch ex As DALException

            ' A DALException raised inside DeleteObjet is rethrown as it is. It is therefore not
            ' logged a second time or wrapped in a second DALException; only other exception types
            ' reach the handler below.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTask'", ex)
            ' The original exception is kept as the inner exception, so callers that unwrap it
            ' still see the provider's error and stack trace.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTask") & ex.Message, ex)

        End Try

    End Sub


    ''' <summary>
    ''' Removes the task for good in two steps: the first object-reference row found for the task is
    ''' deleted, then the inherited DeleteObjetPermanently removes the object itself. Both steps
    ''' share one transaction, so when this method opened it, a failure in the second step also
    ''' undoes the first.
    ''' </summary>
    Private Sub DeleteTaskPermanently(ByVal obj As GED.GEDObjet) Implements ITaskDAL.DeleteTaskPermanently

        ' True only when this call started the transaction, and it decides who commits or rolls
        ' back. When the method runs inside a caller's transaction the flag stays False, and the
        ' caller keeps control of commit and rollback.
        Dim TransactionOnObject = False


        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionOnObject = True
            ' After BeginTransaction, each command passed to BindToTransaction joins this
            ' transaction until it is committed or rolled back.
            Me.Session.BeginTransaction()
        End If

        Try
            'delete the link objet.idTask
            Dim objetrefs = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)
            If objetrefs IsNot Nothing And objetrefs.Count > 0 Then

                Dim objref As ObjetRef = objetrefs(0)

                If objref IsNot Nothing Then
                    objref.Delete(Me.Session)
                End If
            End If

            Me.DeleteObjetPermanently(obj)

            If TransactionOnObject Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The rollback runs only when this call opened the transaction, which leaves a
            ' caller's transaction untouched. The caller receives the DALException and decides
            ' whether to roll back its own work.
            If TransactionOnObject Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskPermanently") & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Restores the task through the inherited RestoreObjet. For a top-level task, one whose
    ''' IDParent is 0, the other members of its group are then restored one by one, and the main
    ''' document is restored too when the convention parameters allow it. No transaction is opened
    ''' here, so a failure part way leaves the earlier restores in effect unless the caller wraps
    ''' the call in a transaction.
    ''' </summary>
    Private Sub RestoreTask(ByVal obj As GED.GEDObjet) Implements ITaskDAL.RestoreTask
        Try
            Me.RestoreObjet(obj)

            'si c'est une tache principal restore aussi les sous taches
            If obj.IDParent = 0 Then
                Dim IdMainDoc As Long

                ' When the group list contains the task itself, that entry is not restored again.
                ' It supplies IdRefPrincipal, the id of the main document restored below. Every
                ' other entry is loaded as a bare system object and restored through that object's
                ' own Restore.
                Dim tasksChild As SortableBindingList(Of Task) = Task.GetTaskListByGroup(Me.Session, obj.ID, False, True, String.Empty)

                For Each childTask As Task In tasksChild
                    If childTask.ID = obj.ID Then
                        IdMainDoc = childTask.IdRefPrincipal
                    Else
                        Dim tskchild = GED.ObjetSysteme.GetObjetSimple(childTask.ID, Me.Session)
                        tskchild.Restore(Me.Session)
                    End If
                Next

                'restore mainDoc
                If Parametres.GetParameters(Me.Session, obj.IdConvention).IsValidMainDocTask Then
                    ' IdMainDoc stays 0 when the task was not in the group list or has no
                    ' principal reference, and then no document is restored.
                    If IdMainDoc > 0 Then
                        Dim doc = GED.ObjetSysteme.GetObjetSimple(IdMainDoc, Me.Session)
                        doc.Restore(Me.Session)
                    End If
                End If

            End If


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreTask") & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Charge un objet Task à partir de la base de données
    ''' </summary>
    ''' <param name="taskID">ID de la tâche à charger</param>
    ''' <param name="loadAllInfos">True : charger toutes les infos afférentes à cette tâche, 
    ''' False : ne pas charger tout (par défaut)</param>
    ''' <param name="currentUser">l'utilisateur connecté</param>
    ''' <param name="isAdmin">l'utilisateur connecté et admin.</param>
    ''' <param name="taskNumberActivate">parmétre N° de tâche</param>
    ''' <returns>tâche chargée</returns>
    ''' <remarks></remarks>
    Private Function FetchTask(ByVal taskID As Long, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal taskNumberActivate As Boolean, ByVal LoadCCCuser As Boolean) As Task Implements ITaskDAL.FetchTask

        Dim objTask As Task = Nothing
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        ' BindToTransaction attaches the command to the session's open transaction, if there is
        ' one, so the read also sees rows written earlier in that transaction.
        Me.Session.BindToTransaction(command)

        ' Only WOFL_TASK is queried, with no condition on the object's deletion flag or on status.
        ' The row follows SQLFETCHTASK, so position 17 holds POSTPONEMENTASKED.
        command.CommandText = SQLFETCHTASK + " WHERE idtask = :idtask"

        OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, taskID)

        Try
            ' SingleRow lets the provider stop after the first row. Since the query selects by
            ' idtask, at most one row is read.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                ' loadAllInfosUser is passed as True because position 17 of SQLFETCHTASK is
                ' POSTPONEMENTASKED and not IDPARENT. LoadCCCuser decides whether recipients
                ' marked CCC appear in the task's AssignedToList.
                objTask = CreateTaskObjectFromDataReader(reader, loadAllInfos, currentUser, isAdmin, True, taskNumberActivate, LoadCCCuser)
            Else
                ' A missing row is reported through its own exception type rather than by
                ' returning Nothing, so callers never receive an empty result from this method.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la tache ID #" & taskID)
            End If
        Catch ex As RecordInexistantException

            ' Rethrown without logging or wrapping, so callers can tell a task that does not exist
            ' from a database failure, which arrives as DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTask") & ex.Message, ex)

        Finally
            ' Runs on success and on failure alike. The reader is closed before its command is
            ' disposed.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try


        Return objTask


    End Function

    ''' <summary>
    ''' Insère un objet Task dans la base de données
    ''' </summary>
    ''' <param name="newTask">nouvelle tâche à insérer</param>
    ''' <returns>tâche insérée</returns>
    ''' <remarks></remarks>
    Private Function InsertTask(ByVal newTask As Task) As Task Implements ITaskDAL.InsertTask
        ' Same ownership rule as in DeleteTaskPermanently: the transaction is started, committed
        ' or rolled back here only when the session had none. Either way, the base object save and
        ' the WOFL_TASK insert run in the same transaction.
        Dim TransactionOnObject = False

        Dim command As OracleCommand = Nothing

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionOnObject = True
            Me.Session.BeginTransaction()
        End If

        Try
            ' The base object is saved first. The task row below is written with newTask.ID as it
            ' reads after SaveObjet returns.
            Me.SaveObjet(newTask)

            command = New OracleCommand
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)

            ' TASK_NUMBER is not in the column list, so the new row gets whatever the table
            ' supplies for that column. All other columns of SQLFETCHTASK are written from the
            ' object.
            command.CommandText = "INSERT INTO WOFL_TASK (idtask, rank, idtasktype, authorid, status, prority, transmitteddate, duedate, postponementdate, postponementreason, completeddate, remark, authoruserfctid, idtaskmodel, grouptask, idrefprincipal, postponementasked, postponementaskedby) VALUES (:idtask, :rank, :idtasktype, :authorid, :status, :prority, :transmitteddate, :duedate, :postponementdate, :postponementreason, :completeddate, :remark, :authoruserfctid, :idtaskmodel, :grouptask, :idrefprincipal, :postponementasked, :postponementaskedby)"

            With newTask
                OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, .ID)
                ' Throughout this block, zero, an empty string and an unset Date mean "no value"
                ' and are written as NULL. For example, Rank 0 is stored as NULL and read back as
                ' 0 by CreateTaskObjectFromDataReader, because a NULL column leaves the property
                ' at its default.
                If .Rank = 0 Then
                    OracleCommon.AddParamToCommand(command, "rank", OracleDbType.Int16, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "rank", OracleDbType.Int16, .Rank)
                End If

                ' Task type, status and priority are always written as they are, with no NULL
                ' mapping, so 0 is stored as 0.
                OracleCommon.AddParamToCommand(command, "idtasktype", OracleDbType.Int64, .IdTaskType)
                If .AuthorId = 0 Then
                    OracleCommon.AddParamToCommand(command, "authorid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "authorid", OracleDbType.Int64, .AuthorId)
                End If

                OracleCommon.AddParamToCommand(command, "status", OracleDbType.Int16, .Status)
                OracleCommon.AddParamToCommand(command, "prority", OracleDbType.Int16, .Priority)
                ' Comparing a Date with Nothing compares it with the default Date value. Only a
                ' date that was never set is therefore written as NULL.
                If .TransmittedDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "transmitteddate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "transmitteddate", OracleDbType.Date, .TransmittedDate)
                End If

                If .DueDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "duedate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "duedate", OracleDbType.Date, .DueDate)
                End If

                If .PostPonementDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "postponementdate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementdate", OracleDbType.Date, .PostPonementDate)
                End If

                ' In Visual Basic a Nothing string compares equal to String.Empty, so both an
                ' empty reason and a missing one are written as NULL.
                If .PostPonementReason = String.Empty Then
                    OracleCommon.AddParamToCommand(command, "postponementreason", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementreason", OracleDbType.Varchar2, .PostPonementReason)
                End If

                If .CompletedDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "completeddate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "completeddate", OracleDbType.Date, .CompletedDate)
                End If

                If .Remark = String.Empty Then
                    OracleCommon.AddParamToCommand(command, "remark", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "remark", OracleDbType.Varchar2, .Remark)
                End If

                If .AuthorUserFctId = 0 Then
                    OracleCommon.AddParamToCommand(command, "authoruserfctid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "authoruserfctid", OracleDbType.Int64, .AuthorUserFctId)
                End If

                If .IdTaskModel = 0 Then
                    OracleCommon.AddParamToCommand(command, "idtaskmodel", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "idtaskmodel", OracleDbType.Int64, .IdTaskModel)
                End If

                ' A task with no group yet gets one from Task.GetGroupTask. The value is also
                ' stored on the object, so after the call the caller's Task carries the same group
                ' id that was written.
                If .GroupTask = 0 Then
                    .GroupTask = Task.GetGroupTask(Me.Session, newTask)
                End If
                OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, .GroupTask)

                If .IdRefPrincipal = 0 Then
                    OracleCommon.AddParamToCommand(command, "idrefprincipal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "idrefprincipal", OracleDbType.Int64, .IdRefPrincipal)
                End If
                ' The boolean is stored as a single character produced by
                ' OracleCommon.GetCharFromBoolean. CreateTaskObjectFromDataReader converts it back
                ' with SetBooleanFromChar.
                OracleCommon.AddParamToCommand(command, "postponementasked", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.PostponementAsked))
                If .PostponementAskedBy = 0 Then
                    OracleCommon.AddParamToCommand(command, "postponementaskedby", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementaskedby", OracleDbType.Int64, .PostponementAskedBy)
                End If

            End With

            ' Parameters were added in the same order as their placeholders appear in the SQL
            ' text. Binding therefore gives the same result whether the provider matches
            ' parameters by name or by position.
            command.ExecuteNonQuery()

            If TransactionOnObject Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If TransactionOnObject Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTask") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        ' The same instance is returned, now holding any GroupTask value assigned above.
        Return newTask

    End Function

    ''' <summary>
    ''' Mettre à jour un objet Task dans la base de données
    ''' </summary>
    ''' <param name="objTask">tâche à mettre à jour</param>
    ''' <remarks></remarks>
    Private Sub UpdateTask(ByVal objTask As Task) Implements ITaskDAL.UpdateTask

        Dim command As OracleCommand = Nothing
        Dim TransactionOnObject = False

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionOnObject = True
            Me.Session.BeginTransaction()
        End If

        Try
            ' UpdateObjet writes the base object first, with two True options that are handled by
            ' the inherited implementation. The WOFL_TASK update then runs in the same
            ' transaction.
            Me.UpdateObjet(objTask, True, True)

            command = New OracleCommand
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)

            ' Every column except TASK_NUMBER is overwritten from the object, so the Task passed
            ' in must be fully loaded. A property left at its default clears the stored value to
            ' NULL, or to 0 for type, status and priority.
            command.CommandText = "UPDATE WOFL_TASK SET rank=:rank, idtasktype=:idtasktype, authorid=:authorid, status=:status, prority=:prority, transmitteddate=:transmitteddate, duedate=:duedate, postponementdate=:postponementdate, postponementreason=:postponementreason, completeddate=:completeddate, remark=:remark, authoruserfctid=:authoruserfctid, idtaskmodel=:idtaskmodel, grouptask=:grouptask, idrefprincipal=:idrefprincipal, postponementasked=:postponementasked, postponementaskedby=:postponementaskedby WHERE idtask = :idtask"

            With objTask

                ' The NULL mapping is the same as in InsertTask, so a task saved by either method
                ' reads back the same way.
                If .Rank = 0 Then
                    OracleCommon.AddParamToCommand(command, "rank", OracleDbType.Int16, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "rank", OracleDbType.Int16, .Rank)
                End If

                OracleCommon.AddParamToCommand(command, "idtasktype", OracleDbType.Int64, .IdTaskType)

                If .AuthorId = 0 Then
                    OracleCommon.AddParamToCommand(command, "authorid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "authorid", OracleDbType.Int64, .AuthorId)
                End If

                OracleCommon.AddParamToCommand(command, "status", OracleDbType.Int16, .Status)
                OracleCommon.AddParamToCommand(command, "prority", OracleDbType.Int16, .Priority)
                If .TransmittedDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "transmitteddate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "transmitteddate", OracleDbType.Date, .TransmittedDate)
                End If

                If .DueDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "duedate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "duedate", OracleDbType.Date, .DueDate)
                End If

                If .PostPonementDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "postponementdate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementdate", OracleDbType.Date, .PostPonementDate)
                End If

                If .PostPonementReason = String.Empty Then
                    OracleCommon.AddParamToCommand(command, "postponementreason", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementreason", OracleDbType.Varchar2, .PostPonementReason)
                End If

                If .CompletedDate = Nothing Then
                    OracleCommon.AddParamToCommand(command, "completeddate", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "completeddate", OracleDbType.Date, .CompletedDate)
                End If

                If .Remark = String.Empty Then
                    OracleCommon.AddParamToCommand(command, "remark", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "remark", OracleDbType.Varchar2, .Remark)
                End If

                If .AuthorUserFctId = 0 Then
                    OracleCommon.AddParamToCommand(command, "authoruserfctid", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "authoruserfctid", OracleDbType.Int64, .AuthorUserFctId)
                End If

                If .IdTaskModel = 0 Then
                    OracleCommon.AddParamToCommand(command, "idtaskmodel", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "idtaskmodel", OracleDbType.Int64, .IdTaskModel)
                End If

                ' As on insert, a missing group is computed and written back to the object before
                ' being saved.
                If .GroupTask = 0 Then
                    .GroupTask = Task.GetGroupTask(Me.Session, objTask)
                End If
                OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, .GroupTask)

                If .IdRefPrincipal = 0 Then
                    OracleCommon.AddParamToCommand(command, "idrefprincipal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "idrefprincipal", OracleDbType.Int64, .IdRefPrincipal)
                End If

                OracleCommon.AddParamToCommand(command, "postponementasked", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.PostponementAsked))

                ' For a Long, comparing with Nothing is the same as comparing with 0, so this test
                ' behaves like the one in InsertTask.
                If .PostponementAskedBy = Nothing Then
                    OracleCommon.AddParamToCommand(command, "postponementaskedby", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(command, "postponementaskedby", OracleDbType.Int64, .PostponementAskedBy)
                End If

                ' idtask is added last because its placeholder comes last in the SQL text, so
                ' parameter order still matches placeholder order.
                OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, .ID)

            End With

            ' The number of affected rows is not checked. An id without a WOFL_TASK row therefore
            ' completes without error once the base object update has run.
            command.ExecuteNonQuery()

            If TransactionOnObject Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If TransactionOnObject Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTask") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Lists the direct children of a task, meaning the tasks whose object row has IDParent equal
    ''' to taskId, and skips deleted objects. Each child is fully loaded, with recipients but
    ''' without the CCC ones. Rows come back ordered by rank, then by id among equal ranks.
    ''' </summary>
    Private Function GetChildTaskList(ByVal taskId As Long, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetChildTaskList

        Dim taskList As New SortableBindingList(Of Task)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Admins also see children with status 4. For other users, the SQL leaves those rows out.
        If isAdmin Then
            command.CommandText = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID WHERE OBJET.SUPPRIME <> 'O' AND OBJET.idparent = :idparent ORDER BY WOFL_TASK.rank, WOFL_TASK.idtask"
        Else
            command.CommandText = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID WHERE OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4 AND OBJET.idparent = :idparent ORDER BY WOFL_TASK.rank, WOFL_TASK.idtask"
        End If

        OracleCommon.AddParamToCommand(command, "idparent", OracleDbType.Int64, taskId)

        Try
            reader = command.ExecuteReader
            Do While reader.Read
                ' The inline query has the SQLFETCHTASK column layout, which matches
                ' loadAllInfosUser True. The last argument, False, keeps CCC recipients out of
                ' each child's AssignedToList.
                taskList.Add(CreateTaskObjectFromDataReader(reader, True, currentUser, isAdmin, True, taskNumberActivate, False))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetChildTaskList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetChildTaskList") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return taskList

    End Function


    ''' <summary>
    ''' Efféctue un appel en BD afin de retourner le rang de la prochaine nouvelle tâche. Les tâches 
    ''' ayant le statut 'Terminée' ne seront pas considérer. La fonction retourne la valeur max(Rank)+1 
    ''' des tâches trouvées ou 1.
    ''' </summary>
    ''' <returns>le numéro de rang de la prochaine tâche</returns>
    ''' <remarks></remarks>
    Private Function GetNextRankTask(ByVal idParent As Long) As Integer Implements ITaskDAL.GetNextRankTask

        Dim result As Integer
        Dim command As OracleCommand = Nothing

        Try
            ' NVL turns the no-row case into 0, so the result is one more than the highest rank
            ' among the children of idParent whose status is not 4, whatever their deletion flag.
            ' Example: children ranked 1 and 3, plus one with status 4 and rank 5, give 3 + 1 = 4.
            ' A parent with no children gives 0 + 1 = 1.
            command = OracleCommon.CreateOracleTextCommand("select NVL(max(Rank), 0) from WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID WHERE WOFL_TASK.STATUS <> 4 AND OBJET.idparent = :idparent", Me.ConnexionOracle)
            Me.Session.BindToTransaction(command)

            OracleCommon.AddParamToCommand(command, "idparent", OracleDbType.Int64, idParent)

            ' ExecuteScalar returns the numeric maximum as an object, which is converted here to
            ' Integer. A value beyond the Integer range fails the conversion and surfaces as
            ' DALException.
            result = CType(command.ExecuteScalar, Integer)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNextRankTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNextRankTask") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return result + 1

    End Function

    ''' <summary>
    ''' Returns the latest due date among the members of a group. The group task row itself is
    ''' excluded by the IDTASK condition, so its own DUEDATE is not part of the maximum.
    ''' </summary>
    Private Function GetMaxDueDate(ByVal groupTask As Long) As Date Implements ITaskDAL.GetMaxDueDate

        Dim result As Date = Nothing
        Dim command As OracleCommand = Nothing

        Try
            command = OracleCommon.CreateOracleTextCommand("select max(DUEDATE) from WOFL_TASK where IDTASK <> :grouptask and GROUPTASK = :grouptask", Me.ConnexionOracle)
            Me.Session.BindToTransaction(command)

            OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, groupTask)

            Dim temp As Object = command.ExecuteScalar()
            ' max over no rows, or over only NULL due dates, yields NULL, which arrives as DBNull.
            ' result then keeps the default Date value, and that value is what is returned.
            If Not IsDBNull(temp) Then result = CType(temp, Date)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMaxDueDate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetMaxDueDate") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs a search built by GetCommandWithCriterias in one of two modes. Normally it fills
    ''' totalDB with the full match count, may cap the rows with rownum, and returns each matching
    ''' task once, fully loaded. With groupsTaskReturnOnly True, it returns an empty task list and
    ''' fills groupsTaskList with the distinct non-zero group ids found in the rows.
    ''' </summary>
    Private Function GetTaskListBy(ByVal idConvention As Long, ByVal idParent As Long,
        ByVal statusList As List(Of Integer),
        ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
        ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
        ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
        ByVal selectionList As List(Of Long), ByVal maxResults As Long,
        ByVal title As String, ByVal description As String, ByVal remark As String,
        ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean,
        ByVal currentUser As String, ByVal unitAdmList As String,
        ByVal groupsTaskReturnOnly As Boolean, ByRef groupsTaskList As List(Of Long), ByRef totalDB As Long, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTaskListBy

        Dim taskList As New SortableBindingList(Of Task)
        Dim reader As OracleDataReader = Nothing
        Dim lastObjID As Long
        Dim groupTaskID As Long
        Dim commandText As String
        Dim commandTypePosition As Integer

        ' groupsTaskList is ByRef and is replaced here, so the caller always gets a new list, and
        ' in normal mode that list stays empty.
        groupsTaskList = New List(Of Long)


        Dim command As OracleCommand = GetCommandWithCriterias(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, selectionList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, unitAdmList, taskNumberActivate)

        Try
            If Not groupsTaskReturnOnly Then
                commandText = command.CommandText

                ' The select list is swapped for COUNT(*) by cutting the text at its first "FROM".
                ' This works because no column name in SQLFETCHTASK contains that word in upper
                ' case. The count keeps every join and WHERE condition of the search.
                commandTypePosition = command.CommandText.IndexOf("FROM")

                command.CommandText = "SELECT COUNT(*) AS compte " & command.CommandText.Substring(commandTypePosition)

                ' The count is of joined rows. When a recipient filter has joined
                ' WOFL_TASKASSIGNEDTO, a task matched through two recipients counts twice, while
                ' the read loop below keeps it once.
                totalDB = CType(command.ExecuteScalar, Long)
                ' The original text has to be restored, because the same command object is then
                ' reused for the actual query.
                command.CommandText = commandText
            End If

            ' When groupsTaskReturnOnly is True the count is skipped, so totalDB keeps the value
            ' the caller passed in, and that value decides whether the cap applies. Example:
            ' maxResults 50 with 120 matches adds "AND rownum <= 50"; with 30 matches no cap is
            ' added. Oracle applies rownum before ORDER BY, so the capped rows are the first ones
            ' produced, not the 50 lowest ids.
            If maxResults > 0 AndAlso maxResults < totalDB Then
                ' Appending with AND works because GetCommandWithCriterias always ends the text
                ' with a WHERE clause, whose filter starts with the object type condition.
                command.CommandText &= " AND rownum <= " & maxResults.ToString
            End If

            command.CommandText &= " ORDER BY OBJET.ID"

            Dim listetaskidProcess = New List(Of Long)
            reader = command.ExecuteReader

            Do While reader.Read

                If groupsTaskReturnOnly Then
                    groupTaskID = 0
                    ' Position 14 is WOFL_TASK.GROUPTASK. A NULL group counts as 0 and is not
                    ' collected.
                    If Not reader.IsDBNull(14) Then
                        groupTaskID = reader.GetInt64(14)
                    End If

                    ' IndexOf on a List is a linear scan, so this check grows with the number of
                    ' groups already collected. Groups keep the order in which they first appear
                    ' in the rows.
                    If groupTaskID > 0 AndAlso groupsTaskList.IndexOf(groupTaskID) = -1 Then
                        groupsTaskList.Add(groupTaskID)
                    End If

                Else
                    lastObjID = reader.GetInt64(0)

                    ' A task can appear on several rows when the recipient join matches more than
                    ' one assignee. Only the first row for each IDTASK is turned into a Task,
                    ' which also avoids loading the same task twice.
                    If listetaskidProcess.IndexOf(lastObjID) = -1 Then
                        taskList.Add(CreateTaskObjectFromDataReader(reader, True, currentUser, isAdmin, True, taskNumberActivate, False))
                        listetaskidProcess.Add(lastObjID)
                    End If
                End If

            Loop


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListBy") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then command.Dispose()
        End Try

        Return taskList

    End Function


    ''' <summary>
    ''' Builds the late-task report: tasks matching the criteria whose first date, the completion
    ''' date or referenceDate, falls after their deadline as worked out by
    ''' CreateLateTaskObjectFromDataReader. The unit filter is not given to the SQL builder.
    ''' unitAdmList goes to the row helper instead, where it is checked against the recipients.
    ''' Tasks of level 1 are expanded into one report row per child.
    ''' </summary>
    Private Function GetLateTasksListBy(ByVal idConvention As Long, ByVal idParent As Long,
        ByVal statusList As List(Of Integer),
        ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
        ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
        ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
        ByVal selectionList As List(Of Long),
        ByVal title As String, ByVal description As String, ByVal remark As String,
        ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean,
        ByVal currentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As DateTime, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetLateTasksListBy

        Dim taskList As New SortableBindingList(Of Task)
        Dim reader As OracleDataReader = Nothing
        Dim lastObjID As Long
        Dim objTask As Task
        Dim listtaskid As List(Of Long)

        ' String.Empty for unitAdmList keeps the unit condition out of the SQL. In this report the
        ' unit is matched on the recipients, not on the principal reference object.
        Dim command As OracleCommand = GetCommandWithCriterias(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, selectionList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, String.Empty, taskNumberActivate)

        Try
            ' sort 1 gives ascending group order and any other value gives descending. Within a
            ' group, rows follow the parent id and then the rank.
            If sort = 1 Then
                command.CommandText &= " ORDER BY GROUPTASK ASC, OBJET.IDPARENT, RANK"
            Else
                command.CommandText &= " ORDER BY GROUPTASK DESC, OBJET.IDPARENT, RANK"
            End If

            Dim hasCompletedStatus = False
            ' An empty status list means no status filter, so completed tasks may be present and
            ' hasCompletedStatus is True. Otherwise it is True only when 2 is among the requested
            ' statuses. The row helper uses it to decide whether a task whose group has status
            ' Completed is kept.
            If statusList.Count = 0 Then
                hasCompletedStatus = True
            Else
                For Each status In statusList
                    If status = 2 Then
                        hasCompletedStatus = True
                        Exit For
                    End If
                Next
            End If

            listtaskid = New List(Of Long)
            objTask = Nothing

            reader = command.ExecuteReader
            Do While reader.Read
                lastObjID = reader.GetInt64(0)
                ' Rows can repeat once per matching recipient, so only the first row of each task
                ' id is processed.
                If listtaskid.IndexOf(lastObjID) = -1 Then
                    ' The helper returns Nothing for a task that is not late, fails the unit
                    ' check, or belongs to an excluded group. Such a row adds nothing to the
                    ' report and its id is not recorded, so a later row with the same id is
                    ' evaluated again.
                    objTask = CreateLateTaskObjectFromDataReader(reader, currentUser, isAdmin, idModelMetadata, unitAdmList, hasCompletedStatus, referenceDate, taskNumberActivate)
                    If objTask IsNot Nothing Then
                        If objTask.TaskLLevel = 1 Then
                            ' For a level-1 task the report shows its children instead of the task
                            ' itself. Task.GetChildTaskList loads them, each with its own title,
                            ' recipients and author.
                            Dim listTacheChilds As SortableBindingList(Of Task) = Task.GetChildTaskList(objTask.ID, Session, isAdmin, currentUser, taskNumberActivate)
                            ' A level-1 task without children is kept as a single row, with its
                            ' own title, description, recipients, author and type title blanked.
                            ' Its dates and group details still show.
                            If listTacheChilds.Count = 0 Then
                                objTask.Titre = String.Empty
                                objTask.description = String.Empty
                                objTask.AssignedToList = New SortableBindingList(Of TaskAssignedTo)
                                objTask.AuthorUser = Nothing
                                objTask.AuthorName = String.Empty
                                objTask.TitleTaskType = String.Empty
                                taskList.Add(objTask)
                                listtaskid.Add(lastObjID)
                            Else
                                ' One row per child: the new Task takes the level-1 task's id,
                                ' group details and dates, and the child's title, description,
                                ' recipients, author name, type title and numbering. Example: a
                                ' late level-1 task with three children gives three rows that all
                                ' carry that task's ID and due date. The id is recorded once per
                                ' child; repeated entries do not change the lookup above.
                                For Each tsk In listTacheChilds
                                    Dim tacheTemp As New Task
                                    tacheTemp.ID = objTask.ID

                                    tacheTemp.GroupTask = objTask.GroupTask
                                    tacheTemp.GroupTaskTitleType = objTask.GroupTaskTitleType
                                    tacheTemp.GroupTaskTitre = objTask.GroupTaskTitre
                                    tacheTemp.GroupTaskDescription = objTask.GroupTaskDescription
                                    tacheTemp.GroupTaskAssignedToList = objTask.GroupTaskAssignedToList
                                    tacheTemp.GroupTaskAuthorName = objTask.GroupTaskAuthorName
                                    tacheTemp.GroupTaskCreatedDate = objTask.GroupTaskCreatedDate

                                    tacheTemp.TransmittedDate = objTask.TransmittedDate
                                    tacheTemp.DueDate = objTask.DueDate
                                    tacheTemp.PostPonementReason = objTask.PostPonementReason
                                    tacheTemp.ReceptionDate = objTask.ReceptionDate
                                    tacheTemp.CompletedDate = objTask.CompletedDate

                                    tacheTemp.Titre = tsk.Titre
                                    tacheTemp.description = tsk.description
                                    tacheTemp.AssignedToList = tsk.AssignedToList

                                    tacheTemp.AuthorName = tsk.AuthorName
                                    tacheTemp.TitleTaskType = tsk.TitleTaskType
                                    tacheTemp.TaskNumberActivate = tsk.TaskNumberActivate
                                    tacheTemp.GroupTaskNumber = tsk.GroupTaskNumber
                                    taskList.Add(tacheTemp)
                                    listtaskid.Add(lastObjID)
                                Next
                            End If
                        Else
                            ' Tasks of any other level are added exactly as the helper returned
                            ' them.
                            taskList.Add(objTask)
                            listtaskid.Add(lastObjID)
                        End If
                    End If
                End If
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetLateTasksListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetLateTasksListBy") & ex.Message, ex)
        Finally

            If command IsNot Nothing Then command.Dispose()
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return taskList

    End Function


    ''' <summary>
    ''' Variant of GetLateTasksListBy with the same filters and lateness rules, built on
    ''' GetCommandWithCriteriasEVDAVEL and CreateLateTaskObjectFromDataReaderEVDAVEL. It also sets
    ''' each task's TitleRefPrincipal from its group's principal reference object. It numbers rows
    ''' through NoCommande and NoAction, taken from ranks, so expanded children, direct group
    ''' members and deeper tasks each carry their position.
    ''' </summary>
    Private Function GetLateTasksListByEVDAVEL(ByVal idConvention As Long, ByVal idParent As Long,
        ByVal statusList As List(Of Integer),
        ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
        ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
        ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
        ByVal selectionList As List(Of Long),
        ByVal title As String, ByVal description As String, ByVal remark As String,
        ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean,
        ByVal currentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As DateTime, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetLateTasksListByEVDAVEL

        Dim taskList As New SortableBindingList(Of Task)
        Dim reader As OracleDataReader = Nothing
        Dim lastObjID As Long
        Dim objTask As Task
        Dim listtaskid As List(Of Long)

        Dim command As OracleCommand = GetCommandWithCriteriasEVDAVEL(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, selectionList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, String.Empty, taskNumberActivate)


        Try
            If sort = 1 Then
                command.CommandText &= " ORDER BY GROUPTASK ASC, OBJET.IDPARENT, RANK"
            Else
                command.CommandText &= " ORDER BY GROUPTASK DESC, OBJET.IDPARENT, RANK"
            End If

            Dim hasCompletedStatus = False
            If statusList.Count = 0 Then
                hasCompletedStatus = True
            Else
                For Each status In statusList
                    If status = 2 Then
                        hasCompletedStatus = True
                        Exit For
                    End If
                Next
            End If

            listtaskid = New List(Of Long)
            objTask = Nothing

            reader = command.ExecuteReader
            Do While reader.Read
                lastObjID = reader.GetInt64(0)

                If listtaskid.IndexOf(lastObjID) = -1 Then
                    objTask = CreateLateTaskObjectFromDataReaderEVDAVEL(reader, currentUser, isAdmin, idModelMetadata, unitAdmList, hasCompletedStatus, referenceDate, taskNumberActivate)

                    If objTask IsNot Nothing Then
                        ' The principal reference is taken from the group task, not from the row's
                        ' own task: Task.GetTask loads the group, and its IdRefPrincipal selects
                        ' the object whose title is shown. When that object is not found,
                        ' TitleRefPrincipal stays unchanged.
                        Dim oObjetPrinc = GED.ObjetSysteme.GetObjetSimple(Task.GetTask(objTask.GroupTask, Session).IdRefPrincipal, Session)
                        If oObjetPrinc IsNot Nothing Then
                            objTask.TitleRefPrincipal = oObjetPrinc.Titre
                        End If

                        If objTask.TaskLLevel = 1 Then
                            Dim listTacheChilds As SortableBindingList(Of Task) = Task.GetChildTaskList(objTask.ID, Session, isAdmin, currentUser, taskNumberActivate)
                            If listTacheChilds.Count = 0 Then
                                objTask.Titre = String.Empty
                                objTask.description = String.Empty
                                objTask.AssignedToList = New SortableBindingList(Of TaskAssignedTo)
                                objTask.AuthorUser = Nothing
                                objTask.AuthorName = String.Empty
                                objTask.TitleTaskType = String.Empty
                                taskList.Add(objTask)
                                listtaskid.Add(lastObjID)
                            Else
                                For Each tsk In listTacheChilds
                                    Dim tacheTemp As New Task
                                    tacheTemp.ID = objTask.ID
                                    tacheTemp.GroupTask = objTask.GroupTask
                                    tacheTemp.GroupTaskTitleType = objTask.GroupTaskTitleType
                                    tacheTemp.GroupTaskTitre = objTask.GroupTaskTitre
                                    tacheTemp.GroupTaskDescription = objTask.GroupTaskDescription
                                    tacheTemp.GroupTaskAssignedToList = objTask.GroupTaskAssignedToList
                                    tacheTemp.GroupTaskAuthorName = objTask.GroupTaskAuthorName
                                    tacheTemp.GroupTaskCreatedDate = objTask.GroupTaskCreatedDate

                                    tacheTemp.TransmittedDate = objTask.TransmittedDate
                                    tacheTemp.DueDate = objTask.DueDate
                                    tacheTemp.PostPonementReason = objTask.PostPonementReason
                                    tacheTemp.ReceptionDate = objTask.ReceptionDate
                                    tacheTemp.CompletedDate = objTask.CompletedDate


                                    tacheTemp.Titre = tsk.Titre
                                    tacheTemp.description = tsk.description
                                    tacheTemp.AssignedToList = tsk.AssignedToList

                                    tacheTemp.AuthorName = tsk.AuthorName
                                    tacheTemp.TitleTaskType = tsk.TitleTaskType
                                    tacheTemp.TaskNumberActivate = tsk.TaskNumberActivate
                                    tacheTemp.GroupTaskNumber = tsk.GroupTaskNumber
                                    ' On an expanded child row, NoCommande is the child's own
                                    ' rank, which gives each child its position within the level-1
                                    ' task.
                                    tacheTemp.NoCommande = tsk.Rank
                                    taskList.Add(tacheTemp)
                                    listtaskid.Add(lastObjID)
                                Next
                            End If

                        ElseIf objTask.IDParent = objTask.GroupTask Then

                            objTask.NoCommande = objTask.Rank
                            taskList.Add(objTask)
                            listtaskid.Add(lastObjID)

                        Else
                            ' level =3; no action
                            objTask.NoAction = objTask.Rank
                            Dim TaskParent As Task
                            ' The parent's rank becomes NoCommande, so a deeper task is numbered
                            ' by its parent's position, with its own rank in NoAction. A task with
                            ' IDParent 0 reaches no branch here and is left out of the report.
                            If objTask.IDParent > 0 Then
                                TaskParent = Task.GetTask(objTask.IDParent, Session)
                                objTask.NoCommande = TaskParent.Rank
                                ' The task is kept when its parent is not deleted, or when the
                                ' task itself is deleted or has a completion date. Only a task
                                ' that is neither deleted nor completed under a deleted parent is
                                ' dropped, and its id stays unrecorded.
                                If (TaskParent.IsDeleted = False OrElse objTask.IsDeleted OrElse objTask.CompletedDate <> Nothing) Then
                                    taskList.Add(objTask)
                                    listtaskid.Add(lastObjID)
                                End If
                            End If

                        End If


                    End If
                End If
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetLateTasksListByEVDAVEL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetLateTasksListByEVDAVEL") & ex.Message, ex)
        Finally

            If command IsNot Nothing Then command.Dispose()
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return taskList

    End Function

    ''' <summary>
    ''' Builds, without running it, the search command: a fixed SELECT with outer joins and a WHERE
    ''' clause assembled from whichever criteria are set. Numeric criteria and name lists are
    ''' inlined as text, while dates go through bind parameters that the returned command already
    ''' carries. The caller runs and disposes the command, and may append AND conditions and ORDER
    ''' BY, because the text always ends with the WHERE clause.
    ''' </summary>
    Private Function GetCommandWithCriterias(ByVal idConvention As Long, ByVal idParent As Long,
        ByVal statusList As List(Of Integer),
        ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
        ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
        ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
        ByVal selectionList As List(Of Long), ByVal title As String, ByVal description As String,
        ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal unitAdmList As String, ByVal taskNumberActivate As Boolean) As OracleCommand

        Dim command As New OracleCommand
        Dim filterFlex As String = String.Empty
        Dim authorUserList As UserDataList = Nothing
        Dim formatCondition As String = String.Empty

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)
        ' OBJ2 is the task's principal reference object, joined only when it is not deleted, and
        ' UA1 is its administrative unit. OBJ3 is OBJ2's parent, joined only when OBJ2 has type 7,
        ' and UA2 is that parent's unit. All four joins are outer joins, so tasks without a
        ' principal reference still match unless the unit filter is used.
        command.CommandText = SQLFETCHTASK & " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID LEFT OUTER JOIN OBJET OBJ2 ON WOFL_TASK.IDREFPRINCIPAL = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA1 ON OBJ2.IDUNITEADMINISTRATIVE = UA1.IDUNITEADMINISTRATIVE LEFT OUTER JOIN OBJET OBJ3 ON OBJ2.IDPARENT = OBJ3.ID AND OBJ2.TYPE = 7" &
            " LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA2 ON OBJ3.IDUNITEADMINISTRATIVE = UA2.IDUNITEADMINISTRATIVE "

        ' The filter starts non-empty, so every later " AND " test succeeds and the final WHERE
        ' clause is always added. The criteria below can only narrow the result.
        filterFlex = "OBJET.TYPE = 12 AND OBJET.SUPPRIME <> 'O'"

        'filter criterias
        '-----------------
        ' convention
        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' An idConvention of 0 means any convention. Other values are inlined as text.
            filterFlex &= "objet.idConvention = " & idConvention.ToString
        End If

        ' nomcompletdossier
        If idParent <> -1 Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' -1 means any parent. 0 is a real value here and restricts the search to tasks whose
            ' IDParent is 0.
            filterFlex &= "objet.idParent = " & idParent.ToString
        End If

        'statut
        '---------------------------------
        If statusList.Count > 0 Then
            Dim builder As New System.Text.StringBuilder
            For Each status In statusList
                builder.Append("," & status.ToString)
            Next

            ' Each value is written with a leading comma, and the first character is then removed.
            ' Statuses 1 and 3 therefore give "in (1,3)". An empty list skips the condition
            ' entirely.
            builder.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.status in (" & builder.ToString & ")"
        End If

        ' Filtrer sur dates
        '-----------------
        ' date de transmission
        Dim tempToDate As Date = Nothing
        ' A range is applied as soon as either bound is set. The unset side falls back to a fixed
        ' far-past or far-future date, so in effect only the given side limits the search.
        If transmittedDateFrom <> Nothing OrElse transmittedDateTo <> Nothing Then
            If transmittedDateFrom = Nothing Then
                transmittedDateFrom = (New Date(1753, 1, 1))
            End If
            If transmittedDateTo = Nothing Then
                transmittedDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.TRANSMITTEDDATE between :transmittedDateFrom and :transmittedDateTo"

            OracleCommon.AddParamToCommand(command, "transmittedDateFrom", OracleDbType.Date, transmittedDateFrom)
            ' The To bound covers its whole day: one day is added, then one second is removed. A
            ' To of day D at midnight becomes D at 23:59:59, so BETWEEN includes tasks transmitted
            ' at any time during D.
            tempToDate = transmittedDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "transmittedDateTo", OracleDbType.Date, tempToDate)
        End If

        ' echeance 
        If dueDateFrom <> Nothing OrElse dueDateTo <> Nothing Then
            If dueDateFrom = Nothing Then
                dueDateFrom = (New Date(1753, 1, 1))
            End If
            If dueDateTo = Nothing Then
                dueDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' Gestion des reports d'échéance
            filterFlex &= "((WOFL_TASK.DUEDATE between :dueDateFrom and :dueDateTo AND WOFL_TASK.POSTPONEMENTDATE IS NULL) OR (WOFL_TASK.POSTPONEMENTDATE between :postponementdateFrom and :postponementdateTo))"


            ' A task with no postponement matches on its due date, and a postponed task matches
            ' only on its postponement date. Example: a task due on day D and postponed to D+10
            ' does not match a range covering only D, but it does match a range covering D+10.
            OracleCommon.AddParamToCommand(command, "dueDateFrom", OracleDbType.Date, dueDateFrom)
            tempToDate = dueDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "dueDateTo", OracleDbType.Date, tempToDate)

            ' The postponement parameters get the same values as the due-date ones, including the
            ' end-of-day To bound. They have separate names because each placeholder in the text
            ' gets its own parameter.
            OracleCommon.AddParamToCommand(command, "postponementdateFrom", OracleDbType.Date, dueDateFrom)
            OracleCommon.AddParamToCommand(command, "postponementdateTo", OracleDbType.Date, tempToDate)

        End If

        ' date finalisée
        If completedDateFrom <> Nothing OrElse completedDateTo <> Nothing Then
            If completedDateFrom = Nothing Then
                completedDateFrom = (New Date(1753, 1, 1))
            End If
            If completedDateTo = Nothing Then
                completedDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.COMPLETEDDATE between :completedDateFrom and :completedDateTo"

            ' Same bound handling as for the transmission range. A NULL COMPLETEDDATE never falls
            ' inside BETWEEN, so any completed-date bound also leaves out tasks that are not
            ' completed.
            OracleCommon.AddParamToCommand(command, "completedDateFrom", OracleDbType.Date, completedDateFrom)
            tempToDate = completedDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "completedDateTo", OracleDbType.Date, tempToDate)
        End If

        '-- Sélection rapide out Filter tasknumber or objectid
        If selectionList.Count > 0 Then
            Dim builder As New System.Text.StringBuilder
            For Each objetID In selectionList
                builder.Append("," & objetID.ToString)
            Next

            builder.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' The same quick-selection list means task numbers when task numbering is on, and
            ' object ids otherwise, so its meaning follows taskNumberActivate.
            If taskNumberActivate Then
                filterFlex &= "WOFL_TASK.TASK_NUMBER in (" & builder.ToString & ")"
            Else
                filterFlex &= "OBJET.ID in (" & builder.ToString & ")"
            End If
        End If

        '-- Filtrer sur titre
        If title.Trim.Length > 0 Then
            ' FormatStringWithLikeCondition turns the text into an OR of AND groups of LIKE tests,
            ' wrapped in parentheses so that its ORs stay inside this one condition of the AND
            ' chain.
            formatCondition = FormatStringWithLikeCondition("OBJET.titre", title)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- Filtrer sur description
        If description.Trim.Length > 0 Then
            formatCondition = FormatStringWithLikeCondition("OBJET.description", description)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- Filtrer sur remarque
        If remark.Trim.Length > 0 Then
            formatCondition = FormatStringWithLikeCondition("WOFL_TASK.remark", remark)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- envoye par
        If Not String.IsNullOrEmpty(fromUsers.Trim) Then
            Dim listNomTAB As New List(Of String)
            ' Names are split on commas, trimmed and lower-cased. Blank entries, such as the
            ' middle one in "a,,b", are dropped.
            Dim Words() As String = fromUsers.Split(CChar(","))
            For Each fromuser As String In Words
                If Not String.IsNullOrEmpty(fromuser.Trim) Then
                    listNomTAB.Add(fromuser.Trim.ToLower)
                End If
            Next

            If listNomTAB.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listFunctionTAB As New List(Of Long)
                ' The convention's list of users and functions is loaded at most once per call and
                ' is shared with the recipient filter below.
                If authorUserList Is Nothing Then authorUserList = Task.GetUsersAndFunctionsList(Me.Session, idConvention)

                For Each nom As String In listNomTAB
                    For Each user As UserData In authorUserList
                        ' Matching is a lower-case substring test on the user's name, so one entry
                        ' can match several users and each match adds an id and function pair. The
                        ' same user is added twice when two entries both match.
                        If user.Nom.ToLower.Contains(nom) Then
                            listIdTAB.Add(user.IdUser)
                            listFunctionTAB.Add(user.FunctionId)
                        End If
                    Next
                Next

                ' When no user name matches, no condition is added at all, and the author filter
                ' then does not restrict the result.
                If listIdTAB.Count > 0 Then
                    Dim conditionuser As String = String.Empty
                    Dim compt As Integer = 0
                    For Each user As Long In listIdTAB
                        If Not String.IsNullOrEmpty(conditionuser) Then
                            conditionuser &= " OR "
                        End If
                        ' listIdTAB and listFunctionTAB are parallel lists filled together, so
                        ' compt points to the function of the same match. Example: matches (user
                        ' 7, function 0) and (user 9, function 4) give "(WOFL_TASK.AUTHORID =7) OR
                        ' (WOFL_TASK.AUTHORID =9 AND WOFL_TASK.AUTHORUSERFCTID=4)".
                        conditionuser &= "(WOFL_TASK.AUTHORID =" & user.ToString
                        If listFunctionTAB(compt) > 0 Then conditionuser &= " AND WOFL_TASK.AUTHORUSERFCTID=" & listFunctionTAB(compt).ToString
                        conditionuser &= ")"
                        compt = compt + 1
                    Next

                    If Not String.IsNullOrEmpty(filterFlex) Then filterFlex &= " AND "
                    filterFlex &= " (" & conditionuser & ") "
                End If

            End If

        End If

        '-- destinataires
        If Not String.IsNullOrEmpty(toUsers.Trim) Then
            Dim listNomTAB As New List(Of String)
            Dim Words() As String = toUsers.Split(CChar(","))
            For Each toUser As String In Words
                If Not String.IsNullOrEmpty(toUser.Trim) Then
                    listNomTAB.Add(toUser.Trim.ToLower)
                End If
            Next

            If listNomTAB.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listFunctionTAB As New List(Of Long)
                If authorUserList Is Nothing Then authorUserList = Task.GetUsersAndFunctionsList(Me.Session, idConvention)

                For Each nom As String In listNomTAB
                    For Each user As UserData In authorUserList
                        If user.Nom.ToLower.Contains(nom) Then
                            listIdTAB.Add(user.IdUser)
                            listFunctionTAB.Add(user.FunctionId)
                        End If
                    Next
                Next

                If listIdTAB.Count > 0 Then
                    Dim conditionuser As String = String.Empty
                    Dim compt As Integer = 0
                    For Each user As Long In listIdTAB
                        If Not String.IsNullOrEmpty(conditionuser) Then
                            conditionuser &= " OR "
                        End If
                        ' Same matching as the author filter, but applied to recipient rows: the
                        ' user and, when it is non-zero, the user function in WOFL_TASKASSIGNEDTO.
                        conditionuser &= "(WOFL_TASKASSIGNEDTO.IDUSER =" & user.ToString
                        If listFunctionTAB(compt) > 0 Then conditionuser &= " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION=" & listFunctionTAB(compt).ToString
                        conditionuser &= ")"
                        compt = compt + 1
                    Next
                    ' The join goes into the FROM part now, ahead of the WHERE clause, which is
                    ' attached only at the end of this method; appending it after the WHERE clause
                    ' would break the text. The join also repeats a task once per matching
                    ' recipient, which is why GetTaskListBy and the late-task loops skip ids
                    ' already seen.
                    command.CommandText &= " INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK"
                    If Not String.IsNullOrEmpty(filterFlex) Then filterFlex &= " AND "
                    filterFlex &= " (" & conditionuser & ") "
                End If
            End If
        End If

        ' type de tache
        If Not String.IsNullOrEmpty(typeTask.Trim) Then
            Dim listKeyword As New List(Of String)
            Dim Words() As String = typeTask.Split(CChar(","))
            For Each kword As String In Words
                If Not String.IsNullOrEmpty(kword.Trim) Then
                    listKeyword.Add(kword.Trim.ToLower)
                End If
            Next

            If listKeyword.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listTaskType As SortableBindingList(Of TaskType) = TaskType.GetTaskTypeList(Me.Session)

                For Each kword As String In listKeyword
                    For Each taskTypeItem As TaskType In listTaskType
                        ' Task type titles are matched by lower-case substring, and each type id
                        ' is added only once. Two keywords that match the same type therefore
                        ' yield a single id.
                        If taskTypeItem.Titre.ToLower.Contains(kword) AndAlso listIdTAB.IndexOf(taskTypeItem.Id) = -1 Then listIdTAB.Add(taskTypeItem.Id)
                    Next
                Next

                ' If no type title matches, no condition is added, and the type filter leaves the
                ' result unrestricted.
                If listIdTAB.Count > 0 Then
                    Dim findTaskTypeID As New System.Text.StringBuilder
                    For Each taskTypeID As Long In listIdTAB
                        findTaskTypeID.Append("," & taskTypeID.ToString)
                    Next

                    findTaskTypeID.Remove(0, 1)

                    If Not String.IsNullOrEmpty(filterFlex) Then
                        filterFlex &= " AND "
                    End If

                    filterFlex &= "WOFL_TASK.IDTASKTYPE in (" & findTaskTypeID.ToString & ")"

                End If

            End If
        End If

        If Not isAdmin Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' For non-admins, status 4 is excluded here. The deleted-object test repeats the one
            ' already in the starting filter.
            filterFlex &= "OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4"

        End If


        'filtre sur l'unité administrative
        If Not String.IsNullOrEmpty(unitAdmList.Trim) Then
            Dim Words() As String = unitAdmList.Split(CChar(","))
            Dim sb As New System.Text.StringBuilder
            For Each ua As String In Words
                ' Unit codes are lower-cased, quoted and have single quotes doubled before being
                ' inlined. The SQL lower-cases the stored codes too, so the comparison ignores
                ' case. Unlike the other lists, blank entries are kept and become ''.
                sb.Append(",'" & ua.Trim.ToLower.Replace("'", "''") & "'")
            Next
            sb.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' A task matches when the unit of its principal reference or, for a type-7 reference,
            ' the unit of that reference's parent is in the list. A task with no principal
            ' reference has both codes NULL and never matches.
            filterFlex &= "(lower(UA1.CODE) in (" & sb.ToString & ") OR lower(UA2.CODE) in (" & sb.ToString & "))"

        End If

        'ajout du filtre au commande
        If Not String.IsNullOrEmpty(filterFlex) Then
            ' Always reached with a non-empty filter, since filterFlex started with the type and
            ' deletion conditions.
            command.CommandText &= " WHERE " & filterFlex
        End If

        Return command
    End Function

    ''' <summary>
    ''' Builds the same joins, criteria and SQL as GetCommandWithCriterias, line for line, and only
    ''' GetLateTasksListByEVDAVEL calls it. A change to one builder does not reach the other, so
    ''' both have to be changed together when the filters change.
    ''' </summary>
    Private Function GetCommandWithCriteriasEVDAVEL(ByVal idConvention As Long, ByVal idParent As Long,
       ByVal statusList As List(Of Integer),
       ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date,
       ByVal dueDateFrom As Date, ByVal dueDateTo As Date,
       ByVal completedDateFrom As Date, ByVal completedDateTo As Date,
       ByVal selectionList As List(Of Long), ByVal title As String, ByVal description As String,
       ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal unitAdmList As String, ByVal taskNumberActivate As Boolean) As OracleCommand

        Dim command As New OracleCommand
        Dim filterFlex As String = String.Empty
        Dim authorUserList As UserDataList = Nothing
        Dim formatCondition As String = String.Empty

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)
        command.CommandText = SQLFETCHTASK & " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID LEFT OUTER JOIN OBJET OBJ2 ON WOFL_TASK.IDREFPRINCIPAL = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA1 ON OBJ2.IDUNITEADMINISTRATIVE = UA1.IDUNITEADMINISTRATIVE LEFT OUTER JOIN OBJET OBJ3 ON OBJ2.IDPARENT = OBJ3.ID AND OBJ2.TYPE = 7" &
            " LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA2 ON OBJ3.IDUNITEADMINISTRATIVE = UA2.IDUNITEADMINISTRATIVE "

        ' Starts non-empty, as in the other builder, which guarantees the WHERE clause that the
        ' caller's ORDER BY follows.
        filterFlex = "OBJET.TYPE = 12 AND OBJET.SUPPRIME <> 'O'"

        'filter criterias
        '-----------------
        ' convention
        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "objet.idConvention = " & idConvention.ToString
        End If

        ' nomcompletdossier
        If idParent <> -1 Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "objet.idParent = " & idParent.ToString
        End If

        'statut
        '---------------------------------
        If statusList.Count > 0 Then
            Dim builder As New System.Text.StringBuilder
            For Each status In statusList
                builder.Append("," & status.ToString)
            Next

            builder.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.status in (" & builder.ToString & ")"
        End If

        ' Filtrer sur dates
        '-----------------
        ' date de transmission
        Dim tempToDate As Date = Nothing
        ' The date ranges use the same fallback bounds for an unset side and the same end-of-day
        ' To bound as GetCommandWithCriterias.
        If transmittedDateFrom <> Nothing OrElse transmittedDateTo <> Nothing Then
            If transmittedDateFrom = Nothing Then
                transmittedDateFrom = (New Date(1753, 1, 1))
            End If
            If transmittedDateTo = Nothing Then
                transmittedDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.TRANSMITTEDDATE between :transmittedDateFrom and :transmittedDateTo"

            OracleCommon.AddParamToCommand(command, "transmittedDateFrom", OracleDbType.Date, transmittedDateFrom)
            tempToDate = transmittedDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "transmittedDateTo", OracleDbType.Date, tempToDate)
        End If

        ' echeance 
        If dueDateFrom <> Nothing OrElse dueDateTo <> Nothing Then
            If dueDateFrom = Nothing Then
                dueDateFrom = (New Date(1753, 1, 1))
            End If
            If dueDateTo = Nothing Then
                dueDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' Gestion des reports d'échéance
            filterFlex &= "((WOFL_TASK.DUEDATE between :dueDateFrom and :dueDateTo AND WOFL_TASK.POSTPONEMENTDATE IS NULL) OR (WOFL_TASK.POSTPONEMENTDATE between :postponementdateFrom and :postponementdateTo))"


            ' The due date or the postponement date decides the match, never both, exactly as in
            ' the other builder.
            OracleCommon.AddParamToCommand(command, "dueDateFrom", OracleDbType.Date, dueDateFrom)
            tempToDate = dueDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "dueDateTo", OracleDbType.Date, tempToDate)

            OracleCommon.AddParamToCommand(command, "postponementdateFrom", OracleDbType.Date, dueDateFrom)
            OracleCommon.AddParamToCommand(command, "postponementdateTo", OracleDbType.Date, tempToDate)

        End If

        ' date finalisée
        If completedDateFrom <> Nothing OrElse completedDateTo <> Nothing Then
            If completedDateFrom = Nothing Then
                completedDateFrom = (New Date(1753, 1, 1))
            End If
            If completedDateTo = Nothing Then
                completedDateTo = (New Date(3000, 12, 31))
            End If

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= "WOFL_TASK.COMPLETEDDATE between :completedDateFrom and :completedDateTo"

            OracleCommon.AddParamToCommand(command, "completedDateFrom", OracleDbType.Date, completedDateFrom)
            tempToDate = completedDateTo.AddDays(1)
            tempToDate = tempToDate.AddSeconds(-1)
            OracleCommon.AddParamToCommand(command, "completedDateTo", OracleDbType.Date, tempToDate)
        End If

        '-- Sélection rapide out Filter tasknumber or objectid
        If selectionList.Count > 0 Then
            Dim builder As New System.Text.StringBuilder
            For Each objetID In selectionList
                builder.Append("," & objetID.ToString)
            Next

            builder.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' Task numbers or object ids, depending on taskNumberActivate, as in the other
            ' builder.
            If taskNumberActivate Then
                filterFlex &= "WOFL_TASK.TASK_NUMBER in (" & builder.ToString & ")"
            Else
                filterFlex &= "OBJET.ID in (" & builder.ToString & ")"
            End If
        End If

        '-- Filtrer sur titre
        If title.Trim.Length > 0 Then
            formatCondition = FormatStringWithLikeCondition("OBJET.titre", title)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- Filtrer sur description
        If description.Trim.Length > 0 Then
            formatCondition = FormatStringWithLikeCondition("OBJET.description", description)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- Filtrer sur remarque
        If remark.Trim.Length > 0 Then
            formatCondition = FormatStringWithLikeCondition("WOFL_TASK.remark", remark)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            filterFlex &= formatCondition
        End If

        '-- envoye par
        If Not String.IsNullOrEmpty(fromUsers.Trim) Then
            Dim listNomTAB As New List(Of String)
            Dim Words() As String = fromUsers.Split(CChar(","))
            For Each fromuser As String In Words
                If Not String.IsNullOrEmpty(fromuser.Trim) Then
                    listNomTAB.Add(fromuser.Trim.ToLower)
                End If
            Next

            If listNomTAB.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listFunctionTAB As New List(Of Long)
                If authorUserList Is Nothing Then authorUserList = Task.GetUsersAndFunctionsList(Me.Session, idConvention)

                For Each nom As String In listNomTAB
                    For Each user As UserData In authorUserList
                        ' Substring matching on user names. When nothing matches, no author
                        ' condition is added.
                        If user.Nom.ToLower.Contains(nom) Then
                            listIdTAB.Add(user.IdUser)
                            listFunctionTAB.Add(user.FunctionId)
                        End If
                    Next
                Next

                If listIdTAB.Count > 0 Then
                    Dim conditionuser As String = String.Empty
                    Dim compt As Integer = 0
                    For Each user As Long In listIdTAB
                        If Not String.IsNullOrEmpty(conditionuser) Then
                            conditionuser &= " OR "
                        End If
                        conditionuser &= "(WOFL_TASK.AUTHORID =" & user.ToString
                        If listFunctionTAB(compt) > 0 Then conditionuser &= " AND WOFL_TASK.AUTHORUSERFCTID=" & listFunctionTAB(compt).ToString
                        conditionuser &= ")"
                        compt = compt + 1
                    Next

                    If Not String.IsNullOrEmpty(filterFlex) Then filterFlex &= " AND "
                    filterFlex &= " (" & conditionuser & ") "
                End If

            End If

        End If

        '-- destinataires
        If Not String.IsNullOrEmpty(toUsers.Trim) Then
            Dim listNomTAB As New List(Of String)
            Dim Words() As String = toUsers.Split(CChar(","))
            For Each toUser As String In Words
                If Not String.IsNullOrEmpty(toUser.Trim) Then
                    listNomTAB.Add(toUser.Trim.ToLower)
                End If
            Next

            If listNomTAB.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listFunctionTAB As New List(Of Long)
                If authorUserList Is Nothing Then authorUserList = Task.GetUsersAndFunctionsList(Me.Session, idConvention)

                For Each nom As String In listNomTAB
                    For Each user As UserData In authorUserList
                        If user.Nom.ToLower.Contains(nom) Then
                            listIdTAB.Add(user.IdUser)
                            listFunctionTAB.Add(user.FunctionId)
                        End If
                    Next
                Next

                If listIdTAB.Count > 0 Then
                    Dim conditionuser As String = String.Empty
                    Dim compt As Integer = 0
                    For Each user As Long In listIdTAB
                        If Not String.IsNullOrEmpty(conditionuser) Then
                            conditionuser &= " OR "
                        End If
                        conditionuser &= "(WOFL_TASKASSIGNEDTO.IDUSER =" & user.ToString
                        If listFunctionTAB(compt) > 0 Then conditionuser &= " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION=" & listFunctionTAB(compt).ToString
                        conditionuser &= ")"
                        compt = compt + 1
                    Next
                    ' As in the other builder, the join must go into the FROM part before the
                    ' WHERE clause is attached at the end.
                    command.CommandText &= " INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK"
                    If Not String.IsNullOrEmpty(filterFlex) Then filterFlex &= " AND "
                    filterFlex &= " (" & conditionuser & ") "
                End If
            End If
        End If

        ' type de tache
        If Not String.IsNullOrEmpty(typeTask.Trim) Then
            Dim listKeyword As New List(Of String)
            Dim Words() As String = typeTask.Split(CChar(","))
            For Each kword As String In Words
                If Not String.IsNullOrEmpty(kword.Trim) Then
                    listKeyword.Add(kword.Trim.ToLower)
                End If
            Next

            If listKeyword.Count > 0 Then
                Dim listIdTAB As New List(Of Long)
                Dim listTaskType As SortableBindingList(Of TaskType) = TaskType.GetTaskTypeList(Me.Session)

                For Each kword As String In listKeyword
                    For Each taskTypeItem As TaskType In listTaskType
                        If taskTypeItem.Titre.ToLower.Contains(kword) AndAlso listIdTAB.IndexOf(taskTypeItem.Id) = -1 Then listIdTAB.Add(taskTypeItem.Id)
                    Next
                Next

                If listIdTAB.Count > 0 Then
                    Dim findTaskTypeID As New System.Text.StringBuilder
                    For Each taskTypeID As Long In listIdTAB
                        findTaskTypeID.Append("," & taskTypeID.ToString)
                    Next

                    findTaskTypeID.Remove(0, 1)

                    If Not String.IsNullOrEmpty(filterFlex) Then
                        filterFlex &= " AND "
                    End If

                    filterFlex &= "WOFL_TASK.IDTASKTYPE in (" & findTaskTypeID.ToString & ")"

                End If

            End If
        End If

        If Not isAdmin Then
            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' Same non-admin restriction as in the first builder.
            filterFlex &= "OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4"

        End If


        'filtre sur l'unité administrative
        If Not String.IsNullOrEmpty(unitAdmList.Trim) Then
            Dim Words() As String = unitAdmList.Split(CChar(","))
            Dim sb As New System.Text.StringBuilder
            For Each ua As String In Words
                sb.Append(",'" & ua.Trim.ToLower.Replace("'", "''") & "'")
            Next
            sb.Remove(0, 1)

            If Not String.IsNullOrEmpty(filterFlex) Then
                filterFlex &= " AND "
            End If

            ' Same unit test on the reference object or its parent as in the first builder.
            filterFlex &= "(lower(UA1.CODE) in (" & sb.ToString & ") OR lower(UA2.CODE) in (" & sb.ToString & "))"

        End If

        'ajout du filtre au commande
        If Not String.IsNullOrEmpty(filterFlex) Then
            command.CommandText &= " WHERE " & filterFlex
        End If

        Return command
    End Function

    ''' <summary>
    ''' Turns free search text into a SQL condition: comma-separated alternatives are joined with
    ''' OR, and the space-separated words inside one alternative are joined with AND. Example: "red
    ''' car, bus" on OBJET.titre gives ((red AND car) OR (bus)), where each word is a LIKE test that
    ''' matches anywhere in the field. Words are inlined as literals, not bound as parameters.
    ''' </summary>
    Private Function FormatStringWithLikeCondition(ByVal fieldname As String, ByVal filter As String) As String
        Dim commandString As New System.Text.StringBuilder
        Dim andConditionString As System.Text.StringBuilder = Nothing

        For Each words As String In filter.Split(CChar(","))
            andConditionString = New System.Text.StringBuilder

            For Each keyword As String In words.Split(CChar(" "))
                If Not String.IsNullOrEmpty(keyword.Trim) Then
                    keyword = keyword.Trim
                    ' Doubling single quotes keeps a word such as l'eau inside its SQL literal.
                    keyword = keyword.Replace("'", "''")

                    If andConditionString.Length > 0 Then
                        andConditionString.Append(" AND ")
                    End If
                    ' Only the first 800 characters of the field are compared. lower() and the
                    ' conversion to US7ASCII ignore case and accents, and the surrounding '%' lets
                    ' the word appear anywhere.
                    andConditionString.Append("CONVERT(lower(SUBSTR(" & fieldname & ",1,800)), 'US7ASCII') like '%' || CONVERT('" & keyword.ToLower & "', 'US7ASCII') || '%'")
                End If
            Next

            ' An alternative made only of spaces yields no words and is skipped, so "a, ,b" gives
            ' two alternatives.
            If andConditionString.Length > 0 Then
                If commandString.Length > 0 Then
                    commandString.Append(" OR ")
                End If

                commandString.Append("(" & andConditionString.ToString & ")")
            End If
        Next

        ' The outer parentheses let the caller join the result with AND without its ORs escaping
        ' into the rest of the filter.
        Return "(" & commandString.ToString & ")"

    End Function

    ''' <summary>
    ''' Retourne une liste de tâche appartenant à un groupe de tâche
    ''' </summary>
    ''' <param name="groupTask">tâche ayant le statut 'combinee'</param>
    ''' <param name="loadAllInfos">True : charger toutes les infos afférentes à cette tâche, 
    ''' False : ne pas charger tout (par défaut)</param>
    ''' <returns>une liste de tâches (SortableBindingList(Of Task)</returns>
    ''' <remarks></remarks>
    Private Function GetTaskListByGroup(ByVal groupTask As Long, ByVal loadAllInfos As Boolean,
                                            ByVal isAdmin As Boolean, ByVal currentUser As String) As SortableBindingList(Of Task) Implements ITaskDAL.GetTaskListByGroup

        Dim taskList As New SortableBindingList(Of Task)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Returns every task whose GROUPTASK equals the given id, including the group task's own
        ' row when its GROUPTASK points to itself. Non-admins do not get status 4 rows. Deleted
        ' objects are not filtered, because OBJET is not joined.
        If isAdmin Then
            command.CommandText = SQLFETCHTASK & " WHERE GROUPTASK = :grouptask"
        Else
            command.CommandText = SQLFETCHTASK & " WHERE WOFL_TASK.STATUS <> 4 AND GROUPTASK = :grouptask"
        End If

        OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, groupTask)

        Try
            reader = command.ExecuteReader
            Do While reader.Read
                ' Task numbering is passed as False, so GroupTaskNumber is not filled for these
                ' tasks. loadAllInfos decides whether base object fields, recipients, author, lock
                ' state and e-mail state are loaded.
                taskList.Add(CreateTaskObjectFromDataReader(reader, loadAllInfos, currentUser, isAdmin, True, False, False))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListByGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListByGroup") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return taskList

    End Function

    ''' <summary>
    ''' Lists the tasks whose principal reference is the given object and skips deleted task
    ''' objects. For a deletion check, status 4 tasks are included; otherwise they are left out.
    ''' Each task is built without recipients or author, and then FetchObjet loads its base object
    ''' fields.
    ''' </summary>
    Private Function GetTasksReferences(ByVal idObject As Long, ByVal isForDelete As Boolean, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTasksReferences

        Dim taskList As New SortableBindingList(Of Task)
        Dim reader As OracleDataReader = Nothing
        Dim command As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID AND OBJET.SUPPRIME <> 'O' where wofl_task.idrefprincipal = :idobject", Me.ConnexionOracle)
        Me.Session.BindToTransaction(command)

        OracleCommon.AddParamToCommand(command, "idobject", OracleDbType.Int64, idObject)
        ' The extra condition follows the WHERE clause already in the text. The parameter added
        ' earlier still matches, because its placeholder is unchanged.
        If Not isForDelete Then command.CommandText &= " and wofl_task.status <> 4"

        Try
            Dim refTask As Task = Nothing
            reader = command.ExecuteReader
            Do While reader.Read
                refTask = CreateTaskObjectFromDataReader(reader, False, "", False, True, taskNumberActivate, False)
                ' CreateTaskObjectFromDataReader ran with loadAllInfos False and so did not call
                ' FetchObjet. It is called here, with its second argument False, so each returned
                ' task carries its base object fields.
                Me.FetchObjet(refTask, False)
                taskList.Add(refTask)
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTasksReferences'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTasksReferences") & ex.Message, ex)
        Finally

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return taskList
    End Function

    ''' <summary>
    ''' Returns the first task whose principal reference is the object, whose task object is not
    ''' deleted and whose status is not 4, or Nothing when there is none. rownum = 1 stops Oracle
    ''' after one match, and which match comes first is not set. The task is built without object
    ''' fields, recipients or task numbers.
    ''' </summary>
    Private Function HasTasksReferences(ByVal idObject As Long) As Task Implements ITaskDAL.HasTasksReferences

        Dim refTask As Task = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim command As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID AND OBJET.SUPPRIME <> 'O' where wofl_task.idrefprincipal = :idobject and wofl_task.status <> 4 and rownum = 1", Me.ConnexionOracle)
        Me.Session.BindToTransaction(command)

        OracleCommon.AddParamToCommand(command, "idobject", OracleDbType.Int64, idObject)

        Try
            reader = command.ExecuteReader
            If reader.Read Then
                refTask = CreateTaskObjectFromDataReader(reader, False, "", False, True, False, False)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasTasksReferences'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasTasksReferences") & ex.Message, ex)
        Finally

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If command IsNot Nothing Then command.Dispose()
        End Try

        Return refTask

    End Function

    ''' <summary>
    ''' Finds tasks without any object row pointing to them as parent, status 4 excluded, optionally
    ''' limited to a convention and a task type. Candidates are read first, then one COUNT query per
    ''' candidate decides whether it is kept, so the number of database round trips grows with the
    ''' number of candidates.
    ''' </summary>
    Private Function GetTasksWithNoChild(ByVal idConvention As Long, ByVal idTypeTask As Long, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTasksWithNoChild

        Dim taskList As New SortableBindingList(Of Task)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        Dim sqlstring As String = String.Empty

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)
        ' This search can go through many rows, so it uses the select timeout from Parametres
        ' instead of the provider default.
        command.CommandTimeout = Parametres.CommandTimeOutSelect
        command.CommandText = "SELECT IDTASK, OBJET.IDCONVENTION, WOFL_TASK.TASK_NUMBER, WOFL_TASK.RANK, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.IDPARENT FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID"

        ' sqlstring is still empty here, so the status condition always comes first and the WHERE
        ' clause is always added. The checks below treat 0 as "no filter".
        If Not String.IsNullOrEmpty(sqlstring) Then sqlstring &= " AND "
        sqlstring &= "WOFL_TASK.STATUS <> 4 "

        ' convention
        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(sqlstring) Then sqlstring &= " AND "
            sqlstring &= "objet.idConvention = " & idConvention.ToString
        End If

        ' type de tache
        If idTypeTask <> 0 Then
            If Not String.IsNullOrEmpty(sqlstring) Then sqlstring &= " AND "
            sqlstring &= "WOFL_TASK.IDTASKTYPE = " & idTypeTask.ToString
        End If

        If Not String.IsNullOrEmpty(sqlstring) Then
            command.CommandText &= " WHERE " & sqlstring
        End If

        Try
            Dim resultListTemp As New SortableBindingList(Of Task)
            reader = command.ExecuteReader
            Do While reader.Read
                resultListTemp.Add(CreateTasksWithNoChildDataReader(reader, taskNumberActivate))
            Loop
            ' The reader is closed before the same command object gets new text and runs the
            ' counts.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()

            For Each tsk In resultListTemp
                ' Any OBJET row with this parent counts as a child, whatever its type or deletion
                ' flag. The id is inlined into the text, so the command needs no parameter.
                command.CommandText = "SELECT COUNT(*) AS compte FROM OBJET WHERE IDPARENT=" & tsk.ID.ToString
                If CType(command.ExecuteScalar, Long) = 0 Then
                    taskList.Add(tsk)
                End If
            Next

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTasksWithNoChild'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTasksWithNoChild") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return taskList

    End Function

    ''' <summary>
    ''' Builds a Task from the current row using fixed column positions, then enriches it according
    ''' to the flags. loadAllInfosUser chooses both what position 17 holds and which enrichment path
    ''' runs; loadAllInfos adds base object fields, recipients, author, lock state and e-mail state.
    ''' The result is Nothing only on the loadAllInfosUser False path when the group or parent task
    ''' is closed, so a caller passing False must handle Nothing.
    ''' </summary>
    Private Function CreateTaskObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal loadAllInfosUser As Boolean, taskNumberActivate As Boolean, ByVal loadCCCUser As Boolean) As Task
        Dim objTask As New Task
        Dim reader As OracleDataReader = objReader

        ' The session is attached so that the Task can run its own queries later on the same
        ' connection and transaction.
        objTask.OSession = Me.Session

        objTask.ID = reader.GetInt64(0)
        ' Oracle NUMBER columns arrive as Decimal and are narrowed with CInt or CType. A NULL
        ' column leaves the property at its default, 0 or an unset Date.
        If Not reader.IsDBNull(1) Then objTask.Rank = CInt(reader.GetDecimal(1))
        objTask.IdTaskType = reader.GetInt64(2)
        If Not reader.IsDBNull(3) Then objTask.AuthorId = reader.GetInt64(3)
        If Not reader.IsDBNull(4) Then objTask.Status = CType(reader.GetDecimal(4), Task.StatusType)
        If Not reader.IsDBNull(5) Then objTask.Priority = CInt(reader.GetDecimal(5))
        If Not reader.IsDBNull(6) Then objTask.TransmittedDate = reader.GetDateTime(6)
        If Not reader.IsDBNull(7) Then objTask.DueDate = reader.GetDateTime(7)
        If Not reader.IsDBNull(8) Then objTask.PostPonementDate = reader.GetDateTime(8)
        ' Text columns pass through BaseDAL.EncodeString before being stored on the object.
        If Not reader.IsDBNull(9) Then objTask.PostPonementReason = BaseDAL.EncodeString(reader.GetString(9))
        If Not reader.IsDBNull(10) Then objTask.CompletedDate = reader.GetDateTime(10)
        If Not reader.IsDBNull(11) Then objTask.Remark = BaseDAL.EncodeString(reader.GetString(11))
        If Not reader.IsDBNull(12) Then objTask.AuthorUserFctId = reader.GetInt64(12)
        If Not reader.IsDBNull(13) Then objTask.IdTaskModel = reader.GetInt64(13)
        If Not reader.IsDBNull(14) Then objTask.GroupTask = reader.GetInt64(14)
        If Not reader.IsDBNull(15) Then objTask.IdRefPrincipal = reader.GetInt64(15)
        If Not reader.IsDBNull(16) Then objTask.TaskNumber = reader.GetInt64(16)

        ' Position 17 is OBJET.IDPARENT when the query follows SQLFETCHTASKOFUSER, as in
        ' GetTackListOfUser, and POSTPONEMENTASKED otherwise; loadAllInfosUser says which one.
        ' Only GetTackListOfUser passes False, so any new query that passes False must put
        ' IDPARENT at position 17.
        If loadAllInfosUser = False Then
            If Not reader.IsDBNull(17) Then objTask.IDParent = reader.GetInt64(17)
        Else
            If Not reader.IsDBNull(17) Then objTask.PostponementAsked = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(reader.GetString(17)))
            If Not reader.IsDBNull(18) Then objTask.PostponementAskedBy = reader.GetInt64(18)
        End If

        ' Clearing this local copy does not close anything. The caller still owns the reader and
        ' advances it.
        reader = Nothing

        If loadAllInfosUser = False Then
            ' On this path the task type supplies the type title and the level, and the level
            ' decides whether the group's status matters.
            Dim objTaskType As TaskType = TaskType.GetTaskType(Me.Session, objTask.IdTaskType)
            objTask.TitleTaskType = objTaskType.Titre
            objTask.TaskLLevel = objTaskType.LLevel

            If objTask.GroupTask > 0 Then
                ' The group task is loaded through FetchTask, which builds it on the other path,
                ' where no status checks apply.
                Dim tskgroup As Task = Me.FetchTask(objTask.GroupTask, isAdmin, currentUser, True, taskNumberActivate, False)
                If tskgroup IsNot Nothing Then
                    If taskNumberActivate Then objTask.GroupTaskNumber = tskgroup.GetTaskNumber

                    If objTask.TaskLLevel <> 1 Then
                        ' For tasks not at level 1, a group whose status is Cancelled, Completed
                        ' or Destroyed makes this row disappear: Nothing is returned.
                        If tskgroup.Status = Task.StatusType.Cancelled OrElse tskgroup.Status = Task.StatusType.Completed OrElse tskgroup.Status = Task.StatusType.Destroyed Then
                            objTask = Nothing
                            Return Nothing
                        Else
                            ' A level-3 task is also dropped when its direct parent is closed in
                            ' the same sense. On this path IDParent comes from position 17, so it
                            ' is already known here.
                            If objTask.TaskLLevel = 3 AndAlso objTask.IDParent > 0 Then
                                Dim tskParent As Task = Me.FetchTask(objTask.IDParent, isAdmin, currentUser, True, taskNumberActivate, False)
                                If tskParent IsNot Nothing Then
                                    If tskParent.Status = Task.StatusType.Cancelled OrElse tskParent.Status = Task.StatusType.Completed OrElse tskParent.Status = Task.StatusType.Destroyed Then
                                        objTask = Nothing
                                        Return Nothing
                                    End If
                                End If

                            End If
                        End If
                    End If

                End If


            End If

        Else

            If taskNumberActivate Then
                ' The ID test keeps a group task from fetching itself. Such a task, or one with no
                ' group, uses its own number. Example: task 40 in group 12 takes the number of
                ' task 12, while task 12 takes its own.
                If objTask.GroupTask > 0 AndAlso objTask.ID <> objTask.GroupTask Then
                    Dim tskgroup As Task = Me.FetchTask(objTask.GroupTask, isAdmin, currentUser, True, taskNumberActivate, False)
                    If tskgroup IsNot Nothing Then
                        objTask.GroupTaskNumber = tskgroup.GetTaskNumber
                    End If
                Else
                    objTask.GroupTaskNumber = objTask.GetTaskNumber
                End If
            End If
        End If
        objTask.TaskNumberActivate = taskNumberActivate

        ' Each step below runs one or more extra queries per task, so list methods that pass True
        ' make several database round trips for every row.
        If loadAllInfos Then
            Me.FetchObjet(objTask)


            ' loadAllInfosUser and loadCCCUser are passed on: recipients get full names only when
            ' the first is True, and CCC recipients are included only when the second is True.
            objTask.AssignedToList = Me.GetAssignedToList(objTask.ID, loadAllInfosUser, loadCCCUser)

            If objTask.AuthorId > 0 Then

                objTask.AuthorUser = UserData.GetUser(Me.Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

                If objTask.AuthorUser IsNot Nothing Then
                    ' The name and function are combined only when a function id is set, while the
                    ' unit code is appended in either case. Example: name N, function F and unit U
                    ' give "N - F (U)". Without a function id, only " (U)" is appended to whatever
                    ' AuthorName already held.
                    If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                    If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName &= " (" & objTask.AuthorUser.UnitAdminCode & ")"
                End If
            End If

            objTask.TitleTaskType = TaskType.GetTaskType(Me.Session, objTask.IdTaskType).Titre

            ' The lock is checked on the group task, not on the task itself, so all members of a
            ' group share one lock state. The caller counts as the holder when currentUser set the
            ' lock or isAdmin is True; with no lock, any caller counts as holder.
            Dim objVerrou As ObjetVerrou = CType(GEDEntite.DALFactory.GetDAL(Me.Session, "ObjetVerrou"), IObjetVerrouDAL).IsObjetLocked(objTask.GroupTask)
            If objVerrou IsNot Nothing Then
                objTask.IsTaskLocked = True
                If objVerrou.VerrouillePar = currentUser OrElse isAdmin Then
                    objTask.IsTaskLockedByUser = True
                Else
                    objTask.IsTaskLockedByUser = False
                End If
            Else
                objTask.IsTaskLocked = False
                objTask.IsTaskLockedByUser = True
            End If

            ' IsEmailSend is True when at least one event of type CourrielEnvoye is recorded for
            ' the task. The -1 argument is passed through to GetListeEvenement unchanged.
            Dim listeEvts As SortableBindingList(Of Evenement) = GED.GEDObjet.GetListeEvenement(objTask.ID, TypeEvenement.CourrielEnvoye, -1)
            If listeEvts.Count > 0 Then
                objTask.IsEmailSend = True
            Else
                objTask.IsEmailSend = False
            End If
        End If

        Return objTask
    End Function

    ' Gestion des tâches en retard par GroupeTâche (ajout du group task number)
    ' Ajout d'une date cible optionnelle pour le calcul du retard
    Private Function CreateLateTaskObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal idmodelMetadata As Long, ByVal unitAdmList As String, ByVal hasCompletedStatus As Boolean, ByVal referenceDate As DateTime, taskNumberActivate As Boolean) As Task
        ' Builds a Task from a search row only when the task is late, and returns Nothing
        ' otherwise. Lateness compares a first date, the completion date or referenceDate, with a
        ' second date taken from a metadata value, the postponement date or the due date.
        ' Recipients, author, type and group details are loaded next, and the task can still be
        ' dropped by the unit check or because its group is completed.
        Dim objTask As New Task
        Dim reader As OracleDataReader = objReader

        objTask.OSession = Me.Session

        objTask.ID = reader.GetInt64(0)
        If Not reader.IsDBNull(1) Then objTask.Rank = CInt(reader.GetDecimal(1))
        objTask.IdTaskType = reader.GetInt64(2)
        If Not reader.IsDBNull(3) Then objTask.AuthorId = reader.GetInt64(3)
        If Not reader.IsDBNull(4) Then objTask.Status = CType(reader.GetDecimal(4), Task.StatusType)
        If Not reader.IsDBNull(5) Then objTask.Priority = CInt(reader.GetDecimal(5))
        If Not reader.IsDBNull(6) Then objTask.TransmittedDate = reader.GetDateTime(6)
        If Not reader.IsDBNull(7) Then objTask.DueDate = reader.GetDateTime(7)
        If Not reader.IsDBNull(8) Then objTask.PostPonementDate = reader.GetDateTime(8)
        If Not reader.IsDBNull(9) Then objTask.PostPonementReason = BaseDAL.EncodeString(reader.GetString(9))
        If Not reader.IsDBNull(10) Then objTask.CompletedDate = reader.GetDateTime(10)
        If Not reader.IsDBNull(11) Then objTask.Remark = BaseDAL.EncodeString(reader.GetString(11))
        If Not reader.IsDBNull(12) Then objTask.AuthorUserFctId = reader.GetInt64(12)
        If Not reader.IsDBNull(13) Then objTask.IdTaskModel = reader.GetInt64(13)
        If Not reader.IsDBNull(14) Then objTask.GroupTask = reader.GetInt64(14)
        If Not reader.IsDBNull(15) Then objTask.IdRefPrincipal = reader.GetInt64(15)
        ' Only positions 0 to 15 are read, which is all the lateness check needs from the row.
        reader = Nothing
        objTask.TaskNumberActivate = taskNumberActivate
        ' FetchObjet loads the base object fields before the checks, so this call is made even for
        ' tasks that are then dropped.
        Me.FetchObjet(objTask)


        ' Déterminer premiere date de réference en fonction du statut
        Dim firstReferenceDate As Date = Nothing
        Dim secondReferenceDate As Date = Nothing
        Dim isCompleted As Boolean = False
        Dim hasModel As Boolean = False
        ' A completed task is judged on the day it was completed, and a task with any other status
        ' on referenceDate.
        If objTask.Status = Task.StatusType.Completed Then
            firstReferenceDate = objTask.CompletedDate
            isCompleted = True
        Else
            firstReferenceDate = referenceDate   ' Calcul sur une date cible optionnelle
        End If

        ' Déterminer deuxieme date de réference en fonction du fichier de parametres
        If idmodelMetadata > 0 Then
            ' Only values of the metadata model idmodelMetadata count. The first value that
            ' converts to a Date becomes the second reference date; values that fail to convert
            ' are swallowed by the empty catch and the search goes on. hasModel is set as soon as
            ' the model is found, even when no value converts.
            Dim IMList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(Me.Session, objTask.ID)
            For Each imeta As InstanceMetadonnee In IMList
                If imeta.IDModeleMetadonnee = idmodelMetadata Then
                    hasModel = True
                    If Not String.IsNullOrEmpty(imeta.Valeur) Then
                        Try
                            secondReferenceDate = CType(imeta.Valeur, Date)
                            Exit For
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End If


        ' 1° cas: pas d'exception métadonnée à la convention
        ' ou parametre métadonnée est rempli mais pas de valeur associée à l'objet
        ' ou tache non complétée
        If secondReferenceDate = Nothing AndAlso hasModel AndAlso Not isCompleted Then
            ' Reached when the model exists on the task but holds no usable date and the task is
            ' not completed. Such a task is never reported as late.
            objTask = Nothing
            Return Nothing


            ' 2° cas: tache accomplie
            ' metadonnée présente à la convention (non vide)
            ' metadonnée est renseignée (date de reference)
        ElseIf secondReferenceDate <> Nothing Then
            ' exception
            objTask.ReceptionDate = secondReferenceDate

            ' 3° cas: (! priorité car pas d'exception)
            ' tache accomplie
            ' pas de metadonnée à la convention
            ' ou parametre métadonnée est rempli mais pas de valeur associée à l'objet

        Else
            ' no exception 
            ' ----- si report ds : reporter date de reception = date  report ds
            If objTask.PostPonementDate <> Nothing Then
                ' A postponement date replaces the due date when both are set. Example: due on day
                ' D, postponed to D+5, with referenceDate D+3: the deadline is D+5, so the task is
                ' not late.
                secondReferenceDate = objTask.PostPonementDate
            ElseIf objTask.DueDate <> Nothing Then
                secondReferenceDate = objTask.DueDate
            End If
            ' ReceptionDate is filled only when a metadata date was found, and it is cleared
            ' otherwise.
            objTask.ReceptionDate = Nothing
        End If

        ' si second date de reference est vide : la tache ne peut pas etre en retard
        ' si first date < second date => tache code couleur rouge
        ' si first date > second date => pas de tache en retard

        If secondReferenceDate = Nothing OrElse firstReferenceDate.Date <= secondReferenceDate.Date Then
            ' Only the date parts are compared, and the same day is not late. Example: deadline D
            ' with reference D at 18:00 gives D <= D, so Nothing is returned; a reference of D+1
            ' makes the task late.
            objTask = Nothing
            Return Nothing
        End If

        ' Si NON ADMIN
        '   charger les destinataires de la tache,
        '   si tache completee charger utilisateur qui a completee la tache
        '   Si la tache ne possede aucun destinataire appartenant a l'uniteadmin du CurrentUser

        objTask.AssignedToList = GetAssignedToList(objTask.ID, True, False)

        ' The unit check runs against the recipients just loaded, which exclude CCC ones. Example:
        ' unitAdmList "a,b" keeps a task that has a recipient in unit "B".
        If Not String.IsNullOrEmpty(unitAdmList) Then
            If CheckUniteAdministrative(objTask.AssignedToList, unitAdmList) = False Then
                objTask = Nothing
                Return Nothing
            End If
        End If
        ' tache en retard + completee

        If objTask.AuthorId > 0 Then

            objTask.AuthorUser = UserData.GetUser(Me.Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

            If objTask.AuthorUser IsNot Nothing Then
                If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName &= " (" & objTask.AuthorUser.UnitAdminCode & ")"
            End If
        End If

        Dim objTaskType As TaskType = TaskType.GetTaskType(Me.Session, objTask.IdTaskType)
        objTask.TitleTaskType = objTaskType.Titre
        objTask.TaskLLevel = objTaskType.LLevel
        If objTask.GroupTask > 0 Then
            ' The group task is loaded through FetchTask to supply its title, type, description,
            ' recipients, author name, number and creation date for the report.
            Dim tskgroup As Task = Me.FetchTask(objTask.GroupTask, True, currentUser, isAdmin, taskNumberActivate, False)
            If tskgroup IsNot Nothing Then
                If objTask.TaskLLevel <> 1 Then
                    ' Members of a completed group are dropped unless completed statuses were
                    ' requested. Level-1 tasks are kept whatever their group's status.
                    If tskgroup.Status = Task.StatusType.Completed AndAlso Not hasCompletedStatus Then
                        objTask = Nothing
                        Return Nothing
                    End If
                End If
                objTask.GroupTaskTitre = tskgroup.Titre
                objTask.GroupTaskTitleType = TaskType.GetTaskType(Session, tskgroup.IdTaskType).Titre
                objTask.GroupTaskDescription = tskgroup.description
                objTask.GroupTaskAssignedToList = tskgroup.AssignedToList
                objTask.GroupTaskAuthorName = tskgroup.AuthorName

                objTask.GroupTaskNumber = tskgroup.GetTaskNumber

                ' The creation date is copied only when it is set; otherwise GroupTaskCreatedDate
                ' keeps its default.
                If tskgroup.CreerLe <> Nothing Then objTask.GroupTaskCreatedDate = tskgroup.CreerLe
            End If
        End If

        Return objTask
    End Function

    ''' <summary>
    ''' Applies the same lateness rules and the same enrichment as
    ''' CreateLateTaskObjectFromDataReader, so the two helpers must be changed together.
    ''' GetLateTasksListByEVDAVEL uses the IDParent of the returned task to place it under the group
    ''' or under a parent task.
    ''' </summary>
    Private Function CreateLateTaskObjectFromDataReaderEVDAVEL(ByRef objReader As OracleDataReader, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal idmodelMetadata As Long, ByVal unitAdmList As String, ByVal hasCompletedStatus As Boolean, ByVal referenceDate As DateTime, taskNumberActivate As Boolean) As Task
        Dim objTask As New Task
        Dim reader As OracleDataReader = objReader

        objTask.OSession = Me.Session

        objTask.ID = reader.GetInt64(0)
        If Not reader.IsDBNull(1) Then objTask.Rank = CInt(reader.GetDecimal(1))
        objTask.IdTaskType = reader.GetInt64(2)
        If Not reader.IsDBNull(3) Then objTask.AuthorId = reader.GetInt64(3)
        If Not reader.IsDBNull(4) Then objTask.Status = CType(reader.GetDecimal(4), Task.StatusType)
        If Not reader.IsDBNull(5) Then objTask.Priority = CInt(reader.GetDecimal(5))
        If Not reader.IsDBNull(6) Then objTask.TransmittedDate = reader.GetDateTime(6)
        If Not reader.IsDBNull(7) Then objTask.DueDate = reader.GetDateTime(7)
        If Not reader.IsDBNull(8) Then objTask.PostPonementDate = reader.GetDateTime(8)
        If Not reader.IsDBNull(9) Then objTask.PostPonementReason = BaseDAL.EncodeString(reader.GetString(9))
        If Not reader.IsDBNull(10) Then objTask.CompletedDate = reader.GetDateTime(10)
        If Not reader.IsDBNull(11) Then objTask.Remark = BaseDAL.EncodeString(reader.GetString(11))
        If Not reader.IsDBNull(12) Then objTask.AuthorUserFctId = reader.GetInt64(12)
        If Not reader.IsDBNull(13) Then objTask.IdTaskModel = reader.GetInt64(13)
        If Not reader.IsDBNull(14) Then objTask.GroupTask = reader.GetInt64(14)
        If Not reader.IsDBNull(15) Then objTask.IdRefPrincipal = reader.GetInt64(15)
        If Not reader.IsDBNull(16) Then objTask.IDParent = reader.GetInt64(16)
        reader = Nothing
        objTask.TaskNumberActivate = taskNumberActivate
        ' As in the other helper, FetchObjet loads the base object fields before the lateness
        ' checks.
        Me.FetchObjet(objTask)


        ' Déterminer premiere date de réference en fonction du statut
        Dim firstReferenceDate As Date = Nothing
        Dim secondReferenceDate As Date = Nothing
        Dim isCompleted As Boolean = False
        Dim hasModel As Boolean = False
        ' Completed tasks are judged on their completion date, all others on referenceDate.
        If objTask.Status = Task.StatusType.Completed Then
            firstReferenceDate = objTask.CompletedDate
            isCompleted = True
        Else
            firstReferenceDate = referenceDate   ' Calcul sur une date cible optionnelle
        End If

        ' Déterminer deuxieme date de réference en fonction du fichier de parametres
        If idmodelMetadata > 0 Then
            ' The first value of the configured model that converts to a Date becomes the
            ' deadline; values that fail to convert are skipped.
            Dim IMList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(Me.Session, objTask.ID)
            For Each imeta As InstanceMetadonnee In IMList
                If imeta.IDModeleMetadonnee = idmodelMetadata Then
                    hasModel = True
                    If Not String.IsNullOrEmpty(imeta.Valeur) Then
                        Try
                            secondReferenceDate = CType(imeta.Valeur, Date)
                            Exit For
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End If


        ' 1° cas: pas d'exception métadonnée à la convention
        ' ou parametre métadonnée est rempli mais pas de valeur associée à l'objet
        ' ou tache non complétée
        If secondReferenceDate = Nothing AndAlso hasModel AndAlso Not isCompleted Then
            objTask = Nothing
            Return Nothing


            ' 2° cas: tache accomplie
            ' metadonnée présente à la convention (non vide)
            ' metadonnée est renseignée (date de reference)
        ElseIf secondReferenceDate <> Nothing Then
            ' exception
            objTask.ReceptionDate = secondReferenceDate

            ' 3° cas: (! priorité car pas d'exception)
            ' tache accomplie
            ' pas de metadonnée à la convention
            ' ou parametre métadonnée est rempli mais pas de valeur associée à l'objet

        Else
            ' no exception 
            ' ----- si report ds : reporter date de reception = date  report ds
            If objTask.PostPonementDate <> Nothing Then
                secondReferenceDate = objTask.PostPonementDate
            ElseIf objTask.DueDate <> Nothing Then
                secondReferenceDate = objTask.DueDate
            End If
            objTask.ReceptionDate = Nothing
        End If

        ' si second date de reference est vide : la tache ne peut pas etre en retard
        ' si first date < second date => tache code couleur rouge
        ' si first date > second date => pas de tache en retard

        If secondReferenceDate = Nothing OrElse firstReferenceDate.Date <= secondReferenceDate.Date Then
            ' Only the date parts are compared, and the same day is not late.
            objTask = Nothing
            Return Nothing
        End If

        ' Si NON ADMIN
        '   charger les destinataires de la tache,
        '   si tache completee charger utilisateur qui a completee la tache
        '   Si la tache ne possede aucun destinataire appartenant a l'uniteadmin du CurrentUser

        objTask.AssignedToList = GetAssignedToList(objTask.ID, True, False)
        ' Same recipient unit check as in the other helper.
        If Not String.IsNullOrEmpty(unitAdmList) Then
            If CheckUniteAdministrative(objTask.AssignedToList, unitAdmList) = False Then
                objTask = Nothing
                Return Nothing
            End If
        End If
        ' tache en retard + completee

        If objTask.AuthorId > 0 Then

            objTask.AuthorUser = UserData.GetUser(Me.Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

            If objTask.AuthorUser IsNot Nothing Then
                If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName &= " (" & objTask.AuthorUser.UnitAdminCode & ")"
            End If
        End If

        Dim objTaskType As TaskType = TaskType.GetTaskType(Me.Session, objTask.IdTaskType)
        objTask.TitleTaskType = objTaskType.Titre
        objTask.TaskLLevel = objTaskType.LLevel
        If objTask.GroupTask > 0 Then
            Dim tskgroup As Task = Me.FetchTask(objTask.GroupTask, True, currentUser, isAdmin, taskNumberActivate, False)
            If tskgroup IsNot Nothing Then
                If objTask.TaskLLevel <> 1 Then
                    ' A completed group excludes its members that are not at level 1, unless
                    ' completed statuses were requested.
                    If tskgroup.Status = Task.StatusType.Completed AndAlso Not hasCompletedStatus Then
                        objTask = Nothing
                        Return Nothing
                    End If
                End If
                objTask.GroupTaskTitre = tskgroup.Titre
                objTask.GroupTaskTitleType = TaskType.GetTaskType(Session, tskgroup.IdTaskType).Titre
                objTask.GroupTaskDescription = tskgroup.description
                objTask.GroupTaskAssignedToList = tskgroup.AssignedToList
                objTask.GroupTaskAuthorName = tskgroup.AuthorName

                objTask.GroupTaskNumber = tskgroup.GetTaskNumber

                If tskgroup.CreerLe <> Nothing Then objTask.GroupTaskCreatedDate = tskgroup.CreerLe
            End If
        End If

        Return objTask
    End Function


    ''' <summary>
    ''' Retourne une liste de tâches assignées à une tâche
    ''' </summary>
    ''' <param name="taskId">ID de la tâche principale</param>
    ''' <param name="loadAllInfosUser">True: charger user et fct et CC et CCC False: charger tout sans CC et CCC</param>
    ''' <returns>une liste de tâches assignées (SortableBindingList(Of TaskAssignedTo)</returns>
    ''' <remarks></remarks>
    Private Function GetAssignedToList(ByVal taskId As Long, ByVal loadAllInfosUser As Boolean, ByVal LoadCCCUser As Boolean) As SortableBindingList(Of TaskAssignedTo) Implements ITaskDAL.GetAssignedToList

        Dim assignedToList As New SortableBindingList(Of TaskAssignedTo)
        Dim assignedTo As TaskAssignedTo = Nothing
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Ordering by assignment id keeps the recipient list in the same order on every call.
        command.CommandText = SQLFETCHTASKASSIGNEDTO & " WHERE WOFL_TASKASSIGNEDTO.IDTASK = :idtask ORDER BY IDTASKASSIGNEDTO"


        OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, taskId)

        Try
            reader = command.ExecuteReader
            Do While reader.Read
                assignedTo = CreateTaskAssignedToObjectFromDataReader(reader, loadAllInfosUser)

                ' With LoadCCCUser False, only rows whose CCC is the character "0" are kept. A
                ' NULL CCC leaves the Char at its default, which is not "0", so those rows are
                ' dropped too.
                If LoadCCCUser Then
                    assignedToList.Add(assignedTo)
                ElseIf CStr(assignedTo.CCC) = "0" Then
                    assignedToList.Add(assignedTo)
                End If

            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAssignedToList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAssignedToList") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return assignedToList

    End Function


    ''' <summary>
    ''' Efface tous les destinataires d'une tâche
    ''' </summary>
    ''' <param name="taskId">ID de la tâche</param>
    ''' <remarks></remarks>
    Private Sub DeleteAllListAssignedTo(ByVal taskId As Long) Implements ITaskDAL.DeleteAllListAssignedTo

        Dim TransactionOnObject = False

        Dim command As New OracleCommand
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionOnObject = True
            Me.Session.BeginTransaction()
        End If

        Try
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)

            ' Removes every recipient of the task in one statement, and a task without recipients
            ' is not an error. Any open session transaction is joined, so the deletion can be
            ' combined with InsertAssignedTo calls and undone together with them.
            command.CommandText = "DELETE FROM WOFL_TASKASSIGNEDTO WHERE IDTASK = :idtask"

            OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, taskId)

            command.ExecuteNonQuery()

            If TransactionOnObject Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If TransactionOnObject Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllListAssignedTo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllListAssignedTo") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Insère un nouveau destinataire dans la base de données
    ''' </summary>
    ''' <param name="newTaskAssignedTo">nouveau destinataire à insérer</param>
    ''' <remarks></remarks>
    Private Sub InsertAssignedTo(ByVal newTaskAssignedTo As TaskAssignedTo) Implements ITaskDAL.InsertAssignedTo
        Dim command As OracleCommand = Nothing
        Dim TransactionOnObject = False

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionOnObject = True
            Me.Session.BeginTransaction()
        End If

        Try
            command = New OracleCommand
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)

            ' IDTASKASSIGNEDTO is not in the column list, so its value is supplied on the table
            ' side.
            command.CommandText = "INSERT INTO WOFL_TASKASSIGNEDTO (idtask, iduser, iduserfunction, grouptask, cc, ccc) VALUES (:idtask, :iduser, :iduserfunction, :grouptask, :cc, :ccc)"

            OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, newTaskAssignedTo.IdTask)
            OracleCommon.AddParamToCommand(command, "iduser", OracleDbType.Int64, newTaskAssignedTo.IdUser)
            ' A function id of 0 is stored as NULL, which CreateTaskAssignedToObjectFromDataReader
            ' reads back as 0.
            If newTaskAssignedTo.IdUserFunction = 0 Then
                OracleCommon.AddParamToCommand(command, "iduserfunction", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(command, "iduserfunction", OracleDbType.Int64, newTaskAssignedTo.IdUserFunction)
            End If
            OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, newTaskAssignedTo.GroupTask)
            OracleCommon.AddParamToCommand(command, "cc", OracleDbType.Varchar2, newTaskAssignedTo.CC)
            OracleCommon.AddParamToCommand(command, "cc", OracleDbType.Varchar2, newTaskAssignedTo.CCC)

            command.ExecuteNonQuery()

            If TransactionOnObject Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If TransactionOnObject Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertAssignedTo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertAssignedTo") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Retourne une liste de tâches assignées à un groupetâche (tâche principale)
    ''' </summary>
    ''' <param name="groupTask">ID du groupetâche</param>
    ''' <param name="loadAllInfos">True : charger toutes les infos afférentes à cette tâche, 
    ''' False : ne pas charger tout (par défaut)</param>
    ''' <returns>une liste de tâches (SortableBindingList(Of TaskAssignedTo)</returns>
    ''' <remarks></remarks>
    Private Function GetAssignedToListByGroup(ByVal groupTask As Long, ByVal loadAllInfos As Boolean) As SortableBindingList(Of TaskAssignedTo) Implements ITaskDAL.GetAssignedToListByGroup

        Dim assignedToList As New SortableBindingList(Of TaskAssignedTo)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Selects on the GROUPTASK column of the recipient rows, so it returns the recipients of
        ' every task in the group, CCC rows included, with no ORDER BY and so in no fixed order.
        command.CommandText = SQLFETCHTASKASSIGNEDTO & " WHERE WOFL_TASKASSIGNEDTO.GROUPTASK = :grouptask"

        OracleCommon.AddParamToCommand(command, "grouptask", OracleDbType.Int64, groupTask)

        Try
            reader = command.ExecuteReader
            Do While reader.Read
                assignedToList.Add(CreateTaskAssignedToObjectFromDataReader(reader, loadAllInfos))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAssignedToListByGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAssignedToListByGroup") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return assignedToList

    End Function

    ''' <summary>
    ''' Get tous les taches d'un user
    ''' </summary>
    ''' <param name="idUser">id du user</param>
    ''' <param name="currentUser">user en cours</param>
    ''' <param name="isAdmin">user est admin</param>
    ''' <param name="taskNumberActivate">activation de number task </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTackListOfUser(ByVal idUser As Long, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal lstIdMandataires As List(Of Long), ByVal taskNumberActivate As Boolean, ByVal loadAllTask As Boolean, ByVal dateModifDe As DateTime, ByVal dateModifA As DateTime) As SortableBindingList(Of Task) Implements ITaskDAL.GetTackListOfUser
        Dim taskList As New SortableBindingList(Of Task)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Only tasks with status 1 that are assigned to the user are read. The join with
        ' PGDOC_USAGER keeps only recipients that exist as users. DISTINCT merges rows repeated
        ' when the user is a recipient several times, and the column list follows
        ' SQLFETCHTASKOFUSER, with OBJET.IDPARENT at position 17.
        command.CommandText = "SELECT DISTINCT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, OBJET.IDPARENT FROM WOFL_TASK INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID INNER JOIN PGDOC_USAGER ON WOFL_TASKASSIGNEDTO.IDUSER = PGDOC_USAGER.ID WHERE WOFL_TASK.STATUS = 1"

        If Not loadAllTask Then
            ' Without loadAllTask, the list is limited to tasks that have a due date and were
            ' transmitted within the last six months, measured by the database clock.
            command.CommandText &= " AND WOFL_TASK.DUEDATE IS NOT NULL AND WOFL_TASK.TRANSMITTEDDATE >= ADD_MONTHS(SYSDATE, -6)"
        Else
            ' The range is applied when either bound is set, a missing one opened wide, and the
            ' To date is pushed to the last second of its day as in the search.
            If dateModifDe <> Nothing Or dateModifA <> Nothing Then

                If dateModifDe = Nothing Then dateModifDe = (New Date(1753, 1, 1))
                If dateModifA = Nothing Then dateModifA = (New Date(3000, 12, 31))

                command.CommandText &= " AND WOFL_TASK.TRANSMITTEDDATE BETWEEN :dateModifDe AND :dateModifA"

                OracleCommon.AddParamToCommand(command, "dateModifDe", OracleDbType.Date, dateModifDe)
                Dim tempToDate As New Date
                tempToDate = dateModifA.AddDays(1)
                tempToDate = tempToDate.AddSeconds(-1)
                OracleCommon.AddParamToCommand(command, "dateModifA", OracleDbType.Date, tempToDate)
            End If
        End If

        'Mandat
        If lstIdMandataires.Count > 0 Then
            ' With mandates, the condition becomes "own id OR one of the mandator ids", wrapped in
            ' parentheses so the OR stays inside the AND chain. Example: user 5 with mandates 8
            ' and 9 gives "AND (WOFL_TASKASSIGNEDTO.IDUSER = :idUser OR WOFL_TASKASSIGNEDTO.IDUSER
            ' in (8,9))".
            command.CommandText &= " AND (WOFL_TASKASSIGNEDTO.IDUSER = :idUser"

            Dim condition As String = String.Empty
            Dim idMandataireAll As New System.Text.StringBuilder
            For Each iDc In lstIdMandataires
                idMandataireAll.Append("," & iDc.ToString)
            Next
            idMandataireAll.Remove(0, 1)

            condition = " OR WOFL_TASKASSIGNEDTO.IDUSER in (" & idMandataireAll.ToString & "))"
            command.CommandText &= condition

        Else
            command.CommandText &= " AND WOFL_TASKASSIGNEDTO.IDUSER = :idUser"
        End If

        ' The :idUser parameter is added once the text is complete, because both branches use that
        ' placeholder.
        OracleCommon.AddParamToCommand(command, "idUser", OracleDbType.Int64, idUser)

        Try
            reader = command.ExecuteReader
            Do While reader.Read
                ' Built with loadAllInfosUser False, so the group and parent status checks of
                ' CreateTaskObjectFromDataReader apply to these rows; a row they drop comes back
                ' as Nothing and is left out of the list.
                Dim objTask As Task = CreateTaskObjectFromDataReader(reader, True, currentUser, isAdmin, False, taskNumberActivate, False)
                If objTask IsNot Nothing Then taskList.Add(objTask)
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListOfUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListOfUser") & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return taskList

    End Function

    Private Function CreateTaskAssignedToObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As TaskAssignedTo
        ' Reads a recipient row by position, in SQLFETCHTASKASSIGNEDTO order, and resolves its
        ' user. CChar keeps only the first character of the CC and CCC columns.
        Dim assignedTo As New TaskAssignedTo
        With assignedTo

            .IdTaskAssignedTo = objReader.GetInt64(0)
            .IdTask = objReader.GetInt64(1)
            .IdUser = objReader.GetInt64(2)
            If Not objReader.IsDBNull(3) Then .IdUserFunction = objReader.GetInt64(3)
            If Not objReader.IsDBNull(4) Then .GroupTask = objReader.GetInt64(4)
            If Not objReader.IsDBNull(5) Then .CC = CChar(BaseDAL.EncodeString(objReader.GetString(5)))
            If Not objReader.IsDBNull(6) Then .CCC = CChar(BaseDAL.EncodeString(objReader.GetString(6)))

            If loadAllInfos Then
                ' The full mode builds "Name - Function (Unit)". The function part is added only
                ' when a function id is set, the unit part only when a unit code exists, and "CC:"
                ' is put in front when CC is "1". Example: CC "1" with name N, function F and unit
                ' U gives "CC:N - F (U)".
                .User = UserData.GetUser(Me.Session, String.Empty, .IdUser, .IdUserFunction, False, True)

                If .User IsNot Nothing Then
                    If .IdUserFunction > 0 Then .FullName = .User.Nom & " - " & .User.FunctionTitle
                    If Not String.IsNullOrEmpty(.User.UnitAdminCode) Then .FullName &= " (" & .User.UnitAdminCode & ")"
                    If CStr(.CC) = "1" Then .FullName = "CC:" & .FullName
                End If
            Else
                ' The short mode still loads the user, but keeps only the plain name, without
                ' function, unit or CC marker.
                .User = UserData.GetUser(Me.Session, String.Empty, .IdUser, .IdUserFunction, False, True)
                .FullName = .User.Nom
            End If
        End With

        Return assignedTo

    End Function

    Private Function CreateTasksWithNoChildDataReader(ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As Task
        Dim objTask As New Task

        ' Reads columns by name through GetOrdinal, so it depends only on the column names of the
        ' query in GetTasksWithNoChild, not on their order. Only the fields that list needs are
        ' filled; status, dates and recipients stay at their defaults.
        With objReader

            objTask.OSession = Me.Session
            objTask.ID = .GetInt64(.GetOrdinal("IDTASK"))
            If Not .IsDBNull(.GetOrdinal("IDCONVENTION")) Then objTask.IdConvention = .GetInt64(.GetOrdinal("IDCONVENTION"))
            If Not .IsDBNull(.GetOrdinal("TASK_NUMBER")) Then objTask.TaskNumber = .GetInt64(.GetOrdinal("TASK_NUMBER"))
            If Not .IsDBNull(.GetOrdinal("RANK")) Then objTask.Rank = CInt(.GetDecimal(.GetOrdinal("RANK")))
            If Not .IsDBNull(.GetOrdinal("TITRE")) Then objTask.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("TITRE")))
            If Not .IsDBNull(.GetOrdinal("DESCRIPTION")) Then objTask.description = BaseDAL.EncodeString(.GetString(.GetOrdinal("DESCRIPTION")))
            If Not .IsDBNull(.GetOrdinal("IDPARENT")) Then objTask.IDParent = .GetInt64(.GetOrdinal("IDPARENT"))
            objTask.TaskNumberActivate = taskNumberActivate
        End With

        Return objTask

    End Function

    Private Function CheckUniteAdministrative(ByVal assignedToList As SortableBindingList(Of TaskAssignedTo), uniteSelected As String) As Boolean

        ' Returns True at the first recipient whose unit code equals any code in the
        ' comma-separated list, ignoring case and surrounding spaces. An empty recipient list
        ' returns False. Example: the list "ab, cd" matches a recipient in unit "CD".
        For Each task As TaskAssignedTo In assignedToList
            Dim xArray() As String = uniteSelected.Split(CChar(","))
            For Each ua As String In xArray
                If task.User.UnitAdminCode.Trim.ToUpper = ua.Trim.ToUpper Then
                    Return True
                End If
            Next
        Next

        Return False


    End Function


    ''' <summary>
    ''' Charge un objet Task à partir de la base de données avec TitleRefPrincipal meme si status annule
    ''' </summary>
    ''' <param name="taskID">ID de la tâche à charger</param>
    ''' <param name="loadAllInfos">True : charger toutes les infos afférentes à cette tâche, 
    ''' False : ne pas charger tout (par défaut)</param>
    ''' <param name="currentUser">l'utilisateur connecté</param>
    ''' <param name="isAdmin">l'utilisateur connecté et admin.</param>
    ''' <param name="taskNumberActivate">parmétre N° de tâche</param>
    ''' <returns>tâche chargée</returns>
    ''' <remarks></remarks>
    Private Function FetchTaskWithTitleRefPrinc(ByVal taskID As Long, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal taskNumberActivate As Boolean) As Task Implements ITaskDAL.FetchTaskWithTitleRefPrinc

        Dim objTask As Task = Nothing
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionOracle
        Me.Session.BindToTransaction(command)

        ' Loads the same row as FetchTask, with no condition on status or deletion. Recipients are
        ' always loaded without the CCC ones.
        command.CommandText = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK WHERE idtask = :idtask"

        OracleCommon.AddParamToCommand(command, "idtask", OracleDbType.Int64, taskID)

        Try
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                objTask = CreateTaskObjectFromDataReader(reader, loadAllInfos, currentUser, isAdmin, True, taskNumberActivate, False)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la tache ID #" & taskID)
            End If
        Catch ex As RecordInexistantException

            Throw
        Catch ex As Exception
            ' Errors are logged and wrapped under the name "FetchTask", so log entries from this
            ' method look like those from FetchTask.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTask") & ex.Message, ex)

        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        ' objTask is never Nothing at this point, because a missing row throws above. The title
        ' comes from the task's own principal reference. When that object is not found, the group
        ' task is loaded and its principal reference is used instead.
        Dim oObjetPrinc = GED.ObjetSysteme.GetObjet(objTask.IdRefPrincipal, objTask.OSession)
        If Not IsNothing(oObjetPrinc) Then
            objTask.TitleRefPrincipal = oObjetPrinc.Titre
        Else
            oObjetPrinc = GED.ObjetSysteme.GetObjet(Task.GetTask(objTask.GroupTask, objTask.OSession).IdRefPrincipal, objTask.OSession)
            If Not IsNothing(oObjetPrinc) Then
                objTask.TitleRefPrincipal = oObjetPrinc.Titre
            End If
        End If

        Return objTask


    End Function

End Class
