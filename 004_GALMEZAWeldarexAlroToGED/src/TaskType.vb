' Represents a task type, stored through the ITaskTypeDAL that GEDEntite.DALFactory returns for
' the key "TaskType". Three settings are held as digit characters, each with a Boolean view that
' reads any positive digit as True and writes '1' or '0'. The title, description and level setters
' call MarkDirty(True) only when the value actually changes; the flag setters never do. Save picks
' insert or update from Id. The shared functions return one type, all types, or the types of a
' given level.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class TaskType
    Inherits GEDEntite
    Implements IDisposable

#Region " Attributes "

    Private m_id As Long
    ''' <summary>
    ''' Has no initializer, so it starts as Nothing. Titre and Description then compare against
    ''' Nothing in their setters.
    ''' </summary>
    Private m_titre As String
    Private m_description As String
    Private m_llevel As Integer
    ''' <summary>
    ''' CStr(1) is "1", converted to the Char '1'. So by default a transmitted date is required and
    ''' references are allowed, while GenerateCompletedDate starts as '0'.
    ''' </summary>
    Private m_transmittedDateRequired As Char = CStr(1)
    Private m_generateCompletedDate As Char = CStr(0)
    Private m_allowReference As Char = CStr(1)

#End Region

#Region " Properties "

    Public Property Id() As Long
        Get
            Return Me.m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return Me.m_titre
        End Get
        Set(ByVal value As String)
            ' Nothing and "" compare equal in VB, so setting an empty title on a new instance does
            ' not mark it dirty. Any other new title does.
            If value <> Me.m_titre Then
                Me.m_titre = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.m_description
        End Get
        Set(ByVal value As String)
            If value <> Me.m_description Then
                Me.m_description = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Level value that FetchTaskTypeListLLevel passes to the DAL for filtering.
    ''' </summary>
    Public Property LLevel() As Integer
        Get
            Return Me.m_llevel
        End Get
        Set(ByVal value As Integer)
            If value <> Me.m_llevel Then
                Me.m_llevel = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property TransmittedDateRequired() As Char
        Get
            Return Me.m_transmittedDateRequired
        End Get
        Set(ByVal value As Char)
            ' Raw setter. It stores any character as given and does not mark the object dirty.
            m_transmittedDateRequired = value
        End Set
    End Property

    Public Property IsTransmittedDateRequired() As Boolean
        Get
            Try
                ' '1' or '2' reads as True and '0' as False. A non-digit character makes
                ' Integer.Parse throw, and the getter returns False.
                Return IIf(Integer.Parse(m_transmittedDateRequired.ToString) > 0, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' IIf returns "1" or "0" as Object, which is converted to the stored Char.
            m_transmittedDateRequired = IIf(value, "1", "0")
        End Set
    End Property

    Public Property GenerateCompletedDate() As Char
        Get
            Return Me.m_generateCompletedDate
        End Get
        Set(ByVal value As Char)
            m_generateCompletedDate = value
        End Set
    End Property

    Public Property IsGenerateCompletedDate() As Boolean
        Get
            Try
                Return IIf(Integer.Parse(m_generateCompletedDate.ToString) > 0, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            m_generateCompletedDate = IIf(value, "1", "0")
        End Set
    End Property

    Public Property IsAllowReference() As Boolean
        Get
            Try
                ' Same parse-and-fallback rule as the other flags. A non-digit value reads as
                ' False.
                Return IIf(Integer.Parse(m_allowReference.ToString) > 0, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            m_allowReference = IIf(value, "1", "0")
        End Set
    End Property

    Public Property AllowReference() As Char
        Get
            Return Me.m_allowReference
        End Get
        Set(ByVal value As Char)
            m_allowReference = value
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Long, ByVal title As String)
        Me.Id = id
        ' The title goes through the Titre setter, so a non-empty title leaves the new instance
        ' marked dirty.
        Me.Titre = title
    End Sub

#Region " Shared Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a single TaskType object.
    ''' </summary>
    ''' <param name="ObjSession">DALSession to use.</param>
    ''' <param name="id">ID of the object to get.</param>
    ''' <returns>TaskType object.</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetTaskType(ByVal ObjSession As DALSession, ByVal id As Long) As TaskType
        Return CType(GEDEntite.DALFactory.GetDAL(ObjSession, "TaskType"), DAL.ITaskTypeDAL).FetchTaskType(id)
    End Function

    Public Shared Function GetTaskTypeList(ByVal oSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of TaskType)
        Return GetDAL(oSession).FetchTaskTypeList()
    End Function

    Public Shared Function FetchTaskTypeListLLevel(ByVal oSession As Commun.DAL.DALSession, ByVal LLevel As Integer) As SortableBindingList(Of TaskType)
        Return GetDAL(oSession).FetchTaskTypeListLLevel(LLevel)
    End Function

#End Region

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        CType(GEDEntite.DALFactory.GetDAL(objSession, "TaskType"), DAL.ITaskTypeDAL).DeleteTaskType(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Dim objTaskTypeDAL As ITaskTypeDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "TaskType"), DAL.ITaskTypeDAL)

        ' An id of 0 selects insert. The insert call's return value is not read here, so Id on
        ' this instance is not changed by Save.
        If (Me.Id = 0) Then
            objTaskTypeDAL.InsertTaskType(Me)
        Else
            objTaskTypeDAL.UpdateTaskType(Me)
        End If
    End Sub

    Protected Overrides Sub Validate()
    End Sub

    Private Shared Function GetDAL(ByVal session As DALSession) As ITaskTypeDAL
        Return CType(GEDEntite.DALFactory.GetDAL(session, "TaskType"), ITaskTypeDAL)
    End Function

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

''' <summary>
''' Liste de type de tache
''' </summary>
''' <remarks>Cette classe hérite de la classe SortableBindingList</remarks>
Public Class TaskTypeList
    Inherits Commun.SortableBindingList(Of TaskType)
End Class
