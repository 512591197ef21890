Imports System.ComponentModel
Imports System.Configuration
Imports System.IO
Imports System.Threading
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL


''' <summary>
'''     Représente un document physique précis (ou document physique)
''' </summary>
Public Class DocumentPhysique

    Inherits GEDObjet

    ''' <summary>
    ''' Shared by all instances.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    '''     Adresse physique (path) du document sur disque (repository).
    ''' </summary>
    Private m_documentPhysique As String = String.Empty


    Private m_titre As String = String.Empty

    Private m_description As String = String.Empty
    ''' <summary>
    '''     Date que l'usager indique à ce document lors de l'archivage.
    ''' </summary>
    Private m_dateDuDocument As Date = Date.MinValue


    ''' <summary>
    ''' When False, Save sends no indexing request, logs no event and saves no history rows.
    ''' Deplacer turns it off around its own Save.
    ''' </summary>
    Private m_logEvenement As Boolean = True


    ''' <summary>
    '''     La liste passée passée soit à partir de l'instance ou du BD par la méthode
    '''     statique: ValiderModificationObjet(id as integer)
    ''' </summary>
    Private m_historiqueModifications As HistoryList = Nothing

    ''' <summary>
    '''     La liste passée passée soit à partir de l'instance ou du BD par la méthode
    '''     statique: ConserverHistoriqueCreation(id as integer)
    ''' </summary>
    Private m_historiqueCreation As HistoryList = Nothing


    Public Sub New()
        ' Sets the object type so the base class treats this instance as a physical document.
        Type = GEDObjetTypes.DocumentPhysique

    End Sub


#Region " Properties "


    ''' <summary>
    '''     Adresse physique (path) du document sur disque (repository).
    ''' </summary>
    Public Property vk() As String
        Get
            Return m_documentPhysique
        End Get
        Set(ByVal value As String)
            ' The comparison is made before trimming. Assigning the same text with extra
            ' spaces still marks the object dirty.
            If value <> m_documentPhysique Then
                m_documentPhysique = value.Trim
                MarkDirty(True)
            End If
        End Set
    End Property


#End Region


#Region " Document Physique Methods "

    ''' <summary>
    '''     Retourne une instance de document physique selon l'id passé.
    ''' </summary>
    Public Overloads Shared Function ObtenirDocumentPhysique(ByVal id As Long,
                                                             ByVal objSession As DALSession) As DocumentPhysique
        ' True also loads linked objects (indexes and references). The Simple variant passes
        ' False.
        Return CreateDALDocumentPhysique(objSession).ObtenirDocumentPhysique(id, True)
    End Function

    ''' <summary>
    '''     Retourne une instance de document physique selon l'id passé.
    '''     N'inclue pas les autres objets liés (indexes et réf).
    ''' </summary>
    Public Overloads Shared Function ObtenirDocumentPhysiqueSimple(ByVal id As Long,
                                                                   ByVal objSession As DALSession) As DocumentPhysique
        Return CreateDALDocumentPhysique(objSession).ObtenirDocumentPhysique(id, False)
    End Function

    Private Shared Function CreateDALDocumentPhysique(ByVal objSession As DALSession) As IDocumentPhysiqueDAL
        Return DirectCast(DALFactory.GetDAL(objSession, "documentPhysique"), IDocumentPhysiqueDAL)
    End Function

    ''' <summary>
    ''' Only the document date is compared with the stored state. A difference is appended as
    ''' yyyy-MM-dd. m_historiqueModifications must already be set, which Save does first.
    ''' </summary>
    Private Sub ValiderModificationsDocumentPhysique(ByVal objSession As DALSession)
        Dim dernierEtat As DocumentPhysique = DocumentPhysique.ObtenirDocumentPhysique(Me.ID, objSession)

        If DateDuDocument <> dernierEtat.DateDuDocument Then
            Dim hist As New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnValue = DateDuDocument.ToString("yyyy-MM-dd")
            hist.ColumnTitle = My.Resources.DocumentPhysique.DateDocument
            m_historiqueModifications.Add(hist)
        End If


    End Sub

    ''' <summary>
    ''' Creation history records the document date in yyyy-MM-dd. m_historiqueCreation must
    ''' already be set by Save.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationDocumentPhysique(ByVal objSession As DALSession)
        Dim hist As New History
        hist.IdColumnName = History.HistoryColumnName.ModificationObjet
        hist.ColumnValue = DateDuDocument.ToString("yyyy-MM-dd")
        hist.ColumnTitle = My.Resources.DocumentPhysique.DateDocument
        m_historiqueCreation.Add(hist)
    End Sub

    ''' <summary>
    '''     Sauvegarder le document physique.
    '''     L'objet DocumentPhysique doit avoir été instancié par la méthode ObtenirDocumentPhysique
    '''     Si l'objet est un nouveau document physique, il doit être instancié avec une nouvelle instance
    '''     et la clé primaire doit être &lt;= 0.
    ''' </summary>
    Public Overloads Overrides Sub Save(ByVal objSession As DALSession)
        Try
            Dim typeOfUpdt As TypeEvenement = TypeEvenement.Ajouter
            Dim DALDocumentPhysique As IDocumentPhysiqueDAL = CreateDALDocumentPhysique(objSession)

            ' ID > 0 means an update. Anything else is inserted and gets a standard ACL
            ' derived from its parent.
            If ID > 0 Then
                'Vérifier si l'historisation doit être conservée
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The history must be built before MettreAJourDocumentPhysique, because it
                    ' compares against the stored state that the update overwrites.
                    m_historiqueModifications = GEDObjet.ValiderModificationsObjet(Me)
                    Me.ValiderModificationsDocumentPhysique(objSession)
                End If

                DALDocumentPhysique.MettreAJourDocumentPhysique(Me)
                typeOfUpdt = TypeEvenement.Modifier
            Else
                'Vérifier si l'historisation doit être conservée
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(Me)
                    Me.ConserverHistoriqueCreationDocumentPhysique(objSession)
                End If
                DALDocumentPhysique.InsererDocumentPhysique(Me)

                'Créer le ACL du document complet
                DACLManager.GetInstance().CreerACLStandard(objSession, Me,
                                                           ObjetSysteme.GetObjetSimple(IDParent, objSession))
            End If


            If m_logEvenement Then
                Dim SRC As New Command.SendIndexingRequestCommand(ID, IdConvention, objSession)
                SRC.Executer()

                ' The history rows are saved after the event is logged because each one needs
                ' the event id.
                Dim evt As Evenement = GestionnaireEvenements.LoguerEvenement(typeOfUpdt, ID, GEDEntiteTypes.GEDObjet, Titre, objSession)
                IdCreatedEvent = evt.IdEvenement

                'Maintenant que le document physique est updaté/inserté
                'il faut update/inserer les historiques de modif liés à l'événement
                If typeOfUpdt = TypeEvenement.Modifier Then
                    If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                        For Each obj As History In m_historiqueModifications
                            obj.IdEvenement = IdCreatedEvent
                            obj.Save(objSession)
                        Next
                    End If
                ElseIf typeOfUpdt = TypeEvenement.Ajouter Then
                    If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                        For Each obj As History In m_historiqueCreation
                            obj.IdEvenement = IdCreatedEvent
                            obj.Save(objSession)
                        Next
                    End If
                End If

                If evt IsNot Nothing Then
                    evt.Dispose()
                End If

            End If

        Catch objException As DALException
            ' Only DALException is logged here. Other exceptions propagate without a log
            ' entry.
            m_logger.[Error]("Error in sub save : Document physique ID=" & ID.ToString, objException)
            Throw
        End Try
    End Sub


    Public Overloads Overrides Sub Delete(ByVal objSession As DALSession)
        Dim objCirculationContexte As New CirculationContexte()
        Try
        objCirculationContexte.Init(
            DirectCast(DALFactory.GetDAL(objSession, "DocumentPhysiqueCirculation"), ICirculationDAL))
        ' The document cannot be deleted while it has an active circulation. Nothing is
        ' removed in that case.
        If objCirculationContexte.ObtenirListActiveCirculationBy(ID).Count > 0 Then
            Throw New CirculationFoundException(DALException.GetErrorMessage("CirculationFoundException"))
        End If

            ' The removal request and the Supprimer event follow the database delete, so a
            ' failed delete sends neither.
            CreateDALDocumentPhysique(objSession).SupprimerDocumentPhysique(Me)
            Dim SOR As New Command.SendObjectRemovalCommand(ID, IdConvention, objSession)
            SOR.Executer()
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, ID, GEDEntiteTypes.GEDObjet, Titre,
                                                   objSession)
        Catch objException As DALException
            Throw
        Finally
            ' Runs on every path, including the rethrow.
            objCirculationContexte.Dispose()
        End Try
    End Sub

    ''' <summary>
    '''     Déplacer un document physique
    '''     Le document physique ne garde pas de références vers son futur emplacement de classement par le fait que
    '''     son emplacement est physique.
    '''     Il s'agit donc de trouver le nCodeJustificatif de destination et de changer le IDParent pour le nouveau.
    ''' </summary>
    ''' <param name="docDestinationID">ID du nCodeJustificatif destination</param>
    Public Sub Deplacer(ByVal docDestinationID As Long, ByVal objSession As DALSession)
        ' The original parent is kept so its content dates can be refreshed after the move.
        Dim originalIdParent As Long = IDParent
        Dim objCodeJusDest As ObjetSysteme
        IDParent = docDestinationID
        objCodeJusDest = ObjetSysteme.GetParent(docDestinationID, objSession)
        Dim objOriginalParentACL As ACL

        'Modifier l'ACL parent
        Dim objACLManager As DACLManager = DACLManager.GetInstance()
        objOriginalParentACL = objACLManager.GetACL(GetSID)
        If objOriginalParentACL IsNot Nothing Then
            ' The document's ACL is re-parented to the destination's parent object.
            objOriginalParentACL.SIDParent = objCodeJusDest.GetSID()
            objACLManager.UpdateACL(objSession, objOriginalParentACL)
        End If

        Dim objDALObjet As IObjetDAL = DirectCast(DALFactory.GetDAL(objSession, "Objet"), IObjetDAL)

        ' Only the stored convention is changed here. This instance's IdConvention keeps its
        ' old value, so the later check still sees the original convention.
        If IdConvention <> objCodeJusDest.IdConvention Then
            'Mettre à jour l'idconvention
            objDALObjet.UpdateIdConvention(objCodeJusDest.IdConvention, ID)
        End If


        'Sauvegarder le document physique
        m_logEvenement = False
        ' Saved with logging off, so no Modifier event and no indexing request are sent. A
        ' single Deplacer event is logged below instead.
        Try
            Save(objSession)
        Finally
            m_logEvenement = True
        End Try

        'Mettre à jour les dates de modifications du parent original
        If originalIdParent <> 0 Then
            ' Skipped when the document had no parent (0).
            objDALObjet.UpdateContentDatesOfParent(originalIdParent, Date.MinValue, String.Empty, Date.Now,
                                                   Thread.CurrentPrincipal.Identity.Name)
        End If

        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, ID, GEDEntiteTypes.GEDObjet, Titre, objSession)

        ' Indexing uses the destination convention. A removal request goes to the old
        ' convention only when the two differ.
        Dim SRC As New Command.SendIndexingRequestCommand(ID, objCodeJusDest.IdConvention, objSession)
        SRC.Executer()

        If IdConvention <> objCodeJusDest.IdConvention Then
            Dim SOR As New Command.SendObjectRemovalCommand(ID, IdConvention, objSession)
            SOR.Executer()
        End If


        If objCodeJusDest IsNot Nothing Then objCodeJusDest.Dispose()
        If objOriginalParentACL IsNot Nothing Then objOriginalParentACL.Dispose()
    End Sub


    ''' <summary>
    '''     Duplique un document physique.
    '''     L'objet instancié doit être le document physique à dupliquer.
    ''' </summary>
    ''' <param name="docDestinationID">ID du nCodeJustificatif destination</param>
    ''' <param name="usager">Nom de l'usager effectuant la duplication</param>
    Public Sub Dupliquer(ByVal docDestinationID As Long, ByVal usager As String, ByVal objSession As DALSession, ByVal copieReferences As Boolean, ByRef alrotoPrincipal As AlrotoPrincipal)
        Dim objMetadata As InstanceMetadonneeList = Nothing
        ' Clone fills objMetadata (ByRef) with the source document's metadata.
        Dim objFileClone As GED.DocumentPhysique = Me.Clone(objSession, docDestinationID, objMetadata)

        With objFileClone
            'Sauvegarder le document
            .Save(objSession)
            ' The metadata is saved under the clone's new ID and its creation event. The clone
            ' keeps logging on, so Save sets IdCreatedEvent.
            objMetadata.SaveListAsMetadataSet(objSession, .ID, .IdCreatedEvent)
        End With

        'Si les références doivent être copiés
        If copieReferences AndAlso alrotoPrincipal IsNot Nothing Then
            Dim objObjetCloneList As GEDOjetList
            objObjetCloneList = GEDObjet.DuplicateReferences(Me.ID, objSession, alrotoPrincipal)

            'Dupliquer les références vers le nouveau document ainsi que pour la même liste de dossiers liés.
            Dim appRef As ObjetRef = Nothing

            If objObjetCloneList.Count > 0 Then
                For Each objObjetClone As GED.GEDObjet In objObjetCloneList
                    ' Each duplicated object gets a Reference link from the new document.
                    appRef = New GED.ObjetRef(objFileClone.ID, objObjetClone.ID, ObjetRefTypes.ManuallyObjectReference)
                    GED.ObjetRef.InsertObjetRef(objSession, appRef)
                Next
            End If
            If appRef IsNot Nothing Then appRef.Dispose()
        End If


        If objMetadata IsNot Nothing Then objMetadata.Dispose()
        If objFileClone IsNot Nothing Then objFileClone.Dispose()
    End Sub


    ''' <summary>
    ''' Builds an unsaved copy with the default ID, so Save inserts it. The physical path (vk)
    ''' is not copied. IdConvention comes from the destination's parent, not from this document.
    ''' </summary>
    Public Function Clone(ByVal objSession As DALSession, ByVal docDestinationID As Long,
                          ByRef metadataList As InstanceMetadonneeList) As DocumentPhysique
        Dim objCodeJusDest As ObjetSysteme = ObjetSysteme.GetParent(docDestinationID, objSession)
        Dim ClonedFile As New GED.DocumentPhysique

        ClonedFile.IDParent = docDestinationID
        ClonedFile.Titre = Titre
        ClonedFile.NumeroIcone = NumeroIcone
        ClonedFile.IdConvention = objCodeJusDest.IdConvention
        ClonedFile.description = description
        ClonedFile.DateDuDocument = DateDuDocument
        ClonedFile.CalendrierConservation = CalendrierConservation
        ClonedFile.IdConfidentiality = IdConfidentiality


        ' The source document's metadata is returned for the caller to save under the new ID.
        metadataList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, ID)

        If objCodeJusDest IsNot Nothing Then objCodeJusDest.Dispose()
        Return ClonedFile
    End Function


    Public Overrides Sub Dispose()
        ' Releases the base object's resources. SuppressFinalize then skips finalization.
        Me.DisposeGEDObject()
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
