' Loads and stores workflow tasks (WOFL_TASK) and their assignments (WOFL_TASKASSIGNEDTO) on SQL
' Server, on top of the OBJET-level persistence inherited from MssqlObjetDAL. Reads run SELECTs
' with a fixed column order. A Create...FromDataReader builder turns each row into a Task and
' often calls FetchTask, GetAssignedToList, UserData or TaskType again, so one row can cost
' several queries. Search lists get their WHERE text from GetCommandWithCriterias or its EVDAVEL
' twin, and the late-task builders return Nothing for rows to drop. Writes open a transaction only
' when the session has none, and every command built here runs on the session connection.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades


''' <summary>
''' Holds no state of its own beyond the shared logger. Each method reaches the database through the
''' base class Session, reading its connection and binding to its transaction on every call, so one
''' instance follows whatever transaction the session has at that moment.
''' </summary>
Public Class MssqlTaskDAL
    Inherits MssqlObjetDAL
    Implements ITaskDAL

#Region "Constantes"

    ''' <summary>
    ''' Format string for wrapped errors: {0} takes the method name and callers append the inner
    ''' message. For example, String.Format(ERRORMESSAGE, "UpdateTask") &amp; ex.Message reads
    ''' "...execute the 'UpdateTask' command on the Mssql data source: " followed by that message.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order fixes the ordinals used by the row builders: 0 IDTASK through 15
    ''' IDREFPRINCIPAL, 16 TASK_NUMBER, 17 POSTPONEMENTASKED, 18 POSTPONEMENTASKEDBY. Rows from it
    ''' must go to CreateTaskObjectFromDataReader with loadAllInfosUser True, which reads 17 and 18
    ''' as the postponement pair. The SELECT has no join, so a filter on OBJET columns needs that
    ''' join appended first, as GetCommandWithCriterias does.
    ''' </summary>
    Const SQLFETCHTASK As String = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY FROM WOFL_TASK"
    ''' <summary>
    ''' This list has OBJET.IDPARENT at ordinal 19, after both postponement columns.
    ''' CreateLateTaskObjectFromDataReaderEVDAVEL reads ordinal 19, so it only works with commands
    ''' built by GetCommandWithCriteriasEVDAVEL, which appends the OBJET join this SELECT needs.
    ''' </summary>
    Const SQLFETCHTASKMEES As String = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY, OBJET.IDPARENT FROM WOFL_TASK"
    ''' <summary>
    ''' The first 17 columns match SQLFETCHTASK, but ordinal 17 is OBJET.IDPARENT and there are no
    ''' postponement columns, so its rows must go to CreateTaskObjectFromDataReader with
    ''' loadAllInfosUser False. DISTINCT merges the identical rows produced when a task is reached
    ''' through more than one WOFL_TASKASSIGNEDTO row, for example when it is assigned both to the
    ''' user and to a delegate. The SELECT names OBJET, so the caller must add that join.
    ''' </summary>
    Const SQLFETCHTASKOFUSER As String = "SELECT DISTINCT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, OBJET.IDPARENT FROM WOFL_TASK"
    ''' <summary>
    ''' Ordinals 0 to 6 here are read by position in CreateTaskAssignedToObjectFromDataReader, so
    ''' adding or moving a column changes what each GetInt64 and GetString call there reads.
    ''' </summary>
    Const SQLFETCHTASKASSIGNEDTO As String = "SELECT IDTASKASSIGNEDTO, IDTASK, IDUSER, IDUSERFUNCTION, GROUPTASK, CC, CCC FROM WOFL_TASKASSIGNEDTO"

#End Region

#Region "Propriétés privées"

    ''' <summary>
    ''' Shared, so all instances write to the same logger, which is created once when the class is
    ''' first used.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    Private ReadOnly Property ConnexionMssql() As SqlConnection
        Get
            ' Session.Connection is cast, not converted: a session holding any other connection
            ' type makes every query in this class throw InvalidCastException.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Retourne un objet tache à partir d'un dataReader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Créé le 14/11/06
    ''' </remarks>
    Private Function CreateTaskWebPartFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal loadAllInfosUser As Boolean, ByVal taskNumberActivate As Boolean) As Task
        ' Reads ordinals 0 to 17 with 17 taken as IDParent, which is the SQLFETCHTASKOFUSER
        ' layout. With loadAllInfos it also fills the assignees (CCC entries left out) and the
        ' author. Unlike CreateTaskObjectFromDataReader, it never loads the task type, group task,
        ' lock or event data, and it never returns Nothing.
        Dim objTask As New Task

        ' traitement du datareader
        With objReader
            objTask.OSession = Session
            ' IDTASK and IDTASKTYPE are read without a DBNull test, so those columns must hold
            ' values; GetInt64 throws on NULL.
            objTask.ID = .GetInt64(0)
            ' RANK, STATUS and PRORITY are read with GetDecimal, which accepts only a decimal or
            ' numeric column; SqlDataReader's typed getters do not convert, so an int column type
            ' would make these reads throw.
            If Not .IsDBNull(1) Then objTask.Rank = .GetDecimal(1)
            objTask.IdTaskType = .GetInt64(2)
            If Not .IsDBNull(3) Then objTask.AuthorId = .GetInt64(3)
            ' The decimal status becomes a Task.StatusType through CType, so a stored 2 becomes
            ' the member whose value is 2. A NULL status leaves the Task's default.
            If Not .IsDBNull(4) Then objTask.Status = CType(.GetDecimal(4), Task.StatusType)
            If Not .IsDBNull(5) Then objTask.Priority = .GetDecimal(5)
            If Not .IsDBNull(6) Then objTask.TransmittedDate = .GetDateTime(6)
            If Not .IsDBNull(7) Then objTask.DueDate = .GetDateTime(7)
            If Not .IsDBNull(8) Then objTask.PostPonementDate = .GetDateTime(8)
            ' Text columns pass through EncodeString before reaching the Task; REMARK below is
            ' treated the same way.
            If Not .IsDBNull(9) Then objTask.PostPonementReason = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objTask.CompletedDate = .GetDateTime(10)
            If Not .IsDBNull(11) Then objTask.Remark = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objTask.AuthorUserFctId = .GetInt64(12)
            If Not .IsDBNull(13) Then objTask.IdTaskModel = .GetInt64(13)
            If Not .IsDBNull(14) Then objTask.GroupTask = .GetInt64(14)
            If Not .IsDBNull(15) Then objTask.IdRefPrincipal = .GetInt64(15)
            If Not .IsDBNull(16) Then objTask.TaskNumber = .GetInt64(16)
            ' Ordinal 17 is read as IDParent here, which matches SQLFETCHTASKOFUSER but not
            ' SQLFETCHTASK, where 17 is POSTPONEMENTASKED.
            If Not .IsDBNull(17) Then objTask.IDParent = .GetInt64(17)
        End With

        ' renvoi le résultat
        If loadAllInfos Then

            ' charge la liste des assignedTO
            objTask.AssignedToList = GetAssignedToList(objTask.ID, loadAllInfosUser, False)

            ' charge l'auteur
            If objTask.AuthorId > 0 Then
                ' A NULL AUTHORID leaves AuthorId at 0 and skips this lookup, so AuthorUser and
                ' AuthorName stay unset.
                objTask.AuthorUser = UserData.GetUser(Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

                ' retrouve le titre de l'auteur
                If objTask.AuthorUser IsNot Nothing Then
                    ' AuthorName is Nom, " - ", FunctionTitle, then " (code)" when a unit code
                    ' exists: Nom N, title T and code C give "N - T (C)". With no function id the
                    ' first part is skipped and only the unit suffix is appended to whatever
                    ' AuthorName held.
                    If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                    If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName += " (" & objTask.AuthorUser.UnitAdminCode & ")"
                End If

            End If

        End If

        Return objTask

    End Function

    ''' <summary>
    ''' Retourne un objet tache à partir d'un dataReader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateTaskObjectFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal loadAllInfosUser As Boolean, ByVal taskNumberActivate As Boolean, ByVal loadCCCuser As Boolean) As Task
        ' Builds a Task from the current row, with loadAllInfosUser choosing both the column
        ' layout and the extra work. True suits SQLFETCHTASK-style lists, where 17 and 18 are the
        ' postponement pair, and only looks up the group task's number. False suits
        ' SQLFETCHTASKOFUSER, where 17 is IDParent, and applies the closed-group filter.
        ' loadAllInfos then adds OBJET fields, assignees, author, type title, lock and email
        ' flags. Group lookups call FetchTask, which re-enters this method with loadAllInfosUser
        ' True.
        Dim objTask As New Task

        ' traitement du datareader
        With objReader
            objTask.OSession = Session
            objTask.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objTask.Rank = .GetDecimal(1)
            objTask.IdTaskType = .GetInt64(2)
            If Not .IsDBNull(3) Then objTask.AuthorId = .GetInt64(3)
            If Not .IsDBNull(4) Then objTask.Status = CType(.GetDecimal(4), Task.StatusType)
            If Not .IsDBNull(5) Then objTask.Priority = .GetDecimal(5)
            If Not .IsDBNull(6) Then objTask.TransmittedDate = .GetDateTime(6)
            If Not .IsDBNull(7) Then objTask.DueDate = .GetDateTime(7)
            If Not .IsDBNull(8) Then objTask.PostPonementDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then objTask.PostPonementReason = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objTask.CompletedDate = .GetDateTime(10)
            If Not .IsDBNull(11) Then objTask.Remark = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objTask.AuthorUserFctId = .GetInt64(12)
            If Not .IsDBNull(13) Then objTask.IdTaskModel = .GetInt64(13)
            If Not .IsDBNull(14) Then objTask.GroupTask = .GetInt64(14)
            If Not .IsDBNull(15) Then objTask.IdRefPrincipal = .GetInt64(15)
            ' TASK_NUMBER at ordinal 16 exists in both layouts; from ordinal 17 on the two layouts
            ' differ.
            If Not .IsDBNull(16) Then objTask.TaskNumber = .GetInt64(16)
            ' Layout switch. With loadAllInfosUser False, ordinal 17 is IDParent and ordinal 18
            ' does not exist. A mismatched flag makes GetString or GetInt64 hit the wrong column
            ' type, or ordinal 18 fall out of range, and the read throws.
            If Not loadAllInfosUser Then
                If Not .IsDBNull(17) Then objTask.IDParent = .GetInt64(17)
            Else
                ' POSTPONEMENTASKED is a character flag turned into a Boolean by
                ' SetBooleanFromChar; InsertTask and UpdateTask write it with GetCharFromBoolean.
                If Not .IsDBNull(17) Then objTask.PostponementAsked = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(17)))
                If Not .IsDBNull(18) Then objTask.PostponementAskedBy = .GetInt64(18)
            End If
        End With

        ' This branch runs only for the per-user list (loadAllInfosUser False). It returns Nothing
        ' for any task whose group task is Completed, Cancelled or Destroyed, unless the task type
        ' level is 1. At level 3 the same rule also applies to the direct parent. Every caller on
        ' this path can therefore receive Nothing for a row.
        If Not loadAllInfosUser Then
            ' retrouve le titre du type de tache depuis son ID
            Dim taskTypeId As Int64 = objTask.IdTaskType
            ' The task type is dereferenced at once, so every IdTaskType reaching this branch must
            ' resolve to a TaskType.
            Dim oTaskType As TaskType = TaskType.GetTaskType(Session, taskTypeId)
            objTask.TitleTaskType = oTaskType.Titre
            ' TaskLLevel drives the closing rules below: level 1 is exempt, any other level checks
            ' the group, and level 3 also checks the direct parent.
            objTask.TaskLLevel = oTaskType.LLevel

            ' GroupTask 0 (a NULL column) skips every group check, so an ungrouped task is kept on
            ' this path.
            If objTask.GroupTask > 0 Then
                ' A group ID with no WOFL_TASK row makes FetchTask throw RecordInexistantException
                ' instead of returning Nothing, which ends the caller's read loop with a
                ' DALException.
                Dim oGroupTask As Task = FetchTask(objTask.GroupTask, isAdmin, currentUser, True, taskNumberActivate, False)
                If oGroupTask IsNot Nothing Then
                    ' GroupTaskNumber is filled only when numbering is on; otherwise it keeps its
                    ' default.
                    If taskNumberActivate Then
                        objTask.GroupTaskNumber = oGroupTask.GetTaskNumber()
                    End If

                    ' Level-1 tasks are kept whatever their group's status. For example, a level-2
                    ' task in a Cancelled group returns Nothing, while a level-1 task in the same
                    ' group is returned.
                    If objTask.TaskLLevel <> 1 Then

                        If oGroupTask.Status = Task.StatusType.Completed OrElse oGroupTask.Status = Task.StatusType.Cancelled OrElse oGroupTask.Status = Task.StatusType.Destroyed Then
                            ' Nothing is returned instead of throwing, so callers on this path
                            ' must skip Nothing entries.
                            objTask = Nothing
                            Return Nothing
                        End If

                        ' Level 3 adds a second test on the direct parent; the group test above
                        ' has already passed by this point.
                        If objTask.TaskLLevel = 3 Then
                            If objTask.IDParent > 0 Then
                                ' Same nested FetchTask as for the group. An IDParent that has no
                                ' WOFL_TASK row throws RecordInexistantException rather than
                                ' returning Nothing.
                                Dim objParent As Task = FetchTask(objTask.IDParent, isAdmin, currentUser, True, taskNumberActivate, False)

                                ' A parent that is Completed, Cancelled or Destroyed drops the
                                ' task; any other parent status, or an IDParent of 0, keeps it.
                                If objParent IsNot Nothing Then
                                    If objParent.Status = Task.StatusType.Completed OrElse objParent.Status = Task.StatusType.Cancelled OrElse objParent.Status = Task.StatusType.Destroyed Then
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
            ' With loadAllInfosUser True no row is ever dropped. The branch only fills
            ' GroupTaskNumber, and only when numbering is on.
            If taskNumberActivate Then
                ' FetchTask runs only for a group other than the task itself. When the task is its
                ' own group or has none, no nested fetch happens, so re-entry through FetchTask
                ' stops at such a task.
                If objTask.GroupTask > 0 AndAlso objTask.ID <> objTask.GroupTask Then
                    Dim groupeTask As Task = FetchTask(objTask.GroupTask, isAdmin, currentUser, True, taskNumberActivate, False)
                    If groupeTask IsNot Nothing Then
                        objTask.GroupTaskNumber = groupeTask.GetTaskNumber()
                    End If
                Else
                    ' A task that is its own group, or has none, takes its own GetTaskNumber as
                    ' GroupTaskNumber, with no further query.
                    objTask.GroupTaskNumber = objTask.GetTaskNumber
                End If
            End If
        End If


        ' Stored on the returned Task for both layouts, after any Nothing return above.
        objTask.TaskNumberActivate = taskNumberActivate

        ' Full load: OBJET fields through FetchObjet, assignees through GetAssignedToList (CCC
        ' entries only when loadCCCuser), the author, the type title, the group lock and the email
        ' flag. Each is a separate query, so list methods passing True run all of them for every
        ' row.
        If loadAllInfos Then

            ' retrouve les proprietes de Objet
            FetchObjet(objTask)

            ' charge la liste des assignedTO
            objTask.AssignedToList = GetAssignedToList(objTask.ID, loadAllInfosUser, loadCCCuser)

            ' charge l'auteur
            If objTask.AuthorId > 0 Then
                ' Same author rule and AuthorName format as in CreateTaskWebPartFromDataReader.
                objTask.AuthorUser = UserData.GetUser(Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

                ' retrouve le titre de l'auteur
                If objTask.AuthorUser IsNot Nothing Then
                    If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                    If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName += " (" & objTask.AuthorUser.UnitAdminCode & ")"
                End If

            End If

            ' retrouve le libellé de la tache depuis son ID
            objTask.TitleTaskType = TaskType.GetTaskType(Session, objTask.IdTaskType).Titre

            'Vérifie si un objet est verrouillé
            Dim oObjetVerrou As ObjetVerrou

            ' The lock is looked up by GroupTask, not by the task ID, so every task of one group
            ' reports the same IsTaskLocked. With GroupTask 0, the lookup is made for ID 0.
            oObjetVerrou = CType(GEDEntite.DALFactory.GetDAL(Session, "ObjetVerrou"), IObjetVerrouDAL).IsObjetLocked(objTask.GroupTask)

            If oObjetVerrou IsNot Nothing Then
                objTask.IsTaskLocked = True
                ' IsTaskLockedByUser ends True in three cases: the lock holder is currentUser, the
                ' caller is an admin, or nothing is locked. Only a lock held by another user, with
                ' a non-admin caller, makes it False.
                If oObjetVerrou.VerrouillePar = currentUser OrElse isAdmin = True Then
                    objTask.IsTaskLockedByUser = True
                Else
                    objTask.IsTaskLockedByUser = False
                End If
            Else
                objTask.IsTaskLocked = False
                objTask.IsTaskLockedByUser = True
            End If

            'Vérifie si un email a été envoyé
            If GEDObjet.GetListeEvenement(objTask.ID, 12, -1).Count > 0 Then
                ' IsEmailSend is True when GEDObjet.GetListeEvenement returns at least one entry
                ' for this task with the arguments 12 and -1; an empty list leaves it False.
                objTask.IsEmailSend = True
            Else
                objTask.IsEmailSend = False
            End If
        End If

        ' renvoi le résultat
        Return objTask
    End Function

    ''' <summary>
    ''' Retourne un objet tache en retard à partir d'un dataReader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <param name="referenceDate">la date de réference à utiliser.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateLateTaskObjectFromDataReader(ByRef objReader As SqlDataReader,
                                                        ByVal currentUser As String,
                                                        ByVal isAdmin As Boolean,
                                                        ByVal idModelMetadata As Long,
                                                        ByVal unitAdmList As String,
                                                        ByVal hasCompletedStatus As Boolean,
                                                        ByVal referenceDate As Date,
                                                        ByVal taskNumberActivate As Boolean) As Task
        ' Returns this row's Task only when it is late, otherwise Nothing. The expected date is
        ' CompletedDate for a completed task and referenceDate otherwise. The deadline is the
        ' idModelMetadata value when present, else PostPonementDate, else DueDate. A task is late
        ' when the expected day falls after the deadline day. For example, an open task with
        ' referenceDate day 10 and DueDate day 8 is late, but with PostPonementDate day 12 it is
        ' not.
        Dim objTask As New Task

        ' traitement du datareader
        With objReader
            objTask.OSession = Session
            objTask.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objTask.Rank = .GetDecimal(1)
            objTask.IdTaskType = .GetInt64(2)
            If Not .IsDBNull(3) Then objTask.AuthorId = .GetInt64(3)
            If Not .IsDBNull(4) Then objTask.Status = CType(.GetDecimal(4), Task.StatusType)
            If Not .IsDBNull(5) Then objTask.Priority = .GetDecimal(5)
            If Not .IsDBNull(6) Then objTask.TransmittedDate = .GetDateTime(6)
            If Not .IsDBNull(7) Then objTask.DueDate = .GetDateTime(7)
            If Not .IsDBNull(8) Then objTask.PostPonementDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then objTask.PostPonementReason = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objTask.CompletedDate = .GetDateTime(10)
            If Not .IsDBNull(11) Then objTask.Remark = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objTask.AuthorUserFctId = .GetInt64(12)
            If Not .IsDBNull(13) Then objTask.IdTaskModel = .GetInt64(13)
            If Not .IsDBNull(14) Then objTask.GroupTask = .GetInt64(14)
            ' Ordinals 16 and above are not read, so TaskNumber, IDParent and the postponement
            ' pair are not set from this row; only the first 16 columns of SQLFETCHTASK are
            ' needed.
            If Not .IsDBNull(15) Then objTask.IdRefPrincipal = .GetInt64(15)
        End With

        ' FetchObjet then fills the OBJET-side properties. It runs before any filtering, so even
        ' rows dropped below cost that query.
        objTask.TaskNumberActivate = taskNumberActivate

        ' retrouve les proprietes de Objet
        FetchObjet(objTask)

        ' date attendue
        Dim expectedDate As DateTime = DateTime.MinValue

        ' date de réception
        Dim receptionDate As DateTime = DateTime.MinValue

        ' isComplete records only the Completed status. It later lets a completed task fall back
        ' to its postponement or due date when its metadata date is missing.
        Dim isComplete As Boolean = False

        ' A completed task is judged by when it was finished and an open one by referenceDate. A
        ' Completed task with a NULL COMPLETEDDATE gets MinValue here and is then always dropped,
        ' since MinValue's day never comes after a deadline.
        If objTask.Status = Task.StatusType.Completed Then
            expectedDate = objTask.CompletedDate
            isComplete = True
        Else
            expectedDate = referenceDate
        End If

        ' verifie si la date de référence est définie
        Dim refDateDefined As Boolean = False
        ' An idModelMetadata of 0 or less means no metadata deadline: the lookup is skipped and
        ' refDateDefined stays False.
        If idModelMetadata > 0 Then

            ' Lists every metadata instance attached to this task, costing one query per row.
            Dim oInstanceMetaList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(Session, objTask.ID)

            For Each omet As InstanceMetadonnee In oInstanceMetaList
                ' Only instances of the requested metadata model count, and refDateDefined is set
                ' even when the value is empty.
                If omet.IDModeleMetadonnee = idModelMetadata Then
                    refDateDefined = True
                    ' An empty value keeps the scan going in case a later instance of the same
                    ' model has one. The first non-empty value ends the loop whether or not it
                    ' converts.
                    If Not String.IsNullOrEmpty(omet.Valeur) Then
                        Try
                            ' Implicit String-to-Date conversion with the current culture. Text
                            ' that does not parse throws, the exception is swallowed, and
                            ' receptionDate stays at MinValue, so the task is then treated as
                            ' having no metadata date.
                            receptionDate = omet.Valeur

                        Catch ex As Exception
                            ' nop
                        End Try
                        Exit For
                    End If
                End If

            Next

        End If

        ' An open task whose metadata model is present but holds no usable date is dropped. A
        ' completed task in the same case falls through to the postponement or due-date fallback,
        ' and a task with no instance of the model is never dropped here.
        If (receptionDate = Date.MinValue AndAlso refDateDefined <> False) AndAlso isComplete <> True Then
            objTask = Nothing
            Return Nothing
        End If

        ' Fallback order: PostPonementDate wins over DueDate, so a task due day 5 and postponed to
        ' day 9 has a deadline of day 9.
        If receptionDate = Date.MinValue Then
            If objTask.PostPonementDate <> Date.MinValue Then
                receptionDate = objTask.PostPonementDate
            ElseIf objTask.DueDate <> Date.MinValue Then
                receptionDate = objTask.DueDate
            End If
            ' ReceptionDate stays MinValue when the deadline came from the fallback and holds a
            ' value only for a metadata date, so the result tells the two origins apart.
            objTask.ReceptionDate = Date.MinValue
        Else
            objTask.ReceptionDate = receptionDate
        End If

        ' Compared by calendar day, with the time ignored: expected day 12 against deadline day 12
        ' counts as on time and is dropped, while day 13 is late and kept. A task with no deadline
        ' at all is also dropped.
        If receptionDate = Date.MinValue OrElse expectedDate.Date <= receptionDate.Date Then
            objTask = Nothing
            Return Nothing
        End If

        ' charge la liste des assignedTO
        objTask.AssignedToList = GetAssignedToList(objTask.ID, True, False)

        ' The assignees were just loaded with full user info and without CCC entries, which is
        ' what CheckUniteAdministrative reads. The task is kept only if one of them has a listed
        ' unit code; an empty unitAdmList keeps every task.
        If Not String.IsNullOrEmpty(unitAdmList) Then
            If Not CheckUniteAdministrative(objTask.AssignedToList, unitAdmList) Then
                objTask = Nothing
                Return Nothing
            End If
        End If

        ' charge l'auteur
        If objTask.AuthorId > 0 Then
            ' Author handling matches the other builders and runs only for rows that passed the
            ' date and unit tests.
            objTask.AuthorUser = UserData.GetUser(Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

            ' retrouve le titre de l'auteur
            If objTask.AuthorUser IsNot Nothing Then
                If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName += " (" & objTask.AuthorUser.UnitAdminCode & ")"
            End If

        End If

        ' The type title and level are read after filtering; the level is needed for the group
        ' test below and for the callers' level-1 expansion.
        Dim oTaskType As TaskType = TaskType.GetTaskType(Session, objTask.IdTaskType)
        ' retrouve le titre du type de tache
        objTask.TitleTaskType = oTaskType.Titre
        objTask.TaskLLevel = oTaskType.LLevel

        If objTask.GroupTask > 0 Then

            ' The group task is fetched with loadAllInfos True, which fills its OBJET title,
            ' description, assignees and author for copying below. A missing group row throws
            ' RecordInexistantException, which the calling list method wraps in DALException.
            Dim oGroupTask As Task = FetchTask(objTask.GroupTask, True, currentUser, isAdmin, taskNumberActivate, False)

            If oGroupTask IsNot Nothing Then
                ' A task below level 1 whose group task is Completed is left out, unless the
                ' status filter includes completed tasks (an empty list counts as including them).
                If objTask.TaskLLevel <> 1 AndAlso oGroupTask.Status = Task.StatusType.Completed AndAlso Not hasCompletedStatus Then
                    objTask = Nothing
                    Return Nothing
                End If
                ' Group fields are copied onto the row so a list can show the group beside each
                ' task.
                objTask.GroupTaskTitre = oGroupTask.Titre
                ' A second TaskType lookup, this time for the group's own type.
                objTask.GroupTaskTitleType = TaskType.GetTaskType(Session, oGroupTask.IdTaskType).Titre
                objTask.GroupTaskDescription = oGroupTask.description
                objTask.GroupTaskAssignedToList = oGroupTask.AssignedToList
                objTask.GroupTaskAuthorName = oGroupTask.AuthorName
                ' GroupTaskNumber is set here whether or not numbering is active, unlike in
                ' CreateTaskObjectFromDataReader.
                objTask.GroupTaskNumber = oGroupTask.GetTaskNumber()
                ' CreerLe is copied only when it is set; otherwise GroupTaskCreatedDate keeps its
                ' default.
                If oGroupTask.CreerLe <> Date.MinValue Then objTask.GroupTaskCreatedDate = oGroupTask.CreerLe
            End If
        End If

        Return objTask
    End Function

    ''' <summary>
    ''' Retourne un objet tache en retard à partir d'un dataReader pour EVDAVEL
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <param name="referenceDate">la date de réference à utiliser.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Nouvelle version de la méthode existante adaptée pour la EVDAVEL
    ''' </remarks>
    Private Function CreateLateTaskObjectFromDataReaderEVDAVEL(ByRef objReader As SqlDataReader,
                                                        ByVal currentUser As String,
                                                        ByVal isAdmin As Boolean,
                                                        ByVal idModelMetadata As Long,
                                                        ByVal unitAdmList As String,
                                                        ByVal hasCompletedStatus As Boolean,
                                                        ByVal referenceDate As Date,
                                                        ByVal taskNumberActivate As Boolean) As Task
        ' Same late-task rules as CreateLateTaskObjectFromDataReader. The only difference is that
        ' IDParent is loaded, which GetLateTasksListByEVDAVEL needs to split command rows from
        ' action rows.
        Dim objTask As New Task

        ' traitement du datareader
        With objReader
            objTask.OSession = Session
            objTask.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objTask.Rank = .GetDecimal(1)
            objTask.IdTaskType = .GetInt64(2)
            If Not .IsDBNull(3) Then objTask.AuthorId = .GetInt64(3)
            If Not .IsDBNull(4) Then objTask.Status = CType(.GetDecimal(4), Task.StatusType)
            If Not .IsDBNull(5) Then objTask.Priority = .GetDecimal(5)
            If Not .IsDBNull(6) Then objTask.TransmittedDate = .GetDateTime(6)
            If Not .IsDBNull(7) Then objTask.DueDate = .GetDateTime(7)
            If Not .IsDBNull(8) Then objTask.PostPonementDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then objTask.PostPonementReason = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objTask.CompletedDate = .GetDateTime(10)
            If Not .IsDBNull(11) Then objTask.Remark = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objTask.AuthorUserFctId = .GetInt64(12)
            If Not .IsDBNull(13) Then objTask.IdTaskModel = .GetInt64(13)
            If Not .IsDBNull(14) Then objTask.GroupTask = .GetInt64(14)
            If Not .IsDBNull(15) Then objTask.IdRefPrincipal = .GetInt64(15)
            ' A NULL parent leaves IDParent at 0. GetLateTasksListByEVDAVEL then adds the row only
            ' when GroupTask is also 0, since a zero-parent action row is never added.
            If Not .IsDBNull(19) Then objTask.IDParent = .GetInt64(19)
        End With

        ' As in the other late builder, ordinals 16 to 18 are skipped, so TaskNumber and the
        ' postponement pair stay unset.
        objTask.TaskNumberActivate = taskNumberActivate

        ' retrouve les proprietes de Objet
        FetchObjet(objTask)

        ' date attendue
        Dim expectedDate As DateTime = DateTime.MinValue

        ' date de réception
        Dim receptionDate As DateTime = DateTime.MinValue

        Dim isComplete As Boolean = False

        ' Same expected-date rule as before: the completion date for Completed tasks and
        ' referenceDate otherwise.
        If objTask.Status = Task.StatusType.Completed Then
            expectedDate = objTask.CompletedDate
            isComplete = True
        Else
            expectedDate = referenceDate
        End If

        ' verifie si la date de référence est définie
        Dim refDateDefined As Boolean = False
        ' Same metadata deadline lookup. When idModelMetadata is set, each row costs one more
        ' query.
        If idModelMetadata > 0 Then
            Dim oInstanceMetaList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(Session, objTask.ID)

            For Each omet As InstanceMetadonnee In oInstanceMetaList
                If omet.IDModeleMetadonnee = idModelMetadata Then
                    refDateDefined = True
                    If Not String.IsNullOrEmpty(omet.Valeur) Then
                        Try
                            receptionDate = omet.Valeur
                        Catch ex As Exception
                            ' nop
                        End Try
                        Exit For
                    End If
                End If

            Next

        End If

        ' For example, an open task whose metadata field exists but is blank is dropped here, even
        ' if its DueDate has long passed.
        If (receptionDate = Date.MinValue AndAlso refDateDefined <> False) AndAlso isComplete <> True Then
            objTask = Nothing
            Return Nothing
        End If

        If receptionDate = Date.MinValue Then
            If objTask.PostPonementDate <> Date.MinValue Then
                receptionDate = objTask.PostPonementDate
            ElseIf objTask.DueDate <> Date.MinValue Then
                receptionDate = objTask.DueDate
            End If
            objTask.ReceptionDate = Date.MinValue
        Else
            objTask.ReceptionDate = receptionDate
        End If

        ' For example, referenceDate day 20 against a metadata deadline of day 15 is late and
        ' kept, while the same task completed on day 14 is on time and dropped.
        If receptionDate = Date.MinValue OrElse expectedDate.Date <= receptionDate.Date Then
            objTask = Nothing
            Return Nothing
        End If

        ' charge la liste des assignedTO
        objTask.AssignedToList = GetAssignedToList(objTask.ID, True, False)

        ' GetLateTasksListByEVDAVEL passes String.Empty to the SQL builder, so this assignee check
        ' is the only unit filter on that path.
        If Not String.IsNullOrEmpty(unitAdmList) Then
            If Not CheckUniteAdministrative(objTask.AssignedToList, unitAdmList) Then
                objTask = Nothing
                Return Nothing
            End If
        End If

        ' charge l'auteur
        If objTask.AuthorId > 0 Then
            objTask.AuthorUser = UserData.GetUser(Session, String.Empty, objTask.AuthorId, objTask.AuthorUserFctId, False, True)

            ' retrouve le titre de l'auteur
            If objTask.AuthorUser IsNot Nothing Then
                If objTask.AuthorUserFctId > 0 Then objTask.AuthorName = objTask.AuthorUser.Nom & " - " & objTask.AuthorUser.FunctionTitle
                If Not String.IsNullOrEmpty(objTask.AuthorUser.UnitAdminCode) Then objTask.AuthorName += " (" & objTask.AuthorUser.UnitAdminCode & ")"
            End If

        End If

        Dim oTaskType As TaskType = TaskType.GetTaskType(Session, objTask.IdTaskType)
        ' retrouve le titre du type de tache
        objTask.TitleTaskType = oTaskType.Titre
        objTask.TaskLLevel = oTaskType.LLevel

        If objTask.GroupTask > 0 Then

            ' A missing group row throws here too. GetLateTasksListByEVDAVEL later loads the group
            ' again with Task.GetTask to read its principal reference.
            Dim oGroupTask As Task = FetchTask(objTask.GroupTask, True, currentUser, isAdmin, taskNumberActivate, False)

            If oGroupTask IsNot Nothing Then
                ' A non-level-1 task whose group is Completed is dropped unless completed tasks
                ' were requested, the same rule as in the other late builder.
                If objTask.TaskLLevel <> 1 AndAlso oGroupTask.Status = Task.StatusType.Completed AndAlso Not hasCompletedStatus Then
                    objTask = Nothing
                    Return Nothing
                End If
                objTask.GroupTaskTitre = oGroupTask.Titre
                objTask.GroupTaskTitleType = TaskType.GetTaskType(Session, oGroupTask.IdTaskType).Titre
                objTask.GroupTaskDescription = oGroupTask.description
                objTask.GroupTaskAssignedToList = oGroupTask.AssignedToList
                objTask.GroupTaskAuthorName = oGroupTask.AuthorName
                objTask.GroupTaskNumber = oGroupTask.GetTaskNumber()
                If oGroupTask.CreerLe <> Date.MinValue Then objTask.GroupTaskCreatedDate = oGroupTask.CreerLe
            End If
        End If

        Return objTask
    End Function
#End Region

#Region "Méthodes de type [Delete]"

    ''' <summary>
    ''' Soft delete through the base DeleteObjet. No transaction is opened here, so it runs in
    ''' whatever transaction the session holds. A DALException passes through unchanged; any other
    ''' exception is logged and wrapped once.
    ''' </summary>
    Sub DeleteTask(ByVal obj As GEDObjet) Implements ITaskDAL.DeleteTask

        Try

            ' appel la méthode générique de suppression
            Me.DeleteObjet(obj)

        Catch DALex As DALException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTask") & ex.Message, ex)

        End Try

    End Sub

    Sub DeleteTaskPermanently(ByVal obj As GEDObjet) Implements ITaskDAL.DeleteTaskPermanently

        ' useTransaction records whether this call began the transaction. Only then does it commit
        ' or roll back, leaving a caller's transaction to the caller.
        Dim useTransaction As Boolean

        ' demarre la gestion de transaction
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' supprime l'ObjetRef
            Dim obRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            ' Only Item(0) of the ObjetRef list for this ID is deleted and any further entries
            ' stay; an empty or Nothing list skips the step.
            If obRefList IsNot Nothing AndAlso obRefList.Count > 0 Then
                Dim objetRef As ObjetRef = obRefList.Item(0)
                If objetRef IsNot Nothing Then
                    objetRef.Delete(Session)
                End If
            End If

            ' appel la méthode générique de suppression
            Me.DeleteObjetPermanently(obj)

            ' The deletion event is logged with the same Session after the rows are removed and
            ' before the commit.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GEDEntiteTypes.Tache, obj.Titre, Session)

            ' commite la transaction si on a démarré son comptage
            If useTransaction Then Session.CommitTransaction()
        Catch ex As Exception

            ' Every exception, DALException included, is logged and wrapped here, unlike in
            ' DeleteTask.
            If useTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskPermanently") & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Restores the object, then, for a top-level object only, every other task of its group and
    ''' possibly the main document. No transaction is opened here, so the restores run in the
    ''' session's current one, if any.
    ''' </summary>
    Sub RestoreTask(ByVal obj As GEDObjet) Implements ITaskDAL.RestoreTask

        ' Stays 0 unless the restored object itself appears in its group list, in which case it
        ' takes that row's IdRefPrincipal.
        Dim groupTaskId As Int64

        Try

            ' appel la méthode générique de restauration
            Me.RestoreObjet(obj)

            ' IDParent 0 marks a top-level object; restoring a child task does not cascade to its
            ' siblings.
            If obj.IDParent = 0 Then
                ' Récupération des tâches qui ont le groupTask qu'on restaure
                Dim subTasks As SortableBindingList(Of Task) = Task.GetTaskListByGroup(Session, obj.ID, False, True, String.Empty)

                Dim subTask As Task
                For Each subTask In subTasks
                    ' The restored object is in its own group list. It is not restored again,
                    ' since RestoreObjet already ran, but its principal reference is kept.
                    If subTask.ID = obj.ID Then
                        groupTaskId = subTask.IdRefPrincipal
                    Else
                        ' Each other member is restored through a plain GEDObjet load, whatever
                        ' its current state.
                        Dim deletedObjet As GEDObjet = ObjetSysteme.GetObjetSimple(subTask.ID, Session)
                        deletedObjet.Restore(Session)
                    End If
                Next
                ' The main document is restored only when the convention's parameters enable
                ' IsValidMainDocTask and the kept reference ID is non-zero.
                If Parametres.GetParameters(Session, obj.IdConvention).IsValidMainDocTask Then
                    If groupTaskId > 0 Then
                        Dim deletedObjet As GEDObjet = ObjetSysteme.GetObjetSimple(groupTaskId, Session)
                        deletedObjet.Restore(Session)
                    End If
                End If
            End If

        Catch ex As Exception

            ' Every failure, including a DALException from RestoreObjet, is logged and wrapped.
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreTask") & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Méthodes de type [Fetch]"

    ''' <summary>
    ''' Retourne un objet tache à partir de son ID
    ''' </summary>
    ''' <param name="taskID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Modifié le 31/05/06
    ''' - conversion du date_completion nulle en DateTime.MinValue
    ''' </remarks>
    Function FetchTask(ByVal taskID As Int64, ByVal loadAllInfos As Boolean, ByVal currentUser As String, isAdmin As Boolean, taskNumberActivate As Boolean, loadCCCUser As Boolean) As Task Implements ITaskDAL.FetchTask

        ' Loads one task by ID with the SQLFETCHTASK layout, so the builder runs with
        ' loadAllInfosUser True and never returns Nothing. A missing row raises
        ' RecordInexistantException, rethrown as is so callers can tell absence from a database
        ' error; other failures become DALException.
        Dim objTask As Task = Nothing
        Dim command As SqlCommand = New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing

        With command
            .CommandType = CommandType.Text
            .Connection = Me.ConnexionMssql
            Session.BindToTransaction(command)
            .CommandText = SQLFETCHTASK & " WHERE idtask = @idtask"
            MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, taskID)
        End With

        Try

            ' SingleRow tells the provider that only one row is wanted, and only the first row is
            ' read in any case.
            objDataReader = command.ExecuteReader(CommandBehavior.SingleRow)

            ' récupération des valeurs de retour
            If objDataReader.Read() Then

                ' loadCCCUser reaches GetAssignedToList only when loadAllInfos is True.
                objTask = Me.CreateTaskObjectFromDataReader(objDataReader, loadAllInfos, currentUser, isAdmin, True, taskNumberActivate, loadCCCUser)

            Else
                ' Thrown inside the Try so that the RecordInexistantException handler below
                ' rethrows it unwrapped.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la tache ID #" & taskID)
            End If

            ' nettoyage final 
        Catch DALex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTask") & ex.Message, ex)
        Finally
            ' The Nothing test on the reader covers a failure inside ExecuteReader, before any
            ' reader exists.
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

        Return objTask

    End Function

    ''' <summary>
    ''' Retourne un objet tache à partir de son ID, avec le titre de sa référence principale
    ''' </summary>
    ''' <param name="taskID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Modifié le 31/05/06
    ''' - conversion du date_completion nulle en DateTime.MinValue
    ''' </remarks>
    Function FetchTaskWithTitleRefPrinc(ByVal taskID As Int64, ByVal loadAllInfos As Boolean, ByVal currentUser As String, isAdmin As Boolean, taskNumberActivate As Boolean) As Task Implements ITaskDAL.FetchTaskWithTitleRefPrinc

        ' Same fetch as FetchTask, plus two derived values: the title of the principal reference
        ' and the command and action ranks.
        Dim objTask As Task = Nothing
        Dim command As SqlCommand = New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing

        With command
            .CommandType = CommandType.Text
            .Connection = Me.ConnexionMssql
            Session.BindToTransaction(command)
            .CommandText = SQLFETCHTASK & " WHERE idtask = @idtask"
            MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, taskID)
        End With

        Try

            objDataReader = command.ExecuteReader(CommandBehavior.SingleRow)

            ' récupération des valeurs de retour
            If objDataReader.Read() Then

                ' loadCCCUser is always False here, so assignees marked CCC are left out when full
                ' info is loaded.
                objTask = Me.CreateTaskObjectFromDataReader(objDataReader, loadAllInfos, currentUser, isAdmin, True, taskNumberActivate, False)

            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la tache ID #" & taskID)
            End If

            ' nettoyage final 
        Catch DALex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTask") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try
        Dim oObjetPrinc As GEDObjet
        ' objTask is used after the Try without a test. It is always set here, because a missing
        ' row has already thrown.
        oObjetPrinc = ObjetSysteme.GetObjet(objTask.IdRefPrincipal, objTask.OSession)
        If Not IsNothing(oObjetPrinc) Then
            objTask.TitleRefPrincipal = oObjetPrinc.Titre
        Else
            ' When the task's own principal reference yields nothing, the group task's
            ' IdRefPrincipal is tried through Task.GetTask. TitleRefPrincipal stays unset if that
            ' also returns Nothing.
            oObjetPrinc = ObjetSysteme.GetObjet(Task.GetTask(objTask.GroupTask, objTask.OSession).IdRefPrincipal, objTask.OSession)
            If Not IsNothing(oObjetPrinc) Then
                objTask.TitleRefPrincipal = oObjetPrinc.Titre
            End If
        End If

        'Récupération du rank de la commande ou de l'action
        If objTask.GroupTask = objTask.IDParent Then
            ' Reached when IDParent equals GroupTask, that is, a direct child of its group, which
            ' counts as a command: RankCommande is its own Rank. Both values being 0 also counts
            ' as equal here.
            objTask.RankCommande = objTask.Rank
        ElseIf objTask.IDParent > 0 AndAlso objTask.GroupTask <> objTask.IDParent Then
            Dim oTacheParent As Task = Task.GetTask(objTask.IDParent, objTask.OSession)
            objTask.RankAction = objTask.Rank
            objTask.RankCommande = oTacheParent.Rank
        End If

        ' renvoit le résultat
        Return objTask

    End Function

#End Region

#Region "Méthodes de type [Insert]"

    ''' <summary>
    ''' Insère un tache dans le répertoire
    ''' </summary>
    ''' <param name="newTask"></param>
    ''' <remarks></remarks>
    Function InsertTask(ByVal newTask As Task) As Task Implements ITaskDAL.InsertTask

        ' Writes the OBJET row through SaveObjet, then the WOFL_TASK row using newTask.ID as it
        ' stands after SaveObjet. Both run in one transaction when this call owns it, and a
        ' failure in either rolls both back; with a caller's transaction, rollback is left to the
        ' caller.
        Dim useTransaction As Boolean
        Dim command As SqlCommand = Nothing

        ' démarre la transaction
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' classe l'objet dans Objet
            Me.SaveObjet(newTask)

            ' parametrage de la commande
            command = New SqlCommand()
            command.CommandType = CommandType.Text

            command.Connection = Me.ConnexionMssql

            Session.BindToTransaction(command)
            command.CommandText = "INSERT INTO WOFL_TASK (idtask, rank, idtasktype, authorid, status, prority, transmitteddate, duedate, postponementdate, postponementreason, completeddate, remark, authoruserfctid, idtaskmodel, grouptask, idrefprincipal, postponementasked, postponementaskedby) VALUES (@idtask, @rank, @idtasktype, @authorid, @status, @prority, @transmitteddate, @duedate, @postponementdate, @postponementreason, @completeddate, @remark, @authoruserfctid, @idtaskmodel, @grouptask, @idrefprincipal, @postponementasked, @postponementaskedby)"

            ' ajoute les paramètres
            With newTask
                MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, .ID)

                ' Optional numeric columns store NULL for 0, optional dates for MinValue and texts
                ' for empty strings. The readers map NULL back to those defaults, so an unset
                ' value round-trips, and a Rank of 0 can therefore not be stored as a real rank.
                If .Rank = 0 Then
                    MssqlCommun.AddParamToCommand(command, "rank", SqlDbType.Int, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "rank", SqlDbType.Int, .Rank)
                End If

                MssqlCommun.AddParamToCommand(command, "idtasktype", SqlDbType.BigInt, .IdTaskType)
                If .AuthorId = 0 Then
                    MssqlCommun.AddParamToCommand(command, "authorid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "authorid", SqlDbType.BigInt, .AuthorId)
                End If

                ' STATUS and PRORITY are always written as they stand, with no NULL mapping.
                MssqlCommun.AddParamToCommand(command, "status", SqlDbType.Int, .Status)
                MssqlCommun.AddParamToCommand(command, "prority", SqlDbType.Int, .Priority)

                If .TransmittedDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "transmitteddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "transmitteddate", SqlDbType.DateTime, .TransmittedDate)
                End If

                If .DueDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "duedate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "duedate", SqlDbType.DateTime, .DueDate)
                End If

                If .PostPonementDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "postponementdate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementdate", SqlDbType.DateTime, .PostPonementDate)
                End If

                ' In VB a Nothing string compares equal to String.Empty, so both a Nothing and an
                ' empty reason store NULL; the same holds for Remark.
                If .PostPonementReason = String.Empty Then
                    MssqlCommun.AddParamToCommand(command, "postponementreason", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementreason", SqlDbType.VarChar, .PostPonementReason)
                End If

                If .CompletedDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "completeddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "completeddate", SqlDbType.DateTime, .CompletedDate)
                End If

                If .Remark = String.Empty Then
                    MssqlCommun.AddParamToCommand(command, "remark", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "remark", SqlDbType.VarChar, .Remark)
                End If

                If .AuthorUserFctId = 0 Then
                    MssqlCommun.AddParamToCommand(command, "authoruserfctid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "authoruserfctid", SqlDbType.BigInt, .AuthorUserFctId)
                End If

                If .IdTaskModel = 0 Then
                    MssqlCommun.AddParamToCommand(command, "idtaskmodel", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "idtaskmodel", SqlDbType.BigInt, .IdTaskModel)
                End If

                If .GroupTask = 0 Then
                    ' A task without a group gets one from Task.GetGroupTask before the insert.
                    ' The value is written back onto newTask, so the caller's object sees it too.
                    .GroupTask = Task.GetGroupTask(Session, newTask)
                End If

                MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, .GroupTask)

                If .IdRefPrincipal = 0 Then
                    MssqlCommun.AddParamToCommand(command, "idrefprincipal", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "idrefprincipal", SqlDbType.BigInt, .IdRefPrincipal)
                End If

                ' The flag is always written as a character and has no NULL case.
                MssqlCommun.AddParamToCommand(command, "postponementasked", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PostponementAsked))
                If .PostponementAskedBy = 0 Then
                    MssqlCommun.AddParamToCommand(command, "postponementaskedby", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementaskedby", SqlDbType.BigInt, .PostponementAskedBy)
                End If
            End With

            ' execution de la commande
            command.ExecuteNonQuery()

            ' commite la transaction si on a démarré son comptage
            If useTransaction Then Session.CommitTransaction()

        Catch ex As Exception

            ' rollback la transaction si on a démarré son comptage
            If useTransaction Then Session.RollbackTransaction()


            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTask") & ex.Message, ex)

        Finally

            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()

        End Try

        ' Returns the same instance it received, now carrying its group task and whatever
        ' SaveObjet set on it.
        Return newTask

    End Function

#End Region

#Region "Méthodes de type [Update]"


    ''' <summary>
    ''' Mise à jour des proprietes persistantes dans les tables de DOCU_TASK partagées par Tache
    ''' </summary>
    ''' <param name="objTask"></param>
    ''' <remarks>
    ''' Modifié le 31/05/06
    ''' - prise en compte DueDate nulle
    ''' </remarks>
    Sub UpdateTask(ByVal objTask As Task) Implements ITaskDAL.UpdateTask
        ' Updates OBJET through UpdateObjet, then the WOFL_TASK row for objTask.ID, in one
        ' transaction when this call owns it. Every column is rewritten from the object, so
        ' properties left at 0, MinValue or empty store NULL.
        Dim command As SqlCommand = Nothing


        ' demarre la transaction
        ' verifie si la transaction a démarré, sinon elle est locale à la fonction
        Dim useTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' met a jour Objet
            Me.UpdateObjet(objTask, True, True)

            ' parametrage de la commande
            command = New SqlCommand()
            command.CommandType = CommandType.Text

            command.Connection = Me.ConnexionMssql

            Session.BindToTransaction(command)
            ' ExecuteNonQuery's row count is not checked, so an ID with no WOFL_TASK row raises no
            ' error here.
            command.CommandText = "UPDATE WOFL_TASK SET rank=@rank, idtasktype=@idtasktype, authorid=@authorid, status=@status, prority=@prority, transmitteddate=@transmitteddate, duedate=@duedate, postponementdate=@postponementdate, postponementreason=@postponementreason, completeddate=@completeddate, remark=@remark, authoruserfctid=@authoruserfctid, idtaskmodel=@idtaskmodel, grouptask=@grouptask, idrefprincipal=@idrefprincipal, postponementasked=@postponementasked, postponementaskedby=@postponementaskedby WHERE idtask = @idtask"

            ' ajoute les paramètres
            With objTask
                If .Rank = 0 Then
                    MssqlCommun.AddParamToCommand(command, "rank", SqlDbType.Int, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "rank", SqlDbType.Int, .Rank)
                End If

                MssqlCommun.AddParamToCommand(command, "idtasktype", SqlDbType.BigInt, .IdTaskType)

                If .AuthorId = 0 Then
                    MssqlCommun.AddParamToCommand(command, "authorid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "authorid", SqlDbType.BigInt, .AuthorId)
                End If


                MssqlCommun.AddParamToCommand(command, "status", SqlDbType.Int, .Status)
                MssqlCommun.AddParamToCommand(command, "prority", SqlDbType.Int, .Priority)

                If .TransmittedDate = Date.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "transmitteddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "transmitteddate", SqlDbType.DateTime, .TransmittedDate)
                End If

                If .DueDate = Date.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "duedate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "duedate", SqlDbType.DateTime, .DueDate)
                End If

                If .PostPonementDate = Date.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "postponementdate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementdate", SqlDbType.DateTime, .PostPonementDate)
                End If

                If .PostPonementReason = String.Empty Then
                    MssqlCommun.AddParamToCommand(command, "postponementreason", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementreason", SqlDbType.VarChar, .PostPonementReason)
                End If

                If .CompletedDate = Date.MinValue Then
                    MssqlCommun.AddParamToCommand(command, "completeddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "completeddate", SqlDbType.DateTime, .CompletedDate)
                End If

                If .Remark = String.Empty Then
                    MssqlCommun.AddParamToCommand(command, "remark", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "remark", SqlDbType.VarChar, .Remark)
                End If

                If .AuthorUserFctId = 0 Then
                    MssqlCommun.AddParamToCommand(command, "authoruserfctid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "authoruserfctid", SqlDbType.BigInt, .AuthorUserFctId)
                End If

                If .IdTaskModel = 0 Then
                    MssqlCommun.AddParamToCommand(command, "idtaskmodel", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "idtaskmodel", SqlDbType.BigInt, .IdTaskModel)
                End If

                If .GroupTask = 0 Then
                    ' Same group fill-in as in InsertTask, also written back onto objTask.
                    .GroupTask = Task.GetGroupTask(Session, objTask)
                End If
                MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, .GroupTask)

                If .IdRefPrincipal = 0 Then
                    MssqlCommun.AddParamToCommand(command, "idrefprincipal", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "idrefprincipal", SqlDbType.BigInt, .IdRefPrincipal)
                End If

                MssqlCommun.AddParamToCommand(command, "postponementasked", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PostponementAsked))

                ' As in InsertTask, a zero PostponementAskedBy is stored as NULL.
                If .PostponementAskedBy = 0 Then
                    MssqlCommun.AddParamToCommand(command, "postponementaskedby", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "postponementaskedby", SqlDbType.BigInt, .PostponementAskedBy)
                End If

                ' idtask is added last; SqlClient binds parameters by name, so their order does
                ' not matter.
                MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, .ID)

            End With

            ' execution de la commande
            command.ExecuteNonQuery()

            ' commite la transaction si on a démarré son comptage
            If useTransaction Then Session.CommitTransaction()

        Catch ex As Exception

            ' rollback la transaction si on a démarré son comptage
            If useTransaction Then Session.RollbackTransaction()


            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTask") & ex.Message, ex)

        Finally

            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()

        End Try

    End Sub


#End Region

#Region "Méthodes de type [Get]"
    ''' <summary>
    ''' fonction retournant la liste des sous-taches d'une tache
    ''' </summary>
    ''' <param name="taskId">L'ID de la tache sur lequel action.</param>
    ''' <returns>Une SortableBindingList(Task).</returns>
    ''' <remarks></remarks>
    Function GetChildTaskList(ByVal taskId As Long, ByVal isAdmin As Boolean, ByVal currentUser As String, taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetChildTaskList
        ' Returns the direct children of taskId by OBJET.idparent, without rows marked 'O';
        ' non-admins also lose rows with STATUS 4. Rows are ordered by rank, with the id breaking
        ' ties. Each row is fully loaded (loadAllInfos True), so every child costs all of the
        ' builder's extra queries.
        Dim ChildTaskList As New SortableBindingList(Of Task)
        Dim command As New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing
        ' parametrage de la commande


        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)

        If isAdmin Then
            ' The admin and non-admin texts differ only in the STATUS 4 test.
            command.CommandText = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY " & _
                                    "FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID " & _
                                    "WHERE OBJET.SUPPRIME <> 'O' AND OBJET.idparent = @idparent " & _
                                    "ORDER BY WOFL_TASK.rank, WOFL_TASK.idtask"

        Else
            command.CommandText = "SELECT WOFL_TASK.IDTASK, RANK, IDTASKTYPE, AUTHORID, STATUS, PRORITY, TRANSMITTEDDATE, DUEDATE, POSTPONEMENTDATE, POSTPONEMENTREASON, COMPLETEDDATE, REMARK, AUTHORUSERFCTID, IDTASKMODEL, WOFL_TASK.GROUPTASK, IDREFPRINCIPAL, TASK_NUMBER, POSTPONEMENTASKED, POSTPONEMENTASKEDBY " & _
                                    "FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID " & _
                                    "WHERE OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4 AND OBJET.idparent = @idparent " & _
                                    "ORDER BY WOFL_TASK.rank, WOFL_TASK.idtask"
        End If

        MssqlCommun.AddParamToCommand(command, "idparent", SqlDbType.BigInt, taskId)

        Try

            objDataReader = command.ExecuteReader()

            ' récupération des valeurs de retour
            While objDataReader.Read()
                ' loadAllInfosUser True matches this column list, where 17 and 18 are the
                ' postponement pair, so the builder never returns Nothing here.
                ChildTaskList.Add(Me.CreateTaskObjectFromDataReader(objDataReader, True, currentUser, isAdmin, True, taskNumberActivate, False))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetChildTaskList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetChildTaskList") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

        Return ChildTaskList
    End Function

    ''' <summary>
    ''' Retourne la valeur du prochain rank disponible pour une tache donnée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Créé le 03/01/07</remarks>
    Function GetNextRankTask(ByVal idParent As Int64) As Int32 Implements ITaskDAL.GetNextRankTask

        ' declare les variables
        Dim result As Int32
        ' Next rank among a parent's children: the highest RANK among children whose status is not
        ' 4, plus one. ISNULL turns "no such child" into 0, so the first child gets 1, and ranks
        ' 1, 2 and 5 give 6. Rows marked 'O' in OBJET are still counted.
        Dim command As SqlCommand = Nothing

        Try
            ' parametrage de la commande
            command = MssqlCommun.CreateMssqlTextCommand("select ISNULL(max(Rank), 0) from WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID WHERE WOFL_TASK.STATUS <> 4 AND OBJET.idparent = @idparent", Me.ConnexionMssql)
            Session.BindToTransaction(command)
            MssqlCommun.AddParamToCommand(command, "idparent", SqlDbType.BigInt, idParent)

            ' execute la commande et récupère les résultats
            result = CType(command.ExecuteScalar(), Int32)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNextRankTask'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNextRankTask") & ex.Message, ex)

        Finally
            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()
        End Try

        Return result + 1

    End Function


    ''' <summary>
    ''' retourne la valeur maximale de la date expiration 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetMaxDueDate(ByVal groupTask As Int64) As Date Implements ITaskDAL.GetMaxDueDate
        ' déclare les variables
        Dim result As Date = Date.MinValue
        ' Returns the latest DUEDATE among the group's members, leaving out the group task's own
        ' row. MAX ignores NULLs and returns NULL when no member has a due date, which leaves the
        ' result at Date.MinValue.
        Dim command As SqlCommand = Nothing

        Try
            ' parametrage de la commande
            command = MssqlCommun.CreateMssqlTextCommand("select max(DUEDATE) from WOFL_TASK where IDTASK <> @grouptask and GROUPTASK = @grouptask", Me.ConnexionMssql)
            Session.BindToTransaction(command)
            MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, groupTask)

            ' execute la commande et récupère les résultats
            Dim val As Object = command.ExecuteScalar()
            ' An aggregate without GROUP BY always yields one row, so a NULL MAX arrives here as
            ' DBNull.
            If Not IsDBNull(val) Then
                result = CType(val, Date)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMaxDueDate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetMaxDueDate") & ex.Message, ex)

        Finally
            ' nettoyage final
            If command IsNot Nothing Then command.Dispose()
        End Try

        ' retourne le résultat
        Return result
    End Function

    ''' <summary>
    ''' Retourne la liste des tâches correspondant à des critères donnés 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTaskListBy(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal selectionList As List(Of Long), ByVal maxResults As Long, ByVal title As String, ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal unitAdmList As String, ByVal groupsTaskReturnOnly As Boolean, ByRef groupsTaskList As List(Of Long), ByRef totalDB As Long, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTaskListBy

        ' déclare les variables
        Dim result As New SortableBindingList(Of Task)
        ' Runs the criteria search. In normal mode it counts all matches into totalDB, caps the
        ' rows at maxResults with TOP, and builds one fully loaded Task per distinct ID. In
        ' groupsTaskReturnOnly mode it builds no Task and only fills groupsTaskList with the
        ' distinct non-zero group IDs.
        Dim dr As SqlDataReader = Nothing
        ' groupsTaskList is replaced with a new list on every call, so it comes back empty in
        ' normal mode.
        groupsTaskList = New List(Of Long)

        ' obtient la commande avec les criteres
        Dim command As SqlCommand = Me.GetCommandWithCriterias(idConvention, idParent,
                                                               statusList, transmittedDateFrom,
                                                               transmittedDateTo, dueDateFrom,
                                                               dueDateTo, completedDateFrom,
                                                               completedDateTo, selectionList,
                                                               title, description, remark,
                                                               fromUsers, toUsers, typeTask,
                                                               isAdmin, unitAdmList, taskNumberActivate)

        Try
            ' execute la commande et récupère les résultats

            If Not groupsTaskReturnOnly Then
                ' The full text is kept so the count can be swapped in and out on the same command
                ' object.
                Dim commandText As String = command.CommandText
                Dim index As Integer = command.CommandText.IndexOf("FROM")
                ' Swaps the column list for COUNT(*) by cutting at the first "FROM": "SELECT a, b
                ' FROM WOFL_TASK INNER JOIN ... WHERE ..." becomes "SELECT COUNT(*) AS compte FROM
                ' WOFL_TASK INNER JOIN ... WHERE ...". The same parameters serve both texts, and
                ' the original text is restored before ORDER BY is added.
                command.CommandText = "SELECT COUNT(*) AS compte " & command.CommandText.Substring(index)
                totalDB = CLng(command.ExecuteScalar())
                command.CommandText = commandText
            End If

            ' TOP is added only when it would cut rows: maxResults 50 with totalDB 120 gives
            ' "SELECT TOP 50 WOFL_TASK.IDTASK ...", while totalDB 30 or maxResults 0 leaves no
            ' limit. In groupsTaskReturnOnly mode, totalDB keeps the value the caller passed in.
            If maxResults > 0 AndAlso maxResults < totalDB Then
                command.CommandText = command.CommandText.Replace("SELECT", "SELECT TOP " & maxResults.ToString())
            End If

            ' ajoute le tri
            command.CommandText += " ORDER BY OBJET.ID"

            ' Rows repeat when the assigned-to join matches several assignees, and this list keeps
            ' only the first row per ID.
            Dim tempIdList As New List(Of Long)

            ' With the ORDER BY just added, a capped query returns the lowest object IDs, counted
            ' before repeated IDs are removed.
            dr = command.ExecuteReader()

            While dr.Read
                ' Ordinal 14 is WOFL_TASK.GROUPTASK. NULL and 0 are skipped, and each group ID is
                ' added once, in the order first seen.
                If groupsTaskReturnOnly Then
                    Dim currentGroupTask As Long = 0
                    If Not dr.IsDBNull(14) Then currentGroupTask = dr.GetInt64(14)

                    If currentGroupTask > 0 AndAlso groupsTaskList.IndexOf(currentGroupTask) = -1 Then
                        groupsTaskList.Add(currentGroupTask)
                    End If
                Else
                    Dim id As Long = dr.GetInt64(0)
                    If tempIdList.IndexOf(id) = -1 Then
                        ' With loadAllInfosUser True the builder never returns Nothing, so every
                        ' distinct ID adds exactly one Task.
                        result.Add(Me.CreateTaskObjectFromDataReader(dr, True, currentUser, isAdmin, True, taskNumberActivate, False))
                        tempIdList.Add(id)
                    End If
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListBy") & ex.Message, ex)

        Finally
            ' nettoyage final
            If command IsNot Nothing Then command.Dispose()
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return result

    End Function


    ''' <summary>
    ''' retourne la liste des tâches en retard
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Créé le 7/12/2006</remarks>
    Function GetLateTasksListBy(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal selectionList As List(Of Long), ByVal title As String, ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As Date, taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetLateTasksListBy


        ' déclare les variables
        Dim result As New SortableBindingList(Of Task)
        ' Runs the criteria search without a SQL unit filter (String.Empty is passed) and orders
        ' the rows by group, parent and rank. CreateLateTaskObjectFromDataReader then keeps only
        ' late tasks and applies unitAdmList to their assignees, and level-1 tasks are expanded
        ' into one row per child.
        Dim dr As SqlDataReader = Nothing

        ' obtient la commande avec les criteres
        Dim command As SqlCommand = Me.GetCommandWithCriterias(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, selectionList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, String.Empty, taskNumberActivate)

        Try
            ' execute la commande et récupère les résultats

            ' criteres de tri
            If sort = 1 Then
                ' sort 1 lists groups by ascending ID; any other value, 0 included, lists them
                ' descending. Within a group, rows come by parent, then by rank.
                command.CommandText += " ORDER BY GROUPTASK ASC, OBJET.IDPARENT, RANK"
            Else
                command.CommandText += " ORDER BY GROUPTASK DESC, OBJET.IDPARENT, RANK"
            End If

            Dim hasCompletedStatus As Boolean = False
            ' An empty status list means no status filter, so completed tasks count as wanted;
            ' otherwise the list must contain Completed.
            If statusList.Count = 0 Then
                hasCompletedStatus = True
            Else
                For Each status As Integer In statusList
                    If status = Task.StatusType.Completed Then
                        hasCompletedStatus = True
                        Exit For
                    End If
                Next
            End If

            Dim tempIdList As New List(Of Long)
            Dim objTask As Task = Nothing

            dr = command.ExecuteReader()

            While dr.Read
                Dim currentID As Int64

                currentID = dr.GetInt64(0)

                ' IDs already added are skipped. An ID whose earlier row was dropped is not in
                ' tempIdList, so its next row is built again.
                If tempIdList.IndexOf(currentID) = -1 Then

                    ' The builder returns Nothing for rows that are not late, fail the unit
                    ' filter, or sit in a completed group; those rows add nothing.
                    objTask =
                        Me.CreateLateTaskObjectFromDataReader(dr, currentUser, isAdmin,
                                                              idModelMetadata,
                                                              unitAdmList,
                                                              hasCompletedStatus,
                                                              referenceDate, taskNumberActivate)

                    If objTask IsNot Nothing Then
                        ' A late level-1 task is not listed as itself. With children, it becomes
                        ' one row per child that keeps the level-1 task's ID, group fields and
                        ' dates but shows the child's title, description, assignees, author, type
                        ' and numbering. With no child, it is listed once with those fields
                        ' blanked.
                        If objTask.TaskLLevel = 1 Then
                            Dim listTacheChilds As SortableBindingList(Of Task) = Task.GetChildTaskList(objTask.ID, Session, isAdmin, currentUser, taskNumberActivate)
                            If listTacheChilds.Count = 0 Then
                                objTask.Titre = String.Empty
                                objTask.description = String.Empty
                                objTask.AssignedToList = New SortableBindingList(Of TaskAssignedTo)
                                objTask.AuthorUser = Nothing
                                objTask.AuthorName = String.Empty
                                objTask.TitleTaskType = String.Empty
                                result.Add(objTask)
                                tempIdList.Add(currentID)
                            Else
                                For Each tache As Task In listTacheChilds
                                    Dim tacheTemp As New Task
                                    ' A new Task is built per child, and all of them carry the
                                    ' level-1 task's ID, so the result can hold several rows with
                                    ' one ID.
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
                                    tacheTemp.Titre = tache.Titre
                                    tacheTemp.description = tache.description
                                    tacheTemp.AssignedToList = tache.AssignedToList
                                    tacheTemp.AuthorName = tache.AuthorName
                                    tacheTemp.TitleTaskType = tache.TitleTaskType
                                    tacheTemp.TaskNumberActivate = tache.TaskNumberActivate
                                    tacheTemp.GroupTaskNumber = tache.GroupTaskNumber
                                    result.Add(tacheTemp)
                                    ' The same ID is added to tempIdList once per child; only its
                                    ' first occurrence matters for the repeat test.
                                    tempIdList.Add(currentID)
                                Next
                            End If
                        Else
                            ' Tasks of any other level are listed as built.
                            result.Add(objTask)
                            tempIdList.Add(currentID)
                        End If
                    End If
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetLateTasksListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetLateTasksListBy") & ex.Message, ex)

        Finally
            ' nettoyage final
            If command IsNot Nothing Then command.Dispose()
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' retourne la liste des tâches en retard pour la EVDAVEL
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Nouvelle version de la méthode existante adaptée pour la EVDAVEL</remarks>
    Function GetLateTasksListByEVDAVEL(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal selectionList As List(Of Long), ByVal title As String, ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal unitAdmList As String, ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As Date, taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetLateTasksListByEVDAVEL

        ' déclare les variables
        Dim result As New SortableBindingList(Of Task)
        ' Same flow as GetLateTasksListBy, over commands that also carry OBJET.IDPARENT. Each kept
        ' row also gets the title of its group's principal reference, and rows are classed as
        ' commands or actions through NoCommande and NoAction.
        Dim dr As SqlDataReader = Nothing

        ' obtient la commande avec les criteres
        Dim command As SqlCommand = Me.GetCommandWithCriteriasEVDAVEL(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, selectionList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, String.Empty, taskNumberActivate)

        Try
            ' execute la commande et récupère les résultats

            ' criteres de tri
            If sort = 1 Then
                command.CommandText += " ORDER BY GROUPTASK ASC, OBJET.IDPARENT, RANK"
            Else
                command.CommandText += " ORDER BY GROUPTASK DESC, OBJET.IDPARENT, RANK"
            End If

            Dim hasCompletedStatus As Boolean = False
            If statusList.Count = 0 Then
                hasCompletedStatus = True
            Else
                For Each status As Integer In statusList
                    If status = Task.StatusType.Completed Then
                        hasCompletedStatus = True
                        Exit For
                    End If
                Next
            End If

            Dim tempIdList As New List(Of Long)
            Dim objTask As Task = Nothing

            dr = command.ExecuteReader()

            While dr.Read
                Dim currentID As Int64

                currentID = dr.GetInt64(0)

                If tempIdList.IndexOf(currentID) = -1 Then

                    ' As in GetLateTasksListBy, a Nothing from the builder means the row is not
                    ' late or was filtered out.
                    objTask =
                        Me.CreateLateTaskObjectFromDataReaderEVDAVEL(dr, currentUser, isAdmin,
                                                              idModelMetadata,
                                                              unitAdmList,
                                                              hasCompletedStatus,
                                                              referenceDate, taskNumberActivate)

                    If objTask IsNot Nothing Then
                        ' Récupération de la fiche principale
                        Dim nfs As GEDObjet = ObjetSysteme.GetObjetSimple(Task.GetTask(objTask.GroupTask, Session).IdRefPrincipal, Session)

                        ' The group task is reloaded with Task.GetTask for every row to reach its
                        ' IdRefPrincipal; TitleRefPrincipal stays unset when GetObjetSimple finds
                        ' nothing.
                        If nfs IsNot Nothing Then
                            objTask.TitleRefPrincipal = nfs.Titre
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
                                result.Add(objTask)
                                tempIdList.Add(currentID)
                            Else
                                For Each tache As Task In listTacheChilds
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
                                    tacheTemp.Titre = tache.Titre
                                    tacheTemp.description = tache.description
                                    tacheTemp.AssignedToList = tache.AssignedToList
                                    tacheTemp.AuthorName = tache.AuthorName
                                    tacheTemp.TitleTaskType = tache.TitleTaskType
                                    tacheTemp.TaskNumberActivate = tache.TaskNumberActivate
                                    tacheTemp.GroupTaskNumber = tache.GroupTaskNumber
                                    ' Each expanded row takes the child's own Rank as NoCommande.
                                    tacheTemp.NoCommande = tache.Rank
                                    result.Add(tacheTemp)
                                    tempIdList.Add(currentID)
                                Next
                            End If
                        ElseIf objTask.IDParent = objTask.GroupTask Then
                            ' A parent equal to the group marks a command row, numbered by its own
                            ' Rank; GroupTask and IDParent both 0 also land here.
                            objTask.NoCommande = objTask.Rank
                            result.Add(objTask)
                            tempIdList.Add(currentID)
                        Else
                            ' Otherwise the row is an action: NoAction is its Rank and NoCommande
                            ' is its parent's Rank. An action with IDParent 0 is never added.
                            objTask.NoAction = objTask.Rank
                            If objTask.IDParent > 0 Then
                                Dim oParent As Task = Task.GetTask(objTask.IDParent, Session)
                                objTask.NoCommande = oParent.Rank
                                ' Kept when the parent is not deleted, or the action is itself
                                ' deleted, or it has a CompletedDate. Only an open, not-deleted
                                ' action under a deleted command is left out, so a completed
                                ' action under a deleted command is still listed.
                                If Not oParent.IsDeleted OrElse objTask.IsDeleted OrElse Not objTask.CompletedDate = Date.MinValue Then
                                    result.Add(objTask)
                                    tempIdList.Add(currentID)
                                End If
                            End If
                        End If
                    End If
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetLateTasksListByEVDAVEL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetLateTasksListByEVDAVEL") & ex.Message, ex)

        Finally
            ' nettoyage final
            If command IsNot Nothing Then command.Dispose()
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Retourne la commande sql pour la recherche des taches suivant des critères donnés
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="description"></param>
    ''' <param name="remark"></param>
    ''' <param name="fromUsers"></param>
    ''' <param name="toUsers"></param>
    ''' <param name="typeTask"></param>
    ''' <param name="isAdmin"></param>
    ''' <returns></returns>
    ''' <remarks>Modifié le 26/06/09
    ''' - ajout filtrage sur critère typetache</remarks>
    Private Function GetCommandWithCriterias(ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal selectionList As List(Of Long), ByVal title As String, ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal unitAdmList As String, ByVal taskNumberActivate As Boolean) As SqlCommand

        ' parametrage de la commande
        Dim command As New SqlCommand()
        ' Builds, but does not run, a criteria query over SQLFETCHTASK joined to OBJET. Every
        ' criterion is ANDed onto a base that keeps OBJET type 12 rows not marked 'O'. IDs and
        ' statuses are written into the text as numbers, date bounds and unit codes go in as
        ' parameters, and text filters go through FormatStringWithLikeCondition.
        Dim conditions As String = String.Empty
        ' UsersList is loaded at most once, by whichever of the author or assignee filters runs
        ' first, and is then shared by both.
        Dim UsersList As UserDataList = Nothing
        Dim titleCondition As String = String.Empty

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHTASK
        ' OBJ2 is the task's principal reference when it is not marked 'O', and UA1 is its unit.
        ' OBJ3 is OBJ2's parent only when OBJ2.TYPE is 7, and UA2 is that parent's unit. As outer
        ' joins they keep rows without matches, and only the unit filter at the end reads UA1 and
        ' UA2.
        command.CommandText += " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID " & _
                                "LEFT OUTER JOIN OBJET OBJ2 ON WOFL_TASK.IDREFPRINCIPAL = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' " & _
                                "LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA1 ON OBJ2.IDUNITEADMINISTRATIVE = UA1.IDUNITEADMINISTRATIVE " & _
                                "LEFT OUTER JOIN OBJET OBJ3 ON OBJ2.IDPARENT = OBJ3.ID AND OBJ2.TYPE = 7 " & _
                                "LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA2 ON OBJ3.IDUNITEADMINISTRATIVE = UA2.IDUNITEADMINISTRATIVE "

        ' conditions always starts non-empty, so each IsNullOrEmpty test below always adds " AND
        ' ".
        conditions = "OBJET.TYPE = 12 AND OBJET.SUPPRIME <> 'O'"

        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' idConvention 0 means every convention.
            conditions += "objet.idConvention = " & idConvention.ToString()
        End If

        ' parent
        If idParent <> -1 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' idParent -1 means any parent; 0 is a real value that keeps only rows whose
            ' OBJET.idParent is 0.
            conditions += "objet.idParent = " & idParent.ToString()
        End If

        ' statut
        If statusList.Count > 0 Then
            ' Statuses become an IN list, so {1, 3} gives "WOFL_TASK.status in (1,3)", with
            ' Remove(0, 1) dropping the leading comma. An empty list adds no status filter.
            Dim statusesIn As New Text.StringBuilder

            For Each statut As Integer In statusList
                statusesIn.Append("," & statut.ToString())
            Next

            statusesIn.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.status in (" & statusesIn.ToString() & ")"
        End If

        ' date de transmission
        Dim selectedDate As Date = Date.MinValue
        If transmittedDateFrom <> Date.MinValue OrElse transmittedDateTo <> Date.MinValue Then
            ' Setting either bound turns the range on, and the missing bound is replaced by a
            ' fixed far-past or far-future date. The upper bound is pushed to the last second of
            ' its day, so a To of day 5 00:00 becomes day 5 23:59:59 and the whole day matches.
            If transmittedDateFrom = Date.MinValue Then transmittedDateFrom = New Date(1753, 1, 1)
            If transmittedDateTo = Date.MinValue Then transmittedDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.TRANSMITTEDDATE between @transmittedDateFrom and @transmittedDateTo"

            MssqlCommun.AddParamToCommand(command, "transmittedDateFrom", SqlDbType.DateTime, transmittedDateFrom)
            selectedDate = transmittedDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "transmittedDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' date d'expiration
        If dueDateFrom <> Date.MinValue OrElse dueDateTo <> Date.MinValue Then
            If dueDateFrom = Date.MinValue Then dueDateFrom = New Date(1753, 1, 1)
            If dueDateTo = Date.MinValue Then dueDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' A postponed task is matched on POSTPONEMENTDATE alone and its DUEDATE is ignored. A
            ' task due on day 3 and postponed to day 20 falls outside a day 1 to 10 range, while
            ' an unpostponed task due on day 3 falls inside it.
            conditions += "((WOFL_TASK.DUEDATE between @dueDateFrom and @dueDateTo AND WOFL_TASK.POSTPONEMENTDATE IS NULL) OR " & _
                "(WOFL_TASK.POSTPONEMENTDATE between @dueDateFrom and @dueDateTo))"

            MssqlCommun.AddParamToCommand(command, "dueDateFrom", SqlDbType.DateTime, dueDateFrom)
            selectedDate = dueDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "dueDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' date achevée
        If completedDateFrom <> Date.MinValue OrElse completedDateTo <> Date.MinValue Then
            If completedDateFrom = Date.MinValue Then completedDateFrom = New Date(1753, 1, 1)
            If completedDateTo = Date.MinValue Then completedDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.COMPLETEDDATE between @completedDateFrom and @completedDateTo"

            MssqlCommun.AddParamToCommand(command, "completedDateFrom", SqlDbType.DateTime, completedDateFrom)
            selectedDate = completedDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "completedDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' sélection
        If selectionList.Count > 0 Then
            Dim selectionIn As New Text.StringBuilder

            For Each selection As Int64 In selectionList
                selectionIn.Append("," & selection.ToString())
            Next
            selectionIn.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' selectionList holds task numbers (TASK_NUMBER) when numbering is on and object IDs
            ' otherwise, so the same list means different things depending on that flag.
            If taskNumberActivate Then
                conditions += "WOFL_TASK.TASK_NUMBER in (" & selectionIn.ToString() & ")"
            Else
                conditions += "OBJET.ID in (" & selectionIn.ToString() & ")"
            End If
        End If

        ' Titre
        If title.Trim().Length > 0 Then
            ' Title, description and remark filters each become one parenthesised LIKE condition,
            ' following the comma and space rules of FormatStringWithLikeCondition.
            titleCondition = Me.FormatStringWithLikeCondition("OBJET.titre", title)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' Description
        If description.Trim().Length > 0 Then
            titleCondition = Me.FormatStringWithLikeCondition("OBJET.description", description)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' Observation
        If remark.Trim().Length > 0 Then
            titleCondition = Me.FormatStringWithLikeCondition("WOFL_TASK.remark", remark)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' émis par
        If Not String.IsNullOrEmpty(fromUsers.Trim()) Then
            Dim emisUsersArray As New List(Of String)
            ' Author names are split on commas, trimmed and lowercased, and blank pieces are
            ' dropped.
            Dim items As String() = fromUsers.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    emisUsersArray.Add(item.Trim().ToLower())
                End If
            Next

            If emisUsersArray.Count > 0 Then

                ' récupère la liste des utilisateurs ayant le critère recherché dans son nom
                Dim userIds As New List(Of Int64)
                Dim userFnctIds As New List(Of Int64)

                ' récupère la liste des utilisateurs pour la convention
                If UsersList Is Nothing Then UsersList = Task.GetUsersAndFunctionsList(Session, idConvention)

                Dim emisUser As String

                For Each emisUser In emisUsersArray

                    ' recherche les users correspondant à ce nom
                    Dim user As UserData

                    For Each user In UsersList
                        ' A piece matches any user whose lowercased Nom contains it, so a short
                        ' piece can match several users. Each match adds its IdUser and FunctionId
                        ' at the same index in the two lists, which stay parallel.
                        If user.Nom.ToLower().Contains(emisUser) Then
                            userIds.Add(user.IdUser)
                            userFnctIds.Add(user.FunctionId)
                        End If
                    Next
                Next

                ' recherche du user
                If userIds.Count > 0 Then

                    ' Builds one OR term per matched user and adds the function only when it is
                    ' above 0. Matches (5, function 8) and (6, none) give "(WOFL_TASK.AUTHORID =5
                    ' AND WOFL_TASK.AUTHORUSERFCTID=8) OR (WOFL_TASK.AUTHORID =6)". When no user
                    ' name matches, no author condition is added.
                    Dim conditionAuthorId As String = String.Empty
                    Dim indexUserId As Int32 = 0

                    ' parcours la liste des usagers afin de les ajouter à la condition
                    For Each id As Long In userIds
                        If Not String.IsNullOrEmpty(conditionAuthorId) Then conditionAuthorId += " OR "
                        conditionAuthorId += "(WOFL_TASK.AUTHORID =" & id.ToString()

                        ' associe la fonction de l'user si elle est définie
                        If userFnctIds.Item(indexUserId) > 0 Then conditionAuthorId += " AND WOFL_TASK.AUTHORUSERFCTID=" & userFnctIds.Item(indexUserId).ToString()

                        conditionAuthorId += ")"
                        indexUserId += 1
                    Next

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += " (" & conditionAuthorId & ") "
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(toUsers.Trim()) Then
            Dim emisUsersArray As New List(Of String)
            ' Assignee names go through the same split and name matching as author names.
            Dim items As String() = toUsers.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    emisUsersArray.Add(item.Trim().ToLower())
                End If
            Next

            If emisUsersArray.Count > 0 Then

                ' récupère la liste des utilisateurs ayant le critère recherché dans son nom
                Dim userIds As New List(Of Int64)
                Dim userFnctIds As New List(Of Int64)

                ' récupère la liste des utilisateurs pour la convention
                If UsersList Is Nothing Then UsersList = Task.GetUsersAndFunctionsList(Session, idConvention)

                Dim emisUser As String

                For Each emisUser In emisUsersArray

                    ' recherche les users correspondant à ce nom
                    Dim user As UserData

                    For Each user In UsersList
                        If user.Nom.ToLower().Contains(emisUser) Then
                            userIds.Add(user.IdUser)
                            userFnctIds.Add(user.FunctionId)
                        End If
                    Next
                Next

                ' recherche du user
                If userIds.Count > 0 Then

                    Dim conditionToUserId As String = String.Empty
                    Dim indexUserId As Int32 = 0

                    ' parcours la liste des usagers afin de les ajouter à la condition
                    For Each id As Long In userIds
                        If Not String.IsNullOrEmpty(conditionToUserId) Then conditionToUserId += " OR "
                        conditionToUserId += "(WOFL_TASKASSIGNEDTO.IDUSER =" & id.ToString()

                        ' associe la fonction de l'user si elle est définie
                        If userFnctIds.Item(indexUserId) > 0 Then conditionToUserId += " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION=" & userFnctIds.Item(indexUserId).ToString()

                        conditionToUserId += ")"
                        indexUserId += 1
                    Next

                    ' The assigned-to join is added only with this filter. It can return a task
                    ' once per matching assignee, and the list methods skip repeated IDs.
                    command.CommandText += " INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK"

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += " (" & conditionToUserId & ") "
                End If
            End If
        End If

        ' type de tache
        If Not String.IsNullOrEmpty(typeTask.Trim()) Then

            Dim typestache As New List(Of String)
            Dim items As String() = typeTask.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    typestache.Add(item.Trim().ToLower())
                End If
            Next

            If typestache.Count > 0 Then

                ' récupère la liste des types d'action ayant le critère recherché
                Dim typesActionIds As New List(Of Int64)
                ' Type names match by substring against every TaskType title, and each matching ID
                ' is kept once. When no title matches, no type filter is added.
                Dim listeTypesAction As SortableBindingList(Of TaskType) = TaskType.GetTaskTypeList(Session)

                For Each valtaskType As String In typestache

                    ' recherche les types de taches correspondant à ce nom
                    For Each typeTache As TaskType In listeTypesAction

                        If typeTache.Titre.ToLower().Contains(valtaskType) Then

                            If typesActionIds.IndexOf(typeTache.Id) = -1 Then
                                typesActionIds.Add(typeTache.Id)
                            End If

                        End If
                    Next
                Next

                If typesActionIds.Count > 0 Then

                    Dim conditionTypeActionId As New Text.StringBuilder
                    For Each id As Int64 In typesActionIds
                        conditionTypeActionId.Append("," & id.ToString())
                    Next
                    conditionTypeActionId.Remove(0, 1)

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += "WOFL_TASK.IDTASKTYPE in (" & conditionTypeActionId.ToString() & ")"
                End If
            End If
        End If

        ' check des droits
        If Not isAdmin Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' Non-admin searches also drop STATUS 4 rows; the SUPPRIME test here repeats the base
            ' condition.
            conditions += "OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4"
        End If

        If Not String.IsNullOrEmpty(unitAdmList.Trim()) Then
            ' Each unit code becomes a trimmed, lowercased parameter, so "A1, b2" gives @unitadm0
            ' = "a1" and @unitadm1 = "b2". A task matches when its principal reference's unit, or
            ' the parent's unit for a type 7 reference, has one of those codes.
            Dim unitAdmListTemp As String() = unitAdmList.Split(New Char() {","c})
            Dim sb As New Text.StringBuilder
            Dim indexUnit As Int32 = 0
            For Each item As String In unitAdmListTemp
                sb.Append(",@unitadm" & indexUnit.ToString())
                MssqlCommun.AddParamToCommand(command, "unitadm" & indexUnit.ToString(), SqlDbType.VarChar, item.Trim().ToLower())
                indexUnit += 1
            Next
            sb.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "(lower(UA1.CODE) in (" & sb.ToString() & ") OR lower(UA2.CODE) in (" & sb.ToString() & "))"
        End If

        ' ajoute les conditions à la commande texte
        If Not String.IsNullOrEmpty(conditions) Then command.CommandText += " WHERE " & conditions

        ' The command comes back bound to the session connection and transaction, with no ORDER
        ' BY; GetTaskListBy may still rewrite its SELECT for COUNT or TOP.
        Return command

    End Function

    ''' <summary>
    ''' Retourne la commande sql pour la recherche des taches suivant des critères donnés
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="description"></param>
    ''' <param name="remark"></param>
    ''' <param name="fromUsers"></param>
    ''' <param name="toUsers"></param>
    ''' <param name="typeTask"></param>
    ''' <param name="isAdmin"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Ajout du idparent au select de la liste des taches
    ''' Modifié le 26/06/09
    ''' - ajout filtrage sur critère typetache
    ''' </remarks>
    Private Function GetCommandWithCriteriasEVDAVEL(ByVal idConvention As Long,
                                                 ByVal idParent As Long,
                                                 ByVal statusList As List(Of Integer),
                                                 ByVal transmittedDateFrom As Date,
                                                 ByVal transmittedDateTo As Date,
                                                 ByVal dueDateFrom As Date,
                                                 ByVal dueDateTo As Date,
                                                 ByVal completedDateFrom As Date,
                                                 ByVal completedDateTo As Date,
                                                 ByVal selectionList As List(Of Long),
                                                 ByVal title As String,
                                                 ByVal description As String,
                                                 ByVal remark As String,
                                                 ByVal fromUsers As String,
                                                 ByVal toUsers As String,
                                                 ByVal typeTask As String,
                                                 ByVal isAdmin As Boolean,
                                                 ByVal unitAdmList As String,
                                                 ByVal taskNumberActivate As Boolean) As SqlCommand

        ' parametrage de la commande
        Dim command As New SqlCommand()
        ' Everything from here on repeats GetCommandWithCriterias step for step, so a criterion
        ' changed in one method is not seen by the other.
        Dim conditions As String = String.Empty
        Dim UsersList As UserDataList = Nothing
        Dim titleCondition As String = String.Empty

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        ' Same criteria as GetCommandWithCriterias. Only the column list differs, adding
        ' OBJET.IDPARENT at ordinal 19 for the EVDAVEL late-task reader.
        command.CommandText = SQLFETCHTASKMEES
        command.CommandText += " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID " & _
                                "LEFT OUTER JOIN OBJET OBJ2 ON WOFL_TASK.IDREFPRINCIPAL = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' " & _
                                "LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA1 ON OBJ2.IDUNITEADMINISTRATIVE = UA1.IDUNITEADMINISTRATIVE " & _
                                "LEFT OUTER JOIN OBJET OBJ3 ON OBJ2.IDPARENT = OBJ3.ID AND OBJ2.TYPE = 7 " & _
                                "LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE UA2 ON OBJ3.IDUNITEADMINISTRATIVE = UA2.IDUNITEADMINISTRATIVE "

        conditions = "OBJET.TYPE = 12 AND OBJET.SUPPRIME <> 'O'"

        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "objet.idConvention = " & idConvention.ToString()
        End If

        ' parent
        If idParent <> -1 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' For example, idParent 11 adds "objet.idParent = 11", while -1 adds nothing.
            conditions += "objet.idParent = " & idParent.ToString()
        End If

        ' statut
        If statusList.Count > 0 Then
            Dim statusesIn As New Text.StringBuilder

            For Each statut As Integer In statusList
                statusesIn.Append("," & statut.ToString())
            Next

            statusesIn.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.status in (" & statusesIn.ToString() & ")"
        End If

        ' date de transmission
        Dim selectedDate As Date = Date.MinValue
        If transmittedDateFrom <> Date.MinValue OrElse transmittedDateTo <> Date.MinValue Then
            ' Bounds default as in GetCommandWithCriterias: a From of day 3 with no To gives a
            ' range from day 3 to the last second of the far-future date.
            If transmittedDateFrom = Date.MinValue Then transmittedDateFrom = New Date(1753, 1, 1)
            If transmittedDateTo = Date.MinValue Then transmittedDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.TRANSMITTEDDATE between @transmittedDateFrom and @transmittedDateTo"

            MssqlCommun.AddParamToCommand(command, "transmittedDateFrom", SqlDbType.DateTime, transmittedDateFrom)
            selectedDate = transmittedDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "transmittedDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' date d'expiration
        If dueDateFrom <> Date.MinValue OrElse dueDateTo <> Date.MinValue Then
            If dueDateFrom = Date.MinValue Then dueDateFrom = New Date(1753, 1, 1)
            If dueDateTo = Date.MinValue Then dueDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "((WOFL_TASK.DUEDATE between @dueDateFrom and @dueDateTo AND WOFL_TASK.POSTPONEMENTDATE IS NULL) OR " & _
                "(WOFL_TASK.POSTPONEMENTDATE between @dueDateFrom and @dueDateTo))"

            MssqlCommun.AddParamToCommand(command, "dueDateFrom", SqlDbType.DateTime, dueDateFrom)
            selectedDate = dueDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "dueDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' date achevée
        If completedDateFrom <> Date.MinValue OrElse completedDateTo <> Date.MinValue Then
            If completedDateFrom = Date.MinValue Then completedDateFrom = New Date(1753, 1, 1)
            If completedDateTo = Date.MinValue Then completedDateTo = New Date(3000, 12, 31)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.COMPLETEDDATE between @completedDateFrom and @completedDateTo"

            MssqlCommun.AddParamToCommand(command, "completedDateFrom", SqlDbType.DateTime, completedDateFrom)
            selectedDate = completedDateTo.AddDays(1)
            selectedDate = selectedDate.AddSeconds(-1)
            MssqlCommun.AddParamToCommand(command, "completedDateTo", SqlDbType.DateTime, selectedDate)
        End If

        ' sélection
        If selectionList.Count > 0 Then
            Dim selectionIn As New Text.StringBuilder

            For Each selection As Int64 In selectionList
                selectionIn.Append("," & selection.ToString())
            Next
            selectionIn.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' With numbering on, {101, 102} gives "WOFL_TASK.TASK_NUMBER in (101,102)"; with
            ' numbering off, the same list filters OBJET.ID.
            If taskNumberActivate Then
                conditions += "WOFL_TASK.TASK_NUMBER in (" & selectionIn.ToString() & ")"
            Else
                conditions += "OBJET.ID in (" & selectionIn.ToString() & ")"
            End If
        End If

        ' Titre
        If title.Trim().Length > 0 Then
            ' Same title, description and remark LIKE filters as in the main builder.
            titleCondition = Me.FormatStringWithLikeCondition("OBJET.titre", title)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' Description
        If description.Trim().Length > 0 Then
            titleCondition = Me.FormatStringWithLikeCondition("OBJET.description", description)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' Observation
        If remark.Trim().Length > 0 Then
            titleCondition = Me.FormatStringWithLikeCondition("WOFL_TASK.remark", remark)

            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += titleCondition
        End If

        ' émis par
        If Not String.IsNullOrEmpty(fromUsers.Trim()) Then
            Dim emisUsersArray As New List(Of String)
            Dim items As String() = fromUsers.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    emisUsersArray.Add(item.Trim().ToLower())
                End If
            Next

            If emisUsersArray.Count > 0 Then

                ' récupère la liste des utilisateurs ayant le critère recherché dans son nom
                Dim userIds As New List(Of Int64)
                Dim userFnctIds As New List(Of Int64)

                ' récupère la liste des utilisateurs pour la convention
                If UsersList Is Nothing Then UsersList = Task.GetUsersAndFunctionsList(Session, idConvention)

                Dim emisUser As String

                For Each emisUser In emisUsersArray

                    ' recherche les users correspondant à ce nom
                    Dim user As UserData

                    For Each user In UsersList
                        If user.Nom.ToLower().Contains(emisUser) Then
                            userIds.Add(user.IdUser)
                            userFnctIds.Add(user.FunctionId)
                        End If
                    Next
                Next

                ' recherche du user
                If userIds.Count > 0 Then

                    Dim conditionAuthorId As String = String.Empty
                    Dim indexUserId As Int32 = 0

                    ' parcours la liste des usagers afin de les ajouter à la condition
                    For Each id As Long In userIds
                        If Not String.IsNullOrEmpty(conditionAuthorId) Then conditionAuthorId += " OR "
                        conditionAuthorId += "(WOFL_TASK.AUTHORID =" & id.ToString()

                        ' associe la fonction de l'user si elle est définie
                        If userFnctIds.Item(indexUserId) > 0 Then conditionAuthorId += " AND WOFL_TASK.AUTHORUSERFCTID=" & userFnctIds.Item(indexUserId).ToString()

                        conditionAuthorId += ")"
                        indexUserId += 1
                    Next

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += " (" & conditionAuthorId & ") "
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(toUsers.Trim()) Then
            Dim emisUsersArray As New List(Of String)
            Dim items As String() = toUsers.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    emisUsersArray.Add(item.Trim().ToLower())
                End If
            Next

            If emisUsersArray.Count > 0 Then

                ' récupère la liste des utilisateurs ayant le critère recherché dans son nom
                Dim userIds As New List(Of Int64)
                Dim userFnctIds As New List(Of Int64)

                ' récupère la liste des utilisateurs pour la convention
                If UsersList Is Nothing Then UsersList = Task.GetUsersAndFunctionsList(Session, idConvention)

                Dim emisUser As String

                For Each emisUser In emisUsersArray

                    ' recherche les users correspondant à ce nom
                    Dim user As UserData

                    For Each user In UsersList
                        If user.Nom.ToLower().Contains(emisUser) Then
                            userIds.Add(user.IdUser)
                            userFnctIds.Add(user.FunctionId)
                        End If
                    Next
                Next

                ' recherche du user
                If userIds.Count > 0 Then

                    Dim conditionToUserId As String = String.Empty
                    Dim indexUserId As Int32 = 0

                    ' parcours la liste des usagers afin de les ajouter à la condition
                    For Each id As Long In userIds
                        If Not String.IsNullOrEmpty(conditionToUserId) Then conditionToUserId += " OR "
                        conditionToUserId += "(WOFL_TASKASSIGNEDTO.IDUSER =" & id.ToString()

                        ' associe la fonction de l'user si elle est définie
                        If userFnctIds.Item(indexUserId) > 0 Then conditionToUserId += " AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION=" & userFnctIds.Item(indexUserId).ToString()

                        conditionToUserId += ")"
                        indexUserId += 1
                    Next

                    ' This join can repeat a task once per matched assignee, and
                    ' GetLateTasksListByEVDAVEL skips IDs already in its result.
                    command.CommandText += " INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK"

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += " (" & conditionToUserId & ") "
                End If
            End If
        End If

        ' type de tache
        If Not String.IsNullOrEmpty(typeTask.Trim()) Then

            Dim typestache As New List(Of String)
            Dim items As String() = typeTask.Split(New Char() {","c})
            Dim item As String

            For Each item In items
                If Not String.IsNullOrEmpty(item.Trim()) Then
                    typestache.Add(item.Trim().ToLower())
                End If
            Next

            If typestache.Count > 0 Then

                ' récupère la liste des types d'action ayant le critère recherché
                Dim typesActionIds As New List(Of Int64)
                Dim listeTypesAction As SortableBindingList(Of TaskType) = TaskType.GetTaskTypeList(Session)

                For Each valtaskType As String In typestache

                    ' recherche les types de taches correspondant à ce nom
                    For Each typeTache As TaskType In listeTypesAction

                        If typeTache.Titre.ToLower().Contains(valtaskType) Then

                            If typesActionIds.IndexOf(typeTache.Id) = -1 Then
                                typesActionIds.Add(typeTache.Id)
                            End If

                        End If
                    Next
                Next

                If typesActionIds.Count > 0 Then

                    Dim conditionTypeActionId As New Text.StringBuilder
                    For Each id As Int64 In typesActionIds
                        conditionTypeActionId.Append("," & id.ToString())
                    Next
                    conditionTypeActionId.Remove(0, 1)

                    ' ajoute cette condition
                    If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
                    conditions += "WOFL_TASK.IDTASKTYPE in (" & conditionTypeActionId.ToString() & ")"
                End If
            End If
        End If

        ' check des droits
        If Not isAdmin Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "OBJET.SUPPRIME <> 'O' AND WOFL_TASK.STATUS <> 4"
        End If

        If Not String.IsNullOrEmpty(unitAdmList.Trim()) Then
            Dim unitAdmListTemp As String() = unitAdmList.Split(New Char() {","c})
            Dim sb As New Text.StringBuilder
            Dim indexUnit As Int32 = 0
            For Each item As String In unitAdmListTemp
                sb.Append(",@unitadm" & indexUnit.ToString())
                MssqlCommun.AddParamToCommand(command, "unitadm" & indexUnit.ToString(), SqlDbType.VarChar, item.Trim().ToLower())
                indexUnit += 1
            Next
            sb.Remove(0, 1)
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            ' For example, one code "a1" gives "(lower(UA1.CODE) in (@unitadm0) OR lower(UA2.CODE)
            ' in (@unitadm0))". GetLateTasksListByEVDAVEL passes an empty list, so this block does
            ' not run on that path.
            conditions += "(lower(UA1.CODE) in (" & sb.ToString() & ") OR lower(UA2.CODE) in (" & sb.ToString() & "))"
        End If

        ' ajoute les conditions à la commande texte
        If Not String.IsNullOrEmpty(conditions) Then command.CommandText += " WHERE " & conditions

        ' Returned without being run; GetLateTasksListByEVDAVEL appends its ORDER BY before
        ' executing it.
        Return command

    End Function


    ''' <summary>
    ''' retourne une condition de where avec un like
    ''' </summary>
    ''' <param name="fieldname"></param>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    ''' <remarks>créé le 13/01/09</remarks>
    Private Function FormatStringWithLikeCondition(ByVal fieldname As String, ByVal filter As String) As String
        ' prepare les conditions
        Dim orStr As New Text.StringBuilder
        ' Turns a filter into one SQL condition: commas separate alternatives joined by OR, and
        ' spaces separate words that must all appear, joined by AND. For example, "red car, bike"
        ' on OBJET.titre gives ((lower(OBJET.titre) like '%red%' COLLATE French_CI_AI AND
        ' lower(OBJET.titre) like '%car%' COLLATE French_CI_AI) OR (lower(OBJET.titre) like
        ' '%bike%' COLLATE French_CI_AI)).
        Dim andStr As Text.StringBuilder = Nothing

        For Each item As String In filter.Split(CChar(","))

            ' efface la valeur précédente
            andStr = New Text.StringBuilder

            For Each piece As String In item.Split(CChar(" "))

                If Not String.IsNullOrEmpty(piece.Trim()) Then
                    piece = piece.Trim()
                    ' Doubles single quotes so the word stays inside the SQL literal, turning
                    ' l'eau into l''eau.
                    piece = piece.Replace("'", "''")

                    ' ajoute la condition, séparé par AND avec les autres parties de la chaine
                    If andStr.Length > 0 Then andStr.Append(" AND ")
                    ' COLLATE French_CI_AI makes the comparison case- and accent-insensitive, so
                    ' "ete" also matches a title containing "été".
                    andStr.Append("lower(" & fieldname & ") like '%" & piece.ToLower() & "%' COLLATE French_CI_AI")
                End If

            Next

            ' ajouter cette condition à la liste
            If andStr.Length > 0 Then
                ' An alternative made only of spaces adds nothing, so "a,, b" gives two OR groups.
                If orStr.Length > 0 Then orStr.Append(" OR ")
                orStr.Append("(" & andStr.ToString() & ")")
            End If
        Next

        ' The outer parentheses keep the OR groups together when the result is ANDed with the
        ' other criteria.
        Return "(" & orStr.ToString() & ")"

    End Function

    ''' <summary>
    ''' Retourne la liste des taches appartennant à un même groupe de tache
    ''' </summary>
    ''' <param name="groupTask">L'ID du groupe de tache</param>
    ''' <param name="loadAllInfos">Chargement ou non des données secondaires.</param>
    ''' <returns>Une SortableBindingList(of Task).</returns>
    ''' <remarks>Modifié le 12/01/09 : suppression de ()</remarks>
    Function GetTaskListByGroup(ByVal groupTask As Int64, ByVal loadAllInfos As Boolean, ByVal isAdmin As Boolean, ByVal currentUser As String) As SortableBindingList(Of Task) Implements ITaskDAL.GetTaskListByGroup

        ' déclare les variables
        Dim result As New SortableBindingList(Of Task)
        ' Returns every WOFL_TASK row whose GROUPTASK is the given ID, which can include the group
        ' task's own row. There is no OBJET join, so rows marked 'O' in OBJET are still returned,
        ' while non-admins lose STATUS 4 rows. There is no ORDER BY, so the row order is not
        ' fixed.
        Dim command As SqlCommand = New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        If isAdmin Then
            ' The admin and non-admin texts differ only in the STATUS 4 test.
            command.CommandText = "SELECT WOFL_TASK.IDTASK, " &
                                    "RANK, " &
                                    "IDTASKTYPE, " &
                                    "AUTHORID, " &
                                    "STATUS, " &
                                    "PRORITY, " &
                                    "TRANSMITTEDDATE, " &
                                    "DUEDATE, " &
                                    "POSTPONEMENTDATE, " &
                                    "POSTPONEMENTREASON, " &
                                    "COMPLETEDDATE, " &
                                    "REMARK, " &
                                    "AUTHORUSERFCTID, " &
                                    "IDTASKMODEL, " &
                                    "WOFL_TASK.GROUPTASK, " &
                                    "IDREFPRINCIPAL, " &
                                    "TASK_NUMBER, " &
                                    "POSTPONEMENTASKED, " &
                                    "POSTPONEMENTASKEDBY " &
                                    "FROM WOFL_TASK " &
                                    "WHERE GROUPTASK = @grouptask"
        Else
            command.CommandText = "SELECT WOFL_TASK.IDTASK, " &
                                    "RANK, " &
                                    "IDTASKTYPE, " &
                                    "AUTHORID, " &
                                    "STATUS, " &
                                    "PRORITY, " &
                                    "TRANSMITTEDDATE, " &
                                    "DUEDATE, " &
                                    "POSTPONEMENTDATE, " &
                                    "POSTPONEMENTREASON, " &
                                    "COMPLETEDDATE, " &
                                    "REMARK, " &
                                    "AUTHORUSERFCTID, " &
                                    "IDTASKMODEL, " &
                                    "WOFL_TASK.GROUPTASK, " &
                                    "IDREFPRINCIPAL, " &
                                    "TASK_NUMBER, " &
                                    "POSTPONEMENTASKED, " &
                                    "POSTPONEMENTASKEDBY " &
                                    "FROM WOFL_TASK " &
                                    "WHERE WOFL_TASK.STATUS <> 4 AND " &
                                    "GROUPTASK = @grouptask"
        End If

        MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, groupTask)

        Try

            objDataReader = command.ExecuteReader()

            ' récupération des valeurs de retour
            While objDataReader.Read()
                ' Rows are built with numbering off and loadAllInfosUser True, so no group number
                ' is looked up and no row is dropped.
                result.Add(Me.CreateTaskObjectFromDataReader(objDataReader, loadAllInfos, currentUser, isAdmin, True, False, False))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListByGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListByGroup") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Retourne la liste des taches qui référencent un object ou des contacts dans la base de données.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetTasksReferences(ByVal idObject As Int64, isForDelete As Boolean, taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTasksReferences

        ' déclare les variables
        Dim result As New SortableBindingList(Of Task)
        ' Returns the tasks whose principal reference is idObject, among rows not marked 'O' in
        ' OBJET. When isForDelete is True, STATUS 4 rows are included too; otherwise they are left
        ' out.
        Dim reader As SqlDataReader = Nothing

        ' parametrage de la commande
        Dim command As SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT WOFL_TASK.IDTASK," &
                                                                " RANK," &
                                                                " IDTASKTYPE," &
                                                                " AUTHORID," &
                                                                " STATUS," &
                                                                " PRORITY," &
                                                                " TRANSMITTEDDATE," &
                                                                " DUEDATE," &
                                                                " POSTPONEMENTDATE," &
                                                                " POSTPONEMENTREASON," &
                                                                " COMPLETEDDATE," &
                                                                " REMARK," &
                                                                " AUTHORUSERFCTID," &
                                                                " IDTASKMODEL," &
                                                                " WOFL_TASK.GROUPTASK," &
                                                                " IDREFPRINCIPAL," &
                                                                " TASK_NUMBER," &
                                                                " POSTPONEMENTASKED," &
                                                                " POSTPONEMENTASKEDBY" &
                                                         " FROM WOFL_TASK" &
                                                         " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID AND OBJET.SUPPRIME <> 'O'" &
                                                         " where wofl_task.idrefprincipal = @idobject", Me.ConnexionMssql)
        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "idobject", SqlDbType.BigInt, idObject)
        If isForDelete = False Then
            ' Appended after the WHERE clause already in the text, so it simply ANDs on.
            command.CommandText += " and wofl_task.status <> 4"
        End If

        Try

            ' execute la commande et récupère les résultats
            Dim objTask As Task = Nothing
            reader = command.ExecuteReader()

            While reader.Read()
                ' Built with loadAllInfos False, which skips the builder's own FetchObjet, so
                ' FetchObjet is called right after. The empty currentUser and False isAdmin only
                ' reach the group-number lookup.
                objTask = Me.CreateTaskObjectFromDataReader(reader, False, "", False, True, taskNumberActivate, False)
                Me.FetchObjet(objTask, False)

                result.Add(objTask)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTasksReferences'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTasksReferences") & ex.Message, ex)

        Finally
            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Retourne la première tache active qui référence un object dans la
    ''' base de données.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function HasTasksReferences(ByVal idObject As Int64) As Task Implements ITaskDAL.HasTasksReferences

        ' déclare les variables
        Dim result As Task = Nothing
        ' Returns the first active task referencing idObject, or Nothing when there is none. TOP 1
        ' comes from replacing "SELECT " in the text, and with no ORDER BY, which task is returned
        ' when several match is not fixed.
        Dim reader As SqlDataReader = Nothing

        ' parametrage de la commande
        Dim command As SqlCommand = MssqlCommun.CreateMssqlTextCommand(("SELECT WOFL_TASK.IDTASK," &
                                                                        " RANK," &
                                                                        " IDTASKTYPE," &
                                                                        " AUTHORID," &
                                                                        " STATUS," &
                                                                        " PRORITY," &
                                                                        " TRANSMITTEDDATE," &
                                                                        " DUEDATE," &
                                                                        " POSTPONEMENTDATE," &
                                                                        " POSTPONEMENTREASON," &
                                                                        " COMPLETEDDATE," &
                                                                        " REMARK," &
                                                                        " AUTHORUSERFCTID," &
                                                                        " IDTASKMODEL," &
                                                                        " WOFL_TASK.GROUPTASK," &
                                                                        " IDREFPRINCIPAL," &
                                                                        " TASK_NUMBER," &
                                                                        " POSTPONEMENTASKED," &
                                                                        " POSTPONEMENTASKEDBY" &
                                                                  " FROM WOFL_TASK" &
                                                                  " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID AND OBJET.SUPPRIME <> 'O'" &
                                                                  " where wofl_task.idrefprincipal = @idobject and wofl_task.status <> 4").Replace("SELECT ", "SELECT TOP 1 "),
                                                                      Me.ConnexionMssql)

        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "idobject", SqlDbType.BigInt, idObject)

        Try

            ' execute la commande et récupère les résultats
            reader = command.ExecuteReader()

            If reader.Read() Then
                ' Built without full info or numbering, and FetchObjet is not called, so the
                ' OBJET-side properties stay unset.
                result = Me.CreateTaskObjectFromDataReader(reader, False, "", False, True, False, False)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasTasksReferences'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasTasksReferences") & ex.Message, ex)

        Finally
            ' nettoyage final 
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If command IsNot Nothing Then command.Dispose()
        End Try

        ' renvoit le résultat
        Return result

    End Function

    ''' <summary>
    ''' fonction retournant la liste des taches sans sous-taches
    ''' </summary>
    ''' <param name="idConvention">l'id de la convention sur lequel rechercher</param>
    ''' <remarks>Modifié le 13/10/2011 : récupération ID</remarks>
    Function GetTasksWithNoChild(ByVal idConvention As Long, ByVal idTypeTask As Long, taskNumberActivate As Boolean) As SortableBindingList(Of Task) Implements ITaskDAL.GetTasksWithNoChild
        ' Two passes on one command: first it reads the candidate tasks, then for each it counts
        ' the OBJET rows with that IDPARENT and keeps the tasks that have none. A child of any
        ' type, even one marked 'O', makes a task drop out, and one COUNT query runs per
        ' candidate.
        Dim resultList As New SortableBindingList(Of Task)
        Dim command As New SqlCommand()
        Dim reader As SqlDataReader = Nothing
        ' conditions starts empty, so the status test below is added without a leading AND.
        Dim conditions As String = String.Empty ' filtres

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        ' Both passes use Parametres.CommandTimeOutSelect instead of the provider's default
        ' timeout.
        command.CommandTimeout = Parametres.CommandTimeOutSelect
        Session.BindToTransaction(command)
        command.CommandText = "SELECT IDTASK, OBJET.IDCONVENTION, WOFL_TASK.TASK_NUMBER, WOFL_TASK.RANK, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.IDPARENT FROM WOFL_TASK INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID"

        If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
        ' STATUS 4 rows are always excluded, whatever the caller passes.
        conditions += "WOFL_TASK.STATUS <> 4 "

        If idConvention <> 0 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "objet.idConvention = " & idConvention.ToString()
        End If

        If idTypeTask <> 0 Then
            If Not String.IsNullOrEmpty(conditions) Then conditions += " AND "
            conditions += "WOFL_TASK.IDTASKTYPE = " & idTypeTask.ToString()
        End If

        If Not String.IsNullOrEmpty(conditions) Then command.CommandText += " WHERE " & conditions

        Try
            Dim resultListTemp As New SortableBindingList(Of Task)
            reader = command.ExecuteReader()

            While reader.Read()
                resultListTemp.Add(Me.CreateTasksWithNoChildDataReader(reader, taskNumberActivate))
            End While

            ' The reader must be closed before the same connection runs ExecuteScalar, since
            ' SqlClient allows one open reader per connection unless MARS is enabled.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()

            For Each oTask As Task In resultListTemp
                ' Reuses the command for the count. The new text replaces the old one, and no
                ' parameters were ever added, so nothing from the first query carries over.
                command.CommandText = "SELECT COUNT(*) AS compte FROM OBJET WHERE IDPARENT=" & oTask.ID.ToString()
                ' COUNT returns an Int32, which CType widens to Int64.
                If CType(command.ExecuteScalar(), Int64) = 0 Then
                    resultList.Add(oTask)
                End If
            Next

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTasksWithNoChild'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTasksWithNoChild") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try

        Return resultList
    End Function

#End Region

#Region "Méthodes de type [Assigned To]"

    ''' <summary>
    ''' Retourne la liste des taches assignees d'une tache a 2 niveaux de profondeur
    ''' </summary>
    ''' <param name="taskId">L'ID de la tache sur lequel action.</param>
    ''' <returns>Une SortableBindingList(Of TaskAssignedTo).</returns>
    ''' <remarks>
    ''' modifié le 07/01/2007 : prise en compte des cc et ccc
    ''' </remarks>
    Function GetAssignedToList(ByVal taskId As Int64, ByVal loadAllInfosUser As Boolean, LoadCCCUser As Boolean) As SortableBindingList(Of TaskAssignedTo) Implements ITaskDAL.GetAssignedToList
        ' declare les variables
        Dim result As New SortableBindingList(Of TaskAssignedTo)
        ' Returns the assignments of one task in creation order. With LoadCCCUser False, only rows
        ' whose CCC is '0' are kept; a NULL CCC leaves the default Char, which is not '0', so
        ' those rows are dropped too. loadAllInfosUser decides how FullName is built.
        Dim userAssignedTo As TaskAssignedTo = Nothing
        Dim command As New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHTASKASSIGNEDTO
        command.CommandText += " WHERE WOFL_TASKASSIGNEDTO.IDTASK = @idtask ORDER BY IDTASKASSIGNEDTO" ' trie par id pour avoir l'ordre de creation des objets et donc CC avant les CCC

        MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, taskId)

        Try

            objDataReader = command.ExecuteReader()

            ' récupération des valeurs de retour
            While objDataReader.Read()

                ' Every row is built, user lookup included, before the CCC test decides whether to
                ' keep it.
                userAssignedTo = Me.CreateTaskAssignedToObjectFromDataReader(objDataReader, loadAllInfosUser)

                If LoadCCCUser Then
                    result.Add(userAssignedTo)
                Else
                    ' CCC is a Char, so "0" is compared as the character '0'.
                    If userAssignedTo.CCC = "0" Then
                        result.Add(userAssignedTo)
                    End If
                End If

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAssignedToList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAssignedToList") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Supprime tous les assignedTo d'une tache
    ''' </summary>
    ''' <param name="taskId">l'ID de la tache à modifier.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Modifié le 04/01/08 : transaction si aucune en cours
    ''' </remarks>
    Sub DeleteAllListAssignedTo(ByVal taskId As Int64) Implements ITaskDAL.DeleteAllListAssignedTo

        ' déclare les variables
        Dim command As New SqlCommand()

        ' vérifie si transaction commencée
        Dim callerHasTransaction As Boolean = True
        ' callerHasTransaction is True when the caller already had a transaction, so commit and rollback
        ' below run only when it is False.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            callerHasTransaction = False
            Session.BeginTransaction()
        End If

        Try

            ' préparation de la commande
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionMssql
            Session.BindToTransaction(command)
            ' Removes every assignment row of the task; finding no matching row is not an error.
            command.CommandText = "DELETE FROM WOFL_TASKASSIGNEDTO WHERE IDTASK = @idtask"
            MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, taskId)

            ' execute la commande
            command.ExecuteNonQuery()

            ' si transaction commencée ici, on la commit
            If callerHasTransaction = False Then Session.CommitTransaction()

        Catch ex As Exception

            ' si transaction commencée ici, on la rollback
            If Not callerHasTransaction Then Session.RollbackTransaction()


            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllListAssignedTo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllListAssignedTo") & ex.Message, ex)

        Finally

            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()

        End Try

    End Sub

    ''' <summary>Crée un assignedTo</summary>
    ''' <param name="newTaskAssignedTo">L'objet assignedTo à créer</param>
    ''' <remarks>
    ''' Modifié le 04/01/08 : transaction si aucune en cours
    ''' </remarks>
    Sub InsertAssignedTo(ByVal newTaskAssignedTo As TaskAssignedTo) Implements ITaskDAL.InsertAssignedTo

        ' demarre la transaction
        ' verifie si la transaction a démarré, sinon elle est locale à la fonction
        Dim useTransaction As Boolean
        ' Adds one assignment row. IDTASKASSIGNEDTO is not in the column list, so the database has
        ' to supply it. The method opens and ends its own transaction only when the session has
        ' none.
        Dim command As SqlCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' parametrage de la commande
            command = New SqlCommand()

            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionMssql
            Session.BindToTransaction(command)
            command.CommandText = "INSERT INTO WOFL_TASKASSIGNEDTO (idtask, iduser, iduserfunction, grouptask, cc, ccc) VALUES (@idtask, @iduser, @iduserfunction, @grouptask, @cc, @ccc)"

            ' ajoute les paramètres
            With newTaskAssignedTo
                MssqlCommun.AddParamToCommand(command, "idtask", SqlDbType.BigInt, .IdTask)
                MssqlCommun.AddParamToCommand(command, "iduser", SqlDbType.BigInt, .IdUser)
                ' A function of 0 is stored as NULL, which the reader turns back into 0.
                If .IdUserFunction = 0 Then
                    MssqlCommun.AddParamToCommand(command, "iduserfunction", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(command, "iduserfunction", SqlDbType.BigInt, .IdUserFunction)
                End If
                MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, .GroupTask)
                ' CC and CCC Char values are written as one-character VarChar; GetAssignedToList
                ' keeps non-CCC rows by testing CCC = "0".
                MssqlCommun.AddParamToCommand(command, "cc", SqlDbType.VarChar, .CC)
                MssqlCommun.AddParamToCommand(command, "ccc", SqlDbType.VarChar, .CCC)
            End With

            ' execute la commande
            command.ExecuteNonQuery()

            ' commite la transaction si on a démarré son comptage
            If useTransaction Then Session.CommitTransaction()

        Catch ex As Exception

            ' rollback la transaction si on a démarré son comptage
            If useTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertAssignedTo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertAssignedTo") & ex.Message, ex)

        Finally

            ' nettoyage final 
            If command IsNot Nothing Then command.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Retourne la liste des assignations d'un groupe de taches
    ''' </summary>
    ''' <param name="groupTask">L'ID du groupe de tache.</param>
    ''' <returns>Une SortableBindingList(Of TaskAssignedTo).</returns>
    ''' <remarks></remarks>
    Function GetAssignedToListByGroup(ByVal groupTask As Int64, ByVal loadAllInfos As Boolean) As SortableBindingList(Of TaskAssignedTo) Implements ITaskDAL.GetAssignedToListByGroup

        ' déclare les variables
        Dim result As New SortableBindingList(Of TaskAssignedTo)
        ' Returns all assignment rows carrying this group, across the group's tasks, with no CCC
        ' filter and no ORDER BY.
        Dim command As New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing

        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHTASKASSIGNEDTO
        command.CommandText += " WHERE WOFL_TASKASSIGNEDTO.GROUPTASK = @grouptask"

        MssqlCommun.AddParamToCommand(command, "grouptask", SqlDbType.BigInt, groupTask)

        Try

            objDataReader = command.ExecuteReader()

            ' récupération des valeurs de retour
            While objDataReader.Read()
                result.Add(Me.CreateTaskAssignedToObjectFromDataReader(objDataReader, loadAllInfos))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAssignedToListByGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAssignedToListByGroup") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Retourne la liste des taches assignés a un user
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Créé le 6/05/2008
    ''' modifié le 05/06/2009 pour la demande de l'onglet // travail >> taches
    ''' </remarks>
    Function GetTackListOfUser(ByVal idUser As Int64, ByVal currentUser As String, ByVal isAdmin As Boolean, ByVal lstIdMandataires As List(Of Long), ByVal taskNumberActivate As Boolean, ByVal loadAllTask As Boolean, ByVal dateModifDe As Date, ByVal dateModifA As Date) As SortableBindingList(Of Task) Implements ITaskDAL.GetTackListOfUser


        ' Returns open tasks (STATUS 1) assigned to idUser or to any listed delegate. The
        ' PGDOC_USAGER join keeps only assignments whose user row exists.
        Dim resultList As New SortableBindingList(Of Task)
        Dim command As New SqlCommand()
        Dim objDataReader As SqlDataReader = Nothing
        ' préparation de la commande
        command.CommandType = CommandType.Text
        command.Connection = Me.ConnexionMssql
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHTASKOFUSER
        command.CommandText += " INNER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASK.IDTASK = WOFL_TASKASSIGNEDTO.IDTASK" & _
                " INNER JOIN OBJET ON WOFL_TASK.IDTASK = OBJET.ID" & _
                " INNER JOIN PGDOC_USAGER ON WOFL_TASKASSIGNEDTO.IDUSER = PGDOC_USAGER.ID" & _
                " WHERE WOFL_TASK.STATUS = 1"

        'charge toutes les tâches ou bien les charges par rapport à une date limite
        If loadAllTask = False Then
            ' Without loadAllTask, the list keeps tasks that have a due date and were transmitted
            ' within six months of the database server's current time (GETDATE), not the
            ' application's clock.
            command.CommandText += " AND WOFL_TASK.DUEDATE IS NOT NULL AND WOFL_TASK.TRANSMITTEDDATE >= DATEADD(month, -6, GETDATE())"
        Else
            ' With loadAllTask, the date range applies when either bound is set; a missing bound
            ' is opened wide. The upper bound is extended to the last second of its day.
            If dateModifDe <> Date.MinValue OrElse dateModifA <> Date.MinValue Then
                If dateModifDe = Date.MinValue Then dateModifDe = New Date(1753, 1, 1)
                If dateModifA = Date.MinValue Then dateModifA = New Date(3000, 12, 31)

                command.CommandText += " AND WOFL_TASK.TRANSMITTEDDATE BETWEEN @dateModifDe AND @dateModifA"

                MssqlCommun.AddParamToCommand(command, "dateModifDe", SqlDbType.DateTime, dateModifDe)
                Dim d2 As Date = dateModifA.AddDays(1)
                d2 = d2.AddSeconds(-1)
                MssqlCommun.AddParamToCommand(command, "dateModifA", SqlDbType.DateTime, d2)
            End If
        End If

        If lstIdMandataires.Count > 0 Then
            ' With delegates, the user test becomes one parenthesised OR. Delegates 7 and 9 give
            ' "And (WOFL_TASKASSIGNEDTO.IDUSER = @idUser Or WOFL_TASKASSIGNEDTO.IDUSER in (7,9))",
            ' and the parentheses keep the OR from escaping the ANDs before it.
            command.CommandText += " And (WOFL_TASKASSIGNEDTO.IDUSER = @idUser"

            Dim strIdMandataires As String = String.Empty
            Dim strBuilder As New Text.StringBuilder
            For Each item As Long In lstIdMandataires
                strBuilder.Append("," & item.ToString())
            Next
            strBuilder.Remove(0, 1)
            strIdMandataires = " Or WOFL_TASKASSIGNEDTO.IDUSER in (" & strBuilder.ToString() & "))"
            command.CommandText += strIdMandataires
        Else
            command.CommandText += " And WOFL_TASKASSIGNEDTO.IDUSER = @idUser"
        End If
        ' Added after both branches, since each of them uses @idUser.
        MssqlCommun.AddParamToCommand(command, "idUser", SqlDbType.BigInt, idUser)

        Try
            objDataReader = command.ExecuteReader()

            ' récupération des valeurs de retour
            While objDataReader.Read()
                ' loadAllInfosUser False matches SQLFETCHTASKOFUSER, where ordinal 17 is IDPARENT.
                ' It also enables the group-status checks, so rows for closed groups come back as
                ' Nothing and are left out of the list.
                Dim objTask As Task = Me.CreateTaskObjectFromDataReader(objDataReader, True, currentUser, isAdmin, False, taskNumberActivate, False)
                If objTask IsNot Nothing Then resultList.Add(objTask)

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTaskListOfUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskListOfUser") & ex.Message, ex)
        Finally
            ' Closes and then disposes the reader; both are skipped for a reader that is already
            ' closed.
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If
            If command IsNot Nothing Then command.Dispose()
        End Try


        Return resultList
    End Function

    ''' <summary>
    ''' Retourne un objet taskAssignedTo à partir d'un dataReader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateTaskAssignedToObjectFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean) As TaskAssignedTo
        ' Builds one assignment from SQLFETCHTASKASSIGNEDTO's ordinals and loads its user in both
        ' modes.
        Dim resultTaskAssignedTo As New TaskAssignedTo

        ' traitement du datareader
        With resultTaskAssignedTo
            .IdTaskAssignedTo = objReader.GetInt64(0)
            .IdTask = objReader.GetInt64(1)
            .IdUser = objReader.GetInt64(2)
            If Not objReader.IsDBNull(3) Then .IdUserFunction = objReader.GetInt64(3)
            If Not objReader.IsDBNull(4) Then .GroupTask = objReader.GetInt64(4)
            ' CType from String to Char keeps the first character, so "1" becomes '1'.
            If Not objReader.IsDBNull(5) Then .CC = CType(EncodeString(objReader.GetString(5)), Char)
            If Not objReader.IsDBNull(6) Then .CCC = CType(EncodeString(objReader.GetString(6)), Char)

            ' Full mode: FullName is "Nom - FunctionTitle", then " (code)" when a unit code
            ' exists, then a "CC:" prefix when CC is '1', giving for example "CC:N - T (C)".
            If loadAllInfos Then
                ' chargement des infos pour l'utilisateur
                .User = UserData.GetUser(Session, String.Empty, .IdUser, .IdUserFunction, False, True)

                ' calcule le nom complet de l'usager
                If .User IsNot Nothing Then
                    If .IdUserFunction > 0 Then .FullName = .User.Nom & " - " & .User.FunctionTitle
                    If Not String.IsNullOrEmpty(.User.UnitAdminCode) Then .FullName += " (" & .User.UnitAdminCode & ")"
                    ' si CC = 1 (donc CC)
                    If .CC = "1" Then
                        .FullName = "CC:" & .FullName
                    End If
                End If
            Else
                ' Short mode: FullName is just Nom, read without a Nothing test, so GetUser must
                ' find every assignee on this path.
                .User = UserData.GetUser(Session, String.Empty, .IdUser, .IdUserFunction, False, True)
                .FullName = .User.Nom
            End If

        End With

        Return resultTaskAssignedTo

    End Function

    ''' <summary>
    ''' Retourne un objet tache sans enfant à partir d'un dataReader 
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks>13/10/2011 : Ajout ID Object</remarks>
    Private Function CreateTasksWithNoChildDataReader(ByRef objReader As SqlDataReader, taskNumberActivate As Boolean) As Task
        ' Reads by column name through GetOrdinal, so it depends on the names in
        ' GetTasksWithNoChild's SELECT rather than their order. Only these fields are set on the
        ' Task.
        Dim newTask As New Task
        With objReader
            newTask.OSession = Session
            newTask.ID = .GetInt64(.GetOrdinal("IDTASK"))
            If Not .IsDBNull(.GetOrdinal("IDCONVENTION")) Then newTask.IdConvention = .GetInt64(.GetOrdinal("IDCONVENTION"))
            If Not .IsDBNull(.GetOrdinal("TASK_NUMBER")) Then newTask.TaskNumber = .GetInt64(.GetOrdinal("TASK_NUMBER"))
            If Not .IsDBNull(.GetOrdinal("RANK")) Then newTask.Rank = .GetDecimal(.GetOrdinal("RANK"))
            If Not .IsDBNull(.GetOrdinal("TITRE")) Then newTask.Titre = EncodeString(.GetString(.GetOrdinal("TITRE")))
            If Not .IsDBNull(.GetOrdinal("DESCRIPTION")) Then newTask.description = EncodeString(.GetString(.GetOrdinal("DESCRIPTION")))
            If Not .IsDBNull(.GetOrdinal("IDPARENT")) Then newTask.IDParent = .GetInt64(.GetOrdinal("IDPARENT"))
            newTask.TaskNumberActivate = taskNumberActivate
        End With
        Return newTask

    End Function

    ''' <summary>
    ''' Juge du droit d'accés à une tache suivant le filtre d'azimut
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckUniteAdministrative(ByVal assignedToList As SortableBindingList(Of TaskAssignedTo), ByVal uniteSelected As String) As Boolean
        ' Returns True as soon as one assignee's unit code equals one of the comma-separated
        ' codes, ignoring case and surrounding spaces, so "ua1, UA2" accepts an assignee with "
        ' Ua2". An empty assignee list gives False. Each assignee needs a loaded User with a
        ' non-Nothing UnitAdminCode, since Trim is called on it.
        For Each objectAssignedTo As TaskAssignedTo In assignedToList
            For Each codeUnite As String In uniteSelected.Split(New Char() {","c})
                If objectAssignedTo.User.UnitAdminCode.Trim().ToUpper() = codeUnite.Trim().ToUpper() Then
                    Return True
                End If
            Next
        Next
        Return False

    End Function

#End Region

End Class
