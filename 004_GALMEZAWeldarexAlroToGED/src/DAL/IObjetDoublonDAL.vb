' Declares one lookup that maps an id, a metadata list and a folder id to a String.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IObjetDoublonDAL


        Function ObtenirListeObjDoublonsSurUnicite(ByVal id As Long, ByVal lstMet As InstanceMetadonneeList, ByVal idDossier As Long) As String


    End Interface
End Namespace
