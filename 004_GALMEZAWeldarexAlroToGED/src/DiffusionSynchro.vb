' Stores one link between an IdDiffDest and an IdSynchroDest and persists it through the DAL that
' the factory returns under the key "DiffusionSynchro". The shared fetch methods return every link
' for an IdDiffDest and pass a convention id through to the DAL. SaveAllDiffusionSynchro rewrites
' the whole set for one IdDiffDest and convention by deleting the stored rows and then calling
' Save on each kept item. Save chooses between insert and update by looking at Id.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class DiffusionSynchro
    Inherits GEDEntite

    Private m_id As Int64
    Private m_idDiffDest As Int64
    Private m_idSynchroDest As Int64

    Public Property Id As Int64
        Get
            Return m_id
        End Get
        Set(ByVal value As Int64)
            m_id = value
        End Set
    End Property

    Public Property IdDiffDest As Int64
        Get
            Return m_idDiffDest
        End Get
        Set(ByVal value As Int64)
            m_idDiffDest = value
        End Set
    End Property

    Public Property IdSynchroDest As Int64
        Get
            Return m_idSynchroDest
        End Get
        Set(ByVal value As Int64)
            m_idSynchroDest = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Int64)
        Me.Id = id
    End Sub

    Private Shared Function GetIDAL(ByVal objSession As DALSession) As DAL.IDiffusionSynchroDAL
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "DiffusionSynchro"), DAL.IDiffusionSynchroDAL)
    End Function


    ''' <summary>
    ''' Passes 0 as the convention argument to the DAL query.
    ''' </summary>
    Public Shared Function FetchListOfDiffusionSynchro(ByVal objSession As DALSession, ByVal idDiffDest As Int64) As Commun.SortableBindingList(Of DiffusionSynchro)
        Return GetIDAL(objSession).FetchListOfDiffusionSynchro(idDiffDest, 0)
    End Function

    Public Shared Function FetchListOfDiffusionSynchro(ByVal objSession As DALSession, ByVal idDiffDest As Int64, idConvention As Int64) As Commun.SortableBindingList(Of DiffusionSynchro)
        Return GetIDAL(objSession).FetchListOfDiffusionSynchro(idDiffDest, idConvention)
    End Function

    ''' <summary>
    ''' Deletes every stored row for the IdDiffDest and convention pair before inserting. Items
    ''' whose IdSynchroDest is 0 or less are skipped, so an empty list leaves no rows for that pair.
    ''' </summary>
    Public Shared Sub SaveAllDiffusionSynchro(ByVal objSession As DALSession, ByVal listToSave As Commun.SortableBindingList(Of DiffusionSynchro), ByVal idDiffDest As Int64, idConvention As Int64)
        GetIDAL(objSession).DeleteAllDiffusionSynchro(idDiffDest, idConvention)

        For Each obj As DiffusionSynchro In listToSave
            If obj.IdSynchroDest > 0 Then
                obj.IdDiffDest = idDiffDest
                ' Resets Id to 0 so that Save always takes the insert branch, because the old rows
                ' were just deleted.
                obj.Id = 0
                obj.Save(objSession)
            End If
        Next
    End Sub

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' An Id of 0 inserts a new row. Any other value, negative ones included, updates the existing
    ''' row.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        If Me.Id = 0 Then
            GetIDAL(objSession).InsertDiffusionSynchro(Me)
        Else
            GetIDAL(objSession).UpdateDiffusionSynchro(Me)
        End If
    End Sub

End Class
