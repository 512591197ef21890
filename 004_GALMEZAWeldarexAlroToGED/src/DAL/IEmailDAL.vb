' Declares storage for Email objects and their attached files. E-mails get fetch, insert, update,
' delete, permanent delete and restore. The interface also covers attachment CRUD, folder listings
' with an export variant, a listing by creation date, a Microsoft 365 lookup, and a duplicate
' sequence by checksum.
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IEmailDAL

#Region " Methodes "

    Function FetchEmail(ByVal EmailID As Long, ByVal loadAllInfos As Boolean) As Email
    Sub UpdateEmail(ByVal objEmail As Email)
    Function InsertEmail(ByVal newEmail As Email) As Email
    Sub DeleteEmail(ByVal obj As GEDObjet)
    Sub DeleteEmailPermanently(ByVal obj As GEDObjet)
    Sub RestoreEmail(ByVal obj As GEDObjet)

    Function FetchAttachedFileList(ByVal EmailID As Long) As AttachedFileList
    ''' <summary>
    ''' The file content is passed as a separate Stream alongside the AttachedFile metadata, and the
    ''' Boolean result reports the outcome.
    ''' </summary>
    Function InsertAttachedFile(ByVal objAttachedFile As AttachedFile, ByVal fileStream As Stream) As Boolean
    Function FetchAttachedFile(ByVal AttachedFileID As Long) As AttachedFile
    ''' <summary>
    ''' Requires the data id and raw-data id in addition to the attachment id.
    ''' </summary>
    Function DeleteAttachedFile(ByVal attachedFileID As Long, ByVal dataID As Long, ByVal rawDataID As Long) As Boolean

    Function HasAttachedFiles(ByVal IdObjet As Long) As Boolean

    Function GetEMailsListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean) As Commun.SortableBindingList(Of Email)
    Function GetEMailsListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal unitAdm As Long, ByVal etat As String) As Commun.SortableBindingList(Of Email)
    Function GetEmailsListByDates(ByVal dateCreation As Date) As Commun.SortableBindingList(Of Email)
    Function FetchEmail365(ByVal Id365 As String) As Email
    Function GetDuplicateEmailSequence(ByVal checkSum As String) As String
#End Region

End Interface
End Namespace
