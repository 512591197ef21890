' Builds the agenda of a council session from a folder's classification plan and the dynamic forms
' filed in that folder, and saves the agenda and diary documents that go with it. GenerateSchedule
' drives the generation in order: GetAllItemsSchedule turns each form into an item tagged with its
' classification code, the recursive GenerateScheduleItems walks the code tree and produces
' section rows, form rows and placeholder rows, and CompareOldAndNewSchedule merges that result
' into an existing agenda. BuildNewScheduleItem and GenerateHtmlTagForStyle shape single items,
' and their styling rules feed ApplyHtmlTagForStyle. SaveScheduleObject and SaveScheduleDiary
' store a stream as a new file or as a new version inside a transaction. GetForReport fills
' presence, vote and numbering data on a loaded session for printing.
Imports GALMEZA.Weldarex.AlroTo.Commun


Namespace Form

    ''' <summary>
    ''' Instances keep no fields of their own, and the only shared state is the logger, so each
    ''' public method can be called on a fresh instance.
    ''' </summary>
    Public Class ScheduleManagement

        'Messages d'erreurs
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "

        ''' <summary>
        ''' Shared by every instance, and used only in catch blocks before an exception is wrapped.
        ''' </summary>
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()

#Region "Méthodes Publiques"

        ''' <summary>
        ''' Generatee une liste d'item etélément DB de type orde du jour
        ''' </summary>
        ''' <param name="folderID">Référence au dossier principal</param>
        ''' <param name="currentItems">Les items déjà insérés dans la DB</param>
        ''' <param name="newItemsToInsert">Liste des items trouvés avec le plan de classification</param>
        ''' <param name="session"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GenerateSchedule(ByVal folderID As Long, ByVal currentItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByRef newItemsToInsert As SortableBindingList(Of GED.Council.CouncilSession_Item), ByRef hasFormsInSectionWithChilds As Boolean, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal refreshFormsTitle As Boolean, ByVal parameters As GED.DAL.Parametres) As SortableBindingList(Of GED.Council.CouncilSession_Item)
            ' The result is either the freshly generated list, for a new session, or currentItems
            ' after the merge. newItemsToInsert receives the rows that must be added or moved.
            ' hasFormsInSectionWithChilds becomes True when a form is attached to a code that has
            ' child codes; such forms are never put in the generated list.
            Dim result As SortableBindingList(Of GED.Council.CouncilSession_Item)

            Try

                ' Reset on every call so the caller never sees rows from an earlier call. When
                ' currentItems is empty, no merge runs and the list comes back empty.
                newItemsToInsert = New SortableBindingList(Of GED.Council.CouncilSession_Item)()

                Dim sessionsDetails As SortableBindingList(Of GED.Council.CouncilSession_Item) = Nothing
                Dim sessionsDetailsTemp As New SortableBindingList(Of GED.Council.CouncilSession_Item)()
                Dim sessionsDetailsNew As New SortableBindingList(Of GED.Council.CouncilSession_Item)()

                ' The folder supplies the convention whose classification tree is walked. The form
                ' items gathered next each carry their classification code in IDParent, which is
                ' how GenerateScheduleItems matches them to sections.
                Dim folder As Dossier = Dossier.GetDossier(folderID, session)
                Dim councilSsessionDetails As SortableBindingList(Of GED.Council.CouncilSession_Item) = GetAllItemsSchedule(folderID, session)

                Dim classification As GED.CodeClassification = Nothing
                ' These are the children of code 0 within the convention. The list is fetched with
                ' the same call that GenerateScheduleItems later uses for each level.
                Dim topCodeClassification As CodeClassificationList = GED.CodeClassification.GetEnfantsCodesClassificationList(folder.IdConvention, 0, session, True)

                ' Only the first top-level code is used. When none exists, a newly constructed
                ' CodeClassification supplies the ID. That ID is passed twice: once as the code
                ' whose children are expanded, and once as idTopClassification, which
                ' CalculateNewNumber uses to keep items directly under the top code unnumbered.
                If topCodeClassification.Count > 0 Then
                    classification = topCodeClassification.Item(0)
                Else
                    classification = New GED.CodeClassification()
                End If

                'Generation des items du séance du conseil
                Me.GenerateScheduleItems(folder.IdConvention, classification.ID, classification.ID, session, councilSsessionDetails, sessionsDetailsTemp, hasFormsInSectionWithChilds, parameters)

                ' Items in sessionsDetailsNew are appended as top-level master rows numbered after
                ' the last dotless NumberLine of the generated list. For example, if the last such
                ' number is "3", the items become "4", "5" and so on. The dotless number must
                ' parse as an integer.
                If sessionsDetailsNew.Count > 0 Then
                    'Recherche l'indice formaté du dernier item sans rang qui est parent, 1, 2, 3, etc.
                    Dim lastIndexToStart As String = "0"
                    For Each detail As GED.Council.CouncilSession_Item In sessionsDetailsTemp
                        'On recherche le dernier item de base (donc sans le point .1, .2,... etc.) 
                        If Not detail.NumberLine.Contains(".") Then
                            lastIndexToStart = detail.NumberLine
                        End If
                    Next

                    Dim lastIndex As Integer = Integer.Parse(lastIndexToStart) + 1

                    For Each detail As GED.Council.CouncilSession_Item In sessionsDetailsNew
                        detail.IdTemp = Guid.NewGuid()
                        detail.IsMasterSection = True
                        detail.IDParent = detail.IDParent
                        detail.IsNoneRow = False
                        detail.FromClassificationPlan = False
                        detail.NumberLine = lastIndex.ToString()
                        sessionsDetailsTemp.Add(detail)
                        lastIndex = lastIndex + 1
                    Next
                End If

                ' With no current items, the generated list is returned as is. Otherwise the
                ' existing list is updated in place by the merge and returned, and rows to add or
                ' move go to newItemsToInsert.
                If currentItems Is Nothing OrElse currentItems.Count = 0 Then
                    'S'il ne s'agit pas d'une nouvelle séance, il faut mettre à jour le currentitems
                    sessionsDetails = sessionsDetailsTemp
                Else
                    Me.CompareOldAndNewSchedule(currentItems, sessionsDetailsTemp, newItemsToInsert, refreshFormsTitle)
                    sessionsDetails = currentItems
                End If

                result = sessionsDetails

            Catch exReplaceMasterSection As Commun.DAL.ReplaceMasterSectionByFormException
                ' The three agenda-structure exceptions are thrown again as new instances of the
                ' same type carrying only the message. Callers can still catch them by type, and
                ' they skip logging and DALException wrapping. The new instance has no inner
                ' exception.
                Throw New Commun.DAL.ReplaceMasterSectionByFormException(exReplaceMasterSection.Message)
            Catch exReplaceMasterSection As Commun.DAL.ReplaceMasterSectionException
                Throw New Commun.DAL.ReplaceMasterSectionException(exReplaceMasterSection.Message)
            Catch exAddFormReplaceMasterSection As Commun.DAL.AddFormInReplacedMasterSectionException
                Throw New Commun.DAL.AddFormInReplacedMasterSectionException(exAddFormReplaceMasterSection.Message)
            Catch ex As Exception
                ' Any other failure, including one from the nested helpers, is logged and wrapped
                ' with the method name.
                m_logger.Error("Erreur à l'exécution de la fonction 'GenerateSchedule'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GenerateSchedule") & ex.Message, ex)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Sauvegarde d'un objet de type ordre du jour
        ''' </summary>
        ''' <param name="idFolder">Référence dossierId</param>
        ''' <param name="titre">Titre de l'objet</param>
        ''' <param name="description">Description de l'objet</param>
        ''' <returns>L'ID du document insérer</returns>
        ''' <remarks></remarks>
        Public Function SaveScheduleObject(ByVal idFolder As Integer, ByVal titre As String, ByVal description As String, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal currentConv As GED.Convention, ByVal file As System.IO.Stream, ByVal user As GED.AlrotoPrincipal, ByVal language As String) As Long
            ' On success this is the ID of the stored file, whether the file is new or already
            ' existed under the same name. On failure the method throws, so the initial 0 never
            ' escapes through an exception path.
            Dim idDocument As Long = 0
            Try
                ' Using disposes the caller's session when the block ends, so the caller must not
                ' reuse it after this call.
                Using session
                    Dim objectFolder As New GED.Dossier
                    Dim metaData As New GED.InstanceMetadonneeList
                    Dim simpleCalendarConservation As GED.Calendrier = Nothing

                    ' The metadata list and conservation calendar passed here are the ones
                    ' attached to a newly created file below.
                    objectFolder.GetInfoParentFolder(idFolder, session, GEDObjetTypes.DOSSIER, metaData, simpleCalendarConservation)

                    Try
                        ' The name depends on the language: "En-US" gives schedule.docx, "ALL"
                        ' gives ordrejour_schedule.docx, and anything else gives ordrejour.docx.
                        ' The comparison is case-sensitive, so "en-US" falls back to the default.
                        ' Because the name is also the lookup key in the folder, each language
                        ' variant is versioned separately.
                        Dim fileName As String = "ordrejour.docx"

                        If language = "En-US" Then
                            fileName = "schedule.docx"
                        End If
                        If language = "ALL" Then
                            fileName = "ordrejour_schedule.docx"
                        End If

                        ' A transaction is started only when none is active. If the caller already
                        ' opened one, the commit or rollback below acts on the caller's
                        ' transaction.
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction OrElse session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                            session.BeginTransaction()
                        End If

                        ' The lookup is by file name within the folder and convention. An ID of 0
                        ' means no such file exists yet, which selects the creation branch.
                        Dim fich As GED.Fichier = GED.Fichier.GetFichierByFileName(fileName, idFolder, currentConv.ID, session)

                        If fich.ID = 0 Then
                            Dim fichier As New GED.Fichier

                            'Affecter les proprietes
                            fichier.Titre = titre
                            fichier.description = description
                            fichier.IdConvention = currentConv.ID
                            fichier.CalendrierConservation = simpleCalendarConservation
                            fichier.IdUniteAdministrative = user.SecurityUnitAdmDefault
                            ' The title-model metadata is set only when both convention parameters
                            ' are filled in; otherwise the folder's metadata is used unchanged.
                            If Not String.IsNullOrEmpty(currentConv.Params.TitleModelMetaCSP) AndAlso Not String.IsNullOrEmpty(currentConv.Params.ScheduleMetaValue) Then
                                GED.InstanceMetadonneeList.UpdateMetaDataValue(session, currentConv.Params.TitleModelMetaCSP, currentConv.Params.ScheduleMetaValue, metaData)
                            End If

                            'Execution du model de commande
                            Dim ajouterCommande As New Command.AjouterDocumentCommand(fichier, file, CInt(file.Length), "APPLICATION/MSWORD", False, fileName, idFolder, user.Identity.Name, metaData, session, "")
                            ' The command receives the stream length through CInt, so the stream
                            ' must report a Length, and one longer than Integer.MaxValue raises
                            ' OverflowException, which is rolled back and wrapped. The document ID
                            ' is read from fichier after execution.
                            ajouterCommande.Executer()

                            'Recupérer le resultat
                            idDocument = fichier.ID
                        Else
                            'Version de fichier
                            Dim version As GED.VersionFichier = fich.VersionCourrante.CloneVersion()

                            'Execution du model de commande
                            Dim ajouterCommande As New GED.Command.AjouterVersionDocumentCommand(version, file, CInt(file.Length), fich.ID, user.Identity.Name, session, "", 0)
                            ' An existing file gets a new version cloned from its current version
                            ' and carrying the new content. The returned ID is the file's ID, not
                            ' the version's.
                            ajouterCommande.Executer()

                            'Recupérer le resultat
                            idDocument = version.IdFichier
                        End If

                        ' Commits only after the create or version command has finished. Both
                        ' branches then share this single commit.
                        session.CommitTransaction()

                    Catch ex As Commun.DAL.DossierGIDUnitAdmException
                        ' Both handlers roll back only if a transaction is still open, then
                        ' rethrow unchanged. The outer handler then logs and wraps the error, so
                        ' callers always receive a DALException, even for
                        ' DossierGIDUnitAdmException.
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    Catch ex As Exception
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    End Try
                End Using

            Catch ex As Exception
                ' The message names the method, and the original exception travels as the inner
                ' exception.
                m_logger.Error("Erreur à l'exécution de la fonction 'SaveScheduleObject'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveScheduleObject") & ex.Message, ex)
            End Try
            Return idDocument
        End Function


        ''' <summary>
        ''' Sauvegarde de l'objet carnet
        ''' </summary>
        ''' <param name="idFolder">Référence dossierId</param>
        ''' <param name="titre">Titre de l'objet</param>
        ''' <param name="description">Description de l'objet</param>
        ''' <remarks></remarks>
        Public Sub SaveScheduleDiary(ByVal idFolder As Integer, ByVal titre As String, ByVal description As String, ByVal currentConv As GED.Convention, ByVal file As System.IO.Stream, ByVal user As GED.AlrotoPrincipal, ByRef idFichier As Long, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
            ' Follows the same flow as SaveScheduleObject, but for a PDF whose name comes from the
            ' title. The result goes out through idFichier instead of a return value.
            Try
                Using session
                    Dim objectFolder As New GED.Dossier
                    Dim metaData As GED.InstanceMetadonneeList = Nothing
                    Dim simpleCalendarConservation As GED.Calendrier = Nothing

                    ' metaData starts as Nothing here and is passed on to the metadata update and
                    ' the add command below.
                    objectFolder.GetInfoParentFolder(idFolder, session, GEDObjetTypes.DOSSIER, metaData, simpleCalendarConservation)

                    Try

                        ' Same rule as in SaveScheduleObject: a transaction already opened by the
                        ' caller is reused and later committed here.
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction OrElse session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                            session.BeginTransaction()
                        End If

                        Dim idResultat As Long
                        ' The lookup name is the lowercased title plus ".pdf", whereas a new file
                        ' is stored under the title unchanged plus ".pdf".
                        Dim fich As GED.Fichier = GED.Fichier.GetFichierByFileName(titre.ToLower & ".pdf", idFolder, currentConv.ID, session)

                        If fich.ID = 0 Then
                            Dim fichier As New GED.Fichier

                            'Affecter les proprietes
                            fichier.Titre = titre
                            fichier.description = description
                            fichier.IdConvention = currentConv.ID
                            fichier.CalendrierConservation = simpleCalendarConservation
                            fichier.IdUniteAdministrative = user.SecurityUnitAdmDefault
                            ' Uses the diary metadata value instead of the schedule value, under
                            ' the same two-parameter condition.
                            If Not String.IsNullOrEmpty(currentConv.Params.TitleModelMetaCSP) AndAlso Not String.IsNullOrEmpty(currentConv.Params.DiaryMetaValue) Then
                                GED.InstanceMetadonneeList.UpdateMetaDataValue(session, currentConv.Params.TitleModelMetaCSP, currentConv.Params.DiaryMetaValue, metaData)
                            End If

                            'Execution du model de commande
                            Dim ajouterCommande As New Command.AjouterDocumentCommand(fichier, file, CInt(file.Length), "APPLICATION/PDF", False, titre & ".pdf", idFolder, user.Identity.Name, metaData, session, "")
                            ' The PDF MIME type and the length conversion follow the same rules as
                            ' for the schedule document.
                            ajouterCommande.Executer()

                            'Recupérer le resultat
                            idResultat = fichier.ID
                        Else
                            'Version de fichier
                            Dim version As GED.VersionFichier = fich.VersionCourrante.CloneVersion()

                            'Execution du model de commande
                            Dim ajouterCommande As New GED.Command.AjouterVersionDocumentCommand(version, file, CInt(file.Length), fich.ID, user.Identity.Name, session, "", 0)
                            ' A new version is cloned from the current one, and the ID recorded is
                            ' the file's ID.
                            ajouterCommande.Executer()

                            'Recupérer le resultat
                            idResultat = version.IdFichier
                        End If

                        ' idFichier is overwritten only by a positive ID, so the value the caller
                        ' passed in survives a zero result.
                        If idResultat > 0 Then
                            idFichier = idResultat
                        End If

                        ' The commit happens after idFichier is set. A commit failure still leaves
                        ' the caller's variable changed.
                        session.CommitTransaction()

                    Catch ex As Commun.DAL.DossierGIDUnitAdmException
                        ' Rolls back only an open transaction, then rethrows for the outer handler
                        ' to log and wrap.
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    Catch ex As Exception
                        If session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction Then
                            session.RollbackTransaction()
                        End If
                        Throw
                    End Try

                End Using
            Catch ex As Exception
                ' Logs and wraps with this method's name.
                m_logger.Error("Erreur à l'exécution de la fonction 'SaveScheduleDiary'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveScheduleDiary") & ex.Message, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Permet de transformer un document GESTIONDOCUMENTAIRE.Formulaire en objet de type CouncilSessionItem
        ''' </summary>
        ''' <param name="idForm">ID de l'objet Formulaire (parmi les Objet stocké dans GESTIONDOCUMENTAIRE.Objet)</param>
        ''' <param name="idParent">ID de l'objet parent de type CodeClassification (parmi les Objet stocké dans GESTIONDOCUMENTAIRE.Objet)</param>
        ''' <returns>Un document sous forme de CouncilSessionItem</returns>
        ''' <remarks></remarks>
        Public Function BuildNewScheduleItem(ByVal idForm As Long, ByVal idParent As Long, ByVal params As GED.DAL.Parametres, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As GED.Council.CouncilSession_Item
            ' Turns one form into a non-master agenda row under idParent, already styled. It may
            ' also move the form's conservation calendar to that code in the database.
            Dim result As GED.Council.CouncilSession_Item
            Try
                Dim newItem As New GED.Council.CouncilSession_Item()
                ' If the object is not a dynamic form, both text fields stay empty.
                Dim objForm As Fichier = Fichier.GetFichier(idForm, session)
                Dim folderName As String = String.Empty
                Dim folderName2 As String = String.Empty

                ' Square brackets are stripped and CRLF becomes "<br />". For example, "[Budget]"
                ' followed by a CRLF and "2024" gives "Budget<br />2024". The same rule is used in
                ' GetAllItemsSchedule.
                If objForm.DynamicForm Then
                    Dim previewModel As GED.Form.DynamicFormLink = (New GED.Facades.Form.DynamicFormLinkFacade()).Get(objForm.ID, session)
                    folderName = previewModel.TitleItem.Replace("[", "").Replace("]", "")
                    folderName = folderName.Replace(vbCrLf, "<br />")
                    folderName2 = previewModel.TitleItem2.Replace("[", "").Replace("]", "")
                    folderName2 = folderName2.Replace(vbCrLf, "<br />")
                End If

                ' The row gets a fresh temporary ID and an empty number, and it is neither a
                ' section nor a placeholder.
                newItem.IdTemp = Guid.NewGuid()
                newItem.FromClassificationPlan = False
                newItem.IsNoneRow = False
                newItem.IsMasterSection = False
                newItem.ObjectId = objForm.ID
                newItem.ItemText = folderName
                newItem.ItemText2 = folderName2
                newItem.IDParent = idParent
                newItem.NumberLine = String.Empty

                ' The generic object is loaded again from the same ID, because its calendar is
                ' checked and it is stored on the row.
                Dim obj As GEDObjet = ObjetSysteme.GetObjet(newItem.ObjectId, session)
                ' When idParent is positive and differs from the object's classification, both the
                ' in-memory calendar and the stored calendar are moved to idParent. An object
                ' without a calendar keeps none.
                If idParent > 0 AndAlso obj.CalendrierConservation IsNot Nothing AndAlso obj.CalendrierConservation.CalendrierCodeClassification.ID <> idParent Then
                    obj.CalendrierConservation.CalendrierCodeClassification.ID = idParent
                    GED.Calendrier.UpdateIDClassificationCalendrier(idParent, newItem.ObjectId, session)
                End If

                ' The cast requires the loaded object to be an ObjetSysteme; otherwise it throws,
                ' and the error is wrapped below.
                newItem.ObjectForm = CType(obj, ObjetSysteme)

                ' GenerateHtmlTagForStyle works on a list, so the item is wrapped in a one-element
                ' list. As a non-master row with an ObjectId, it gets its RTF title when one
                ' exists and then the "other item" styling flags.
                Dim tempList As New SortableBindingList(Of GED.Council.CouncilSession_Item)()
                tempList.Add(newItem)

                Me.GenerateHtmlTagForStyle(tempList, params)
                newItem = tempList(0)

                result = newItem
            Catch ex As Exception
                ' The log and error text name the method BuildCouncilSessionItem.
                m_logger.Error("Erreur à l'exécution de la fonction 'BuildCouncilSessionItem'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "BuildCouncilSessionItem") & ex.Message, ex)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Prepares a loaded session for a report. It fills present and absent members, the for,
        ''' against and abstention lists per item, and comment text, then normalises and bolds
        ''' numbers and adds spacing before plan sections. The ByRef object is changed in place and
        ''' also returned. When it is Nothing, nothing happens and Nothing is returned.
        ''' </summary>
        Public Function GetForReport(ByVal objSession As Commun.DAL.DALSession, ByRef objCouncilSession As GED.Council.CouncilSession, ByVal params As GED.DAL.Parametres, ByVal idConvention As Long, ByRef allMembersList As SortableBindingList(Of GED.Council.Councillor), ByVal language As String) As GED.Council.CouncilSession
            Try

                Dim facade As New GED.Facades.Council.CouncilSessionFacade()

                Dim idItem As Integer = 0
                If Not objCouncilSession Is Nothing Then
                    ' Members present are taken from the session's Councillors. Absent members are
                    ' rebuilt from scratch on each call.
                    objCouncilSession.MembersListPresent = objCouncilSession.Councillors
                    objCouncilSession.MembersListAbsent = New SortableBindingList(Of GED.Council.Councillor)()

                    ' A member counts as absent when IndexOf does not find it in Councillors, so
                    ' the match depends on how Councillor instances compare.
                    For Each mbr As GED.Council.Councillor In allMembersList
                        If objCouncilSession.Councillors.IndexOf(mbr) = -1 Then
                            objCouncilSession.MembersListAbsent.Add(mbr)
                        End If
                    Next

                    ' Both lists are ordered by CouncillorNumber in ascending order.
                    objCouncilSession.MembersListPresent.SortList("CouncillorNumber", System.ComponentModel.ListSortDirection.Ascending)
                    objCouncilSession.MembersListAbsent.SortList("CouncillorNumber", System.ComponentModel.ListSortDirection.Ascending)

                    If Not objCouncilSession.Items Is Nothing AndAlso objCouncilSession.Items.Count > 0 Then
                        ' The councillor DAL is created once and queried once per vote below.
                        Dim councillorDal As GED.DAL.Council.ICouncillorDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "councillor"), GED.DAL.Council.ICouncillorDAL)
                        ' The comment dictionaries are built once for the whole session, one for
                        ' notes before items and one for personal notes, and then shared by every
                        ' ApplyComment call.
                        Dim normalComments As Dictionary(Of String, GED.Council.CouncilSession_ItemNote) = facade.GenerateComment(objCouncilSession, Commun.Enums.NoteTypeEnum.ByItemBefore)
                        Dim privateComments As Dictionary(Of String, GED.Council.CouncilSession_ItemNote) = facade.GenerateComment(objCouncilSession, Commun.Enums.NoteTypeEnum.PersonalNote)
                        Dim beforeComments As String = String.Empty
                        Dim beforecomments2 As String = String.Empty
                        Dim afterComments As String = String.Empty
                        Dim afterComments2 As String = String.Empty
                        For Each item As GED.Council.CouncilSession_Item In objCouncilSession.Items
                            ' idItem is the 1-based position of the current item.
                            ' Items.Item(idItem) further down is therefore the next item.
                            idItem += 1
                            ' Only an exact match with language 1 uses the first-language comment
                            ' fields. Any other language value uses the second-language fields.
                            If language = params.CSP_Language_1 Then
                                facade.ApplyComment(item, beforeComments, afterComments, item.CommentBefore, item.CommentAfter, normalComments, privateComments, language, params)
                            Else
                                facade.ApplyComment(item, beforecomments2, afterComments2, item.CommentBefore2, item.CommentAfter2, normalComments, privateComments, language, params)
                            End If


                            ' A participating vote goes to For or Against according to IsFor. A
                            ' non-participating vote counts as an abstention unless the councillor
                            ' is the president. These lists are only appended to here.
                            For Each vote As GED.Council.CouncilSession_ItemVote In item.LstItemVote
                                Dim mbr As GED.Council.Councillor = councillorDal.Get(vote.CouncillorID)
                                If vote.ParticipateVote Then
                                    If vote.IsFor Then
                                        item.MembersListFor.Add(mbr)
                                    Else
                                        item.MembersListAgainst.Add(mbr)
                                    End If
                                Else
                                    If Not mbr.President Then ' for abstrention list, president should not be ther
                                        item.MembersListAbstention.Add(mbr)
                                    End If
                                End If
                            Next

                            ' Each vote list is ordered by CouncillorNumber in ascending order.
                            item.MembersListFor.SortList("CouncillorNumber", System.ComponentModel.ListSortDirection.Ascending)
                            item.MembersListAgainst.SortList("CouncillorNumber", System.ComponentModel.ListSortDirection.Ascending)
                            item.MembersListAbstention.SortList("CouncillorNumber", System.ComponentModel.ListSortDirection.Ascending)

                            ' Leading zeros are removed from each segment, for example "03.01"
                            ' becomes "3.1". Empty numbers are skipped.
                            If item.NumberLine.Length > 0 Then
                                item.NumberLine = RemoveZerosToNumber(item.NumberLine)
                            End If

                            ' When the item text contains "<b>" in any letter case, the number is
                            ' bolded too. A dotless number gains a trailing dot first: "3" becomes
                            ' "<b>3.</b>", while "3.1" becomes "<b>3.1</b>". A "<b>" inserted by
                            ' ApplyHtmlTagForStyle is one such marker.
                            If item.ItemText.ToLower.IndexOf("<b>") > -1 Then
                                If Not item.NumberLine.Contains(".") Then
                                    item.NumberLine += "."
                                End If
                                item.NumberLine = "<b>" & item.NumberLine & "</b>"
                            End If

                            ' A line break is added to an item only when the next item is a master
                            ' section from the classification plan. The last item never gets one,
                            ' and ItemText2 is extended only when it is not empty.
                            If params.NewLineBeforeMasterSection Then
                                Dim addNewLineInItem As Boolean = False
                                If idItem < objCouncilSession.Items.Count Then
                                    Dim itemToVerify As GED.Council.CouncilSession_Item = objCouncilSession.Items.Item(idItem)
                                    If itemToVerify.IsMasterSection AndAlso itemToVerify.FromClassificationPlan Then
                                        addNewLineInItem = True
                                    End If
                                End If
                                If addNewLineInItem Then
                                    item.ItemText += "<br />"
                                    If Not String.IsNullOrEmpty(item.ItemText2) Then
                                        item.ItemText2 += "<br />"
                                    End If
                                End If
                            End If

                        Next

                    End If

                End If

            Catch ex As Exception
                ' Logs and wraps with this method's name.
                m_logger.Error("Erreur à l'exécution de la fonction 'GetForReport'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetForReport") & ex.Message, ex)
            End Try
            Return objCouncilSession
        End Function

#End Region

#Region "Méthodes Privées"


        ''' <summary>
        ''' Calcul du nombre et création d'un item
        ''' </summary>
        ''' <param name="folderId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetAllItemsSchedule(ByVal folderId As Long, ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of GED.Council.CouncilSession_Item)
            ' Builds one item for each dynamic form in the folder that can be tied to a
            ' classification code. Forms without a code are skipped. IdTemp and NumberLine are
            ' left unset here and are assigned in GenerateScheduleItems.
            Dim result As SortableBindingList(Of GED.Council.CouncilSession_Item)
            Try
                Dim councilItems As New SortableBindingList(Of GED.Council.CouncilSession_Item)()
                Dim dynamicFormFacade As New GED.Facades.Form.DynamicFormFacade()
                Dim dynamicFormLinkFacade As New GED.Facades.Form.DynamicFormLinkFacade()
                Dim formFacade As New GED.Facades.Form.FormFacade()
                ' The list holds the folder's linked forms. The DynamicForm check below keeps only
                ' real dynamic forms.
                Dim linkedDynamicForms As IList(Of Fichier) = Fichier.GetAllDynamicForms(folderId, False, False, session)

                For Each objFich As Fichier In linkedDynamicForms
                    If objFich.DynamicForm Then
                        Dim idCodeClassModal As Long = 0

                        ' The code comes first from the form's conservation calendar. If the
                        ' calendar or its classification is missing, or its ID is 0, the form
                        ' template's IdCodeClass is used instead. A result of 0 drops the form.
                        If Not objFich.CalendrierConservation Is Nothing AndAlso Not objFich.CalendrierConservation.CalendrierCodeClassification Is Nothing Then
                            idCodeClassModal = objFich.CalendrierConservation.CalendrierCodeClassification.ID
                        End If

                        If idCodeClassModal = 0 Then
                            idCodeClassModal = Me.GetIdCodeClassModal(objFich.ID, session)
                        End If

                        If (idCodeClassModal > 0) Then
                            Dim previewModel As GED.Form.DynamicFormLink = dynamicFormLinkFacade.Get(objFich.ID, session)
                            ' The content is read and decoded for every form that has a code, so
                            ' each such form costs one content read.
                            Dim file As Byte() = GetData(objFich, session)
                            Dim filepath As String = System.Text.Encoding.Default.GetString(file)

                            ' Titles get the same bracket and line-break treatment as in
                            ' BuildNewScheduleItem, and IDParent receives the resolved code.
                            Dim folderName As String = previewModel.TitleItem.Replace("[", "").Replace("]", "")
                            Dim folderName2 As String = previewModel.TitleItem2.Replace("[", "").Replace("]", "")

                            Dim councilItem As New GED.Council.CouncilSession_Item()
                            councilItem.ObjectId = objFich.ID
                            councilItem.IDParent = idCodeClassModal
                            councilItem.FromClassificationPlan = False
                            folderName = folderName.Replace(vbCrLf, "<br />")
                            folderName2 = folderName2.Replace(vbCrLf, "<br />")
                            councilItem.ItemText = folderName
                            councilItem.ItemText2 = folderName2
                            ' This template flag decides in GenerateScheduleItems whether the form
                            ' takes the place of its section row or becomes a numbered sub-item.
                            councilItem.ReplaceSectionTitleByForm = previewModel.DynamicFormTemplate.ReplaceSectionTitleByForm

                            Dim otherAttachments As ObjetRefList = Nothing
                            ' The flag is true when at least one reference exists in either
                            ' direction from the form.
                            otherAttachments = ObjetRef.GetObjetRefBiDirection(session, objFich.ID)
                            councilItem.HasAttachmentsModeEdit = otherAttachments.Count > 0
                            councilItems.Add(councilItem)
                        End If
                    End If
                Next

                result = councilItems

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDetailSchedule'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllDetailSchedule") & ex.Message, ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Enlève les zéro qui ne servent pas pour les affichages des items d'une session du conseil ou d'un ordre du jour
        ''' </summary>
        ''' <param name="number">Numéro au format 0.1.02.10</param>
        ''' <returns>Numéro au format 0.1.2.10</returns>
        ''' <remarks></remarks>
        Private Function RemoveZerosToNumber(ByVal number As String) As String
            ' Returns the normalised number, or the input unchanged if any step throws.
            Dim result As String = number
            Try
                Dim str As New System.Text.StringBuilder()
                Dim splitNumber() As String = number.Split(New Char() {"."c})
                For Each subNumber As String In splitNumber
                    If Not String.IsNullOrEmpty(subNumber) Then
                        subNumber = subNumber.Trim()
                        ' Non-numeric segments are kept as written. A segment that IsNumeric
                        ' accepts but Long.Parse rejects, such as "1e3", throws, and the whole
                        ' original string is returned.
                        If IsNumeric(subNumber) Then
                            subNumber = Long.Parse(subNumber).ToString()
                        End If
                        If str.Length > 0 Then
                            str.Append(".")
                        End If

                        str.Append(subNumber)
                    End If
                Next

                result = str.ToString()
            Catch ex As Exception

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns the IdCodeClass of the form's template. It returns 0 when there is no link, no
        ''' template, or when the link record does not exist.
        ''' </summary>
        Private Function GetIdCodeClassModal(ByVal fileID As Long, ByVal session As Commun.DAL.DALSession) As Long
            Dim result As Long = 0
            Dim previewModel As GED.Form.DynamicFormLink

            Try
                previewModel = New GED.Facades.Form.DynamicFormLinkFacade().Get(fileID, session)
                If Not previewModel Is Nothing AndAlso Not previewModel.DynamicFormTemplate Is Nothing Then
                    result = previewModel.DynamicFormTemplate.IdCodeClass
                End If
            Catch exRecord As Commun.DAL.RecordInexistantException
                result = 0
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetIdCodeClassModal'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdCodeClassModal") & ex.Message, ex)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Permet de récupérer le data binaire d'un fichier
        ''' </summary>
        ''' <param name="objFichier"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetData(ByVal objFichier As Fichier, ByVal session As Commun.DAL.DALSession) As Byte()
            ' The raw content is read from the database when the current version has a raw-data
            ' ID, and otherwise from disk by the version's unique file name. Any failure is logged
            ' and wrapped.
            Dim result As Byte()
            Try
                ' Récupération du contenu du fichier
                Dim dataFichier As New DataFichier()

                If objFichier.VersionCourrante.IdRawData > 0 Then
                    dataFichier = dataFichier.Get(session, objFichier.VersionCourrante.IdRawData)
                Else
                    dataFichier.Data = AlroToUtils.ReadFileFromDisk(objFichier.VersionCourrante.NomFichierUnique)
                End If

                result = dataFichier.DataToByte()
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetData'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetData") & ex.Message, ex)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Walks the codes under id in depth-first order. For each child code sorted by CodeFormat,
        ''' it adds a section row. A leaf code then receives its forms or a placeholder row, and a
        ''' code with children is recursed into right after its own rows. For example, leaf code 1
        ''' with two forms and code 2 with child 2.1 give 1, 1.1, 1.2, 2, and then the rows of 2.1.
        ''' </summary>
        Private Sub GenerateScheduleItems(ByVal idconvention As Long, ByVal id As Long, ByVal idTopClassification As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef itemsFromForms As SortableBindingList(Of GED.Council.CouncilSession_Item), ByRef newItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByRef hasFormsInSectionWithChilds As Boolean, ByVal parameters As GED.DAL.Parametres)
            Dim itemsCC As CodeClassificationList = GED.CodeClassification.GetEnfantsCodesClassificationList(idconvention, id, objSession, True)
            If itemsCC.Count > 0 Then
                ' Sorting the fetched list in place makes the output follow code order.
                itemsCC.SortList("CodeFormat", System.ComponentModel.ListSortDirection.Ascending)
                Dim codeText As String = String.Empty
                Dim codeText2 As String = String.Empty
                Dim masterSectionCSItems As SortableBindingList(Of GED.Council.CouncilSession_Item)
                Dim hasForm As Boolean
                'Utilisé pour trouver le bon libellé du message none row selon la langue.
                Dim rm As System.Resources.ResourceManager = My.Resources.ResourceGlobal.ResourceManager
                ' lastNumber is the counter used by CalculateNewNumber for sub-items within one
                ' section. It is reset for each code.
                Dim lastNumber As String = String.Empty
                For Each cc As GED.CodeClassification In itemsCC
                    Dim hasChilds As Boolean
                    hasChilds = cc.CodeAvecDesEnfants
                    'Ajout de la section principale
                    Dim infoNewSession As New GED.Council.CouncilSession_Item()
                    ' The remark is appended after a "<br />" and also stored separately, so that
                    ' ApplyHtmlTagForStyle can remove it, style only the title, and then append it
                    ' again.
                    codeText = cc.Titre
                    codeText = codeText.Replace(vbCrLf, "<br />")
                    If String.IsNullOrEmpty(cc.Remarque) Then
                        infoNewSession.ItemText = codeText
                    Else
                        infoNewSession.ItemText = codeText & "<br />" & cc.Remarque.Replace(vbCrLf, "<br />")
                        infoNewSession.Remarque = cc.Remarque
                    End If

                    codeText2 = cc.Titre2
                    codeText2 = codeText2.Replace(vbCrLf, "<br />")
                    If String.IsNullOrEmpty(cc.Remarque2) Then
                        infoNewSession.ItemText2 = codeText2
                    Else
                        infoNewSession.ItemText2 = codeText2 & "<br />" & cc.Remarque2.Replace(vbCrLf, "<br />")
                        infoNewSession.Remarque2 = cc.Remarque2
                    End If
                    infoNewSession.IdTemp = Guid.NewGuid()
                    ' IDParent holds the code's own ID, not its parent's. Form items carry that
                    ' same value, which lets them be matched to this section.
                    infoNewSession.IDParent = cc.ID

                    infoNewSession.NumberLine = cc.Code
                    infoNewSession.IsMasterSection = True
                    infoNewSession.IsNoneRow = False
                    infoNewSession.FromClassificationPlan = True
                    newItems.Add(infoNewSession)
                    lastNumber = String.Empty
                    hasForm = False
                    masterSectionCSItems = New SortableBindingList(Of GED.Council.CouncilSession_Item)()
                    ' Forms are attached only to leaf codes.
                    If Not hasChilds Then
                        For Each detForm As GED.Council.CouncilSession_Item In itemsFromForms
                            If detForm.IDParent = cc.ID Then
                                ' The form is meant to take the place of its section row, so the
                                ' rows already generated for this code are checked first.
                                If detForm.ReplaceSectionTitleByForm Then
                                    'Nouvelle section" titre au lieu de la section
                                    'Rechercher dans l'ordre du jour si la section a déjà  été généré à cause du formulaire
                                    Dim masterSection As New GED.Council.CouncilSession_Item()
                                    Dim idx As Integer
                                    ' A non-replacing master row for this code is the row to
                                    ' replace. A master row that is already a replacing form
                                    ' raises ReplaceMasterSectionByFormException, because two
                                    ' replacing forms are not allowed. A non-master row with this
                                    ' code raises ReplaceMasterSectionException, because a regular
                                    ' form already sits in the section.
                                    For Each sectionCouncilSchedule As GED.Council.CouncilSession_Item In newItems
                                        If sectionCouncilSchedule.IDParent = detForm.IDParent AndAlso sectionCouncilSchedule.IsMasterSection Then
                                            If Not sectionCouncilSchedule.ReplaceSectionTitleByForm Then
                                                'pas une section titre au lieu de la section
                                                masterSection = sectionCouncilSchedule
                                            Else
                                                'section titre au lieu de la section plusieurs formulaires pour la même sectionopm cas
                                                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.ReplaceMasterSectionByFormException(sectionCouncilSchedule.ItemText)
                                            End If
                                        ElseIf sectionCouncilSchedule.IDParent = detForm.IDParent Then
                                            Throw New Commun.DAL.ReplaceMasterSectionException(sectionCouncilSchedule.ItemText)
                                        End If
                                    Next

                                    ' The matched section row is removed, and the form takes its
                                    ' place as a master row numbered with the code itself.
                                    idx = newItems.IndexOf(masterSection)
                                    newItems.RemoveAt(idx)
                                    detForm.IdTemp = Guid.NewGuid()
                                    detForm.NumberLine = cc.Code
                                    detForm.IsMasterSection = True
                                    detForm.IDParent = cc.ID
                                    detForm.IsNoneRow = False
                                    newItems.Add(detForm)
                                    masterSectionCSItems.Add(detForm)
                                    hasForm = True
                                Else
                                    'erreur on ajoute pas deux formulaires dans une même section
                                    For Each sectionCouncilSchedule As GED.Council.CouncilSession_Item In newItems
                                        If sectionCouncilSchedule.IDParent = detForm.IDParent AndAlso sectionCouncilSchedule.ReplaceSectionTitleByForm Then
                                            Throw New Commun.DAL.AddFormInReplacedMasterSectionException(sectionCouncilSchedule.ItemText)
                                        End If
                                    Next
                                    detForm.IdTemp = Guid.NewGuid()
                                    detForm.IsMasterSection = False
                                    detForm.IDParent = cc.ID
                                    detForm.IsNoneRow = False
                                    ' Sub-items are numbered code.counter, for example "3.1" and
                                    ' then "3.2" under code "3". The first NumberLine assignment
                                    ' above is overwritten by this value.
                                    detForm.NumberLine = CalculateNewNumber(lastNumber, detForm, cc.Code, idTopClassification)
                                    newItems.Add(detForm)
                                    masterSectionCSItems.Add(detForm)
                                    hasForm = True
                                End If
                            End If
                        Next
                    Else
                        ' For codes with children, the code only records whether any form is still
                        ' attached to this code. The scan stops once the flag is True, and such
                        ' forms are not added.
                        If Not hasFormsInSectionWithChilds Then
                            For Each detForm As GED.Council.CouncilSession_Item In itemsFromForms
                                If detForm.IDParent = cc.ID AndAlso cc.CodeAvecDesEnfants Then
                                    hasFormsInSectionWithChilds = True
                                    Exit For
                                End If
                            Next
                        End If

                    End If
                    ' A leaf code with no forms gets a placeholder row. Its text is the "NoneRow"
                    ' resource in language 1's culture, or in the current UI culture when no
                    ' language 1 is set, plus language 2 for a bilingual council. An invalid
                    ' culture name throws.
                    If hasForm = False AndAlso Not hasChilds Then
                        infoNewSession = New GED.Council.CouncilSession_Item()

                        infoNewSession.IdTemp = Guid.NewGuid()
                        infoNewSession.NumberLine = cc.Code
                        infoNewSession.IsMasterSection = False
                        infoNewSession.IDParent = cc.ID
                        infoNewSession.IsNoneRow = True
                        'Trouver la bonne langue
                        If Not String.IsNullOrEmpty(parameters.CSP_Language_1) Then
                            Dim Langue1Definie As New System.Globalization.CultureInfo(parameters.CSP_Language_1)
                            infoNewSession.ItemText = rm.GetString("NoneRow", Langue1Definie)
                        Else
                            infoNewSession.ItemText = rm.GetString("NoneRow")
                        End If

                        If parameters.IsBilingualCouncil Then
                            Dim Langue2Definie As New System.Globalization.CultureInfo(parameters.CSP_Language_2)
                            infoNewSession.ItemText2 = rm.GetString("NoneRow", Langue2Definie)
                        End If
                        infoNewSession.FromClassificationPlan = False
                        ' The placeholder is numbered like a sub-item, for example "4.1". The
                        ' cc.Code assigned earlier is kept only when the code is the top
                        ' classification itself.
                        infoNewSession.NumberLine = CalculateNewNumber(lastNumber, infoNewSession, cc.Code, idTopClassification)
                        newItems.Add(infoNewSession)
                    Else
                        ' Forms placed in this section are removed from the shared list, so later
                        ' codes and the check for sections with children no longer see them.
                        For Each detailItems As GED.Council.CouncilSession_Item In masterSectionCSItems
                            itemsFromForms.Remove(detailItems)
                        Next
                    End If

                    ' Recursing only after this code's rows are added keeps children right after
                    ' their parent in the list.
                    If hasChilds Then
                        Me.GenerateScheduleItems(idconvention, cc.ID, idTopClassification, objSession, itemsFromForms, newItems, hasFormsInSectionWithChilds, parameters)
                    End If

                Next

            End If
        End Sub

        ''' <summary>
        ''' Permet de comparer les items déjà insérés des items de type formulaire et des nouveaux items insérés du plans de classification
        ''' </summary>
        ''' <param name="currentItems">Liste des items venant de la DB pour l'ordre du jour</param>
        ''' <param name="newItems">Liste des items nouvellement générés </param>
        ''' <remarks></remarks>
        Private Sub CompareOldAndNewSchedule(ByVal currentItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByVal newItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByVal newItemsToInsert As SortableBindingList(Of GED.Council.CouncilSession_Item), ByVal refreshFormsTitles As Boolean)
            ' Only generated rows tied to an object, meaning forms, take part in the merge.
            ' Section and placeholder rows are never added to an existing agenda, and current rows
            ' whose form no longer appears are kept.
            Dim toDeleteList As New SortableBindingList(Of GED.Council.CouncilSession_Item)()
            For Each newItem As GED.Council.CouncilSession_Item In newItems
                If newItem.ObjectId > 0 Then
                    Dim objFound As Boolean = False
                    For Each currentItem As GED.Council.CouncilSession_Item In currentItems
                        ' The first current row with the same ObjectId is treated as the match.
                        ' Its ReplaceSectionTitleByForm flag always takes the newly generated
                        ' value.
                        If newItem.ObjectId = currentItem.ObjectId Then
                            'trouvé l'objet on va updater avec la version courante devrait toujours juste changer de niveau.
                            objFound = True
                            currentItem.ReplaceSectionTitleByForm = newItem.ReplaceSectionTitleByForm
                            ' A form that moved to another code is reinserted. The generated row
                            ' takes the old row's ID and IdTemp, goes into newItemsToInsert, and
                            ' the old row is queued for removal.
                            If newItem.IDParent <> currentItem.IDParent Then
                                newItem.ID = currentItem.ID
                                newItem.IdTemp = currentItem.IdTemp
                                newItemsToInsert.Add(newItem)
                                toDeleteList.Add(currentItem)
                            Else
                                ' In the same section, only form rows get their titles refreshed,
                                ' and only when refreshFormsTitles is True. Plan rows and
                                ' placeholder rows keep their text.
                                If Not currentItem.FromClassificationPlan AndAlso Not currentItem.IsNoneRow Then
                                    If refreshFormsTitles Then
                                        currentItem.ItemText = newItem.ItemText
                                        currentItem.ItemText2 = newItem.ItemText2
                                    End If
                                End If
                            End If
                            Exit For
                        End If
                    Next

                    ' A form that has no existing row is added as new.
                    If Not objFound Then
                        'Pas trouvé la donnée dans le currentitems donc on l'insère
                        newItemsToInsert.Add(newItem)
                    End If

                End If
            Next

            ' Removal waits until after the loops, so currentItems is not changed while it is
            ' being enumerated.
            For Each oldItem As GED.Council.CouncilSession_Item In toDeleteList
                currentItems.Remove(oldItem)
            Next

        End Sub

        ''' <summary>
        ''' Mehtode qui enlève les balises html afin de ne pas choisir le style
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Private Sub RemoveHtmlTag(ByRef value As String)
            ' Removes the opening and closing tags i, u, b, strong and em, but only in their exact
            ' lowercase form without attributes. For example, "<b>Budget</b>" gives "Budget",
            ' while "<B>" is left alone. The change reaches the caller through ByRef.
            If Not String.IsNullOrEmpty(value) Then
                If value.Contains("<i>") = True Then
                    value = value.Replace("<i>", String.Empty)
                    value = value.Replace("</i>", String.Empty)
                End If
                If value.Contains("<u>") = True Then
                    value = value.Replace("<u>", String.Empty)
                    value = value.Replace("</u>", String.Empty)
                End If
                If value.Contains("<b>") = True Then
                    value = value.Replace("<b>", String.Empty)
                    value = value.Replace("</b>", String.Empty)
                End If
                If value.Contains("<strong>") = True Then
                    value = value.Replace("<strong>", String.Empty)
                    value = value.Replace("</strong>", String.Empty)
                End If
                If value.Contains("<em>") = True Then
                    value = value.Replace("<em>", String.Empty)
                    value = value.Replace("</em>", String.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ajoute les balises Html afin de garder le style demander sauf pour les sections principales d'un formulaire
        ''' Si le titre du formuaulire, on garde les styles du titre.
        ''' </summary>
        ''' <param name="scheduleItems"></param>
        ''' <remarks></remarks>
        Public Sub GenerateHtmlTagForStyle(ByRef scheduleItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByVal params As GED.DAL.Parametres)

            ' Each item's form link is read through a new session opened here, not through the
            ' caller's session. Any lookup error is ignored, and the item is then styled with its
            ' current text.
            For Each detail As GED.Council.CouncilSession_Item In scheduleItems
                Dim objDynamicFormLink As GED.Form.DynamicFormLink = Nothing

                Try
                    Using sessionDB As Commun.DAL.DALSession = Commun.DAL.DALFactory.GetInstance().OpenSession
                        objDynamicFormLink = CType(GEDEntite.DALFactory.GetDAL(sessionDB, "DynamicFormLink"), GED.DAL.Form.IDynamicFormLinkDAL).Get(detail.ObjectId)
                    End Using
                Catch ex As Exception
                End Try

                If Not objDynamicFormLink Is Nothing Then
                    'Correction on module un titre RTF, il faut aller le chercher si cest le cas.
                    If Not String.IsNullOrEmpty(objDynamicFormLink.TitreRTF) Then
                        detail.ItemText = objDynamicFormLink.GetCorrectRTFFormat(objDynamicFormLink.TitreRTF)
                    End If
                    If Not String.IsNullOrEmpty(objDynamicFormLink.TitreRTF2) Then
                        detail.ItemText2 = objDynamicFormLink.GetCorrectRTFFormat(objDynamicFormLink.TitreRTF2)
                    End If
                End If

                ' Language 2 is styled only for a bilingual council and only when its text is not
                ' empty.
                detail.ItemText = Me.ApplyHtmlTagForStyle(detail.ItemText, detail.Remarque, detail, params)
                If params.IsBilingualCouncil AndAlso Not String.IsNullOrEmpty(detail.ItemText2) Then
                    detail.ItemText2 = Me.ApplyHtmlTagForStyle(detail.ItemText2, detail.Remarque2, detail, params)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns the styled text. The rule chosen depends on the row kind: a form acting as a
        ''' section (master row with an object), a plain section (master row without an object), or
        ''' any other row. The remark is always kept outside the style tags.
        ''' </summary>
        Private Function ApplyHtmlTagForStyle(ByVal itemText As String, ByVal remarque As String, ByVal detail As GED.Council.CouncilSession_Item, ByVal params As GED.DAL.Parametres) As String
            Dim remarqueAfter As String = String.Empty
            'Enlever la remarque afin de pouvoir appliquer le style et ensuite la remettre après la remarque.
            If Not String.IsNullOrEmpty(remarque) Then
                ' The remark is removed in both its raw and converted forms. For example,
                ' "Title<br />Note" with remark "Note" becomes "Title<br />", and "Note" is
                ' appended again at the end.
                itemText = itemText.Replace("<br>", "<br />")
                itemText = itemText.Replace(remarque, String.Empty)
                remarqueAfter = remarque.Replace(vbCrLf, "<br />")
                itemText = itemText.Replace(vbCrLf, "<br />")
                itemText = itemText.Replace(remarqueAfter, String.Empty)
            Else
                itemText = itemText.Replace(vbCrLf, "<br />")
            End If

            If detail.IsMasterSection AndAlso detail.ObjectId > 0 Then
                'C'est le titre du formulaire
                'Enlever les balises permettant de garder le style du formulaire sauf pour gras, italique et souligné, et applique le style sélectionné
                'L'expression régulière ne prend pas en considération les tags <sup> et <sub>
                If params.StyleSectionWithFormUnderline OrElse params.StyleSectionWithFormBold OrElse params.StyleSectionWithFormItalic Then
                    ' Runs only when at least one style flag is set. It removes every tag except
                    ' those starting with sup, /sup, sub or /sub. For example,
                    ' "<p><b>X<sup>2</sup></b></p>" gives "X<sup>2</sup>", and the chosen style is
                    ' then applied.
                    itemText = System.Text.RegularExpressions.Regex.Replace(itemText, "<(?!sup|/sup|sub|/sub).*?\>", String.Empty)
                End If
                ' Italic is innermost and bold outermost. With all three flags set, the result is
                ' "<b><u><i>text</i></u></b>".
                If params.StyleSectionWithFormItalic Then
                    itemText = "<i>" & itemText & "</i>"
                End If
                If params.StyleSectionWithFormUnderline Then
                    itemText = "<u>" & itemText & "</u>"
                End If
                If params.StyleSectionWithFormBold Then
                    itemText = "<b>" & itemText & "</b>"
                End If
            ElseIf detail.IsMasterSection AndAlso detail.ObjectId = 0 Then
                'C'est une section principale
                'Enlever les balises SI
                RemoveHtmlTag(itemText)
                If params.StyleSectionItalic Then
                    itemText = "<i>" & itemText & "</i>"
                End If
                If params.StyleSectionUnderline Then
                    itemText = "<u>" & itemText & "</u>"
                End If
                If params.StyleSectionBold Then
                    itemText = "<b>" & itemText & "</b>"
                End If
            Else
                'C'est un sous element
                'Enlever les balises permettant de garder le style de l'item sauf pour gras, italique et souligné, et applique le style sélectionné
                'L'expression régulière ne prend pas en considération les tags <sup> et <sub>
                If params.StyleOtherItemUnderline OrElse params.StyleOtherItemBold OrElse params.StyleOtherItemItalic Then
                    ' Non-section rows get the same removal and wrapping rules as form titles, but
                    ' driven by the "other item" flags.
                    itemText = System.Text.RegularExpressions.Regex.Replace(itemText, "<(?!sup|/sup|sub|/sub).*?\>", String.Empty)
                End If
                If params.StyleOtherItemItalic Then
                    itemText = "<i>" & itemText & "</i>"
                End If
                If params.StyleOtherItemUnderline Then
                    itemText = "<u>" & itemText & "</u>"
                End If
                If params.StyleOtherItemBold Then
                    itemText = "<b>" & itemText & "</b>"
                End If

            End If

            'Remettre la remarque si existe pas
            If Not String.IsNullOrEmpty(remarqueAfter) Then
                ' The remark is appended after any closing tags, for example "<b>Title<br
                ' /></b>Note".
                itemText += remarqueAfter
            End If

            Return itemText
        End Function

        ''' <summary>
        ''' lastNumber is a ByRef counter kept by the caller for each section. Non-master rows get
        ''' code.counter, rows directly under the top code keep their own NumberLine, and master
        ''' rows get the code itself and reset the counter to "0".
        ''' </summary>
        Private Function CalculateNewNumber(ByRef lastNumber As String, ByVal item As GED.Council.CouncilSession_Item, ByVal codeMasterSection As String, ByVal idTopClassification As Long) As String
            Dim newNumber As String = String.Empty


            If Not item.IsMasterSection AndAlso Not item.IDParent = idTopClassification Then
                Try
                    If String.IsNullOrEmpty(lastNumber) Then
                        lastNumber = "0"
                    End If

                    ' An empty counter starts at "0", so the first sub-item of code "5" is "5.1"
                    ' and the counter becomes "1". A counter that cannot be parsed falls back to
                    ' the plain code and stays unchanged.
                    Dim objNumber As Integer = Int32.Parse(lastNumber)
                    objNumber += 1
                    lastNumber = objNumber.ToString()

                    newNumber = codeMasterSection & "." & lastNumber
                Catch ex As Exception
                    newNumber = codeMasterSection
                End Try
            ElseIf Not item.IsMasterSection AndAlso item.IDParent = idTopClassification Then
                'Item de la racine on doit pas avoir de numéro.
                newNumber = item.NumberLine
            ElseIf item.IsMasterSection Then
                ' Resetting here makes the next sub-item under this section start again at .1.
                newNumber = codeMasterSection
                lastNumber = "0"
            End If

            Return newNumber
        End Function
#End Region

    End Class

End Namespace
