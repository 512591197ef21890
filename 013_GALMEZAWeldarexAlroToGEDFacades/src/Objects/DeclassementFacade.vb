Imports System.Web.ApplicationServices
Imports System.Configuration
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports System.Web
Imports System.Net
Imports GraphDataManager
Imports GraphAPIClient

Namespace Objects
''' <summary>
'''  Classe Facade pour la gestion de Declassement
''' </summary>
Public Class DeclassementFacade
    Implements IDeclassementFacade

#Region "Methods"

    ''' <summary>
    ''' Pushes both the transfer date and the disposition date one year forward. This only happens
    ''' for an active calendar whose active delay is counted in years, months or days and whose
    ''' transfer date is set; otherwise nothing is saved or logged. A missing disposition date is
    ''' first set to now, so it ends up one year from now. AddYears keeps month and day, and clamps
    ''' February 29 to February 28 when the target year is not a leap year.
    ''' </summary>
    Public Sub Prolonger1anDateTransfert(ByVal id As Long, ByVal objSession As DALSession) Implements IDeclassementFacade.Prolonger1anDateTransfert
        Dim objDA As DelaisConservation = Nothing
        ' The object is loaded by id from the session; the changes below only reach storage
        ' through UpdateObjet.
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjet(id, objSession)

        ' A calendar-less object gets a fresh Calendrier so the checks below read its properties
        ' instead of Nothing; nothing is saved unless that calendar passes the Actif check.
        Dim objCalendrierConservation As Calendrier = objObjet.CalendrierConservation

        If objCalendrierConservation Is Nothing Then
            objCalendrierConservation = New Calendrier()
        End If

        ' The copy type selects which exemplaire entry of the rule supplies the active-period
        ' delay; the same four-way choice is repeated for every delay lookup in this class.
        If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
            objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
        ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
            objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif)
        ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
            objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
        ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
            objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif)
        End If


        If objCalendrierConservation.Etat = EtatsCalendrier.Actif Then
            If objDA.TypeDelais = DelaisType.ANNEES OrElse objDA.TypeDelais = DelaisType.Mois OrElse objDA.TypeDelais = DelaisType.JOURS Then
                ' Comparing a Date with Nothing compares it with the default Date value, so an
                ' unset transfer date makes the whole call a no-op.
                If objCalendrierConservation.DateTransfert <> Nothing Then
                    If objCalendrierConservation.DateDisposition = Nothing Then
                        objCalendrierConservation.DateDisposition = Date.Now
                    End If
                    objCalendrierConservation.DateTransfert = objCalendrierConservation.DateTransfert.AddYears(1)
                    objCalendrierConservation.DateDisposition = objCalendrierConservation.DateDisposition.AddYears(1)

                    objObjet.CalendrierConservation = objCalendrierConservation

                    ' The Prolonger event is logged only after the object is persisted, so an
                    ' update that throws leaves no event.
                    CreateDalObjet(objSession).UpdateObjet(objObjet, True, True)
                    GestionnaireEvenements.LoguerEvenement(TypeEvenement.Prolonger, id, GEDEntiteTypes.GEDObjet, objObjet.Titre, objSession)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Downgrades an active object. The calendar becomes semi-active, or goes straight to inactive
    ''' or destroyed when the rule's semi-active delay has code 0. Confidentiality is then
    ''' reassigned from Parametres, and year-based active delays get their transfer and disposition
    ''' dates from dateDeclass. The change is logged and persisted, and physical folders get their
    ''' location and container updated. A non-repetitive physical folder is cloned first, and the
    ''' clone's id is returned in idNewRepetitiveFolder. Calendars in any other state are left
    ''' untouched.
    ''' </summary>
    Public Sub DeclasserActive(ByVal id As Long, ByVal type As GEDObjetTypes, ByVal dateDeclass As Date, ByVal objSession As DALSession, ByVal locationToCopy As LocalisationDeBase, ByVal containerToCopy As String, ByVal user As String, ByRef idNewRepetitiveFolder As Long, ByVal clearTextMsg As String, ByVal descrDownGrade As String) Implements IDeclassementFacade.DeclasserActive
        Dim isContChanged As Boolean = False
        ' Receives, through UpdateBasicLocation, the container id that UpdateContainer then links
        ' the physical folder to.
        Dim idContainer As Long
        ' Set when the container's state conflicts with the new calendar state; it is only acted
        ' on at the very end of the method.
        Dim objContChange As Boolean
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjet(id, objSession)
        Dim objCalendrierConservation As Calendrier = objObjet.CalendrierConservation

        If objCalendrierConservation Is Nothing Then
            objCalendrierConservation = New Calendrier()
        End If
        ' Reset before any check, so callers see 0 whenever no clone is made, including for
        ' calendars that are not active.
        idNewRepetitiveFolder = 0

        If objCalendrierConservation.Etat = EtatsCalendrier.Actif Then
            ' A rule is required: a missing rule or one with ID 0 aborts with an exception before
            ' the clone or any other change.
            If objObjet.CalendrierConservation.CalendrierRegleConservation Is Nothing OrElse objObjet.CalendrierConservation.CalendrierRegleConservation.ID = 0 Then
                Throw New Exception("ERROR NO RULER")
            Else
                ' Parameters are read per convention of the object; they feed both the clone and
                ' the confidentiality levels chosen below.
                Dim objParametres As Parametres = Parametres.GetParameters(objSession, objObjet.IdConvention)
                If type = GEDObjetTypes.DossierPhysique Then
                    Dim phyFolder As DossierPhysique = DossierPhysique.ObtenirDossierPhysique(id, objSession)
                    ' Repetitif is a string flag and only the value "0" triggers the clone, which
                    ' runs before anything of the downgrade is persisted.
                    If phyFolder.Repetitif = "0" Then
                        Dim phyFolderFacade As IPhysicalFolderFacade = New PhysicalFolderFacade()
                        ' The returned id goes back to the caller through the ByRef
                        ' idNewRepetitiveFolder.
                        idNewRepetitiveFolder = phyFolderFacade.CloneDossierPhys(True, True, True, True, phyFolder, objSession, objParametres)
                    End If
                End If

                ' This variable first holds the semi-active delay, then possibly the inactive one,
                ' and from the lookup further down the active one.
                Dim objDelaiActif As DelaisConservation = Nothing

                If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                End If
                ' A semi-active delay whose code is numeric and equals zero means the object skips
                ' the semi-active stage. For example, code "0" or "00" takes this branch, while
                ' "3" or a non-numeric code leads to SEMI_ACTIF.
                If IsNumeric(objDelaiActif.Code) AndAlso CInt(objDelaiActif.Code) = 0 Then
                    If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                        objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                        objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                    ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                        objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                        objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisInactif)
                    End If
                    ' An immediate inactive delay destroys the object on the downgrade date
                    ' itself; any other delay type only makes it inactive.
                    If objDelaiActif.TypeDelais = DelaisType.Immediat Then
                        objCalendrierConservation.Etat = EtatsCalendrier.DETRUIT
                        objCalendrierConservation.DateDestruction = dateDeclass
                    Else
                        objCalendrierConservation.Etat = EtatsCalendrier.Inactif
                    End If
                    Select Case type
                        Case GEDObjetTypes.DossierPhysique, GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                            ' A parameter of -1 leaves the current confidentiality unchanged.
                            ' Physical folders, folders and GID folders use the paper setting;
                            ' files and e-mails use the _ELEC setting; other types
                            ' are never changed.
                            If objParametres.DeclasConfidentAINA <> -1 Then
                                objObjet.IdConfidentiality = objParametres.DeclasConfidentAINA
                            End If
                        Case GEDObjetTypes.Fichier, GEDObjetTypes.Email
                            If objParametres.DeclasConfidentAINA_ELEC <> -1 Then
                                objObjet.IdConfidentiality = objParametres.DeclasConfidentAINA_ELEC
                            End If

                    End Select
                Else
                    ' Semi-active path: confidentiality comes from the ASA settings, with the same
                    ' -1 rule and the same split between paper and electronic types as above.
                    objCalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF
                    Select Case type
                        Case GEDObjetTypes.DossierPhysique, GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                            If objParametres.DeclasConfidentASA <> -1 Then
                                objObjet.IdConfidentiality = objParametres.DeclasConfidentASA
                            End If
                        Case GEDObjetTypes.Fichier, GEDObjetTypes.Email
                            If objParametres.DeclasConfidentASA_ELEC <> -1 Then
                                objObjet.IdConfidentiality = objParametres.DeclasConfidentASA_ELEC
                            End If
                    End Select
                End If

                ' The active delay is fetched anew; its type, not that of the semi-active or
                ' inactive delay, decides whether the dates are recomputed.
                If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    objDelaiActif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif)
                End If
                ' Only year-based active delays (calendar, financial, financial with date) get new
                ' dates here. The transfer date becomes dateDeclass and CalculerDateDisposition
                ' derives the disposition date; for any other delay type the stored dates stay as
                ' they are.
                Select Case objDelaiActif.TypeDelais
                    Case DelaisType.AnneeCivile, DelaisType.AnneeFinancier, DelaisType.AnneeFinancierDate
                        objCalendrierConservation.DateTransfert = dateDeclass
                        ' The calendar is attached to the object before the disposition date is
                        ' computed, and attached again below once all changes are made.
                        objObjet.CalendrierConservation = objCalendrierConservation
                        ' CalculerDateDisposition gets the most specific record available: the
                        ' physical folder or folder loaded from the session, otherwise the generic
                        ' object.
                        Select Case objObjet.Type
                            Case GEDObjetTypes.DossierPhysique
                                Dim objDossierPhysique As DossierPhysique = DossierPhysique.ObtenirDossierPhysique(id, objSession)
                                objCalendrierConservation.CalculerDateDisposition(objDossierPhysique, objParametres)
                            Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                                Dim objDossier As Dossier = Dossier.GetDossier(id, objSession)
                                objCalendrierConservation.CalculerDateDisposition(objDossier, objParametres)
                            Case Else
                                objCalendrierConservation.CalculerDateDisposition(objObjet, objParametres)

                        End Select
                End Select
            End If

            objObjet.CalendrierConservation = objCalendrierConservation
            ' The event is logged before saving so that its IdEvenement can tag the history rows
            ' written here and in the location and container updates.
            Dim objEvenement As Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Declasser, id, GEDEntiteTypes.GEDObjet, objObjet.Titre, objSession)
            'Sauvegarder plus de details par historique quand configuration est a oui
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                ' Detailed history is kept when the ConserverHistoriqueDetaille setting is
                ' missing, empty or "TRUE", since VB string equality treats Nothing as an empty
                ' string. The list is built before UpdateObjet persists the object.
                Dim listHistory As HistoryList = GEDObjet.ValiderModificationsObjet(objObjet)
                If listHistory.Count > 0 Then
                    For Each objHistory As History In listHistory
                        objHistory.IdEvenement = objEvenement.IdEvenement
                        objHistory.Save(objSession)
                    Next
                End If
            End If
            CreateDalObjet(objSession).UpdateObjet(objObjet, True, True)
            ' Only physical folders have a basic location. Its update reports, through
            ' isContChanged and idContainer, whether the container changed and which one applies.
            If type = GEDObjetTypes.DossierPhysique Then
                isContChanged = UpdateBasicLocation(objSession, locationToCopy, containerToCopy, objObjet, clearTextMsg, idContainer, objEvenement.IdEvenement)

            End If
            ' UpdateContainer is skipped when the container stayed the same, so objContChange then
            ' stays False and no container error can follow.
            If isContChanged AndAlso type = GEDObjetTypes.DossierPhysique Then
                objContChange = UpdateContainer(objSession, idContainer, objObjet, objCalendrierConservation, objEvenement.IdEvenement)
            End If

            ' Microsoft 365 clean-up is best effort. Any exception in this block, including one
            ' rethrown by CreerVersionFichier, is swallowed, so the downgrade still reaches
            ' indexing. A failed file clean-up leaves Microsoft365ID set.
            Try
                If type = GEDObjetTypes.Fichier Then
                    'FOI file : create new version with same metadata as the one before deleting o365 file
                    Dim fichierObj As Fichier = Fichier.GetFichier(objObjet.ID, objSession)
                    ' Only files flagged as stored in Microsoft 365 are touched. The drive id and
                    ' OneDrive flag come from the parent folder, and the Graph client acts as the
                    ' given user.
                    If fichierObj.Microsoft365File Then
                        Dim m_GraphDataManager As New GraphDataManager()
                        Dim graphClient As GraphAPIClient = m_GraphDataManager.GetUserGraphClient(user)
                        Dim parentObj As Dossier = Dossier.GetDossier(fichierObj.IDParent, objSession)
                        ' CreerVersionFichier rethrows its errors, so the Microsoft 365 item
                        ' is not deleted below when no local version was made. The new
                        ' version is built from the item's stream, so it must run before the
                        ' delete.
                        CreerVersionFichier(fichierObj, parentObj, m_GraphDataManager, graphClient, user, objSession, descrDownGrade)
                        DeleteItem365Task(m_GraphDataManager, graphClient, parentObj.IdDrive, fichierObj.Microsoft365ID, parentObj.IsOneDriveFolder)
                        ' The online id moves to OldMicrosoft365ID and Microsoft365ID is cleared.
                        ' This save runs only when version creation and delete both returned
                        ' without an exception; the Boolean result of the delete is not checked.
                        fichierObj.OldMicrosoft365ID = fichierObj.Microsoft365ID
                        fichierObj.Microsoft365ID = Nothing
                        fichierObj.Save(objSession)
                    End If
                End If
                ' Every object of type Dossier has its drive item deleted, with IdDossier used as
                ' the item id. No Microsoft 365 flag is checked as for files, and any failure ends
                ' in the empty Catch below.
                If type = GEDObjetTypes.Dossier Then
                    'O365 folder or topic
                    Dim dossierObj As Dossier = Dossier.GetDossier(objObjet.ID, objSession)
                    Dim m_GraphDataManager As New GraphDataManager()
                    Dim graphClient As GraphAPIClient = m_GraphDataManager.GetUserGraphClient(user)
                    DeleteItem365Task(m_GraphDataManager, graphClient, dossierObj.IdDrive, dossierObj.IdDossier, dossierObj.IsOneDriveFolder)
                End If
            Catch ex As Exception
                ' N’agira sur rien – Le file a été soit supprimé ou n’existe pas
            End Try
            ' Indexing is requested after all saves, whether or not the Microsoft 365 clean-up
            ' succeeded.
            Dim sendIndexationCmd As SendIndexingRequestCommand = New SendIndexingRequestCommand(objObjet.ID, objObjet.IdConvention, objSession)
            sendIndexationCmd.Executer()
            ' Raised only after the object, location, container link and index request have been
            ' processed. The caller therefore gets an error for a container whose state differs
            ' from the new calendar state while those changes have already been issued.
            If objContChange = True Then
                Throw New Exception("ERROR CONTAINER STATE")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the Microsoft 365 file content into a new locked local version that keeps the current
    ''' version's title, number, names and icon, with descrDownGrade as description. Any failure is
    ''' rethrown and no version is created.
    ''' </summary>
    Private Sub CreerVersionFichier(objFichier As Fichier, objParent As Dossier, m_GraphDataManager As GraphDataManager, graphClient As GraphAPIClient, user As String, objSession As DALSession, descrDownGrade As String)
        Try
            Dim objVersionFichier As VersionFichier = New VersionFichier()
            ' Task.Run moves the Graph download off the caller's synchronization context, so
            ' blocking on Result cannot deadlock on it; a failure surfaces from Result as an
            ' AggregateException.
            Dim tskGetDocumentStream As Task(Of Stream) = System.Threading.Tasks.Task.Run(Async Function() Await GetStream365Async(m_GraphDataManager, graphClient, objParent.IdDrive, objFichier.Microsoft365ID, objParent.IsOneDriveFolder).ConfigureAwait(False))
            ' The Using disposes the downloaded stream once the version command has run, on
            ' success or failure.
            Using docContent As Stream = tskGetDocumentStream.Result
            objVersionFichier.Titre = objFichier.VersionCourrante.Titre
            objVersionFichier.description = descrDownGrade
            objVersionFichier.IDParent = objFichier.ID
            objVersionFichier.IdConvention = objFichier.IdConvention
            objVersionFichier.NumeroIcone = objFichier.VersionCourrante.NumeroIcone
            ' The new version reuses the current version number and file names rather than
            ' deriving new ones.
            objVersionFichier.NumeroVersion = objFichier.VersionCourrante.NumeroVersion
            objVersionFichier.IdFichier = objFichier.ID
            objVersionFichier.ContentType = objFichier.VersionCourrante.ContentType
            objVersionFichier.NomFichier = objFichier.VersionCourrante.NomFichier
            objVersionFichier.NomFichierUnique = objFichier.VersionCourrante.NomFichierUnique
            ' The local version carries no Microsoft 365 URL.
            objVersionFichier.UrlMicrosoft365 = String.Empty
            ' Result returns the same stream as docContent; if that stream does not support
            ' Length, NotSupportedException is thrown, caught below and rethrown.
            objVersionFichier.TailleOctet = tskGetDocumentStream.Result.Length
            ' The version is saved locked.
            objVersionFichier.Verrouille = True

            Dim ajouterDocVersCmd As AjouterVersionDocumentCommand
            ' CInt throws OverflowException for a stream longer than Int32.MaxValue bytes; the
            ' catch below then skips the version and rethrows to the caller.
            ajouterDocVersCmd = New AjouterVersionDocumentCommand(objVersionFichier, docContent, CInt(docContent.Length), objFichier.ID, user, objSession, "", 0)
            ' The command reads the open stream and its byte count, so the stream must stay open
            ' until Executer returns, which the enclosing Using ensures.
            ajouterDocVersCmd.Executer()
            End Using

        Catch ex As Exception
            'don't create new version
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a drive item synchronously, with the same Task.Run and Result pattern as the
    ''' download. Callers in this class ignore the returned Boolean, and exceptions reach them
    ''' wrapped in an AggregateException.
    ''' </summary>
    Private Function DeleteItem365Task(m_GraphDataManager As GraphDataManager, graphClient As GraphAPIClient, idDrive As String, idItem As String, isOneDriveFolder As Boolean) As Boolean
        Dim tsk = System.Threading.Tasks.Task.Run(Async Function() Await m_GraphDataManager.DeleteDriveItem(graphClient, idDrive, idItem, isOneDriveFolder).ConfigureAwait(False))
        Return tsk.Result
    End Function

    ''' <summary>
    ''' Returns the content stream of a drive item; its only caller blocks on it through Task.Run.
    ''' </summary>
    Private Shared Async Function GetStream365Async(ByVal m_GraphDataManager As GraphDataManager, ByVal graphClient As GraphAPIClient, ByVal idDrive As String, ByVal idItem As String, ByVal isOneDriveFolder As Boolean) As Task(Of Stream)
        ' ServicePointManager.SecurityProtocol is process-wide. A value of 0 (system default) is
        ' left alone, but any other value is replaced by TLS 1.2 for every later connection of the
        ' application, not just this download.
        If System.Net.ServicePointManager.SecurityProtocol <> 0 Then System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Return Await m_GraphDataManager.GetDriveItemStream(graphClient, idDrive, idItem, isOneDriveFolder)
    End Function

    ''' <summary>
    ''' Downgrades a semi-active object to inactive, or to destroyed on dateDeclass when the rule's
    ''' inactive delay is immediate. Confidentiality comes from the SAINA settings, and a year-based
    ''' semi-active delay sets the disposition date to dateDeclass. Logging, history, location,
    ''' container and indexing follow the same order as in DeclasserActive, without cloning or
    ''' Microsoft 365 clean-up. Calendars in any other state are left alone.
    ''' </summary>
    Public Sub DeclasserSemiActive(ByVal id As Long, ByVal type As GEDObjetTypes, ByVal dateDeclass As Date, ByVal objSession As DALSession, ByVal locationToCopy As LocalisationDeBase, ByVal containerToCopy As String, ByVal clearTextMsg As String) Implements IDeclassementFacade.DeclasserSemiActive
        Dim isContChanged = False
        Dim objContChange As Boolean
        Dim idContainer As Long
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjet(id, objSession)
        Dim objCalendrierConservation As Calendrier = objObjet.CalendrierConservation

        If objCalendrierConservation Is Nothing Then
            objCalendrierConservation = New Calendrier()
        End If

        If objCalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF Then
            ' Same rule requirement as DeclasserActive: no rule, or a rule with ID 0, throws
            ' before anything changes.
            If objObjet.CalendrierConservation.CalendrierRegleConservation Is Nothing OrElse objObjet.CalendrierConservation.CalendrierRegleConservation.ID = 0 Then
                Throw New Exception("ERROR NO RULER")
            Else
                Dim objDelaiInactif As DelaisConservation = Nothing

                If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisInactif)
                End If
                ' The new state is chosen from the inactive delay before confidentiality and dates
                ' are set.
                If objDelaiInactif.TypeDelais = DelaisType.Immediat Then
                    objCalendrierConservation.Etat = EtatsCalendrier.DETRUIT
                    objCalendrierConservation.DateDestruction = dateDeclass
                Else
                    objCalendrierConservation.Etat = EtatsCalendrier.Inactif
                End If

                Dim objParametres As Parametres = Parametres.GetParameters(objSession, objObjet.IdConvention)
                ' -1 keeps the current confidentiality. Physical folders, folders and GID folders
                ' use DeclasConfidentSAINA, files and e-mails the _ELEC variant, and other types
                ' keep theirs.
                Select Case type
                    Case GEDObjetTypes.DossierPhysique, GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                        If objParametres.DeclasConfidentSAINA <> -1 Then
                            objObjet.IdConfidentiality = objParametres.DeclasConfidentSAINA
                        End If
                    Case GEDObjetTypes.Fichier, GEDObjetTypes.Email
                        If objParametres.DeclasConfidentSAINA_ELEC <> -1 Then
                            objObjet.IdConfidentiality = objParametres.DeclasConfidentSAINA_ELEC
                        End If
                End Select

                ' objDelaiInactif is reused here to hold the semi-active delay, whose type decides
                ' the disposition date below.
                If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                    objDelaiInactif = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                End If
                ' For year-based semi-active delays the disposition date becomes the downgrade
                ' date; any other type keeps the stored date.
                Select Case objDelaiInactif.TypeDelais
                    Case DelaisType.AnneeCivile, DelaisType.AnneeFinancier, DelaisType.AnneeFinancierDate
                        objCalendrierConservation.DateDisposition = dateDeclass
                End Select
            End If

            objObjet.CalendrierConservation = objCalendrierConservation

            ' Logged before the save so its id can tag the object, location and container history
            ' rows.
            Dim objEvenement As Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Declasser, id, GEDEntiteTypes.GEDObjet, objObjet.Titre, objSession)
            'Sauvegarder plus de details par historique quand configuration est a oui
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                Dim listHistory As HistoryList = GEDObjet.ValiderModificationsObjet(objObjet)
                If listHistory.Count > 0 Then
                    For Each objHistory As History In listHistory
                        objHistory.IdEvenement = objEvenement.IdEvenement
                        objHistory.Save(objSession)
                    Next
                End If
            End If
            CreateDalObjet(objSession).UpdateObjet(objObjet, True, True)
            If type = GEDObjetTypes.DossierPhysique Then
                isContChanged = UpdateBasicLocation(objSession, locationToCopy, containerToCopy, objObjet, clearTextMsg, idContainer, objEvenement.IdEvenement)
            End If
            If isContChanged AndAlso type = GEDObjetTypes.DossierPhysique Then
                objContChange = UpdateContainer(objSession, idContainer, objObjet, objCalendrierConservation, objEvenement.IdEvenement)
            End If
            Dim sendIndexationCmd As SendIndexingRequestCommand = New SendIndexingRequestCommand(objObjet.ID, objObjet.IdConvention, objSession)
            sendIndexationCmd.Executer()
            ' As in DeclasserActive, the container state error comes last, after every save and
            ' the index request.
            If objContChange = True Then
                Throw New Exception("ERROR CONTAINER STATE")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the requested location and container onto the physical folder's basic location,
    ''' creating one for the object's convention when none exists, and saves it. Returns what
    ''' CopyInfosLocation reports as a container change. idContainer is passed ByRef to it and
    ''' carries the container id back to the caller for UpdateContainer.
    ''' </summary>
    Private Function UpdateBasicLocation(ByVal objSession As DALSession, ByVal locationToCopy As LocalisationDeBase, ByVal containerToCopy As String, ByVal obj As GEDObjet, ByVal clearTextMsg As String, ByRef idContainer As Long, ByVal evenId As Long) As Boolean
        Dim locationFacade As LocalisationDeBaseContexte = New LocalisationDeBaseContexte()
        Dim basicLocation As LocalisationDeBase = locationFacade.ObtenirUneLocalisationDeBaseSelonDosPhys(obj.ID)

        Dim contChanged As Boolean
        ' Remembers whether the location was created here, which selects the creation history
        ' instead of the modification history below.
        Dim isNewLocation As Boolean = False
        If basicLocation Is Nothing Then
            basicLocation = New LocalisationDeBase()
            basicLocation.IdConvention = obj.IdConvention
            basicLocation.IdDossierPhysique = obj.ID
            isNewLocation = True
        End If
        contChanged = LocalisationDeBase.CopyInfosLocation(clearTextMsg, locationToCopy, containerToCopy, basicLocation, idContainer)
        ' A depot of another convention is dropped by resetting IdDepot to 0, so the saved
        ' location references only a depot of the object's own convention, or none.
        If basicLocation.IdDepot <> 0 Then
            Dim objDepot As Depot = DepotContexte.ObtenirUnDepot(objSession, basicLocation.IdDepot)
            If objDepot.IdConvention <> obj.IdConvention Then
                basicLocation.IdDepot = 0
            End If
        End If

        basicLocation.Save(objSession)
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Existing locations log Historique and new ones HistoriqueCreation. Either list may
            ' be Nothing or empty, and each row is tagged with the downgrade event id.
            If isNewLocation = False Then
                Dim listHistory As HistoryList = basicLocation.Historique
                If listHistory IsNot Nothing AndAlso listHistory.Count > 0 Then
                    For Each objHistory As History In listHistory
                        objHistory.IdEvenement = evenId
                        objHistory.Save(objSession)
                    Next
                End If
            Else
                Dim listHistory As HistoryList = basicLocation.HistoriqueCreation
                If listHistory IsNot Nothing AndAlso listHistory.Count > 0 Then
                    For Each objHistory As History In listHistory
                        objHistory.IdEvenement = evenId
                        objHistory.Save(objSession)
                    Next
                End If
            End If
        End If

        Return contChanged
    End Function

    ''' <summary>
    ''' Returns an object's calendar to newState, doing nothing when it is already in that state.
    ''' Leaving the destroyed state clears DateDestruction. Going back to Actif with a year-based
    ''' active delay clears the transfer and disposition dates that DeclasserActive derives from the
    ''' downgrade date. The Annulation event is logged only after the update and the indexing
    ''' request, and no history rows are written.
    ''' </summary>
    Public Sub UndoDowngradeObject(ByVal id As Long, ByVal newState As EtatsCalendrier, ByVal objSession As DALSession) Implements IDeclassementFacade.UndoDowngradeObject
        Dim objDA As DelaisConservation = Nothing
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjet(id, objSession)
        Dim objCalendrierConservation As Calendrier = objObjet.CalendrierConservation

        If objCalendrierConservation Is Nothing Then
            objCalendrierConservation = New Calendrier()
        End If
        ' A request for the current state returns without saving, indexing or logging.
        If objCalendrierConservation.Etat <> newState Then
            If objCalendrierConservation.Etat = EtatsCalendrier.DETRUIT Then
                objCalendrierConservation.DateDestruction = Nothing
            End If
            ' Only the active delay matters here, whatever state the calendar is leaving.
            If objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
            ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
                objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif)
            ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
            ElseIf objCalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                objDA = DelaisConservation.GetDelaisConservation(objSession, objCalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif)
            End If
            ' For example, an inactive object with a calendar-year active delay loses both dates
            ' when restored to Actif, but keeps them when restored to SEMI_ACTIF.
            If objDA.TypeDelais = DelaisType.AnneeCivile OrElse objDA.TypeDelais = DelaisType.AnneeFinancier OrElse objDA.TypeDelais = DelaisType.AnneeFinancierDate Then
                If newState = EtatsCalendrier.Actif Then
                    objCalendrierConservation.DateTransfert = Nothing
                    objCalendrierConservation.DateDisposition = Nothing
                End If
            End If
            objCalendrierConservation.Etat = newState
            objObjet.CalendrierConservation = objCalendrierConservation

            CreateDalObjet(objSession).UpdateObjet(objObjet, True, True)
            Dim sendIndexationCmd As SendIndexingRequestCommand = New SendIndexingRequestCommand(objObjet.ID, objObjet.IdConvention, objSession)
            sendIndexationCmd.Executer()

            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Annulation, id, GEDEntiteTypes.GEDObjet, objObjet.Titre, objSession)
        End If
    End Sub

    ''' <summary>
    ''' Re-links the physical folder to idContainer through its ContenuDetaille record, and reports
    ''' whether that container's state conflicts with the calendar's new state. It also records a
    ''' container history row when detailed history is enabled.
    ''' </summary>
    Private Function UpdateContainer(ByVal objSession As DALSession, ByVal idContainer As Long, ByVal obj As GEDObjet, ByVal calendrierATraiter As Calendrier, ByVal evenId As Long) As Boolean
        Dim contChange As Boolean
        Dim oldContainer As Contenant = Nothing
        ' idContainer 0 means no container; oldContainer then stays Nothing and no state check is
        ' made.
        If idContainer > 0 Then
            oldContainer = Contenant.GetContenant(idContainer, objSession)
        End If

        ' The link is changed only when there is no container or the container shares the object's
        ' convention. A container of another convention leaves the existing link as it is, though
        ' its state is still checked below.
        If idContainer = 0 OrElse DirectCast(oldContainer, GEDObjet).IdConvention = obj.IdConvention Then
            Dim contenuDetaill As ContenuDetaille = New ContenuDetailleContexte().ObtenirContenuDetaillePar(obj.ID)
            If contenuDetaill IsNot Nothing Then
                ' A link to a different container is deleted; a link already pointing at
                ' idContainer is kept unchanged.
                If contenuDetaill.IdContenant <> idContainer Then
                    contenuDetaill.Delete(objSession)
                End If
            End If
            If contenuDetaill Is Nothing Then
                contenuDetaill = New ContenuDetaille()
            End If
            ' A link is written only for a nonzero container, so with idContainer 0 the folder is
            ' left without a link.
            If idContainer <> 0 Then
                If contenuDetaill.IdContenant <> idContainer Then
                    contenuDetaill.IdDossPhysique = obj.ID
                    contenuDetaill.IdConvention = obj.IdConvention
                    contenuDetaill.IdContenant = idContainer
                    contenuDetaill.ShouldUpdateReference = False
                    contenuDetaill.Save(objSession)
                End If
            End If
        End If

        Dim contNoformat As String = String.Empty
        If oldContainer IsNot Nothing Then
            ' States are compared as integers, so Contenant.ETAT and EtatsCalendrier are matched
            ' by numeric value. Any mismatch flags a conflict except an active container holding a
            ' folder that became inactive. For example, an ACTIF container with a folder now
            ' SEMI_ACTIF returns True, and the caller throws.
            If CInt(oldContainer.EtatCourant) <> CInt(calendrierATraiter.Etat) Then
                If oldContainer.EtatCourant = Contenant.ETAT.ACTIF AndAlso calendrierATraiter.Etat = EtatsCalendrier.Inactif Then
                Else
                    contChange = True
                End If
            End If
            ' The formatted container number goes into the history row; it stays empty when there
            ' is no container.
            contNoformat = oldContainer.NoContenantFormat
        End If
        'Sauvegarder plus de details par historique quand configuration est a oui
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' The history row is written whenever detailed history is enabled, even without a
            ' container, and its title comes from the Container entry of the global resources.
            Dim objContainerHistory As History = New History()
            objContainerHistory.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            Dim manager As System.Resources.ResourceManager = My.Resources.ResourceGlobal.ResourceManager
            objContainerHistory.ColumnTitle = manager.GetString("Container")
            objContainerHistory.ColumnValue = contNoformat
            objContainerHistory.IdEvenement = evenId
            objContainerHistory.Save(objSession)
        End If

        Return contChange
    End Function
#End Region 'Methods

    ''' <summary>
    ''' Returns the object DAL from the DALFactory singleton. A caller's session is used and never
    ''' disposed here. When session is Nothing, this method opens its own session and disposes it in
    ''' Finally before returning.
    ''' </summary>
    Private Function CreateDalObjet(ByVal session As DALSession) As IObjetDAL
        Dim factory As DALFactory = DALFactory.GetInstance()
        Dim s As DALSession = session

        If s Is Nothing Then
            s = factory.OpenSession()
        End If

        Try
            Return DirectCast(factory.GetDAL(s, "Objet"), IObjetDAL)
        Catch ex As Exception
            Throw
        Finally
            If session Is Nothing AndAlso s IsNot Nothing Then
                s.Dispose()
            End If
        End Try
    End Function
End Class
End Namespace
