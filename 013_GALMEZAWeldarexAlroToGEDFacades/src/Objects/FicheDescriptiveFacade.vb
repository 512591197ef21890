' Provides the data operations for descriptive records ("fiches descriptives") on top of an
' IFicheDescriptiveDAL taken from the DAL factory. The lookup, delete and restore methods pass
' straight through to that DAL. Save runs the main flow: it opens a transaction if none is active,
' gathers history entries, creates standard ACLs for new records, persists the record, and then,
' while m_logEvenement is set, sends an indexing request, logs an event, ties the history entries
' to that event and saves the metadata as a metadata set. The two Creer methods copy fields from
' an existing file or email onto the fiche and then call Save. The history lists are instance
' fields that Save fills before the DAL call and reads after it.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports System.Configuration
Imports GALMEZA.AntiXSSProtection

Namespace Objects
    Public Class FicheDescriptiveFacade
        Inherits Facades(Of IFicheDescriptiveDAL, FicheDescriptive)
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "

        Private Shared m_logger As Logger = LoggingManager.GetLogger()
        ''' <summary>
        ''' Filled by Save when it updates an existing record, then read later in the same Save call
        ''' to stamp each entry with the new event id.
        ''' </summary>
        Private m_historiqueModifications As HistoryList = Nothing
        ''' <summary>
        ''' Filled by Save when it creates a record; ConserverHistoriqueCreationFicheDescriptive
        ''' appends to it, so it must be set before that method runs.
        ''' </summary>
        Private m_historiqueCreation As HistoryList = Nothing
#Region "Proprietes internes de la classe Logger"
        ''' <summary>
        ''' Gates everything Save does after the DAL write: indexing, event logging, history saving
        ''' and metadata saving. Nothing in this class changes it from True.
        ''' </summary>
        Private m_logEvenement As Boolean = True
#End Region

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Resolves the DAL for this entity by asking the factory for the name "FicheDescriptive"
        ''' with the given session.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property OnGetDal(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of FicheDescriptive)
            Get
                Return Me.DALFactory.GetDAL(session, "FicheDescriptive")
            End Get
        End Property


#Region "methodes GetByObjetProprietaire"
        Public Function GetByObjetProprietaire(ByVal session As DALSession, ByVal ObjetIDProprietaire As Long) As GED.FicheDescriptive
            ' The DAL is cast to IFicheDescriptiveDAL to reach the owner lookup. The owner id is
            ' the file or email id that the Creer methods store in IDObjetProperietaire.
            Return CType(Me.CreateDal(session), IFicheDescriptiveDAL).GetByObjetProprietaire(ObjetIDProprietaire)
        End Function

        ''' <summary>
        ''' Soft delete through the DAL, followed by a Supprimer event for the object. No
        ''' transaction is opened here, so the caller's session state applies.
        ''' </summary>
        Public Sub DeleteFicheDescriptive(ByVal session As DALSession, ByVal obj As GEDObjet)

            CType(Me.CreateDal(session), IFicheDescriptiveDAL).DeleteFicheDescriptive(obj)
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GEDEntiteTypes.GEDObjet, obj.Titre, session)
        End Sub

        ''' <summary>
        ''' Unlike DeleteFicheDescriptive, this logs no event.
        ''' </summary>
        Public Sub DeleteFicheDescriptivePermanently(ByVal session As DALSession, ByVal obj As GEDObjet)
            CType(Me.CreateDal(session), IFicheDescriptiveDAL).DeleteFicheDescriptivePermanently(obj)
        End Sub

        ''' <summary>
        ''' Restores through the DAL and logs no event.
        ''' </summary>
        Public Sub RestoreFicheDescriptive(ByVal session As DALSession, ByVal obj As GEDObjet)

            CType(Me.CreateDal(session), IFicheDescriptiveDAL).RestoreFicheDescriptive(obj)
        End Sub

#End Region


#Region "Methodes de sauvegarde"
        ''' <summary>
        ''' Save method for remote scenario
        ''' </summary>
        ''' <param name="obj">La fiche descriptive à sauvegarder</param>
        ''' <param name="objInstanceMetadonneeList">La liste d'instances de métadonnées à sauvegarder.</param>
        ''' <returns>The saved fiche descriptive object</returns>
        ''' <remarks>For fiches descriptives, the Save method is always called with an objInstanceMetadonnee list (backed by a metadata set)
        ''' since the creation of such objects involve an initial schema and metadataset.</remarks>
        Public Function Save(ByVal obj As FicheDescriptive, ByVal objInstanceMetadonneeList As InstanceMetadonneeList, ByVal objSession As DALSession) As FicheDescriptive

            ' True only when this call opened the transaction, so only this call commits or rolls
            ' back. When the caller already holds a transaction, that caller decides.
            Dim TransactionDemander As Boolean
            Dim idObjet As Long
            Dim typeEven As TypeEvenement = TypeEvenement.Ajouter
            Try
                If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    TransactionDemander = True
                    objSession.BeginTransaction()
                End If

                ' The id is captured before the DAL save because the saved object replaces obj.
                ' Zero marks a new record, and the later metadata branch relies on this captured
                ' value.
                idObjet = obj.ID

                If idObjet = 0 Then
                    ' Detailed history is on when the setting is missing, empty or equal to
                    ' "TRUE". VB treats an empty string as equal to Nothing.
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                        m_historiqueCreation = GEDObjet.ConserverHistoriqueCreation(obj)
                        ' Adds the document-date entry to the list created on the line above.
                        ConserverHistoriqueCreationFicheDescriptive(obj, objSession)
                    End If

                    ' ACL_MODIF: création des droits standard. 
                    ' Le nom anglais restera ACL jusqu'à ce que l'on trouve mieux
                    GALMEZA.Weldarex.AlroTo.Commun.ACL.DACLManager.GetInstance.CreerACLStandard(objSession, obj,
                                ObjetSysteme.GetObjetSimple(obj.IDParent, objSession))

                Else
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                        m_historiqueModifications = GEDObjet.ValiderModificationsObjet(obj)
                    End If

                    ' For an existing record, the pending changes are collected before the DAL
                    ' save, and the event type becomes Modifier.
                    typeEven = TypeEvenement.Modifier
                End If

                ' The DAL result replaces obj, so the later steps use the saved object and its id.
                obj = Me.CreateDal(objSession).Save(obj)

                If m_logEvenement Then
                    Dim objCommand As SendIndexingRequestCommand = New SendIndexingRequestCommand(obj.ID, obj.IdConvention, objSession)
                    objCommand.Executer()

                    ' The event id is stored on the fiche and reused as the link for every history
                    ' entry and for the metadata set saved below.
                    Dim objEvent As Evenement = GestionnaireEvenements.LoguerEvenement(typeEven, obj.ID, GEDEntiteTypes.GEDObjet, obj.Titre, objSession)
                    obj.IdCreatedEvent = objEvent.IdEvenement

                    If typeEven = TypeEvenement.Modifier Then
                        ' A null or empty list saves nothing; otherwise each entry gets the event
                        ' id before it is saved in the same session.
                        If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                            For Each historique As History In m_historiqueModifications
                                historique.IdEvenement = obj.IdCreatedEvent
                                historique.Save(objSession)
                            Next
                        End If
                    ElseIf typeEven = TypeEvenement.Ajouter Then
                        If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                            For Each historique As History In m_historiqueCreation
                                historique.IdEvenement = obj.IdCreatedEvent
                                historique.Save(objSession)
                            Next
                        End If
                    End If


                    ' Uses the id captured before saving. For a new record, creation history for
                    ' the metadata is recorded first, then the list is saved. For an existing
                    ' record, metadata changes are validated against the fiche id first, then the
                    ' list is saved. A null list skips both.
                    If idObjet = 0 Then
                        'Cas des documents nouvellement créés
                        If objInstanceMetadonneeList Is Nothing = False Then
                            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                                objInstanceMetadonneeList.ConserverHistoriqueMetaDonneeCreation(objSession, obj.IdCreatedEvent)
                            End If
                            objInstanceMetadonneeList.SaveListAsMetadataSet(objSession, obj.ID, obj.IdCreatedEvent)
                        End If
                    Else
                        If objInstanceMetadonneeList Is Nothing = False Then
                            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                                objInstanceMetadonneeList.ValiderModificationsMetadonnees(objSession, obj.ID, obj.IdCreatedEvent)
                            End If
                            objInstanceMetadonneeList.SaveListAsMetadataSet(objSession, obj.ID, obj.IdCreatedEvent)
                        End If
                    End If
                End If

                If TransactionDemander Then
                    objSession.CommitTransaction()
                End If

            Catch ex As Exception

                ' Rolls back only a transaction this call opened and that is still active, leaving
                ' a caller's transaction alone.
                If (TransactionDemander And objSession.TransactionState = DALSession.TransactionStates.InTransaction) Then
                    objSession.RollbackTransaction()
                End If

                ' Any failure is rethrown as a CommandException that keeps the original exception
                ' as its inner exception.
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'Save': " + ex.Message, ex)
            End Try

            Return obj
        End Function
#End Region

#Region "Methode de creation"
        ''' <summary>
        ''' ByRef lets the caller receive the object returned by Save. The fiche takes the file's
        ''' convention, parent, administrative unit, confidentiality and date, and records the file
        ''' as its owner.
        ''' </summary>
        Public Sub CreerFicheDescriptiveFichier(ByRef objFiche As FicheDescriptive, ByVal idFichier As Long, ByVal objSession As DALSession)

            Dim objFichier As Fichier = Fichier.GetFichier(idFichier, objSession)

            objFiche.FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Fichier
            objFiche.Type = GEDObjetTypes.FicheDescriptive
            objFiche.IdConvention = objFichier.IdConvention
            objFiche.IDParent = objFichier.IDParent
            objFiche.IdUniteAdministrative = objFichier.IdUniteAdministrative
            objFiche.CalendrierConservation = objFichier.CalendrierConservation
            ' After the file's retention calendar is taken over, its state on the fiche is set to
            ' Aucun.
            objFiche.CalendrierConservation.Etat = EtatsCalendrier.Aucun
            objFiche.IdConfidentiality = objFichier.IdConfidentiality
            objFiche.IDObjetProperietaire = objFichier.ID
            ' The text is decoded and then encoded, so input that is already encoded ends up
            ' encoded once. For example, "&amp;" becomes "&" and then "&amp;" again, not
            ' "&amp;amp;".
            objFiche.Titre = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objFichier.Titre))
            objFiche.description = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objFichier.description))
            ' The file name comes from the file's current version.
            objFiche.NomFichier = objFichier.VersionCourrante.NomFichier
            ' The file's icon number is kept as the content type, while the fiche shows its own
            ' "fichedescriptive" icon.
            objFiche.TypeContenu = objFichier.NumeroIcone
            objFiche.NumeroIcone = "fichedescriptive"
            objFiche.DateDuDocument = objFichier.DateDuDocument
            ' The file's metadata instances are saved as the fiche's metadata set through Save.
            Dim objInstanceMetadonneeList As InstanceMetadonneeList = objFichier.GetMetadataInstanceList
            objFiche = Me.Save(objFiche, objInstanceMetadonneeList, objSession)

        End Sub

        ''' <summary>
        ''' Same flow as the file variant, but it also copies the email's sender, recipient, copy,
        ''' subject, message, delivery and RTF-body fields. Only the text fields go through the
        ''' decode-then-encode step.
        ''' </summary>
        Public Sub CreerFicheDescriptiveEmail(ByRef objFiche As FicheDescriptive, ByVal idEmail As Long, ByVal objSession As DALSession)

            Dim objEmail As Email = Email.GetEmail(idEmail, objSession)

            objFiche.FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Courriel
            objFiche.Type = GEDObjetTypes.FicheDescriptive
            objFiche.IdConvention = objEmail.IdConvention
            objFiche.IDParent = objEmail.IDParent
            objFiche.IdUniteAdministrative = objEmail.IdUniteAdministrative
            objFiche.CalendrierConservation = objEmail.CalendrierConservation
            objFiche.CalendrierConservation.Etat = EtatsCalendrier.Aucun
            objFiche.IdConfidentiality = objEmail.IdConfidentiality
            objFiche.IDObjetProperietaire = objEmail.ID
            objFiche.Titre = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.Titre))
            objFiche.description = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.description))
            objFiche.From = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.From))
            objFiche.SentTo = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.SentTo))
            objFiche.CopyTo = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.CopyTo))
            objFiche.BlindCopyTo = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.BlindCopyTo))
            objFiche.Subject = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.Subject))
            objFiche.Message = AntiXSSProtectionService.EncodeHTML(AntiXSSProtectionService.DecodeHTML(objEmail.Message))
            objFiche.DeliveredDate = objEmail.DeliveredDate
            objFiche.TypeEmail = objEmail.TypeEmail
            objFiche.IdBodyRTF = objEmail.IdBodyRTF
            objFiche.UniqueFileNameBodyRTF = objEmail.UniqueFileNameBodyRTF

            ' The content type is not set here, unlike the file variant.
            objFiche.NumeroIcone = "fichedescriptive"
            objFiche.DateDuDocument = objEmail.DateDuDocument
            ' The email's metadata instances are saved as the fiche's metadata set through Save.
            Dim objInstanceMetadonneeList As InstanceMetadonneeList = objEmail.GetMetadataInstanceList
            objFiche = Me.Save(objFiche, objInstanceMetadonneeList, objSession)

        End Sub

        ''' <summary>
        ''' Adds one creation history entry holding the document date as year-month-day with dashes,
        ''' titled with the "DateDocument" resource. m_historiqueCreation must not be Nothing; Save
        ''' assigns it just before calling this method.
        ''' </summary>
        Private Sub ConserverHistoriqueCreationFicheDescriptive(ByVal obj As FicheDescriptive, ByVal objSession As DALSession)

            Dim enrgHistory As History = New History
            enrgHistory.IdColumnName = History.HistoryColumnName.ModificationObjet
            enrgHistory.ColumnValue = obj.DateDuDocument.ToString("yyyy-MM-dd")
            enrgHistory.ColumnTitle = My.Resources.ResourceGlobal.ResourceManager.GetString("DateDocument")
            m_historiqueCreation.Add(enrgHistory)

        End Sub

#End Region

    End Class
End Namespace
