Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Metadata group linked to metadata models. Disposing it disposes the models it has cached.
''' </summary>
Public Class GroupeMetadonnee
    Inherits GEDEntite
    Implements IDisposable

    ''' <summary>
    ''' 0 means not yet stored, and Save then inserts instead of updating.
    ''' </summary>
    Private m_id As Long = 0
    Private m_titre As String
    Private m_description As String
    Private m_modelMetaList As ModeleMetadonneeList = Nothing

    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            m_description = value
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal value As String)
            m_titre = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies if the metadata can be used when editing or modifying metadata values array.
    ''' </summary>
    ''' <value>Boolean value. True if the metadata can be used when editing.</value>
    ''' <returns>Returns a Boolean value. True if the metadata can be used when editing.</returns>
    Public Property UseInEditing As Boolean

    ''' <summary>
    ''' Specifies if the metadata can be used to open a case archive report.
    ''' </summary>
    ''' <value>Boolean value. True if the metadata can be used to open a case archive report</value>
    ''' <returns>Returns a Boolean value. True if the metadata can be used to open a case archive report</returns>
    ''' <remarks>Added 2014-03-21</remarks>
    Public Property UseInReport As Boolean

    ''' <summary>
    ''' Loaded on the first read only, with its own short session. Later reads return the cached
    ''' list whatever typeObj and manageInactiveDate are. Setting Nothing makes the next read
    ''' load again.
    ''' </summary>
    Public Property ModelMetaList(Optional ByVal typeObj As GEDObjetTypes = GEDObjetTypes.All, Optional ByVal manageInactiveDate As Boolean = False) As ModeleMetadonneeList
        Get
            If m_modelMetaList Is Nothing Then
                Using session As DALSession = DALFactory.OpenSession
                    Dim dal = CType(DALFactory.GetDAL(session, "metadataModele"), IMetadataModeleDAL)
                    m_modelMetaList = dal.FetchModeleMetadonneeListForAGroup(Me.Id, typeObj, manageInactiveDate)
                End Using
            End If
            Return m_modelMetaList
        End Get
        Set(ByVal value As ModeleMetadonneeList)
            m_modelMetaList = value
        End Set
    End Property

#Region "Liaison Groupe de métadonnées et modèles de métadonnées"
    ''' <summary>
    ''' Writes the link through the DAL at once. ModelMetaList is left as it is.
    ''' </summary>
    Public Sub AssocierModele(ByVal objModeleMetadonnee As ModeleMetadonnee, ByVal session As DALSession)
        GetGroupeDAL(session).AddModelToGroup(Me.Id, objModeleMetadonnee.Id)
    End Sub
#End Region

    Public ReadOnly Property GetGroupeMetadonneeList(ByVal session As DALSession) As GroupeMetadonneeList
        Get
            ' Uses nothing from this instance and makes the same DAL call as
            ' ObtenirGroupeMetadonneeList.
            Return GetGroupeDAL(session).FetchGroupeMetadonneeList(Nothing)
        End Get
    End Property

    ' --------------------------------- 
    ' > GetGroupeMetadonnee 
    ' --------------------------------- 
#Region "GetGroupeMetadonnee"
    Public Shared Function GetGroupeMetadonnee(ByVal session As DALSession, ByVal id As Long) As GroupeMetadonnee
        Return GetGroupeDAL(session).FetchGroupeMetadonnee(id)
    End Function
#End Region

#Region "Delete"
    Public Overrides Sub Delete(ByVal session As DALSession)
        GetGroupeDAL(session).DeleteGroupeMetadonnee(Me.Id)
    End Sub
#End Region

#Region "Save"
    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dalGroupeMeta As IMetadataGroupeDAL = GetGroupeDAL(session)
        ' On update, every link is deleted and then rebuilt from ModelMetaList, so afterwards
        ' the links match that list exactly. An empty list leaves none.
        If Me.Id = 0 Then
            dalGroupeMeta.SaveGroupeMetadonnee(Me)
        Else
            ' Loaded before the links are deleted, or a list not read yet would load empty.
            Dim modelesAvantMaj As ModeleMetadonneeList = Me.ModelMetaList
            dalGroupeMeta.UpdateGroupeMetadonnee(Me)
            dalGroupeMeta.DeleteAllModelsToGroup(Me.Id)
        End If
        If Me.ModelMetaList IsNot Nothing AndAlso Me.ModelMetaList.Count > 0 Then
            For Each objModeleMetadonnee As ModeleMetadonnee In Me.ModelMetaList
                dalGroupeMeta.AddModelToGroup(Me.Id, objModeleMetadonnee.Id)
            Next
        End If
    End Sub
#End Region

    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IMetadataGroupeDAL
        Return CType(DALFactory.GetDAL(session, "metadataGroupe"), IMetadataGroupeDAL)
    End Function

    ''' <summary>
    ''' Disposes only the models already cached. It never triggers the lazy load.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_modelMetaList IsNot Nothing Then
            For Each objModeleMetadonnee As ModeleMetadonnee In m_modelMetaList
                objModeleMetadonnee.Dispose()
            Next
        End If
        GC.SuppressFinalize(Me)
    End Sub

End Class
