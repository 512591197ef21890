' Declares get, duplicate, delete and save for DataFichier records keyed by a Long id; Delete
' reports its outcome as a Boolean.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IDataFichierDAL
    Function [Get](ByVal id As Long) As DataFichier
    Function Duplicate(ByVal id As Long) As DataFichier
    Function Delete(ByVal id As Long) As Boolean

    Function Save(ByVal dataFichier As DataFichier) As DataFichier

End Interface
End Namespace
