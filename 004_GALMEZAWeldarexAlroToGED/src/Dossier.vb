' Models a folder in the document store and runs its persistence, deletion, move and duplication,
' with storage delegated to an IDossierDAL obtained from the shared DAL factory under the name
' "dossier". Save and SaveSharepoint follow one sequence: an optional administrative-unit check
' against the parent, history capture when the ConserverHistoriqueDetaille setting allows it, an
' insert or an update depending on whether ID is positive, then, while m_logEvenement is on, an
' indexing request, an event, and history rows tied to that event's id. Delete removes the subtree
' children first through DeleteObj, collects DAL errors, shields every ancestor of a failed item,
' and then turns the collected errors into a single exception. Deplacer and Dupliquer rework the
' retention calendar, administrative unit and metadata for the destination, save, and then hand
' each child to a per-type command. The two ObtenirBaseDate overrides choose which stored date
' anchors the retention calculations.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports System.Configuration
Imports System.Threading.Tasks
Public Class Dossier
    Inherits GEDObjet
    ''' <summary>
    ''' In-memory lock flag, changed only by Verrouiller and Deverrouiller; neither of them marks
    ''' the object dirty.
    ''' </summary>
    Private m_verrouille As Boolean = False
    Private m_verrouilleLe As DateTime = DateTime.MinValue
    Private m_verrouillePar As String = String.Empty
    ''' <summary>
    ''' Gates the post-save work in Save and SaveSharepoint: the indexing request, the event log and
    ''' the saving of history rows. Deplacer clears it around its own Save so that it can log a
    ''' Deplacer event instead.
    ''' </summary>
    Private m_logEvenement As Boolean = True
    Private m_dateOuverture As DateTime = DateTime.MinValue
    Private m_dateFermeture As DateTime = DateTime.MinValue
    Private m_anneeFinanciere As String = String.Empty
    ''' <summary>
    ''' Colour variant chosen by the constructors from the object type; the setter does not mark the
    ''' object dirty.
    ''' </summary>
    Private m_typeDossier As DossierVirtuelTypes.bl
    ''' <summary>
    ''' Filled on the update path of Save or SaveSharepoint and consumed once the event exists,
    ''' because each History row needs the event id before it is saved.
    ''' </summary>
    Private m_historiqueModifications As HistoryList = Nothing
    ''' <summary>
    ''' Filled on the insert path of Save or SaveSharepoint, and saved the same way as the
    ''' modification list once the creation event has an id.
    ''' </summary>
    Private m_historiqueCreation As HistoryList = Nothing
    Private m_idDossier As String = String.Empty
    Private m_idDrive As String = String.Empty
    Private m_adresse As String = String.Empty
    ''' <summary>
    ''' One logger shared by all instances; it is used only to record DAL failures during a save
    ''' before they are rethrown.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
    Private m_isDriveItem As Boolean = False
    Private m_isOneDriveFolder As Boolean = False
    ''' <summary>
    ''' Only Dossier365 folders check this flag: Deplacer refuses to move them unless it is True,
    ''' and Dupliquer refuses them regardless of it.
    ''' </summary>
    Public Property AllowMovingFolder As Boolean = False

    ''' <summary>
    ''' The default constructor builds a plain folder: type Dossier, colour Jaune, icon "dossier".
    ''' </summary>
    Public Sub New()
        Type = GEDObjetTypes.Dossier
        m_typeDossier = DossierVirtuelTypes.bl.Jaune
        NumeroIcone = "dossier"
    End Sub

    ''' <summary>
    ''' Maps the object type to a colour and icon: Dossier gives Jaune/"dossier", Dossier365 gives
    ''' Bleu/"dossierbleu", and any other type, DossierGID included, falls to Vert/"dossiervert".
    ''' </summary>
    Public Sub New(ByVal typeDossier As GEDObjetTypes)
        Type = typeDossier
        If typeDossier = GEDObjetTypes.Dossier Then
            m_typeDossier = DossierVirtuelTypes.bl.Jaune
            NumeroIcone = "dossier"
        ElseIf typeDossier = GEDObjetTypes.Dossier365 Then
            m_typeDossier = DossierVirtuelTypes.bl.Bleu
            NumeroIcone = "dossierbleu"
        Else
            m_typeDossier = DossierVirtuelTypes.bl.Vert
            NumeroIcone = "dossiervert"
        End If
    End Sub

    Public ReadOnly Property EstVerrouille() As Boolean
        Get
            Return m_verrouille
        End Get
    End Property

    ''' <summary>
    ''' Lock date, kept at day precision.
    ''' </summary>
    Public Property VerrouilleLe() As DateTime
        Get
            Return m_verrouilleLe
        End Get
        Set(value As DateTime)
            ' Only the date part is stored, and the comparison is made against that stored date,
            ' so setting 14:30 and then 09:00 on the same day counts as no change and does not
            ' mark the object dirty a second time.
            If value.Date <> m_verrouilleLe Then
                m_verrouilleLe = value.Date
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property VerrouillePar() As String
        Get
            Return m_verrouillePar
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to an empty string, so assigning
            ' Nothing while the stored value is empty is a no-op and never reaches Trim.
            If value <> m_verrouillePar Then
                ' The stored name is trimmed, and MarkDirty(True) records that a save is needed.
                m_verrouillePar = value.Trim()
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Datefermeture() As DateTime
        Get
            Return m_dateFermeture
        End Get
        Set(value As DateTime)
            ' Like VerrouilleLe, the closing date is kept at day precision. DateTime.MinValue is
            ' the "not set" value that ValiderModificationsDossier and ObtenirBaseDateTransfert
            ' test as Nothing.
            If value.Date <> m_dateFermeture Then
                m_dateFermeture = value.Date
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property AnneeFinanciere() As String
        Get
            Return m_anneeFinanciere
        End Get
        Set(value As String)
            ' The financial year is free text. ObtenirBaseDateTransfert and
            ' ObtenirBaseDateDisposition later read the part after the first hyphen as a year, so
            ' the "N-M" shape matters to those calculations.
            If (value <> m_anneeFinanciere) Then
                m_anneeFinanciere = value.Trim
                MarkDirty(True)
            End If
        End Set
    End Property
    Public Property TypeDossier() As DossierVirtuelTypes.bl
        Get
            Return m_typeDossier
        End Get
        Set(value As DossierVirtuelTypes.bl)
            ' Assigned without MarkDirty, unlike the dated and text properties above.
            m_typeDossier = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only the in-memory flag; nothing in this class persists it.
    ''' </summary>
    Public Sub Verrouiller()
        m_verrouille = True
    End Sub

    Public Sub Deverrouiller()
        m_verrouille = False
    End Sub

    ''' <summary>
    ''' IdDossier, IdDrive, Adresse, IsDriveItem and IsOneDriveFolder change their field only on a
    ''' different value and never call MarkDirty, so changing one of them alone does not flag the
    ''' object for saving.
    ''' </summary>
    Public Property IdDossier() As String
        Get
            Return m_idDossier
        End Get
        Set(ByVal value As String)
            If value <> m_idDossier Then
                m_idDossier = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Together with IdDossier and IsOneDriveFolder, this identifies the remote drive item that
    ''' Delete asks GraphDataManager.DeleteDriveItem to remove for Dossier365 folders.
    ''' </summary>
    Public Property IdDrive() As String
        Get
            Return m_idDrive
        End Get
        Set(ByVal value As String)
            If value <> m_idDrive Then
                m_idDrive = value
            End If
        End Set
    End Property
    Public Property Adresse() As String
        Get
            Return m_adresse
        End Get
        Set(ByVal value As String)
            If value <> m_adresse Then
                m_adresse = value
            End If
        End Set
    End Property
    Public Property IsDriveItem As Boolean
        Get
            Return m_isDriveItem
        End Get
        Set(value As Boolean)
            If value <> m_isDriveItem Then
                m_isDriveItem = value
            End If
        End Set
    End Property
    Public Property IsOneDriveFolder As Boolean
        Get
            Return m_isOneDriveFolder
        End Get
        Set(value As Boolean)
            If value <> m_isOneDriveFolder Then
                m_isOneDriveFolder = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Every static lookup below follows the same pattern: resolve the "dossier" DAL on the
    ''' caller's session, cast it to IDossierDAL and forward the arguments unchanged. The session
    ''' stays owned by the caller.
    ''' </summary>
    Public Shared Function GetDossier(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Dossier
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossier(id)
    End Function
    ''' <summary>
    ''' Looks a folder up by its remote identifier string instead of the numeric ID.
    ''' </summary>
    Public Shared Function GetDossier365(ByVal microsoft365ID As String, ByVal objSession As Commun.DAL.DALSession) As Dossier
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossier365(microsoft365ID)
    End Function
    Public Shared Function GetDossier365Supprimes(ByVal objSession As Commun.DAL.DALSession) As List(Of Dossier)
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossier365Supprimes()
    End Function
    ''' <summary>
    ''' Save and GetDossierParentList use this variant for parent lookups where only the folder's
    ''' basic fields are read.
    ''' </summary>
    Public Shared Function GetDossierSimple(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Dossier
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossierSimple(id)
    End Function

    Public Shared Function GetDossierListByConvention(ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession) As DossierList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossierListByConvention(idConvention)
    End Function
    Public Shared Function GetDossierListByConventionSimple(ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession) As DossierList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossierListByConventionSimple(idConvention)
    End Function

    ''' <summary>
    ''' The three *FolderIdToSearch functions call the same DAL search and differ only in the array
    ''' of type ids passed as idtypeExcluded: this one passes both values, and the two below pass
    ''' one each.
    ''' </summary>
    Public Shared Function GetFolderIdToSearch(ByVal idConvention As Long, searchType As String, valueToSearch As String, metaName As String, ByVal fromFolderId As Long, ByVal objSession As Commun.DAL.DALSession) As Long
        Dim idtypeExcluded = New Integer() {3, 13}
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetFolderIdToSearch(idConvention, searchType, valueToSearch, metaName, fromFolderId, idtypeExcluded)
    End Function

    Public Shared Function GetClassificationFolderIdToSearch(ByVal idConvention As Long, searchType As String, valueToSearch As String, metaName As String, ByVal fromFolderId As Long, ByVal objSession As Commun.DAL.DALSession) As Long
        Dim idtypeExcluded = New Integer() {3}
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetFolderIdToSearch(idConvention, searchType, valueToSearch, metaName, fromFolderId, idtypeExcluded)
    End Function

    Public Shared Function GetIMDFolderIdToSearch(ByVal idConvention As Long, searchType As String, valueToSearch As String, metaName As String, ByVal fromFolderId As Long, ByVal objSession As Commun.DAL.DALSession) As Long
        Dim idtypeExcluded = New Integer() {13}
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetFolderIdToSearch(idConvention, searchType, valueToSearch, metaName, fromFolderId, idtypeExcluded)
    End Function

    Public Shared Function GetListOfFoldersBy(ByVal idConvention As Long, searchType As String, valueToSearch As String, metaName As String, ByVal fromFolderId As Long, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Dossier)
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetListOfFoldersBy(idConvention, searchType, valueToSearch, metaName, fromFolderId)
    End Function

    Public Shared Function GetListOfFoldersByTitle(ByVal idConvention As Long, valueToSearch As String, ByVal fromFolderId As Long, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Dossier)
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetListOfFoldersByTitle(idConvention, valueToSearch, fromFolderId)
    End Function

    Public Shared Function GetIdDossiersList(ByVal idConvention As Long, ByVal searchCriteria As String, ByVal objSession As Commun.DAL.DALSession) As Generic.IList(Of Long)
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetIdDossiersList(idConvention, searchCriteria)
    End Function

    ''' <summary>
    ''' Reparents the given folder under this one and saves it through the normal Save path, so the
    ''' child gets the same validation, history, ACL and event handling as any other save. The child
    ''' takes this folder's current ID.
    ''' </summary>
    Public Sub AddDossierEnfant(ByVal session As Commun.DAL.DALSession, ByVal dos As Dossier)
        dos.IDParent = ID
        dos.Save(session)
    End Sub

    'TO preserve the first inner error here or catch to throw ... 
    Private Function CreateDalDossier(ByVal session As Commun.DAL.DALSession) As DAL.IDossierDAL
        Dim objFactory As Commun.DAL.DALFactory = Commun.GEDEntite.DALFactory
        Dim newObjSession As Commun.DAL.DALSession = session
        If newObjSession Is Nothing Then newObjSession = objFactory.OpenSession

        Try

            Return CType(objFactory.GetDAL(newObjSession, "dossier"), DAL.IDossierDAL)
        Catch ex As Exception
            Throw
        Finally
            If session Is Nothing AndAlso newObjSession IsNot Nothing Then
                newObjSession.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Persists the folder. Validation runs first, so a rejected save writes nothing. The branch on
    ''' ID &gt; 0 decides between update and insert, and the event and history work happens only
    ''' after the row has been written.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        Try
            Dim folderParent As Dossier = Nothing
            ' For DossierGID and Dossier365 folders, and only when the
            ' GetParamIsValidateGIDUnitAdm parameter is on, the folder must share
            ' IdUniteAdministrative with its parent whenever that parent is itself a DossierGID. A
            ' parent of any other type is not checked.
            If Me.Type = GEDObjetTypes.DossierGID OrElse Me.Type = GEDObjetTypes.Dossier365 Then
                If DAL.Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                    If folderParent Is Nothing Then
                        folderParent = GetDossierSimple(IDParent, objSession)
                    End If
                    If folderParent.Type = GEDObjetTypes.DossierGID Then
                        If folderParent.IdUniteAdministrative <> IdUniteAdministrative Then
                            Throw New Commun.DAL.DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                        End If
                    End If
                End If
            End If

            Dim evt As TypeEvenement = TypeEvenement.Ajouter
            ' The DAL is obtained on the caller's session, so the update or insert below runs on
            ' that session.
            Dim dossierDal As DAL.IDossierDAL = CreateDalDossier(objSession)

            ' A positive ID means the folder already exists; zero or a negative value takes the
            ' insert branch, and the insert is expected to assign the ID used by the indexing and
            ' event calls below.
            If Me.ID > 0 Then

                'l'historique detaille est volumineux, juste pour verifier Les bugs '
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The string comparison with Nothing also matches an empty value, so an absent
                    ' or empty ConserverHistoriqueDetaille setting keeps history, as does exactly
                    ' "TRUE". Any other text, "true" included, skips history.
                    ' ValiderModificationsObjet must run first because ValiderModificationsDossier
                    ' appends to the list it returns.
                    m_historiqueModifications = ValiderModificationsObjet(Me)
                    ValiderModificationsDossier(objSession)
                End If
                dossierDal.UpdateDossier(Me)
                evt = TypeEvenement.Modifier
            Else
                'l'historique detaille est volumineux, juste pour verifier Les bugs '
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

                    ' Creation history follows the same order: the base list is built first, then
                    ' ConserverHistoriqueCreationDossier appends the folder-specific entries to
                    ' it.
                    m_historiqueCreation = ConserverHistoriqueCreation(Me)
                    ConserverHistoriqueCreationDossier(objSession)
                End If
                dossierDal.InsertDossier(Me)
                ' Standard ACLs are created only on insert, after InsertDossier, and are derived
                ' from the parent object loaded by IDParent. A move instead updates the existing
                ' ACL's parent SID in Deplacer.
                Commun.ACL.DACLManager.GetInstance().CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
            End If
            If m_logEvenement Then
                ' The indexing request uses the folder's current convention. Deplacer turns
                ' m_logEvenement off and sends its own request for the destination convention.
                Dim evtNewFolder = New Command.SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
                evtNewFolder.Executer()
                Dim evenement As Evenement = GestionnaireEvenements.LoguerEvenement(evt, Me.Id, GEDEntiteTypes.Dossier, Me.Titre, objSession)
                ' IdCreatedEvent is kept on the object so that Dupliquer can attach the copied
                ' metadata set to the creation event of the new folder.
                Me.IdCreatedEvent = evenement.IdEvenement
                If evt = TypeEvenement.Modifier Then
                    If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                        ' Each History row gets the event id just logged before it is saved, which
                        ' links every recorded field change to this save's event.
                        For Each hist As History In Me.m_historiqueModifications
                            hist.IdEvenement = Me.IdCreatedEvent
                            hist.Save(objSession)
                        Next
                    End If
                Else
                    If evt = TypeEvenement.Ajouter Then
                        If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                            For Each hist As History In Me.m_historiqueCreation
                                hist.IdEvenement = Me.IdCreatedEvent
                                hist.Save(objSession)
                            Next
                        End If
                    End If
                End If

            End If
        Catch ex As Commun.DAL.DALException
            ' Only DAL exceptions are logged here, with the folder ID, and then rethrown
            ' unchanged. Other exceptions pass through without logging.
            m_logger.Error("Error in sub save : Folder ID=" + Me.ID.ToString(), ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as Save, except that an insert is logged as TransfertSharePoint rather than
    ''' Ajouter. An update is still logged as Modifier. This method is not an override, so it runs
    ''' only when called directly.
    ''' </summary>
    Public Sub SaveSharepoint(ByVal objSession As Commun.DAL.DALSession)
        Try
            Dim folderParent As Dossier = Nothing
            If Me.Type = GEDObjetTypes.DossierGID OrElse Me.Type = GEDObjetTypes.Dossier365 Then
                If DAL.Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                    If folderParent Is Nothing Then
                        folderParent = GetDossierSimple(IDParent, objSession)
                    End If
                    If folderParent.Type = GEDObjetTypes.DossierGID Then
                        If folderParent.IdUniteAdministrative <> IdUniteAdministrative Then
                            Throw New Commun.DAL.DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                        End If
                    End If
                End If
            End If

            ' The initial event type decides which history list is saved at the end: the update
            ' branch switches it to Modifier, and the insert branch keeps TransfertSharePoint,
            ' which is the case the creation-history loop below checks for.
            Dim evt As TypeEvenement = TypeEvenement.TransfertSharePoint
            Dim dossierDal As DAL.IDossierDAL = CreateDalDossier(objSession)

            If Me.ID > 0 Then

                'l'historique detaille est volumineux, juste pour verifier Les bugs '
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    m_historiqueModifications = ValiderModificationsObjet(Me)
                    ValiderModificationsDossier(objSession)
                End If
                dossierDal.UpdateDossier(Me)
                evt = TypeEvenement.Modifier
            Else
                'l'historique detaille est volumineux, juste pour verifier Les bugs '
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

                    m_historiqueCreation = ConserverHistoriqueCreation(Me)
                    ConserverHistoriqueCreationDossier(objSession)
                End If
                dossierDal.InsertDossier(Me)
                Commun.ACL.DACLManager.GetInstance().CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
            End If
            If m_logEvenement Then
                Dim evtNewFolder = New Command.SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
                evtNewFolder.Executer()
                Dim evenement As Evenement = GestionnaireEvenements.LoguerEvenement(evt, Me.Id, GEDEntiteTypes.Dossier, Me.Titre, objSession)
                Me.IdCreatedEvent = evenement.IdEvenement
                If evt = TypeEvenement.Modifier Then
                    If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                        For Each hist As History In Me.m_historiqueModifications
                            hist.IdEvenement = Me.IdCreatedEvent
                            hist.Save(objSession)
                        Next
                    End If
                Else
                    If evt = TypeEvenement.TransfertSharePoint Then
                        If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                            For Each hist As History In Me.m_historiqueCreation
                                hist.IdEvenement = Me.IdCreatedEvent
                                hist.Save(objSession)
                            Next
                        End If
                    End If
                End If

            End If
        Catch ex As Commun.DAL.DALException
            m_logger.Error("Error in sub saveSharepoint : Folder ID=" + Me.ID.ToString(), ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Deletes this folder and its whole subtree. DeleteObj fills three parallel lists: DAL errors,
    ''' the ids they belong to (added in the same order, so index n of one matches index n of the
    ''' other), and the ancestor ids that must be kept. The checks below then decide which single
    ''' exception, if any, reaches the caller.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        Dim listOfException As New List(Of Commun.DAL.DALException)
        Dim listIDHaveException As New List(Of Long)
        Dim listIDNotDelete As New List(Of Long)
        Dim indexResult As Integer
        Dim conv As Convention
        Try
            ' A DossierGID whose ID appears in the convention's comma-separated HideIMDFolderGM
            ' parameter cannot be deleted. The match is an exact text comparison of each piece:
            ' with "12,45", ID 45 is rejected and ID 4 is not.
            If Me.Type = GEDObjetTypes.DossierGID Then
                conv = Convention.GetConvention(Me.IdConvention, objSession)
                ' Ajoute l'appel a une verification si l'ID a delete fait partie des valeurs separé par une virgule dans la table des parametres 
                If conv IsNot Nothing Then
                    If conv.Params.HideIMDFolderGM.Split(Char.Parse(",")).Contains(CStr(Me.ID)) Then
                        Throw New Commun.DAL.DeleteIMDFolderFromParametersException(Commun.DAL.DALException.GetErrorMessage("DeleteIMDFolderFromParametersException"))
                    End If
                End If
            End If
            Try
                ' For Dossier365, deletion of the remote drive item is started on a background
                ' task under a client for the creating user (CreerPar) and is not awaited. Any
                ' exception raised while preparing it is caught and ignored, so the local deletion
                ' below proceeds in every case.
                If Me.Type = GEDObjetTypes.Dossier365 Then
                    Dim dataManager As New GraphDataManager
                    Dim userGraphClient As GraphAPIClient = dataManager.GetUserGraphClient(CreerPar)
                    System.Threading.Tasks.Task.Run(Async Function()
                                 Return Await dataManager.DeleteDriveItem(userGraphClient, IdDrive, IdDossier, IsOneDriveFolder).ConfigureAwait(False)
                             End Function)
                End If
            Catch deleteOneDriveEx As Exception

            End Try
            'Try to delete 
            DeleteObj(objSession, Me, listOfException, listIDHaveException, listIDNotDelete)

            'Verify if the folder wrapper to delete have not any propagated exception
            For Each exceptionID As Long In listIDHaveException
                ' If this folder itself recorded an error, its own exception is rethrown.
                ' indexResult starts at 0 and advances in step with listIDHaveException, so it
                ' points at the matching entry in listOfException.
                If exceptionID = Me.ID Then
                    Throw listOfException(indexResult)
                End If
                indexResult = indexResult + 1
            Next

            'Verify if the folder wrapper to delete have not any Max Obj Suppr exception
            For Each DELException As Commun.DAL.DALException In listOfException
                ' A MaxObjSupprException anywhere in the subtree takes precedence over the
                ' combined message and is rethrown as it is.
                If TypeOf DELException Is Commun.DAL.MaxObjSupprException Then
                    Throw DELException
                End If
            Next

            'reinit the result
            indexResult = 0
            ' All remaining errors are combined into one ChildrenErrorException, one line per
            ' failure in the form "#<id> -> <message>", separated by CRLF. Example: failures on
            ' ids 7 and 9 give two lines, "#7 -> ..." and "#9 -> ...".
            If listOfException.Count > 0 Then
                Dim messageSB As New System.Text.StringBuilder

                For Each DELException As Commun.DAL.DALException In listOfException
                    If messageSB.Length > 0 Then
                        messageSB.Append(vbCrLf)
                    End If
                    messageSB.Append("#" & listIDHaveException(indexResult).ToString & " -> " & DELException.Message)
                    indexResult = indexResult + 1
                Next

                If messageSB.Length > 0 Then
                    Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.ChildrenErrorException(messageSB.ToString)
                End If
            End If
        Catch exObjException As Commun.DAL.DALException
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Recursive, children-first deletion. Folder types (Dossier, DossierGID, Dossier365) recurse
    ''' into their children before deleting themselves, so by the time a folder is reached, any
    ''' failure below it has already put the folder's id into listIDNotDelete.
    ''' </summary>
    Private Sub DeleteObj(ByRef objSession As Commun.DAL.DALSession, ByVal obj As GEDObjet, ByRef listOfException As List(Of Commun.DAL.DALException),
                          ByRef listIDHaveException As List(Of Long), ByRef listIDNotDelete As List(Of Long))
        Dim haveException As Boolean = False
        Try
            'delete les enfant d'abord
            If obj.Type = GEDObjetTypes.Dossier OrElse obj.Type = GEDObjetTypes.DossierGID OrElse obj.Type = GEDObjetTypes.Dossier365 Then
                Dim listEnfant As ParentListe = ObjetSysteme.GetEnfantListe(obj.Id, objSession)
                For Each objS As ObjetSysteme In listEnfant
                    ' Each child inherits the AlrotoPrincipal of the object being deleted before
                    ' its own recursive call.
                    objS.AlrotoPrincipal = obj.AlrotoPrincipal
                    DeleteObj(objSession, objS, listOfException, listIDHaveException, listIDNotDelete)
                Next
            End If
            'delete the current object if it is not in list of ID not delete
            If listIDNotDelete.IndexOf(obj.Id) = -1 Then
                If obj.Type = GEDObjetTypes.Dossier OrElse obj.Type = GEDObjetTypes.DossierGID OrElse obj.Type = GEDObjetTypes.Dossier365 Then
                    ' A deleted folder gets a removal request from the index of its convention and
                    ' a Supprimer event. Any other object type is handled by
                    ' GEDObjet.DeleteObject.
                    Dim dal As DAL.IDossierDAL = CreateDalDossier(objSession)
                    dal.DeleteDossier(obj)
                    Dim removalCmd = New Command.SendObjectRemovalCommand(obj.ID, obj.IdConvention, objSession)
                    removalCmd.Executer()
                    GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.Id, GEDEntiteTypes.Dossier, obj.Titre, objSession)
                Else
                    GEDObjet.DeleteObject(objSession, obj)
                End If
            End If
        Catch daoEx As Commun.DAL.DALException
            haveException = True
            listOfException.Add(daoEx)
            listIDHaveException.Add(obj.Id)
        Catch ex As Exception
            haveException = True
        End Try
        If haveException Then
            ' Every ancestor of the failed object, walked up from its parent through
            ' GetDossierParentList, is added once to listIDNotDelete. Deleting one of them would
            ' remove a folder that still has content.
            If obj.IDParent > 0 Then
                Dim result As DossierList = GetDossierParentList(obj.IDParent, objSession)
                For Each objP In result
                    If listIDNotDelete.IndexOf(objP.ID) = -1 Then
                        listIDNotDelete.Add(objP.ID)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects, for the folder identified by folderID, its retention calendar and the metadata a
    ''' new object of objType would inherit from it, and hands both back through the ByRef
    ''' arguments.
    ''' </summary>
    Public Function GetInfoParentFolder(ByVal folderID As Integer, ByVal objSession As Commun.DAL.DALSession, ByVal objType As GEDObjetTypes, ByRef objMetadataInstanceList As InstanceMetadonneeList, ByRef calenderClone As Calendrier) As Integer
        Dim parentFolder As Dossier = GetDossier(folderID, objSession)
        calenderClone = Nothing

        ' The calendar is cloned unless the folder's title is "root"; for the root, the caller
        ' receives the same Calendrier instance, not a copy.
        If parentFolder.Titre <> "root" Then
            calenderClone = CType(parentFolder.CalendrierConservation.Clone, Calendrier)
        Else
            calenderClone = parentFolder.CalendrierConservation
        End If

        ' The parent's inherited metadata instances are loaded first, and GetModelCreationAutoList
        ' then works on that same list for objType.
        objMetadataInstanceList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, parentFolder.ID, objType)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, objType, objMetadataInstanceList)
    End Function


    ''' <summary>
    ''' Opens a session of its own, disposed by Using, so this read runs outside any session or
    ''' transaction the caller is holding.
    ''' </summary>
    Public Function GetDossierEnfantListe() As DossierList
        Dim lstDossier As New DossierList
        Dim objSession As Commun.DAL.DALSession = Commun.GEDEntite.DALFactory.OpenSession
        Using objSession
            lstDossier = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetDossierEnfantList(Me.ID)
        End Using
        Return lstDossier
    End Function
    ''' <summary>
    ''' Lists every child object, not only sub-folders, on a separate session of its own. Deplacer
    ''' and Dupliquer walk this list to process each child by type.
    ''' </summary>
    Public Function GetContenuDossierListe() As ObjetEnfantDossierlist
        Dim lstObjets As New ObjetEnfantDossierlist
        Dim objSession As Commun.DAL.DALSession = Commun.GEDEntite.DALFactory.OpenSession
        Using objSession
            lstObjets = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "dossier"), DAL.IDossierDAL).GetObjetEnfantList(Me.ID)
        End Using
        Return lstObjets
    End Function
    ''' <summary>
    ''' Validations des modifications effectuées sur un dossier et 
    ''' Création des objet historique en cas de besoin
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <remarks></remarks>
    Private Sub ValiderModificationsDossier(ByVal objSession As Commun.DAL.DALSession)

        ' Reloads the stored folder to compare against. Only DossierGID and Dossier365 folders are
        ' compared, and only the opening date, closing date and financial year produce entries.
        Dim currentFolder As Dossier = GetDossier(Me.ID, objSession)
        If Me.Type = GEDObjetTypes.DossierGID OrElse Me.Type = GEDObjetTypes.Dossier365 Then
            If Me.DateOuverture <> currentFolder.DateOuverture Then
                Dim hist As New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                ' An unset date (Nothing, which is DateTime.MinValue for a DateTime) is recorded
                ' as the "NA" resource text; any other date is recorded as yyyy-MM-dd. Each entry
                ' holds the new value and a localized column title.
                If Me.DateOuverture = Nothing Then
                    hist.ColumnValue = My.Resources.Dossier.ResourceManager.GetString("NA")
                Else
                    hist.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
                End If
                hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("DateOuverture")
                ' Appends to the list built just before by ValiderModificationsObjet in Save, so
                ' that list must not be Nothing when this runs.
                Me.m_historiqueModifications.Add(hist)
            End If
            If Me.Datefermeture <> currentFolder.Datefermeture Then
                Dim hist As New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                If Me.Datefermeture = Nothing Then
                    hist.ColumnValue = My.Resources.Dossier.ResourceManager.GetString("NA")
                Else
                    hist.ColumnValue = Me.Datefermeture.ToString("yyyy-MM-dd")
                End If
                hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("DateFermeture")
                Me.m_historiqueModifications.Add(hist)
            End If
            If Me.AnneeFinanciere <> currentFolder.AnneeFinanciere Then
                Dim hist As New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnValue = Me.AnneeFinanciere.ToString()
                hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("AnneeFinanciere")
                Me.m_historiqueModifications.Add(hist)
            End If

        End If
    End Sub


    ''' <summary>
    ''' On creation, all three dated fields are recorded unconditionally for DossierGID and
    ''' Dossier365, with no comparison, because no stored version exists yet. The same NA and
    ''' yyyy-MM-dd rules apply as in ValiderModificationsDossier.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationDossier(ByVal objSession As Commun.DAL.DALSession)

        If Me.Type = GEDObjetTypes.DossierGID OrElse Me.Type = GEDObjetTypes.Dossier365 Then

            Dim hist As New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.DateOuverture = Nothing Then
                hist.ColumnValue = My.Resources.Dossier.ResourceManager.GetString("NA")
            Else
                hist.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
            End If

            hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("DateOuverture")
            Me.m_historiqueCreation.Add(hist)

            ' A fresh History object is created for each field; reusing the previous instance
            ' would make all three list entries the same object.
            hist = New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.Datefermeture = Nothing Then
                hist.ColumnValue = My.Resources.Dossier.ResourceManager.GetString("NA")
            Else
                hist.ColumnValue = Me.Datefermeture.ToString("yyyy-MM-dd")
            End If

            hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("DateFermeture")
            Me.m_historiqueCreation.Add(hist)

            hist = New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnValue = Me.AnneeFinanciere.ToString()

            hist.ColumnTitle = My.Resources.Dossier.ResourceManager.GetString("AnneeFinanciere")
            Me.m_historiqueCreation.Add(hist)
        End If
    End Sub


    ''' <summary>
    ''' Reports whether an object lies under the CspFormsID folder of this folder's convention. It
    ''' checks the chain of the object's parent and above, not the object itself, except that when
    ''' byDosDestination is True, the object being the forms folder also counts.
    ''' </summary>
    Private Function IsInFormsFolder(ByVal idObjet As Long, Optional ByVal byDosDestination As Boolean = False) As Boolean
        Dim result As Boolean = False
        ' Uses a session of its own, always disposed in Finally. Any failure, such as an object
        ' that cannot be loaded, is swallowed and treated as "not in forms", returning False.
        Dim objSession As Commun.DAL.DALSession = Commun.GEDEntite.DALFactory.OpenSession
        Try
            Dim obj As GEDObjet = ObjetSysteme.GetObjetSimple(idObjet, objSession)
            Dim parametres = DAL.Parametres.GetParameters(objSession, Me.IdConvention)

            Dim idFolder As Long = parametres.CspFormsID
            Dim lstParent As DossierList = GetDossierParentList(obj.IDParent, objSession)
            'if select dos dest and paste into dos dest
            If byDosDestination AndAlso idFolder = idObjet Then
                result = True
                Return result
            End If
            For Each folder As Dossier In lstParent
                If folder.ID = idFolder Then
                    result = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            'Not in forms
        Finally
            If objSession IsNot Nothing Then
                objSession.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the chain of ancestors starting at idParent itself, nearest first, up to the folder
    ''' whose IDParent is 0. Example: for B inside A inside R with R's parent 0,
    ''' GetDossierParentList(A) gives [A, R]. If a lookup returns Nothing, that Nothing is added and
    ''' the walk stops.
    ''' </summary>
    Private Function GetDossierParentList(ByVal idParent As Long, ByVal objSession As Commun.DAL.DALSession) As DossierList
        Dim listDossier As DossierList = New DossierList
        While idParent <> 0
            Dim dossier As Dossier = GetDossierSimple(idParent, objSession)
            listDossier.Add(dossier)
            If dossier IsNot Nothing Then
                idParent = dossier.IDParent
            Else
                idParent = 0
            End If
        End While
        Return listDossier
    End Function

    ''' <summary>
    ''' Chooses the date from which the transfer delay is counted. For DossierGID and Dossier365 the
    ''' choice comes from convention parameters, unless the folder's retention rule has
    ''' ApplyParamRulerCalDates set, in which case the rule's own settings win. All other types
    ''' defer to the base class.
    ''' </summary>
    Public Overrides Function ObtenirBaseDateTransfert(ByVal params As DAL.Parametres, ByVal validAtoINA As Boolean) As DateTime

        If Me.Type = GEDObjettypes.DossierGID Then
            Dim calCalDate As parametresdateValidationDossierPhysique = params.CalCalDatPhyASA
            Dim calCalDatPhySAI As parametresdateValidationDossierPhysique = params.CalCalDatPhySAI
            If Me.CalendrierConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                calCalDate = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhyASA
                calCalDatPhySAI = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhySAI
            End If
            ' When validAtoINA is set, the disposition basis is the closing date and no closing
            ' date exists, MinValue is returned at once, before the ASA choice is even looked at.
            If validAtoINA AndAlso calCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture AndAlso Me.Datefermeture = Nothing Then
                Return DateTime.MinValue
            End If
            Select Case calCalDate
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    Dim date1 As DateTime = DateTime.MinValue
                    Try
                        ' The text after the first hyphen is parsed as the year, and the month
                        ' comes from CalMoisDebutAnnneeFinanciere. Example: "N-M" with month 4
                        ' gives April 1 of year M. Without a hyphen, IndexOf returns -1, so the
                        ' whole string is parsed. Unparsable text or an invalid month leaves date1
                        ' at MinValue.
                        Dim year As Integer = Integer.Parse(Me.AnneeFinanciere.Substring(Me.AnneeFinanciere.IndexOf("-") + 1))
                        Dim mois As Integer = CInt(params.CalMoisDebutAnnneeFinanciere)

                        date1 = New Date(year, mois, 1)
                    Catch ex As Exception
                    End Try
                    Return date1
                Case parametresdateValidationDossierPhysique.DateFermeture
                    Return Me.Datefermeture
                Case parametresdateValidationDossierPhysique.DateOuverture
                    Return Me.DateOuverture
                Case Else
                    ' Any other parameter value stops the calculation with an ApplicationException
                    ' that names the value it received.
                    Throw New ApplicationException("parametre non supporte, CalCalDatPhyASA = " & CStr(calCalDate))
            End Select

        ElseIf Me.Type = GEDObjettypes.Dossier365 Then
            ' Dossier365 folders have no opening or closing dates to use here, so their basis is
            ' either the creation or the last-modification timestamp.
            Dim calCalDate As ParametresDateValidationTypes = params.CalCalDatObj365ASA
            If Me.CalendrierConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                calCalDate = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatObj365ASA
            End If
            Select Case calCalDate
                Case ParametresDateValidationTypes.DateDeCreation
                    Return Me.CreerLe
                Case ParametresDateValidationTypes.DateDeModification
                    Return Me.ModifieLe
                Case Else
                    Throw New ApplicationException("parametre non supporte, calCalDate365ASA = " & CStr(calCalDate))
            End Select
        End If
        Return MyBase.ObtenirBaseDateTransfert(params, validAtoINA)

    End Function

    ''' <summary>
    ''' Mirrors ObtenirBaseDateTransfert but reads the SAI settings (CalCalDatPhySAI,
    ''' CalCalDatObj365SAI) that govern disposition. It has no early MinValue exit.
    ''' </summary>
    Public Overrides Function ObtenirBaseDateDisposition(ByVal params As DAL.Parametres) As DateTime
        If Me.Type = GEDObjettypes.DossierGID Then

            Dim calCalDate As parametresdateValidationDossierPhysique = params.CalCalDatPhySAI
            If Me.CalendrierConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                calCalDate = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhySAI
            End If

            Select Case calCalDate
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    Dim date1 As DateTime = DateTime.MinValue
                    Try
                        ' Same financial-year rule as in ObtenirBaseDateTransfert: the year comes
                        ' after the first hyphen, the month from the parameter, and any failure
                        ' yields MinValue.
                        Dim year As Integer = Integer.Parse(Me.AnneeFinanciere.Substring(Me.AnneeFinanciere.IndexOf("-") + 1))
                        Dim mois As Integer = CInt(params.CalMoisDebutAnnneeFinanciere)

                        date1 = New Date(year, mois, 1)
                    Catch ex As Exception
                    End Try
                    Return date1
                Case parametresdateValidationDossierPhysique.DateFermeture
                    Return Me.Datefermeture
                Case parametresdateValidationDossierPhysique.DateOuverture
                    Return Me.DateOuverture
                Case Else
                    Throw New ApplicationException("parametre non supporte, CalCalDatPhySAI = " & CStr(calCalDate))
            End Select
        ElseIf Me.Type = GEDObjettypes.Dossier365 Then

            Dim calCalDate As ParametresDateValidationTypes = params.CalCalDatObj365SAI
            If Me.CalendrierConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                calCalDate = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatObj365SAI
            End If
            Select Case calCalDate
                Case ParametresDateValidationTypes.DateDeCreation
                    Return Me.CreerLe
                Case ParametresDateValidationTypes.DateDeModification
                    Return Me.ModifieLe
                Case Else
                    Throw New ApplicationException("parametre non supporte, calCalDDate365SAI = " & CStr(calCalDate))
            End Select

        End If
    End Function

    ''' <summary>
    ''' Moves this folder under dosDestinationID. The order of steps matters: guards first, then the
    ''' calendar and administrative-unit adjustments, one Save with logging off, then the old
    ''' parent's content dates, the Deplacer event, a metadata merge, ACL reparenting, reindexing,
    ''' and finally a per-child move command.
    ''' </summary>
    Public Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)
        If Me.Type = GEDObjettypes.Dossier365 AndAlso (Not AllowMovingFolder) Then
            Throw New System.Exception("Ne pas deplacer les dossiers 365")
        End If
        ChkArguments(dosDestinationID, usager, objSession)
        ' The old parent is remembered so that its content dates can be refreshed after the save.
        Dim ParentId As Long = Me.IDParent
        Me.IDParent = dosDestinationID
        Dim objDAL As DAL.IObjetDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL)
        Dim objDosDestination As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)

        ' The convention change is written through the Objet DAL, but Me.IdConvention keeps the
        ' old value in memory. The later comparisons with the destination's convention, and the
        ' removal request from the old index, depend on that.
        If Me.IdConvention <> objDosDestination.IdConvention Then
            objDAL.UpdateIdConvention(objDosDestination.IdConvention, Me.ID)
        End If
        ' Within one convention, an object inside the forms folder may be moved only into the
        ' forms folder or somewhere below it. Save has not run yet, so lookups by ID still see the
        ' previously saved parent.
        If Me.IdConvention = objDosDestination.IdConvention AndAlso IsInFormsFolder(Me.ID) AndAlso Not IsInFormsFolder(dosDestinationID, True) Then
            Throw New Commun.DAL.DynamicFormClipboardException(Commun.DAL.DALException.GetErrorMessage("DynamicFormClipboardException"))
        End If
        ' The calendar state and dates are captured before ObtenirClassificationPaste replaces the
        ' calendar, so they can be put back afterwards.
        Dim calendarEtatForAll As EtatsCalendrier = Me.CalendrierConservation.Etat
        Dim calendarDateTransf As DateTime = Me.CalendrierConservation.DateTransfert
        Dim calendarDateDest As DateTime = Me.CalendrierConservation.DateDestruction
        Dim calendarDateDispo As DateTime = Me.CalendrierConservation.DateDisposition
        Dim calendarExTypes As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire
        Dim actionDone As Integer

        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objDosDestination, objSession, actionDone)
        ' The original transfer, destruction and disposition dates are restored only if the
        ' original calendar state was not Aucun.
        If calendarEtatForAll <> EtatsCalendrier.Aucun Then
            Me.CalendrierConservation.DateTransfert = calendarDateTransf
            Me.CalendrierConservation.DateDestruction = calendarDateDest
            Me.CalendrierConservation.DateDisposition = calendarDateDispo
        End If

        If Me.Type = GEDObjetTypes.DossierGID OrElse Me.Type = GEDObjettypes.Dossier365 Then
            If Me.IdConvention <> objDosDestination.IdConvention Then
                ' When crossing conventions, the administrative unit is recomputed for the
                ' destination and the original calendar state is put back.
                Me.IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, objDosDestination, usager, objSession)
                Me.CalendrierConservation.Etat = calendarEtatForAll
            End If
            ' When ObtenirClassificationPaste reports GroupeTitre or AucunGroupe, the
            ' classification code is set to the full code, when one exists, and the sequence
            ' number and the three subdivision ids are cleared.
            If actionDone = AttributsClassification.GroupeTitre OrElse actionDone = AttributsClassification.AucunGroupe Then
                If Me.CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                    Me.CalendrierConservation.CalendrierCodeClassification.Code = Me.CalendrierConservation.CalendrierCodeClassComplet
                End If

                Me.CalendrierConservation.NumeroSequence = String.Empty
                Me.CalendrierConservation.IDSubdivisionNominative = 0
                Me.CalendrierConservation.IDSubdivisionUniforme = 0
                Me.CalendrierConservation.IDSubdivisionSpecifique = 0
            End If
            Dim UniteAdmGroupeCtxt = New UniteAdmGroupeContexte(objSession)
            Dim unitAdmGroupList As UniteAdmGroupeList = UniteAdmGroupeCtxt.ObtenirListeAdmGroupeSelon(Me.CalendrierConservation.CalendrierRegleConservation.ID)
            ' The original exemplar type is kept if the new retention rule has no group of
            ' administrative units, or if this folder's unit is not in the first group returned.
            ' Otherwise the value chosen by ObtenirClassificationPaste stays.
            If unitAdmGroupList.Count = 0 Then
                Me.CalendrierConservation.TypeExemplaire = calendarExTypes
            Else
                Dim admUnitsList As List(Of Long) = UniteAdmGroupeCtxt.GetAdmUnitsListByIdGroupe(unitAdmGroupList.Item(0).IdUniteAdmGroupe)
                Dim isAdmInList As Boolean = False
                For Each admUnitId As Long In admUnitsList
                    If Me.IdUniteAdministrative = admUnitId Then
                        isAdmInList = True
                        Exit For
                    End If
                Next
                If Not isAdmInList Then
                    Me.CalendrierConservation.TypeExemplaire = calendarExTypes
                End If
            End If
        End If
        ' Logging is turned off so that Save neither indexes under the old convention nor logs a
        ' Modifier event. The Finally block turns it back on even if Save throws.
        Me.m_logEvenement = False
        Try
            Me.Save(objSession)
        Finally
            Me.m_logEvenement = True
        End Try
        If ParentId <> 0 Then
            ' The old parent's content dates are refreshed with the current time and the name of
            ' the current thread principal.
            objDAL.UpdateContentDatesOfParent(ParentId, Nothing, String.Empty, DateTime.Now, Threading.Thread.CurrentPrincipal.Identity.Name)
        End If
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, Me.Id, GEDEntiteTypes.Dossier, Me.Titre, objSession)

        Dim instMetaList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)

        Dim instMetaListFolder As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, MyBase.Type)

        ModeleMetadonneeList.GetModelCreationAutoList(objSession, MyBase.Type, instMetaListFolder)

        ' Metadata merge: the folder's own instances are kept, and each instance inherited from
        ' the destination or auto-created is added only if no existing instance has the same name,
        ' ignoring case. Example: existing "Auteur", incoming "auteur" and "Projet", so only
        ' "Projet" is added.
        If instMetaListFolder.Count > 0 Then
            Dim listNameMeta As Generic.List(Of String) = New Generic.List(Of String)
            For Each ins As InstanceMetadonnee In instMetaList
                listNameMeta.Add(ins.Nom.ToLower())
            Next

            For Each crea As InstanceMetadonnee In instMetaListFolder
                Dim index As Integer = listNameMeta.IndexOf(crea.Nom.ToLower())
                If index = -1 Then 'Not found
                    instMetaList.Add(crea)
                End If
            Next
        End If

        instMetaList.SaveListAsMetadataSet(objSession, Me.ID)
        Dim dMgr As DACLManager = DACLManager.GetInstance
        ' The existing ACL, if any, now points to the destination's SID as its parent; no new ACL
        ' is created on a move.
        Dim acl = dMgr.GetACL(GetSID)
        If acl IsNot Nothing Then
            acl.SIDParent = objDosDestination.Getsid
            dMgr.UpdateACL(objSession, acl)
        End If
        'Autoindexation
        Dim indexCmd = New Command.SendIndexingRequestCommand(Me.ID, objDosDestination.IdConvention, objSession)
        indexCmd.Executer()

        ' After a convention change, the folder is indexed under the new convention and removed
        ' from the old index.
        If Me.IdConvention <> objDosDestination.IdConvention Then
            Dim removalCmd = New Command.SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            removalCmd.Executer()
        End If

        Dim objCommand As Commun.Command.AbstractCommand = Nothing
        Dim objContenu As ObjetEnfantDossierlist = Me.GetContenuDossierListe
        ' Each child is moved by a per-type command that targets this folder, so the same
        ' adjustments are applied further down the tree. A FicheDescriptive child throws at once,
        ' after this folder and earlier children have already been processed. Types without a case
        ' build no command, and resetting objCommand each pass stops a previous command from
        ' running again.
        For Each objEnfant As ObjetEnfantDossier In objContenu
            Select Case objEnfant.Type
                Case GEDObjetTypes.Fichier
                    objCommand = New Command.DéplacerDocumentCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.Raccourci
                    objCommand = New Command.DéplacerRaccourciCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.URL
                    objCommand = New Command.DéplacerURLCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.Dossier
                    objCommand = New Command.DéplacerDossierCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.DossierGID
                    objCommand = New Command.DéplacerDossierCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.Email
                    objCommand = New Command.DéplacerEmailCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.DossierPhysique
                    objCommand = New Command.DossierPhysiqueCommand.DeplacerDossierPhysiqueCommand(objEnfant.Id, Me.ID, usager, ConserverClassification, objSession)
                Case GEDObjetTypes.FicheDescriptive
                    Throw New Commun.DAL.FactSheetException(Commun.DAL.DALException.GetErrorMessage("FactSheetException"))
            End Select
            If objCommand IsNot Nothing Then
                objCommand.Executer()
            End If
            objCommand = Nothing
        Next

    End Sub


    ''' <summary>
    ''' Copies this folder under dosDestinationID as a new folder and optionally copies its content
    ''' too. Dossier365 folders are always refused, whatever AllowMovingFolder says.
    ''' </summary>
    Public Sub Dupliquer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal duplicateContent As Boolean, ByVal objSession As Commun.DAL.DALSession)
        If Me.Type = GEDObjettypes.Dossier365 Then
            Throw New System.Exception("Ne pas dupliquer les dossiers 365")
        End If
        ChkArguments(dosDestinationID, usager, objSession)

        Dim objDosDestination As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)
        ' The copy starts with this folder's type, so the constructor gives it the same colour and
        ' icon, which are then also copied explicitly below.
        Dim newDos As Dossier = New Dossier(MyBase.Type)

        With newDos
            .IdConvention = objDosDestination.IdConvention
            .NumeroIcone = Me.NumeroIcone
            .Titre = Me.Titre
            .description = Me.Description
            .Type = Me.Type
            .IDParent = dosDestinationID
            .TypeDossier = Me.TypeDossier
            .Datefermeture = Me.Datefermeture
            .DateOuverture = Me.DateOuverture
            .AnneeFinanciere = Me.AnneeFinanciere
            .IdConfidentiality = Me.IdConfidentiality
            ' Only DossierGID copies carry an administrative unit. It is kept within the same
            ' convention and recomputed for the destination otherwise.
            If MyBase.Type = GEDObjetTypes.DossierGID Then
                If Me.IdConvention = objDosDestination.IdConvention Then
                    .IdUniteAdministrative = Me.IdUniteAdministrative
                Else
                    .IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, objDosDestination, usager, objSession)
                End If
            End If
            Dim actionDone As Integer
            Dim calendarDateTransf As DateTime = Me.CalendrierConservation.DateTransfert
            Dim calendarDateDest As DateTime = Me.CalendrierConservation.DateDestruction
            Dim calendarDateDispo As DateTime = Me.CalendrierConservation.DateDisposition
            Dim calendarExTypes As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire
            .CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, objDosDestination, objSession, actionDone)
            ' Unlike Deplacer, the check here is on the state of the calendar produced for the
            ' copy, not on the original's state.
            If .CalendrierConservation.Etat <> EtatsCalendrier.Aucun Then
                .CalendrierConservation.DateTransfert = calendarDateTransf
                .CalendrierConservation.DateDestruction = calendarDateDest
                .CalendrierConservation.DateDisposition = calendarDateDispo
            End If
            If MyBase.Type = GEDObjetTypes.DossierGID Then
                If actionDone = AttributsClassification.GroupeTitre OrElse actionDone = AttributsClassification.AucunGroupe Then
                    If .CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                        .CalendrierConservation.CalendrierCodeClassification.Code = .CalendrierConservation.CalendrierCodeClassComplet
                    End If

                    .CalendrierConservation.NumeroSequence = String.Empty
                    .CalendrierConservation.IDSubdivisionNominative = 0
                    .CalendrierConservation.IDSubdivisionUniforme = 0
                    .CalendrierConservation.IDSubdivisionSpecifique = 0
                End If
                ' Without ConserverClassification, the copy never keeps the sequence number, even
                ' when the classification reset above did not apply.
                If Not ConserverClassification Then
                    .CalendrierConservation.NumeroSequence = String.Empty
                End If
                Dim UniteAdmGroupeCtxt = New UniteAdmGroupeContexte(objSession)
                Dim unitAdmGroupList As UniteAdmGroupeList = UniteAdmGroupeCtxt.ObtenirListeAdmGroupeSelon(.CalendrierConservation.CalendrierRegleConservation.ID)
                If unitAdmGroupList.Count = 0 Then
                    .CalendrierConservation.TypeExemplaire = calendarExTypes
                Else
                    Dim admUnitsList As List(Of Long) = UniteAdmGroupeCtxt.GetAdmUnitsListByIdGroupe(unitAdmGroupList.Item(0).IdUniteAdmGroupe)
                    Dim isAdmInList As Boolean = False
                    For Each admUnitId As Long In admUnitsList
                        If .IdUniteAdministrative = admUnitId Then
                            isAdmInList = True
                            Exit For
                        End If
                    Next
                    If Not isAdmInList Then
                        .CalendrierConservation.TypeExemplaire = calendarExTypes
                    End If
                End If
            End If
            ' The copy is saved with logging on, so it goes through the insert path: creation
            ' history, standard ACLs from the destination, an indexing request and an Ajouter
            ' event whose id is stored in IdCreatedEvent.
            .Save(objSession)
        End With

        Dim instMetaList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)

        Dim instMetaListFolder As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, newDos.Type)

        ModeleMetadonneeList.GetModelCreationAutoList(objSession, newDos.Type, instMetaListFolder)

        ' The same case-insensitive, name-based metadata merge as in Deplacer, except that the
        ' result goes to the new folder.
        If instMetaListFolder.Count > 0 Then
            Dim listNameMeta As Generic.List(Of String) = New Generic.List(Of String)
            For Each ins As InstanceMetadonnee In instMetaList
                listNameMeta.Add(ins.Nom.ToLower())
            Next

            For Each crea As InstanceMetadonnee In instMetaListFolder
                Dim index As Integer = listNameMeta.IndexOf(crea.Nom.ToLower())
                If index = -1 Then 'Not found
                    instMetaList.Add(crea)
                End If
            Next
        End If

        ' The merged metadata set is attached to the copy and linked to the creation event that
        ' Save just logged.
        instMetaList.SaveListAsMetadataSet(objSession, newDos.ID, newDos.IdCreatedEvent)
        Dim objCommand As Commun.Command.AbstractCommand = Nothing
        ' With duplicateContent, each child is duplicated by a per-type command into the new
        ' folder. A FicheDescriptive child stops the loop with an exception, leaving the copy and
        ' any children already duplicated in place.
        If duplicateContent Then
            Dim objContenu As ObjetEnfantDossierlist = Me.GetContenuDossierListe
            For Each objEnfant As ObjetEnfantDossier In objContenu
                Select Case objEnfant.Type
                    Case GEDObjetTypes.Fichier
                        objCommand = New Command.DupliquerDocumentCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.Raccourci
                        objCommand = New Command.DupliquerRaccourciCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.URL
                        objCommand = New Command.DupliquerURLCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.Dossier
                        objCommand = New Command.DupliquerDossierCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.DossierGID
                        objCommand = New Command.DupliquerDossierCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.Email
                        objCommand = New Command.DupliquerEmailCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.DossierPhysique
                        objCommand = New Command.DossierPhysiqueCommand.DupliquerDossierPhysiqueCommand(objEnfant.Id, newDos.Id, usager, ConserverClassification, objSession)
                    Case GEDObjetTypes.FicheDescriptive
                        Throw New Commun.DAL.FactSheetException(Commun.DAL.DALException.GetErrorMessage("FactSheetException"))
                End Select
                If objCommand IsNot Nothing Then
                    objCommand.Executer()
                End If
                objCommand = Nothing
            Next
        End If


    End Sub
    ''' <summary>
    ''' Releases the base object's resources, then suppresses finalization because the cleanup has
    ''' already been done.
    ''' </summary>
    Public Overrides Sub Dispose()
        Me.DisposeGEDObject()
        GC.SuppressFinalize(Me)

    End Sub
End Class
