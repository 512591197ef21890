' Declares fetch, update, save and delete of InstanceMetadonnee records by Long id. The four
' members have the same signatures as their namesakes in IMetadataInstanceDAL.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IMetadataInstance

#Region " méthodes d'accès aux données "

        Function FetchInstanceMetadonnee(ByVal instanceMetadonneeID As Long) As InstanceMetadonnee

        Sub UpdateInstanceMetadonnee(ByVal objInstanceMetadonnee As InstanceMetadonnee)

        Function SaveInstanceMetadonnee(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee

        Sub DeleteInstanceMetadonnee(ByVal instanceMetadonneeID As Long)

#End Region

    End Interface
End Namespace
