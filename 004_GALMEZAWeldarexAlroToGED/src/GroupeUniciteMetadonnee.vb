Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Le groupe d'unicité d'une métadonnée.
''' </summary>
Public Class GroupeUniciteMetadonnee
    Inherits GEDEntite

    Implements IDisposable


#Region " Variables "

    ' Locals

    Private m_id As Long = 0
    ''' <summary>
    ''' Unlike m_id, these fields start as Nothing.
    ''' </summary>
    Private m_nom As String
    Private m_avertissement As String
    Private m_jsonValue As String
    Private m_uniqueMetaDatalistStr As String


    ' Liste des métadonnées du groupe d'unicité de métadonnée
    ' 31-08-2015 : Modification de la liste des modèles de métadonnée avec un indexage avec un guid pour 
    ' permettre l'utilisation de liste de métadonnées même avec des noms identiques.
    Private m_modelMetaList As ModeleMetadonneeList = Nothing

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Retourne ou assigne la clé primaire.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur de l'avertissement.
    ''' </summary>
    Public Property Avertissement() As String
        Get
            Return m_avertissement
        End Get
        Set(ByVal Value As String)
            m_avertissement = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur du nom.
    ''' </summary>
    Public Property Nom() As String
        Get
            Return m_nom
        End Get
        Set(ByVal Value As String)
            m_nom = Value
        End Set
    End Property

    ''' <summary>
    ''' 2016-04-29 Retourne ou assigne la valeur du JsonValue.
    ''' </summary>
    Public Property JsonValue() As String
        Get
            Return m_jsonValue
        End Get
        Set(ByVal Value As String)
            m_jsonValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Names of the group's metadata joined by " , ", for example "A , B , C". A non-empty value
    ''' given to the setter is returned as is, without reading JsonValue. Otherwise the list is
    ''' rebuilt from JsonValue on every read.
    ''' </summary>
    Public Property UniqueMetadonneeList As String

        Get

            ' Vérify if exist m_uniqueMetaDatalistStr (Recherche optimisé)
            If Not String.IsNullOrEmpty(m_uniqueMetaDatalistStr) Then
                Return m_uniqueMetaDatalistStr
            End If

            ' Construction de la liste des métadonnées
            Dim modelMetaList = GetMetListIds()

            ' Declared As Object, so += is late-bound and concatenates the string values.
            Dim metaList As Object = String.Empty
            For Each modelMeta In modelMetaList
                metaList += modelMeta.Nom
                ' The separator is added after every item not Equal to the last one, so the string
                ' ends without it.
                If Not modelMeta.Equals(modelMetaList.Last) Then
                    metaList += " , "
                End If
            Next
            Return CStr(metaList)
        End Get
        Set(ByVal value As String)
            m_uniqueMetaDatalistStr = value
        End Set

    End Property

#End Region

#Region "Méthodes partagées"

    ''' <summary>
    ''' Retourne la liste des groupes d'unicité de métadonnée
    ''' </summary>
    ''' <param name="session">La session existante.</param>
    Public Shared Function GetGroupeMetadonneeList(ByVal session As DALSession) As SortableBindingList(Of GroupeUniciteMetadonnee)
        Return GetGroupeDAL(session).FetchGroupUniciteMetadonneeList(Nothing)
    End Function

    ''' <summary>
    ''' Retourne le groupe d'unicité de métadonnée à partir de son id
    ''' </summary>
    ''' <param name="session">La session existante.</param>
    Public Shared Function GetGroupeMetadonnee(ByVal session As DALSession, ByVal id As Long) As GroupeUniciteMetadonnee
        Return GetGroupeDAL(session).FetchUniciteMetadonnee(id)
    End Function


#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Associer une métadonnée à un groupe GroupeUniciteMetadonnee.
    ''' </summary>
    ''' <param name="objModeleMetadonnee">La métadonnée à associer</param>
    Public Sub AssocierModele(ByVal objModeleMetadonnee As ModeleMetadonnee, ByVal session As DALSession)
        ' The link is written at once through the DAL using Me.Id as it stands. On an unsaved
        ' group that value is 0.
        GetGroupeDAL(session).AddModelToGroup(Me.Id, objModeleMetadonnee.Id)
    End Sub
#End Region
#Region " Méthodes D'accès au données "

    ''' <summary>
    ''' Throws InstanceGrpUniciteIsUsedException and deletes nothing when an instance returned for
    ''' this Id lists this Id in ListIdsModeles.
    ''' </summary>
    Public Overrides Sub Delete(ByVal session As DALSession)
        Dim isUsed As Boolean = False
        Dim lstInstance As List(Of InstanceGrpUniciteMetadonnee) = InstanceGrpUniciteMetadonnee.FetchInstancecGrpUniciteListByModel(session, Me.Id)
        For Each instance As InstanceGrpUniciteMetadonnee In lstInstance
            ' Each entry goes through CLng, so a Nothing ListIdsModeles or a blank entry throws
            ' instead of counting as unused.
            Dim modelIds As String() = instance.ListIdsModeles.Split(","c)
            For Each idModel In modelIds
                If CLng(idModel) = Me.Id Then
                    isUsed = True
                    Exit For
                End If
            Next
            ' Exit For in the inner loop leaves only that loop, so the outer loop needs its own
            ' exit.
            If isUsed Then
                Exit For
            End If
        Next
        If isUsed Then
            Throw New InstanceGrpUniciteIsUsedException("")
        End If
        GetGroupeDAL(session).DeleteGroupeUniciteMetadonnee(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dal As IUniciteMetadonneeDAL = GetGroupeDAL(session)
        If Me.Id = 0 Then
            dal.SaveGroupeUniciteMetadonnee(Me)
        Else
            dal.UpdateGroupeUniciteMetadonnee(Me)
        End If
    End Sub

    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IUniciteMetadonneeDAL
        Return CType(DALFactory.GetDAL(session, "UniciteMetadonnee"), IUniciteMetadonneeDAL)
    End Function
#End Region

#Region "Methodes privées"
    ''' <summary>
    ''' Parses JsonValue by text replacement, not a JSON parser. For example,
    ''' {"x":[{"Metadata":"12"},{"Metadata":"34"}]} yields the ids 12 and 34. Keys other than
    ''' "Metadonnée" and "Metadata" are not stripped, so their text reaches CLng and throws.
    ''' </summary>
    Public Function GetMetListIds() As List(Of ModeleMetadonnee)
        If m_jsonValue Is Nothing Then
            Return New List(Of ModeleMetadonnee)
        End If

        ' Uses its own session, not one from the caller.
        Using session = DALFactory.OpenSession()

            Dim modelMetaList As New List(Of ModeleMetadonnee)

            ' extraction des Ids des métadonnees (optimisé)
            Dim metadataIds = m_jsonValue.Substring(m_jsonValue.IndexOf("[{") + 1)
            metadataIds = metadataIds.Replace("{", String.Empty)
            metadataIds = metadataIds.Replace("""Metadonnée"":", String.Empty) ' 2019-07-02 OS.2845
            metadataIds = metadataIds.Replace("""Metadata"":", String.Empty)
            metadataIds = metadataIds.Replace("}", String.Empty)

            ' Requires a "]" after the list. Without one, IndexOf gives -1 and Substring throws
            ' ArgumentOutOfRangeException.
            metadataIds = metadataIds.Substring(0, metadataIds.IndexOf("]"))
            metadataIds = metadataIds.Replace("]", String.Empty)
            metadataIds = metadataIds.Replace("""", String.Empty)

            ' Construction de la liste des Métadonnées
            Dim metadataIdsArray = metadataIds.Split(",")
            For Each metId In metadataIdsArray

                ' One DAL fetch per id, and the list keeps JSON order and duplicates.
                Dim modelMeta As ModeleMetadonnee = ModeleMetadonnee.GetModeleMetadonnee(session, CLng(metId))
                modelMetaList.Add(modelMeta)
            Next
            Return modelMetaList
        End Using
    End Function

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
