' Wraps the metadata-group DAL with three lookups that return groups of metadata. Each resolves
' the DAL from the session it is given and hands the result straight back. Apart from resolving
' the DAL, the class adds no filtering or caching of its own.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class GroupeMetadonneeList
    Inherits SortableBindingList(Of GroupeMetadonnee)

    Public Shared Function GetGroupeMetadonneeList(ByVal session As DALSession, ByVal checkOnlyUseInEditing As String) As GroupeMetadonneeList
        Return CType(GEDEntite.DALFactory.GetDAL(session, "metadataGroupe"), IMetadataGroupeDAL).FetchGroupeMetadonneeList(checkOnlyUseInEditing)
    End Function

    '''<summary>
    ''' Retourne toutes les instances de GroupeMetadonnee 
    '''</summary>
    '''<returns>Un SortableBindingList(Of GroupeMetadonnee)</returns>
    Public Shared Function ObtenirGroupeMetadonneeList(ByVal oSession As DALSession) As SortableBindingList(Of GroupeMetadonnee)
        ' Passes Nothing as the filter argument that GetGroupeMetadonneeList lets the caller
        ' supply.
        Return GetDAL(oSession).FetchGroupeMetadonneeList(Nothing)
    End Function

    ''' <summary>
    ''' Although this is an instance method, it reads no state of the list. It only forwards the
    ''' search type and text to the DAL.
    ''' </summary>
    Public Function ObtenirGroupeMetadonneeListBy(ByVal session As DALSession, ByVal typeSearch As String, ByVal textSearch As String) As GroupeMetadonneeList
        Return GetDAL(session).FetchGroupeMetadonneeListBy(typeSearch, textSearch)
    End Function

    Private Shared Function GetDAL(ByVal session As DALSession) As IMetadataGroupeDAL
        Return CType(GEDEntite.DALFactory.GetDAL(session, "MetadataGroupe"), IMetadataGroupeDAL)
    End Function

End Class
