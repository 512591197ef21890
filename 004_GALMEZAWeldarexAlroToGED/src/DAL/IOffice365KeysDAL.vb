' Declares fetch, update, save and delete of Office365Keys. The fetch takes no argument and
' returns a single Office365Keys.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

    Public Interface IOffice365KeysDAL

#Region " méthodes d'accès aux données "
        Function FetchOffice365Keys() As Office365Keys
        Sub UpdatOffice365Keys(ByVal objKeys As Office365Keys)
        Sub SaveOffice365Keys(ByVal objKeys As Office365Keys)
        Sub DeleteOffice365Keys(ByVal Id As Long)
#End Region

    End Interface
End Namespace
