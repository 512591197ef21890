Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Interfaces.Objects
    Public Interface IObjectFacade

        Function ConvertStreamToByte(value As Stream) As Byte()

        ''' <summary>
        ''' The two AddNewFileVersion overloads differ only by the trailing resolutionGenerated
        ''' flag, and both take the file as a MemoryStream.
        ''' </summary>
        Sub AddNewFileVersion(id As String, user As String, newExtension As String, icone As String, file As MemoryStream)

        Sub AddNewFileVersion(id As String, user As String, newExtension As String, icone As String, file As MemoryStream, resolutionGenerated As Boolean)

        ''' <summary>
        ''' This member takes a FileStream instead of a MemoryStream and adds a description and a
        ''' Boolean that the other version members lack.
        ''' </summary>
        Sub AddPdfFileVersion(id As String, user As String, newExtension As String, icone As String, description As String, verrouille As Boolean, file As FileStream)

        ''' <summary>
        ''' The file id is a Long here, while the other version members take a String id.
        ''' </summary>
        Sub AddOcrVersion(idFichier As Long, userName As String, pathOcrFiles As String)

        Function GetDossierParentList(idParent As Long, objSession As DALSession) As DossierList

        Function IsImageFile(fileName As String) As Boolean

        Function GetExtension(mFileName As String) As String

        ''' <summary>
        ''' Reads from the given Stream and returns InstanceMetadonnee entries, using the caller's
        ''' DALSession.
        ''' </summary>
        Function GetExifMetadataInstances(objSession As DALSession, file As Stream) As List(Of InstanceMetadonnee)

        Function GetIMAPMetadataModal(objSession As DALSession) As ModeleMetadonnee

    End Interface
End Namespace
