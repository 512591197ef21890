Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Net.Mail
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports System.Text
Imports System.IO
Imports System.Configuration


Public Class Email
    Inherits GEDObjet

    Private Shared ReadOnly m_logger As Logger = Commun.LoggingManager.GetLogger()
    Private Const ERREURDUPLIQUER As String = "Instance Email creation error (Dupliquer function)"

    ''' <summary>
    ''' When False, Save skips indexing, event logging and history. Deplacer turns it off around
    ''' its own Save.
    ''' </summary>
    Private m_logEvenement As Boolean = True

    Private m_typeEmail As EMAILTYPE   'Lotus Notes, Outlook ou Groupwise
    Public Property TypeEmail() As EMAILTYPE
        Get
            Return (m_typeEmail)
        End Get

        Set(ByVal Value As EMAILTYPE)
            m_typeEmail = Value
        End Set
    End Property

    Private m_idRawData As Long  'Sert à sauvegarder l'id de raw data lorsqu'on reinstance un objet a partir d'un mail récupéré à partir de son objet système
    Public Property IdRawData() As Long
        Get
            Return (m_idRawData)
        End Get

        Set(ByVal Value As Long)
            m_idRawData = Value
        End Set
    End Property

    Private m_deliveredDate As Date = Date.MinValue     'Date de livraison Date at which the message was delivered
    Public Property DeliveredDate() As Date
        Get
            Return m_deliveredDate
        End Get
        Set(ByVal value As Date)
            m_deliveredDate = value
        End Set
    End Property

    Private m_from As String  'Nom d’utilisateur.

    Public Property From() As String
        Get
            Return (m_from)
        End Get

        Set(ByVal Value As String)
            m_from = Value
        End Set
    End Property

    Private m_sentTo As String  'Sent To E-mail recipients
    Public Property SentTo() As String
        Get
            Return (m_sentTo)
        End Get

        Set(ByVal Value As String)
            m_sentTo = Value
        End Set
    End Property

    Private m_copyTo As String  'Copy To carbon copied Carbon-copied recipients
    Public Property CopyTo() As String
        Get
            Return (m_copyTo)
        End Get

        Set(ByVal Value As String)
            m_copyTo = Value
        End Set
    End Property

    Private m_blindCopyTo As String  'Blind Copy To blind carbon copied Blind carbon-copied recipients
    Public Property BlindCopyTo() As String
        Get
            Return (m_blindCopyTo)
        End Get

        Set(ByVal Value As String)
            m_blindCopyTo = Value
        End Set
    End Property

    Private m_principal As String  'Principal Principal e-mail recipients
    Public Property Principal() As String
        Get
            Return (m_principal)
        End Get

        Set(ByVal Value As String)
            m_principal = Value
        End Set
    End Property

    Private m_form As String  'Form Mail or Form1

    Public Property Form() As String
        Get
            Return (m_form)
        End Get

        Set(ByVal Value As String)
            m_form = Value
        End Set
    End Property

    Private m_streamEmail As Stream = Nothing   'Stream contenant l'email (.msg, .syg, .sgw, ...)
    Public Property StreamEmail() As Stream
        Get
            Return (m_streamEmail)
        End Get

        Set(ByVal Value As Stream)
            m_streamEmail = Value
        End Set
    End Property

    Private m_attachedFileLst As AttachedFileList   ' List of attached files.
    Public Property AttachedFileLst() As AttachedFileList
        Get
            Return (m_attachedFileLst)
        End Get

        Set(ByVal Value As AttachedFileList)
            m_attachedFileLst = Value
        End Set
    End Property

    Private m_uniqueFileName As String  'Unique File Name Contains a unique name of the file that is related to file save time.
    Public Property UniqueFileName() As String
        Get
            Return (m_uniqueFileName)
        End Get

        Set(ByVal Value As String)
            m_uniqueFileName = Value
        End Set
    End Property

    Private m_checksum As String  'Checksum identifies file uniquely by using algorithms like MD5.
    Public Property Checksum() As String
        Get
            Return (m_checksum)
        End Get

        Set(ByVal Value As String)
            m_checksum = Value
        End Set
    End Property

    ''' <summary>
    ''' Fichier sur disque (Read Only) retourne le nom de fichier du mail dans la base de données.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Filename() As String
        Get
            ' Example: ID 42 stored as Lotus Notes gives "Courriel_42.SYG". OUTLOOK and IMAP
            ' both fall through to ".MSG".
            Dim s As New StringBuilder

            s.Append("Courriel_")
            s.Append(ID)

            If (TypeEmail = EMAILTYPE.LOTUSNOTES) Then
                s.Append(".SYG")
            ElseIf (TypeEmail = EMAILTYPE.GROUPWISE) Then
                s.Append(".SGW")
            ElseIf (TypeEmail = EMAILTYPE.OUTLOOKEXP) Then
                s.Append(".EML")
            Else
                s.Append(".MSG")
            End If

            Return s.ToString()
        End Get
    End Property

    Private m_postedDate As Date = Date.MinValue     'Date de publication Message creation date and time
    Public Property PostedDate() As Date
        Get
            Return m_postedDate
        End Get
        Set(ByVal value As Date)
            m_postedDate = value
        End Set
    End Property

    Private m_idBodyRTF As Long ' Corps de l'email en Rich text format.
    Public Property IdBodyRTF() As Long
        Get
            Return (m_idBodyRTF)
        End Get

        Set(ByVal Value As Long)
            m_idBodyRTF = Value
        End Set
    End Property

    Private m_streamBody As Stream = Nothing  'Stream contenant le corps du message html
    Public Property StreamBody() As Stream
        Get
            Return (m_streamBody)
        End Get

        Set(ByVal Value As Stream)
            m_streamBody = Value
        End Set
    End Property

    Private m_guidExternal As String
    ''' <summary>
    ''' GUID externe permet de connaître un identificateur unique d'un objet provenant d'une source tierce.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property GuidExternal() As String
        Get
            Return m_guidExternal
        End Get
        Set(ByVal value As String)
            m_guidExternal = value
        End Set
    End Property

    Private m_FormType As MCE_Form.eFORMTYPE
    ''' <summary>
    ''' Réfère au code de formulaire created by the user at the time the document was filed
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FormType() As MCE_Form.eFORMTYPE
        Get
            Return (m_FormType)
        End Get

        Set(ByVal Value As MCE_Form.eFORMTYPE)
            m_FormType = Value
        End Set
    End Property

    Private m_formText As String
    Public Property FormText() As String
        Get
            Return (m_formText)
        End Get

        Set(ByVal Value As String)
            m_formText = Value
        End Set
    End Property

    Private m_subject As String ' Objet
    Public Property Subject() As String
        Get
            Return (m_subject)
        End Get

        Set(ByVal Value As String)
            m_subject = Value
        End Set
    End Property

    Private m_message As String ' Message
    Public Property Message() As String
        Get
            Return (m_message)
        End Get

        Set(ByVal Value As String)
            m_message = Value
        End Set
    End Property

    Private m_dateDuDocument As Date = Date.MinValue

    Private m_historiqueModifications As HistoryList = Nothing
    Private m_historiqueCreation As HistoryList = Nothing

    ''' <summary>
    ''' Contient un nom unique du fichier lié à la date et l’heure de sauvegarde de l'email
    ''' </summary>
    ''' <remarks></remarks>
    Private m_uniqueFileNameBodyRTF As String
    Public Property UniqueFileNameBodyRTF() As String
        Get
            Return m_uniqueFileNameBodyRTF
        End Get
        Set(ByVal value As String)
            m_uniqueFileNameBodyRTF = value
        End Set
    End Property

    Private m_streamBodyRTF As Stream = Nothing ' Corps de l'email en Rich text format.
    Public Property StreamBodyRTF() As Stream
        Get
            Return (m_streamBodyRTF)
        End Get
        Set(ByVal Value As Stream)
            m_streamBodyRTF = Value
        End Set
    End Property

    ''' <summary>
    ''' Fichier déposé via l'importation depuis Microsoft 365
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Microsoft365File As Boolean = False
    Public Property Microsoft365File() As Boolean
        Get
            Return m_Microsoft365File
        End Get
        Set(ByVal value As Boolean)
            m_Microsoft365File = value
        End Set
    End Property

    ''' <summary>
    ''' Identifiant unique OneDrive
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Microsoft365ID As String = String.Empty
    Public Property Microsoft365ID() As String
        Get
            Return m_Microsoft365ID
        End Get
        Set(ByVal value As String)
            m_Microsoft365ID = value
        End Set
    End Property

    Public Enum EMAILTYPE
        LOTUSNOTES = 1
        OUTLOOK = 2
        GROUPWISE = 3
        OUTLOOKEXP = 4
        IMAP = 5
    End Enum

    ''' <summary>
    ''' The default type is LOTUSNOTES, so Filename ends in ".SYG" until TypeEmail is set.
    ''' </summary>
    Public Sub New()
        Type = GEDObjetTypes.Email
        NumeroIcone = "email"
        m_typeEmail = EMAILTYPE.LOTUSNOTES
    End Sub

    Public Sub New(ByVal type As EMAILTYPE, ByVal idConvention As Long, ByVal idParent As Long, ByVal calender As Calendrier, ByVal messageParm As String)
        Me.Type = GEDObjetTypes.Email
        NumeroIcone = "email"
        Me.IdConvention = idConvention
        Me.IDParent = idParent
        m_typeEmail = type
        CalendrierConservation = calender
        m_message = messageParm
    End Sub

    ''' <summary>
    ''' Inserts when ID is 0 or less and updates otherwise. History rows are prepared before the
    ''' write and saved only after the event is logged, because each row carries that event's
    ''' id.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        Dim evtType As TypeEvenement
        Dim dalEmail As IEmailDAL
        Dim objSystemeParent As GEDObjet

        Try
            ' When the admin-unit check is enabled, an email placed directly under a
            ' DossierGID must share that folder's admin unit. Other parent types are not
            ' checked.
            If (Parametres.GetParamIsValidateGIDUnitAdm(objSession) = True) Then
                objSystemeParent = ObjetSysteme.GetObjetSimple(IDParent, objSession)

                If (objSystemeParent.Type = GEDObjetTypes.DossierGID) AndAlso (objSystemeParent.IdUniteAdministrative <> Me.IdUniteAdministrative) Then
                    Throw New Commun.DAL.DossierGIDUnitAdmException("L'unité administrative doit être la même que celle du parent.")
                End If
            End If

            evtType = TypeEvenement.Ajouter
            dalEmail = CreateDALEmail(objSession)

            If (Me.ID > 0) Then

                ' A missing setting counts as enabled. VB string "=" treats Nothing and "" as
                ' equal, so an empty value also enables it.
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    m_historiqueModifications = ValiderModificationsObjet(Me)
                    ' Must run before UpdateEmail, because it reads the stored record to
                    ' compare DateDuDocument, and the update would overwrite that value.
                    ValiderModificationsEmail(objSession)
                End If

                dalEmail.UpdateEmail(Me)
                evtType = TypeEvenement.Modifier

            Else

                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    m_historiqueCreation = ConserverHistoriqueCreation(Me)
                    ConserverHistoriqueCreationEmail(objSession)
                End If

                ' The ACL and permissive entries below are keyed on Me.ID, so they are created
                ' only after the insert.
                dalEmail.InsertEmail(Me)

                'Creation du nouveau ACL 
                ACL.DACLManager.GetInstance().CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))

                'Propagation des droits de la classe contenante (dossier, sous-dossier, constituant ou chemise) vers le nouvel objet
                If (Convention.GetConvention(Me.IdConvention, objSession).Params.PropagatePermissiveSecurity = True) Then
                    ' Each of the parent's permissive entries is copied as a new entry on this
                    ' email; the parent's entries are left unchanged.
                    Dim lstParentPermissiveSecurity As PermissiveSecurityList = PermissiveSecurity.GetAllPermissiveSecurity(objSession, Me.IDParent, True)
                    If lstParentPermissiveSecurity.Count > 0 Then
                        For Each objPermissiveSecurity As PermissiveSecurity In lstParentPermissiveSecurity
                            Dim newPermissiveSecurity As New PermissiveSecurity
                            newPermissiveSecurity.ObjectId = Me.ID
                            newPermissiveSecurity.Identite = objPermissiveSecurity.Identite
                            newPermissiveSecurity.TypeIdentite = objPermissiveSecurity.TypeIdentite
                            newPermissiveSecurity.IsGrantRead = objPermissiveSecurity.IsGrantRead
                            newPermissiveSecurity.IsGrantWrite = objPermissiveSecurity.IsGrantWrite
                            newPermissiveSecurity.IsGrantDelete = objPermissiveSecurity.IsGrantDelete
                            newPermissiveSecurity.IdUser = objPermissiveSecurity.IdUser
                            newPermissiveSecurity.IdGroup = objPermissiveSecurity.IdGroup
                            newPermissiveSecurity.Save(objSession)
                        Next
                    End If
                End If
            End If

            'Loguer 1'evénement	 
            If m_logEvenement Then
                ' This whole block is skipped when m_logEvenement is False. In that case there
                ' is no indexing and no event, and the prepared history rows are never saved.
                Dim myEvent As Evenement
                Dim cmde As New SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
                cmde.Executer()

                'Loguer 1'evénement	 
                myEvent = GestionnaireEvenements.LoguerEvenement(evtType, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)

                'Sauvegarde de l'id de l'event pour les histoique
                Me.IdCreatedEvent = myEvent.IdEvenement

                ' History rows get the id of the event just logged. An empty or Nothing list
                ' saves nothing.
                If (evtType = TypeEvenement.Modifier) Then
                    If (m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0) Then
                        For Each oHistory As History In m_historiqueModifications
                            oHistory.IdEvenement = Me.IdCreatedEvent
                            oHistory.Save(objSession)
                        Next
                    End If
                Else
                    If (m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0) Then
                        For Each oHistory As History In m_historiqueCreation
                            oHistory.IdEvenement = Me.IdCreatedEvent
                            oHistory.Save(objSession)
                        Next
                    End If
                End If
            End If

        Catch ex As DALException
            ' Only DALException is logged here, and it is rethrown unchanged. Other exceptions
            ' pass through unlogged.
            m_logger.Error("Error in sub save : EMAIL ID=" & Me.ID.ToString, ex)
            ' Laisser la couche appelante gérer l'exception
            Throw
        End Try
    End Sub ' Save

    ''' <summary>
    ''' Joins the caller's transaction when one is open and then neither commits nor rolls back.
    ''' It commits or rolls back only a transaction it started itself.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        Dim bCommitTRX As Boolean
        Try
            If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
                bCommitTRX = True
                objSession.BeginTransaction()
            End If


            ' The record is removed first. Index removal and event logging follow in the same
            ' transaction when one was started here.
            CreateDALEmail(objSession).DeleteEmail(Me)

            ' Delete de l'Index de recherche
            Dim cmde As New SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            cmde.Executer()

            ' Loguer l'événement.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)

            If bCommitTRX Then
                objSession.CommitTransaction()
            End If
        Catch ex As Exception
            If bCommitTRX Then
                objSession.RollbackTransaction()
            End If
            ' Laisser le plan appelant gérer l'exception
            Throw
        End Try
    End Sub ' Delete

    ''' <summary>
    ''' Permet de dupliquer un email (son contenant ainsi que son contenut)
    ''' </summary>
    ''' <param name="dosDestinationID">ID du dossier destination</param>
    ''' <param name="usager">Nom d'usager</param>
    ''' <param name="ConserverClassification">Indique si l'on veut conserver la classification de l'email copié</param>
    ''' <param name="objSession">Session de connection</param>
    ''' <remarks></remarks>
    Public Overloads Sub Dupliquer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)
        ' Creates a new email under dosDestinationID and only reads this instance. Content is
        ' copied before the new record exists. Metadata and attachments come after its Save
        ' because they need the new ID and creation event.
        Dim rawDataId As Long
        Dim rawDataIdBodyRTF As Long
        Dim oDataFichier As DataFichier
        Dim oDataFichierBodyRTF As DataFichier

        'Lancement de l'exception si le ID du dossier destination ou le nom de l'usager sont invalides
        ChkArguments(dosDestinationID, usager, objSession)

        'Selon les propriétés de l'email de départ, déterminer le contenu
        Dim sParent As ObjetSysteme
        Dim oEMail As Email
        Dim newStreamEmail As IO.Stream = Nothing
        Dim streamEMailBodyRTF As IO.Stream = Nothing

        'Tout d'abord, vérifier l'existence du DataFichier dont le RawdataID de l'email de départ. 
        'Si le RawDataID existe, il est dupliqué, sinon, la copie du fichier sous-jacent sera déposée au nouveau contexte
        If Me.IdRawData <> Nothing Then
            ' Comparing a Long with Nothing means comparing with 0. A non-zero IdRawData is
            ' duplicated as a new DataFichier; otherwise the file named by UniqueFileName is
            ' read from disk. With neither, the copy is saved without email content.
            oDataFichier = New DataFichier
            rawDataId = oDataFichier.Duplicate(objSession, Me.IdRawData).Id
        Else
            If (Not String.IsNullOrEmpty(UniqueFileName)) Then
                newStreamEmail = AlroToUtils.ReadFileFromDisk(UniqueFileName)
            End If
        End If

        If Me.IdBodyRTF <> Nothing Then
            ' Same rule for the RTF body: a non-zero IdBodyRTF is duplicated, else
            ' UniqueFileNameBodyRTF is read from disk, else the copy has no RTF body.
            oDataFichierBodyRTF = New DataFichier
            rawDataIdBodyRTF = oDataFichierBodyRTF.Duplicate(objSession, Me.IdBodyRTF).Id
        Else
            If (Not String.IsNullOrEmpty(UniqueFileNameBodyRTF)) Then
                streamEMailBodyRTF = AlroToUtils.ReadFileFromDisk(UniqueFileNameBodyRTF)
            End If
        End If

        sParent = ObjetSysteme.GetParent(dosDestinationID, objSession)
        oEMail = New Email

        With oEMail
            .TypeEmail = Me.TypeEmail
            ' The convention always comes from the destination parent, never from this email.
            .IdConvention = sParent.IdConvention
            .DateDuDocument = Me.DateDuDocument
            .NumeroIcone = Me.NumeroIcone
            .IDParent = dosDestinationID
            .Titre = Me.Titre
            .description = Me.Description
            .IdRawData = rawDataId
            .DeliveredDate = Me.DeliveredDate
            .From = Me.From
            .SentTo = Me.SentTo
            .CopyTo = Me.CopyTo
            .BlindCopyTo = Me.BlindCopyTo
            .Principal = Me.Principal
            .Form = Me.Form
            .PostedDate = Me.PostedDate
            .IdBodyRTF = rawDataIdBodyRTF
            .StreamEmail = newStreamEmail
            .StreamBodyRTF = streamEMailBodyRTF
            .GuidExternal = Me.GuidExternal
            .IdConfidentiality = Me.IdConfidentiality
            'Si le parent et l'enfant appartiennent à la même convention
            If (Me.IdConvention = sParent.IdConvention) Then
                .IdUniteAdministrative = Me.IdUniteAdministrative
            Else
                'Les deux objets proviennent de deux convention différentes
                'On dois valider si l'unité administrative du dossier source existe dans la nouvelle convention. 
                'Si c'est le cas on conserve celle du dossier source autrement on met celle de la convention destinataire.
                .IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, sParent, usager, objSession)
            End If

            .FormText = Me.FormText
            .Message = Me.Message

            Dim newCalendar As Calendrier = Nothing
            ' Read before the paste, because ObtenirClassificationPaste returns a different
            ' calendar object.
            Dim dateTransfert As Date = Me.CalendrierConservation.DateTransfert
            Dim dateDestruction As Date = Me.CalendrierConservation.DateDestruction
            Dim dateDisposition As Date = Me.CalendrierConservation.DateDisposition
            Dim exemplaireType As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire
            Dim codeClassType As Integer

            ' codeClassType is filled by this call and selects the classification-code
            ' handling further down.
            newCalendar = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, sParent, objSession, codeClassType)

            ' Unlike Deplacer, this tests the state of the new calendar. A Versé calendar
            ' keeps the dates the paste gave it.
            If newCalendar.Etat <> EtatsCalendrier.VERSE Then
                newCalendar.DateTransfert = dateTransfert
                newCalendar.DateDestruction = dateDestruction
                newCalendar.DateDisposition = dateDisposition
            End If

            ' Vérifier si le document dispose d'un type d'exemplaire original ET que son unité administrative appartient à l'unité administrative produisante c'est à dire au calendrier de conservation
            Dim uaContext As New UniteAdmGroupeContexte(objSession)
            Dim uaGroupes As UniteAdmGroupeList
            uaGroupes = uaContext.ObtenirListeAdmGroupeSelon(newCalendar.CalendrierRegleConservation.ID)

            ' Vérifier si ce calendrier de conservation  dispose ou non de groupe d'unité administrative produisante
            If uaGroupes.Count = 0 Then
                '  S'il n'y a pas de groupe
                newCalendar.TypeExemplaire = exemplaireType
            Else
                ' Only the first group, uaGroupes(0), is consulted. The source TypeExemplaire
                ' is restored unless the copy's admin unit belongs to that group. Example:
                ' group units {10, 12}, copy in unit 12 keeps the pasted type; copy in unit 15
                ' gets the source type back.
                Dim ids As List(Of Long) = uaContext.GetAdmUnitsListByIdGroupe(uaGroupes(0).IdUniteAdmGroupe)

                Dim toBeModified As Boolean = False
                For Each idUniteAdm As Long In ids

                    ' Uses the admin unit chosen above, so this check must stay after
                    ' IdUniteAdministrative is set.
                    If oEMail.IdUniteAdministrative = idUniteAdm Then
                        toBeModified = True
                        Exit For
                    End If
                Next

                If toBeModified = False Then
                    newCalendar.TypeExemplaire = exemplaireType
                End If
            End If
            ' Fin verifier unité administrative produisante

            If (codeClassType = AttributsClassification.GroupeTitre) OrElse (codeClassType = AttributsClassification.AucunGroupe) Then
                ' copier le code de classification en entier si niveau document ou dossier uniquement
                If Not newCalendar.CalendrierCodeClassComplet Is Nothing Then
                    ' A Nothing CalendrierCodeClassComplet leaves the code that came from the
                    ' paste.
                    newCalendar.CalendrierCodeClassification.Code = newCalendar.CalendrierCodeClassComplet
                End If

                'S'assurer que les subdivisions ne récupèrent que les valeurs secondaires (06-2009)
                newCalendar.IDSubdivisionNominative = 0
                newCalendar.IDSubdivisionUniforme = 0
                newCalendar.IDSubdivisionSpecifique = 0
            End If

            .CalendrierConservation = newCalendar
            ' Saving inside the With gives oEMail its ID and IdCreatedEvent before the
            ' metadata and attachment steps. This Save also sends one indexing request.
            .Save(objSession)
        End With

        'Copie des métas sur l'email
        Dim sourceList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)
        Dim targetList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.Email)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.Email, targetList)

        If targetList.Count > 0 Then

            'Ajout des métas par défaut ajoutées automatiquement s'il n'était pas présent sur l'objet source
            Dim lstSource As New List(Of String)

            For Each meta As InstanceMetadonnee In sourceList
                lstSource.Add(meta.Nom.ToLower)
            Next

            For Each modelMeta As InstanceMetadonnee In targetList
                ' Names match case-insensitively, since both sides are lower-cased. A default
                ' is added only when its name is absent, so a source value always wins.
                ' Example: source "Auteur" blocks default "auteur".
                If lstSource.IndexOf(modelMeta.Nom.ToLower) = -1 Then
                    sourceList.Add(modelMeta)
                End If
            Next
        End If

        ' The copied metadata set is tied to the creation event of the new email.
        sourceList.SaveListAsMetadataSet(objSession, oEMail.ID, oEMail.IdCreatedEvent)

        If Not AttachedFileLst Is Nothing Then
            For Each att As AttachedFile In AttachedFileLst
                Dim attStream As IO.Stream = Nothing
                Dim newAtt As New AttachedFile(oEMail.ID, att.FileName, att.ContentType)

                ' Same rule as the email content: a non-zero RawDataID is duplicated,
                ' otherwise the file at UniqueFileName is read and passed as attStream.
                If att.RawDataID <> Nothing Then
                    Dim oDf As New DataFichier
                    oDf = oDf.Duplicate(objSession, att.RawDataID)
                    newAtt.RawDataID = oDf.Id
                Else
                    attStream = AlroToUtils.ReadFileFromDisk(att.UniqueFileName)
                End If

                ' Each call re-reads the copy and sends its own indexing request. Copying 3
                ' attachments therefore sends 4 requests, counting the one from Save.
                InsertAttachedFile(newAtt, attStream, objSession)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves this email in place: it keeps its ID, and only its parent, convention, admin unit
    ''' and retention calendar are rewritten. Me.IdConvention is not reassigned in this method,
    ''' so it names the source convention throughout.
    ''' </summary>
    Public Overloads Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)
        'Lancement de l'exception si le ID du dossier destination ou le nom de l'usager sont invalides
        ChkArguments(dosDestinationID, usager, objSession)

        'Cacher l'ancien parent
        Dim oldParent As Long = Me.IDParent

        'Changer pour le nouveau
        Me.IDParent = dosDestinationID

        Dim parent As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)
        Dim dalObjet As IObjetDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Objet"), IObjetDAL)
        If Me.IdConvention <> parent.IdConvention Then
            ' Only the stored row changes here. Me.IdConvention still holds the source
            ' convention, and every "new convention" test below and the index removal at the
            ' end rely on that.
            dalObjet.UpdateIdConvention(parent.IdConvention, Me.ID)
        End If

        ' Captured before ObtenirClassificationPaste replaces the calendar, since the
        ' replacement carries its own state and dates.
        Dim currentState As EtatsCalendrier = Me.CalendrierConservation.Etat
        Dim dateTransfert As Date = Me.CalendrierConservation.DateTransfert
        Dim dateDestruction As Date = Me.CalendrierConservation.DateDestruction
        Dim dateDisposition As Date = Me.CalendrierConservation.DateDisposition
        Dim exemplaireType As ExemplaireTypes = Me.CalendrierConservation.TypeExemplaire
        Dim codeClassType As Integer

        Me.CalendrierConservation = Calendrier.ObtenirClassificationPaste(Me.CalendrierConservation, ConserverClassification, parent, objSession, codeClassType)

        ' Decided on the source state: a calendar that was not Versé keeps its own transfer,
        ' destruction and disposition dates.
        If currentState <> EtatsCalendrier.VERSE Then
            Me.CalendrierConservation.DateTransfert = dateTransfert
            Me.CalendrierConservation.DateDestruction = dateDestruction
            Me.CalendrierConservation.DateDisposition = dateDisposition
        End If

        'Pour une nouvelle convention
        If (Me.IdConvention <> parent.IdConvention) Then
            'Déterminer UnitéAdm
            Me.IdUniteAdministrative = UniteAdministrativeContexte.ObtenirUnitAdmPaste(Me.IdUniteAdministrative, parent, usager, objSession)

            'Forcer l'état du calendrier à son originel
            Me.CalendrierConservation.Etat = currentState
        End If

        If codeClassType = AttributsClassification.GroupeTitre OrElse codeClassType = AttributsClassification.AucunGroupe Then
            ' copier le code de classification en entier si niveau document ou dossier uniquement
            If Not Me.CalendrierConservation.CalendrierCodeClassComplet Is Nothing Then
                Me.CalendrierConservation.CalendrierCodeClassification.Code = Me.CalendrierConservation.CalendrierCodeClassComplet
            End If

            ' S'assurer que les subdivisions ne récupèrent que les valeurs secondaires (06-2009)
            Me.CalendrierConservation.IDSubdivisionNominative = 0
            Me.CalendrierConservation.IDSubdivisionUniforme = 0
            Me.CalendrierConservation.IDSubdivisionSpecifique = 0
        End If

        ' Vérifier si le document dispose d'un type d'exemplaire original ET que son unité administrative appartient à l'unité administrative produisante c'est à dire au calendrier de conservation
        Dim uaContext As New UniteAdmGroupeContexte(objSession)
        Dim uaGroupes As UniteAdmGroupeList
        uaGroupes = uaContext.ObtenirListeAdmGroupeSelon(Me.CalendrierConservation.CalendrierRegleConservation.ID)

        ' Vérifier si ce calendrier de conservation  dispose ou non de groupe d'unité administrative produisante
        If uaGroupes.Count = 0 Then
            '  S'il n'y a pas de groupe
            Me.CalendrierConservation.TypeExemplaire = exemplaireType
        Else
            Dim ids As List(Of Long) = uaContext.GetAdmUnitsListByIdGroupe(uaGroupes(0).IdUniteAdmGroupe)

            Dim toBeModified As Boolean = False
            For Each idUniteAdm As Long In ids

                If Me.IdUniteAdministrative = idUniteAdm Then
                    toBeModified = True
                    Exit For
                End If
            Next

            If toBeModified = False Then
                Me.CalendrierConservation.TypeExemplaire = exemplaireType
            End If
        End If
        ' Fin verifier unité administrative produisante

        Me.m_logEvenement = False
        ' Logging is off for this Save, so it records no Modifier event, sends no index
        ' request and saves none of the history rows it prepares. The move is logged as
        ' Deplacer below, and indexing is sent at the end against the destination convention.
        Try
            Me.Save(objSession)
        Finally
            Me.m_logEvenement = True
        End Try

        'Mise à jour du contenu de l'ancien parent
        If oldParent <> 0 Then
            ' An oldParent of 0 means there was no parent to refresh. Content dates are
            ' stamped with the current time and thread user.
            dalObjet.UpdateContentDatesOfParent(oldParent, Date.MinValue, String.Empty, Date.Now, System.Threading.Thread.CurrentPrincipal.Identity.Name)
        End If

        'Évènement de déplacement
        'Loguer 1'evénement	 
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
        'Gestion des métadonnées de l'objet déplacer (Source)
        Dim sourceList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, Me.ID)
        'Gestion des métadonnées du futur objet parent (Target)
        'Ajout des métadonnes si configuré pour impacter les objets lors du changement de parent
        Dim targetList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(objSession, dosDestinationID, GEDObjetTypes.Email)
        ModeleMetadonneeList.GetModelCreationAutoList(objSession, GEDObjetTypes.Email, targetList)

        If targetList.Count > 0 Then

            'Ajout des métas par défaut ajoutées automatiquement s'il n'était pas présent sur l'objet source
            Dim lstSource As New List(Of String)

            For Each meta As InstanceMetadonnee In sourceList
                lstSource.Add(meta.Nom.ToLower)
            Next

            For Each modelMeta As InstanceMetadonnee In targetList
                If lstSource.IndexOf(modelMeta.Nom.ToLower) = -1 Then
                    sourceList.Add(modelMeta)
                End If
            Next
        End If
        ' Saved without an event id, unlike Dupliquer.
        sourceList.SaveListAsMetadataSet(objSession, Me.ID)

        'Modifier les perms sur l'objet déplacé
        Dim dacl As ACL.DACLManager = ACL.DACLManager.GetInstance()
        ' The ACL for this object's SID is re-attached to the destination parent. When none
        ' exists, permissions are left as they are.
        Dim chemiseACL As ACL.ACL = dacl.GetACL(Me.GetSID)
        If chemiseACL IsNot Nothing Then
            chemiseACL.SIDParent = parent.GetSID
            dacl.UpdateACL(objSession, chemiseACL)
        End If

        ' Affecter les nouvelles informations au niveau de des index :
        Dim cmde As New SendIndexingRequestCommand(Me.ID, parent.IdConvention, objSession)
        ' Indexes under the destination convention. When the convention changed, the entry
        ' under the old one is removed next.
        cmde.Executer()

        ' Dans le cas où il y a une nouvelle convention, le DocumentData a changé de convention. Il faudra
        ' modifier l'index que le moteur aura créer dans l'ancienne convention ...
        ' ==> On supprime dans l'ancienne convention.
        If Me.IdConvention <> parent.IdConvention Then
            Dim removeCmde As New SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
            removeCmde.Executer()
        End If
    End Sub

    ''' <summary>
    ''' Uses the global base-date parameter unless the email's retention rule sets
    ''' ApplyParamRulerCalDates; then the rule's own value wins. A base other than creation,
    ''' modification or document date throws.
    ''' </summary>
    Public Overrides Function ObtenirBaseDateTransfert(ByVal params As Parametres, ByVal validAtoINA As Boolean) As Date
        Dim dateBase As ParametresDateValidationTypes

        dateBase = params.CalCalDatElectASA

        'Si l'objet est assujetti à un CC et que sa règle de conservation surchage la base de dates on utilise celle-ci.
        If Not Me.CalendrierConservation Is Nothing AndAlso Not Me.CalendrierConservation.CalendrierRegleConservation Is Nothing Then
            If Me.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                dateBase = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatElectASA
            End If
        End If

        Select Case dateBase
            Case ParametresDateValidationTypes.DateDeCreation
                Return CreerLe
            Case ParametresDateValidationTypes.DateDeModification
                Return ModifieLe
            Case ParametresDateValidationTypes.DateDuDocument
                Return Me.DateDuDocument
            Case Else
                Throw New ApplicationException("parametre non supporte, CalCalDatElectASA = " & dateBase)
        End Select

    End Function

    Public Shared Function GetEMailsListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal objSession As DALSession) As Commun.SortableBindingList(Of Email)
        Return CreateDALEmail(objSession).GetEMailsListFromFolder(idConvention, idFolder, recursiveInSubFolders)
    End Function

    Public Shared Function GetEMailsListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal objSession As DALSession, ByVal unitAdm As Long, ByVal etat As String) As Commun.SortableBindingList(Of Email) ' y compris l'unité administrative
        Return CreateDALEmail(objSession).GetEMailsListFromFolderExportMassif(idConvention, idFolder, recursiveInSubFolders, unitAdm, etat)
    End Function

    Public Shared Function GetEmailListByDates(ByVal dateCreation As Date, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Email)
        Return CreateDALEmail(objSession).GetEmailsListByDates(dateCreation)
    End Function

    Public Shared Function GetEmail(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Email
        Return CreateDALEmail(objSession).FetchEmail(id, True)
    End Function

    Public Shared Function GetEmailSimple(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Email
        Return CreateDALEmail(objSession).FetchEmail(id, False)
    End Function

    Public Shared Function GetEmail365(ByVal id As String, ByVal objSession As Commun.DAL.DALSession) As Email
        Return CreateDALEmail(objSession).FetchEmail365(id)
    End Function

    ''' <summary>
    ''' Returns the DAL result unchanged. The owning email is fetched again so it can be
    ''' reindexed under its convention after every insert.
    ''' </summary>
    Public Shared Function InsertAttachedFile(ByVal newAttachedFile As AttachedFile, ByVal fileStream As Stream, ByVal objSession As Commun.DAL.DALSession) As Boolean
        Try
            Dim delete As Boolean = CreateDALEmail(objSession).InsertAttachedFile(newAttachedFile, fileStream)
            Dim mail As Email = Email.GetEmail(newAttachedFile.ObjetID, objSession)
            Dim cmde As New SendIndexingRequestCommand(mail.ID, mail.IdConvention, objSession)
            cmde.Executer()

            Return (delete)

        Catch ex As DALException
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as InsertAttachedFile: each delete triggers one indexing request for the
    ''' owning email.
    ''' </summary>
    Public Shared Function DeleteAttachedFile(ByVal attachedFilesID As Long, ByVal objetID As Long, ByVal rawDataID As Long, ByVal objSession As Commun.DAL.DALSession) As Boolean
        Try
            Dim delete As Boolean = CreateDALEmail(objSession).DeleteAttachedFile(attachedFilesID, objetID, rawDataID)
            Dim mail As Email = Email.GetEmail(objetID, objSession)
            Dim cmde As New SendIndexingRequestCommand(mail.ID, mail.IdConvention, objSession)
            cmde.Executer()

            Return (delete)

        Catch ex As DALException
            Throw
        End Try

    End Function

    Public Shared Function GetAttachedFile(ByVal attachedFileID As Long, ByVal objSession As Commun.DAL.DALSession) As AttachedFile
        Return (CreateDALEmail(objSession).FetchAttachedFile(attachedFileID))
    End Function

    Public Shared Function HasAttachedFiles(ByVal IdObjet As Long, ByVal objSession As Commun.DAL.DALSession) As Boolean
        Return (CreateDALEmail(objSession).HasAttachedFiles(IdObjet))
    End Function

    Private Shared Function CreateDALEmail(ByVal objSession As Commun.DAL.DALSession) As IEmailDAL
        Return (CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Email"), IEmailDAL))
    End Function

    Private Sub ValiderModificationsEmail(ByVal objSession As Commun.DAL.DALSession)
        Dim oldEmail As Email = GetEmail(Me.ID, objSession)
        If Date.Compare(Me.DateDuDocument, oldEmail.DateDuDocument) <> 0 Then
            Dim historyItem As New History
            historyItem.IdColumnName = History.HistoryColumnName.ModificationObjet
            historyItem.ColumnValue = Me.DateDuDocument.ToString("yyyy-MM-dd")
            historyItem.ColumnTitle = My.Resources.Email.ResourceManager.GetString("DateDocument")
            m_historiqueModifications.Add(historyItem)
        End If
    End Sub

    Private Sub ConserverHistoriqueCreationEmail(ByVal objSession As Commun.DAL.DALSession)
        Dim historyItem As New History
        historyItem.IdColumnName = History.HistoryColumnName.ModificationObjet
        historyItem.ColumnValue = Me.DateDuDocument.ToString("yyyy-MM-dd")
        historyItem.ColumnTitle = My.Resources.Email.ResourceManager.GetString("DateDocument")
        m_historiqueCreation.Add(historyItem)
    End Sub

    ''' <summary>
    ''' Returns Nothing on success and the exception otherwise; it never throws. It also
    ''' rewrites SentTo, CopyTo and BlindCopyTo on this instance, turning a Nothing CopyTo or
    ''' BlindCopyTo into an empty string.
    ''' </summary>
    Public Function Send(ByVal PiecesJointes As ArrayList, ByVal isBodyHtml As Boolean) As Exception
        Try

            'Validation du protocole TLS
            If (System.Net.ServicePointManager.SecurityProtocol <> 0) Then
                ' Reached only when the process setting is not SystemDefault (0), which
                ' otherwise keeps the OS choice. Any explicit setting is replaced by TLS 1.2
                ' alone, for every connection in the process.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            End If

            Dim client As New SmtpClient(System.Configuration.ConfigurationManager.AppSettings("ServeurSMTP"))

            ' Pour définir le port à l'aide d'un fichier de configuration.
            If System.Configuration.ConfigurationManager.AppSettings("PortSMTP") <> "" Then
                ' A non-numeric PortSMTP throws here and is returned like any send failure.
                client.Port = CInt(System.Configuration.ConfigurationManager.AppSettings("PortSMTP"))
            End If

            ' Si le serveur accepte l'authentification, on doit rentrer le nom de l'utilisateur
            'et le mot de passe associé à ce login
            If System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP") <> "" AndAlso System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP") <> "" Then
                ' Credentials are set only when both user name and password are present;
                ' otherwise the client's default is left.
                client.UseDefaultCredentials = False
                client.Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP"), System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP"))

            End If

            ' Matches "TRUE" in any case. A missing key leaves SSL off.
            If (ConfigurationManager.AppSettings("EnableSSL") IsNot Nothing AndAlso ConfigurationManager.AppSettings("EnableSSL").ToString.ToUpper = "TRUE") Then
                client.EnableSsl = True
            End If

            ' MailAddressCollection splits lists on commas, so ";"-separated lists are
            ' converted first. SentTo has no Nothing fallback: it must be set, or the failure
            ' is returned.
            Me.SentTo = Me.SentTo.Replace(";", ",")
            Me.CopyTo = If(Me.CopyTo, String.Empty).Replace(";", ",")
            Me.BlindCopyTo = If(Me.BlindCopyTo, String.Empty).Replace(";", ",")
            ' From and SentTo must both parse as addresses; otherwise the constructor throws
            ' and the exception is returned.
            Dim msg As New MailMessage(Me.From, Me.SentTo)

            If Not String.IsNullOrEmpty(Me.CopyTo) Then
                msg.CC.Add(Me.CopyTo)
            End If
            If Not String.IsNullOrEmpty(Me.BlindCopyTo) Then
                msg.Bcc.Add(Me.BlindCopyTo)
            End If

            msg.Subject = Me.Subject
            msg.Body = Me.Message
            msg.IsBodyHtml = isBodyHtml

            ' Insertion des pieces jointes dans le Mail
            If Not PiecesJointes Is Nothing AndAlso PiecesJointes.Count > 0 Then

                ' Every item must be an Attachment. Anything else fails the cast and is
                ' returned before sending.
                For Each pieceJointe As Attachment In PiecesJointes
                    msg.Attachments.Add(pieceJointe)
                Next

            End If

            client.Send(msg)
        Catch ex As SmtpException
            m_logger.Error("Erreur avec le serveur smtp lors de l'envoie du courriel" & ex.Message, ex)
            Return ex
        Catch ex As Exception
            Return ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the checksum computed from UniqueFileName differs from the stored
    ''' Checksum. The strings are compared exactly, so case must match.
    ''' </summary>
    Public Shared Function isChecksumInvalide(ByVal mail As Email) As Boolean

        'Indique si le Checksum du fichier est valide
        If AlroToUtils.CalculateFileCheckSum(mail.UniqueFileName) <> mail.Checksum Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Throws EmailDeleted when the path does not exist. EmailReadOnly is thrown only when the
    ''' attributes are exactly ReadOnly, or ReadOnly plus Archive; a read-only file with any
    ''' other flag, such as Hidden, passes.
    ''' </summary>
    Public Shared Sub ValidEmailAndExistReadOnly(ByVal path As String)
        If (File.Exists(path) = False) Then
            Throw New EmailDeleted(String.Empty)
        End If

        If File.GetAttributes(path) = (FileAttributes.ReadOnly Or FileAttributes.Archive) OrElse _
File.GetAttributes(path) = FileAttributes.ReadOnly Then
            Throw New EmailReadOnly(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 on success and -1 on failure, and no exception leaves this method. On failure
    ''' the email itself is deleted through CleanupEmail.
    ''' </summary>
    Public Shared Function CreateSygFile(ByVal AlroToEmailID As Integer, ByVal guid As String, ByVal serverName As String, ByVal mailDBName As String) As Integer
        'Assume failure until success
        Dim result As Integer = 1

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim previousPrincipal As Security.Principal.IPrincipal = System.Threading.Thread.CurrentPrincipal
            Try
                Dim sb As New StringBuilder()
                sb.Append("GUID=" & guid & vbCrLf)
                sb.Append("ID=" & AlroToEmailID.ToString() & vbCrLf)
                sb.Append("SERVERNAME=" & serverName & vbCrLf)
                sb.Append("MAILDBNAME=" & mailDBName)

                ' Encoding.Unicode gives UTF-16 little-endian, and GetBytes adds no byte-order
                ' mark. Example: "ID=7" alone is 8 bytes. Lines end with CRLF, and the last
                ' line has no terminator.
                Dim buffer() As Byte = System.Text.Encoding.Unicode.GetBytes(sb.ToString)
                Dim Contents As MemoryStream = New MemoryStream

                Contents.Write(buffer, 0, buffer.Length)
                ' Rewound so the content is read from the start when saved.
                Contents.Position = 0

                'Le test de ce bloc permet d'éviter d'encapsuler le code dans une transaction "nested"
                If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then objSession.BeginTransaction()

                'Update the object record
                Dim oEmail As Email = Email.GetEmail(AlroToEmailID, objSession)

                Dim customIdentity As Security.Principal.GenericIdentity
                'On s'assure que l'utilisateur de thread courant est bien celui qui a créé le document sinon il ne pourra pas l'importer à nouveau (08-2017)
                customIdentity = New Security.Principal.GenericIdentity(oEmail.CreerPar)
                ' Replaces the thread principal until this method returns.
                System.Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(customIdentity, Nothing)

                oEmail.GuidExternal = guid
                oEmail.StreamEmail = Contents
                ' Runs under the creator's identity set above. The email already has an ID, so
                ' this is an update that logs a Modifier event.
                oEmail.Save(objSession)
                oEmail = Nothing

                objSession.CommitTransaction()
            Catch ex As Exception
                'Failure
                result = (-1)

                'On applique un rollback seulement si la transaction n'a pas déjà été complétée. ("nested")
                If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction) Then objSession.RollbackTransaction()

                ' Called after the rollback and opens its own session, so the delete is not
                ' undone with this transaction.
                CleanupEmail(AlroToEmailID)

                Exit Try
            Finally
                System.Threading.Thread.CurrentPrincipal = previousPrincipal
            End Try
        End Using

        Return (result)
    End Function

    ''' <summary>
    ''' Returns 1 on success and -1 on failure, without throwing.
    ''' </summary>
    Public Shared Function CleanupEmail(ByVal AlroToEmailID As Integer) As Integer
        'Assume failure until success
        Dim result As Integer = 1

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            'Le test de ce bloc permet d'éviter d'encapsuler le code dans une transaction "nested"
            If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction) Then objSession.RollbackTransaction()

            Try
                'Le test de ce bloc permet d'éviter d'encapsuler le code dans une transaction "nested"
                If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then objSession.BeginTransaction()

                ' The transaction begun here makes Delete join it instead of committing. The
                ' commit below then covers the delete, the index removal and the event
                ' together.
                Email.GetEmail(AlroToEmailID, objSession).Delete(objSession)

                objSession.CommitTransaction()
            Catch ex As Exception
                'Failure
                result = (-1)

                'On applique un rollback seulement si la transaction n'a pas déjà été complétée. ("nested")
                If (objSession.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction) Then objSession.RollbackTransaction()

                Exit Try
            End Try
        End Using

        Return (result)
    End Function

    ''' <summary>
    ''' Each attachment in the list is disposed; a Nothing or empty list is skipped.
    ''' </summary>
    Public Overrides Sub Dispose()
        DisposeGEDObject()

        If Me.m_attachedFileLst IsNot Nothing AndAlso Me.m_attachedFileLst.Count > 0 Then
            For Each attFile As AttachedFile In Me.m_attachedFileLst
                attFile.Dispose()
            Next
        End If

        System.GC.SuppressFinalize(Me) 'To avoid calling Finalize
    End Sub

End Class 'Email
