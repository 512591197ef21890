Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.Commun


''' <summary>
'''   Represente un dossier physique dans le système.
''' </summary>
''' <remarks></remarks>
Public Class DossierPhysique
    Inherits GEDObjet
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region " Attributes "
    ''' <summary>id du dossier physique</summary>
    Private m_idDossierPhysique As Long
    ''' <summary>id du dossier (ObjetSysteme)</summary>
    Private m_idObjet As Long
    ''' <summary>volume du dossier physique</summary>
    Private m_volume As Long
    ''' <summary>identificateur de la provenance du dossier physique dans la convention</summary>
    Private m_exemplaire As Char
    ''' <summary>état du dossier physique (Actif, Inactif)</summary>
    Private m_etat As Char
    ''' <summary>date d'ouverture du dossier physique</summary>
    Private m_dateOuverture As DateTime
    ''' <summary>date de fermeture du dossier physique</summary>
    Private m_dateFermeture As DateTime
    ''' <summary>annee financiere</summary>
    Private m_anneeFinanciere As String
    ''' <summary>date de transfert du dossier physique</summary>
    Private m_dateTransfert As DateTime
    ''' <summary>date de disposition du dossier physique</summary>
    Private m_dateDisposition As DateTime
    ''' <summary>date de destruction du dossier physique</summary>
    Private m_dateDestruction As DateTime
    ''' <summary>nombre d'étiquette utilisée pour identifier le dossier physique</summary>
    Private m_nbrEtiquette As Integer
    ''' <summary>nombre de chemises utilisées pour contenir les documents physiques du dossier</summary>
    Private m_nbrChemise As Integer
    ''' <summary>booléen indiquant si le dossier physique est répétitif</summary>
    Private m_repetitif As Char = "1"c
    ''' <summary>type d'accès au dossier physique (Documentaire, Transitoire)</summary>
    Private m_acces As Char
    ''' <summary>id de la convention destination du dossier (utilisé pour le déplacement)</summary>
    Private m_idConventionDest As Long
    ''' <summary>"flag" indiquant si une entrée est insérée dans la table des événements</summary>
    Private m_logEvenement As Boolean = True
    ''' <summary>liste des éléments modifiés</summary>
    Private m_historiqueModifications As HistoryList = Nothing
    ''' <summary>liste des éléments créés</summary>
    Private m_historiqueCreation As HistoryList = Nothing

#End Region 'Attributes

#Region " Properties "

    ''' <summary>
    '''   Id du dossier physique
    ''' </summary>
    Public Overloads Property IdDossierPhysique() As Long
        Get
            Return m_idDossierPhysique
        End Get
        Set(ByVal Value As Long)
            m_idDossierPhysique = Value
        End Set
    End Property

    ''' <summary>
    '''   Volume du dossier physique
    ''' </summary>
    Public Property Volume() As Long
        Get
            Return m_volume
        End Get
        Set(ByVal Value As Long)
            ' Unlike DateFermeture, AnneeFinanciere and Repetitif, a change here does not call
            ' MarkDirty. The same holds for NbrEtiquette and NbrChemise.
            If Not Value = m_volume Then
                m_volume = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''   Date de fermeture du dossier physique
    ''' </summary>
    Public Overloads Property DateFermeture() As DateTime
        Get
            Return m_dateFermeture
        End Get
        Set(ByVal Value As DateTime)
            ' Only the date part is kept, so a value that differs only by time of day is not
            ' treated as a change.
            If Value.Date <> m_dateFermeture Then
                m_dateFermeture = Value.Date
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Année financiere du dossier physique
    ''' </summary>
    Public Overloads Property AnneeFinanciere() As String
        Get
            Return m_anneeFinanciere
        End Get
        Set(ByVal Value As String)
            If (Not Value = m_anneeFinanciere) Then
                m_anneeFinanciere = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    '''   Nombre d'étiquette utilisée pour identifier le dossier physique
    ''' </summary>
    Public Property NbrEtiquette() As Integer
        Get
            Return m_nbrEtiquette
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_nbrEtiquette Then
                m_nbrEtiquette = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''   Nombre de chemises utilisées pour contenir les documents physiques du dossier
    ''' </summary>
    Public Property NbrChemise() As Integer
        Get
            Return m_nbrChemise
        End Get
        Set(ByVal Value As Integer)
            If Not Value = m_nbrChemise Then
                m_nbrChemise = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''   Boolean indiquant si le dossier physique est répétitif
    ''' </summary>
    Public Property Repetitif() As Char
        Get
            Return m_repetitif
        End Get
        Set(ByVal Value As Char)
            If Not Value = m_repetitif Then
                m_repetitif = Value
                MarkDirty(True)
            End If
        End Set
    End Property
#End Region ' Properties

#Region " Constructors "

    Public Sub New()
        ' Type must be DossierPhysique for DeleteObj and the date logic to treat this object as a
        ' folder.
        Me.Type = GEDObjetTypes.DossierPhysique
    End Sub

    Public Sub New(ByVal id As Long)
        Me.Type = GEDObjetTypes.DossierPhysique
        Me.ID = id
    End Sub

#End Region 'Constructors

#Region " Public Overridable Methods "

    ''' <summary>
    '''   Supprimer un dossier physique du système.
    ''' </summary>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException">Lève une exception s'il est impossible de supprimer le dossier physique de la base de données.</exception>
    ''' <remarks>
    '''   Cette méthode supprime un dossier physique du système.
    ''' </remarks>
    Public Overrides Sub Delete(ByVal objSession As DALSession)

        'Cf. Spécif. pour règles de supp od.
        'throw exception si Circulations En Cours
        Using cdContext As New CirculationContexte
            ' Deletion is refused while the folder has any active circulation, and this check runs
            ' before anything is deleted.
            cdContext.Init(DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "DossierPhysiqueCirculation"), ICirculationDAL))
            If cdContext.ObtenirListActiveCirculationBy(Me.ID).Count > 0 Then
                Throw New CirculationFoundException(DALException.GetErrorMessage("CirculationFoundException"))
            End If
        End Using

        'Supprimer les documents physiques et les dossiers actifs de ce dossier actif
        Dim deleteErrors As New List(Of DALException)
        ' deleteErrors and objIdList are filled together in DeleteObj, so index i of one belongs to
        ' index i of the other. objNotDelList holds the ids of parents that must be kept because a
        ' child failed.
        Dim objIdList As New List(Of Long) 'ids des ObjetSysteme qui ont des erreurs de suppression
        Dim objNotDelList As New List(Of Long) 'list des docs ph. parents non supprimés

        Dim idIter As Integer
        Try
            Me.DeleteObj(objSession, Me, deleteErrors, objIdList, objNotDelList)

            'si le dossier(en cours de suppression) lui-meme a des erreurs, relancer son erreur de suppression
            For Each eID As Long In objIdList
                ' idIter tracks the position in objIdList, so it picks the matching exception. A
                ' failure on the folder itself is rethrown before any child error.
                If eID = Me.ID Then
                    Throw deleteErrors.Item(idIter)
                End If
                idIter += 1
            Next

            'throw erreurs de suppression d'enfant (document physique)
            Dim ex As DALException
            For Each ex In deleteErrors
                ' A MaxObjSupprException from any object wins over the combined message below and
                ' is rethrown unchanged.
                If TypeOf (ex) Is MaxObjSupprException Then
                    Throw ex
                End If
            Next

            ' idIter is reused to pair each exception with its object id, so it must restart at 0
            ' here.
            idIter = 0
            If deleteErrors.Count > 0 Then
                'throw erreurs critiques
                Dim objMess As New System.Text.StringBuilder
                For Each ex In deleteErrors
                    If objMess.Length > 0 Then
                        objMess.Append(vbNewLine)
                    End If
                    ' Each line reads like "Doc. #42 -> <message>", and lines are separated by
                    ' vbNewLine.
                    objMess.Append("Doc. #" + objIdList(idIter).ToString + " -> " + ex.Message)
                    idIter += 1
                Next
                If objMess.Length > 0 Then
                    Throw New ChildrenErrorException(objMess.ToString)
                End If
            End If


        Catch DALex As DALException
            Throw

        End Try

    End Sub

    'Supprimer les objet sys (Dossier et Doc Ph). 
    Private Sub DeleteObj(ByRef objSession As DALSession, _
                                ByVal obj As GEDObjet, _
                                ByRef listOfExcept As List(Of DALException), _
                                ByRef listIDHaveExcept As List(Of Long), _
                                ByRef listIDNotDel As List(Of Long))

        Dim flagHasException As Boolean = False

        Try

            'supprimer les enfants (les document physiques du dossier physique) recursivement
            If obj.Type = GEDObjetTypes.DossierPhysique Then
                ' Children are deleted before their parent. This lets a failing child put its
                ' parent in listIDNotDel before the parent's own delete is tried.
                Dim _childList As ParentListe = ObjetSysteme.GetEnfantListe(obj.ID, objSession)

                'supprimer les enfants Doc Ph;
                Dim item As ObjetSysteme
                For Each item In _childList
                    ' Each child takes the principal of the object being deleted before its own
                    ' delete runs.
                    item.AlrotoPrincipal = obj.AlrotoPrincipal
                    Me.DeleteObj(objSession, item, listOfExcept, listIDHaveExcept, listIDNotDel)
                Next
            End If

            'supprimer l'objet
            If listIDNotDel.IndexOf(obj.ID) = -1 Then 'Id n'est pas dans la list de non suppression
                If obj.Type = GEDObjetTypes.DossierPhysique Then
                    ' The order is: delete the row, then send the removal to the convention's
                    ' index, then log the Supprimer event.
                    CreateDalDossierPhysique(objSession).DeleteDossierPhysique(obj)
                    Dim delCmd As New SendObjectRemovalCommand(obj.ID, obj.IdConvention, objSession)
                    delCmd.Executer()
                    GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, Commun.GEDEntiteTypes.GEDObjet, obj.Titre, objSession)
                Else
                    GEDObjet.DeleteObject(objSession, obj)
                End If
            End If

        Catch DALex As DALException
            flagHasException = True 'l'objet enfant ne pas est supprimer a cause de l'erreur
            ' The exception and the id are added together so the two lists stay aligned by index.
            listOfExcept.Add(DALex)
            listIDHaveExcept.Add(obj.ID)
            ' Any other exception adds nothing to the lists and is passed on to the caller of
            ' Delete.
        End Try

        ' The parent is added only once, and only when it exists (IDParent > 0).
        If flagHasException AndAlso listIDNotDel.IndexOf(obj.IDParent) = -1 AndAlso obj.IDParent > 0 Then 'l'objet enfant ne pas est supprimer -> son parent ne doit pas être supprimer aussi
            listIDNotDel.Add(obj.IDParent)
        End If

    End Sub

    ''' <summary>
    ''' Méthode permettant de réaliser la mise à jour de l'objet en base
    ''' </summary>
    ''' <param name="objSession">session courante</param>
    Public Overrides Sub Save(ByVal objSession As DALSession)

        Try

            ' When the parameter is on, a parent of type DossierGID must have the same
            ' administrative unit. This check runs before any write.
            If Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                Dim objParent As GEDObjet = ObjetSysteme.GetObjetSimple(Me.IDParent, objSession)
                If objParent.Type = GEDObjetTypes.DossierGID AndAlso objParent.IdUniteAdministrative <> Me.IdUniteAdministrative Then
                    Throw New DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                End If

            End If
            ' ID = 0 means a new folder, so the event is Ajouter. An existing folder switches it
            ' to Modifier.
            Dim evType As TypeEvenement = TypeEvenement.Ajouter
            Dim dosPhyDAL As IDossierPhysiqueDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(DossierPhysique).Name), IDossierPhysiqueDAL)
            If Me.ID = 0 Then
                ' History is kept when the setting is missing, empty or exactly "TRUE". In VB, a
                ' string compared to Nothing with = also matches "".
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The base history must be built first. The call below appends to
                    ' m_historiqueCreation and needs it to be non-Nothing.
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    Me.ConserverHistoriqueCreationDossierPhysique(objSession)
                End If
                ' The standard ACL is created only after the insert, from the parent object.
                dosPhyDAL.InsertDossierPhysique(Me)

                Dim dACLManager As GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager
                dACLManager = GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager.GetInstance
                dACLManager.CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
            Else
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' ValiderModificationsDossierPhysique compares against the stored copy. It
                    ' must therefore run before UpdateDossierPhysique writes the new values.
                    Me.m_historiqueModifications = GEDObjet.ValiderModificationsObjet(Me)
                    Me.ValiderModificationsDossierPhysique(objSession)
                End If
                dosPhyDAL.UpdateDossierPhysique(Me)
                evType = TypeEvenement.Modifier
            End If
            ' Deplacer sets m_logEvenement to False, which skips indexing and the Ajouter/Modifier
            ' event here. Deplacer then logs its own Deplacer event.
            If m_logEvenement Then
                Dim indexingRequest As New SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
                indexingRequest.Executer()
                Dim objEvenement As Evenement = GestionnaireEvenements.LoguerEvenement(evType, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
                ' History rows are saved after the event is logged because each row needs
                ' IdEvenement. When history is off, the lists stay Nothing and nothing is saved.
                Me.IdCreatedEvent = objEvenement.IdEvenement
                If evType = TypeEvenement.Modifier Then
                    If (Not m_historiqueModifications Is Nothing) AndAlso m_historiqueModifications.Count > 0 Then
                        For Each histView As History In m_historiqueModifications
                            histView.IdEvenement = Me.IdCreatedEvent
                            histView.Save(objSession)
                        Next
                    End If
                ElseIf evType = TypeEvenement.Ajouter Then
                    If (Not m_historiqueCreation Is Nothing) AndAlso m_historiqueCreation.Count > 0 Then
                        For Each histView As History In m_historiqueCreation
                            histView.IdEvenement = Me.IdCreatedEvent
                            histView.Save(objSession)
                        Next
                    End If
                End If
            End If ' end of log event
        Catch ex As DALException
            ' Only a DALException is logged here. Every exception still reaches the caller.
            m_logger.Error("Error in sub save : " & "Dossier physique ID=" & Me.ID.ToString, ex)
            Throw

        End Try

    End Sub

#End Region 'Public Overridable Methods

#Region " Public Shared Methods "

    ''' <summary>
    '''   Obtenir un dossier physique avec ses propriétés.
    ''' </summary>
    ''' <param name="idDossierPhysique">ID du dossier physique à retourner</param>
    ''' <param name="objSession">Session courante</param>
    ''' <returns>Retourne un dossier physique complété</returns>
    Public Shared Function ObtenirDossierPhysique(ByVal idDossierPhysique As Long, ByVal objSession As DALSession) As DossierPhysique
        ' The two getters differ only in the flag passed to GetDossierPhysique.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(DossierPhysique).Name), IDossierPhysiqueDAL).GetDossierPhysique(idDossierPhysique, True)
    End Function

    ''' <summary>
    '''   Obtenir un dossier physique avec ses propriétés.
    ''' </summary>
    ''' <param name="idDossierPhysique">ID du dossier physique à retourner</param>
    ''' <param name="objSession">Session courante</param>
    ''' <returns>Retourne un dossier physique complété</returns>
    Public Shared Function ObtenirDossierPhysiqueSimple(ByVal idDossierPhysique As Long, ByVal objSession As DALSession) As DossierPhysique
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, GetType(DossierPhysique).Name), IDossierPhysiqueDAL).GetDossierPhysique(idDossierPhysique, False)
    End Function

    ''' <summary>
    ''' Retourne une liste de dossier physique enfant d'un dossier physique spécifié
    ''' </summary>
    ''' <param name="id">ID du dossier physique parent</param>
    ''' <param name="objSession">Session courante</param>
    ''' <returns>Retourne une liste d'ids de dossier physique</returns>
    Public Shared Function GetDossierPhysiqueChild(ByVal id As Long, ByVal objSession As DALSession) As List(Of Long)
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "dossierPhysique"), IDossierPhysiqueDAL).GetObjetEnfantPhysiqueListe(id)
    End Function 'GetDossierPhysiqueChild

    ''' <summary>
    '''   Créer un DAL dossier physique.
    ''' </summary>
    ''' <param name="session">Session courante</param>
    Private Function CreateDalDossierPhysique(ByVal session As DALSession) As IDossierPhysiqueDAL
        Dim daof As DALFactory = GEDEntite.DALFactory
        Dim sess As DALSession = session
        ' When no session is given, a temporary one is opened and disposed before returning. A
        ' session passed in by the caller is never disposed here.
        If sess Is Nothing Then
            sess = daof.OpenSession
        End If
        Try
            Return CType(daof.GetDAL(sess, "dossierPhysique"), IDossierPhysiqueDAL)
        Catch ex As Exception
            Throw
        Finally
            If (session Is Nothing) AndAlso (Not sess Is Nothing) Then
                sess.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    '''   Retourne une liste de dossier physique.
    ''' </summary>
    ''' <param name="idParent">ID du parent du dossier physique</param>
    ''' <returns>Retourne une liste de dossier physique</returns>
    Public Shared Function GetDossierPhysiqueListe(ByVal idParent As Long) As DossierPhysiqueList
        Dim dosPhyListe As New DossierPhysiqueList
        ' This opens its own session, and Using disposes it even when the query fails.
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession
            dosPhyListe = CType(GEDEntite.DALFactory.GetDAL(objSession, "dossierPhysique"), IDossierPhysiqueDAL).GetDossierPhysiqueListe(idParent)
        End Using

        Return dosPhyListe
    End Function

#End Region 'Public Shared Methods

#Region " Public Methods "

    ''' <summary>
    ''' Retourne une liste de document physique appartenant à un dossier phyique
    ''' </summary>
    ''' <param name="objSession">Session courante</param>
    ''' <returns></returns>
    Public Function GetContenuDossierPhysiqueListe(ByVal objSession As DALSession) As SortableBindingList(Of DocumentPhysique)

        Dim finalListe As New SortableBindingList(Of DocumentPhysique)

        ' One document is loaded per child id, in the order the ids are returned.
        Dim ids As List(Of Long) = CType(GEDEntite.DALFactory.GetDAL(objSession, "dossierPhysique"), IDossierPhysiqueDAL).GetObjetEnfantPhysiqueListe(Me.ID)
        For Each id As Long In ids

            finalListe.Add(DocumentPhysique.ObtenirDocumentPhysique(id, objSession))
        Next id

        Return finalListe

    End Function

#End Region 'Public Methods

#Region " Private Methods "

    ''' <summary>
    '''   Valider les modifications apportées à un objet lors de la sauvegarde
    '''   et construire l'historique des modifications pour l'événement.
    ''' </summary>
    ''' <param name="objSession">Session courante</param>
    Private Sub ValiderModificationsDossierPhysique(ByVal objSession As DALSession)

        ' The stored folder is reloaded to compare against. Each changed field adds one History
        ' entry holding the new value.
        Dim myObj As DossierPhysique = DossierPhysique.ObtenirDossierPhysique(Me.ID, objSession)
        'Propriétés de base
        If Me.Volume <> myObj.Volume Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            oHistView.ColumnValue = Me.Volume.ToString
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("Volume")
            Me.m_historiqueModifications.Add(oHistView)
        End If


        'Propriétés similaires au document physique foncié
        If Me.NbrEtiquette <> myObj.NbrEtiquette Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            oHistView.ColumnValue = Me.NbrEtiquette.ToString
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("NombreEtiquettes")
            Me.m_historiqueModifications.Add(oHistView)
        End If
        If Me.NbrChemise <> myObj.NbrChemise Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            oHistView.ColumnValue = Me.NbrChemise.ToString
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("NombreChemises")
            Me.m_historiqueModifications.Add(oHistView)
        End If
        If Me.Repetitif <> myObj.Repetitif Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' "0" is recorded as Oui and "1" as Non. Any other character leaves ColumnValue unset.
            ' The field default "1" therefore shows as Non.
            If CStr(Me.Repetitif) = "0" Then
                oHistView.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("Oui")
            ElseIf CStr(Me.Repetitif) = "1" Then
                oHistView.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("Non")
            End If
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("Repetitif")
            Me.m_historiqueModifications.Add(oHistView)
        End If
        If Me.DateOuverture <> myObj.DateOuverture Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Date.MinValue means no date and is recorded as NA. Any other date is written as
            ' yyyy-MM-dd.
            If Me.DateOuverture = Date.MinValue Then
                oHistView.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
            Else
                oHistView.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
            End If
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("DateOuverture")
            Me.m_historiqueModifications.Add(oHistView)
        End If
        If Me.DateFermeture <> myObj.DateFermeture Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            If Me.DateFermeture = Date.MinValue Then
                oHistView.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
            Else
                oHistView.ColumnValue = Me.DateFermeture.ToString("yyyy-MM-dd")
            End If
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("DateFermeture")
            Me.m_historiqueModifications.Add(oHistView)
        End If

        If Me.AnneeFinanciere <> myObj.AnneeFinanciere Then
            Dim oHistView As New History
            oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Both Nothing and "" match here and are recorded as NA.
            If Me.AnneeFinanciere = Nothing Then
                oHistView.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
            Else
                oHistView.ColumnValue = Me.AnneeFinanciere.ToString
            End If
            oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("AnneeFinanciere")
            Me.m_historiqueModifications.Add(oHistView)
        End If

    End Sub

    ''' <summary>
    '''   Valider la création d'un objet avec ses propriétés lors de la sauvegarde
    '''   et construire l'historique de création pour l'événement.
    ''' </summary>
    ''' <param name="objSession">Session courante</param>
    Private Sub ConserverHistoriqueCreationDossierPhysique(ByVal objSession As DALSession)
        '@Propriétés de base
        Dim oHistViewTitleC As New History
        ' Every field is recorded at creation, even when it is zero or empty, using the same
        ' formatting as the modification history.
        oHistViewTitleC.IdColumnName = History.HistoryColumnName.ModificationObjet
        oHistViewTitleC.ColumnValue = Me.Volume.ToString
        oHistViewTitleC.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("Volume")
        Me.m_historiqueCreation.Add(oHistViewTitleC)

        '@Propriétés similaires au document physique foncié
        Dim oHistView As New History
        oHistView.IdColumnName = History.HistoryColumnName.ModificationObjet
        oHistView.ColumnValue = Me.NbrEtiquette.ToString
        oHistView.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("NombreEtiquettes")
        Me.m_historiqueCreation.Add(oHistView)

        Dim oHistView2 As New History
        oHistView2.IdColumnName = History.HistoryColumnName.ModificationObjet
        oHistView2.ColumnValue = Me.NbrChemise.ToString
        oHistView2.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("NombreChemises")
        Me.m_historiqueCreation.Add(oHistView2)

        Dim oHistViewTitleRepetitif As New History
        oHistViewTitleRepetitif.IdColumnName = History.HistoryColumnName.ModificationObjet
        If CStr(Me.Repetitif) = "0" Then
            oHistViewTitleRepetitif.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("Oui")
        ElseIf CStr(Me.Repetitif) = "1" Then
            oHistViewTitleRepetitif.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("Non")
        End If
        oHistViewTitleRepetitif.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("Repetitif")
        Me.m_historiqueCreation.Add(oHistViewTitleRepetitif)

        Dim oHistViewTitleDateOuverture As New History
        oHistViewTitleDateOuverture.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.DateOuverture = Date.MinValue Then
            oHistViewTitleDateOuverture.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
        Else
            oHistViewTitleDateOuverture.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
        End If
        oHistViewTitleDateOuverture.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("DateOuverture")
        Me.m_historiqueCreation.Add(oHistViewTitleDateOuverture)

        Dim oHistViewTitleDateFermeture As New History
        oHistViewTitleDateFermeture.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.DateFermeture = Date.MinValue Then
            oHistViewTitleDateFermeture.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
        Else
            oHistViewTitleDateFermeture.ColumnValue = Me.DateFermeture.ToString("yyyy-MM-dd")
        End If
        oHistViewTitleDateFermeture.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("DateFermeture")
        Me.m_historiqueCreation.Add(oHistViewTitleDateFermeture)

        Dim oHistViewTitleAnneeFinancier As New History
        oHistViewTitleAnneeFinancier.IdColumnName = History.HistoryColumnName.ModificationObjet
        If Me.AnneeFinanciere = Nothing Then
            oHistViewTitleAnneeFinancier.ColumnValue = My.Resources.DossierPhysique.ResourceManager.GetString("NA")
        Else
            oHistViewTitleAnneeFinancier.ColumnValue = Me.AnneeFinanciere.ToString
        End If
        oHistViewTitleAnneeFinancier.ColumnTitle = My.Resources.DossierPhysique.ResourceManager.GetString("AnneeFinanciere")
        Me.m_historiqueCreation.Add(oHistViewTitleAnneeFinancier)
    End Sub

    Public Overrides Function ObtenirBaseDateTransfert(ByVal params As Parametres, ByVal validAtoINA As Boolean) As DateTime
        Dim retValue As DateTime
        ' The values in Parametres are the defaults. A conservation rule with
        ' ApplyParamRulerCalDates = True replaces both of them.
        Dim calCalDatPhyASA As parametresdateValidationDossierPhysique = params.CalCalDatPhyASA
        Dim calCalDatPhySAI As parametresdateValidationDossierPhysique = params.CalCalDatPhySAI
        If Not Me.CalendrierConservation Is Nothing AndAlso _
           (Not Me.CalendrierConservation.CalendrierRegleConservation Is Nothing) AndAlso _
           Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates = True Then
            calCalDatPhyASA = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhyASA
            calCalDatPhySAI = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhySAI
        End If
        'If the validAtoINA=True and the Dossier is closed
        If validAtoINA = True AndAlso calCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture AndAlso Me.DateFermeture = Date.MinValue Then
            retValue = Date.MinValue
        Else
            Select Case calCalDatPhyASA
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    'annee financiere debut(mois deb. parmterse 
                    Dim obtainDate As DateTime = Date.MinValue
                    Try
                        ' The year is the text after the first "-". "2019-2020" gives 2020. With
                        ' no "-", IndexOf returns -1, so the whole string is parsed. With a start
                        ' month of 4, the result is the 1st of April 2020.
                        Dim val1 As Integer = Integer.Parse(Me.AnneeFinanciere.Substring(Me.AnneeFinanciere.IndexOf("-") + 1))
                        Dim val2 As Integer = params.CalMoisDebutAnnneeFinanciere
                        ' A missing or unparsable year, or an invalid month, is caught, and the
                        ' base date stays MinValue.
                        obtainDate = New DateTime(val1, val2, 1)
                    Catch ex As Exception
                    End Try
                    retValue = obtainDate
                Case parametresdateValidationDossierPhysique.DateFermeture
                    retValue = Me.DateFermeture
                Case parametresdateValidationDossierPhysique.DateOuverture
                    retValue = Me.DateOuverture
                Case Else
                    ' Any other basis value is rejected rather than returning a default date.
                    Throw New ApplicationException("parametre non supporte, CalCalDatPhyASA = " & CStr(CInt(calCalDatPhyASA)))
            End Select
        End If
        Return retValue
    End Function

    Public Overrides Function ObtenirBaseDateDisposition(ByVal params As Parametres) As DateTime
        Dim retValue As DateTime
        ' This follows the same override rule as ObtenirBaseDateTransfert, but it has no exception
        ' for an open folder.
        Dim calCalDatPhySAI As parametresdateValidationDossierPhysique = params.CalCalDatPhySAI
        If Not Me.CalendrierConservation Is Nothing AndAlso _
           (Not Me.CalendrierConservation.CalendrierRegleConservation Is Nothing) AndAlso _
           Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates = True Then
            calCalDatPhySAI = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhySAI
        End If


        Select Case calCalDatPhySAI
            Case parametresdateValidationDossierPhysique.AnneFinanciere
                'annee financiere debut(janv par defaut)
                Dim obtainDate As DateTime = Date.MinValue
                Try
                    ' The year is taken the same way as for the transfer date. A parse failure
                    ' leaves MinValue.
                    Dim val1 As Integer = Integer.Parse(Me.AnneeFinanciere.Substring(Me.AnneeFinanciere.IndexOf("-") + 1))
                    Dim val2 As Integer = params.CalMoisDebutAnnneeFinanciere
                    obtainDate = New DateTime(val1, val2, 1)
                Catch ex As Exception
                    'On ne fait rien
                End Try
                retValue = obtainDate
            Case parametresdateValidationDossierPhysique.DateFermeture
                retValue = Me.DateFermeture
            Case parametresdateValidationDossierPhysique.DateOuverture
                retValue = Me.DateOuverture
            Case Else
                Throw New ApplicationException("parametre non supporte, CalCalDatPhySAI = " & CStr(CInt(calCalDatPhySAI)))
        End Select

        Return retValue
    End Function
    ''' <summary>
    '''   Déplacer un dossier physique dans une autre division.
    ''' </summary>
    ''' <param name="dosDestinationID">ID de la Division de destination</param>
    ''' <param name="usager">Nom de l'usager</param>
    ''' <param name="ConserverClassification">Si vrai, la classification est conservée sinon supprimée</param>
    ''' <param name="objSession">Session courante.</param>
    Public Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)

        MyBase.ChkArguments(dosDestinationID, usager, objSession)

        ' The original parent is kept so its content dates can be refreshed after the move.
        Dim idParentOri As Long = Me.IDParent
        Me.IDParent = dosDestinationID

        '5.19.5 l'update des dates de contenu

        Dim daoObjet As IObjetDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Objet"), IObjetDAL)
        Dim dest As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)

        ' Only the stored convention is changed. Me.IdConvention keeps the source value, so every
        ' later "<> dest.IdConvention" test below still means a move across conventions.
        If Me.IdConvention <> dest.IdConvention Then
            daoObjet.UpdateIdConvention(dest.IdConvention, Me.ID)
        End If


        'Conserver le classement

        Dim seq As String = Me.CalendrierConservation.NumeroSequence
        ' These values are read before ObtenirClassificationPaste replaces CalendrierConservation,
        ' because afterwards they are lost.
        Dim oriEtatCal As EtatsCalendrier = Me.CalendrierConservation.Etat
        Dim dateOriDestCE As DateTime = Me.CalendrierConservation.DateTransfert
        Dim dateOriDestH As DateTime = Me.CalendrierConservation.DateDestruction
        Dim dateOriDestC As DateTime = Me.CalendrierConservation.DateDisposition
        Dim typeEx As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire
        Dim deletedGroup As Integer 'le dossier perd son groupe

        ' deletedGroup is returned by reference and says which classification group the folder
        ' lost.
        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, dest, objSession, deletedGroup)

        ' The source calendar's dates are restored unless the source calendar was Inactif.
        If oriEtatCal <> EtatsCalendrier.Inactif Then
            Me.CalendrierConservation.DateTransfert = dateOriDestCE
            Me.CalendrierConservation.DateDestruction = dateOriDestH
            Me.CalendrierConservation.DateDisposition = dateOriDestC
        End If


        'Mise à jour de l'unité administrative
        If Me.IdConvention <> dest.IdConvention Then
            ' Across conventions, the administrative unit is mapped into the destination and the
            ' source calendar state is put back.
            Me.IdUniteAdministrative = (UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, dest, usager, objSession))
            Me.CalendrierConservation.Etat = oriEtatCal
        End If

        'il faut vider les propriétés atténantes à la classification
        'car le classement est supprimé
        If deletedGroup = AttributsClassification.GroupeTitre OrElse deletedGroup = AttributsClassification.AucunGroupe Then
            ' When the group is lost (GroupeTitre or AucunGroupe), the full code replaces the
            ' code, and the sequence number and subdivisions are cleared.
            If Not Me.CalendrierConservation.CalendrierCodeClassComplet Is Nothing Then
                Me.CalendrierConservation.CalendrierCodeClassification.Code = Me.CalendrierConservation.CalendrierCodeClassComplet
            End If
            Me.CalendrierConservation.NumeroSequence = String.Empty
            Me.CalendrierConservation.IDSubdivisionNominative = 0
            Me.CalendrierConservation.IDSubdivisionUniforme = 0
            Me.CalendrierConservation.IDSubdivisionSpecifique = 0
        End If

        '  Gestion type exemplaire différent dans 2 unité admin
        Dim unitAdmGrContext As New UniteAdmGroupeContexte(objSession)
        ' If the rule has no unit groups, the source exemplaire type is kept. Otherwise it is kept
        ' only when the new unit is not in the first group; inside that group, the pasted type
        ' stays.
        Dim unitAdmGrListe As UniteAdmGroupeList = unitAdmGrContext.ObtenirListeAdmGroupeSelon(Me.CalendrierConservation.CalendrierRegleConservation.ID)
        If unitAdmGrListe.Count = 0 Then
            Me.CalendrierConservation.TypeExemplaire = typeEx
        Else
            Dim unitAdmList As List(Of Long) = unitAdmGrContext.GetAdmUnitsListByIdGroupe(unitAdmGrListe(0).IdUniteAdmGroupe)
            Dim found As Boolean = False
            For Each idUnitadm As Long In unitAdmList
                If Me.IdUniteAdministrative = idUnitadm Then
                    found = True
                    Exit For
                End If
            Next
            If Not (found) Then
                Me.CalendrierConservation.TypeExemplaire = typeEx
            End If
        End If


        'Sauvegarder
        Me.m_logEvenement = False
        ' m_logEvenement is turned off around Save to suppress its event and indexing, and it is
        ' turned back on right after, even if Save throws.
        Try
            Me.Save(objSession)
        Finally
            Me.m_logEvenement = True
        End Try

        ' update des dates de contenu du parent origine

        If idParentOri <> 0 Then
            ' The original parent's content dates are refreshed with the current time and thread
            ' identity. A root folder (idParentOri = 0) has no parent to refresh.
            daoObjet.UpdateContentDatesOfParent(idParentOri, Date.MinValue, String.Empty, Date.Now, System.Threading.Thread.CurrentPrincipal.Identity.Name)
        End If

        'Loguer l'événement
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)


        'Mise à jour des métadonnées à la création automatique
        Dim myList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)
        ' Auto-created metadata of the destination is added only when no existing instance has the
        ' same name, compared case-insensitively. Existing values are never replaced.
        Dim listCreationAuto As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.DossierPhysique)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.DossierPhysique, listCreationAuto)

        If listCreationAuto.Count > 0 Then
            Dim existedMetadataName As New List(Of String)
            For Each instMeta As InstanceMetadonnee In myList
                existedMetadataName.Add(instMeta.Nom.ToLower)
            Next

            For Each instMetaAN As InstanceMetadonnee In listCreationAuto
                If existedMetadataName.IndexOf(instMetaAN.Nom.ToLower) = -1 Then 'add new
                    myList.Add(instMetaAN)
                End If
            Next
        End If

        myList.SaveListAsMetadataSet(objSession, Me.ID)

        'Mise à jour de la localisation de base
        Dim locBaseContext As LocalisationDeBaseContexte = New LocalisationDeBaseContexte
        ' The location is looked up by IdDossierPhysique and saved below against Me.ID.
        Dim locBase As LocalisationDeBase = locBaseContext.ObtenirUneLocalisationDeBaseSelonDosPhys(Me.IdDossierPhysique)
        If Not locBase Is Nothing Then
            If Me.IdConvention = dest.IdConvention Then
                'même convention
                locBase.IdConvention = Me.IdConvention
            Else
                'autre convention
                locBase.IdConvention = dest.IdConvention
                ' The depot is matched by its exact code in the destination convention. When there
                ' is no match, or no depot at all, IdDepot becomes 0.
                If locBase.IdDepot > 0 Then
                    'trouver le même depot dans la convention destination 
                    ' si ne trouve pas idDepot=0
                    Dim depotOri As Depot = GED.DepotContexte.ObtenirUnDepot(objSession, locBase.IdDepot)
                    Dim depotContext As New DepotContexte
                    Dim depotDest As Depot = depotContext.FindDepotByCodeExactly(depotOri.Code, dest.IdConvention)
                    If Not depotDest Is Nothing Then
                        locBase.IdDepot = depotDest.DepotId
                    Else
                        locBase.IdDepot = 0
                    End If

                Else
                    locBase.IdDepot = 0
                End If
            End If '.IdConvention
            locBase.IdDossierPhysique = Me.ID
            locBase.Save(objSession)

            If Me.IdConvention <> dest.IdConvention Then
                '3. Changer l'id du container section ContenuDetaille 
                Dim contenuDetailleContexte As ContenuDetailleContexte
                Dim contenuDetailleCourant As ContenuDetaille = Nothing
                Dim contenuDetailleDestination As New ContenuDetaille
                contenuDetailleContexte = New ContenuDetailleContexte
                contenuDetailleCourant = contenuDetailleContexte.ObtenirContenuDetaillePar(Me.IdDossierPhysique)

                ' The old container link is deleted before a new one is looked for. If the
                ' destination has no container with the same number, the folder ends up with no
                ' container.
                Call SupprimerContenant(Me.ID, objSession)

                If contenuDetailleCourant Is Nothing = False Then

                    Dim contenantContext As New ContenantContexte
                    Dim contenantCourant As Contenant = contenantContext.ObtenirUnContenant(contenuDetailleCourant.IdContenant, True)

                    If contenantCourant Is Nothing = False Then
                        Dim contenantDestination As Contenant = contenantContext.FindContainersByNumber(dest.IdConvention, "1", contenantCourant.NoContenant)

                        If contenantDestination Is Nothing = False Then
                            contenuDetailleDestination.IdContenant = contenantDestination.IdContenant
                            contenuDetailleDestination.IdConvention = dest.IdConvention
                            contenuDetailleDestination.IdDossPhysique = Me.ID
                            contenuDetailleDestination.Save(objSession)
                        End If
                    End If

                End If
            End If
        End If

        ' mise a jour objet dependant, module adm, 
        ' module des droits des doc. physique

        Dim daoACL As GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager
        daoACL = GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager.GetInstance

        Dim objACL As GALMEZA.Weldarex.AlroTo.Commun.ACL.ACL
        ' The ACL is reattached under the destination's SID. A folder without an ACL is left as
        ' is.
        objACL = daoACL.GetACL(Me.GetSID)

        If Not (objACL Is Nothing) Then
            objACL.SIDParent = dest.GetSID
            daoACL.UpdateACL(objSession, objACL)
        End If

        ' >Indexing

        Dim indexingRequest As New SendIndexingRequestCommand(Me.ID, dest.IdConvention, objSession)
        ' The folder is indexed under the destination convention. Removal from the old index
        ' happens only for a cross-convention move, further below.
        indexingRequest.Executer()

        'Déplacer les enfants (document physique)
        If Me.IdConvention <> dest.IdConvention Then
            Dim cmd As GALMEZA.Weldarex.AlroTo.Commun.Command.AbstractCommand = Nothing
            Dim ListOfChildID As List(Of Long)
            ListOfChildID = GetDossierPhysiqueChild(Me.ID, objSession)
            ' Each child document is moved by its own command under this folder. This happens only
            ' when the convention changes.
            For Each idChildVar As Long In ListOfChildID
                Dim idChild As Long = idChildVar
                cmd = New DocumentPhysiqueCommand.DeplacerDocumentPhysiqueCommand(idChild, Me.ID, usager, ConserverClassification, objSession)
                If Not cmd Is Nothing Then
                    cmd.Executer()
                End If
                cmd = Nothing
            Next
            ' supprimer le dossier physique de l'index de l'ancienne convention
            Dim sendRemovalCmd = New SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            ' Me.IdConvention still holds the source convention here, so the entry is removed from
            ' the old index.
            sendRemovalCmd.Executer()

        End If

    End Sub

    '@Supprimer le contenant de la localisation de base
    Private Sub SupprimerContenant(ByVal IdObjet As Long, ByVal objSession As DALSession)
        Try
            'Recuperer la localisation de base du document physique
            Dim contenuDetailleContexte As New ContenuDetailleContexte
            Dim contenuDToDelete As ContenuDetaille = contenuDetailleContexte.ObtenirContenuDetaillePar(IdObjet)

            'Supprimer le contenant de la localisation de base
            If Not contenuDToDelete Is Nothing Then
                contenuDToDelete.Delete(objSession)
            End If

        Catch ex As DALException
            m_logger.Error("Erreur à la suppression du contenant de la localisation de base (Objet: " & IdObjet.ToString & ")", ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    '''   Dupliquer le dossier physique dans une autre division.
    ''' </summary>
    ''' <param name="dosPhysDestinationID">ID du dossier physque</param>
    ''' <param name="usager">Nom de l'usager </param>
    ''' <param name="ConserverClassification">Si TRUE, conserver le classement comme chez la source</param>
    ''' <param name="objSession">Session courante</param>
    Public Sub Dupliquer(ByVal dosPhysDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)

        Me.ChkArguments(dosPhysDestinationID, usager, objSession)

        Dim controlerDLeve As Integer
        Dim instMetaList As InstanceMetadonneeList = Nothing
        Dim parent As ObjetSysteme = ObjetSysteme.GetParent(dosPhysDestinationID, objSession)
        ' This must be set before Clone, which copies m_idConventionDest into the clone's
        ' IdConvention.
        m_idConventionDest = parent.IdConvention

        ' Clone returns the source's metadata through instMetaList, and that list is saved for the
        ' clone later.
        Dim dossPhysDupl As DossierPhysique = Me.Clone(objSession, instMetaList)

        Dim cmd As GALMEZA.Weldarex.AlroTo.Commun.Command.AbstractCommand
        cmd = Nothing

        'Modification des métadonnées du clone
        With dossPhysDupl
            ' The clone is placed under the destination. The unit is kept within the same
            ' convention and mapped across conventions.
            .IDParent = dosPhysDestinationID
            If Me.IdConvention = parent.IdConvention Then 'copier/coller même convention
                .IdUniteAdministrative = Me.IdUniteAdministrative
            Else 'copier/coller convention différentes
                .IdUniteAdministrative = (UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, parent, usager, objSession))
            End If

            Dim oridateTransferCE As Date = Me.CalendrierConservation.DateTransfert
            Dim oridateTransferC As Date = Me.CalendrierConservation.DateDestruction
            Dim oridateTransferH As Date = Me.CalendrierConservation.DateDisposition
            Dim typeEx As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire

            'Modification du rattachement au calendrier de conservation
            .CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, parent, objSession, controlerDLeve)

            ' Here it is the pasted calendar's state that decides whether the source dates are
            ' copied. Deplacer uses the source calendar's state instead.
            If .CalendrierConservation.Etat <> EtatsCalendrier.Inactif Then
                ' copy date ceh
                .CalendrierConservation.DateTransfert = oridateTransferCE
                .CalendrierConservation.DateDestruction = oridateTransferC
                .CalendrierConservation.DateDisposition = oridateTransferH
            End If

            'il faut vider les propriétés atténantes à la classification
            'car le classement est supprimé
            If controlerDLeve = AttributsClassification.GroupeTitre OrElse controlerDLeve = AttributsClassification.AucunGroupe Then
                If Not .CalendrierConservation.CalendrierCodeClassComplet Is Nothing Then
                    .CalendrierConservation.CalendrierCodeClassification.Code = .CalendrierConservation.CalendrierCodeClassComplet
                End If
                .CalendrierConservation.NumeroSequence = String.Empty
                .CalendrierConservation.IDSubdivisionNominative = 0
                .CalendrierConservation.IDSubdivisionUniforme = 0
                .CalendrierConservation.IDSubdivisionSpecifique = 0
            End If

            ' Without ConserverClassification, the sequence number is always cleared, even when
            ' the group was kept.
            If Not ConserverClassification Then
                .CalendrierConservation.NumeroSequence = String.Empty
            End If

            ' Gestion type exemplaire différent dans 2 unité admin
            Dim unitAdmGrContext As New UniteAdmGroupeContexte(objSession)
            ' The same exemplaire-type rule applies as in Deplacer, tested against the clone's
            ' administrative unit.
            Dim unitAdmGrListe As UniteAdmGroupeList = unitAdmGrContext.ObtenirListeAdmGroupeSelon(.CalendrierConservation.CalendrierRegleConservation.ID)
            If unitAdmGrListe.Count = 0 Then
                .CalendrierConservation.TypeExemplaire = typeEx
            Else
                Dim unitAdmList As List(Of Long) = unitAdmGrContext.GetAdmUnitsListByIdGroupe(unitAdmGrListe(0).IdUniteAdmGroupe)
                Dim found As Boolean = False
                For Each idUnitadm As Long In unitAdmList
                    If .IdUniteAdministrative = idUnitadm Then
                        found = True
                        Exit For
                    End If
                Next
                If Not (found) Then
                    .CalendrierConservation.TypeExemplaire = typeEx
                End If
            End If

            'Sauvegarder le clone 

            .Save(objSession)
            'mise a jour des metadonnes
            Dim listCreationAuto As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosPhysDestinationID, GEDObjetTypes.DossierPhysique)
            ' This runs after the clone's Save above. That Save took the insert path (ID = 0),
            ' logged an Ajouter event and set .ID and .IdCreatedEvent, which the steps below rely
            ' on.
            ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.DossierPhysique, listCreationAuto)

            If listCreationAuto.Count > 0 Then
                Dim existedMetadataName As New List(Of String)
                For Each instMeta As InstanceMetadonnee In instMetaList
                    existedMetadataName.Add(instMeta.Nom.ToLower)
                Next

                For Each instMetaAN As InstanceMetadonnee In listCreationAuto
                    If existedMetadataName.IndexOf(instMetaAN.Nom.ToLower) = -1 Then 'add new
                        instMetaList.Add(instMetaAN)
                    End If
                Next
            End If


            ' The metadata set is tied to the clone's creation event.
            instMetaList.SaveListAsMetadataSet(objSession, .ID, .IdCreatedEvent)


            Dim locBaseContext As New LocalisationDeBaseContexte
            ' The source's location serves as a template for the clone: it is pointed at the
            ' clone's ID and its own id is zeroed.
            Dim locBase As LocalisationDeBase = locBaseContext.ObtenirUneLocalisationDeBaseSelonDosPhys(Me.IdDossierPhysique)

            If Not locBase Is Nothing Then
                If Me.IdConvention = parent.IdConvention Then
                    'même convention
                    locBase.IdConvention = Me.IdConvention
                Else
                    locBase.IdConvention = parent.IdConvention

                    'autre convention
                    If locBase.IdDepot > 0 Then
                        'trouver le même depot dans la convention destination 
                        ' si ne trouve pas idDepot=0
                        Dim depotOri As Depot = GED.DepotContexte.ObtenirUnDepot(objSession, locBase.IdDepot)
                        Dim depotContext As New DepotContexte
                        Dim depotDest As Depot = depotContext.FindDepotByCodeExactly(depotOri.Code, parent.IdConvention)
                        If Not depotDest Is Nothing Then
                            locBase.IdDepot = depotDest.DepotId
                        Else
                            locBase.IdDepot = 0
                        End If
                    Else
                        locBase.IdDepot = 0
                    End If
                End If
                locBase.IdDossierPhysique = .ID
                locBase.IdLocalisationDeBase = 0
                locBase.Save(objSession)
            End If

            ' Copier le container
            Dim contenantContext As New ContenuDetailleContexte
            ' Within the same convention, the clone shares the source's container. Across
            ' conventions, a container with the same number is looked for, and without a match no
            ' container is linked.
            Dim contenuDetaille As ContenuDetaille = contenantContext.ObtenirContenuDetaillePar(IdDossierPhysique)

            If Not contenuDetaille Is Nothing Then
                Dim contenuDetailleDestination As New ContenuDetaille
                If Me.IdConvention = parent.IdConvention Then
                    'copier coller Meme convention
                    contenuDetailleDestination.IdContenant = contenuDetaille.IdContenant
                    contenuDetailleDestination.IdConvention = Me.IdConvention
                    contenuDetailleDestination.IdDossPhysique = .ID
                    contenuDetailleDestination.Save(objSession)
                Else
                    'copier coller Convention differente
                    'find new container

                    Dim contenantContextcopy As New ContenantContexte
                    Dim contenantCourant As Contenant = contenantContextcopy.ObtenirUnContenant(contenuDetaille.IdContenant, True)

                    If contenantCourant Is Nothing = False Then
                        Dim contenantDestination As Contenant = contenantContextcopy.FindContainersByNumber(parent.IdConvention, "1", contenantCourant.NoContenant)

                        If contenantDestination Is Nothing = False Then
                            contenuDetailleDestination.IdContenant = contenantDestination.IdContenant
                            contenuDetailleDestination.IdConvention = parent.IdConvention
                            contenuDetailleDestination.IdDossPhysique = .ID
                            contenuDetailleDestination.Save(objSession)
                        End If
                    End If
                End If
            End If

        End With

        'Tenter de dupliquer les enfants 

        Dim ListOfChildID As List(Of Long)
        ' The children are read from the source but duplicated under the clone's ID, so this must
        ' run after the clone is saved.
        ListOfChildID = GetDossierPhysiqueChild(Me.ID, objSession)
        For Each idChildVar As Long In ListOfChildID
            Dim idChild As Long = idChildVar
            cmd = New DocumentPhysiqueCommand.DupliquerDocumentPhysiqueCommand(idChild, dossPhysDupl.ID, usager, ConserverClassification, objSession, False, Nothing)
            If Not cmd Is Nothing Then
                cmd.Executer()
            End If
            cmd = Nothing
        Next

    End Sub


    ''' <summary>
    '''   Créer une copie du dossier physique original pour le dupliquer ou pour un événement de déplacement.
    ''' </summary>
    ''' <param name="objSession">Session courante</param>
    ''' <param name="metadataList">Liste des instances de métadonnée à reprendre</param>
    Public Function Clone(ByVal objSession As DALSession, ByRef metadataList As InstanceMetadonneeList) As DossierPhysique

        Dim dosPhyClone As New DossierPhysique

        'Duplication de ObjetSysteme
        'changer le No conv

        dosPhyClone.NumeroIcone = Me.NumeroIcone
        ' The convention is m_idConventionDest, not the source's. Dupliquer sets it before calling
        ' Clone.
        dosPhyClone.IdConvention = m_idConventionDest
        dosPhyClone.Titre = Me.Titre
        dosPhyClone.description = Me.description
        dosPhyClone.Type = Me.Type
        dosPhyClone.IDParent = Me.IDParent
        dosPhyClone.IdUniteAdministrative = Me.IdUniteAdministrative
        dosPhyClone.Volume = Me.Volume
        dosPhyClone.DateOuverture = Me.DateOuverture
        dosPhyClone.DateFermeture = Me.DateFermeture
        dosPhyClone.AnneeFinanciere = Me.AnneeFinanciere
        dosPhyClone.NbrEtiquette = Me.NbrEtiquette
        dosPhyClone.NbrChemise = Me.NbrChemise
        dosPhyClone.Repetitif = Me.Repetitif

        'Copier les dates ; reference director on the parent object

        dosPhyClone.CalendrierConservation = Me.CalendrierConservation
        ' Metadata is returned through the reference parameter and not set on the clone. The
        ' caller decides when to save it.
        dosPhyClone.IdConfidentiality = Me.IdConfidentiality
        metadataList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)

        Return dosPhyClone

    End Function

#End Region 'Private Methods

    Public Overrides Sub Dispose()
        MyBase.DisposeGEDObject()
        ' There is no finalizer work left once the base object is disposed.
        GC.SuppressFinalize(Me)
    End Sub

End Class 'DossierPhysique
