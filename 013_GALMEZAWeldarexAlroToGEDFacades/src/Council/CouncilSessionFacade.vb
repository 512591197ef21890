' Council-session business logic sits over an ICouncilSessionDAL looked up by name. It deletes a
' session after checking members' notes, passes report and lookup queries through, and produces
' resolution and minutes documents. GenerateResolutions opens its own session, builds the
' spread-note dictionaries with GenerateComment, and loads up to two template streams and the
' schedule. It then walks the agenda items, one transaction each, and calls GenerateMyResolution
' once per language. GenerateMyResolution applies notes through ApplyComment and GetNoteForItem,
' fills form fields, works out the voting lists and has the conversion library write a temporary
' Word file, whose path it adds to a list shared with the caller. GenerateResolutions merges those
' files into a new version of the item's document; SaveMinutes separately stores a minutes stream
' as a new version of an existing document or as a new document.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GdPicture
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.ConversionWithAspose
Imports System.Text.RegularExpressions
Imports GALMEZA.AntiXSSProtection
Imports System.ComponentModel

Namespace Council

    ''' <summary>
    ''' Every data call in the class goes through the base class's CreateDal with the caller's
    ''' DALSession. The one exception is GenerateResolutions, which opens and disposes a session of
    ''' its own.
    ''' </summary>
    Public Class CouncilSessionFacade
        Inherits Facades(Of ICouncilSessionDAL, CouncilSession)

#Region "Fields"
        ''' <summary>
        ''' Composite format for wrapped exceptions: {0} takes the command name and the inner
        ''' message is appended after the colon. For example, String.Format(ERRORMESSAGE, "GetData")
        ''' + ex.Message ends with "…'GetData' command on the facade class : " followed by that
        ''' message.
        ''' </summary>
        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        ''' <summary>
        ''' Shared by all instances. Only GetData and SaveMinutes log through it;
        ''' GenerateResolutions asks LoggingManager for a logger at the point of failure.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
        ''' <summary>
        ''' Starts False, so by default Delete refuses to remove a session whose members still have
        ''' notes.
        ''' </summary>
        Private m_deleteNotes As Boolean = False
#End Region

        ''' <summary>
        ''' The factory is asked for the DAL registered under "CouncilSession". DirectCast throws
        ''' InvalidCastException if the object returned does not implement ICouncilSessionDAL.
        ''' </summary>
        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession)
            Get
                Return DirectCast(DALFactory.GetDAL(session, "CouncilSession"), ICouncilSessionDAL)
            End Get
        End Property

        ''' <summary>
        ''' Must be set before Delete is called. True makes Delete erase every note of the council
        ''' first; False makes Delete fail when member notes exist.
        ''' </summary>
        Property DeleteNotes As Boolean
            Get
                Return m_deleteNotes
            End Get
            Set(ByVal value As Boolean)
                m_deleteNotes = value
            End Set
        End Property

        ''' <summary>
        ''' Notes are handled first and the session row is deleted afterwards, both through the same
        ''' DALSession passed in by the caller.
        ''' </summary>
        Public Overrides Sub Delete(ByVal id As Long, ByVal session As DALSession)
            Try
                ' A new note facade is made on each call; it carries none of this instance's
                ' state.
                Dim itemNoteFacade As New CouncilSessionItemNoteFacade
                If DeleteNotes = True Then
                    ' Runs only when DeleteNotes is True, and removes the notes before the session
                    ' row is deleted.
                    itemNoteFacade.DeleteAllNotesOfCouncil(session, id)
                Else
                    'check if there are notes in convocation method:
                    If itemNoteFacade.HasMembersNotes(session, id) = True Then
                        ' HasMembersNotesException is not a DALException, so the Catch below does
                        ' not handle it and it reaches the caller as thrown.
                        Throw New HasMembersNotesException(DALException.GetErrorMessage("HasMembersNotesException"))
                    End If
                End If

                Dim dal As ICouncilSessionDAL = CreateDal(session)
                dal.Delete(id)
            Catch ex As DALException
                ' Only a DALException whose message contains "FK_" becomes a ForeignKeyException,
                ' keeping the original as its inner exception. Any other DALException is rethrown
                ' with its stack intact.
                If ex.Message.Contains("FK_") Then
                    Throw New ForeignKeyException(ex.Message, ex)
                Else
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Both flags and the convention id go to the DAL unchanged; the facade adds no filtering
        ''' or sorting.
        ''' </summary>
        Public Function GetCouncilSessionReport(ByVal idConvention As Long, ByVal withDtl As Boolean, ByVal asForm As Boolean, ByVal session As DALSession) As SortableBindingList(Of CouncilSession)
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetCouncilSessionReport(idConvention, withDtl, asForm)
        End Function

        ''' <summary>
        ''' The cutoff date and the minutes-id flag are passed through as given; which sessions
        ''' count as "in future" is decided by the DAL.
        ''' </summary>
        Public Function GetCouncilSessionListInFuture(ByVal session As DALSession, ByVal idConvention As Long, ByVal cutoffDate As DateTime, ByVal withIdObjetMinutes As Boolean) As SortableBindingList(Of CouncilSession)
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetCouncilSessionListInFuture(idConvention, cutoffDate, withIdObjetMinutes)
        End Function

        ''' <summary>
        ''' objectIds stays a single string here; how it is split or matched is up to the DAL.
        ''' </summary>
        Public Function GetIDCouncilSessionForObjectIds(ByVal objectIds As String, ByVal session As DALSession) As Long
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetIDCouncilSessionForObjectIds(objectIds)
        End Function
        ''' <summary>
        ''' Returns the DAL's answer directly, with no caching, so each call hits the data layer.
        ''' </summary>
        Public Function IsFormIncludeInCouncilWithGeneratedResolutions(ByVal session As DALSession, ByVal idObject As Long) As Boolean
            Dim dal As ICouncilSessionDAL = Me.CreateDal(session)
            Return dal.IsFormIncludeInCouncilWithGeneratedResolutions(idObject)
        End Function
        'Get list  id folder in council to construct new classification plan
        Public Function GetAllFolderID(ByVal session As DALSession, ByVal idConvention As Long) As List(Of Long)
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetAllFolderID(idConvention)
        End Function

        ''' <summary>
        ''' Returns the DAL's list as is, filtered by the convention id.
        ''' </summary>
        Public Function GetAllInCustomView(ByVal session As DALSession, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession)
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetAllInCustomView(idConvention)
        End Function

        ''' <summary>
        ''' Looks up the session through its minutes object id, the value SaveMinutes stores in
        ''' IdObjectMinutes.
        ''' </summary>
        Public Function GetCouncilByIdObjectMinutes(ByVal idObject As Long, ByVal session As DALSession) As CouncilSession
            Dim dal As ICouncilSessionDAL = CreateDal(session)
            Return dal.GetCouncilByIdObjectMinutes(idObject)
        End Function
        ''' <summary>
        ''' Builds the set of objects to remove: the form itself plus the object at the other end of
        ''' every link that touches it. Each object in that set not already flagged deleted is then
        ''' deleted and removed from the Corbeille, all in the caller's session.
        ''' </summary>
        Public Sub DeleteDynamicFormWithAttachments(ByVal idform As Long, ByVal session As DALSession)
            Dim lstObjetRefs As ObjetRefList = Nothing
            ' The form's own id goes in first so that it is processed together with everything
            ' linked to it.
            Dim listobject As New SortableBindingList(Of Long)
            listobject.Add(idform)
            ' Links are fetched in both directions, so the form may be either IdObjet1 or IdObjet2
            ' of a link.
            lstObjetRefs = ObjetRef.GetObjetRefBiDirection(session, Convert.ToInt64(idform))

            If (lstObjetRefs.Count > 0) Then
                For Each obj As ObjetRef In lstObjetRefs
                    ' Takes the opposite end of each link. With idform 5, a link (IdObjet1 5,
                    ' IdObjet2 9) and a link (9, 5) both add 9. An object linked by two links
                    ' therefore appears twice in the list.
                    If obj.IdObjet1 = Convert.ToInt64(idform) Then
                        listobject.Add(obj.IdObjet2)
                    Else
                        listobject.Add(obj.IdObjet1)
                    End If
                Next

            End If
            Dim objetsimple As GEDObjet
            objetsimple = Nothing
            For Each idObjectLink As Long In listobject
                objetsimple = ObjetSysteme.GetObjetSimple(idObjectLink, session)
                ' Supprime "O" marks an object already deleted; such objects are skipped rather
                ' than deleted again.
                If objetsimple.Supprime <> "O" Then
                    GEDObjet.DeleteObject(session, objetsimple)
                    ' The in-memory flag is set to "O" after DeleteObject and before
                    ' DeleteFromCorbeille, so the second call receives the object already marked
                    ' deleted.
                    objetsimple.Supprime = "O"
                    GEDObjet.DeleteFromCorbeille(session, objetsimple)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Loads a file version's bytes from the stored raw-data row when IdRawData is positive,
        ''' otherwise from disk by NomFichierUnique. Callers must pass a non-Nothing stream. That
        ''' stream is then replaced through the ByRef parameter by objDataFichier.Data, so whatever
        ''' the caller put into it is discarded. Any failure is logged and rethrown as a
        ''' DALException named "GetData".
        ''' </summary>
        Private Sub GetData(ByVal objVersion As VersionFichier, ByVal session As DALSession, Optional ByRef fileStream As Stream = Nothing)
            Try
                Dim objDataFichier As New DataFichier
                If (objVersion.IdRawData > 0) Then
                    ' Get returns a fresh DataFichier that replaces the empty one made above.
                    objDataFichier = objDataFichier.Get(session, objVersion.IdRawData)
                Else
                    objDataFichier.Data = AlroToUtils.ReadFileFromDisk(objVersion.NomFichierUnique)
                End If
                ' With no stream supplied, the data is still read but never handed back.
                If fileStream IsNot Nothing Then
                    fileStream = objDataFichier.Data
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetData'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetData") + ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Attachments are matched to items through the dictionary key, the item's ObjectId as a
        ''' string. Items with no key or a Nothing list are skipped, and a Nothing dictionary makes
        ''' the whole call do nothing. The session argument is not passed on to
        ''' AppendAttachmentsToForm.
        ''' </summary>
        Sub SaveAttachments(ByVal councilSessionItems As SortableBindingList(Of CouncilSession_Item), ByVal dic As Dictionary(Of String, SortableBindingList(Of Council_Attachment)), ByVal user As String, ByVal session As DALSession, ByVal pathOcrFiles As String)
            Dim frmFacade As FormFacade
            If dic Is Nothing = False Then
                frmFacade = New FormFacade
                For Each itm As CouncilSession_Item In councilSessionItems
                    ' The key must be the plain ToString form: ObjectId 1234 is looked up as
                    ' "1234".
                    If dic.ContainsKey(itm.ObjectId.ToString()) Then
                        Dim listAttachs As SortableBindingList(Of Council_Attachment)
                        listAttachs = dic(itm.ObjectId.ToString())
                        If listAttachs Is Nothing = False Then
                            frmFacade.AppendAttachmentsToForm(listAttachs, itm.ObjectId.ToString(), user, pathOcrFiles)
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Parses ID with Long.Parse and runs entirely in a session it opens itself. Each agenda
        ''' item is committed in its own transaction, so when an item fails, the items before it
        ''' stay committed. On failure, fileInError receives {objectId, plain title}, temporary
        ''' files still listed are deleted, and a DALException named "GenerateResolution" is thrown.
        ''' The session is disposed in every case.
        ''' </summary>
        Sub GenerateResolutions(ByVal ID As String,
                           ByRef currentConv As Convention,
                           ByRef alrotoPrincipal As AlrotoPrincipal,
                           ByVal lstFileCouncilTmp As List(Of String()),
                           ByVal scheduleId As Long,
                           ByVal typeOfGeneration As GALMEZA.Weldarex.AlroTo.Commun.Enums.GenerateResolutionByEnum,
                           ByVal GenerateFromLastVersion As Boolean,
                           ByVal templateResolutionID As String,
                           ByVal templateResolutionID_2 As String,
                           ByRef listMembersFields As List(Of String),
                           ByRef fileInError() As String,
                           ByVal printDate As String,
                           ByVal language As String,
                           ByVal generateByCustomReportOrMinutes As Boolean,
                           ByVal useRtfTitle As Boolean)


            Dim objSession As DALSession = Nothing
            Try
                ' Independent of any caller session; the Finally block at the end disposes it.
                objSession = GEDEntite.DALFactory.OpenSession


                ' A second facade instance loads the session and, at the end, saves its generated
                ' flags.
                Dim objCouncilSessionFacade As New CouncilSessionFacade

                Dim objCouncilSession As CouncilSession = objCouncilSessionFacade.Get(Long.Parse(ID), True, objSession)
                Dim objConvFacade = New GALMEZA.ConversionWithAspose.ConversionWithAspose
                Dim objCouncillorFacade As New CouncillorFacade
                Dim templatesList As List(Of Stream) = New List(Of Stream)


                Dim objTemplateResoStream As Stream = Nothing

                ' An empty id or "0" means no first template; otherwise Long.Parse must succeed or
                ' the outer Catch wraps the FormatException.
                If Not String.IsNullOrEmpty(templateResolutionID) AndAlso templateResolutionID <> "0" Then
                    objTemplateResoStream = New MemoryStream
                    Dim objTemplateFichier As Fichier = Fichier.GetFichier(Long.Parse(templateResolutionID), objSession)
                    ' Both branches call GetData the same way. When IdRawData is 0 and
                    ' NomFichierUnique is empty, GetData is skipped and the empty MemoryStream is
                    ' still added to the list.
                    If objTemplateFichier.VersionCourrante.IdRawData > 0 Then
                        GetData(objTemplateFichier.VersionCourrante, objSession, objTemplateResoStream)
                    Else
                        If Not String.IsNullOrEmpty(objTemplateFichier.VersionCourrante.NomFichierUnique) Then
                            GetData(objTemplateFichier.VersionCourrante, objSession, objTemplateResoStream)
                        End If
                    End If
                    ' Templates are paired with languages by position in the language loop below:
                    ' index 0 goes to the first language, index 1 to the second. If only the
                    ' second template id is given, it lands at index 0.
                    templatesList.Add(objTemplateResoStream)
                End If

                If Not String.IsNullOrEmpty(templateResolutionID_2) AndAlso templateResolutionID_2 <> "0" Then
                    objTemplateResoStream = New MemoryStream
                    Dim objTemplateFichier As Fichier = Fichier.GetFichier(Long.Parse(templateResolutionID_2), objSession)
                    If objTemplateFichier.VersionCourrante.IdRawData > 0 Then
                        GetData(objTemplateFichier.VersionCourrante, objSession, objTemplateResoStream)
                    Else
                        If Not String.IsNullOrEmpty(objTemplateFichier.VersionCourrante.NomFichierUnique) Then
                            GetData(objTemplateFichier.VersionCourrante, objSession, objTemplateResoStream)
                        End If
                    End If
                    templatesList.Add(objTemplateResoStream)
                End If

                ' Fetched once for the whole session and shared by every item and language, which
                ' is why GenerateMyResolution resets its Position before each use.
                Dim objScheduleStream As Stream = objConvFacade.GetScheduleFile(objCouncilSession.IdFolder, currentConv.ID, objSession, language)
                ' Both dictionaries are built once from all items' notes with ApplyTo 2 or 3,
                ' keyed by the target item's IdTemp string, before any item is processed.
                Dim allNotesBeforeDic As Dictionary(Of String, CouncilSession_ItemNote) = GenerateComment(objCouncilSession, GALMEZA.Weldarex.AlroTo.Commun.Enums.NoteTypeEnum.ByItemBefore)
                Dim allNotesAfterDic As Dictionary(Of String, CouncilSession_ItemNote) = GenerateComment(objCouncilSession, GALMEZA.Weldarex.AlroTo.Commun.Enums.NoteTypeEnum.ByItemAfter)
                Dim listCouncillorPresent As SortableBindingList(Of Councillor) = New SortableBindingList(Of Councillor)
                Dim allMembers As SortableBindingList(Of Councillor)
                ' Active members as of the session date, sorted by CouncillorNumber. Absent
                ' members are derived from this list.
                allMembers = objCouncillorFacade.GetAll(Nothing, Nothing, currentConv.ID, objSession, True, objCouncilSession.CouncilSessionDate, objCouncilSession.Id)

                allMembers.SortList("CouncillorNumber", ListSortDirection.Ascending)

                Councillor.RemoveInactiveConcillors(allMembers)

                ' Points at the session's own Councillors list rather than a copy made here.
                listCouncillorPresent = objCouncilSession.Councillors


                Dim listCouncillorAbsent As SortableBindingList(Of Councillor) = New SortableBindingList(Of Councillor)
                Dim assemblyTypeTitle As String = objCouncilSession.AssemblyTypeTitle
                ' A member is absent when IndexOf finds it nowhere in the session's Councillors.
                ' For example, members 1, 2 and 3 with Councillors holding 1 and 3 leave 2 absent.
                For Each obj As Councillor In allMembers
                    If objCouncilSession.Councillors.IndexOf(obj) = -1 Then
                        listCouncillorAbsent.Add(obj)
                    End If
                Next

                'build a list of language to generate files(resolution, minute, schedule)
                Dim listLanguages As List(Of String) = New List(Of String)
                ' "ALL" expands to the convention's two languages in order, language 1 then
                ' language 2; any other value is used as the single language.
                If language = "ALL" Then
                    listLanguages.Add(currentConv.Params.CSP_Language_1)
                    listLanguages.Add(currentConv.Params.CSP_Language_2)
                Else
                    listLanguages.Add(language)
                End If
                ' Four running "note for all items" accumulators, one before/after pair per
                ' language. They are passed ByRef to every item, so a note with ApplyTo 4 keeps
                ' applying to all later items.
                Dim noteForAllItemBefore As String = String.Empty
                Dim noteForAllItemAfter As String = String.Empty
                Dim noteForAllItemBefore2 As String = String.Empty
                Dim noteForAllItemAfter2 As String = String.Empty

                Dim objObjectFacade As New ObjectFacade
                ' Needed only when GenerateFromLastVersion is False, to fetch the current version
                ' through the document DAL.
                Dim objDocDal As IDocumentDAL = Me.DALFactory.GetDAL(objSession, "document")
                Dim objVersion As VersionFichier = Nothing
                Dim objFichier As Fichier = Nothing
                ' Section-heading state shared across items. idParent starts at 0, so the first
                ' item whose IDParent is not 0 sets the heading.
                Dim parentNumberLine As String = String.Empty
                Dim parentItemText As String = String.Empty
                Dim idParent As Long = 0
                Dim parentIdTemp As String = String.Empty
                Dim title As String = String.Empty

                'ajouter cette propriete pour gerer la generation avec fichier rtf pour les titres
                For Each item As CouncilSession_Item In objCouncilSession.Items
                    Try
                        objVersion = Nothing
                        ' Only rows that point to a real form get a version; other rows keep
                        ' objVersion Nothing, yet still pass through GenerateMyResolution for
                        ' notes and section tracking.
                        If (item.FromClassificationPlan = False AndAlso item.ObjectId <> 0 AndAlso item.IsNoneRow = False) Then
                            objFichier = Fichier.GetFichier(item.ObjectId, objSession)

                            ' In custom report or minutes mode, an item whose current version
                            ' already has its resolution generated is skipped entirely: no
                            ' transaction, no notes applied and no heading update.
                            If generateByCustomReportOrMinutes AndAlso objFichier.VersionCourrante IsNot Nothing AndAlso objFichier.VersionCourrante.ResolutionGenerated Then
                                Continue For
                            End If

                            ' Either the Fichier's VersionCourrante or the version fetched through
                            ' FetchVersionFichierCourrante with both flags True.
                            If GenerateFromLastVersion Then
                                objVersion = objFichier.VersionCourrante
                            Else
                                objVersion = objDocDal.FetchVersionFichierCourrante(item.ObjectId, True, True)
                            End If
                        End If

                        ' One transaction per item, committed after the merge below or rolled back
                        ' in the item's Catch.
                        objSession.BeginTransaction()

                        ' Counts languages so each one gets the template at the same position, or
                        ' none once the templates run out.
                        Dim index As Integer = 0

                        For Each lang As String In listLanguages
                            Dim templateStream As Stream = Nothing
                            If index < templatesList.Count Then
                                templateStream = templatesList(index)
                            End If
                            ' On each call, GenerateMyResolution may append one {path, objectId}
                            ' entry to lstFileCouncilTmp. With two languages, the list can
                            ' therefore hold two files for this item.
                            GenerateMyResolution(objSession, item, objVersion, objCouncilSession, currentConv, alrotoPrincipal, lang,
                                                 typeOfGeneration, generateByCustomReportOrMinutes, printDate, objScheduleStream, templateStream,
                                                 allMembers, listMembersFields, allNotesBeforeDic, allNotesAfterDic, noteForAllItemBefore, noteForAllItemAfter,
                                                 noteForAllItemBefore2, noteForAllItemAfter2, listCouncillorPresent, listCouncillorAbsent, lstFileCouncilTmp,
                                                 idParent, parentNumberLine, parentItemText, objCouncillorFacade, objConvFacade, fileInError, useRtfTitle)
                            index += 1

                        Next

                        'cette porte pour processus principal de generation
                        If generateByCustomReportOrMinutes = False AndAlso Not lstFileCouncilTmp Is Nothing AndAlso lstFileCouncilTmp.Count > 0 Then
                            Dim fileNameMerge As String = String.Empty
                            ' Versions not yet generated and not PDF are stored and then locked.
                            ' The ElseIf branch below does the same for already-generated or PDF
                            ' versions without setting Verrouille.
                            If Not objVersion Is Nothing AndAlso objVersion.ResolutionGenerated = False AndAlso objVersion.GetExtension().ToUpper <> "PDF" Then
                                ' Entries are {path, objectId}, so (0)(0) is the first file's
                                ' path. A single file is stored as is; with two or more, only the
                                ' first two are joined with a section break.
                                If (lstFileCouncilTmp.Count = 1) Then
                                    fileNameMerge = lstFileCouncilTmp(0)(0)
                                Else
                                    Dim strFile1 As String() = lstFileCouncilTmp(0)
                                    Dim strFile2 As String() = lstFileCouncilTmp(1)
                                    fileNameMerge = objConvFacade.AppendWordDocumentsWithSectionBreak(strFile1(0), strFile2(0))
                                End If

                                Dim mergedStream As New MemoryStream(File.ReadAllBytes(fileNameMerge))
                                ' A version name containing ".docx" keeps that extension; anything
                                ' else is stored as "doc".
                                If objVersion.NomFichier.Contains(".docx") Then
                                    objObjectFacade.AddNewFileVersion(item.ObjectId, alrotoPrincipal.Identity.Name, "docx", "word", mergedStream, True)
                                Else
                                    objObjectFacade.AddNewFileVersion(item.ObjectId, alrotoPrincipal.Identity.Name, "doc", "word", mergedStream, True)
                                End If

                                mergedStream.Close()

                                ' The version that served as source is locked and saved with
                                ' UpdateModifieLe False, so the command leaves its modification
                                ' date unchanged.
                                objVersion.Verrouille = True
                                objVersion.UpdateModifieLe = False
                                Dim objModifierVersionDocumentCommand As New ModifierVersionDocumentCommand(objVersion, alrotoPrincipal.Identity.Name, objSession)
                                objModifierVersionDocumentCommand.Executer()

                                ' A failed delete of the temporary file is ignored so that it
                                ' cannot roll back an item already stored.
                                Try
                                    If File.Exists(fileNameMerge) Then
                                        File.Delete(fileNameMerge)
                                    End If
                                Catch ex As Exception

                                End Try

                                ' lstFileCouncilTmp is ByVal, so this gives the following items a
                                ' fresh local list and leaves the caller's list untouched. In
                                ' custom report or minutes mode no reset happens, and every file
                                ' stays in the list the caller passed.
                                lstFileCouncilTmp = New List(Of String())
                            ElseIf Not objVersion Is Nothing Then
                                If (lstFileCouncilTmp.Count = 1) Then
                                    fileNameMerge = lstFileCouncilTmp(0)(0)
                                Else
                                    Dim strFile1 As String() = lstFileCouncilTmp(0)
                                    Dim strFile2 As String() = lstFileCouncilTmp(1)
                                    fileNameMerge = objConvFacade.AppendWordDocumentsWithSectionBreak(strFile1(0), strFile2(0))
                                End If

                                ' Same storing sequence as above, for versions already generated
                                ' or in PDF; Verrouille is left as it was.
                                Dim mergedStream As New MemoryStream(File.ReadAllBytes(fileNameMerge))

                                If objVersion.NomFichier.Contains(".docx") Then
                                    objObjectFacade.AddNewFileVersion(item.ObjectId, alrotoPrincipal.Identity.Name, "docx", "word", mergedStream, True)
                                Else
                                    objObjectFacade.AddNewFileVersion(item.ObjectId, alrotoPrincipal.Identity.Name, "doc", "word", mergedStream, True)
                                End If

                                mergedStream.Close()

                                objVersion.UpdateModifieLe = False

                                Dim objModifierVersionDocumentCommand As New ModifierVersionDocumentCommand(objVersion, alrotoPrincipal.Identity.Name, objSession)
                                objModifierVersionDocumentCommand.Executer()

                                Try
                                    If File.Exists(fileNameMerge) Then
                                        File.Delete(fileNameMerge)
                                    End If
                                Catch ex As Exception

                                End Try

                                lstFileCouncilTmp = New List(Of String())
                            End If
                        End If

                        ' Commits only this item's work; the session flags are saved after the
                        ' loop.
                        objSession.CommitTransaction()
                    Catch ex As Exception
                        ' The rollback undoes only the current item. Earlier items were already
                        ' committed and their documents stay stored.
                        LoggingManager.GetLogger().Error("Error in sub GenerateResolution: ", ex)
                        objSession.RollbackTransaction()
                        ' Builds a readable title for the error message. Tags are stripped and
                        ' entities decoded, then any &nbsp;, &lt; and &gt; still left are handled
                        ' by hand.
                        Dim titleItemNoHtml As String = Regex.Replace(item.ItemText, "<[^>]*>", String.Empty)
                        titleItemNoHtml = GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(titleItemNoHtml)
                        If titleItemNoHtml.Contains("&nbsp;") Then
                            titleItemNoHtml = titleItemNoHtml.Replace("&nbsp;", "")
                        End If
                        If titleItemNoHtml.Contains("&lt;") Then
                            titleItemNoHtml = titleItemNoHtml.Replace("&lt;", "<")
                        End If
                        If titleItemNoHtml.Contains("&gt;") Then
                            titleItemNoHtml = titleItemNoHtml.Replace("&gt;", ">")
                        End If
                        ' Assigned to the caller's ByRef array as {objectId, plain title} so the
                        ' caller can tell which form failed.
                        fileInError = {item.ObjectId.ToString(), titleItemNoHtml}
                        ' Throwing from inside the loop stops processing of the remaining items;
                        ' the outer Catch then wraps this exception.
                        Throw New Exception("L'erreur suivante est survenue à cause du formulaire « " & titleItemNoHtml & " », No séq : " & item.ObjectId.ToString(), ex)
                    End Try
                Next

                'ne pas mise a jour la creation des deux types de PV
                If generateByCustomReportOrMinutes = False Then
                    ' Only the main generation mode marks the session as generated; custom reports
                    ' and minutes leave ResolutionGenerate and its date unchanged.
                    objCouncilSession.ResolutionGenerateDate = System.DateTime.Now
                    objCouncilSession.ResolutionGenerate = True
                    objCouncilSessionFacade.Save(objCouncilSession, objSession)
                End If
            Catch ex As Exception
                LoggingManager.GetLogger().Error("Error in sub GenerateResolution: ", ex)

                ' Deletes any temporary files still in the current local list, which may be the
                ' fresh list made after the last successful merge.
                If Not lstFileCouncilTmp Is Nothing AndAlso lstFileCouncilTmp.Count > 0 Then
                    For Each strFiles As String() In lstFileCouncilTmp
                        If File.Exists(strFiles(0)) = True Then
                            File.Delete(strFiles(0))
                        End If
                    Next
                End If

                ' Every failure reaches the caller as a DALException named "GenerateResolution",
                ' with the original exception inside.
                Throw New DALException(String.Format(ERRORMESSAGE, "GenerateResolution") + ex.Message, ex)
            Finally
                ' The session is disposed whether generation succeeded or failed.
                If Not objSession Is Nothing Then
                    objSession.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Called once per item and language. It applies notes to the item's comment fields,
        ''' updates the section heading state, and for form rows with a version builds vote lists
        ''' and has the conversion library write a temporary file. New versions that are not PDF get
        ''' their fields filled first. In the main mode, already generated or PDF versions are only
        ''' re-rendered. Every output path is added to lstFileCouncilTmp for the caller to merge.
        ''' </summary>
        Private Sub GenerateMyResolution(ByRef objSession As DALSession,
                                            ByRef item As CouncilSession_Item,
                                            ByRef objVersion As VersionFichier,
                                            ByRef objCouncilSession As CouncilSession,
                                            ByRef currentConv As Convention,
                                            ByRef alrotoPrincipal As AlrotoPrincipal,
                                            ByVal language As String,
                                            ByVal typeOfGeneration As GALMEZA.Weldarex.AlroTo.Commun.Enums.GenerateResolutionByEnum,
                                            ByVal generateByCustomReportOrMinutes As Boolean,
                                            ByVal printDate As String,
                                            ByRef objScheduleStream As Stream,
                                            ByRef objTemplateStream As Stream,
                                            ByRef allMembersList As SortableBindingList(Of Councillor),
                                            ByRef listMembersFields As List(Of String),
                                            ByRef notesDicBefore As Dictionary(Of String, CouncilSession_ItemNote),
                                            ByRef notesDicAfter As Dictionary(Of String, CouncilSession_ItemNote),
                                            ByRef noteForAllItemBefore As String,
                                            ByRef noteForAllItemAfter As String,
                                            ByRef noteForAllItemBefore2 As String,
                                            ByRef noteForAllItemAfter2 As String,
                                            ByRef listCouncillorPresent As SortableBindingList(Of Councillor),
                                            ByRef listCouncillorAbsent As SortableBindingList(Of Councillor),
                                            ByRef lstFileCouncilTmp As List(Of String()),
                                            ByRef idParent As Long,
                                            ByRef parentNumberLine As String,
                                            ByRef parentItemText As String,
                                            ByRef objCouncillorFacade As CouncillorFacade,
                                            ByRef objConversion As GALMEZA.ConversionWithAspose.ConversionWithAspose,
                                            ByRef fileInError As String(),
                                            ByVal useRtfTitle As Boolean)

            Dim objProposedBy As Councillor = Nothing
            Dim objSuportedBy As Councillor = Nothing
            Dim forCouncillorsTitleList As List(Of String) = Nothing
            Dim forCouncillorsDenominationList As List(Of String) = Nothing
            Dim objDynamicFormLink As DynamicFormLink = Nothing
            Dim objDynamicFormLinkFacade As New DynamicFormLinkFacade
            ' Each call obtains its own vote DAL on the shared session.
            Dim objItemVoteDal As ICouncilSessionItemVoteDAL = Me.DALFactory.GetDAL(objSession, "councilsessionitemvote")
            Dim objDynamicFormFacade As New FormFacade


            ' Language 1 works on CommentBefore/CommentAfter and the first accumulator pair; any
            ' other language uses the "2" fields and pair. Passing a property ByRef copies it in
            ' and writes the result back when ApplyComment returns.
            If language = currentConv.Params.CSP_Language_1 Then
                ApplyComment(item, noteForAllItemBefore, noteForAllItemAfter, item.CommentBefore, item.CommentAfter,
                             notesDicBefore, notesDicAfter, language, currentConv.Params)
            Else
                ApplyComment(item, noteForAllItemBefore2, noteForAllItemAfter2, item.CommentBefore2, item.CommentAfter2, notesDicBefore, notesDicAfter, language, currentConv.Params)
            End If

            Dim sectionTitle As String
            ' A new section starts when IDParent differs from the last one seen. The current
            ' item's NumberLine and text then become the heading: NumberLine "3" becomes "3.",
            ' while "3.1" is kept as is.
            If item.IDParent <> idParent Then
                idParent = item.IDParent
                parentNumberLine = item.NumberLine
                If parentNumberLine.Contains(".") = False Then
                    parentNumberLine = parentNumberLine + "."
                End If
                If language = currentConv.Params.CSP_Language_1 Then
                    sectionTitle = item.ItemText
                Else
                    sectionTitle = item.ItemText2
                End If
                ' All three spellings of the HTML line break are turned into CR+LF for the
                ' document output.
                If sectionTitle.Contains("<br />") Then
                    sectionTitle = sectionTitle.Replace("<br />", Chr(13) & Chr(10))
                End If

                If sectionTitle.Contains("<br/>") Then
                    sectionTitle = sectionTitle.Replace("<br/>", Chr(13) & Chr(10))
                End If

                If sectionTitle.Contains("<br>") Then
                    sectionTitle = sectionTitle.Replace("<br>", Chr(13) & Chr(10))
                End If

                parentItemText = sectionTitle
            End If

            ' Same guard the caller uses to fetch a version; other rows only took part in note and
            ' heading handling above.
            If item.FromClassificationPlan = False AndAlso item.ObjectId <> 0 AndAlso item.IsNoneRow = False Then
                Try

                    ' Heading text and number for the schedule, for example "3. Administration"
                    ' and "3. ".
                    item.NumTitleSectionSchedule = parentNumberLine & " " & parentItemText
                    item.NumSectionSchedule = parentNumberLine & " "

                    If (language = currentConv.Params.CSP_Language_1) Then
                        sectionTitle = item.ItemText
                    Else
                        sectionTitle = item.ItemText2
                    End If
                    If sectionTitle.Contains("<br />") Then
                        sectionTitle = sectionTitle.Replace("<br />", Chr(13) & Chr(10))
                    End If

                    If sectionTitle.Contains("<br/>") Then
                        sectionTitle = sectionTitle.Replace("<br/>", Chr(13) & Chr(10))
                    End If

                    If sectionTitle.Contains("<br>") Then
                        sectionTitle = sectionTitle.Replace("<br>", Chr(13) & Chr(10))
                    End If

                    ' The item's text is overwritten with the converted form for that language, so
                    ' later steps on this item see CR+LF instead of HTML breaks.
                    If (language = currentConv.Params.CSP_Language_1) Then
                        item.ItemText = sectionTitle
                    Else
                        item.ItemText2 = sectionTitle
                    End If

                    Dim supportedBy As String = String.Empty
                    Dim supportedBy2 As String = String.Empty
                    Dim proposedBy As String = String.Empty
                    Dim proposedBy2 As String = String.Empty
                    Dim for_par As String = String.Empty
                    Dim against_par As String = String.Empty
                    Dim abstention_par As String = String.Empty
                    Dim resultVote As String = String.Empty
                    Dim resultVote2 As String = String.Empty


                    ' Full generation path: the form link is loaded, names and counts are filled
                    ' into the form's fields, and content may come from a bookmark.
                    If objVersion IsNot Nothing AndAlso objVersion.ResolutionGenerated = False AndAlso objVersion.GetExtension().ToUpper <> "PDF" Then
                        objDynamicFormLink = objDynamicFormLinkFacade.Get(item.ObjectId, objSession)
                        ' When the form template replaces the section title, the schedule heading
                        ' is left empty.
                        If Not objDynamicFormLink.DynamicFormTemplate.ReplaceSectionTitleByForm Then
                            item.TitleSectionSchedule = parentItemText
                        Else
                            item.TitleSectionSchedule = String.Empty
                        End If

                        ' The name is built as "denomination name" when a denomination exists, for
                        ' example "Mr." and "Smith" give "Mr. Smith". In a council that is not
                        ' bilingual, the second-language denomination is overwritten on the
                        ' fetched Councillor with the first, so both strings come out the same.
                        If item.ProposedById <> 0 Then
                            objProposedBy = objCouncillorFacade.Get(item.ProposedById, objSession)
                            If currentConv.Params.IsBilingualCouncil = False Then
                                objProposedBy.CouncillorDenomination2 = objProposedBy.CouncillorDenomination
                            End If
                            If String.IsNullOrEmpty(objProposedBy.CouncillorDenomination) = False Then
                                proposedBy = objProposedBy.CouncillorDenomination + " "
                            End If
                            proposedBy = proposedBy & objProposedBy.CouncillorName
                            If String.IsNullOrEmpty(objProposedBy.CouncillorDenomination2) = False Then
                                proposedBy2 = objProposedBy.CouncillorDenomination2 + " "
                            End If
                            proposedBy2 = proposedBy2 & objProposedBy.CouncillorName
                        End If

                        If item.SupportedById <> 0 Then
                            objSuportedBy = objCouncillorFacade.Get(item.SupportedById, objSession)
                            If currentConv.Params.IsBilingualCouncil = False Then
                                objSuportedBy.CouncillorDenomination2 = objSuportedBy.CouncillorDenomination
                            End If
                            If String.IsNullOrEmpty(objSuportedBy.CouncillorDenomination) = False Then
                                supportedBy = objSuportedBy.CouncillorDenomination + " "
                            End If
                            supportedBy = supportedBy & objSuportedBy.CouncillorName
                            If String.IsNullOrEmpty(objSuportedBy.CouncillorDenomination2) = False Then
                                supportedBy2 = objSuportedBy.CouncillorDenomination2 + " "
                            End If
                            supportedBy2 = supportedBy2 & objSuportedBy.CouncillorName
                        End If

                        ' Counts become strings for the form fields. When all three are zero they
                        ' become empty, so a form with no recorded vote shows blanks; 3, 0, 1
                        ' stays "3", "0", "1".
                        for_par = item.CountFor.ToString
                        against_par = item.CountAgainst.ToString
                        abstention_par = item.CountAbstention.ToString

                        If for_par = "0" AndAlso against_par = "0" AndAlso abstention_par = "0" Then
                            for_par = String.Empty
                            against_par = String.Empty
                            abstention_par = String.Empty
                        End If

                        resultVote = item.ResultVote

                        ' The second-language result falls back to the first when ResultVote2 is
                        ' empty.
                        If (String.IsNullOrEmpty(item.ResultVote2)) Then
                            resultVote2 = item.ResultVote
                        Else
                            resultVote2 = item.ResultVote2
                        End If

                        If objDynamicFormLink IsNot Nothing Then


                            ' In this branch the two councillor lists are still Nothing when
                            ' passed; the fill uses the version id and convention parameters.
                            objDynamicFormFacade.FillValuesFields(objDynamicFormLink.DynamicFormTemplate,
                                                                    objDynamicFormLink.Valuefields, True,
                                                                    proposedBy,
                                                                    supportedBy, proposedBy2,
                                                                    supportedBy2, forCouncillorsTitleList,
                                                                    forCouncillorsDenominationList,
                                                                    for_par,
                                                                    against_par,
                                                                    abstention_par, resultVote, resultVote2,
                                                                    currentConv.Params.IsBilingualCouncil,
                                                                    currentConv.Params.CreditCertifCode,
                                                                    item.NoCertificatCredit,
                                                                    objVersion.ID, currentConv.Params, True)
                        End If
                        ' GetData replaces this new stream with the version's stored data.
                        Dim cs As Stream = New MemoryStream
                        GetData(objVersion, objSession, cs)
                        Dim tmpFilesFolder As String = AlroToUtils.GetTemporaryFilesFolder()
                        Dim resolutionNumber As String = item.ResolutionNumber
                        Dim needAddNoneInfo As Boolean = False
                        Dim memoryStreamBookmark As New MemoryStream
                        'extract content form
                        If currentConv.Params.ExtractContentForm Then
                            Dim hasBookmark As Boolean = objConversion.HasBookmark(cs)
                            Dim objStream As Stream = Nothing
                            If hasBookmark Then
                                If typeOfGeneration = Enums.GenerateResolutionByEnum.Council Then
                                    Dim objStreamExtract As Stream = objConversion.ExtractTextBookmark(cs, tmpFilesFolder, language, currentConv.Params)
                                    objStream = objStreamExtract
                                Else
                                    resolutionNumber = String.Empty
                                End If
                            End If

                            If objStream IsNot Nothing Then
                                cs = objStream
                            End If
                        End If

                        ' Vote lists are rebuilt on every call, so the session-level
                        ' present/absent lists reflect only the current item's votes.
                        objCouncilSession.MembersListPresent = New SortableBindingList(Of Councillor)
                        objCouncilSession.MembersListAbsent = New SortableBindingList(Of Councillor)
                        item.MembersListFor = New SortableBindingList(Of Councillor)
                        item.MembersListAgainst = New SortableBindingList(Of Councillor)
                        item.MembersListAbstention = New SortableBindingList(Of Councillor)
                        ' Votes set the lists as follows: a participant goes to present and to For
                        ' or Against by IsFor, unless inactive on the session date. A
                        ' non-participant who is not president goes to abstention. Absent is every
                        ' member whose id is not among the participants. Example: members 1, 2 and
                        ' 3, with 1 voting for and 2 not participating, give present [1], for [1],
                        ' abstention [2] and absent [2, 3].
                        item.LstItemVote = objItemVoteDal.GetAllByCouncilItem(item.Id)
                        If Not item.LstItemVote Is Nothing AndAlso item.LstItemVote.Count > 0 Then
                            Dim listIdMembers As List(Of Long) = New List(Of Long)
                            For Each itemVote As CouncilSession_ItemVote In item.LstItemVote
                                Dim member As Councillor = objCouncillorFacade.Get(itemVote.CouncillorID, objSession)
                                If itemVote.ParticipateVote = True Then
                                    If (member.InactiveDate.HasValue AndAlso member.InactiveDate = objCouncilSession.CouncilSessionDate) Then
                                        Continue For
                                    End If

                                    objCouncilSession.MembersListPresent.Add(member)
                                    listIdMembers.Add(member.Id)

                                    If itemVote.IsFor Then
                                        item.MembersListFor.Add(member)
                                    Else
                                        item.MembersListAgainst.Add(member)
                                    End If

                                Else
                                    If (member.President = False) Then
                                        item.MembersListAbstention.Add(member)
                                    End If
                                End If
                            Next
                            item.MembersListFor.SortList("CouncillorNumber", ListSortDirection.Ascending)
                            item.MembersListAgainst.SortList("CouncillorNumber", ListSortDirection.Ascending)
                            item.MembersListAbstention.SortList("CouncillorNumber", ListSortDirection.Ascending)

                            For Each member As Councillor In allMembersList
                                If listIdMembers.IndexOf(member.Id) = -1 Then
                                    objCouncilSession.MembersListAbsent.Add(member)
                                End If
                            Next
                        Else
                            objCouncilSession.MembersListPresent = listCouncillorPresent
                            objCouncilSession.MembersListAbsent = listCouncillorAbsent
                        End If
                        ' The streams are shared across items and languages, so they must be
                        ' rewound before the conversion reads them.
                        cs.Position = 0
                        If objScheduleStream IsNot Nothing Then
                            objScheduleStream.Position = 0
                        End If
                        If objTemplateStream IsNot Nothing Then
                            objTemplateStream.Position = 0
                        End If

                        Dim templateResoStream As Stream = objTemplateStream
                        If needAddNoneInfo Then
                            templateResoStream = Nothing
                        End If

                        objCouncilSession.MembersListPresent.SortList("CouncillorNumber", ListSortDirection.Ascending)
                        objCouncilSession.MembersListAbsent.SortList("CouncillorNumber", ListSortDirection.Ascending)

                        Dim outputFilePath As String
                        ' Writes the resolution to a temporary file and returns its path. The form
                        ' link's ResoFolderIdGD and the version's extension are passed along with
                        ' the vote lists and the template.
                        outputFilePath = objConversion.SaveResolutionTo(cs, forCouncillorsTitleList, forCouncillorsDenominationList, False, resolutionNumber, currentConv, item, templateResoStream, objCouncilSession, objScheduleStream, listMembersFields, False, generateByCustomReportOrMinutes, allMembersList, objDynamicFormLink.ResoFolderIdGD, printDate, language, useRtfTitle, objVersion.GetExtension)
                        ' Entry shape {path, objectId} is what the caller's merge step and error
                        ' cleanup read index 0 of.
                        Dim strFiles As String() = {outputFilePath, item.ObjectId.ToString()}
                        lstFileCouncilTmp.Add(strFiles)

                        cs.Close()

                        If File.Exists(tmpFilesFolder) Then
                            File.Delete(tmpFilesFolder)
                        End If

                        ' In the main mode, with a resolution number, square brackets are stripped
                        ' from the form link's TitleItem and the link saved: "[Item] A" becomes
                        ' "Item A".
                        If item.ResolutionNumber IsNot Nothing AndAlso generateByCustomReportOrMinutes = False Then
                            objDynamicFormLink.TitleItem = objDynamicFormLink.TitleItem.Replace("[", "").Replace("]", "")
                            objDynamicFormLinkFacade.Save(objDynamicFormLink, objSession)
                        End If

                    Else

                        ' Versions already generated or in PDF are re-rendered only in the main
                        ' mode. In custom report or minutes mode the data is loaded and nothing is
                        ' produced.
                        If Not objVersion Is Nothing Then
                            Dim cs As Stream = New MemoryStream
                            GetData(objVersion, objSession, cs)

                            'empecher de re-cree et rassembler tout les formulaire de conseil et document joints
                            If generateByCustomReportOrMinutes = False Then
                                If objScheduleStream IsNot Nothing Then
                                    objScheduleStream.Position = 0
                                End If
                                If objTemplateStream IsNot Nothing Then
                                    objTemplateStream.Position = 0
                                End If

                                objCouncilSession.MembersListPresent = New SortableBindingList(Of Councillor)
                                objCouncilSession.MembersListAbsent = New SortableBindingList(Of Councillor)
                                item.MembersListFor = New SortableBindingList(Of Councillor)
                                item.MembersListAgainst = New SortableBindingList(Of Councillor)
                                item.MembersListAbstention = New SortableBindingList(Of Councillor)

                                item.LstItemVote = objItemVoteDal.GetAllByCouncilItem(item.Id)

                                If Not item.LstItemVote Is Nothing AndAlso item.LstItemVote.Count > 0 Then
                                    Dim listIdMembers As List(Of Long) = New List(Of Long)

                                    For Each itemVote As CouncilSession_ItemVote In item.LstItemVote
                                        Dim member As Councillor = objCouncillorFacade.Get(itemVote.CouncillorID, objSession)

                                        If itemVote.ParticipateVote = True Then
                                            If (member.InactiveDate.HasValue AndAlso member.InactiveDate = objCouncilSession.CouncilSessionDate) Then
                                                Continue For
                                            End If

                                            objCouncilSession.MembersListPresent.Add(member)
                                            listIdMembers.Add(member.Id)

                                            If itemVote.IsFor Then
                                                item.MembersListFor.Add(member)
                                            Else
                                                item.MembersListAgainst.Add(member)
                                            End If

                                        Else
                                            If (member.President = False) Then
                                                item.MembersListAbstention.Add(member)
                                            End If
                                        End If
                                    Next

                                    item.MembersListFor.SortList("CouncillorNumber", ListSortDirection.Ascending)
                                    item.MembersListAgainst.SortList("CouncillorNumber", ListSortDirection.Ascending)
                                    item.MembersListAbstention.SortList("CouncillorNumber", ListSortDirection.Ascending)

                                    For Each member As Councillor In allMembersList
                                        If listIdMembers.IndexOf(member.Id) = -1 Then
                                            objCouncilSession.MembersListAbsent.Add(member)
                                        End If
                                    Next
                                Else
                                    objCouncilSession.MembersListPresent = listCouncillorPresent
                                    objCouncilSession.MembersListAbsent = listCouncillorAbsent
                                End If

                                objCouncilSession.MembersListPresent.SortList("CouncillorNumber", ListSortDirection.Ascending)
                                objCouncilSession.MembersListAbsent.SortList("CouncillorNumber", ListSortDirection.Ascending)

                                ' Empty lists here, unlike the Nothing passed in the full path
                                ' above.
                                forCouncillorsTitleList = New List(Of String)
                                forCouncillorsDenominationList = New List(Of String)

                                objDynamicFormLink = objDynamicFormLinkFacade.Get(item.ObjectId, objSession)
                                Dim outputFilePath As String
                                ' Differs from the full path: the resolution number is empty, the
                                ' twelfth argument is True and the extension is lowercased.
                                outputFilePath = objConversion.SaveResolutionTo(cs, forCouncillorsTitleList, forCouncillorsDenominationList, False, String.Empty, currentConv, item, objTemplateStream, objCouncilSession, objScheduleStream, listMembersFields, True, generateByCustomReportOrMinutes, allMembersList, objDynamicFormLink.ResoFolderIdGD, printDate, language, useRtfTitle, objVersion.GetExtension().ToLower)
                                Dim strFiles As String() = {outputFilePath, item.ObjectId.ToString()}
                                lstFileCouncilTmp.Add(strFiles)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Rethrows unchanged so that the caller's per-item Catch can roll back and
                    ' report the form.
                    Throw
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Copies one note from entity to its siblings (same IDParent), skipping the entity itself,
        ''' and keys each copy by the target's IdTemp string. applyTo 2 reaches every sibling; any
        ''' other value reaches only siblings that are not master sections. Text for an existing key
        ''' is appended after "&lt;br /&gt;": notes "A" then "B" for one target give "A&lt;br
        ''' /&gt;B".
        ''' </summary>
        Private Sub ChargeNoteToItem(ByVal entity As CouncilSession_Item, ByVal applyTo As Integer, ByVal note As String, ByVal note2 As String, ByVal councilSessionItems As SortableBindingList(Of CouncilSession_Item), ByRef notesDic As Dictionary(Of String, CouncilSession_ItemNote), ByVal noteType As Enums.NoteTypeEnum)

            ' note2 borrows note only when note has text. When only note2 has text, note stays
            ' empty for the first language.
            If Not String.IsNullOrEmpty(note) Then
                If String.IsNullOrEmpty(note2) Then
                    note2 = note
                End If
            End If

            For Each itm As CouncilSession_Item In councilSessionItems
                If itm.IdTemp <> entity.IdTemp Then

                    If applyTo = 2 Then
                        If itm.IDParent = entity.IDParent Then
                            If notesDic.ContainsKey(itm.IdTemp.ToString) Then
                                If Not String.IsNullOrEmpty(notesDic(itm.IdTemp.ToString).Note) Then
                                    notesDic(itm.IdTemp.ToString).Note += "<br />" & note
                                Else
                                    notesDic(itm.IdTemp.ToString).Note = note
                                End If

                                If Not String.IsNullOrEmpty(notesDic(itm.IdTemp.ToString).Note2) Then
                                    notesDic(itm.IdTemp.ToString).Note2 += "<br />" & note2
                                Else
                                    notesDic(itm.IdTemp.ToString).Note2 = note2
                                End If
                            Else
                                ' New entries carry no item reference, only the text and the note
                                ' type of the dictionary being built.
                                Dim itemNote As New CouncilSession_ItemNote
                                itemNote.CouncilSession_Item = Nothing
                                itemNote.Note = note
                                itemNote.Note2 = note2
                                itemNote.NoteType = noteType
                                notesDic.Add(itm.IdTemp.ToString, itemNote)
                            End If
                        End If
                    Else
                        If itm.IDParent = entity.IDParent AndAlso itm.IsMasterSection = False Then
                            If notesDic.ContainsKey(itm.IdTemp.ToString) Then
                                If Not String.IsNullOrEmpty(notesDic(itm.IdTemp.ToString).Note) Then
                                    notesDic(itm.IdTemp.ToString).Note += "<br />" & note
                                Else
                                    notesDic(itm.IdTemp.ToString).Note = note
                                End If

                                If Not String.IsNullOrEmpty(notesDic(itm.IdTemp.ToString).Note2) Then
                                    notesDic(itm.IdTemp.ToString).Note2 += "<br />" & note2
                                Else
                                    notesDic(itm.IdTemp.ToString).Note2 = note2
                                End If
                            Else
                                Dim itemNote As New CouncilSession_ItemNote
                                itemNote.CouncilSession_Item = Nothing
                                itemNote.Note = note
                                itemNote.Note2 = note2
                                itemNote.NoteType = noteType
                                notesDic.Add(itm.IdTemp.ToString, itemNote)
                            End If
                        End If
                    End If

                End If

            Next

        End Sub

        ''' <summary>
        ''' Stores the minutes stream in the session's folder and returns the document id, or 0 if
        ''' none was obtained. The Using block disposes the session the caller passed, so it is
        ''' unusable afterwards. MaxVersionsException reaches the caller with its own type; every
        ''' other failure is logged and wrapped in a DALException named "SaveMinutes".
        ''' </summary>
        Function SaveMinutes(ByRef objCouncilSession As CouncilSession, ByRef session As DALSession, ByVal title As String, ByVal description As String, ByRef file As Stream, ByRef principal As AlrotoPrincipal, ByVal generateCustomReport As Boolean) As Long
            Dim idMinutesDocument As Long = 0
            Dim isNewVersion As Boolean
            Dim objFichier As Fichier

            Try
                Using session

                    Dim objFolder As New Dossier
                    Dim instanceMetaList As InstanceMetadonneeList = Nothing
                    Dim objCalendar As Calendrier = Nothing
                    ' Reads the parent folder's metadata list and calendar for use by a new
                    ' document. Integer.Parse throws OverflowException for a folder id above the
                    ' Int32 range.
                    objFolder.GetInfoParentFolder(Integer.Parse(objCouncilSession.IdFolder.ToString()), session, GEDObjetTypes.Dossier, instanceMetaList, objCalendar)

                    Try

                        ' A transaction is begun only if none is open. The Commit below runs in
                        ' either case, so an open transaction from the caller is committed here.
                        If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                            session.BeginTransaction()
                        End If

                        're-verifier la reexistance des documents de PV. gener ou custom report
                        isNewVersion = False
                        objFichier = Nothing
                        ' Looks for an existing document named after the lowercased title:
                        ' "Minutes" is searched as "minutes.doc" and "minutes.docx". An ID of 0
                        ' means not found.
                        Dim fileDoc As Fichier = Fichier.GetFichierByFileName(String.Concat(title.ToLower(), ".doc"), objCouncilSession.IdFolder, principal.CurrentConvention.ID, session)
                        Dim filedocx As Fichier = Fichier.GetFichierByFileName(String.Concat(title.ToLower(), ".docx"), objCouncilSession.IdFolder, principal.CurrentConvention.ID, session)
                        ' When both names exist, the ".doc" file wins.
                        If fileDoc.ID <> 0 Then
                            objFichier = fileDoc
                            isNewVersion = True
                        ElseIf filedocx.ID <> 0 Then
                            objFichier = filedocx
                            isNewVersion = True
                        End If

                        If isNewVersion Then
                            Dim objVersion As VersionFichier = objFichier.VersionCourrante.CloneVersion()
                            ' A new version cloned from the current one is added with the whole
                            ' stream, so the stream must support Length.
                            Dim objAjouterVersionDocumentCommand As New AjouterVersionDocumentCommand(objVersion, file, file.Length, objFichier.ID, principal.Identity.Name, session, String.Empty, 0)
                            objAjouterVersionDocumentCommand.Executer()

                            ' The id returned is the existing file's id taken from the cloned
                            ' version.
                            idMinutesDocument = objVersion.IdFichier
                        End If

                        If isNewVersion = False Then
                            Dim objDocument As New Fichier
                            objDocument.Titre = title

                            objDocument.description = description
                            objDocument.IdConvention = principal.CurrentConvention.ID
                            objDocument.CalendrierConservation = objCalendar
                            objDocument.IdUniteAdministrative = principal.SecurityUnitAdmDefault
                            ' Metadata is updated only when both the model name and the value are
                            ' configured.
                            If String.IsNullOrEmpty(principal.CurrentConvention.Params.TitleModelMetaCSP) = False AndAlso String.IsNullOrEmpty(principal.CurrentConvention.Params.PVMetaValue) = False Then
                                InstanceMetadonneeList.UpdateMetaDataValue(session, principal.CurrentConvention.Params.TitleModelMetaCSP, principal.CurrentConvention.Params.PVMetaValue, instanceMetaList)
                            End If
                            ' A new document is always created with the title plus ".docx" and the
                            ' "APPLICATION/MSWORD" type, in the session's folder.
                            Dim command As New AjouterDocumentCommand(objDocument, file, file.Length, "APPLICATION/MSWORD", False, title & ".docx", objCouncilSession.IdFolder, principal.Identity.Name, instanceMetaList, session, String.Empty)
                            command.Executer()

                            If Not objDocument Is Nothing AndAlso objDocument.ID > 0 Then
                                idMinutesDocument = objDocument.ID
                            End If
                        End If

                        'updater le PV. quand c'est choisi
                        If generateCustomReport = False Then
                            ' In the main mode the minutes link is set only when it is still 0; an
                            ' existing link is never overwritten.
                            If objCouncilSession.IdObjectMinutes = 0 Then
                                objCouncilSession.IdObjectMinutes = idMinutesDocument
                                Save(objCouncilSession, session)
                            End If
                        End If

                        session.CommitTransaction()
                    Catch ex As MaxVersionsException
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    Catch ex As DossierGIDUnitAdmException
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    Catch ex As Exception
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    End Try


                End Using

            Catch ex As MaxVersionsException
                Throw

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'SaveMinutes'", ex)

                Throw New DALException(String.Format(ERRORMESSAGE, "SaveMinutes") + ex.Message, ex)
            End Try

            Return idMinutesDocument
        End Function

        ''' <summary>
        ''' Appends this item's spread note, found by IdTemp, to note after "&lt;br /&gt;", or sets
        ''' note when it was empty. For language 2, a non-empty Note2 is first copied into the
        ''' dictionary entry's Note. That changes the shared entry itself, so any later read of Note
        ''' for that item returns the copied text.
        ''' </summary>
        Private Sub GetNoteForItem(ByRef note As String, ByVal notesDic As Dictionary(Of String, CouncilSession_ItemNote), ByVal item As CouncilSession_Item, ByVal language As String, ByRef params As Parametres)
            If Not notesDic Is Nothing Then
                If notesDic.ContainsKey(item.IdTemp.ToString) Then
                    If language = params.CSP_Language_2 Then
                        If Not String.IsNullOrEmpty(notesDic(item.IdTemp.ToString).Note2) Then
                            notesDic(item.IdTemp.ToString).Note = notesDic(item.IdTemp.ToString).Note2
                        End If
                    End If

                    If Not String.IsNullOrEmpty(note) Then
                        note += "<br />" + notesDic(item.IdTemp.ToString).Note
                    Else
                        note = notesDic(item.IdTemp.ToString).Note
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Builds one spread-note dictionary for the requested type from every item's notes with
        ''' text in either language and ApplyTo 2 or 3. Each such note goes to its item's siblings
        ''' through ChargeNoteToItem. Notes with ApplyTo 4 are left for ApplyComment's running
        ''' accumulators; other ApplyTo values are not spread at all.
        ''' </summary>
        Public Function GenerateComment(ByVal objCouncilSession As CouncilSession, ByVal noteType As Enums.NoteTypeEnum) As Dictionary(Of String, CouncilSession_ItemNote)
            Dim allNotesDic As Dictionary(Of String, CouncilSession_ItemNote) = New Dictionary(Of String, CouncilSession_ItemNote)

            For Each item As CouncilSession_Item In objCouncilSession.Items
                If Not item.LstComments Is Nothing AndAlso item.LstComments.Count > 0 Then
                    For Each note As CouncilSession_ItemNote In item.LstComments
                        If noteType = Enums.NoteTypeEnum.ByItemBefore Then
                            If (note.NoteType = Enums.NoteTypeEnum.ByItemBefore AndAlso (Not String.IsNullOrEmpty(note.Note) OrElse Not String.IsNullOrEmpty(note.Note2)) AndAlso (note.ApplyTo = 3 OrElse note.ApplyTo = 2)) Then
                                ChargeNoteToItem(item, note.ApplyTo, note.Note, note.Note2, objCouncilSession.Items, allNotesDic, noteType)
                            End If
                        Else
                            If (note.NoteType = Enums.NoteTypeEnum.ByItemAfter AndAlso (Not String.IsNullOrEmpty(note.Note) OrElse Not String.IsNullOrEmpty(note.Note2)) AndAlso (note.ApplyTo = 3 OrElse note.ApplyTo = 2)) Then
                                ChargeNoteToItem(item, note.ApplyTo, note.Note, note.Note2, objCouncilSession.Items, allNotesDic, noteType)
                            End If
                        End If
                    Next
                End If
            Next

            Return allNotesDic
        End Function

        ''' <summary>
        ''' Sets one item's before/after comments for one language from three sources. ApplyTo 4
        ''' notes grow the running all-items text, which later items inherit through the ByRef
        ''' accumulators. Spread notes come from the dictionaries via GetNoteForItem. The item's
        ''' other notes are appended to its own comment. Example: item A with before-note "X"
        ''' (ApplyTo 4) gets "X"; a later item B with no notes also gets "X", plus any spread note
        ''' for B.
        ''' </summary>
        Sub ApplyComment(ByVal item As CouncilSession_Item, ByRef noteForAllItemBefore As String, ByRef noteForAllItemAfter As String, ByRef noteBefore As String, ByRef noteAfter As String, ByVal notesDicBefore As Dictionary(Of String, CouncilSession_ItemNote), ByVal notesDicAfter As Dictionary(Of String, CouncilSession_ItemNote), ByVal language As String, ByRef params As Parametres)

            'application de commentaire aux item, il y a commentaire a tout item et commentaire par item

            If Not item.LstComments Is Nothing AndAlso item.LstComments.Count > 0 Then
                Dim spreadBeforeAdded As Boolean = False
                Dim spreadAfterAdded As Boolean = False
                For Each note As CouncilSession_ItemNote In item.LstComments
                    Dim appliedTo As Boolean = False
                    Dim appliedAfter As Boolean = False

                    ' The second language shows Note2 when it has text, otherwise Note.
                    Dim noteToShow As String = note.Note
                    If language = params.CSP_Language_2 Then
                        If Not String.IsNullOrEmpty(note.Note2) Then
                            noteToShow = note.Note2
                        End If
                    End If

                    If note.NoteType = Enums.NoteTypeEnum.ByItemBefore Then
                        If Not String.IsNullOrEmpty(noteToShow) Then
                            ' An ApplyTo 4 note extends the running text after "<br />", or starts
                            ' it, and replaces the item's comment with that running text.
                            If Not String.IsNullOrEmpty(noteForAllItemBefore) AndAlso note.ApplyTo = 4 Then
                                noteForAllItemBefore += "<br />" & noteToShow
                                noteBefore = noteForAllItemBefore
                                appliedTo = True
                            ElseIf (note.ApplyTo = 4) Then
                                noteForAllItemBefore = noteToShow
                                noteBefore = noteForAllItemBefore
                                appliedTo = True
                            ElseIf Not String.IsNullOrEmpty(noteForAllItemBefore) AndAlso String.IsNullOrEmpty(noteBefore) Then
                                noteBefore = noteForAllItemBefore
                            End If

                            ' Spread notes are appended after each ApplyTo 4 reset, and otherwise
                            ' only once per direction per item, so they are not added twice.
                            If appliedTo OrElse Not spreadBeforeAdded Then GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                            spreadBeforeAdded = True

                            ' Notes that are not ApplyTo 4, including the 2 and 3 notes also
                            ' spread to siblings, are appended to this item's own comment.
                            If appliedTo = False Then
                                If String.IsNullOrEmpty(noteBefore) Then
                                    noteBefore = noteToShow
                                Else
                                    noteBefore += "<br />" & noteToShow
                                End If
                            End If

                        End If
                    ElseIf note.NoteType = Enums.NoteTypeEnum.ByItemAfter Then
                        If Not String.IsNullOrEmpty(noteToShow) Then

                            If Not String.IsNullOrEmpty(noteForAllItemAfter) AndAlso note.ApplyTo = 4 Then
                                noteForAllItemAfter += "<br />" & noteToShow
                                noteAfter = noteForAllItemAfter
                                appliedAfter = True
                            ElseIf (note.ApplyTo = 4) Then
                                noteForAllItemAfter = noteToShow
                                noteAfter = noteForAllItemAfter
                                appliedAfter = True
                            ElseIf Not String.IsNullOrEmpty(noteForAllItemAfter) AndAlso String.IsNullOrEmpty(noteAfter) Then
                                noteAfter = noteForAllItemAfter
                            End If

                            If appliedAfter OrElse Not spreadAfterAdded Then GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
                            spreadAfterAdded = True

                            If appliedAfter = False Then
                                If String.IsNullOrEmpty(noteAfter) Then
                                    noteAfter = noteToShow
                                Else
                                    noteAfter += "<br />" & noteToShow
                                End If
                            End If

                        End If
                    End If
                Next

                ' If no note produced an after comment, the item falls back to the running
                ' all-items text; the before comment is handled the same way next.
                If String.IsNullOrEmpty(noteAfter) AndAlso Not String.IsNullOrEmpty(noteForAllItemAfter) Then
                    noteAfter = noteForAllItemAfter
                End If

                If String.IsNullOrEmpty(noteBefore) AndAlso Not String.IsNullOrEmpty(noteForAllItemBefore) Then
                    noteBefore = noteForAllItemBefore
                End If
            Else
                ' An item without notes inherits the running texts where they exist and then
                ' receives its spread notes. Both branches call GetNoteForItem the same way.
                If Not String.IsNullOrEmpty(noteForAllItemBefore) OrElse Not String.IsNullOrEmpty(noteForAllItemAfter) Then
                    If Not String.IsNullOrEmpty(noteForAllItemBefore) Then
                        noteBefore = noteForAllItemBefore
                    End If
                    If Not String.IsNullOrEmpty(noteForAllItemAfter) Then
                        noteAfter = noteForAllItemAfter
                    End If

                    GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                    GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
                Else
                    GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                    GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
                End If
            End If
        End Sub
    End Class
End Namespace
