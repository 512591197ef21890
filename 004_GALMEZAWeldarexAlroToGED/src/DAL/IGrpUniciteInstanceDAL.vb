' Declares fetch by owner id, listing by model id, update, save and delete for
' InstanceGrpUniciteMetadonnee records. SaveInstanceGrpUnicite is a Sub, so it returns no stored
' copy.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IGrpUniciteInstanceDAL
    Function FetchInstanceGrpUnicite(ByVal ownerId As Long) As InstanceGrpUniciteMetadonnee
    Function FetchInstancecGrpUniciteListByModel(ByVal idModele As Long) As List(Of InstanceGrpUniciteMetadonnee)
    Sub UpdatInstanceGrpUnicite(ByVal objInstance As InstanceGrpUniciteMetadonnee)
    Sub SaveInstanceGrpUnicite(ByVal objInstance As InstanceGrpUniciteMetadonnee)
    Sub DeleteInstanceGrpUnicite(ByVal Id As Long)
End Interface
End Namespace
