Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
''' <summary>
''' Fichier extrait DAL Interface 
''' </summary>
Public Interface IFichierExtraitDAL
    ''' <summary>
    ''' Fetch extract file list method
    ''' </summary>
    ''' <param name="user">user name</param>
    ''' <param name="fileList">File name list</param>
    ''' <param name="filePathList">File path list</param>
    ''' <returns>a list of fichier extrait </returns>
    ''' <remarks></remarks>
    Function FetchFichierExtrait(ByVal user As String, ByVal fileList As String(), ByVal filePathList As String(), getAllInfos As Boolean) As SortableBindingList(Of FichierExtrait)

    ''' <summary>
    '''  Get FichierExtrait
    ''' </summary>
    ''' <param name="IdFichierExtrait">IdFichierExtrait</param>
    ''' <returns> return a fichierExtrait object</returns>
    ''' <remarks></remarks>
    Function GetFichierExtraitById(ByVal IdFichierExtrait As Long, ByVal getAllInfos As Boolean) As FichierExtrait

    ''' <summary>
    ''' get Fichier Extrait by ObjetID param
    ''' </summary>
    Function GetFichierExtraitByObjetID(ByVal idObjet As Long) As FichierExtrait

    ''' <summary>
    '''  Get Fichier Extrait By ObjetID and IDUser
    ''' </summary>
    ''' <param name="idObjet">Object ID</param>
    ''' <param name="idUser"> user ID</param>
    ''' <returns>return Fichier extrait object</returns>
    ''' <remarks></remarks>
    Function GetFichierExtraitByObjetIDAndIDUser(ByVal idObjet As Long, ByVal idUser As Long) As FichierExtrait
    ''' <summary>
    ''' Insert Fichier extrait 
    ''' </summary>
    ''' <param name="objFichierExtrait">FichierExtrait object</param>
    ''' <returns>return Fichier extrait object</returns>
    ''' <remarks></remarks>
    Function InsertFichierExtrait(ByVal objFichierExtrait As FichierExtrait) As FichierExtrait
    ''' <summary>
    ''' Delete Fichier Extrait 
    ''' </summary>
    ''' <param name="fileExtractId">File Extract ID</param>
    ''' <remarks></remarks>
    Sub DeleteFichierExtrait(ByVal fileExtractId As Long)
End Interface
End Namespace
