' Models a stored document and sends each persistence step through the document DAL that
' DALFactory returns for a given DALSession. Static helpers load instances. Save and
' Savesharepoint write them, Delete removes them inside a transaction it may own, and Deplacer and
' Dupliquer move or copy them between folders and conventions. Save fills a field-held creation or
' modification history list before the DAL write and stores it only after logging an event, whose
' ID each history row receives. The m_logEvenement field gates indexing, event logging and history
' insertion in Save, which lets Deplacer save quietly and log its own move event.
Option Strict On
Imports System
Imports System.IO
Imports System.Collections.Generic

Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports System.Linq
Imports System.Drawing
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Lock state lives in this object's fields and is written to the store by Verrouiller and
''' Deverrouiller. The IVerrouillable properties read or set the in-memory fields without touching
''' the store.
''' </summary>
Public Class Fichier
    Inherits GEDObjet
    Implements IVerrouillable

    ''' <summary>
    ''' One logger shared across instances; Save and Savesharepoint use it to record DAL failures
    ''' before rethrowing them.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()


#Region " Champs prives "

    ''' <summary>
    ''' In-memory lock state. Verrouiller sets all three fields. Deverrouiller clears the flag and
    ''' the user name but leaves the lock date as it was.
    ''' </summary>
    Private m_verrouille As Boolean
    Private m_verrouillePar As String
    Private m_verrouilleLe As Date
    ''' <summary>
    ''' Current version of the file. isChecksumInvalide, Dupliquer and
    ''' GetListOfFilesFromFolderByExtensions read it through VersionCourrante, and Dispose releases
    ''' it.
    ''' </summary>
    Private mVersionCourante As VersionFichier
    ''' <summary>
    ''' When False, Save and Savesharepoint skip indexing, event logging and history insertion. The
    ''' constructor sets it to True, and Deplacer turns it off only around its own Save call.
    ''' </summary>
    Private m_logEvenement As Boolean

    Private m_brouillonFlag As Boolean
    Private m_dateDuDocument As Date = Date.MinValue

    Private m_bypasssecurity As Boolean
    Private m_DynamicForm As Boolean
    ''' <summary>
    ''' Version count compared by ValiderModificationsFichier and set to 0 on instances built by
    ''' Clone.
    ''' </summary>
    Private m_countversion As Integer = 0
    ''' <summary>
    ''' Modification history built during an update Save and stored after the Modifier event is
    ''' logged.
    ''' </summary>
    Private m_historiqueModifications As HistoryList = Nothing
    ''' <summary>
    ''' Creation history built during a first Save and stored after the Ajouter or
    ''' TransfertSharePoint event is logged.
    ''' </summary>
    Private m_historiqueCreation As HistoryList = Nothing

    Private m_principal As AlrotoPrincipal
    Private m_utiliseOCR As Boolean

    ''' <summary>
    ''' Microsoft 365 markers. GetFichier365 finds documents by the identifier, and
    ''' ObtenirBaseDateTransfert reads the file flag to pick which date setting applies.
    ''' </summary>
    Private m_Microsoft365File As Boolean
    Private m_Microsoft365ID As String
    Private m_OldMicrosoft365ID As String

    ' Nouveau flag pour fichiers stockés dans Azure Storage
    Private m_AzureStorageFile As Boolean = False
    Private m_noLienGED As String = String.Empty

#End Region

#Region " Constructeurs "

    ''' <summary>
    ''' A new instance logs events by default and carries the Fichier object type. ID stays 0, so
    ''' its first Save takes the creation path.
    ''' </summary>
    Public Sub New()
        m_logEvenement = True
        type = GEDObjetTypes.Fichier
    End Sub

    ''' <summary>
    ''' Loads a document by ID through the document DAL with both fetch flags set. GetFichierSimple
    ''' differs only by passing False as the second argument.
    ''' </summary>
    Public Shared Function GetFichier(ByVal id As Long, ByVal objSession As DALSession) As Fichier
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.FetchDocument(id, True, True)
    End Function

    Public Shared Function GetFichierSimple(ByVal id As Long, ByVal objSession As DALSession) As Fichier
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.FetchDocument(id, False, True)
    End Function

    ''' <summary>
    ''' Loads one version row by its own version ID rather than by the document ID.
    ''' </summary>
    Public Shared Function GetVersionFichier(ByVal versionId As Long, ByVal objSession As DALSession) As VersionFichier
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.FetchVersionFichier(versionId, True)
    End Function

    ''' <summary>
    ''' Looks up a document by its Microsoft 365 identifier instead of its numeric ID, with the same
    ''' flags as GetFichier.
    ''' </summary>
    Public Shared Function GetFichier365(ByVal microsoft365ID As String, ByVal objSession As DALSession) As Fichier
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.Fetch365Document(microsoft365ID, True, True)
    End Function

    ''' <summary>
    ''' Recomputes the checksum of the file stored at the current version's NomFichierUnique and
    ''' returns True when it differs from the recorded CheckSum. VersionCourrante must be loaded,
    ''' since it is dereferenced directly.
    ''' </summary>
    Public Shared Function isChecksumInvalide(fichier As Fichier) As Boolean
        If Not (AlroToUtils.CalculateFileCheckSum(fichier.VersionCourrante.NomFichierUnique) = fichier.VersionCourrante.CheckSum) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same comparison as isChecksumInvalide, applied to any given version rather than the
    ''' document's current one.
    ''' </summary>
    Public Shared Function isChecksumVersionInvalide(version As VersionFichier) As Boolean
        If (Not (AlroToUtils.CalculateFileCheckSum(version.NomFichierUnique) = version.CheckSum)) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    Public Property VersionCourrante() As VersionFichier
        Get
            Return Me.mVersionCourante
        End Get

        Set(ByVal v As VersionFichier)
            mVersionCourante = v
        End Set
    End Property

    ''' <summary>
    ''' Returns the dynamic-form documents of a folder. Both flags are passed unchanged to the DAL,
    ''' which decides how they filter.
    ''' </summary>
    Public Overloads Shared Function GetAllDynamicForms(ByVal idFolder As Long, ByVal includeQueryForDynamicForm As Boolean, ByVal hasAssociatedWithDynamicForm As Boolean, ByVal objSession As DALSession) As SortableBindingList(Of Fichier)
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.GetAllDynamicForms(idFolder, includeQueryForDynamicForm, hasAssociatedWithDynamicForm)
    End Function

    'Reponse - Pour savoir si le formulaire est utilisé dans la gestion 
    'de monitoring comme indicateur (dans le travail programme)
    Private Function UseFormInGenerateSchedule(ByVal objSession As DALSession) As Long

        ' Returns a Long rather than a flag. Delete treats any value above 0 as in use, and
        ' Deplacer also compares it with the destination ID and passes it to IsInScheduleFolder as
        ' a folder ID.
        Dim form As IDynamicFormDAL
        form = DirectCast(DALFactory.GetDAL(objSession, "DynamicForm"), IDynamicFormDAL)

        Return form.UseFormInGenerateSchedule(Me.ID)

    End Function

    'Reponse - Pour savoir si le formulaire est utilisé dans le modéle de formulaire
    Private Function IsUsedInDynamicFormTemplate(ByVal objSession As DALSession) As Boolean

        ' Delete refuses removal when this returns True, choosing the exception by whether the
        ' form sits under the forms folder.
        Dim formDAL As IDynamicFormDAL
        formDAL = DirectCast(DALFactory.GetDAL(objSession, "DynamicForm"), IDynamicFormDAL)

        Return formDAL.IsUsedInDynamicFormTemplate(Me.ID)

    End Function

    'Reponse - Pour savoir si le formulaire est utilisé dans le modéle de formulaire
    Private Function IsUsedInModelTemplate(ByVal objSession As DALSession) As Boolean

        ' Checked last in Delete's chain. A True result raises FormUsedInModelTemplateException
        ' whatever folder the form is in.
        Dim modelTemplateDAL As IModelTemplateDAL
        modelTemplateDAL = DirectCast(DALFactory.GetDAL(objSession, "ModelTemplate"), IModelTemplateDAL)

        Return modelTemplateDAL.IsUsedInModelTemplate(Me.ID)

    End Function

    ''' <summary>
    ''' Throws when the file at path cannot be taken. FileDeleted is thrown when the file is gone.
    ''' FileExtracted names the profile whose matching extracted file is found first among users
    ''' sharing the caller's shared folder. FileReadOnly is thrown when the attributes match a
    ''' read-only combination. Otherwise the method returns normally. Its own session is disposed
    ''' before the FileExtracted and FileReadOnly throws and on the normal exit.
    ''' </summary>
    Public Shared Sub ValidFileExistAndNotExtract(ByVal path As String, ByVal userName As String)
        If File.Exists(path) Then
            ' fileName serves both the match against extracted files and the FileReadOnly message.
            Dim fileName As String = FichierExtrait.findFileName(path)
            Dim objSession As DALSession = DALFactory.OpenSession()

            Dim profileDAL As IProfileProviderDAL
            profileDAL = DirectCast(DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL)
            Dim listProfile As New ProfileDataList
            Dim membershipDAL As IMembershipProviderDAL
            membershipDAL = DirectCast(DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL)
            ' If the user has no shared folder name, listProfile stays empty and the extraction
            ' check is skipped, leaving only the read-only test.
            Dim profile As ProfileData = profileDAL.GetProfile(userName, False)
            If Not String.IsNullOrEmpty(profile.SharedFolderName) Then
                listProfile = DirectCast(DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL).GetListProfileBySharedFolderName(profile.SharedFolderName)
            End If

            If (Not listProfile.Count = 0) Then
                Dim stringListNameProfileExtracted As String = String.Empty
                Dim userId As Long
                For Each oProfile As ProfileData In listProfile
                    ' Each profile's user ID, as a string, selects the files that user has
                    ' extracted; the other filters are passed as Nothing and False.
                    userId = membershipDAL.GetUser(oProfile.UserName).Id

                    ' vérification par usager
                    Dim objFichierExtraits As SortableBindingList(Of FichierExtrait) = FichierExtrait.FetchFichierExtrait(userId.ToString(), Nothing, Nothing, False, objSession)

                    For Each fe As FichierExtrait In objFichierExtraits
                        ' The first match ends the search. The session is disposed here because
                        ' the throw leaves the method before the disposal further down.
                        If fe.FileName = fileName Then
                            Dim fullName As String = oProfile.FullName()
                            If objSession IsNot Nothing Then
                                objSession.Dispose()
                            End If
                            Throw New FileExtracted(fullName)
                        End If
                    Next

                Next
            End If

            ' The attributes must equal one of the two combinations exactly. For example, ReadOnly
            ' alone or ReadOnly with Archive is rejected, while ReadOnly with Hidden passes this
            ' test.
            If (File.GetAttributes(path) = (FileAttributes.ReadOnly Or FileAttributes.Archive) OrElse File.GetAttributes(path) = FileAttributes.ReadOnly) Then
                If objSession IsNot Nothing Then
                    objSession.Dispose()
                End If
                Throw New FileReadOnly(fileName)
            Else
                If objSession IsNot Nothing Then
                    objSession.Dispose()
                End If
            End If
        Else
            ' No session has been opened on this path, so there is nothing to dispose before the
            ' throw.
            Throw New FileDeleted(FichierExtrait.findFileName(path))
        End If
    End Sub

    ''' <summary>
    ''' Finds a document by file name within a parent folder and convention; the matching rules
    ''' belong to the DAL.
    ''' </summary>
    Public Shared Function GetFichierByFileName(ByVal fileName As String, ByVal idParent As Long, ByVal idConvention As Long, ByVal objSession As DALSession) As Fichier
        Return DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL).FetchDocumentByFileName(fileName, idParent, idConvention)
    End Function

    ''' <summary>
    ''' Lists the documents of a folder, optionally descending into subfolders and leaving out
    ''' dynamic forms; GetListOfFilesFromFolderByExtensions builds on it.
    ''' </summary>
    Public Shared Function GetFilesListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean, ByVal objSession As DALSession) As SortableBindingList(Of Fichier)

        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.GetFilesListFromFolder(idConvention, idFolder, recursiveInSubFolders, excludeDynamicForms)
    End Function


    ''' <summary>
    ''' Export variant that also passes an administrative unit and a state string straight to the
    ''' DAL.
    ''' </summary>
    Public Shared Function GetFilesListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal excludeDynamicForms As Boolean, ByVal objSession As DALSession, ByVal unitAdm As Long, ByVal etat As String) As SortableBindingList(Of Fichier)
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.GetFilesListFromFolderExportMassif(idConvention, idFolder, recursiveInSubFolders, excludeDynamicForms, unitAdm, etat)
    End Function

    ''' <summary>
    ''' Searches the documents of a convention from fromFolderId; the search type, value and
    ''' metadata name are interpreted by the DAL.
    ''' </summary>
    Public Shared Function GetListOfFilesBy(ByVal idConvention As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String,
                                            ByVal fromFolderId As Long, ByVal objSession As DALSession) As SortableBindingList(Of Fichier)
        Dim filesListBindingList As SortableBindingList(Of Fichier)
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        filesListBindingList = documentDAL.GetListOfFilesBy(idConvention, searchType, valueToSearch, metaName, fromFolderId)

        Return filesListBindingList
    End Function

    ''' <summary>
    ''' Returns True when the forms folder configured for this document's convention is among the
    ''' folders above idObjet, walking upward from its parent. With byDosDestination, idObjet itself
    ''' also counts when it is the forms folder, which lets callers test a destination folder. Any
    ''' exception is swallowed and yields False, and the method opens and disposes its own session.
    ''' </summary>
    Public Function IsInFormsFolder(ByVal idObjet As Long, Optional ByVal byDosDestination As Boolean = False) As Boolean

        Dim inFormsFolder As Boolean = False
        Dim objSession As DALSession = DALFactory.OpenSession()
        Try
            Dim objet As GEDObjet = ObjetSysteme.GetObjetSimple(idObjet, objSession)
            ' The forms folder ID comes from this document's convention parameters, even when
            ' idObjet is another object such as a destination folder.
            Dim formsFolderID As Long = Parametres.GetParameters(objSession, Me.IDConvention).CspFormsID
            Dim dossierlist As DossierList = Me.GetDossierParentList(objet.IDParent, objSession)
            ' Example: with CspFormsID 42, IsInFormsFolder(42, True) returns True here without
            ' using the ancestor list, while IsInFormsFolder(42) looks only at the folders above
            ' folder 42.
            If byDosDestination = True AndAlso formsFolderID = idObjet Then
                inFormsFolder = True
                Return inFormsFolder
            End If
            For Each objDossier In dossierlist
                If objDossier.ID = formsFolderID Then
                    inFormsFolder = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        Finally
            If objSession IsNot Nothing Then
                objSession.Dispose()
            End If
        End Try
        Return inFormsFolder
    End Function

    ''' <summary>
    ''' Retourne la liste des documents filtrée par extensions
    ''' </summary>
    ''' <remarks>
    ''' Inclut la Vérification des droits,
    ''' la vérification de l'extension des documents
    ''' et l'exclusion des formulaires dynamiques.
    ''' </remarks>
    ''' <returns>SortableBindingList(Of Fichier)</returns>
    Public Shared Function GetListOfFilesFromFolderByExtensions(ByVal principal As AlrotoPrincipal, ByVal conventionID As Long, ByVal folderId As Long,
                               ByVal recursiveInSubFolders As Boolean, ByVal includeExtensions As String, ByVal excludeDynamicForms As Boolean) As SortableBindingList(Of Fichier)

        ' Starts as Nothing and is created on the first match, so callers get Nothing rather than
        ' an empty list when no file matches.
        Dim filesBySearchResultsBindingList As SortableBindingList(Of Fichier) = Nothing
        Dim objSession As DALSession = DALFactory.OpenSession()

        ' Using disposes the session even though the result is built inside a Try that swallows
        ' every exception.
        Using objSession
            Try
                Dim filesListBindingList As SortableBindingList(Of Fichier) = GetFilesListFromFolder(conventionID, folderId, recursiveInSubFolders, excludeDynamicForms, objSession)
                Dim ObjectsByTypeIds As List(Of Long)
                Dim includeExtensionsList As List(Of String)
                ' An empty folder skips all filtering, and the method returns Nothing.
                If filesListBindingList.Count > 0 Then
                    ObjectsByTypeIds = New List(Of Long)
                    'Verification des extensions de document
                    includeExtensionsList = New List(Of String)
                    ' The extension string is a comma-separated list. Each entry is trimmed,
                    ' lowercased, stripped of every dot and given a single leading dot. Example: '
                    ' PDF, .Docx ,' becomes '.pdf' and '.docx', and the empty trailing entry is
                    ' skipped.
                    If Not String.IsNullOrEmpty(includeExtensions) AndAlso Not String.IsNullOrEmpty(includeExtensions.Trim) Then
                        Dim ext As String = String.Empty
                        For Each extension As String In includeExtensions.Split(","c)
                            If Not String.IsNullOrEmpty(extension) Then
                                ext = extension.Trim().ToLower()
                                ext = ext.Replace(".", String.Empty)
                                includeExtensionsList.Add("." & ext)
                            End If
                        Next
                    End If

                    Dim objFichier As Fichier
                    Dim objfichierVersions As VersionFichier

                    For Each objFichier In filesListBindingList
                        objfichierVersions = objFichier.VersionCourrante

                        ' With no extensions supplied, the list stays empty and no file is added,
                        ' so the method returns Nothing; an empty filter does not select all
                        ' files.
                        If includeExtensionsList.Count <> 0 Then
                            ' The file name is lowercased to match the lowercased extensions built
                            ' above.
                            If Fichier.IsIncludeExtenion(objfichierVersions.NomFichier.ToLower, includeExtensionsList) Then
                                ' A matching file must also pass the permission check with code 1
                                ' for this principal; files that fail it are left out silently.
                                If principal.HasPermissions(1, objFichier, True) Then
                                    If filesBySearchResultsBindingList Is Nothing Then
                                        filesBySearchResultsBindingList = New SortableBindingList(Of Fichier)()
                                    End If
                                    filesBySearchResultsBindingList.Add(objFichier)
                                End If
                                objfichierVersions = Nothing
                            End If

                        End If
                    Next

                End If
            Catch ex As Exception
                ' Any failure inside the Try, such as a DAL error or a file without a current
                ' version, discards partial results and returns Nothing.
                filesBySearchResultsBindingList = Nothing
            End Try
        End Using

        Return filesBySearchResultsBindingList
    End Function

    ''' <summary>
    ''' Loads all versions of a document by document ID; Deplacer uses it to move each version to
    ''' the destination convention.
    ''' </summary>
    Public Shared Function FetchListeVersionsFichier(ByVal id As Long, ByVal objSession As DALSession) As VersionFichierList
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.FetchListeVersionsFichier(id, True)
    End Function

    ''' <summary>
    ''' Returns the documents the DAL reports as deleted Microsoft 365 files.
    ''' </summary>
    Public Shared Function GetFichiers365Supprimes(ByVal objSession As DALSession) As List(Of Fichier)
        Dim documentDAL As IDocumentDAL
        documentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        Return documentDAL.GetFichiers365Supprimes()
    End Function

    ''' <summary>
    ''' Collects folders from idParent upward, nearest first, stopping at ID 0. If a folder cannot
    ''' be fetched, the walk stops there after adding that Nothing result to the list. Example: for
    ''' a file in folder 7, whose parent is folder 3, whose parent ID is 0, the list is folder 7
    ''' then folder 3.
    ''' </summary>
    Private Function GetDossierParentList(idParent As Long, ByVal objSession As DALSession) As DossierList
        Dim parentList As New DossierList
        While idParent <> 0
            Dim objDossier As Dossier = Dossier.GetDossierSimple(idParent, objSession)
            parentList.Add(objDossier)
            If objDossier IsNot Nothing Then
                idParent = objDossier.IDParent
            Else
                idParent = 0
            End If
        End While
        Return parentList
    End Function

    ''' <summary>
    ''' Same upward walk as IsInFormsFolder, testing for an arbitrary folder ID instead of the forms
    ''' folder. idObjet itself is not included, and any error yields False.
    ''' </summary>
    Private Function IsInScheduleFolder(ByVal idObjet As Long, ByVal idFolder As Long) As Boolean

        Dim inScheduleFolder As Boolean = False
        Dim objSession As DALSession = DALFactory.OpenSession()
        Try
            Dim objet As GEDObjet = ObjetSysteme.GetObjetSimple(idObjet, objSession)

            Dim dossierlist As DossierList = GetDossierParentList(objet.IDParent, objSession)

            For Each objDossier In dossierlist
                If objDossier.ID = idFolder Then
                    inScheduleFolder = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        Finally
            If objSession IsNot Nothing Then
                objSession.Dispose()
            End If
        End Try
        Return inScheduleFolder
    End Function

    ''' <summary>
    ''' Matches when the dotted extension occurs anywhere in the name, not only at its end, so
    ''' 'report.pdf' and 'report.pdf.bak' both match '.pdf'. The first hit stops the loop.
    ''' </summary>
    Private Shared Function IsIncludeExtenion(ByVal filename As String, ByVal includeExtensionsList As List(Of String)) As Boolean
        Dim bRet As Boolean = False
        For Each includeExt As String In includeExtensionsList
            If filename.Contains(includeExt) Then
                bRet = True
                Exit For
            End If
        Next
        Return bRet

    End Function

    ''' <summary>
    ''' Builds a principal for userName apart from the current thread identity. It combines a
    ''' generic identity, the roles the role provider returns for that user, and the convention. The
    ''' role lookup is told whether the convention is a CSP convention, and a Nothing convention
    ''' counts as not CSP.
    ''' </summary>
    Private Function GetAlrotoPrincipal(ByVal userName As String, ByVal convention As Convention, ByVal objSession As DALSession) As AlrotoPrincipal

        m_logger.Debug("Début de la fonction GetAlrotoPrincipal")

        Dim userIdentity As New Security.Principal.GenericIdentity(userName)

        Dim roleDAL As IRoleProviderDAL = DirectCast(DALFactory.GetInstance().GetDAL(objSession, "RoleProvider"), IRoleProviderDAL)

        Dim isCSPConv As Boolean = False
        If convention IsNot Nothing Then
            isCSPConv = Parametres.GetParamIsCspConv(objSession, convention.ID)
        End If

        Dim userPrincipal As New Security.Principal.GenericPrincipal(userIdentity, roleDAL.GetRolesForUser(userName, isCSPConv))

        Return New AlrotoPrincipal(userPrincipal, convention)

    End Function

#Region "IVerrouillable Members"

    'Verrouille le objet passé
    Public Sub Verrouiller(ByVal userName As String) Implements IVerrouillable.Verrouiller
        ' The lock is written to the store first, so the in-memory fields change only if
        ' LockDocument returns without throwing.
        Dim daf As DALFactory = DALFactory
        Using objSession As DALSession = daf.OpenSession()
            Dim docDal As IDocumentDAL = DirectCast(daf.GetDAL(objSession, "document"), IDocumentDAL)
            docDal.LockDocument(Me.id, userName)

            Me.m_verrouille = True
            Me.m_verrouillePar = userName
            Me.m_verrouilleLe = Now

            ' The event is logged on the same session as the lock, and the Using block disposes
            ' that session afterwards.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Verrouiller, Me.id, GEDEntiteTypes.Document, Me.Titre, objSession)
        End Using
    End Sub

    ''' <summary>
    ''' Unlocks only when PeutDeverrouiller allows it. Otherwise nothing is written and a
    ''' LockException naming the document ID is thrown.
    ''' </summary>
    Public Sub Deverrouiller(ByVal userName As String, ByVal isAdmin As Boolean) Implements IVerrouillable.Deverrouiller
        If (Me.PeutDeverrouiller(userName, isAdmin)) Then
            Dim daf As DALFactory = DALFactory
            Using objSession As DALSession = daf.OpenSession()
                Dim docDal As IDocumentDAL = DirectCast(daf.GetDAL(objSession, "document"), IDocumentDAL)
                docDal.UnlockDocument(Me.id)

                Me.m_verrouille = False
                Me.m_verrouillePar = String.Empty
                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deverrouiller, Me.id, GEDEntiteTypes.Document, Me.Titre, objSession)
            End Using
        Else
            Throw New GALMEZA.Weldarex.AlroTo.GED.DAL.LockException("L'usager n'a pas les droits requis pour déverrouiller le document #" & ID & ".")
        End If
    End Sub

    Public Property EstVerrouille() As Boolean Implements IVerrouillable.EstVerrouille
        Get
            Return Me.m_verrouille
        End Get
        Set(ByVal value As Boolean)
            Me.m_verrouille = value
        End Set
    End Property

    Public Property VerrouilleLe() As Date Implements IVerrouillable.VerrouilleLe
        Get
            Return Me.m_verrouilleLe
        End Get
        Set(ByVal value As Date)
            Me.m_verrouilleLe = value
        End Set
    End Property

    Public Property VerrouillePar() As String Implements IVerrouillable.VerrouillePar
        Get
            Return Me.m_verrouillePar
        End Get
        Set(ByVal value As String)
            Me.m_verrouillePar = value
        End Set
    End Property
#End Region

    Public Property BrouillonFlag() As Boolean Implements IVerrouillable.BrouillonFlag
        Get
            Return Me.m_brouillonFlag
        End Get
        Set(ByVal value As Boolean)
            Me.m_brouillonFlag = value
        End Set
    End Property

    ''' <summary>Détermine si l'usager peut déverrouiller l'objet verrouillé.</summary>
    Public Function PeutDeverrouiller(ByVal userName As String, ByVal isAdmin As Boolean) As Boolean Implements IVerrouillable.PeutDeverrouiller

        ' Déverrouillage automatique s'il n'est pas verrouillé
        If Not m_verrouille Then
            ' Delete and Deplacer call this method as their lock test, so an unlocked document
            ' passes them here.
            Return True
        End If

        ' Déverrouillage automatique s'il est l'administrateur
        If isAdmin Then
            Return True
        End If

        ' Déverrouillage automatique s'il l'a lui-même verrouillé
        userName = userName.Trim
        ' The comparison ignores case and surrounding spaces, so ' userA ' releases a lock held by
        ' 'USERA'.
        If userName.Trim.ToUpper = m_verrouillePar.Trim.ToUpper Then
            Return True
        End If

        ' Reached only for a document locked by someone else with a non-admin caller. A dedicated
        ' session serves the configuration read and the role lookup.
        Using objSession As DALSession = DALFactory.OpenSession()
            Dim AlowUnlockForStandardUser As String = Config.ObtenirValeurParGroupeCle("Configuration", "AlowUnlockForStandardUser", objSession)

            ' The configuration value must be exactly 'TRUE' in upper case; any other value,
            ' including 'true', leaves a standard user unable to unlock.
            If AlowUnlockForStandardUser = "TRUE" Then

                Dim objConvention As Convention = Convention.GetConvention(Me.idConvention, objSession)

                Dim objPrincipal As AlrotoPrincipal = Me.GetAlrotoPrincipal(userName, objConvention, objSession)


                ' The principal is built for the trimmed user name and this document's convention,
                ' and it must hold the named role for the unlock to be allowed.
                If objPrincipal.IsInRole("SY00158") Then
                    Return True
                End If
            End If
        End Using

        ' Reached when the configuration is off or the role is missing.
        Return False
    End Function

#Region "Traitements sur les objets"

    ''' <summary>Flag indiquant si la vérification des de la hierarchie des 
    ''' des dossier doit être contourné ou non</summary>
    ''' <value> True si le document ne doit pas être filtré en fonction 
    ''' des données sensibles</value>
    ''' <returns> True si les informations sensibles doivent se 
    ''' </returns>
    ''' <remarks>
    '''     La vérification n'est plus manuelle mais automatique au 
    '''     niveau du DAL et est basée sur le tag de l'usager et le 
    '''     tag du dossier  </remarks>
    Public Property ByPassSecurity() As Boolean
        Get
            Return Me.m_bypasssecurity
        End Get
        Set(ByVal value As Boolean)
            Me.m_bypasssecurity = value
        End Set
    End Property

    Public Property DynamicForm() As Boolean
        Get
            Return Me.m_DynamicForm
        End Get
        Set(ByVal value As Boolean)
            Me.m_DynamicForm = value
        End Set
    End Property

    Public Property CountVersion() As Integer
        Get
            Return Me.m_countversion
        End Get
        Set(ByVal value As Integer)
            ' Assigning a different count marks the object dirty; assigning the same value again
            ' does not.
            If value <> Me.m_countversion Then
                Me.m_countversion = value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property UtiliseOCR() As Boolean
        Get
            Return Me.m_utiliseOCR
        End Get
        Set(ByVal value As Boolean)
            Me.m_utiliseOCR = value
        End Set
    End Property

    Public Property Microsoft365File() As Boolean
        Get
            Return Me.m_Microsoft365File
        End Get

        Set(ByVal v As Boolean)
            m_Microsoft365File = v
        End Set
    End Property

    Public Property Microsoft365ID() As String
        Get
            Return Me.m_Microsoft365ID
        End Get

        Set(ByVal v As String)
            m_Microsoft365ID = v
        End Set
    End Property

    Public Property OldMicrosoft365ID() As String
        Get
            Return Me.m_OldMicrosoft365ID
        End Get

        Set(ByVal v As String)
            m_OldMicrosoft365ID = v
        End Set
    End Property

    ' Nouvelle propriété/méthode pour l'Azure Storage
    Public Property AzureStorageFile() As Boolean
        Get
            Return Me.m_AzureStorageFile
        End Get

        Set(ByVal v As Boolean)
            m_AzureStorageFile = v
        End Set
    End Property

    Public Property NoLienGED() As String
        Get
            Return Me.m_noLienGED
        End Get

        Set(ByVal v As String)
            m_noLienGED = v
        End Set
    End Property

    ''' <summary>
    ''' Creates the document when ID is 0 and updates it otherwise. Then, if event logging is on, it
    ''' sends an indexing request, logs an Ajouter or Modifier event and saves the history rows
    ''' against that event. Only DossierGIDUnitAdmException and DALException are caught, and both
    ''' are rethrown; a DAL error is logged first.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        Try
            ' When this parameter is on and the parent is a GID folder, the document's
            ' administrative unit must equal the parent's. For example, parent unit 5 with
            ' document unit 6 throws before anything is written.
            If Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                Dim objParent As GEDObjet = ObjetSysteme.GetObjetSimple(Me.IDParent, objSession)
                If objParent.Type = GEDObjetTypes.DossierGID Then
                    If objParent.IdUniteAdministrative <> Me.IdUniteAdministrative Then
                        Throw New DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                    End If
                End If
            End If

            ' Defaults to Ajouter and switches to Modifier on the update path. It chooses both the
            ' logged event type and which history list is saved.
            Dim objTypeEvenement As TypeEvenement = TypeEvenement.Ajouter
            Dim objDocumentDal As IDocumentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)

            If Me.ID = 0 Then
                ' Si c'est une création, il faut conserver les informations de créations
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The list returned by the base method is the one
                    ' ConserverHistoriqueCreationFichier appends to, so this assignment must come
                    ' first. History is kept when the ConserverHistoriqueDetaille setting is
                    ' absent or exactly 'TRUE'.
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    Me.ConserverHistoriqueCreationFichier(objSession)
                End If

                ' Standard ACLs are created after the write, from this document and its parent
                ' object.
                objDocumentDal.SaveDocument(Me)

                'Appeler la gestion des droits pour la création des droits par défaut
                ACL.DACLManager.GetInstance().CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))

            Else
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' ValiderModificationsFichier compares against the stored copy and appends to
                    ' the list the base method returned. Both steps must run before UpdateDocument
                    ' overwrites the stored values, or no change would be seen.
                    m_historiqueModifications = GEDObjet.ValiderModificationsObjet(Me)
                    Me.ValiderModificationsFichier(objSession)
                End If

                objDocumentDal.UpdateDocument(Me)
                objTypeEvenement = TypeEvenement.Modifier
            End If

            ' Deplacer clears m_logEvenement before calling Save, so a move skips this whole
            ' block.
            If Me.m_logEvenement = True Then
                Dim indexCmd As Command.SendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.Id, Me.IdConvention, objSession)
                indexCmd.Executer()

                Dim objEvent As Evenement = GestionnaireEvenements.LoguerEvenement(objTypeEvenement, Me.Id, GEDEntiteTypes.Document, Me.Titre, objSession)
                ' The event ID is kept on the object; Dupliquer passes it on when saving the
                ' copy's metadata.
                Me.IdCreatedEvent = objEvent.IdEvenement

                'Insérer l'historique des modifications
                If objTypeEvenement = TypeEvenement.Modifier Then
                    ' Each history row is tied to the event just logged and saved afterwards, so
                    ' rows are stored only once their event exists.
                    If (Not m_historiqueModifications Is Nothing) AndAlso m_historiqueModifications.Count > 0 Then
                        For Each hist As History In m_historiqueModifications
                            hist.IdEvenement = Me.IdCreatedEvent
                            hist.Save(objSession)
                        Next


                    End If
                ElseIf objTypeEvenement = TypeEvenement.Ajouter Then
                    If (Not m_historiqueCreation Is Nothing) AndAlso m_historiqueCreation.Count > 0 Then
                        For Each hist As History In m_historiqueCreation
                            hist.IdEvenement = Me.IdCreatedEvent
                            hist.Save(objSession)
                        Next
                    End If
                End If

            End If


        Catch gidEx As DossierGIDUnitAdmException
            ' Rethrown unchanged so callers see the unit mismatch as its own exception type.
            Throw

        Catch dao As DALException
            ' DAL failures are logged with the document ID and rethrown; other exception types
            ' pass through without being caught here.
            m_logger.[Error]("Error in sub save : File ID=" & Me.Id.ToString(), dao)
            Throw
        End Try


    End Sub


    ''' <summary>
    ''' Variant of Save for a SharePoint transfer. A new document is created exactly as in Save, but
    ''' an existing one is not updated. The event logged is TransfertSharePoint in both cases, with
    ''' creation history attached when present.
    ''' </summary>
    Public Sub Savesharepoint(ByVal objSession As DALSession)
        Try
            If Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                Dim objParent As GEDObjet = ObjetSysteme.GetObjetSimple(Me.IDParent, objSession)
                If objParent.Type = GEDObjetTypes.DossierGID Then
                    If objParent.IdUniteAdministrative <> Me.IdUniteAdministrative Then
                        Throw New DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                    End If
                End If
            End If

            Dim objTypeEvenement As TypeEvenement = TypeEvenement.TransfertSharePoint
            Dim objDocumentDal As IDocumentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
            'Ajouter une condition si objet n'existe pas 
            If Me.ID = 0 Then

                ' Si c'est une création, il faut conserver les informations de créations

                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    Me.ConserverHistoriqueCreationFichier(objSession)
                End If

                objDocumentDal.SaveDocument(Me)

                'Appeler la gestion des droits pour la création des droits par défaut
                ACL.DACLManager.GetInstance().CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
            End If
            ' As in Save, m_logEvenement gates indexing, the event and the history rows; no
            ' modification comparison runs in this method.
            If m_logEvenement = True Then
                Dim indexCmd As Command.SendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.Id, Me.IdConvention, objSession)
                indexCmd.Executer()

                Dim objEvent As Evenement = GestionnaireEvenements.LoguerEvenement(objTypeEvenement, Me.Id, GEDEntiteTypes.Document, Me.Titre, objSession)
                Me.IdCreatedEvent = objEvent.IdEvenement

                'Insérer l'historique des modifications
                If objTypeEvenement = TypeEvenement.TransfertSharePoint Then
                    If (Not m_historiqueCreation Is Nothing) AndAlso m_historiqueCreation.Count > 0 Then
                        For Each hist As History In m_historiqueCreation
                            hist.IdEvenement = Me.IdCreatedEvent
                            hist.Save(objSession)
                        Next
                    End If
                End If

            End If


        Catch gidEx As DossierGIDUnitAdmException
            Throw

        Catch dao As DALException
            m_logger.[Error]("Error in sub saveSharepoint : File ID=" & Me.Id.ToString(), dao)
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Refuses deletion by throwing when the document is locked by someone else, used by a
    ''' schedule, used by a dynamic form template or used by a model template; the first failing
    ''' check decides the exception. Otherwise it deletes the document, requests removal from the
    ''' index and logs a Supprimer event.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Dim daf As DALFactory = DALFactory

        ' Vérification du verrouillage
        If Not PeutDeverrouiller(Threading.Thread.CurrentPrincipal.Identity.Name, False) Then
            ' The lock test uses the current thread's identity without the admin override, so an
            ' administrator is treated like any other user here.
            Throw New LockedFileException(DALException.GetErrorMessage("LockedFileException"))
        ElseIf UseFormInGenerateSchedule(objSession) > 0 Then
            ' Schedule and template usage both pick the exception by location:
            ' DeleteFromFormFolderException when the form sits under the forms folder,
            ' FormInUseInScheduleException otherwise, with the same message key.
            If IsInFormsFolder(Me.ID) Then
                Throw New DeleteFromFormFolderException(DALException.GetErrorMessage("FormInUseInScheduleExceptionDelete"))
            Else
                Throw New FormInUseInScheduleException(DALException.GetErrorMessage("FormInUseInScheduleExceptionDelete"))
            End If
        ElseIf IsUsedInDynamicFormTemplate(objSession) Then
            If IsInFormsFolder(Me.ID) Then
                Throw New DeleteFromFormFolderException(DALException.GetErrorMessage("FormInUseInScheduleExceptionDelete"))
            Else
                Throw New FormInUseInScheduleException(DALException.GetErrorMessage("FormInUseInScheduleExceptionDelete"))
            End If
        ElseIf IsUsedInModelTemplate(objSession) Then
            Throw New FormUsedInModelTemplateException(DALException.GetErrorMessage("FormUsedInModelTemplateException"))
        Else
            Dim isTransactionStarted As Boolean
            ' This method opens its own transaction only when TransactionState is NoTransaction,
            ' and only then does it commit or roll back. Otherwise the work joins whatever
            ' transaction the caller holds. Any exception triggers the rollback here.
            If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isTransactionStarted = True
                objSession.BeginTransaction()
            End If
            Dim objDocumentDal As IDocumentDAL = DirectCast(daf.GetDAL(objSession, "document"), IDocumentDAL)
            Try
                ' Order within the transaction: delete the row, request index removal, then log
                ' the event; the commit happens only after all three succeed.
                objDocumentDal.DeleteDocument(Me)

                Dim remCmd As New GED.Command.SendObjectRemovalCommand(Me.Id, Me.IdConvention, objSession)
                remCmd.Executer()

                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.id, GEDEntiteTypes.Document, Me.Titre, objSession)
                If isTransactionStarted = True Then
                    objSession.CommitTransaction()
                End If


            Catch dalEX As Exception
                If isTransactionStarted = True Then
                    objSession.RollbackTransaction()
                End If

                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the stored version of this document and appends a history row to
    ''' m_historiqueModifications for each of six properties whose value differs: draft flag,
    ''' security bypass, version count, document date, dynamic form and OCR. Booleans are recorded
    ''' as the localized Oui or Non text and the date as yyyy-MM-dd. It relies on Save having
    ''' assigned the list first.
    ''' </summary>
    Private Sub ValiderModificationsFichier(ByVal objSession As DALSession)
        ' This full load must happen before UpdateDocument; afterwards the stored values would
        ' equal the in-memory ones.
        Dim ficOld As Fichier = Fichier.GetFichier(Me.ID, objSession)


        If Me.BrouillonFlag <> ficOld.BrouillonFlag Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.BrouillonFlag = True Then
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
            Else
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
            End If

            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("Brouillon")
            m_historiqueModifications.Add(objhistory)

        End If


        If Me.ByPassSecurity <> ficOld.ByPassSecurity Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.ByPassSecurity = True Then
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
            Else
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
            End If

            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("ContournerSecurite")
            m_historiqueModifications.Add(objhistory)

        End If

        ' Only the new count is recorded, as plain text, so 3 becomes '3'; the old value is not
        ' stored in the row.
        If Me.CountVersion <> ficOld.CountVersion Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            objhistory.ColumnValue = Me.CountVersion.ToString

            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("NombreVersions")
            m_historiqueModifications.Add(objhistory)

        End If

        ' Only the new date is recorded, formatted as year-month-day. A difference in time of day
        ' alone still creates a row, even though the formatted value looks unchanged.
        If Me.DateDuDocument <> ficOld.DateDuDocument Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            objhistory.ColumnValue = Me.DateDuDocument.ToString("yyyy-MM-dd")

            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("DateDocument")
            m_historiqueModifications.Add(objhistory)
        End If

        If Me.DynamicForm <> ficOld.DynamicForm Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.DynamicForm = True Then
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
            Else
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
            End If

            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("DynamicForm")
            m_historiqueModifications.Add(objhistory)
        End If

        If Me.UtiliseOCR <> ficOld.UtiliseOCR Then
            Dim objhistory As New History
            objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.UtiliseOCR = True Then
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
            Else
                objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
            End If
            objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("UtiliseOCR")
            m_historiqueModifications.Add(objhistory)
        End If

    End Sub

    ''' <summary>
    ''' Records all six tracked properties of a new document, whatever their values, in the same
    ''' order and format as ValiderModificationsFichier. It appends to m_historiqueCreation, which
    ''' Save assigns just before the call.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationFichier(ByVal objSession As DALSession)
        Dim objhistory As New History
        objhistory.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.BrouillonFlag = True Then
            objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
        Else
            objhistory.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
        End If
        objhistory.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("Brouillon")
        m_historiqueCreation.Add(objhistory)

        Dim objhistoryByPassSecurity As New History
        objhistoryByPassSecurity.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.ByPassSecurity = True Then
            objhistoryByPassSecurity.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
        Else
            objhistoryByPassSecurity.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
        End If
        objhistoryByPassSecurity.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("ContournerSecurite")
        m_historiqueCreation.Add(objhistoryByPassSecurity)

        Dim objhistoryCountVersion As New History
        objhistoryCountVersion.IdColumnName = History.HistoryColumnName.ModificationObjet
        objhistoryCountVersion.ColumnValue = Me.CountVersion.ToString
        objhistoryCountVersion.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("NombreVersions")
        m_historiqueCreation.Add(objhistoryCountVersion)

        Dim objhistoryDateDoc As New History
        objhistoryDateDoc.IdColumnName = History.HistoryColumnName.ModificationObjet
        objhistoryDateDoc.ColumnValue = Me.DateDuDocument.ToString("yyyy-MM-dd")
        objhistoryDateDoc.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("DateDocument")
        m_historiqueCreation.Add(objhistoryDateDoc)

        Dim objhistoryDynamicForm As New History
        objhistoryDynamicForm.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.DynamicForm = True Then
            objhistoryDynamicForm.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
        Else
            objhistoryDynamicForm.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
        End If
        objhistoryDynamicForm.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("DynamicForm")
        m_historiqueCreation.Add(objhistoryDynamicForm)

        Dim objhistoryUtiliseOCR As New History
        objhistoryUtiliseOCR.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.UtiliseOCR = True Then
            objhistoryUtiliseOCR.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Oui")
        Else
            objhistoryUtiliseOCR.ColumnValue = My.Resources.Fichier.ResourceManager.GetString("Non")
        End If
        objhistoryUtiliseOCR.ColumnTitle = My.Resources.Fichier.ResourceManager.GetString("UtiliseOCR")
        m_historiqueCreation.Add(objhistoryUtiliseOCR)

    End Sub

    ''' <summary>
    ''' Moves the document to dosDestinationID. It checks the lock and, for dynamic forms, the
    ''' forms-folder and schedule rules, then moves linked attachments along with a form and
    ''' recalculates the retention calendar. It saves without Save's own logging, updates the old
    ''' parent's content dates, logs a Deplacer event, merges destination metadata, re-parents the
    ''' ACL and reindexes. Across conventions it also updates stored conventions, resets trust
    ''' models for forms and requests removal from the old index.
    ''' </summary>
    Public Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)

        ' Passed to each ObtenirClassificationPaste call and tested after reclassification. On the
        ' CSP form-link paths no paste call receives it, so it keeps its initial 0 there.
        Dim typeNumeroSequence As Integer

        MyBase.ChkArguments(dosDestinationID, usager, objSession)

        ' Vérification du verrouillage
        If Not PeutDeverrouiller(usager, False) Then
            ' The lock check uses the supplied user name, with no admin override.
            Throw New LockedFileException(DALException.GetErrorMessage("LockedFileException"))
        End If

        ' The original convention and parent are kept before IDParent changes. They drive the
        ' attachment filter, the CSP test and the update of the former folder's content dates.
        Dim idConventionCopie As Long = Me.IDConvention
        Dim idParentCopie As Long = Me.IDParent
        Me.IDParent = dosDestinationID

        Dim objetDal As IObjetDAL = CType(DALFactory.GetDAL(objSession, "Objet"), IObjetDAL)

        ''Si Deplacer le document dans un autre convention, on doit changer le convention des versions du document aussi.
        '' Récupérer le dossier de destination
        Dim objParentDest As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)

        ' The stored convention of the document and of each version returned by
        ' FetchListeVersionsFichier is updated right away through the object DAL. Me.IDConvention
        ' itself is not changed, so later comparisons with objParentDest still see the original
        ' convention.
        If IDConvention <> objParentDest.IDConvention Then
            objetDal.UpdateIdConvention(objParentDest.IdConvention, Me.ID)

            Dim versions As VersionFichierList = FetchListeVersionsFichier(Me.ID, objSession)
            For Each version As VersionFichier In versions
                objetDal.UpdateIdConvention(objParentDest.IdConvention, version.ID)
            Next
        End If

        ' Form rules apply within the same convention. A form under the forms folder may move only
        ' to the forms folder or below it. A form outside it that a schedule uses may move only to
        ' that schedule's folder or beneath it.
        If Me.DynamicForm Then
            Dim inFormsFolder As Boolean = Me.IsInFormsFolder(Me.ID)
            If IDConvention = objParentDest.IdConvention Then
                If inFormsFolder AndAlso Me.IsInFormsFolder(dosDestinationID, True) = False Then
                    Throw New DynamicFormClipboardException(DALException.GetErrorMessage("DynamicFormClipboardException"))
                End If
            End If
            If inFormsFolder = False AndAlso IDConvention = objParentDest.IdConvention Then
                Dim formIdWS = Me.UseFormInGenerateSchedule(objSession)
                If formIdWS > 0 AndAlso formIdWS <> dosDestinationID AndAlso Me.IsInScheduleFolder(dosDestinationID, formIdWS) = False Then
                    Throw New FormInUseInScheduleException(DALException.GetErrorMessage("FormInUseInScheduleExceptionMove"))
                End If
            End If

            'Aller chercher les fiches sœurs à cette fiche dynamique
            Try
                ' Attachments are the live objects linked to this form in either direction. Each
                ' file or email still in the original folder, and not already in the destination,
                ' is moved with it while keeping its classification; other object types stay where
                ' they are.
                Dim formAttachments As SortableBindingList(Of Council_Attachment) = Me.LoadAttachments(Me.ID, objSession)
                Dim fichierDAL As IDocumentDAL = DirectCast(DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
                Dim emailDAL As IEmailDAL = DirectCast(DALFactory.GetDAL(objSession, "email"), IEmailDAL)

                If formAttachments.Count > 0 Then
                    For Each attachment As Council_Attachment In formAttachments
                        Dim objetType = ObjetSysteme.GetObjetSimple(attachment.Id, objSession).Type
                        Select Case objetType
                            Case GEDObjetTypes.Fichier
                                Dim objFichierAttache As Fichier = fichierDAL.FetchDocument(attachment.Id, True, False)
                                ' The test uses the parent captured before the move, so
                                ' attachments stored elsewhere are not moved.
                                If objFichierAttache.IDParent = idParentCopie AndAlso objFichierAttache.IDParent <> dosDestinationID Then
                                    objFichierAttache.Deplacer(dosDestinationID, usager, True, objSession)
                                End If
                                Exit Select
                            Case GEDObjetTypes.Email
                                Dim objEmail As Email = emailDAL.FetchEmail(attachment.Id, True)
                                If objEmail.IDParent = idParentCopie AndAlso objEmail.IDParent <> dosDestinationID Then
                                    objEmail.Deplacer(dosDestinationID, usager, True, objSession)
                                End If
                                Exit Select
                        End Select
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try

        End If

        ' The calendar values are read before reclassification replaces CalendrierConservation, so
        ' dates and the copy type can be restored below.
        Dim numSeq As String = Me.CalendrierConservation.NumeroSequence
        Dim etatCal As EtatsCalendrier = Me.CalendrierConservation.Etat
        Dim dateTran As Date = Me.CalendrierConservation.DateTransfert
        Dim dateDest As Date = Me.CalendrierConservation.DateDestruction
        Dim dateDisp As Date = Me.CalendrierConservation.DateDisposition
        Dim typeExemplaire As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire

        If Me.DynamicForm Then


            'si le formPressé est en mode SCP et le document destination est en mode SCP
            Dim conventionDAO As Convention = Convention.GetConvention(idConventionCopie, objSession)
            ' The CSP path applies when the source convention has ConvIdCSP above 0 and the
            ' destination belongs to that convention. Then a form link carrying a CSP
            ' classification code sets the code directly; otherwise the usual paste runs.
            If conventionDAO.Params.ConvIdCSP > 0 AndAlso objParentDest.IDConvention = conventionDAO.Params.ConvIdCSP Then
                'vérifier si le code de classification provient du formulaire ou du dossier destination
                If DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).IsDynamicFormLinkPresent(String.Empty, Me.ID) Then
                    Dim formLink As DynamicFormLink = DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).Get(Me.ID)

                    If formLink.CodeClassIdCSP > 0 Then
                        'calendrier virtuel du formulaire avec le calendrier de ce code de classification
                        Dim code As CodeClassification = CodeClassification.GetCodeClassification(objSession, formLink.CodeClassIdCSP)
                        Me.CalendrierConservation.CalendrierCodeClassification = code
                        ' The code's first retention rule is taken, so the code must have at least
                        ' one rule. CalendrierCodeClassComplet is then rebuilt from the new code,
                        ' the existing subdivisions and the sequence number.
                        Me.CalendrierConservation.CalendrierRegleConservation = code.ListeRegleConservation.Item(0)

                        Me.CalendrierConservation.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(Me.CalendrierConservation.CalendrierCodeClassification.Code, Me.CalendrierConservation.IDSubdivisionUniforme, Me.CalendrierConservation.IDSubdivisionNominative, Me.CalendrierConservation.IDSubdivisionSpecifique, Me.CalendrierConservation.CalendrierCodeClassification.IdConvention, Me.CalendrierConservation.NumeroSequence, objSession)
                    Else
                        'vérification du processus habituel
                        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                    End If
                Else
                    'vérification du processus habituel
                    Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                End If
            Else
                'vérification du processus habituel
                Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
            End If
        Else
            'le document n'est pas un formulaire; vérifie si un formulaire est lié au document
            Dim referencesList As ObjetRefList = ObjetRef.GetObjetRefBiDirection(objSession, Convert.ToInt64(Me.ID))
            Dim id_ As Long
            ' A regular document takes the CSP classification of a linked dynamic form under the
            ' same rules as a form that moves itself. References are handled in turn, and each
            ' reclassification starts from the calendar the previous one left, so with several
            ' references the last one processed decides the result.
            If referencesList.Count > 0 Then
                For Each ref_ In referencesList
                    'obtenir le id du lien
                    If ref_.IdObjet1 = Convert.ToInt64(Me.ID) Then
                        id_ = ref_.IdObjet2
                    Else
                        id_ = ref_.IdObjet1
                    End If

                    ' The other end of the reference is whichever of IdObjet1 and IdObjet2 is not
                    ' this document.
                    Dim objFormulaire As GEDObjet = ObjetSysteme.GetObjetSimple(id_, objSession)
                    If objFormulaire.Type = GEDObjetTypes.Fichier Then
                        'vérifier si l'objet est un formulaire dynamique
                        Dim fic As Fichier = Fichier.GetFichier(objFormulaire.ID, objSession)
                        If fic.DynamicForm Then
                            'déplacement d'un document avec formulaire lié
                            'si le formPressé est en mode SCP et le document destination est en mode SCP
                            Dim conventionDAO As Convention = Convention.GetConvention(idConventionCopie, objSession)
                            If conventionDAO.Params.ConvIdCSP > 0 AndAlso objParentDest.IDConvention = conventionDAO.Params.ConvIdCSP Then
                                'vérifier si le code de classification provient du formulaire ou du dossier destination
                                If DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).IsDynamicFormLinkPresent(String.Empty, objFormulaire.ID) Then
                                    Dim formLink As DynamicFormLink = DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).Get(objFormulaire.ID)

                                    If formLink.CodeClassIdCSP > 0 Then
                                        'calendrier virtuel du formulaire avec le calendrier de ce code de classification
                                        Dim code As CodeClassification = CodeClassification.GetCodeClassification(objSession, formLink.CodeClassIdCSP)
                                        Me.CalendrierConservation.CalendrierCodeClassification = code
                                        Me.CalendrierConservation.CalendrierRegleConservation = code.ListeRegleConservation.Item(0)
                                        Me.CalendrierConservation.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(Me.CalendrierConservation.CalendrierCodeClassification.Code, Me.CalendrierConservation.IDSubdivisionUniforme, Me.CalendrierConservation.IDSubdivisionNominative, Me.CalendrierConservation.IDSubdivisionSpecifique, Me.CalendrierConservation.CalendrierCodeClassification.IdConvention, Me.CalendrierConservation.NumeroSequence, objSession)
                                    Else
                                        'vérification du processus habituel
                                        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                                    End If
                                Else
                                    'vérification du processus habituel
                                    Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                                End If
                            Else
                                'vérification du processus habituel
                                Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                            End If
                        Else
                            ' Linked files that are not dynamic forms still trigger the usual
                            ' paste, once per reference.
                            Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                        End If
                    Else
                        ' Linked objects that are not files also trigger the usual paste, once per
                        ' reference.
                        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
                    End If
                Next

            Else
                ' A document with no references takes the usual paste once.
                Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)
            End If
        End If


        ' etatCal was read before reclassification replaced CalendrierConservation. The
        ' transfer, destruction and disposition dates are carried over only when the document
        ' already had a state before the move. A document with state Aucun takes whatever dates
        ' the paste produced.
        If etatCal <> EtatsCalendrier.Aucun Then
            Me.CalendrierConservation.DateTransfert = dateTran
            Me.CalendrierConservation.DateDestruction = dateDest
            Me.CalendrierConservation.DateDisposition = dateDisp
        End If

        ' This still compares the original in-memory convention, so these steps run only for a
        ' move across conventions. The administrative unit is recomputed for the destination, and
        ' the state read before reclassification is put back.
        If Me.IDConvention <> objParentDest.IdConvention Then
            Me.IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.idUniteAdministrative, objParentDest, usager, objSession)
            Me.CalendrierConservation.Etat = etatCal
            ' ID Trust Model est comme le CalPhys de Calendrier
            ' Si DynamicForm , il ne doit pas avoir de IdTrustModel
            If Me.DynamicForm Then
                ' Errors while clearing the trust model on the form and on the file object are
                ' ignored, so they do not stop the move.
                Try
                    Dim ficDyna As DynamicForm
                    ficDyna = DirectCast(DALFactory.GetDAL(objSession, "DynamicForm"), IDynamicFormDAL).Get(Me.Id)
                    ficDyna.IdTrustModel = 0
                    DirectCast(DALFactory.GetDAL(objSession, "DynamicForm"), IDynamicFormDAL).Save(ficDyna)
                Catch ex As Exception
                End Try
                Try
                    DirectCast(DALFactory.GetDAL(objSession, "FileObjectTrustModel"), IFileObjectTrustModelDAL).Save(Me.Id, 0)
                Catch ex As Exception
                End Try


            End If
        End If
        ' The copy type is restored to its value before the move unless the new retention rule
        ' belongs to an administrative unit group whose first entry includes this document's unit;
        ' in that case the pasted type is kept. Example: the rule's first group holds units 3 and
        ' 8 and the document is in unit 8, so the pasted type stays.
        Dim oUniteAdmGroupeContexte As New UniteAdmGroupeContexte(objSession)
        Dim oUniteAdmGroupeList As UniteAdmGroupeList = oUniteAdmGroupeContexte.ObtenirListeAdmGroupeSelon(Me.CalendrierConservation.CalendrierRegleConservation.ID)

        If oUniteAdmGroupeList.Count = 0 Then
            ' Si aucun calendrier Physique ne possedent ce calendrier de conservation 

            Me.CalendrierConservation.TypeExemplaire = typeExemplaire
        Else

            Dim lstUnitAdmGrp As List(Of Long) = oUniteAdmGroupeContexte.GetAdmUnitsListByIdGroupe(oUniteAdmGroupeList.Item(0).IdUniteAdmGroupe)
            Dim UnitAdmInGroupe As Boolean = False
            For Each idUnitAdm As Long In lstUnitAdmGrp
                If Me.idUniteAdministrative = idUnitAdm Then
                    UnitAdmInGroupe = True
                    Exit For
                End If
            Next
            If Not UnitAdmInGroupe Then
                Me.CalendrierConservation.TypeExemplaire = typeExemplaire
            End If

        End If

        ' For GroupeTitre or AucunGroupe numbering, the full class code replaces the base code
        ' when available, and the sequence number and the three subdivisions are cleared.
        If typeNumeroSequence = AttributsClassification.GroupeTitre OrElse typeNumeroSequence = AttributsClassification.AucunGroupe Then
            If Me.CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                Me.CalendrierConservation.CalendrierCodeClassification.Code = Me.CalendrierConservation.CalendrierCodeClassComplet
            End If

            Me.CalendrierConservation.NumeroSequence = String.Empty
            Me.CalendrierConservation.IDSubdivisionNominative = 0
            Me.CalendrierConservation.IDSubdivisionUniforme = 0
            Me.CalendrierConservation.IDSubdivisionSpecifique = 0
        End If

        ' Save is called with m_logEvenement turned off, so it skips its own indexing request,
        ' its Ajouter/Modifier event and the insertion of history rows. This method logs a
        ' Deplacer event below and indexes against the destination convention instead. The
        ' flag is turned back on even if Save throws.
        m_logEvenement = False
        Try
            Save(objSession)
        Finally
            m_logEvenement = True
        End Try

        ' A former parent ID of 0 has no folder to update. Otherwise the former folder's content
        ' dates are updated with the current time and the thread's identity.
        If idParentCopie <> 0 Then
            'Update the UpdatedBy of the folder copy in.
            objetDal.UpdateContentDatesOfParent(idParentCopie, Date.MinValue, String.Empty, Date.Now, Threading.Thread.CurrentPrincipal.Identity.Name)
        End If

        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, Me.Id, GEDEntiteTypes.Document, Me.Titre, objSession)

        'info dans document
        Dim oInstanceMetadonneeListO As InstanceMetadonneeList
        ' Metadata merge: the document keeps its own instances and gains each destination-folder
        ' instance, including automatically created models, whose name it lacks, compared
        ' case-insensitively. Example: a document with 'Auteur' moving to a folder defining
        ' 'auteur' and 'Projet' gains only 'Projet'.
        oInstanceMetadonneeListO = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.Id)

        Dim oInstanceMetadonneeList As InstanceMetadonneeList
        oInstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.Fichier)
        'UID Corrigé pour la création automatique des métadonnées
        ' Ajoute les metadotnnées obligatoire si elles n'existent pas 
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.Fichier, oInstanceMetadonneeList)

        If oInstanceMetadonneeList.Count > 0 Then
            'vérifier les métadonnées déjà existantes avec le fichier
            Dim listNameMeta As New List(Of String)
            For Each im As InstanceMetadonnee In oInstanceMetadonneeListO
                listNameMeta.Add(im.Nom.ToLower)
            Next
            For Each imAdd As InstanceMetadonnee In oInstanceMetadonneeList
                If listNameMeta.IndexOf(imAdd.Nom.ToLower) = -1 Then
                    'ajouter la métadonnée au fichier déplacé
                    oInstanceMetadonneeListO.Add(imAdd)
                End If
            Next
        End If
        ' The merged list is saved for the document even when nothing was added.
        oInstanceMetadonneeListO.SaveListAsMetadataSet(objSession, Me.Id)

        ' Déplacement des droits principaux d'abord par duplication le RG le RWD 
        ' qui sont défini automatiquement de pair lors de la création des droits standard
        ' sur les objest (pour plus d'infos , [GID_CreerACLStandard]
        Dim oACLManager As ACL.DACLManager = ACL.DACLManager.GetInstance
        Dim oACL As ACL.ACL
        ' Only the document's own ACL is re-parented to the destination's SID; if it has none,
        ' nothing changes.
        oACL = oACLManager.GetACL(Me.GetSID)
        If Not oACL Is Nothing Then
            'Porter attention à cette réaffectation de ACL , à l'avenir , il faudra seulement retouver un méthode alternative 
            'de gérer la création des droits par défaut pour que ça ne soit pas un spaghetti comme ça.
            oACL.SIDParent = objParentDest.GetSID
            oACLManager.UpdateACL(objSession, oACL)
        End If

        ' Reindexing uses the destination convention. The removal request below uses
        ' Me.IdConvention, which still holds the original value.
        Dim indexCmd As Command.SendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.Id, objParentDest.IdConvention, objSession)
        indexCmd.Executer()

        If Me.IDConvention <> objParentDest.IdConvention Then
            Dim remCmd As New GED.Command.SendObjectRemovalCommand(Me.Id, Me.IdConvention, objSession)
            remCmd.Executer()
        End If
    End Sub

    ''' <summary>
    ''' Builds an unsaved copy of descriptive and classification fields. ID, parent, current
    ''' version, lock state and Microsoft 365 fields are not copied, and the version count starts at
    ''' 0.
    ''' </summary>
    Public Function Clone() As Fichier
        Dim retour As New Fichier()

        retour.Titre = Me.Titre
        retour.NumeroIcone = Me.NumeroIcone
        retour.description = Me.description
        retour.CalendrierConservation = Me.CalendrierConservation
        retour.DateDuDocument = Me.DateDuDocument

        retour.Marqueur = Me.Marqueur
        ' A new instance already holds 0, so this assignment does not call MarkDirty.
        retour.CountVersion = 0

        retour.IdConvention = Me.IdConvention
        retour.IdUniteAdministrative = Me.IdUniteAdministrative
        retour.IdConfidentiality = Me.IdConfidentiality
        retour.BrouillonFlag = Me.BrouillonFlag

        retour.ByPassSecurity = Me.ByPassSecurity
        retour.DynamicForm = Me.DynamicForm

        retour.Titre = Me.Titre

        Return retour
    End Function

    ''' <summary>
    ''' Creates a new document in dosDestinationID from this one and its current version. It saves
    ''' the copy, merges metadata, and duplicates the stored content, either database raw data or a
    ''' disk file, with an optional thumbnail. For dynamic forms it re-points the form link and
    ''' copies object references. The new ID goes back through idFichier once the copy is saved.
    ''' </summary>
    Public Sub Dupliquer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession, ByRef idFichier As Long)

        Dim idDonnee As Long
        Dim idDonneeMiniature As Long
        Dim typeNumeroSequence As Integer
        MyBase.ChkArguments(dosDestinationID, usager, objSession)

        ' A dynamic form located under the forms folder cannot be copied;
        ' CopyFormFromFolderException is thrown before anything is created.
        If Me.DynamicForm Then
            If IsInFormsFolder(Me.ID, True) Then
                Throw New DynamicFormClipboardException(DALException.GetErrorMessage("CopyFormFromFolderException"))
            End If
        End If

        Dim idConventionCopie As Long = Me.IDConvention

        Dim copieFichier As New Fichier()
        Dim copieFichierVersion As New VersionFichier()
        Dim copieDonnees As System.IO.Stream = Nothing

        Dim objParentDest As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)
        If Me.DynamicForm Then

            ' A dynamic form is copied only within its own convention and never into or below the
            ' forms folder. The destination is tested with byDosDestination so the forms folder
            ' itself counts.
            If Me.IDConvention <> objParentDest.IDConvention Then
                Throw New DynamicFormClipboardException(DALException.GetErrorMessage("DynamicFormRepositoryClipboardException"))
            End If
            If IsInFormsFolder(objParentDest.Id, True) Then
                Throw New DynamicFormClipboardException(DALException.GetErrorMessage("CopyFormIntoFolderException"))
            End If

        End If
        With copieFichier
            .Titre = Me.Titre
            .description = Me.description
            .DateDuDocument = Me.DateDuDocument
            .IDParent = dosDestinationID
            .IdConvention = objParentDest.IDConvention
            .NumeroIcone = Me.NumeroIcone
            .BrouillonFlag = Me.BrouillonFlag
            .DynamicForm = Me.DynamicForm
            .IdConfidentiality = Me.IdConfidentiality

            ' The administrative unit is kept within the same convention and recomputed for the
            ' destination otherwise.
            If Me.IDConvention = objParentDest.IDConvention Then
                .IdUniteAdministrative = Me.IdUniteAdministrative
            Else
                .IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.idUniteAdministrative, objParentDest, usager, objSession)
            End If

        End With

        Dim dateTran As Date = Me.CalendrierConservation.DateTransfert
        Dim dateDest As Date = Me.CalendrierConservation.DateDestruction
        Dim dateDisp As Date = Me.CalendrierConservation.DateDisposition
        Dim typeExemplaire As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire

        ' The copy's calendar comes from pasting this document's calendar into the destination.
        copieFichier.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objParentDest, objSession, typeNumeroSequence)

        ' Unlike Deplacer, which tests the state read before reclassification, this tests the
        ' pasted calendar's state, so a copy whose pasted state is Aucun keeps the pasted dates.
        If copieFichier.CalendrierConservation.Etat <> EtatsCalendrier.Aucun Then
            copieFichier.CalendrierConservation.DateTransfert = dateTran
            copieFichier.CalendrierConservation.DateDestruction = dateDest
            copieFichier.CalendrierConservation.DateDisposition = dateDisp
        End If

        ' Same copy-type rule as in Deplacer, applied to the copy's retention rule and
        ' administrative unit.
        Dim oUniteAdmGroupeContexte As New UniteAdmGroupeContexte(objSession)
        Dim oUniteAdmGroupeList As UniteAdmGroupeList = oUniteAdmGroupeContexte.ObtenirListeAdmGroupeSelon(copieFichier.CalendrierConservation.CalendrierRegleConservation.ID)

        If oUniteAdmGroupeList.Count = 0 Then
            ' Si aucun calendrier Physique ne possedent ce calendrier de conservation 
            copieFichier.CalendrierConservation.TypeExemplaire = typeExemplaire
        Else
            Dim lstUnitAdmGrp As List(Of Long) = oUniteAdmGroupeContexte.GetAdmUnitsListByIdGroupe(oUniteAdmGroupeList.Item(0).IdUniteAdmGroupe)
            Dim UnitAdmInGroupe As Boolean = False
            For Each idUnitAdm As Long In lstUnitAdmGrp
                If copieFichier.IdUniteAdministrative = idUnitAdm Then
                    UnitAdmInGroupe = True
                    Exit For
                End If
            Next
            If Not UnitAdmInGroupe Then
                copieFichier.CalendrierConservation.TypeExemplaire = typeExemplaire
            End If

        End If

        If typeNumeroSequence = AttributsClassification.GroupeTitre OrElse typeNumeroSequence = AttributsClassification.AucunGroupe Then
            If copieFichier.CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                copieFichier.CalendrierConservation.CalendrierCodeClassification.Code = copieFichier.CalendrierConservation.CalendrierCodeClassComplet
            End If

            copieFichier.CalendrierConservation.NumeroSequence = String.Empty
            copieFichier.CalendrierConservation.IDSubdivisionNominative = 0
            copieFichier.CalendrierConservation.IDSubdivisionUniforme = 0
            copieFichier.CalendrierConservation.IDSubdivisionSpecifique = 0
        End If
        'Pour le champ NumeroSequence, cela s'applique à tous les types de classification, 
        'il suffit de vérifier le contexte pour interdire la sauvegarde
        If Not ConserverClassification Then
            ' Without ConserverClassification, the sequence number is cleared whatever the
            ' numbering type, in addition to the clearing above.
            copieFichier.CalendrierConservation.NumeroSequence = String.Empty
        End If


        ' The copy has ID 0, so Save takes the creation path: history, standard ACLs, indexing and
        ' an Ajouter event whose ID becomes the copy's IdCreatedEvent.
        copieFichier.Save(objSession)

        'ajouter les metadata 
        Dim oInstanceMetadonneeListO As InstanceMetadonneeList
        ' Metadata is merged as in Deplacer, from this document's instances and the destination
        ' folder's, but saved under the copy's ID and creation event.
        oInstanceMetadonneeListO = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.Id)
        Dim oInstanceMetadonneeList As InstanceMetadonneeList
        oInstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.Fichier)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.Fichier, oInstanceMetadonneeList)

        If oInstanceMetadonneeList.Count > 0 Then
            'vérifier les métadonnées déjà existantes avec le fichier
            Dim listNameMeta As New List(Of String)
            For Each im As InstanceMetadonnee In oInstanceMetadonneeListO
                listNameMeta.Add(im.Nom.ToLower)
            Next
            For Each imAdd As InstanceMetadonnee In oInstanceMetadonneeList
                If listNameMeta.IndexOf(imAdd.Nom.ToLower) = -1 Then
                    'ajouter la métadonnée au fichier dupliqué
                    oInstanceMetadonneeListO.Add(imAdd)
                End If
            Next
        End If
        ' idFichier is set before the content is duplicated, so a caller handling a later failure
        ' still learns the ID of the saved copy.
        idFichier = copieFichier.ID
        oInstanceMetadonneeListO.SaveListAsMetadataSet(objSession, copieFichier.ID, copieFichier.IdCreatedEvent)

        Dim dataFichier As New DataFichier()
        Dim nomFichierMiniature As String = String.Empty
        Dim data As System.IO.Stream = Nothing
        Dim dataMiniature As System.IO.Stream = Nothing
        Dim extension As String
        ' The extension is matched without a dot in the lists below and given one for
        ' ExclureFichier.
        extension = Me.VersionCourrante.GetExtension()

        'Si le fichier a des données dans le RawData, dupliquer le raw data
        If Not Me.VersionCourrante.IdRawData = 0 Then
            ' Raw data stored in the database is duplicated there first. The new row's ID goes
            ' into the copy's version, and its stream is passed to the version save.
            idDonnee = Me.VersionCourrante.DupliquerDonneeBrute(objSession)
            dataFichier = dataFichier.Get(objSession, idDonnee)
            copieDonnees = dataFichier.Data

            ' A thumbnail is made when thumbnail display is enabled, the extension is one of the
            ' listed image types and ExclureFichier returns True for it. On this path it is saved
            ' as a database row, and its ID is stored on the version.
            If Parametres.GetParamAffichageMiniature(objSession) Then
                Select Case extension.ToLower()
                    Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                        Dim Miniature As Boolean
                        Miniature = AlroToUtils.ExclureFichier("." + extension)
                        Dim df As New DataFichier()
                        ' The thumbnail is built from the original raw data, not from the
                        ' duplicate.
                        data = df.Get(objSession, Me.VersionCourrante.IdRawData).Data

                        If Miniature = True Then
                            dataMiniature = Me.VersionCourrante.MiniaturiserImage(data)
                            Dim dfMiniature As New DataFichier()
                            dfMiniature.Data = dataMiniature
                            dfMiniature.Save(objSession)
                            idDonneeMiniature = dfMiniature.Id
                        End If
                End Select
            End If

        Else
            'Dupliquer le fichier (Winserv ou disque local)
            copieDonnees = Me.VersionCourrante.DupliquerFichier()


            ' Disk-based content: the thumbnail is built from the original file, rewound to the
            ' start and written to a new disk file, whose name goes into NomMiniatureUnique.
            If Parametres.GetParamAffichageMiniature(objSession) Then
                Select Case extension.ToLower()
                    Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                        Dim Miniature As Boolean
                        Miniature = AlroToUtils.ExclureFichier("." + extension)
                        data = AlroToUtils.ReadFileFromDisk(Me.VersionCourrante.NomFichierUnique)
                        If Miniature = True Then
                            dataMiniature = Me.VersionCourrante.MiniaturiserImage(data)
                            dataMiniature.Position = 0
                            nomFichierMiniature = AlroToUtils.WriteFileToDisk(dataMiniature)
                        End If
                End Select
            End If

        End If

        ' The version copies the source's title, number, size, content type, unique file name and
        ' checksum, and points IdFichier and IDParent at the new document. Save receives the
        ' duplicated stream.
        With copieFichierVersion
            .Titre = Me.VersionCourrante.Titre
            .description = Me.VersionCourrante.description
            .IDParent = copieFichier.ID
            .IdConvention = objParentDest.IDConvention

            .NumeroIcone = Me.VersionCourrante.NumeroIcone
            .NumeroVersion = Me.VersionCourrante.NumeroVersion
            .TailleOctet = Me.VersionCourrante.TailleOctet
            .IdFichier = copieFichier.ID
            ' Stays 0 for disk-based content. In that case idDonneeMiniature also stays 0, and a
            ' thumbnail is referenced by file name instead.
            .IdRawData = idDonnee
            .ContentType = Me.VersionCourrante.ContentType

            .NomFichier = Me.VersionCourrante.NomFichier
            .NomFichierUnique = Me.VersionCourrante.NomFichierUnique
            .CheckSum = Me.VersionCourrante.CheckSum

            .IdMiniature = idDonneeMiniature
            .NomMiniatureUnique = nomFichierMiniature
            .Save(objSession, copieDonnees)
        End With

        If Me.DynamicForm Then
            ' The existing form link is loaded, pointed at the copy and saved.
            If DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).IsDynamicFormLinkPresent(String.Empty, Me.ID) Then
                Dim formLink As DynamicFormLink = DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).Get(Me.ID)
                formLink.IdObjet = copieFichier.ID
                DirectCast(DALFactory.GetDAL(objSession, "DynamicFormLink"), IDynamicFormLinkDAL).Save(formLink)
            End If

            'déplacement d'un objet de type formulaire; Vérifier si l'objet a un lien avec le document principal
            'ajouter la ref du document
            Dim objetLinks As ObjetRefList

            objetLinks = ObjetRef.GetObjetRefBiDirection(objSession, ID)

            If objetLinks.Count > 0 Then
                For Each objetLink As ObjetRef In objetLinks
                    ' Task object references are not carried over. For the others, the end
                    ' that was this form becomes the copy.
                    If objetLink.TypeRef <> ObjetRefTypes.TaskObjectReference Then

                        If objetLink.IdObjet1 = ID Then
                            objetLink.IdObjet1 = copieFichier.ID
                        Else
                            objetLink.IdObjet2 = copieFichier.ID
                        End If

                        ' IdObjetRef is reset to 0 before inserting, so the inserted reference
                        ' does not carry the original's identifier.
                        objetLink.IdObjetRef = 0
                        ObjetRef.InsertObjetRef(objSession, objetLink)
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Chooses which date anchors the transfer calculation. The setting comes from the convention
    ''' parameters unless the current retention rule sets ApplyParamRulerCalDates, in which case the
    ''' rule's own setting wins. Microsoft 365 files read a separate setting and accept only the
    ''' creation or modification date; other files also accept the document date. Any other setting
    ''' throws ApplicationException.
    ''' </summary>
    Public Overrides Function ObtenirBaseDateTransfert(ByVal params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres, ByVal validAtoINA As Boolean) As Date

        Dim DateBase As Date, ParaAcal As ParametresDateValidationTypes

        If Microsoft365File Then
            ParaAcal = params.CalCalDatObj365ASA

            ' A missing calendar or rule falls back to the convention setting instead of failing.
            If Not CalendrierConservation Is Nothing AndAlso Not CalendrierConservation.CalendrierRegleConservation Is Nothing _
                AndAlso CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                ParaAcal = CalendrierConservation.CalendrierRegleConservation.CalCalDatObj365ASA
            End If

            Select Case ParaAcal

                Case ParametresDateValidationTypes.DateDeCreation
                    DateBase = Me.CreerLe

                Case ParametresDateValidationTypes.DateDeModification
                    DateBase = Me.ModifieLe

                Case Else
                    Throw New ApplicationException("parametre non supporte, CalCalDatElectASA = " & ParaAcal)

            End Select
        Else
            ParaAcal = params.CalCalDatElectASA

            If Not CalendrierConservation Is Nothing AndAlso Not CalendrierConservation.CalendrierRegleConservation Is Nothing _
                AndAlso CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                ParaAcal = CalendrierConservation.CalendrierRegleConservation.CalCalDatElectASA
            End If

            Select Case ParaAcal

                Case ParametresDateValidationTypes.DateDeCreation
                    DateBase = Me.CreerLe

                Case ParametresDateValidationTypes.DateDeModification
                    DateBase = Me.ModifieLe

                Case ParametresDateValidationTypes.DateDuDocument
                    DateBase = Me.DateDuDocument

                Case Else
                    Throw New ApplicationException("parametre non supporte, CalCalDatElectASA = " & ParaAcal)

            End Select
        End If

        Return DateBase
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Releases base resources, then the current version if one is loaded, and suppresses
    ''' finalization.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.DisposeGEDObject()

        If Not (Me.mVersionCourante Is Nothing) Then
            Me.mVersionCourante.Dispose()
        End If

        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Lists the objects linked to id in either direction as attachments, skipping those whose
    ''' Supprime flag is 'O'. Each entry gets the linked object's title and ID, the reference's
    ''' diary flag and a fresh Guid in IdTemp, so two calls give different IdTemp values for the
    ''' same object.
    ''' </summary>
    Public Function LoadAttachments(ByVal id As Long, ByVal objSession As DALSession) As SortableBindingList(Of Council_Attachment)
        Dim lstAttachment As New SortableBindingList(Of Council_Attachment)
        Dim oRefList As ObjetRefList = Nothing
        oRefList = ObjetRef.GetObjetRefBiDirection(objSession, Convert.ToInt64(id))

        If oRefList.Count > 0 Then
            For Each Ref_ In oRefList
                Dim attachmentId As Long

                'obtenir le id du lien
                If Ref_.IdObjet1 = Convert.ToInt64(id) Then
                    attachmentId = Ref_.IdObjet2
                Else
                    attachmentId = Ref_.IdObjet1
                End If

                ' The full object load is used here, and its Supprime flag decides whether the
                ' object is listed.
                Dim objFormulaire As GEDObjet = ObjetSysteme.GetObjet(attachmentId, objSession)
                If objFormulaire.Supprime <> "O" Then
                    Dim objAttachment As New Council_Attachment
                    objAttachment.FileName = objFormulaire.Titre
                    objAttachment.IdTemp = Guid.NewGuid
                    objAttachment.Id = objFormulaire.ID
                    objAttachment.IncludeInDiary = Ref_.IsIncludeInDiary
                    lstAttachment.Add(objAttachment)
                End If
            Next
        End If

        Return lstAttachment
    End Function

End Class
