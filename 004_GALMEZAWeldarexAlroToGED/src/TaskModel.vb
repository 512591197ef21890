' Holds task models as GEDEntite entities and stores them through the ITaskModelDAL that
' GEDEntite.DALFactory returns for the key "TaskModel". The model hierarchy lives in separate
' TaskModelParent rows, each pairing a child model id with a parent id; parent 0 marks a top-level
' model. Shared functions fetch one model or lists of models, and one of them can drop models
' whose InactiveDate has passed, using IsActive. Save keeps the links in step. A new model gets
' its own top-level row and its listed children are moved under it. For an existing model, the
' stored children are compared with TaskModelParentToList to decide which links to drop, keep or
' add.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class TaskModel
    Inherits GEDEntite
    Implements IDisposable

#Region " Attributes "

    Private m_idTaskModel As Long
    Private m_titre As String = String.Empty
    Private m_description As String = String.Empty
    Private m_idTaskType As Long
    Private m_titreType As String = String.Empty
    Private m_idParent As Long
    Private m_titreParent As String = String.Empty
    ''' <summary>
    ''' The children this model should have. Save sets each entry's IdParent to this model's id, so
    ''' the entries are changed in place.
    ''' </summary>
    Private m_taskModelParent As New SortableBindingList(Of TaskModelParent)
    Private m_courrielMandataire As Boolean = False
    ''' <summary>
    ''' Date.MinValue means no inactive date, and such a model is always active.
    ''' </summary>
    Private _InactiveDate As Date = Date.MinValue

#End Region

#Region " Properties "

    Public Property IdTaskModel() As Long
        Get
            Return m_idTaskModel
        End Get
        Set(ByVal value As Long)
            m_idTaskModel = value
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return Me.m_titre
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to an
            ' empty title leaves m_titre as "".
            If value <> Me.m_titre Then
                Me.m_titre = value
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
            End If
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

    Public Property TitreType() As String
        Get
            Return m_titreType
        End Get
        Set(ByVal value As String)
            m_titreType = value
        End Set
    End Property


    Public Property TitreParent() As String
        Get
            Return m_titreParent
        End Get
        Set(ByVal value As String)
            m_titreParent = value
        End Set
    End Property

    Public Property TaskModelParentToList() As SortableBindingList(Of TaskModelParent)
        Get
            Return m_taskModelParent
        End Get
        Set(ByVal value As SortableBindingList(Of TaskModelParent))
            m_taskModelParent = value
        End Set
    End Property

    Public Property InactiveDate() As Date
        Get
            Return _InactiveDate
        End Get
        Set(ByVal value As Date)
            _InactiveDate = value
        End Set
    End Property

    Public ReadOnly Property TitleWithState() As String
        Get
            If Me.IsActive() Then
                Return Me.Titre
            Else
                ' Inactive models show their title followed by the resource suffix. Active ones
                ' show the bare title.
                Return Me.Titre & My.Resources.TaskModel.TaskModelInactive
            End If
        End Get
    End Property

    Public ReadOnly Property InactiveDateString() As String
        Get
            ' An unset date gives an empty string. InactiveDateStringNA gives the resource text
            ' instead.
            If InactiveDate = Date.MinValue Then
                Return String.Empty
            Else
                Return InactiveDate.ToString("yyyy-MM-dd")
            End If

        End Get
    End Property

    Public ReadOnly Property InactiveDateStringNA() As String
        Get
            If InactiveDate = Date.MinValue Then
                Return My.Resources.TaskModel.na
            Else
                Return InactiveDate.ToString("yyyy-MM-dd")
            End If
        End Get
    End Property

    Public Property CourrielMandataire() As Boolean
        Get
            Return m_courrielMandataire
        End Get
        Set(ByVal value As Boolean)
            If value <> m_courrielMandataire Then
                m_courrielMandataire = value
            End If
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub New()
        Me.IdTaskModel = 0
    End Sub

    Public Sub New(ByVal id As Long, ByVal title As String)
        Me.IdTaskModel = id
        Me.Titre = title
    End Sub

#Region " Shared Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a single TaskModel object.
    ''' </summary>
    ''' <param name="ObjSession">DALSession to use.</param>
    ''' <param name="id">ID of the object to get.</param>
    ''' <returns>TaskModel object.</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetTaskModel(ByVal ObjSession As DALSession, ByVal id As Long) As TaskModel

        Return CType(GEDEntite.DALFactory.GetDAL(ObjSession, "TaskModel"), DAL.ITaskModelDAL).FetchTaskModel(id)

    End Function

    Public Shared Function GetTaskModelList(ByVal oSession As Commun.DAL.DALSession, ByVal idParent As Long) As SortableBindingList(Of TaskModel)
        ' Reads with readFirstLevel False and does no active filtering.
        Return GetDAL(oSession).FetchTaskModelList(idParent, False)
    End Function

    Public Shared Function GetTaskModelList(ByVal oSession As Commun.DAL.DALSession, ByVal idParent As Long, ByVal readFirstLevel As Boolean, ByVal onlyActiveModel As Boolean) As SortableBindingList(Of TaskModel)
        Dim models As SortableBindingList(Of TaskModel) = GetDAL(oSession).FetchTaskModelList(idParent, readFirstLevel)
        If onlyActiveModel AndAlso models IsNot Nothing Then
            ' Walks backwards so that a removal only shifts entries already visited. Removing
            ' index 3 of 5 leaves indexes 0 to 2 unchanged for the next steps.
            For k As Integer = models.Count - 1 To 0 Step -1
                If Not models(k).IsActive() Then
                    models.Remove(models(k))
                End If
            Next
        End If
        Return models
    End Function

    Public Shared Function GetTaskModelListByTitre(ByVal oSession As Commun.DAL.DALSession, ByVal titre As String, ByVal idParent As Long) As SortableBindingList(Of TaskModel)
        Return GetDAL(oSession).FetchTaskModelListByTitre(titre, idParent, False)
    End Function

    Public Shared Function GetTaskModelDDListAvailable(ByVal oSession As Commun.DAL.DALSession, ByVal idTaskModel As Long, ByVal level As Integer) As SortableBindingList(Of TaskModel)
        Return GetDAL(oSession).FetchTaskModelDDListAvailable(idTaskModel, level)
    End Function

    Public Shared Function GetTaskModelParentSingleLine(ByVal objSession As DALSession, ByVal idTaskModel As Long) As Long
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "TaskModel"), DAL.ITaskModelDAL).GetTaskModelParentSingleLine(idTaskModel)
    End Function

    Public Function IsActive() As Boolean
        ' Inactive from the InactiveDate day onward. If InactiveDate is today at midnight, Today
        ' >= InactiveDate holds and the result is False. A date carrying a later time of day is
        ' still active on that day, because Date.Today has no time part.
        If Date.Today >= InactiveDate AndAlso InactiveDate <> Date.MinValue Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        ' Passes only this model's id. What happens to its parent rows is up to the DAL.
        CType(GEDEntite.DALFactory.GetDAL(objSession, "TaskModel"), DAL.ITaskModelDAL).DeleteTaskModel(Me.IdTaskModel)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Dim objTaskModelDAL As ITaskModelDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "TaskModel"), DAL.ITaskModelDAL)

        ' An id of 0 means the model is not stored yet. The DAL insert returns the new id, which
        ' the link rows below need.
        If (Me.IdTaskModel = 0) Then
            Me.IdTaskModel = objTaskModelDAL.InsertTaskModel(Me)


            ' A new model is first registered as top level, with parent 0.
            Dim tp1 As TaskModelParent = New TaskModelParent(Me.IdTaskModel, 0)

            objTaskModelDAL.InsertTaskModelParent(tp1)
            tp1.Dispose()

            ' Each listed child loses its (child, 0) top-level row and is relinked under the new
            ' model.
            For Each tp As TaskModelParent In m_taskModelParent
                'Effacer s'il existe deja
                objTaskModelDAL.DeleteTaskModelParent(tp.IdTaskModel, 0)
                tp.IdParent = Me.IdTaskModel
                objTaskModelDAL.InsertTaskModelParent(tp)
            Next
        Else
            objTaskModelDAL.UpdateTaskModel(Me)
            Dim objTaskTemp As New TaskModel
            ' A fresh TaskModel is used only as a holder for the children currently stored under
            ' this model.
            objTaskTemp.TaskModelParentToList = objTaskModelDAL.GetChildThisParent_TaskModelParent(Me.IdTaskModel)

            Dim result As Boolean
            Dim kept As New List(Of TaskModelParent)
            ' The loop removes entries as it goes. VB fixes a For loop's upper bound when the loop
            ' starts, so i and lastIndex are adjusted by hand and the loop is left through the
            ' check below. With an empty stored list, lastIndex is -1 and the loop does not run.
            Dim lastIndex As Integer = objTaskTemp.TaskModelParentToList.Count - 1
            For i As Integer = 0 To lastIndex
                result = False
                For j As Integer = 0 To TaskModelParentToList.Count - 1
                    ' Children are matched by child id only.
                    If objTaskTemp.TaskModelParentToList(i).IdTaskModel = Me.TaskModelParentToList(j).IdTaskModel Then
                        ' A child present on both sides is kept as is. Recording it here lets
                        ' the insert loop below handle only new children.
                        kept.Add(Me.TaskModelParentToList(j))
                        result = True
                        Exit For
                    End If
                Next

                If result Then
                    ' A matched child is dropped from the stored list and i is stepped back.
                    ' Example: stored [A, B] and wanted [A]. At i = 0, A matches and is removed,
                    ' leaving [B], with i = -1 and lastIndex = 0. The next pass, i = 0, handles B,
                    ' and the i = lastIndex check ends the loop.
                    objTaskTemp.TaskModelParentToList.Remove(objTaskTemp.TaskModelParentToList(i))
                    i -= 1
                    lastIndex -= 1
                ElseIf (objTaskModelDAL.GetTaskModelParentCount(objTaskTemp.TaskModelParentToList(i).IdTaskModel) > 1) Then
                    objTaskModelDAL.DeleteTaskModelParent(objTaskTemp.TaskModelParentToList(i).IdTaskModel, objTaskTemp.TaskModelParentToList(i).IdParent)
                Else
                    objTaskModelDAL.UpdateTaskModelParent(objTaskTemp.TaskModelParentToList(i).IdTaskModel, objTaskTemp.TaskModelParentToList(i).IdParent, objTaskTemp.TaskModelParentToList(i).IdTaskModel, 0)
                End If

                If i = lastIndex Then
                    Exit For
                End If
            Next

            ' Whatever in m_taskModelParent is not kept is new. Each child loses its (child, 0)
            ' top-level row and is linked under this model.
            For Each tp As TaskModelParent In m_taskModelParent
                ' Contains compares references. kept holds the very objects taken from this list,
                ' so exactly the matched children are skipped.
                If kept.Contains(tp) Then Continue For
                objTaskModelDAL.DeleteTaskModelParent(tp.IdTaskModel, 0)
                tp.IdParent = Me.IdTaskModel
                objTaskModelDAL.InsertTaskModelParent(tp)
            Next

            ' The temporary holder is disposed only on the update branch. The insert branch never
            ' creates one.
            objTaskTemp.Dispose()
        End If
    End Sub

    Protected Overrides Sub Validate()
    End Sub

    Private Shared Function GetDAL(ByVal session As DALSession) As ITaskModelDAL
        Return CType(GEDEntite.DALFactory.GetDAL(session, "TaskModel"), ITaskModelDAL)
    End Function

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only suppresses finalization. The child link list is not disposed here.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class

#Region " Class TaskModelList "

''' <summary>
''' Typed list of task models with no members of its own.
''' </summary>
Public Class TaskModelList
    Inherits SortableBindingList(Of TaskModel)
End Class

#End Region

''' <summary>
''' One hierarchy row: IdTaskModel is the child and IdParent its parent, where 0 stands for top
''' level in TaskModel.Save.
''' </summary>
Public Class TaskModelParent
    Implements IDisposable

    Private m_idTaskModel As Long
    Private m_idParent As Long

    Public Property IdTaskModel() As Long
        Get
            Return m_idTaskModel
        End Get
        Set(ByVal value As Long)
            m_idTaskModel = value
        End Set
    End Property

    Public Property IdParent() As Long
        Get
            Return m_idParent
        End Get
        Set(ByVal value As Long)
            m_idParent = value
        End Set
    End Property

    Public Sub New(ByVal IdTaskModel As Long, ByVal IdParent As Long)
        Me.IdTaskModel = IdTaskModel
        Me.IdParent = IdParent
    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
