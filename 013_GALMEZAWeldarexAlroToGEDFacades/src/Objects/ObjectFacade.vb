' Creates new stored versions of files and supplies helper data for the document store. Each
' version-adding method opens a DAL session and loads the file record. It then clones the record's
' current version, rewrites the name's extension, the content type and the icon, and hands the
' clone and the new bytes to AjouterVersionDocumentCommand. AddOcrVersion runs GdPicture OCR over
' the pages of the current PDF version and sends the saved result down the same path through a
' private helper. The remaining methods walk a folder's parent chain, classify file names by
' extension, and turn a picture's EXIF tags into metadata instances, creating missing metadata
' models when they are first needed.
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports GdPicture14
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Classification
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Utilisateurs
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.DossierSuivi
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Metadata
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Recherche
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Avis
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Locations
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects


Namespace Objects
    Public Class ObjectFacade
        Implements IObjectFacade

#Region "Fonctions publiques"

        ''' <summary>
        ''' Converts a Stream object into an array of bytes.
        ''' </summary>
        ''' <param name="value">A Stream object, to be converted.</param>
        ''' <returns>Array of bytes.</returns>
        Public Function ConvertStreamToByte(ByVal value As Stream) As Byte() Implements IObjectFacade.ConvertStreamToByte

            ' A null stream is rejected before its Length is read.
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If

            Dim data() As Byte

            ' The buffer is sized from the whole Length, whatever the current Position is. CInt
            ' throws OverflowException for streams longer than Int32.MaxValue bytes, and a
            ' zero-length stream gives ReDim data(0 To -1), which is an empty array.
            Dim fileLen As Int32 = CInt(value.Length)
            ReDim data(0 To fileLen - 1)

            ' A single Read call fills the buffer starting at the stream's current Position.
            value.Read(data, 0, fileLen)

            ' Rewinding leaves the stream at its start for the next reader.
            value.Position = 0 ' reset position

            Return data

        End Function

        ''' <summary>
        ''' This overload adds a version that is not marked as resolution-generated.
        ''' </summary>
        Public Sub AddNewFileVersion(ByVal id As String,
                                 ByVal user As String,
                                 ByVal newExtension As String,
                                 ByVal icone As String,
                                 ByVal file As MemoryStream) Implements IObjectFacade.AddNewFileVersion

            AddNewFileVersion(id, user, newExtension, icone, file, False)

        End Sub

        ''' <summary>
        ''' Stores file as a new version of the file record whose ID is the string id. The id must
        ''' parse as a Long, or CLng throws.
        ''' </summary>
        Public Sub AddNewFileVersion(ByVal id As String,
                                 ByVal user As String,
                                 ByVal newExtension As String,
                                 ByVal icone As String,
                                 ByVal file As MemoryStream,
                                 ByVal resolutionGenerated As Boolean) Implements IObjectFacade.AddNewFileVersion
            Try

                ' The session opened here is passed into the command, so the lookup and the insert
                ' run in the same session.
                Dim objSession = GEDEntite.DALFactory.OpenSession()
                Dim fich = Fichier.GetFichier(CLng(id), objSession)

                ' The new version starts as a copy of the current one, so only the properties set
                ' below differ from it.
                Dim newVF = fich.VersionCourrante.CloneVersion
                newVF.ContentType = GALMEZA.Weldarex.AlroTo.Commun.MimeTypesUtil.GetContentType(newExtension, True)
                ' Example of the extension swap: for NomFichier "rapport.docx" and newExtension
                ' "pdf", lastExtension is "docx" and the name becomes "rapport.pdf". Replace
                ' changes every occurrence of ".docx" in the name, and a name with no dot is left
                ' unchanged because "." is then not found.
                Dim lastExtension = GetExtension(newVF.NomFichier)
                newVF.NomFichier = newVF.NomFichier.Replace("." & lastExtension, "." & newExtension)
                newVF.NumeroIcone = icone
                newVF.UpdateObjProperties = True
                If resolutionGenerated Then
                    newVF.ResolutionGenerated = True
                End If

                ' The command receives the clone, the stream, its length as Int32, the owning file
                ' ID, the user and the shared session. The trailing empty string and 0 are the
                ' same in every version-adding method here.
                Dim dvCmd As New AjouterVersionDocumentCommand(newVF,
                                            file,
                                            CInt((file.Length)),
                                                               fich.ID,
                                                               user,
                                                               objSession,
                                                               "",
                                                               0)
                dvCmd.Executer()


            Catch ex As Exception
                ' Throw rethrows the exception with its original stack trace; the Try adds no
                ' handling of its own.
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Follows the AddNewFileVersion flow, but also sets the version's description and lock
        ''' flag and takes a FileStream.
        ''' </summary>
        Public Sub AddPdfFileVersion(ByVal id As String,
                                 ByVal user As String,
                                 ByVal newExtension As String,
                                 ByVal icone As String,
                                 ByVal description As String,
                                 ByVal verrouille As Boolean,
                                 ByVal file As FileStream) Implements IObjectFacade.AddPdfFileVersion
            Try
                Dim objSession = GEDEntite.DALFactory.OpenSession()
                Dim fich = Fichier.GetFichier(CLng(id), objSession)

                Dim newVF = fich.VersionCourrante.CloneVersion
                newVF.description = description
                newVF.Verrouille = verrouille
                newVF.ContentType = GALMEZA.Weldarex.AlroTo.Commun.MimeTypesUtil.GetContentType(newExtension, True)
                Dim lastExtension = GetExtension(newVF.NomFichier)
                newVF.NomFichier = newVF.NomFichier.Replace("." & lastExtension, "." & newExtension)
                newVF.NumeroIcone = icone
                newVF.UpdateObjProperties = True

                Dim dvCmd As New AjouterVersionDocumentCommand(newVF,
                                            file,
                                            CInt((file.Length)),
                                                               fich.ID,
                                                               user,
                                                               objSession,
                                                               "",
                                                               0)
                dvCmd.Executer()
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub AddOcrVersion(ByVal idFichier As Long, ByVal userName As String, ByVal pathOcrFiles As String) Implements IObjectFacade.AddOcrVersion
            ' CheminTemp is used as the full path of the OCR output file. The Finally block
            ' deletes it whether OCR succeeds, fails or exits early.
            Dim CheminTemp As String = AlroToUtils.GetTemporaryFilesFolder()
            ' The language data folder sits beside the last path segment: "C:\ocr\bin" becomes
            ' "C:\ocr\OCR_LANG". A path with no backslash makes LastIndexOf return -1, and
            ' Substring then throws ArgumentOutOfRangeException.
            Dim ocrLanguageFolder = pathOcrFiles.Substring(0, pathOcrFiles.LastIndexOf("\"))
            ocrLanguageFolder &= "\OCR_LANG"
            Try
                Dim objSession = GEDEntite.DALFactory.OpenSession()
                Dim fichierOCR As FileStream = Nothing
                'RECUPERATION DE LA VERSION DE CONVENTION A OCRISER
                Dim fich = Fichier.GetFichier(idFichier, objSession)
                Dim fichierOrigine As New DataFichier
                ' The current version's bytes come from the raw-data table when IdRawData is
                ' positive. Otherwise they are read from disk using NomFichierUnique.
                If fich.VersionCourrante.IdRawData > 0 Then
                    fichierOrigine = fichierOrigine.Get(objSession, fich.VersionCourrante.IdRawData)
                Else
                    fichierOrigine.Data = AlroToUtils.ReadFileFromDisk(fich.VersionCourrante.NomFichierUnique)
                End If

                '------------ Soustraction de  la licence GDPicture
                Dim lic As New GdPicture14.LicenseManager
                ' The license is registered before any GdPicturePDF object is created.
                lic.RegisterKEY("YOUR_GDPICTURE_LICENSE_KEY")
                '------------

                Dim pdfGD As New GdPicturePDF
                Dim loadStatus As GdPictureStatus = pdfGD.LoadFromStream(fichierOrigine.Data, False)
                ' If the PDF cannot be loaded, no version is added and no error is raised.
                If loadStatus = GdPictureStatus.OK Then
                    ' Pages are numbered from 1. A page that cannot be selected is skipped, but a
                    ' failed OCR on any page leaves the method with no version added; the Finally
                    ' block still runs.
                    For mPage = 1 To pdfGD.GetPageCount
                        Dim mSelectedStatus As GdPictureStatus = pdfGD.SelectPage(mPage)
                        If mSelectedStatus = GdPictureStatus.OK Then
                            ' OCR runs with the French dictionary at 200 DPI, without a character
                            ' whitelist.
                            Dim OcrStatus = pdfGD.OcrPage("fra", ocrLanguageFolder, "", 200)
                            If OcrStatus <> GdPictureStatus.OK Then
                                Exit Sub
                            End If
                        End If
                    Next
                    pdfGD.SaveToFile(CheminTemp, True)
                    pdfGD.CloseDocument()
                    pdfGD.Dispose()
                    ' The output is reopened read-only. It is disposed after the version is stored
                    ' so that the Finally block can delete the file.
                    If File.Exists(CheminTemp) Then
                        fichierOCR = New FileStream(CheminTemp, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                    End If
                    If (Not fichierOCR Is Nothing) Then
                        ' fich.ID is converted to String here and parsed back with CLng in the
                        ' helper. "PDF" becomes the name's new extension, "pdf" the icon value,
                        ' and the version is left unlocked.
                        AddPdfOcrFileVersion(fich.ID, userName, "PDF", "pdf", "Création d'une version OCR", False, fichierOCR)
                        fichierOCR.Dispose()
                    End If
                End If

            Catch ex As Exception
                Throw
            Finally
                If File.Exists(CheminTemp) Then
                    File.Delete(CheminTemp)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Walks upward from idParent until it reaches a folder whose IDParent is 0, and returns
        ''' the folders nearest-first. An idParent of 0 gives an empty list. If a lookup returns
        ''' Nothing, that Nothing is still added and the walk stops.
        ''' </summary>
        Public Function GetDossierParentList(ByVal idParent As Long, ByVal objSession As DALSession) As DossierList Implements IObjectFacade.GetDossierParentList
            Dim lstDossParent As New DossierList
            While idParent <> 0
                Dim objParent = Dossier.GetDossierSimple(idParent, objSession)
                lstDossParent.Add(objParent)
                If Not objParent Is Nothing Then
                    idParent = objParent.IDParent
                Else
                    idParent = 0
                End If

            End While

            Return lstDossParent
        End Function

        Public Function IsImageFile(ByVal fileName As String) As Boolean Implements IObjectFacade.IsImageFile

            ' The match ignores case and uses the text after the last dot. A name without a dot
            ' gives "" and therefore False.
            Dim extension As String = GetExtension(fileName).ToLower()
            Select Case extension
                Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                    Return True
            End Select
            Return False

        End Function

        ''' <summary>
        ''' Returns the text after the last dot: "a.b.TIF" gives "TIF" and "archive." gives "".
        ''' Null, empty and dot-less names also give "".
        ''' </summary>
        Public Function GetExtension(ByVal mFileName As String) As String Implements IObjectFacade.GetExtension
            Dim rtnExtension As String = ""

            If Not String.IsNullOrEmpty(mFileName) AndAlso mFileName.Contains(".") Then
                rtnExtension = mFileName.Substring(mFileName.LastIndexOf(".") + 1, mFileName.Length - (mFileName.LastIndexOf(".") + 1))
            End If
            Return rtnExtension
        End Function

        ''' <summary>
        ''' Retourne une liste de métadonnées créée à partir du fichier en PJ.
        ''' </summary>
        ''' <param name="objSession">Session en cours.</param>
        ''' <param name="file">Contenu du fichier en PJ (picture de type image).</param>
        ''' <returns></returns>
        Public Function GetExifMetadataInstances(ByVal objSession As DALSession, ByVal file As Stream) As List(Of InstanceMetadonnee) Implements IObjectFacade.GetExifMetadataInstances
            Dim lstMetaInst As New List(Of InstanceMetadonnee)
            Dim activeMetaExif As New List(Of ExifMetadataParameter)

            ' Les métadonnées associées aux données EXIF actives.
            activeMetaExif = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "parametresexif"),
                                   IParametresExifDAL).FetchAllActiveMetadataExifParameters

            ' Each non-blank tag is matched to the first active EXIF parameter with the same ID.
            ' Tags with no match are dropped, and each tag yields at most one instance.
            Dim lstTags = GALMEZA.ExifExtractor.ExifTagExtractor.GetPictureTags(file)
            For Each tagItem In lstTags
                If Not String.IsNullOrEmpty(tagItem.Value.Trim) Then
                    For Each exifParam In activeMetaExif
                        If exifParam.IdExif = tagItem.Id Then
                            ' Associe le modèle, car il est créé au besoin.
                            Dim modal = GetMetadataModal(objSession, exifParam)
                            ' If the parameter pointed at a missing model, GetMetadataModal
                            ' created one with a different ID. The parameter is saved so that it
                            ' points at that model on later calls.
                            If exifParam.IdModal <> modal.Id Then
                                exifParam.IdModal = modal.Id
                                exifParam.Save(objSession)
                            End If

                            ' The instance is built from the model and holds the raw tag text as
                            ' its value.
                            Dim metaInst = modal.CreerMetadataInstance
                            metaInst.Valeur = tagItem.Value
                            lstMetaInst.Add(metaInst)
                            Exit For
                        End If
                    Next
                End If
            Next

            Return lstMetaInst
        End Function

        ''' <summary>
        ''' Looks up the model titled ID_IMAP. When none is found, it creates and saves one: an
        ''' optional, non-unique integer metadata that applies to emails and to no other object
        ''' type.
        ''' </summary>
        Public Function GetIMAPMetadataModal(ByVal objSession As DALSession) As ModeleMetadonnee Implements IObjectFacade.GetIMAPMetadataModal
            Dim metaModal = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"),
                                   IMetadataModeleDAL).FetchModeleMetadonneeTitle("ID_IMAP")
            If metaModal Is Nothing Then

                metaModal = New ModeleMetadonnee

                metaModal.Id = 0
                metaModal.Nom = "ID_IMAP"
                metaModal.ApplyToEmail = True
                metaModal.ApplyToContSummary = False
                metaModal.ApplyToFile = False
                metaModal.ApplyToFolder = False
                metaModal.ApplyToImdFolder = False
                metaModal.ApplyToPhysDoc = False
                metaModal.ApplyToPhysDoss = False
                metaModal.ApplyToTask = False
                metaModal.ApplyToUrl = False
                metaModal.Type = MetadataTypes.Entier
                metaModal.Unique = False
                metaModal.Obligatoire = "0"
                metaModal.Taille = 0

                metaModal.Save(objSession)
            End If

            Return metaModal
        End Function

#End Region

#Region "Fonctions privées"
        ''' <summary>
        ''' Returns the model named by the parameter's IdModal. Only RecordInexistantException
        ''' triggers the fallback, which saves a unique text model for files named PHOTO_ plus the
        ''' parameter name, with spaces turned into underscores and apostrophes and parentheses
        ''' removed. For example, "Date (prise)" becomes "PHOTO_Date_prise".
        ''' </summary>
        Private Function GetMetadataModal(ByVal objSession As DALSession,
                                          ByVal activeParameter As ExifMetadataParameter) As ModeleMetadonnee

            Try
                Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"),
                                   IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.IdModal)

            Catch ex As RecordInexistantException
                Dim metaModal = New ModeleMetadonnee With {.Id = 0,
                                                           .Nom = "PHOTO_" & activeParameter.Name.Replace(" ", "_").Replace("'", "").Replace("(", "").Replace(")", ""),
                                                           .ApplyToFile = True,
                                                           .Type = MetadataTypes.Texte,
                                                           .Unique = True,
                                                           .Obligatoire = "0",
                                                           .Taille = 0}

                metaModal.Save(objSession)

                Return metaModal
            End Try

        End Function


        ''' <summary>
        ''' Same flow as AddPdfFileVersion, used by AddOcrVersion. It opens its own session instead
        ''' of reusing the one AddOcrVersion opened.
        ''' </summary>
        Private Sub AddPdfOcrFileVersion(ByVal id As String,
                                 ByVal user As String,
                                 ByVal newExtension As String,
                                 ByVal icone As String,
                                 ByVal description As String,
                                 ByVal verrouille As Boolean,
                                 ByVal file As FileStream)
            Try
                Dim objSession = GEDEntite.DALFactory.OpenSession()
                Dim fich = Fichier.GetFichier(CLng(id), objSession)

                Dim newVF = fich.VersionCourrante.CloneVersion
                newVF.description = description
                newVF.Verrouille = verrouille
                newVF.ContentType = GALMEZA.Weldarex.AlroTo.Commun.MimeTypesUtil.GetContentType(newExtension, True)
                Dim lastExtension = GetExtension(newVF.NomFichier)
                newVF.NomFichier = newVF.NomFichier.Replace("." & lastExtension, "." & newExtension)
                newVF.NumeroIcone = icone
                newVF.UpdateObjProperties = True

                Dim dvCmd As New AjouterVersionDocumentCommand(newVF,
                                            file,
                                            CInt((file.Length)),
                                            fich.ID,
                                            user,
                                            objSession,
                                            "",
                                            0)
                dvCmd.Executer()
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

    End Class
End Namespace
