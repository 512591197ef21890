' Stores a sync task for a dossier: an ID, the dossier id DosID and a TimeStamp. GetTask loads the
' task for a dossier id, Delete removes it by ID, and Save only inserts. The DAL comes from the
' session under the key "tasksyncdossier365".
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class TaskSyncDossier365
    Inherits GEDEntite
    Implements IDisposable

#Region "Model"
    Private mID As Long
    Public Property ID As Long
        Get
            Return mID
        End Get
        Set(ByVal value As Long)
            mID = value
        End Set
    End Property


    Private mDosID As Long
    Public Property DosID As Long
        Get
            Return mDosID
        End Get
        Set(ByVal value As Long)
            mDosID = value
        End Set
    End Property

    Private mTimeStamp As DateTime
    Public Property TimeStamp As DateTime
        Get
            Return mTimeStamp
        End Get
        Set(ByVal value As DateTime)
            mTimeStamp = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets DosID only; ID stays 0, so a following Save inserts the task, and TimeStamp keeps its
    ''' default.
    ''' </summary>
    Public Sub New(ByVal dosID As Long)
        mDosID = dosID
    End Sub
#End Region


    Public Shared Function GetTask(ByVal session As DALSession, dosID As Long) As TaskSyncDossier365
        Return GetDAL(session).FetchSyncTask(dosID)
    End Function

#Region "DAL"

    Private Shared Function GetDAL(ByVal session As DALSession) As ITaskSyncDossier365DAL
        Return CType(DALFactory.GetDAL(session, "tasksyncdossier365"), ITaskSyncDossier365DAL)
    End Function


    Public Overrides Sub Delete(ByVal session As DALSession)
        GetDAL(session).DeleteSyncTask(Me.ID)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        Dim mDal As ITaskSyncDossier365DAL = GetDAL(session)
        ' With no Else branch, a task whose ID is not 0 is left unchanged, so Save never updates
        ' an existing task.
        If ID = 0 Then
            mDal.SaveSynctask(Me)
        End If
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub
End Class
