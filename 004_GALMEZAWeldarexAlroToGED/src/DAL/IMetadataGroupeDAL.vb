' Declares persistence for GroupeMetadonnee records and for the links between a group id and
' ModeleMetadonnee ids.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMetadataGroupeDAL

#Region " méthodes d'accès aux données "

        Function FetchGroupeMetadonnee(ByVal GroupeMetadonneeID As Long) As GroupeMetadonnee

        ''' <summary>
        ''' checkOnlyUseInEditing is an Optional String that defaults to Nothing, so callers may
        ''' leave it out.
        ''' </summary>
        Function FetchGroupeMetadonneeList(Optional ByVal checkOnlyUseInEditing As String = Nothing) As GroupeMetadonneeList

        Function FetchGroupeMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeMetadonneeList
        Sub UpdateGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee)

        ''' <summary>
        ''' Unlike UpdateGroupeMetadonnee, which is a Sub, this returns a GroupeMetadonnee.
        ''' </summary>
        Function SaveGroupeMetadonnee(ByVal objMDGroupe As GroupeMetadonnee) As GroupeMetadonnee

        Sub DeleteGroupeMetadonnee(ByVal metadataGroupeID As Long)

        ''' <summary>
        ''' Each call links one model id to one group id, while DeleteAllModelsToGroup takes just
        ''' the group id.
        ''' </summary>
        Sub AddModelToGroup(ByVal groupeMetadonneeID As Long, ByVal modeleMetadonneeID As Long)
        Sub DeleteAllModelsToGroup(idGroupe As Long)

#End Region

    End Interface
End Namespace
