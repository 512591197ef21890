' Declares storage for Fichier documents and their VersionFichier versions. Both get fetch, save,
' update, delete, permanent delete and restore, plus locking, version checks, folder listings,
' duplicate checks and lookups by a Microsoft 365 string id. Delete, permanent delete and restore
' take the GEDObjet base type, while save and update take the concrete class. Folder listings
' return SortableBindingList(Of Fichier), and version lists return VersionFichierList.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
Public Interface IDocumentDAL

#Region "   Methodes de la classe commun.Fichier   "

    ''' <summary>
    ''' loadAllInfos and getVersionCourante are separate flags, so a caller can fetch a document
    ''' without full detail or without its current version. Fetch365Document takes the same two
    ''' flags with a string id.
    ''' </summary>
    Function FetchDocument(ByVal documentID As Long, ByVal loadAllInfos As Boolean, ByVal getVersionCourante As Boolean) As Fichier
    Sub UpdateDocument(ByVal objDocument As Fichier)
    Function SaveDocument(ByVal newDocument As Fichier) As Fichier
    Sub DeleteDocument(ByVal obj As GEDObjet)
    Sub DeleteDocumentPermanently(ByVal obj As GEDObjet)
    Sub RestoreDocument(ByVal obj As GEDObjet)

#End Region


#Region "Methodes de la classe commun.VersionFichier"

    ''' <summary>
    ''' VB compiles optional default values into each call site, so changing this True default
    ''' reaches callers only once they are rebuilt. FetchListeVersionsFichier behaves the same way
    ''' with its False default.
    ''' </summary>
    Function FetchVersionFichier(ByVal versionFichierID As Long, Optional ByVal loadAllInfos As Boolean = True) As VersionFichier
    Function FetchVersionFichierCourrante(ByVal fichierId As Long, ByVal loadAllInfos As Boolean, ByVal findNotGeneratedResolution As Boolean) As VersionFichier
    Sub UpdateVersionFichier(ByVal objVersionFichier As VersionFichier)
    Function SaveVersionFichier(ByVal newVersionFichier As VersionFichier) As VersionFichier
    Sub DeleteVersionFichier(ByVal obj As GEDObjet)
    Sub DeleteVersionFichierPermanently(ByVal obj As GEDObjet)
    Sub RestoreVersionFichier(ByVal obj As GEDObjet)

    Function CanAddVersionToDocument(ByVal documentID As Long) As Boolean
    Function CanDeleteVersionFromDocument(ByVal documentID As Long) As Boolean

    Sub DeleteUnneededVersions(ByVal documentID As Long)
    ''' <summary>
    ''' LockDocument records a user name, but UnlockDocument takes only the document id, so the
    ''' signature does not tie an unlock to the locking user.
    ''' </summary>
    Sub LockDocument(ByVal documentID As Long, ByVal userName As String)
    Sub UnlockDocument(ByVal documentID As Long)

    Function FetchListeVersionsFichier(ByVal idFichier As Long, Optional ByVal loadAllVersionFichier As Boolean = False) As VersionFichierList
    Function CheckDuplicateFile(ByVal TitreFichier As String, ByVal IdUniteAdmin As Long, ByVal NomFichier As String) As Integer

    Function FetchAllListeVersionsFichier(ByVal idConvention As Long) As VersionFichierList
    Function FetchListeVersionFichierImage(ByVal conventionId As Long) As VersionFichierList

    Function GetAllDynamicForms(ByVal idFolder As Long, ByVal includeQueryForDynamicForm As Boolean, ByVal hasAssociatedWithDynamicForm As Boolean) As Commun.SortableBindingList(Of Fichier)
    Function FetchDocumentByFileName(ByVal fileName As String, ByVal idParent As Long, ByVal idConvention As Long) As Fichier
    Function GetFilesListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean) As Commun.SortableBindingList(Of Fichier)
    ''' <summary>
    ''' Has the parameters of GetFilesListFromFolder plus unitAdm and etat.
    ''' GetEMailsListFromFolderExportMassif in the e-mail interface mirrors this pair.
    ''' </summary>
    Function GetFilesListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean, ByVal unitAdm As Long, ByVal etat As String) As Commun.SortableBindingList(Of Fichier)
    ''' <summary>
    ''' Its parameters match GetListOfFoldersBy in the folder interface, so the same search type,
    ''' value, metadata name and starting folder can drive both file and folder searches.
    ''' </summary>
    Function GetListOfFilesBy(ByVal idConvention As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long) As Commun.SortableBindingList(Of Fichier)
    ''' <summary>
    ''' Cette méthode sert à avoir la séquence d'un fichier dupliqué 
    ''' </summary>
    ''' <param name="checkSum">
    ''' checkSum du fichier recu à partir de l'interface web
    ''' </param>
    ''' <example>
    ''' GetDuplicateFileSequence("value")
    ''' </example>
    Function GetDuplicateFileSequence(ByVal checkSum As String, ByVal idNotToSearch As Long) As String
    Function GetFichiers365Supprimes() As List(Of Fichier)
    Function Fetch365Document(ByVal microsoft365ID As String, ByVal loadAllInfos As Boolean, ByVal getVersionCourante As Boolean) As Fichier
#End Region

End Interface
End Namespace
