' Represents a stored web address as a document-management object, keeping the address trimmed in
' vm. Save first enforces the administrative-unit rule for DossierGID parents when that parameter
' is on. It then records history entries, inserts or updates through the "url" DAL, and gives new
' objects a standard ACL. While m_logEvenement is set, Save also requests indexing, logs an event
' and saves the history under that event id. Dupliquer copies the address under a destination
' folder and Deplacer moves it; both recompute the administrative unit and classification, then
' merge the destination's template metadata by case-insensitive name. Deplacer turns off Save's
' event logging and logs its own move event instead.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
'''<summary>
'''Définition de la classe qui gère les objets URL.</summary>
Public Class URL
    Inherits GEDObjet

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''Constantes d'erreurs
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Const ERREURDUPLIQUER As String = "Problème à la création d'une instance URL (fonction Dupliquer)"
    ''' <summary>
    ''' Used only by Save's catch block, to record DAL failures before they are rethrown.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Définition de la propriété URL.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private m_url As String = String.Empty
    ''' <summary>
    ''' The setter compares the incoming raw value with the stored trimmed one, so setting " a.com "
    ''' over "a.com" counts as a change and marks the object dirty. Under VB string rules, Nothing
    ''' equals an empty stored value and is ignored in that case.
    ''' </summary>
    Public Property vm() As String
        Get
            Return m_url
        End Get
        Set(ByVal Value As String)
            If Value <> m_url Then
                m_url = Value.Trim
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, Save sends the indexing request, logs the event and persists the pending history
    ''' lists. Deplacer clears it around its own Save call and restores it in a Finally block.
    ''' </summary>
    Dim m_logEvenement As Boolean = True
    ''' <summary>
    ''' Filled by Save before the DAL update, then stamped with the event id and saved once the
    ''' Modifier event is logged.
    ''' </summary>
    Dim m_historiqueModifications As HistoryList = Nothing
    ''' <summary>
    ''' Same life cycle as the modification list, but built on the insert path and saved after the
    ''' Ajouter event.
    ''' </summary>
    Dim m_historiqueCreation As HistoryList = Nothing


    Public Sub New()
        MyBase.New()
        Me.Type = GEDObjetTypes.URL
    End Sub
#Region " Base de données "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' La méthode Save permet de sauver l'objet URL et ses propriétés dans le
    ''' datastore
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Try
            ' The check runs before any write, so a mismatch leaves nothing persisted. It applies
            ' only when the parent is a DossierGID; other parent types accept any administrative
            ' unit.
            If DAL.Parametres.GetParamIsValidateGIDUnitAdm(objSession) Then
                Dim parent As ObjetSysteme = ObjetSysteme.GetObjetSimple(Me.IDParent(), objSession)
                If parent.Type = GEDObjetTypes.DossierGID _
                AndAlso parent.IdUniteAdministrative <> Me.IdUniteAdministrative Then
                    Throw New Commun.DAL.DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                End If
            End If

            Dim typeEvent As TypeEvenement
            Dim objDal As IURLDAL
            typeEvent = TypeEvenement.Ajouter

            objDal = URL.CreateDALURL(objSession)

            ' A positive ID means the object already has a row, so it is updated. An ID of zero or
            ' less takes the insert path.
            If Me.ID > 0 Then
                ' Detailed history is kept when the key is absent or exactly "TRUE". Because VB
                ' treats Nothing as an empty string in "=", an empty value also counts as absent.
                ' Any other value, such as "FALSE", skips history.
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The base diff must run first because it creates the list that
                    ' ValiderModificationsURL appends to. Both diffs must also run before
                    ' UpdateURL, since the URL diff reloads the stored row for comparison.
                    m_historiqueModifications = GEDObjet.ValiderModificationsObjet(Me)        'logging
                    Me.ValiderModificationsURL(objSession)
                End If
                objDal.UpdateURL(Me)
                typeEvent = TypeEvenement.Modifier
            Else
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The base call creates m_historiqueCreation, and
                    ' ConserverHistoriqueCreationURL then appends to it, so this order is
                    ' required.
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)        'logging
                    Me.ConserverHistoriqueCreationURL(objSession)
                End If
                objDal.InsertURL(Me)
                ' Only the insert path builds a standard ACL, derived from the parent loaded again
                ' here. Existing objects keep their current ACL.
                Commun.ACL.DACLManager.GetInstance.CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent(), objSession))
            End If


            ' With logging off, as during Deplacer, there is no indexing request and no event, and
            ' the history lists built above are not saved.
            If m_logEvenement Then
                Dim sendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)

                sendIndexingRequestCommand.Executer()

                ' The event id is kept in IdCreatedEvent. It links the history entries below and
                ' is reused by Dupliquer when it saves the copy's metadata.
                Dim e As Evenement = GestionnaireEvenements.LoguerEvenement(typeEvent, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
                Me.IdCreatedEvent = e.IdEvenement()

                If typeEvent = TypeEvenement.Modifier Then
                    If Not m_historiqueModifications Is Nothing _
                    AndAlso m_historiqueModifications.Count > 0 Then
                        For Each h As History In m_historiqueModifications
                            h.IdEvenement = Me.IdCreatedEvent
                            h.Save(objSession)
                        Next
                    End If
                Else
                    If Not m_historiqueCreation Is Nothing _
                    AndAlso m_historiqueCreation.Count > 0 Then
                        For Each h As History In m_historiqueCreation
                            h.IdEvenement = Me.IdCreatedEvent
                            h.Save(objSession)
                        Next
                    End If
                End If
            End If
        Catch db As Commun.DAL.DALException
            ' Only DALException is logged here. Other exception types leave Save unlogged, and the
            ' bare Throw keeps the original stack trace.
            m_logger.Error("Error in sub save : " & "URL ID=" & ID.ToString(), db)
            Throw
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Supprimer un URL
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' The row is deleted first. The object is then removed from the search index of its own
        ' convention, and a Supprimer event is logged. No history entries are written.
        Dim objDal As IURLDAL = URL.CreateDALURL(objSession)

        Try
            'Elimination de lURL par appel de sa méthode DeleteURL dans la DAL
            objDal.DeleteURL(Me)

            Dim sendObjectRemovalCommand = New Command.SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            sendObjectRemovalCommand.Executer()

            Dim e As Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
        Catch db As Commun.DAL.DALException
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new URL under dosDestinationID and leaves this one untouched. The copy takes the
    ''' destination parent's convention. It keeps the source's administrative unit only when the two
    ''' conventions match; otherwise UniteAdministrativeContexte picks one for the user.
    ''' </summary>
    Public Shadows Sub Dupliquer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)
        Me.ChkArguments(dosDestinationID, usager, objSession)

        Dim parent As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)
        Dim u As New GALMEZA.Weldarex.AlroTo.GED.URL
        Dim metadonneesUnique As InstanceMetadonneeList
        Dim metadonneesTemplate As InstanceMetadonneeList
        With u
            .IdConvention = parent.IdConvention
            .NumeroIcone = Me.NumeroIcone
            .IDParent = dosDestinationID
            .Titre = Me.Titre
            .description = Me.description
            .vm = Me.vm
            If Me.IdConvention = parent.IdConvention Then
                .IdUniteAdministrative = Me.IdUniteAdministrative
            Else
                .IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, parent, usager, objSession)
            End If
            Dim SupprimerConserverClassification As Integer
            ' SupprimerConserverClassification is filled ByRef and reports what happened to the
            ' classification groups during the paste.
            .CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, parent, objSession, SupprimerConserverClassification)
            ' When the result is GroupeTitre or AucunGroupe, the classification code falls back to
            ' the full code, if any. All three subdivision ids are then reset to 0.
            If SupprimerConserverClassification = AttributsClassification.GroupeTitre OrElse SupprimerConserverClassification = AttributsClassification.AucunGroupe Then ' Classification Supprimee (Selon GestionConventionRegroupement)
                If .CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                    .CalendrierConservation.CalendrierCodeClassification.Code = .CalendrierConservation.CalendrierCodeClassComplet
                End If

                .CalendrierConservation.IDSubdivisionNominative = 0
                .CalendrierConservation.IDSubdivisionUniforme = 0
                .CalendrierConservation.IDSubdivisionSpecifique = 0
            End If
            ' A fresh instance has m_logEvenement True, so this Save logs an Ajouter event. That
            ' fills u.ID and u.IdCreatedEvent, which are used further down.
            .Save(objSession)
        End With

        'Met à jour les métadonnées du parent vers l'élément en ordonnant que les valeurs ne pas écrasées
        metadonneesUnique = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)
        ' The template is the destination folder's metadata for URL objects. The next call adds
        ' the auto-creation models for that type to it.
        metadonneesTemplate = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.URL)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.URL, metadonneesTemplate)

        ' Source values take precedence; a template entry is added only when no source entry has
        ' the same lowercased name. Example: source has "Auteur" and the template has "auteur" and
        ' "Projet", so only "Projet" is added.
        If metadonneesTemplate.Count > 0 Then
            Dim arrMetaUnique As New List(Of String)
            For Each i As InstanceMetadonnee In metadonneesUnique
                arrMetaUnique.Add(i.Nom.ToLower)
            Next

            For Each i As InstanceMetadonnee In metadonneesTemplate
                If arrMetaUnique.IndexOf(i.Nom.ToLower) = -1 Then    ' la métadonnée n'existe pas dans la liste de la source
                    metadonneesUnique.Add(i)
                End If
            Next
        End If

        ' The metadata list is read from the source (Me.ID) but saved onto the copy, under the
        ' copy's creation event.
        metadonneesUnique.SaveListAsMetadataSet(objSession, u.ID, u.IdCreatedEvent)
    End Sub

    Public Shadows Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, objSession As Commun.DAL.DALSession)
        Me.ChkArguments(dosDestinationID, usager, objSession)

        ' Captured before IDParent is reassigned, so the old parent's content dates can be
        ' refreshed after the move.
        Dim oldparentid As Long = Me.IDParent

        Me.IDParent = dosDestinationID

        Dim parent As AlroTo.GED.ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)

        Dim entityHierarchy = Commun.ACL.DACLManager.GetInstance()
        ' The ACL is looked up by this object's SID and re-parented to the destination's SID. If
        ' there is no ACL, this step is skipped.
        Dim acl = entityHierarchy.GetACL(Me.GetSID())

        If Not acl Is Nothing Then
            acl.SIDParent = parent.GetSID()
            entityHierarchy.UpdateACL(objSession, acl)
        End If

        Dim dalObjet As GED.DAL.IObjetDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), GED.DAL.IObjetDAL)
        ' Only the stored convention is updated here. Nothing in this method reassigns
        ' Me.IdConvention, so later checks still compare the original convention with the
        ' destination's.
        If Me.IdConvention <> parent.IdConvention Then
            dalObjet.UpdateIdConvention(parent.IdConvention, Me.ID)
        End If
        ' The state is saved before ObtenirClassificationPaste replaces the calendar. It is
        ' restored only when the move crosses conventions.
        Dim etatTMP As Commun.EtatsCalendrier = Me.CalendrierConservation.Etat()
        Dim SupprimerConserverClassification As Integer
        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, parent, objSession, SupprimerConserverClassification)
        If Me.IdConvention <> parent.IdConvention Then
            Me.IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, parent, usager, objSession)
            Me.CalendrierConservation.Etat = etatTMP
        End If

        If SupprimerConserverClassification = AttributsClassification.GroupeTitre OrElse SupprimerConserverClassification = AttributsClassification.AucunGroupe Then ' Classification Supprimee (Selon GestionConventionRegroupement)
            If Me.CalendrierConservation.CalendrierCodeClassComplet IsNot Nothing Then
                Me.CalendrierConservation.CalendrierCodeClassification.Code = Me.CalendrierConservation.CalendrierCodeClassComplet
            End If

            Me.CalendrierConservation.IDSubdivisionNominative = 0
            Me.CalendrierConservation.IDSubdivisionUniforme = 0
            Me.CalendrierConservation.IDSubdivisionSpecifique = 0
        End If
        ' This suppresses Save's Modifier event, indexing and history saving, so the move is
        ' logged only as the Deplacer event below. The Finally block restores the flag even if
        ' Save throws.
        m_logEvenement = False
        Try
            Me.Save(objSession)
        Finally
            m_logEvenement = True
        End Try

        ' A zero old parent means there is no previous folder to update. Otherwise its content
        ' dates take the current time and the current thread principal's name.
        If oldparentid <> 0 Then
            dalObjet.UpdateContentDatesOfParent(oldparentid, Nothing, String.Empty, DateTime.Now, System.Threading.Thread.CurrentPrincipal.Identity.Name)
        End If

        Dim e As GED.Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)

        'Met à jour les métadonnées du parent vers l'élément en ordonnant que les valeurs ne pas écrasées
        Dim metadonneesUnique As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)
        Dim metadonneesTemplate As GED.InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.URL)
        GED.ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.URL, metadonneesTemplate)

        If metadonneesTemplate.Count > 0 Then
            Dim arrMetaUnique As New List(Of String)
            For Each i As InstanceMetadonnee In metadonneesUnique
                arrMetaUnique.Add(i.Nom.ToLower)
            Next

            For Each i As InstanceMetadonnee In metadonneesTemplate
                If arrMetaUnique.IndexOf(i.Nom.ToLower) = -1 Then    ' la métadonnée n'existe pas dans la liste de la source
                    metadonneesUnique.Add(i)
                End If
            Next
        End If

        ' Unlike Dupliquer, no event id is passed when the merged metadata is saved.
        metadonneesUnique.SaveListAsMetadataSet(objSession, Me.ID)

        ' The object is indexed under the destination convention. If the convention changed, it is
        ' then removed from the old convention's index.
        Dim sendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.ID, parent.IdConvention, objSession)
        sendIndexingRequestCommand.Executer()

        If (Me.IdConvention <> parent.IdConvention) Then
            Dim sendObjectRemovalCommand = New Command.SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            sendObjectRemovalCommand.Executer()
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' La méthode GetURL permet d'obtenir un objet URL à partir de son ID.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetURL(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As URL
        'Création de l'objet URL
        Dim objDal As IURLDAL = URL.CreateDALURL(objSession)
        Return objDal.FetchURL(id, True)
    End Function

    Public Shared Function GetURLSimple(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As URL
        'Création de l'objet URL
        Dim objDal As IURLDAL = URL.CreateDALURL(objSession)
        Return objDal.FetchURL(id, False)
    End Function

#End Region

#Region "Méthodes Privées"


    ''' <summary>
    ''' Resolves the DAL registered under the key "url" for the given session; every data operation
    ''' in this class goes through it.
    ''' </summary>
    Private Shared Function CreateDALURL(ByVal objSession As Commun.DAL.DALSession) As IURLDAL
        'Boîte à outils qui récupère l'object DAL de la session
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "url"), IURLDAL)
    End Function

    ''' <summary>
    ''' Reloads the stored URL with a full fetch and adds a history entry carrying the new address
    ''' only if vm differs. m_historiqueModifications must already exist; Save creates it just
    ''' before this call.
    ''' </summary>
    Private Sub ValiderModificationsURL(ByVal objSession As Commun.DAL.DALSession)
        Dim objReference As URL = URL.GetURL(Me.ID, objSession)
        Dim mh As History
        If Me.vm <> objReference.vm Then
            mh = New History
            mh.IdColumnName = History.HistoryColumnName.ModificationObjet
            mh.ColumnValue = vm
            mh.ColumnTitle = "URL"
            m_historiqueModifications.Add(mh)
        End If
    End Sub

    ''' <summary>
    ''' Always adds exactly one creation entry with the current address, even when it is empty.
    ''' m_historiqueCreation must already have been created by Save.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationURL(ByVal objSession As Commun.DAL.DALSession)
        Dim mh As History
        mh = New History
        mh.IdColumnName = History.HistoryColumnName.ModificationObjet
        mh.ColumnValue = vm
        mh.ColumnTitle = "URL"

        m_historiqueCreation.Add(mh)
    End Sub

#End Region

End Class
