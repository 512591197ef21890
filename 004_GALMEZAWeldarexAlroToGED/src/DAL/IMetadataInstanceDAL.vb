' Declares access to InstanceMetadonnee records tied to an owner object id. It covers
' single-record fetch, update, save and delete; list fetches by owner or by parent with a
' GEDObjetTypes value; lookups by title, value and convention; and duplicate checks. Several
' operations come in two forms, a plain one and one with a TaskModel suffix. The two forms take
' the same parameters and return the same type, so the caller chooses the form by name.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMetadataInstanceDAL

#Region " méthodes d'accès aux données "


        Function FetchInstanceMetadonnee(ByVal instanceMetadonneeID As Long) As InstanceMetadonnee

        Sub UpdateInstanceMetadonnee(ByVal objInstanceMetadonnee As InstanceMetadonnee)
        ''' <summary>
        ''' This is keyed by the old title String rather than by an id. The new type is an Integer
        ''' and the new model id is a Long.
        ''' </summary>
        Sub UpdateTitreInstancesMetadonnee(oldTitle As String, newTitle As String, newType As Integer, newIdModel As Long)

        Function SaveInstanceMetadonnee(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee

        Function SaveInstanceMetadonneeTaskModel(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee

        Sub DeleteInstanceMetadonnee(ByVal instanceMetadonneeID As Long)

        Function FetchInstanceMetadonneeList(objetProprietaireID As Long) As InstanceMetadonneeList

        Function FetchInstanceMetadonneeListTaskModel(objetProprietaireID As Long) As InstanceMetadonneeList

        ''' <summary>
        ''' Returns a List(Of Long), not instances, for a given title, value and convention id.
        ''' </summary>
        Function FetchInstanceMetadonneeListByValeur(ByVal titre As String, ByVal valeur As String, ByVal convention As Long) As List(Of Long)

        ''' <summary>
        ''' The parameter name objInstanceMetadonnée has an accented é, unlike the type
        ''' InstanceMetadonnee. includeObjects is a Boolean passed with the root folder id.
        ''' </summary>
        Sub PropagateInstanceMetadonneeToFolders(ByVal objInstanceMetadonnée As InstanceMetadonnee, ByVal rootFolderID As Long, ByVal includeObjects As Boolean)

        Sub DeleteAllInstanceMetadonnee(ByVal objProprietaireID As Long)

        Sub DeleteAllInstanceMetadonneeTaskModel(ByVal objProprietaireID As Long)
        Function GetInstanceMetadonneeListFromParent(ByVal objParentID As Long, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList

        Function GetInstanceMetadonneeListTaskModelFromParent(ByVal objParentID As Long, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList

        ''' <summary>
        ''' Both arguments are Strings, including idModele, which IMetadataModeleValeurDAL types as
        ''' a Long. The result is a Boolean.
        ''' </summary>
        Function FindInstanceMetadonne(ByVal idModele As String, ByVal valeurList As String) As Boolean
        Function FetchValeurInstanceMetadonnee(ByVal titre As String, ByVal convention As Long) As List(Of String)
        ''' <summary>
        ''' FindDoublonMeta returns a Boolean, while FindDoublonMetaList takes the same parameters
        ''' and returns an InstanceMetadonneeList.
        ''' </summary>
        Function FindDoublonMeta(ByVal IdObjetProprietaire As Long, ByVal Titre As String) As Boolean
        Function FindDoublonMetaList(ByVal IdObjetProprietaire As Long, ByVal Titre As String) As InstanceMetadonneeList

        Function GetIdObjLstWithTheTitle(ByVal title As String) As List(Of Long)

        ''' <summary>
        ''' Despite the Id in its name, this returns an InstanceMetadonneeList. It takes a title, a
        ''' convention id and an owner object id together.
        ''' </summary>
        Function GetIdInstanceLstByTitleAndConvention(ByVal title As String, ByVal idConvention As Long, ByVal idObjetProp As Long) As InstanceMetadonneeList


#End Region

    End Interface
End Namespace
