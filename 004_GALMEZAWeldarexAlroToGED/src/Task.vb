' Models a task record with display helpers for grids and web parts, persistence through an
' ITaskDAL obtained from DALFactory, and shared wrappers that forward lookups to that DAL. Save
' inserts when ID is not positive and updates otherwise. Around that write it gathers history rows
' when the ConserverHistoriqueDetaille setting allows, rewrites the assignment rows, sends an
' indexing request, and for child tasks recomputes the group task's due date and completion. It
' then logs an event and attaches the history rows to it. Date.MinValue marks an unset date in
' every date field, and the string properties render it as "N/A" or as an empty string. A status
' change is reported as its own event only when OldStatus was set before Save, which
' ReturnToStatusInProgress does.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Identity, title, description, parent and convention members come from GEDObjet. Every
''' constructor chains to the parameterless one, which sets Type to GEDObjetTypes.Task, so shared
''' base code handles each instance as a task.
''' </summary>
Public Class Task
    Inherits GEDObjet

    ''' <summary>
    ''' Shared by all instances and used only by Save, to log a DALException before it is rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Fields"
    Private m_rank As Integer
    Private m_idTaskType As Long
    Private m_titleTaskType As String = String.Empty
    Private m_authorId As Long
    Private m_authorUser As UserData = Nothing
    Private m_groupTaskAuthorUser As UserData = Nothing
    ''' <summary>
    ''' A new task starts InProgress, so IsClosed, IsVisibleBtnEdit and IsVisibleBtnReactivate treat
    ''' it as open until the status is changed.
    ''' </summary>
    Private m_status As StatusType = StatusType.InProgress
    ''' <summary>
    ''' Defaults to 3. ValiderModificationsTask compares it as a plain integer and writes its
    ''' ToString into the history row.
    ''' </summary>
    Private m_priority As Integer = 3
    ''' <summary>
    ''' Date.MinValue is the "not set" marker for this and every other date field below. The *String
    ''' and *StringEmpty properties, the history builders and the group-task recomputation in Save
    ''' all test against it.
    ''' </summary>
    Private m_transmittedDate As Date = Date.MinValue
    Private m_dueDate As Date = Date.MinValue
    Private m_postPonementDate As Date = Date.MinValue
    Private m_postPonementReason As String = String.Empty
    Private m_receptionDate As Date = Date.MinValue
    Private m_completedDate As Date = Date.MinValue
    Private m_groupTaskCreatedDate As Date = Date.MinValue
    ''' <summary>
    ''' Save stamps each entry with this task's ID and GroupTask before inserting it. On update the
    ''' stored rows are deleted first, so this list replaces them entirely. Dispose disposes each
    ''' entry.
    ''' </summary>
    Private m_assignedToList As New SortableBindingList(Of TaskAssignedTo)
    Private m_groupTaskAssignedToList As New SortableBindingList(Of TaskAssignedTo)
    Private m_remark As String = String.Empty
    Private m_authorUserFctId As Long
    Private m_authorEmail As String = String.Empty
    Private m_authorName As String = String.Empty
    Private m_groupTaskAuthorName As String = String.Empty
    Private m_idTaskModel As Long
    Private m_buttonAddEnable As Boolean
    ''' <summary>
    ''' Id of the group task this task belongs to. Save only recomputes the group task when both
    ''' this and IDParent are positive, and the value is copied onto every assignment row.
    ''' </summary>
    Private m_groupTask As Long
    Private m_groupTaskTitleType As String = String.Empty
    Private m_groupTaskTitre As String = String.Empty
    Private m_groupTaskDescription As String = String.Empty
    Private m_idRefPrincipal As Long
    Private m_taskIsLocked As Boolean
    Private m_taskIsLockedByUser As Boolean
    ''' <summary>
    ''' Nothing_ means the previous status is not being tracked. Save then logs a plain modification
    ''' event instead of a status-transition event, so callers that change the status must copy the
    ''' old value here first.
    ''' </summary>
    Private m_oldStatus As StatusType = StatusType.Nothing_
    ''' <summary>
    ''' Session that IsClosed uses to read the parent and group task. It must be assigned before
    ''' IsClosed, or IsVisibleBtnEdit, is read on a task that has a parent.
    ''' </summary>
    Private m_osession As DALSession
    ''' <summary>
    ''' Filled during Save only when detailed history is enabled. Otherwise it stays Nothing, and
    ''' Save checks for Nothing before saving the rows.
    ''' </summary>
    Private m_historiqueModifications As HistoryList = Nothing
    Private m_historiqueCreation As HistoryList = Nothing
    Private m_postponementAsked As Boolean
    Private m_postponementAskedBy As Long

    ''' <summary>
    ''' Represent the Group where the tasks belong to
    ''' </summary>
    ''' <remarks>in the database, is saved in GRP_NO and it's an int(32)</remarks>
    Private m_GroupTaskNumberToString As String = String.Empty
    Private m_NoAction As Long
    Private m_NoCommande As Long
    Private m_TitleRefPrincipal As String = String.Empty
    Private m_emailIsSend As Boolean
    ''' <summary>
    ''' Truncation length applied by DescriptionRemarque only when both description and remark are
    ''' present. Each side is cut to 15 characters plus "[...]".
    ''' </summary>
    Private Const description_remarque_maxLength = 15


#End Region 'Fields

#Region "Properties"

    Public Property Rank() As Integer
        Get
            Return m_rank
        End Get
        Set(ByVal value As Integer)
            m_rank = value
        End Set
    End Property

    Public Property IdTaskType() As Long
        Get
            Return m_idTaskType
        End Get
        Set(ByVal value As Long)
            m_idTaskType = value
        End Set
    End Property

    Public Property AuthorId() As Long
        Get
            Return m_authorId
        End Get
        Set(ByVal value As Long)
            m_authorId = value
        End Set
    End Property

    Public Property Status() As StatusType
        Get
            Return m_status
        End Get
        Set(ByVal value As StatusType)
            m_status = value
        End Set
    End Property

    Public Property Priority() As Integer
        Get
            Return m_priority
        End Get
        Set(ByVal value As Integer)
            m_priority = value
        End Set
    End Property

    Public Property TransmittedDate() As Date
        Get
            Return m_transmittedDate
        End Get
        Set(ByVal value As Date)
            m_transmittedDate = value
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            Return m_dueDate
        End Get
        Set(ByVal value As Date)
            m_dueDate = value
        End Set
    End Property

    Public Property PostPonementDate() As Date
        Get
            Return m_postPonementDate
        End Get
        Set(ByVal value As Date)
            m_postPonementDate = value
        End Set
    End Property

    Public Property PostPonementReason() As String
        Get
            Return m_postPonementReason
        End Get
        Set(ByVal value As String)
            m_postPonementReason = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the date a web part should sort and show. With no due date it returns Date.MaxValue,
    ''' so an ascending sort places unscheduled tasks last. When a due date exists, a set
    ''' postponement date takes precedence over it. A postponement date is ignored when there is no
    ''' due date, and every branch assigns a value, so the result is never null.
    ''' </summary>
    Public ReadOnly Property DueDateWebpart() As Nullable(Of DateTime)
        Get
            Dim returnValue As Nullable(Of DateTime)
            If m_dueDate = Date.MinValue Then
                returnValue = Date.MaxValue
            ElseIf m_postPonementDate <> Date.MinValue Then
                returnValue = m_postPonementDate
            Else
                returnValue = m_dueDate
            End If
            Return returnValue
        End Get
    End Property
    Public Property CompletedDate() As Date
        Get
            Return m_completedDate
        End Get
        Set(ByVal value As Date)
            m_completedDate = value
        End Set
    End Property

    Public Property GroupTaskCreatedDate() As Date
        Get
            Return m_groupTaskCreatedDate
        End Get
        Set(ByVal value As Date)
            m_groupTaskCreatedDate = value
        End Set
    End Property

    Public Property AssignedToList() As SortableBindingList(Of TaskAssignedTo)
        Get
            Return m_assignedToList
        End Get
        Set(ByVal value As SortableBindingList(Of TaskAssignedTo))
            m_assignedToList = value
        End Set
    End Property

    ''' <summary>
    ''' Joins FullName values as ", A, B" and then strips the leading two characters to give "A, B".
    ''' An empty list, or one whose joined text is empty, yields "N/A".
    ''' </summary>
    Public ReadOnly Property AssignedToNames() As String
        Get
            Dim assignedNames As New System.Text.StringBuilder
            If m_assignedToList.Count > 0 Then
                For Each tq As TaskAssignedTo In m_assignedToList
                    assignedNames.Append(", " & tq.FullName)
                Next
                assignedNames.Remove(0, 2)
            End If
            If assignedNames.Length = 0 Then
                assignedNames.Append("N/A")
            End If
            Return assignedNames.ToString
        End Get
    End Property
    Public Property GroupTaskAssignedToList() As SortableBindingList(Of TaskAssignedTo)
        Get
            Return m_groupTaskAssignedToList
        End Get
        Set(ByVal value As SortableBindingList(Of TaskAssignedTo))
            m_groupTaskAssignedToList = value
        End Set
    End Property

    ''' <summary>
    ''' Same joining rule as AssignedToNames, applied to the group task's assignment list. Two
    ''' entries X and Y give "X, Y", and none gives "N/A".
    ''' </summary>
    Public ReadOnly Property GroupTaskAssignedToNames() As String
        Get
            Dim assignedToNames As New System.Text.StringBuilder
            If m_groupTaskAssignedToList.Count > 0 Then
                For Each tq As TaskAssignedTo In m_groupTaskAssignedToList
                    assignedToNames.Append(", " & tq.FullName)
                Next
                assignedToNames.Remove(0, 2)
            End If
            If assignedToNames.Length = 0 Then
                assignedToNames.Append("N/A")
            End If
            Return assignedToNames.ToString
        End Get
    End Property

    ''' <summary>
    ''' Joins e-mail addresses with ", " and strips the leading separator. Unlike the name
    ''' properties there is no "N/A" fallback, so an empty list returns an empty string.
    ''' </summary>
    Public ReadOnly Property AssignedToEmail() As String
        Get
            Dim assignedEmails As New System.Text.StringBuilder
            If m_assignedToList.Count > 0 Then
                For Each tq As TaskAssignedTo In m_assignedToList
                    assignedEmails.Append(", " & tq.Email)
                Next
                assignedEmails.Remove(0, 2)
            End If
            Return assignedEmails.ToString
        End Get
    End Property

    Public Property TitleTaskType() As String
        Get
            Return m_titleTaskType
        End Get
        Set(ByVal value As String)
            m_titleTaskType = value
        End Set
    End Property

    ''' <summary>
    ''' Represents the user's details
    ''' </summary>
    Public Property AuthorUser() As UserData
        Get
            Return m_authorUser
        End Get
        Set(ByVal value As UserData)
            m_authorUser = value
        End Set
    End Property

    ''' <summary>
    ''' Represents the user's details of the Group Task
    ''' </summary>
    Public Property GroupTaskAuthorUser() As UserData
        Get
            Return m_groupTaskAuthorUser
        End Get
        Set(ByVal value As UserData)
            m_groupTaskAuthorUser = value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return m_remark
        End Get
        Set(ByVal value As String)
            m_remark = value
        End Set
    End Property

    Public Property GroupTask() As Long
        Get
            Return m_groupTask
        End Get
        Set(ByVal value As Long)
            m_groupTask = value
        End Set
    End Property

    Public Property GroupTaskTitleType() As String
        Get
            Return m_groupTaskTitleType
        End Get
        Set(ByVal value As String)
            m_groupTaskTitleType = value
        End Set
    End Property

    Public Property GroupTaskTitre() As String
        Get
            Return m_groupTaskTitre
        End Get
        Set(ByVal value As String)
            m_groupTaskTitre = value
        End Set
    End Property

    Public Property GroupTaskDescription() As String
        Get
            Return m_groupTaskDescription
        End Get
        Set(ByVal value As String)
            m_groupTaskDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Returns only the title when the description is empty or equal to the title. Otherwise title
    ''' and description are joined by a carriage return and line feed, so grids show them on two
    ''' lines.
    ''' </summary>
    Public ReadOnly Property GroupTaskTitreDescription() As String
        Get
            If m_groupTaskTitre = m_groupTaskDescription OrElse String.IsNullOrEmpty(m_groupTaskDescription) Then
                Return m_groupTaskTitre
            Else
                Return m_groupTaskTitre & vbCrLf & m_groupTaskDescription
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as GroupTaskTitreDescription, but built from this task's own Titre and
    ''' description.
    ''' </summary>
    Public ReadOnly Property TitreDescription() As String
        Get
            If Titre = description OrElse String.IsNullOrEmpty(description) Then
                Return Titre
            Else
                Return Titre & vbCrLf & description
            End If
        End Get
    End Property

    Public Property IdRefPrincipal() As Long
        Get
            Return m_idRefPrincipal
        End Get
        Set(ByVal value As Long)
            m_idRefPrincipal = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the four real statuses to localized resource text. Nothing_ and any value outside the
    ''' enum fall through the Select and return an empty string.
    ''' </summary>
    Public ReadOnly Property StatusDescription() As String
        Get
            Dim MyReturnValue As String = String.Empty
            Select Case m_status
                Case StatusType.InProgress
                    MyReturnValue = My.Resources.Task.StatusTypeInProgress
                Case StatusType.Completed
                    MyReturnValue = My.Resources.Task.StatusTypeCompleted
                Case StatusType.Cancelled
                    MyReturnValue = My.Resources.Task.StatusTypeCancelled
                Case StatusType.Destroyed
                    MyReturnValue = My.Resources.Task.StatusTypeDestroyed
            End Select
            Return MyReturnValue
        End Get
    End Property

    Public Property AuthorUserFctId() As Long
        Get
            Return m_authorUserFctId
        End Get
        Set(ByVal value As Long)
            m_authorUserFctId = value
        End Set
    End Property

    ''' <summary>
    ''' On first read, a missing name is copied from AuthorUser.Nom and cached in the field. A later
    ''' change of AuthorUser therefore does not change the name unless the field is cleared through
    ''' the setter. "N/A" is returned but never stored, so a later AuthorUser can still fill the
    ''' name.
    ''' </summary>
    Public Property AuthorName() As String
        Get
            If String.IsNullOrEmpty(m_authorName) AndAlso m_authorUser IsNot Nothing Then
                m_authorName = m_authorUser.Nom
            End If
            If String.IsNullOrEmpty(m_authorName) Then
                Return "N/A"
            Else
                Return m_authorName
            End If
        End Get
        Set(ByVal value As String)
            m_authorName = value
        End Set
    End Property


    ''' <summary>
    ''' Same lazy copy and "N/A" fallback as AuthorName, drawn from GroupTaskAuthorUser.Nom instead.
    ''' </summary>
    Public Property GroupTaskAuthorName() As String
        Get
            If String.IsNullOrEmpty(m_groupTaskAuthorName) AndAlso m_groupTaskAuthorUser IsNot Nothing Then
                m_groupTaskAuthorName = m_groupTaskAuthorUser.Nom
            End If
            If String.IsNullOrEmpty(m_groupTaskAuthorName) Then
                Return "N/A"
            Else
                Return m_groupTaskAuthorName
            End If
        End Get
        Set(ByVal value As String)
            m_groupTaskAuthorName = value
        End Set
    End Property

    ''' <summary>
    ''' Lazily copies AuthorUser.Email into the field like AuthorName does, but with no fallback
    ''' text. It returns an empty string when neither source has a value.
    ''' </summary>
    Public Property AuthorEmail() As String
        Get
            If String.IsNullOrEmpty(m_authorEmail) AndAlso m_authorUser IsNot Nothing Then
                m_authorEmail = m_authorUser.Email
            End If
            Return m_authorEmail
        End Get
        Set(ByVal value As String)
            m_authorEmail = value
        End Set
    End Property

    ''' <summary>
    ''' An unset due date gives "N/A" even when a postponement date exists. Otherwise a set
    ''' postponement date wins over the due date. "{0:d}" formats as the current culture's short
    ''' date.
    ''' </summary>
    Public ReadOnly Property DueDateString() As String
        Get
            If m_dueDate = Date.MinValue Then
                Return "N/A"
            Else
                If m_postPonementDate <> Date.MinValue Then
                    Return String.Format("{0:d}", m_postPonementDate)
                Else
                    Return String.Format("{0:d}", m_dueDate)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Blank-when-unset version for editing forms. It always shows the original due date and
    ''' ignores any postponement.
    ''' </summary>
    Public ReadOnly Property DueDateStringEmpty() As String
        Get
            If m_dueDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_dueDate)
            End If
        End Get
    End Property

    Public ReadOnly Property CompletedDateString() As String
        Get
            If m_completedDate = Date.MinValue Then
                Return "N/A"
            Else
                Return String.Format("{0:d}", m_completedDate)
            End If
        End Get
    End Property

    Public ReadOnly Property CompletedDateStringEmpty() As String
        Get
            If m_completedDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_completedDate)
            End If
        End Get
    End Property

    Public ReadOnly Property TransmittedDateString() As String
        Get
            If m_transmittedDate = Date.MinValue Then
                Return "N/A"
            Else
                Return String.Format("{0:d}", m_transmittedDate)
            End If
        End Get
    End Property

    Public ReadOnly Property TransmittedDateStringEmpty() As String
        Get
            If m_transmittedDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_transmittedDate)
            End If
        End Get
    End Property

    Public ReadOnly Property PostPonementDateString() As String
        Get
            If m_postPonementDate = Date.MinValue Then
                Return "N/A"
            Else
                Return String.Format("{0:d}", m_postPonementDate)
            End If
        End Get
    End Property

    Public ReadOnly Property PostPonementDateStringEmpty() As String
        Get
            If m_postPonementDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_postPonementDate)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses an empty string rather than "N/A" when the group task creation date is unset.
    ''' </summary>
    Public ReadOnly Property GroupTaskCreatedDateString() As String
        Get
            If m_groupTaskCreatedDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_groupTaskCreatedDate)
            End If
        End Get
    End Property


    Public Property ReceptionDate() As Date
        Get
            Return m_receptionDate
        End Get
        Set(ByVal value As Date)
            m_receptionDate = value
        End Set
    End Property

    ''' <summary>
    ''' Blank-when-unset rendering of the reception date. There is no "N/A" variant of this one.
    ''' </summary>
    Public ReadOnly Property ReceptionDateString() As String
        Get
            If m_receptionDate = Date.MinValue Then
                Return String.Empty
            Else
                Return String.Format("{0:d}", m_receptionDate)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Instruct the Grid to use a Template that must have a ID called 'ButtonAdd'
    ''' </summary>
    Public ReadOnly Property ButtonAddVisible() As Boolean
        Get
            ' A task whose ID is zero or less has not been saved, so the grid shows the Add
            ' template. IDVisible is the exact inverse of this test.
            If ID > 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' Instruct the Grid to use a Template that must have a ID called 'ID'
    ''' </summary>
    Public ReadOnly Property IDVisible() As Boolean
        Get
            If ID > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tell the web UI if the task is gonna be deleted
    ''' </summary>
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            ' Only Destroyed counts as deleted. Cancelled and Completed tasks report False.
            If Status = StatusType.Destroyed Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tell the web UI if the task is gonna be deleted
    ''' </summary>
    Public ReadOnly Property TextTaskDeleted() As String
        Get
            ' Destroyed tasks get the localized destroyed label, and every other status shows "-".
            If Status = StatusType.Destroyed Then
                Return My.Resources.Task.TacheDetruite
            Else
                Return "-"
            End If
        End Get
    End Property

    Public Property ButtonAddEnable() As Boolean
        Get
            Return m_buttonAddEnable
        End Get
        Set(ByVal value As Boolean)
            m_buttonAddEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh table on each read, so callers may modify it freely. The numbers 1 to 4 match
    ''' the StatusType values but are stored as text because the value column is typed String.
    ''' Nothing_ is left out, so a bound list cannot select it.
    ''' </summary>
    Public Shared ReadOnly Property StatusList() As DataTable
        Get
            Dim MyDT As New DataTable
            MyDT.Columns.Add("text")
            MyDT.Columns.Add("value", GetType(System.String))

            MyDT.Rows.Add(My.Resources.Task.StatusTypeInProgress, 1)
            MyDT.Rows.Add(My.Resources.Task.StatusTypeCompleted, 2)
            MyDT.Rows.Add(My.Resources.Task.StatusTypeCancelled, 3)
            MyDT.Rows.Add(My.Resources.Task.StatusTypeDestroyed, 4)

            Return MyDT
        End Get
    End Property

    Public Shared ReadOnly Property StatusInProgressDescription() As String
        Get
            Return My.Resources.Task.StatusTypeInProgress
        End Get
    End Property

    Public Shared ReadOnly Property StatusTypeCompletedDescription() As String
        Get
            Return My.Resources.Task.StatusTypeCompleted
        End Get
    End Property

    Public Shared ReadOnly Property StatusTypeCancelledDescription() As String
        Get
            Return My.Resources.Task.StatusTypeCancelled
        End Get
    End Property

    Public Property IdTaskModel() As Long
        Get
            Return m_idTaskModel
        End Get
        Set(ByVal value As Long)
            m_idTaskModel = value
        End Set
    End Property

    Public Property IsTaskLocked() As Boolean
        Get
            Return m_taskIsLocked
        End Get
        Set(ByVal value As Boolean)
            m_taskIsLocked = value
        End Set
    End Property

    Public Property IsTaskLockedByUser() As Boolean
        Get
            Return m_taskIsLockedByUser
        End Get
        Set(ByVal value As Boolean)
            m_taskIsLockedByUser = value
        End Set
    End Property

    Public Property OldStatus() As StatusType
        Get
            Return m_oldStatus
        End Get
        Set(ByVal value As StatusType)
            m_oldStatus = value
        End Set
    End Property

    Public Property OSession() As DALSession
        Get
            Return m_osession
        End Get
        Set(ByVal value As DALSession)
            m_osession = value
        End Set
    End Property

    Public ReadOnly Property IsClosed() As Boolean
        Get
            ' Any status other than InProgress closes the task itself, without touching the
            ' database.
            If m_status <> StatusType.InProgress Then Return True

            ' A child task is also closed when its parent, or its group task, is no longer
            ' InProgress. Each read does a fresh fetch through OSession, so reading this property
            ' on a child can cost one or two database queries.
            If IDParent > 0 Then
                If GetTaskSimple(IDParent, OSession).Status <> StatusType.InProgress Then Return True

                ' The group task is only fetched when it differs from the parent, which avoids
                ' reading the same record twice when the parent is the group.
                If IDParent <> GroupTask AndAlso GetTaskSimple(GroupTask, OSession).Status <> StatusType.InProgress Then Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Locked if a closed task belongs to the group task. 
    ''' </summary>
    Public ReadOnly Property IsVisibleBtnEdit() As Boolean
        Get
            ' Checks run from cheapest to costliest: an unsaved task, then a lock held by someone
            ' else, then IsClosed. The "r AndAlso" guards stop the database reads inside IsClosed
            ' once the button is already hidden.
            Dim r As Boolean = True
            If Me.ID < 1 Then
                'Ajouter
                r = False
            End If
            If r AndAlso IsTaskLocked AndAlso Not IsTaskLockedByUser Then
                'Object is locked but the user was found in the ACL of the Object.
                r = False
            End If
            If r AndAlso IsClosed Then
                'Task is Locked
                r = False
            End If
            Return r
        End Get
    End Property

    'Clone la methode IsVisibleBtnEdit est fait cette propriete
    ''' <summary>
    ''' Locked if a closed task belongs to the group task. 
    ''' </summary>
    Public ReadOnly Property IsVisibleBtnReactivate() As Boolean
        Get
            ' Offered only for tasks that are not InProgress, and hidden again when another user
            ' holds the lock. Unlike IsVisibleBtnEdit it looks only at this task's own status, not
            ' at its parent or group task.
            Dim r As Boolean = False
            If Me.Status <> StatusType.InProgress Then
                'Task is Locked
                r = True
                If IsTaskLocked AndAlso Not IsTaskLockedByUser Then
                    'Object is locked but the user was found in the ACL of the Object.
                    r = False
                End If
            End If
            Return r
        End Get
    End Property
    Private _TaskNumber As Long
    Public Property TaskNumber() As Long
        Get
            Return _TaskNumber
        End Get
        Set(value As Long)
            _TaskNumber = value
        End Set
    End Property
    Private _TaskNumberActivate As Boolean
    Public Property TaskNumberActivate() As Boolean
        Get
            Return _TaskNumberActivate
        End Get
        Set(value As Boolean)
            _TaskNumberActivate = value
        End Set
    End Property
    Private _GroupTaskNumber As Long
    Public Property GroupTaskNumber() As Long
        Get
            Return _GroupTaskNumber
        End Get
        Set(value As Long)
            _GroupTaskNumber = value
        End Set
    End Property
    ''' <summary>
    ''' A root task, with IDParent equal to 0, shows its TaskNumber. A child shows its Rank among
    ''' its siblings instead.
    ''' </summary>
    Public ReadOnly Property GetTaskNumber() As Long
        Get
            If Me.IDParent = 0 Then
                Return Me.TaskNumber
            Else
                Return Me.Rank
            End If
        End Get
    End Property

    Public Property PostponementAsked() As Boolean
        Get
            Return m_postponementAsked
        End Get
        Set(ByVal value As Boolean)
            m_postponementAsked = value
        End Set
    End Property

    Public Property PostponementAskedBy() As Long
        Get
            Return m_postponementAskedBy
        End Get
        Set(ByVal value As Long)
            m_postponementAskedBy = value
        End Set
    End Property


    Public ReadOnly Property GroupTaskNumberToString() As String
        Get
            ' A root task returns the stored text field as it stands. A child converts
            ' GroupTaskNumber with CStr, so group number 12 gives "12".
            If Me.IDParent = 0 Then
                Return Me.m_GroupTaskNumberToString
            Else
                Return CStr(Me.GroupTaskNumber)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Represent the title of TaskParent or TaskGroup depend of the Task property ID, ID Parent and groupTaskId
    ''' </summary>
    Public Property TitleRefPrincipal() As String
        Get
            Return Me.m_TitleRefPrincipal
        End Get
        Set(ByVal value As String)
            Me.m_TitleRefPrincipal = value
        End Set
    End Property

    ''' <summary>
    ''' represent the NoAction that the user want.
    ''' </summary>
    Public Property NoAction() As Long
        Get
            Return Me.m_NoAction
        End Get
        Set(ByVal value As Long)
            Me.m_NoAction = value
        End Set
    End Property

    ''' <summary>
    ''' represent the NoCommande that the user want. 
    ''' </summary>
    Public Property NoCommande() As Long
        Get
            Return Me.m_NoCommande
        End Get
        Set(ByVal value As Long)
            Me.m_NoCommande = value
        End Set
    End Property
    Public Property IsEmailSend() As Boolean
        Get
            Return Me.m_emailIsSend
        End Get
        Set(ByVal value As Boolean)
            Me.m_emailIsSend = value
        End Set
    End Property

    Public ReadOnly Property DescriptionRemarque() As String
        Get
            ' With no description, the remark alone is shown. A remark longer than 30 characters
            ' is cut to its first 25 characters plus "[...]", so a 31-character remark shows 25
            ' characters and "[...]", and a 30-character remark is shown whole. Both blank returns
            ' an empty string.
            If String.IsNullOrWhiteSpace(Me.description) Then
                If String.IsNullOrWhiteSpace(Me.m_remark) Then
                    Return ""
                End If
                Return If(Len(Me.m_remark) > 30, Me.m_remark.Substring(0, 25) & "[...]", Me.m_remark)
            Else
                ' With a description and no remark, the same 30/25 rule is applied to the
                ' description alone.
                If String.IsNullOrWhiteSpace(Me.m_remark) Then
                    Return If(Len(Me.description) > 30, Me.description.Substring(0, 25) & "[...]", Me.description)
                End If
            End If
            ' Reached only when both texts are present. Each is cut to
            ' description_remarque_maxLength characters, so a 20-character description and a
            ' 10-character remark give 15 characters + "[...] / " + the whole remark.
            Dim description_final As String = If(Me.description.Length > description_remarque_maxLength, Me.description.Substring(0, description_remarque_maxLength) & "[...]", Me.description)
            Dim remarque_final As String = If(Me.Remark.Length > description_remarque_maxLength, Me.Remark.Substring(0, description_remarque_maxLength) & "[...]", Me.Remark)
            Return description_final + " / " + remarque_final
        End Get
    End Property

    ''' <summary>
    ''' Same choice of which parts to show as DescriptionRemarque, but without truncation. Both
    ''' present gives "description / remark", and both blank gives an empty string.
    ''' </summary>
    Public ReadOnly Property DescriptionRemarqueComplet() As String
        Get
            If String.IsNullOrWhiteSpace(Me.description) Then
                If String.IsNullOrWhiteSpace(Me.m_remark) Then
                    Return ""
                End If
                Return Me.m_remark
            Else
                If String.IsNullOrWhiteSpace(Me.m_remark) Then
                    Return Me.description
                End If
            End If

            Dim description_final As String = Me.description
            Dim remarque_final As String = Me.Remark

            Return description_final + " / " + remarque_final
        End Get
    End Property

    Private _RankCommande As Long
    Public Property RankCommande() As Long
        Get
            Return _RankCommande
        End Get
        Set(value As Long)
            _RankCommande = value
        End Set
    End Property

    Private _RankAction As Long
    Public Property RankAction() As Long
        Get
            Return _RankAction
        End Get
        Set(value As Long)
            _RankAction = value
        End Set
    End Property


    ''' <summary>
    ''' Values 1 to 4 are the ones StatusList offers. Nothing_ = -1 is only used as the untracked
    ''' default of OldStatus.
    ''' </summary>
    Public Enum StatusType
        Nothing_ = -1
        InProgress = 1
        Completed = 2
        Cancelled = 3
        Destroyed = 4
    End Enum


#End Region 'Properties

#Region "Constructors"

    ''' <summary>
    ''' Every other constructor chains here, so each task gets the task object type and the "task"
    ''' icon key before any other field is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Type = GEDObjetTypes.Task
        NumeroIcone = "task"
    End Sub

    Public Sub New(ByVal id As Long)
        Me.New()
        Me.ID = id
    End Sub

    ''' <summary>
    ''' Builds a task with a known ID, convention, title and description. All other fields keep
    ''' their declared defaults.
    ''' </summary>
    Public Sub New(ByVal id As Long, ByVal idConvention As Long, ByVal title As String, ByVal description As String)
        Me.New()
        Me.ID = id
        Me.IdConvention = idConvention
        Titre = title
        Me.description = description
    End Sub

    ''' <summary>
    ''' Fills every core field from the arguments but does not assign ID, unlike the constructors
    ''' that take one.
    ''' </summary>
    Public Sub New(ByVal idConvention As Long, ByVal title As String, ByVal description As String, ByVal idParent As Long, ByVal rank As Integer, ByVal idTaskType As Long, ByVal authorId As Long,
                   ByVal status As StatusType, ByVal transmittedDate As Date, ByVal dueDate As Date, ByVal postPonementDate As Date, ByVal postPonementReason As String, ByVal completedDate As Date, idUnitAdm As Long)
        Me.New()
        Me.IdConvention = idConvention
        Titre = title
        Me.description = description
        Me.IDParent = idParent
        Me.Rank = rank
        Me.IdTaskType = idTaskType
        Me.AuthorId = authorId
        Me.Status = status
        Me.TransmittedDate = transmittedDate
        Me.DueDate = dueDate
        Me.PostPonementDate = postPonementDate
        Me.PostPonementReason = postPonementReason
        Me.CompletedDate = completedDate
        Me.IdUniteAdministrative = idUnitAdm
    End Sub

    ''' <summary>
    ''' Used for grid placeholder rows under a parent. ID stays unassigned here, which is what
    ''' ButtonAddVisible and IDVisible test.
    ''' </summary>
    Public Sub New(idParent As Long, buttonAddEnable As Boolean)
        Me.New()
        Me.IDParent = idParent
        Me.ButtonAddEnable = buttonAddEnable
    End Sub

    Public Sub New(id As Long, idParent As Long)
        Me.New()
        Me.ID = id
        Me.IDParent = idParent
    End Sub


#End Region 'Constructors

#Region "Methods"

    ''' <summary>
    ''' Order matters throughout. History is gathered before the row is written, assignments are
    ''' rewritten after it, the indexing request and group-task update follow, and the event is
    ''' logged last so its id can be stamped on the history rows.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)

        Try
            ' Stays Ajouter on the insert path. The update path replaces it with Modifier or with
            ' a status-transition event.
            Dim eventType As TypeEvenement = TypeEvenement.Ajouter

            Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")

            If ID > 0 Then
                'Modifier
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                    OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The comparison must run before UpdateTask, because ValiderModificationsTask
                    ' reloads the stored row and diffs against it, and after the update it would
                    ' find no differences. In VB, comparing a String with "= Nothing" is also true
                    ' for an empty string, so a missing or empty setting enables history just like
                    ' "TRUE".
                    m_historiqueModifications = GEDObjet.ValiderModificationsObjet(Me)
                    ValiderModificationsTask(objSession)
                End If

                ' After the update, the stored assignment rows for this task are deleted so that
                ' the loop below can reinsert the current list.
                objDAL.UpdateTask(Me)
                eventType = TypeEvenement.Modifier


                ' Only runs when a caller recorded the previous status. For example, OldStatus
                ' Completed with Status InProgress logs EnCours, while OldStatus InProgress with
                ' Status InProgress matches no branch and leaves Modifier.
                If OldStatus <> StatusType.Nothing_ Then
                    If Status = StatusType.Destroyed AndAlso OldStatus <> StatusType.Destroyed Then
                        eventType = TypeEvenement.Supprimer

                    ElseIf Status = StatusType.Cancelled AndAlso OldStatus <> StatusType.Cancelled Then
                        eventType = TypeEvenement.Annulation

                    ElseIf Status = StatusType.Completed AndAlso OldStatus <> StatusType.Completed Then
                        eventType = TypeEvenement.Complete

                    ElseIf Status = StatusType.InProgress AndAlso OldStatus <> StatusType.InProgress Then
                        eventType = TypeEvenement.EnCours
                    End If
                End If

                'Supprimer toutes les assignations de la tâche
                objDAL.DeleteAllListAssignedTo(Me.ID)
            Else
                '1 - Create the object in the DB
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                    OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' Creation history is built from the in-memory values before the insert. Its
                    ' rows only receive an event id, and are only saved, after the event is logged
                    ' at the end of Save.
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    ConserverHistoriqueCreationTask(objSession)
                End If

                ' After the insert, a standard ACL is created, with the parent object fetched by
                ' IDParent passed alongside the task.
                objDAL.InsertTask(Me)

                '2 - Create the ACL for the Document
                Dim aclManager As DACLManager = DACLManager.GetInstance()
                aclManager.CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
            End If

            'Insérer les assignations de la tâche s'il y a
            If m_assignedToList.Count > 0 Then
                ' On both paths the list written here becomes the full set of stored assignments.
                ' Each row takes this task's ID and GroupTask as they stand after the insert or
                ' update.
                For Each ta As TaskAssignedTo In m_assignedToList
                    ta.IdTask = Me.ID
                    ta.GroupTask = Me.GroupTask
                    objDAL.InsertAssignedTo(ta)
                Next
            End If

            ' An indexing request is sent on every successful save, after the task and assignment
            ' writes.
            Dim cmd As New Ged.Command.SendIndexingRequestCommand(ID, IdConvention, objSession)
            cmd.Executer()

            'On met à jour la date d'échéance de la tâche groupe
            If Me.IDParent > 0 AndAlso Me.GroupTask > 0 Then
                ' Only a child task that belongs to a group can change the group task's due date
                ' or completion.
                Dim taskGroupDueDate As Date
                Dim taskGroupCompletedDate As Date = Date.MinValue
                Dim taskComplete As Boolean = False
                ' Starts True and turns False only when a same-type task with a real completed
                ' date is found. If every same-type task is cancelled with no completed date, the
                ' group task becomes Cancelled.
                Dim taskCancelled As Boolean = True

                'Verify if the duDate change
                taskGroupDueDate = GetMaxDueDate(objSession, Me.GroupTask)

                'Verify if the the Completed Date change
                If Me.CompletedDate <> Date.MinValue OrElse Me.Status = StatusType.Cancelled Then
                    ' The task type's IsGenerateCompletedDate flag decides whether completion
                    ' rolls up to the group. The check is only entered once this task has a
                    ' completed date or is cancelled.
                    Dim tp As TaskType = TaskType.GetTaskType(objSession, Me.IdTaskType)
                    If tp.IsGenerateCompletedDate Then
                        ' Reads the group's tasks after this task has been written. Only tasks of
                        ' the same type as this one take part in the check.
                        Dim lstTask As SortableBindingList(Of Task) = GetTaskListByGroup(objSession, Me.GroupTask, False, False, String.Empty)
                        If lstTask.Count > 0 Then
                            taskComplete = True
                            For Each ta As Task In lstTask
                                'Verifier si chaque tâche avec le meme type a la date complétée de remplie
                                If ta.IdTaskType = Me.IdTaskType Then
                                    ' One same-type task with no completed date that is not
                                    ' cancelled blocks the roll-up and ends the scan.
                                    If ta.CompletedDate = Date.MinValue AndAlso ta.Status <> StatusType.Cancelled Then
                                        taskComplete = False
                                        Exit For
                                    Else
                                        'On prend la date complétée la plus élevée comme date de la sous-tâche
                                        If ta.CompletedDate > taskGroupCompletedDate Then
                                            ' The group's completed date is the latest completed
                                            ' date among same-type tasks. For example, dates D1 <
                                            ' D2 give D2.
                                            taskGroupCompletedDate = ta.CompletedDate
                                            taskCancelled = False
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                ' The group task is rewritten when a maximum due date was found or when all
                ' same-type tasks are finished. If GetMaxDueDate returns Date.MinValue, the
                ' group's due date is left untouched.
                If taskGroupDueDate <> Date.MinValue OrElse taskComplete Then
                    Dim taskGroup As Task = GetTask(Me.GroupTask, objSession)
                    If taskGroup IsNot Nothing Then
                        If taskGroupDueDate <> Date.MinValue Then
                            taskGroup.DueDate = taskGroupDueDate
                        End If
                        If taskComplete Then
                            If taskCancelled Then
                                taskGroup.Status = StatusType.Cancelled
                            Else
                                taskGroup.CompletedDate = taskGroupCompletedDate
                                taskGroup.Status = StatusType.Completed
                            End If
                        End If
                        ' The group task is written directly through the DAL, not through Save, so
                        ' no history, event, assignment rewrite or indexing request is produced
                        ' for it.
                        objDAL.UpdateTask(taskGroup)
                    End If
                End If
            End If

            ' The event id is kept in IdCreatedEvent and stamped on each history row before that
            ' row is saved.
            Dim MyEvent As Evenement = GestionnaireEvenements.LoguerEvenement(eventType, ID, GEDEntiteTypes.Tache, Me.Titre, objSession)
            Me.IdCreatedEvent = MyEvent.IdEvenement
            ' Only Modifier and Ajouter events get history rows saved here. When a
            ' status-transition event replaced Modifier, the collected modification rows are not
            ' saved.
            If eventType = TypeEvenement.Modifier Then
                If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                    For Each Historique As History In m_historiqueModifications
                        Historique.IdEvenement = IdCreatedEvent
                        Historique.Save(objSession)
                    Next
                End If
            ElseIf eventType = TypeEvenement.Ajouter Then
                If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                    For Each Historique As History In m_historiqueCreation
                        Historique.IdEvenement = IdCreatedEvent
                        Historique.Save(objSession)
                    Next
                End If
            End If

        Catch ex As DALException
            ' Only a DALException is logged, with the task ID, before being rethrown. Other
            ' exception types leave Save unlogged.
            m_logger.Error("Error in sub save : Task ID=" & ID.ToString, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes the whole subtree, children first, then this task's row. Each task gets a removal
    ''' request for its index, and finally a deletion event is logged.
    ''' </summary>
    Public Overloads Overrides Sub Delete(ByVal objSession As DALSession)
        Try
            ' Delete the task children
            Dim LCT As SortableBindingList(Of Task) = GetChildTaskList(ID, objSession, True, String.Empty)
            If LCT.Count > 0 Then
                For Each lstChild As Task In LCT
                    ' The recursive call removes grandchildren before their parent, and that call
                    ' already sends the child's own removal command and logs its event. The
                    ' removal command sent just after it therefore repeats the request for the
                    ' same child.
                    lstChild.Delete(objSession)
                    Dim cmd2 As New Ged.Command.SendObjectRemovalCommand(lstChild.ID, lstChild.IdConvention, objSession)
                    cmd2.Executer()
                Next
            End If
            Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
            ' This task's own row is deleted only after all of its descendants have been
            ' processed.
            objDAL.DeleteTask(Me)

            Dim cmd As New Ged.Command.SendObjectRemovalCommand(ID, IdConvention, objSession)
            cmd.Executer()

            ' The returned event is not kept, so there is no history attached to a deletion.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, ID, GEDEntiteTypes.Tache, Titre, objSession)
        Catch ex As DALException
            ' "Throw" without an argument keeps the original stack trace for the caller.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Appends one history row per changed field to the list started by
    ''' GEDObjet.ValiderModificationsObjet. Each row's ColumnValue holds the new value, and the
    ''' stored copy is only used for the comparison.
    ''' </summary>
    Private Sub ValiderModificationsTask(ByVal objSession As DALSession)
        ' Rereads the stored version of the task, since the in-memory object already holds the
        ' edited values.
        Dim currentTask As Task = Task.GetTask(ID, objSession)

        If IdTaskType <> currentTask.IdTaskType Then
            ' The type row records the new type's title, looked up by IdTaskType, not its numeric
            ' id.
            Dim typeTache As TaskType = TaskType.GetTaskType(objSession, IdTaskType)
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            historiqueModification.ColumnValue = typeTache.Titre
            historiqueModification.ColumnTitle = My.Resources.Task.Type
            m_historiqueModifications.Add(historiqueModification)
        End If

        If Remark <> currentTask.Remark Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            historiqueModification.ColumnValue = Remark
            historiqueModification.ColumnTitle = My.Resources.Task.Remarque
            m_historiqueModifications.Add(historiqueModification)
        End If

        If AuthorId <> currentTask.AuthorId Then
            ' The author is rendered as Nom followed by the unit code in parentheses when one
            ' exists. For example, a name N with code C gives "N(C)".
            Dim user As UserData = UserData.GetUser(objSession, String.Empty, AuthorId, AuthorUserFctId, True, True)
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Not user.UnitAdminCode Is Nothing Then
                historiqueModification.ColumnValue = user.Nom + "(" + user.UnitAdminCode + ")"
            Else
                historiqueModification.ColumnValue = user.Nom
            End If
            historiqueModification.ColumnTitle = My.Resources.Task.Auteur
            m_historiqueModifications.Add(historiqueModification)
        End If

        '*******************Gerer assigné à*************************************************************
        Dim LastAssignedTo As SortableBindingList(Of TaskAssignedTo) = currentTask.AssignedToList
        Dim newAssignedTo As SortableBindingList(Of TaskAssignedTo) = AssignedToList
        'Lister tous les éléments dans chaque liste
        Dim ListeLastAssignedTo As New List(Of Long)
        Dim ListeNewAssignedTo As New List(Of Long)

        ' The assignments are compared by IdUser only. A change that keeps the same user, such as
        ' toggling CC, adds no row.
        For Each item As TaskAssignedTo In LastAssignedTo
            ListeLastAssignedTo.Add(item.IdUser)
        Next

        For Each item As TaskAssignedTo In newAssignedTo
            ListeNewAssignedTo.Add(item.IdUser)
        Next

        Dim historiqueAssigneAfficheAjout As String = ""
        ' Users in the new list but not the old one get "+ " lines. For example, old {5, 8} and
        ' new {8, 9} give "+ name of 9", then the removal loop below adds "- name of 5". Each line
        ' ends with a carriage return and line feed.
        For Each itemNew As Long In ListeNewAssignedTo
            If ListeLastAssignedTo.IndexOf(itemNew) = -1 Then
                Dim user As UserData = UserData.GetUser(objSession, String.Empty, itemNew, 0, True, True)
                If Not user.UnitAdminCode Is Nothing Then
                    historiqueAssigneAfficheAjout += "+ " + user.Nom + "(" + user.UnitAdminCode + ")" + ChrW(13) + ChrW(10)
                Else
                    historiqueAssigneAfficheAjout += "+ " + user.Nom + ChrW(13) + ChrW(10)
                End If

            End If
        Next

        ' Users present before but missing now get "- " lines, written after all the additions
        ' into the same text. All of it goes into a single Assignation history row.
        For Each itemLast As Long In ListeLastAssignedTo
            Dim idx2 As Integer = ListeNewAssignedTo.IndexOf(itemLast)
            If idx2 = -1 Then
                If idx2 = -1 Then
                    Dim user As UserData = UserData.GetUser(objSession, String.Empty, itemLast, 0, True, True)
                    If Not user.UnitAdminCode Is Nothing Then
                        historiqueAssigneAfficheAjout += "- " + user.Nom + "(" + user.UnitAdminCode + ")" + ChrW(13) + ChrW(10)
                    Else
                        historiqueAssigneAfficheAjout += "- " + user.Nom + ChrW(13) + ChrW(10)
                    End If
                End If
            End If
        Next

        If historiqueAssigneAfficheAjout <> String.Empty Then
            Dim historiqueAssigne As New History()
            historiqueAssigne.IdColumnName = History.HistoryColumnName.ModificationObjet
            historiqueAssigne.ColumnValue = historiqueAssigneAfficheAjout
            historiqueAssigne.ColumnTitle = My.Resources.Task.Assignation
            m_historiqueModifications.Add(historiqueAssigne)
        End If

        '*********************************************************************************************

        If TransmittedDate <> currentTask.TransmittedDate Then
            ' The transmitted date is always written as yyyy-MM-dd, so an unset value appears as
            ' Date.MinValue's text. The due, postponement and completed dates use the NA resource
            ' instead.
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            historiqueModification.ColumnValue = TransmittedDate.ToString("yyyy-MM-dd")
            historiqueModification.ColumnTitle = My.Resources.Task.DateTransmission
            m_historiqueModifications.Add(historiqueModification)
        End If

        If DueDate <> currentTask.DueDate Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' An unset due date is recorded as the localized NA text rather than a formatted
            ' minimum date.
            If DueDate = Date.MinValue Then
                historiqueModification.ColumnValue = My.Resources.Task.NA
            Else
                historiqueModification.ColumnValue = DueDate.ToString("yyyy-MM-dd")
            End If
            historiqueModification.ColumnTitle = My.Resources.Task.DateEcheance
            m_historiqueModifications.Add(historiqueModification)
        End If

        If PostPonementDate <> currentTask.PostPonementDate Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            If PostPonementDate = Date.MinValue Then
                historiqueModification.ColumnValue = My.Resources.Task.NA
            Else
                historiqueModification.ColumnValue = PostPonementDate.ToString("yyyy-MM-dd")
            End If
            historiqueModification.ColumnTitle = My.Resources.Task.DateReport
            m_historiqueModifications.Add(historiqueModification)
        End If

        If PostPonementReason <> currentTask.PostPonementReason Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            historiqueModification.ColumnValue = PostPonementReason
            historiqueModification.ColumnTitle = My.Resources.Task.RaisonReport
            m_historiqueModifications.Add(historiqueModification)
        End If

        If CompletedDate <> currentTask.CompletedDate Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            If CompletedDate = Date.MinValue Then
                historiqueModification.ColumnValue = My.Resources.Task.NA
            Else
                historiqueModification.ColumnValue = CompletedDate.ToString("yyyy-MM-dd")
            End If
            historiqueModification.ColumnTitle = My.Resources.Task.DateComplete
            m_historiqueModifications.Add(historiqueModification)
        End If

        If Status <> currentTask.Status Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the localized description of the new status, which is empty for Nothing_.
            historiqueModification.ColumnValue = StatusDescription
            historiqueModification.ColumnTitle = My.Resources.Task.Statut
            m_historiqueModifications.Add(historiqueModification)
        End If

        If Priority <> currentTask.Priority Then
            Dim historiqueModification As New History()
            historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' The priority row stores the new number as text, for example "3".
            historiqueModification.ColumnValue = Priority.ToString
            historiqueModification.ColumnTitle = My.Resources.Task.Priorite
            m_historiqueModifications.Add(historiqueModification)
        End If
    End Sub

    ''' <summary>
    ''' Always adds eleven rows: type, remark, author, assignment, transmitted date, due date,
    ''' postponement date, postponement reason, completed date, status and priority. A row is added
    ''' even when its value is empty, so the creation event lists every field.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationTask(ByVal objSession As DALSession)

        Dim typeTache As TaskType = TaskType.GetTaskType(objSession, IdTaskType)
        Dim historiqueModification As New History()
        historiqueModification.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiqueModification.ColumnValue = typeTache.Titre
        historiqueModification.ColumnTitle = My.Resources.Task.Type
        m_historiqueCreation.Add(historiqueModification)

        Dim historiqueRemarque As New History()
        historiqueRemarque.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiqueRemarque.ColumnValue = Remark
        historiqueRemarque.ColumnTitle = My.Resources.Task.Remarque
        m_historiqueCreation.Add(historiqueRemarque)

        Dim historiqueAuthor As New History()
        ' Without a positive AuthorId no user lookup is made, and the author row shows the NA
        ' text.
        If AuthorId > 0 Then
            Dim user As UserData = UserData.GetUser(objSession, String.Empty, AuthorId, AuthorUserFctId, True, True)
            If Not user.UnitAdminCode Is Nothing Then
                historiqueAuthor.ColumnValue = user.Nom + "(" + user.UnitAdminCode + ")"
            Else
                historiqueAuthor.ColumnValue = user.Nom
            End If
        Else
            historiqueAuthor.ColumnValue = My.Resources.Task.NA
        End If

        historiqueAuthor.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiqueAuthor.ColumnTitle = My.Resources.Task.Auteur
        m_historiqueCreation.Add(historiqueAuthor)

        Dim historiqueAssigne As New History()
        ' Each assigned user goes on its own line, with the unit code in parentheses and " (CC)"
        ' appended when IsCC is set. For example, two users give "A(C1)" and "B (CC)" on separate
        ' lines.
        If AssignedToList.Count > 0 Then
            Dim AssignedToNames As String = String.Empty
            For Each item As TaskAssignedTo In AssignedToList
                Dim user As UserData = UserData.GetUser(objSession, String.Empty, item.IdUser, item.IdUserFunction, True, True)
                If Not user.UnitAdminCode Is Nothing Then
                    AssignedToNames += user.Nom + "(" + user.UnitAdminCode + ")"
                Else
                    AssignedToNames += user.Nom
                End If

                If (item.IsCC) Then
                    AssignedToNames += " (CC)" + ChrW(13) + ChrW(10)
                Else
                    AssignedToNames += ChrW(13) + ChrW(10)
                End If
            Next
            historiqueAssigne.ColumnValue = AssignedToNames
        Else
            historiqueAssigne.ColumnValue = My.Resources.Task.NA
        End If
        historiqueAssigne.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiqueAssigne.ColumnTitle = My.Resources.Task.Assignation
        m_historiqueCreation.Add(historiqueAssigne)

        Dim historiqueTransmissionDate As New History()
        historiqueTransmissionDate.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Formatted as yyyy-MM-dd whether or not the date is set, like the modification history.
        historiqueTransmissionDate.ColumnValue = TransmittedDate.ToString("yyyy-MM-dd")
        historiqueTransmissionDate.ColumnTitle = My.Resources.Task.DateTransmission
        m_historiqueCreation.Add(historiqueTransmissionDate)

        Dim historiqueDueDate As New History()
        historiqueDueDate.IdColumnName = History.HistoryColumnName.ModificationObjet
        If DueDate = Date.MinValue Then
            historiqueDueDate.ColumnValue = My.Resources.Task.NA
        Else
            historiqueDueDate.ColumnValue = DueDate.ToString("yyyy-MM-dd")
        End If
        historiqueDueDate.ColumnTitle = My.Resources.Task.DateEcheance
        m_historiqueCreation.Add(historiqueDueDate)

        Dim historiquePostPonementDate As New History()
        historiquePostPonementDate.IdColumnName = History.HistoryColumnName.ModificationObjet
        If PostPonementDate = Date.MinValue Then
            historiquePostPonementDate.ColumnValue = My.Resources.Task.NA
        Else
            historiquePostPonementDate.ColumnValue = PostPonementDate.ToString("yyyy-MM-dd")
        End If
        historiquePostPonementDate.ColumnTitle = My.Resources.Task.DateReport
        m_historiqueCreation.Add(historiquePostPonementDate)

        Dim historiquePostponementReason As New History()
        historiquePostponementReason.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiquePostponementReason.ColumnValue = PostPonementReason
        historiquePostponementReason.ColumnTitle = My.Resources.Task.RaisonReport
        m_historiqueCreation.Add(historiquePostponementReason)

        Dim historiqueCompletedDate As New History()
        historiqueCompletedDate.IdColumnName = History.HistoryColumnName.ModificationObjet
        If CompletedDate = Date.MinValue Then
            historiqueCompletedDate.ColumnValue = My.Resources.Task.NA
        Else
            historiqueCompletedDate.ColumnValue = CompletedDate.ToString("yyyy-MM-dd")
        End If
        historiqueCompletedDate.ColumnTitle = My.Resources.Task.DateComplete
        m_historiqueCreation.Add(historiqueCompletedDate)

        Dim historiqueStatus As New History()
        historiqueStatus.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiqueStatus.ColumnValue = StatusDescription
        historiqueStatus.ColumnTitle = My.Resources.Task.Statut
        m_historiqueCreation.Add(historiqueStatus)

        Dim historiquePriority As New History()
        historiquePriority.IdColumnName = History.HistoryColumnName.ModificationObjet
        historiquePriority.ColumnValue = Priority.ToString
        historiquePriority.ColumnTitle = My.Resources.Task.Priorite
        m_historiqueCreation.Add(historiquePriority)

    End Sub

#Region "Shared Methods"

    ''' <summary>
    ''' The GetTask overloads differ only in the flags they pass to FetchTask: current user, admin
    ''' flag, task-number activation, and the last flag used by GetTaskWithCCC.
    ''' </summary>
    Public Shared Function GetTask(ByVal id As Long, ByVal objSession As DALSession) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, True, "", False, False, False)
    End Function

    Public Shared Function GetTask(ByVal id As Long, ByVal objSession As DALSession,
                                    ByVal taskNumberActivate As Boolean) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, True, "", False, taskNumberActivate, False)
    End Function

    Public Shared Function GetTask(ByVal id As Long, ByVal objSession As DALSession, ByVal currentUser As String, ByVal isAdmin As Boolean) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, True, currentUser, isAdmin, False, False)
    End Function

    ''' <summary>
    ''' Identical to the one-argument GetTask except that the final FetchTask flag is True.
    ''' </summary>
    Public Shared Function GetTaskWithCCC(ByVal id As Long, ByVal objSession As DALSession) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, True, "", False, False, True)
    End Function

    Public Shared Function GetTaskWithTitleRefPrinc(ByVal id As Long, ByVal objSession As DALSession, ByVal taskNumberActivate As Boolean) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTaskWithTitleRefPrinc(id, True, "", False, taskNumberActivate)
    End Function

    ''' <summary>
    ''' Passes False as FetchTask's second argument where GetTask passes True. This is the form
    ''' IsClosed uses to read the parent and group task.
    ''' </summary>
    Public Shared Function GetTaskSimple(ByVal id As Long, ByVal objSession As DALSession) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, False, "", False, False, False)
    End Function

    Public Shared Function GetTaskSimple(ByVal id As Long, ByVal objSession As DALSession,
                                           ByVal taskNumberActivate As Boolean) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.FetchTask(id, False, "", False, taskNumberActivate, False)
    End Function

    ''' <summary>
    ''' Delete calls this form with isAdmin True and an empty user name.
    ''' </summary>
    Public Shared Function GetChildTaskList(ByVal id As Long, ByVal objSession As DALSession, ByVal isAdmin As Boolean, ByVal currentUser As String) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetChildTaskList(id, isAdmin, currentUser, False)
    End Function

    Public Shared Function GetChildTaskList(ByVal id As Long, ByVal objSession As DALSession, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetChildTaskList(id, isAdmin, currentUser, taskNumberActivate)
    End Function

    ''' <summary>
    ''' A pure pass-through. groupsTaskList and totalDB are ByRef so the DAL can return the matching
    ''' group ids and the total row count through them.
    ''' </summary>
    Public Shared Function GetTaskListBy(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal idList As List(Of Long), ByVal maxResults As Long, ByVal title As String,
                                         ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean,
                                         ByVal currentUser As String, ByVal unitAdmList As String, ByVal groupsTaskReturnOnly As Boolean, ByRef groupsTaskList As List(Of Long), ByRef totalDB As Long,
                                         ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task)

        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTaskListBy(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, idList, maxResults, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, currentUser, unitAdmList, groupsTaskReturnOnly, groupsTaskList, totalDB, taskNumberActivate)
    End Function

    ''' <summary>
    ''' The isEVDAVELReport flag only chooses between two DAL queries that take the same argument
    ''' list.
    ''' </summary>
    Public Shared Function GetLateTasksListBy(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal idParent As Long, ByVal statusList As List(Of Integer), ByVal transmittedDateFrom As Date, ByVal transmittedDateTo As Date, ByVal dueDateFrom As Date, ByVal dueDateTo As Date, ByVal completedDateFrom As Date, ByVal completedDateTo As Date, ByVal idList As List(Of Long),
                                              ByVal title As String, ByVal description As String, ByVal remark As String, ByVal fromUsers As String, ByVal toUsers As String, ByVal typeTask As String, ByVal isAdmin As Boolean, ByVal currentUser As String, ByVal unitAdmList As String,
                                              ByVal sort As Integer, ByVal idModelMetadata As Long, ByVal referenceDate As Date, ByVal taskNumberActivate As Boolean, isEVDAVELReport As Boolean) As SortableBindingList(Of Task)

        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        If isEVDAVELReport = True Then
            Return objDAL.GetLateTasksListByEVDAVEL(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, idList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, currentUser, unitAdmList, sort, idModelMetadata, referenceDate, taskNumberActivate)
        Else
            Return objDAL.GetLateTasksListBy(idConvention, idParent, statusList, transmittedDateFrom, transmittedDateTo, dueDateFrom, dueDateTo, completedDateFrom, completedDateTo, idList, title, description, remark, fromUsers, toUsers, typeTask, isAdmin, currentUser, unitAdmList, sort, idModelMetadata, referenceDate, taskNumberActivate)
        End If

    End Function

    Public Shared Function GetNextRankTask(ByVal objSession As DALSession, ByVal idParent As Long) As Integer
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetNextRankTask(idParent)
    End Function

    ''' <summary>
    ''' Save uses this to push the group task's due date. A Date.MinValue result makes Save leave
    ''' that due date alone.
    ''' </summary>
    Public Shared Function GetMaxDueDate(ByVal objSession As DALSession, ByVal groupTask As Long) As Date
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetMaxDueDate(groupTask)
    End Function

    Public Shared Function GetTaskListByGroup(ByVal objSession As DALSession, ByVal groupTask As Long,
                                              ByVal loadAllInfos As Boolean, ByVal isAdmin As Boolean, ByVal currentUser As String) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTaskListByGroup(groupTask, loadAllInfos, isAdmin, currentUser)
    End Function

    Public Shared Function GetAssignedToListByGroup(ByVal objSession As DALSession, ByVal groupTask As Long, ByVal loadAllInfos As Boolean) As SortableBindingList(Of TaskAssignedTo)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetAssignedToListByGroup(groupTask, loadAllInfos)
    End Function

    Public Shared Function GetTasksReferences(ByVal objSession As DALSession, ByVal idObject As Long, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTasksReferences(idObject, False, taskNumberActivate)
    End Function

    ''' <summary>
    ''' Same as the three-argument overload with taskNumberActivate False.
    ''' GetTasksReferencesForDelete differs only by passing True as the DAL's second argument.
    ''' </summary>
    Public Shared Function GetTasksReferences(ByVal objSession As DALSession, ByVal idObject As Long) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTasksReferences(idObject, False, False)
    End Function
    Public Shared Function GetTasksReferencesForDelete(ByVal objSession As DALSession, ByVal idObject As Long) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTasksReferences(idObject, True, False)
    End Function

    ''' <summary>
    ''' Returns whatever Task the DAL finds, not a Boolean, so callers test the result themselves.
    ''' </summary>
    Public Shared Function HasTasksReferences(ByVal objSession As DALSession, ByVal idObject As Long) As Task
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.HasTasksReferences(idObject)
    End Function

    Public Shared Function GetTasksWithNoChild(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal idTypeTask As Long, ByVal taskNumberActivate As Boolean) As SortableBindingList(Of Task)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTasksWithNoChild(idConvention, idTypeTask, taskNumberActivate)
    End Function

    Public Shared Function GetTaskListOfUser(ByVal objSession As DALSession, ByVal idUsager As Long, ByVal currentUser As String, ByVal isAdmin As Boolean,
                                             ByVal lstIdMandataires As List(Of Long), ByVal taskNumberActivate As Boolean, ByVal loadAllTask As Boolean,
                                             ByVal dateModifDe As Date, ByVal dateModifA As Date) As SortableBindingList(Of Task)

        ' Forwards to the DAL method named GetTackListOfUser with the arguments unchanged.
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetTackListOfUser(idUsager, currentUser, isAdmin, lstIdMandataires, taskNumberActivate, loadAllTask, dateModifDe, dateModifA)
    End Function

    Public Shared Function GetAssignedToList(ByVal id As Long, ByVal objSession As DALSession, ByVal loadAllInfosUser As Boolean, ByVal LoadCCCUser As Boolean) As SortableBindingList(Of TaskAssignedTo)
        Dim objDAL As ITaskDAL = DALFactory.GetDAL(objSession, "Task")
        Return objDAL.GetAssignedToList(id, loadAllInfosUser, LoadCCCUser)
    End Function

    Public Shared Function GetGroupTask(ByVal objSession As DALSession, ByVal objTask As Task) As Long
        ' A task without a parent is its own group.
        If objTask.IDParent = 0 Then
            Return objTask.ID
        Else
            Dim gt As Long
            ' Walks up the parent chain from the parent, not the task itself. It stops at the
            ' first ancestor with a positive GroupTask, or at the root, whose own ID is used. For
            ' example, with parent P carrying GroupTask 7, the result is 7.
            Do
                objTask = GetTask(objTask.IDParent, objSession)
                If objTask.GroupTask > 0 Then
                    gt = objTask.GroupTask
                ElseIf objTask.IDParent = 0 Then
                    gt = objTask.ID
                End If
            Loop While gt = 0
            Return gt
        End If
    End Function

    Public Shared Function GetUsersAndFunctionsList(ByVal objSession As DALSession, ByVal idConvention As Long) As UserDataList
        Dim usrList As UserDataList = UserData.FindUsersAndFunctionsBy(objSession, String.Empty, String.Empty, idConvention, True, False, True)
        Dim tmpUserData As UserData = Nothing
        For Each usr As UserData In usrList
            ' Each user is fetched again to get the function title and unit code, and the display
            ' name is then written back into the list entry in place. For example, name N,
            ' function T and code C give "N - T (C)".
            tmpUserData = UserData.GetUser(objSession, String.Empty, usr.IdUser, usr.FunctionId, False, True)

            If tmpUserData.FunctionId > 0 Then
                tmpUserData.Nom += " - " + tmpUserData.FunctionTitle
            End If

            If Not String.IsNullOrEmpty(tmpUserData.UnitAdminCode) Then
                tmpUserData.Nom += " (" + tmpUserData.UnitAdminCode + ")"
            End If

            usr.Nom = tmpUserData.Nom
        Next

        Return usrList

    End Function

    ''' <summary>
    ''' Reopens a task and records its previous status in OldStatus, so that Save logs an EnCours
    ''' event when the task was not already InProgress. The completed date is cleared before the
    ''' save.
    ''' </summary>
    Public Shared Sub ReturnToStatusInProgress(ByVal objSession As DALSession, ByVal idTask As Long)
        Dim objTask As Task = Task.GetTask(idTask, objSession)
        objTask.OldStatus = objTask.Status
        objTask.Status = StatusType.InProgress
        objTask.CompletedDate = Date.MinValue
        objTask.Save(objSession)
    End Sub

#End Region 'Shared Methods

#End Region 'Methods

#Region "IDisposable Support"

    ''' <summary>
    ''' Releases base resources, the author user and each assigned entry. GC.SuppressFinalize then
    ''' tells the runtime not to run a finalizer for this instance.
    ''' </summary>
    Public Overrides Sub Dispose()
        DisposeGEDObject()
        If m_authorUser IsNot Nothing Then

            m_authorUser.Dispose()
        End If
        If m_assignedToList IsNot Nothing AndAlso m_assignedToList.Count > 0 Then
            For Each assignedTo As TaskAssignedTo In m_assignedToList
                assignedTo.Dispose()
            Next
        End If
        GC.SuppressFinalize(Me)
    End Sub


#End Region 'IDisposable Support

End Class
