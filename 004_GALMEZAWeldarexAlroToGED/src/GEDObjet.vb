' Defines the abstract base for every document-management object. It holds the shared identity,
' title, confidentiality, retention-calendar and audit fields, and it gives the ACL layer a
' per-instance security identifier, an owner and a secure type. Instance operations such as
' Deplacer, Restore, HasChildren and the metadata overload work through a DALSession supplied by
' the caller, while most Shared helpers open and dispose their own session from
' GEDEntite.DALFactory. DeleteFromCorbeille, Restore and DeleteObject each branch on the object's
' GEDObjetTypes value and call a DAL or typed class matching that kind. Two history builders
' either compare the object with its stored copy or snapshot it into HistoryList entries with
' localized column titles, and three lock helpers insert, read and remove ObjetVerrou records
' keyed by object id.
Imports GALMEZA.Weldarex.AlroTo.Commun

''' <summary>
''' Implements IObjetSecure so permission code can ask any object for its owner, SID and secure
''' kind, and IDisposable so the retention calendar it holds is released through DisposeGEDObject.
''' </summary>
Public MustInherit Class GEDObjet
    Inherits GEDEntite
    Implements ACL.IObjetSecure
    Implements IDisposable


    ''' <summary>
    ''' Le logger de cette classe
    ''' </summary>
    Shared Shadows m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    ''' <summary>
    ''' Messages for the ArgumentException cases in ChkArguments; the Nothing cases throw
    ''' ArgumentNullException with the parameter name instead of one of these texts.
    ''' </summary>
    Private Const ERREURDOSSIERINEXISTANT As String = "Le dossier destination fourni est inexistant"
    Private Const ERREURCHAINEUSAGER As String = "Chaîne vide au niveau de l'usager"
    Private Const ERREURSESSIONINEXISTANTE As String = "L'objet 'DALSession' reçu en paramètre n'est pas instancié."

#Region " Attributes "

    ' Identifiant de l'objet
    Private m_id As Long = 0
    ''' <summary>
    ''' Zero stands for "no parent": IsParentExist returns True for 0 without opening a session.
    ''' </summary>
    Private m_idParent As Long = 0
    ''' <summary>
    ''' Each new instance starts with a fresh GUID string as its security identifier; a loaded
    ''' object keeps that new GUID until ObjetSecureSID assigns the stored value, and GetSID and
    ''' Deplacer's ACL lookup use whichever value is current.
    ''' </summary>
    Private m_objetSecureId As String = Guid.NewGuid.ToString()
    Private m_idConvention As Long = 0
    Private m_titre As String = String.Empty
    Private m_description As String = String.Empty
    Private m_type As GEDObjetTypes
    Private m_numeroIcone As String

    ''' <summary>
    ''' Restore compares this value with "O" and does nothing for any other value, Nothing included.
    ''' </summary>
    Private m_Supprime As String
    Private m_CodeUniteAdministrative As String
    Private m_idUniteAdministrative As Long
    ''' <summary>
    ''' Defaults to -1; both history builders treat any value of 0 or less as "no level" and record
    ''' the localized NA text instead of a looked-up description.
    ''' </summary>
    Private m_idconfidentiality As Long = -1
    ''' <summary>
    ''' May stay Nothing, in which case both history builders skip every calendar entry;
    ''' CodeClassificationVolume and ObtenirBaseDateTransfert read through it, the latter only after
    ''' a Nothing check.
    ''' </summary>
    Private m_CalendrierConservation As Calendrier = Nothing ' Calendrier de conservation
    ''' <summary>
    ''' Defaults to -1 and, unlike IdConfidentiality, its setter never marks the entity dirty.
    ''' </summary>
    Private m_confidentialityLevel As Integer = -1

    Private m_volumeAff As String = String.Empty

    Private m_idCreatedEvent As Long

    Private m_locDeBase As String = String.Empty


    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, so these audit and Microsoft 365
    ''' dates start at that value until a setter or the loading code fills them.
    ''' </summary>
    Private m_corbeilleLe As DateTime = Nothing
    Private m_corbeillePar As String

    Private m_dateDuDocument As DateTime = Nothing
    Private m_dateOuverture As DateTime = Nothing
    Private m_isPrincipalRef As Boolean
    Private m_TaskLLevel As Integer
    'Attribut utilisé pour les affichage des task sur la page d'inbox
    Private m_navigateUrl As String = String.Empty

    Private m_consulteLe As DateTime = Nothing
    Private m_consultePar As String = String.Empty


    Private m_contenuConsulteLe As DateTime = Nothing
    Private m_contenuConsultePar As String = String.Empty

    Private m_contenuModifieLe As DateTime = Nothing
    Private m_contenuModifiePar As String = String.Empty

    ''' <summary>
    ''' Only values 1 to 10 map to an image in NomMarqueur; any other value yields an empty path.
    ''' </summary>
    Private m_marqueur As Integer

    ''' <summary>
    ''' Le principal. Non persisté. Utilisé dans des méthodes usager spécifiques seulement
    ''' </summary>
    Private m_principal As AlrotoPrincipal = Nothing

    Private m_printConfidentialityLevel As String = String.Empty

    Private m_modifMarqueurUsager As String

    ''' <summary>
    ''' Le json contenant, pour chaque élément du titre, ce qui a été saisi.
    ''' </summary>
    Private m_jsonStructureTitre As String = String.Empty

    ''' <summary>
    ''' Attribut pour stocker la date de modification du fichier en provenance de O365
    ''' </summary>
    Private m_modifiedDateMicrosoft365 As DateTime = Nothing

    ''' <summary>
    ''' Attribut pour stocker la date de création du fichier en provenance de O365
    ''' </summary>
    Private m_createdDateMicrosoft365 As DateTime = Nothing
#End Region


#Region " Properties "


    ''' <summary>
    ''' ID is the key used by Equals, the metadata lookup, HasChildren and every DAL fetch in this
    ''' class; assigning the current value does nothing, a different one flags the entity dirty
    ''' through GEDEntite.
    ''' </summary>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            If (Value <> m_id) Then
                m_id = Value
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou initialise l'identifiant de la convention associée à l'objet
    ''' </summary>
    Public Property IdConvention() As Long
        Get
            Return Me.m_idConvention
        End Get
        Set(ByVal value As Long)
            ' No dirty flag is raised here; Restore passes this value with the ID to the indexing
            ' request.
            m_idConvention = value
        End Set
    End Property

    Public Property IDParent() As Long
        Get
            Return m_idParent
        End Get
        Set(ByVal Value As Long)
            ' Same rule as ID: only a real change of parent assigns the value and marks the entity
            ' dirty.
            If (Value <> m_idParent) Then
                m_idParent = Value
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Write-only: it replaces the GUID generated at construction, and the value is read back only
    ''' through GetSID.
    ''' </summary>
    Public WriteOnly Property ObjetSecureSID() As String
        Set(ByVal value As String)
            m_objetSecureId = value
        End Set
    End Property

    Public Property description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            ' The comparison uses the raw value while the stored one is trimmed, so assigning " a"
            ' over a stored "a" passes the test, stores "a" again and still marks the entity
            ' dirty.
            If (Value <> m_description) Then
                m_description = Value.Trim()
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal Value As String)
            ' Same trimming rule as description: the stored title never keeps leading or trailing
            ' spaces.
            If (Value <> m_titre) Then
                m_titre = Value.Trim()
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This value selects the branch taken in GetTypeObjetSecure, DeleteFromCorbeille, Restore and
    ''' DeleteObject; changing it does not mark the entity dirty.
    ''' </summary>
    Public Property Type() As GEDObjetTypes
        Get
            Return m_type
        End Get
        Set(ByVal Value As GEDObjetTypes)
            m_type = Value
        End Set
    End Property

    Public Property NumeroIcone() As String
        Get
            Return m_numeroIcone
        End Get
        Set(ByVal value As String)
            m_numeroIcone = value
        End Set
    End Property

    Public Property IdUniteAdministrative As Long
        Get
            Return Me.m_idUniteAdministrative
        End Get
        Set(ByVal value As Long)
            Me.m_idUniteAdministrative = value
        End Set
    End Property

    Public Property IdConfidentiality() As Long
        Get
            Return Me.m_idconfidentiality
        End Get

        Set(ByVal value As Long)
            ' Only an actual change of confidentiality id is stored and flags the entity dirty;
            ' ValiderModificationsObjet later reports it as a history entry.
            If Not value = Me.m_idconfidentiality Then
                m_idconfidentiality = value
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property ConfidentialityLevel() As Integer
        Get
            Return Me.m_confidentialityLevel
        End Get

        Set(ByVal value As Integer)
            m_confidentialityLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Opens a session of its own and disposes it when the Using block ends, after the list has
    ''' been loaded; call the overload to reuse a session already open.
    ''' </summary>
    Public Function GetMetadataInstanceList() As InstanceMetadonneeList
        Dim result As InstanceMetadonneeList
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
            result = GetMetadataInstanceList(objSession)
        End Using

        Return result
    End Function

    Public Function GetMetadataInstanceList(ByVal objSession As Commun.DAL.DALSession) As InstanceMetadonneeList

        ' Metadata instances are looked up by m_id, so an object not yet saved with ID 0 queries
        ' id 0.
        Return InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, m_id)

    End Function

    Public Property CalendrierConservation() As Calendrier
        Get
            Return m_CalendrierConservation
        End Get
        Set(ByVal value As Calendrier)
            Me.m_CalendrierConservation = value
        End Set
    End Property


    Public Property Supprime() As String
        Get
            Return m_Supprime
        End Get
        Set(ByVal Value As String)
            m_Supprime = Value
        End Set
    End Property

    Public Property CodeUniteAdministrative() As String
        Get
            Return m_CodeUniteAdministrative
        End Get
        Set(ByVal Value As String)
            ' Stored trimmed and, like the other administrative-unit fields, without dirty
            ' tracking.
            m_CodeUniteAdministrative = Value.Trim()
        End Set
    End Property
    Public Property VolumeAff() As String
        Get
            Return m_volumeAff
        End Get
        Set(ByVal Value As String)
            m_volumeAff = Value
        End Set
    End Property
    Public Property IdCreatedEvent() As Long
        Get
            Return m_idCreatedEvent
        End Get
        Set(ByVal Value As Long)
            m_idCreatedEvent = Value
        End Set
    End Property

    Public Property LocDeBase() As String
        Get
            Return Me.m_locDeBase
        End Get
        Set(ByVal value As String)
            m_locDeBase = value
        End Set
    End Property


    '_________________________________________________________________________ Propriétés ajastés
    Public Property DateDuDocument As DateTime
        Get
            Return m_dateDuDocument
        End Get
        Set(ByVal Value As DateTime)
            ' Only the date part is kept: a value at 14:30 is stored at midnight of the same day.
            ' No dirty flag is raised.
            m_dateDuDocument = Value.Date
        End Set
    End Property
    '__________________________________________________________________________
    Public Property DateOuverture As DateTime
        Get
            Return m_dateOuverture
        End Get
        Set(ByVal Value As DateTime)
            ' Compared on the date part, so assigning the same day with a different time changes
            ' nothing and leaves the dirty flag untouched.
            If (Value.Date <> m_dateOuverture) Then
                m_dateOuverture = Value.Date
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property IsPrincipalRef As Boolean
        Get
            Return m_isPrincipalRef
        End Get
        Set(ByVal Value As Boolean)
            m_isPrincipalRef = Value
        End Set
    End Property

    Public Property TaskLLevel As Integer
        Get
            Return m_TaskLLevel
        End Get
        Set(ByVal Value As Integer)
            m_TaskLLevel = Value
        End Set
    End Property

    Public Property NavigateUrl As String
        Get
            Return m_navigateUrl
        End Get
        Set(ByVal Value As String)
            m_navigateUrl = Value
        End Set
    End Property

    'Date de dernière consultation du dossier
    Public Property ConsulteLe As DateTime
        Get
            Return m_consulteLe
        End Get
        Set(ByVal Value As DateTime)
            m_consulteLe = Value
        End Set
    End Property

    Public Property ConsultePar As String
        Get
            Return m_consultePar
        End Get
        Set(ByVal Value As String)
            m_consultePar = Value
        End Set
    End Property

    Public Property ContenuConsulteLe As DateTime
        Get
            Return m_contenuConsulteLe
        End Get
        Set(ByVal Value As DateTime)
            m_contenuConsulteLe = Value
        End Set
    End Property

    Public Property ContenuConsultePar As String
        Get
            Return m_contenuConsultePar
        End Get
        Set(ByVal Value As String)
            m_contenuConsultePar = Value
        End Set
    End Property

    Public Property ContenuModifieLe As DateTime
        Get
            Return m_contenuModifieLe
        End Get
        Set(ByVal Value As DateTime)
            m_contenuModifieLe = Value
        End Set
    End Property

    Public Property ContenuModifiePar As String
        Get
            Return m_contenuModifiePar
        End Get
        Set(ByVal Value As String)
            m_contenuModifiePar = Value
        End Set
    End Property

    Public Property Marqueur() As Integer
        Get
            Return m_marqueur
        End Get
        Set(ByVal Value As Integer)
            m_marqueur = Value
        End Set
    End Property

    Public ReadOnly Property NomMarqueur() As String
        Get
            Dim nom As String = String.Empty
            ' Marqueur 3 returns the relative path ending in 03earth.gif; 0 or 11 falls through
            ' every Case and the property returns String.Empty.
            Select Case Me.Marqueur
                Case 1 : nom = "Images/DiffusionWeb/01bomb.gif"
                Case 2 : nom = "Images/DiffusionWeb/02cd_blue.gif"
                Case 3 : nom = "Images/DiffusionWeb/03earth.gif"
                Case 4 : nom = "Images/DiffusionWeb/04lightbulb_on.gif"
                Case 5 : nom = "Images/DiffusionWeb/05sign_warning.gif"
                Case 6 : nom = "Images/DiffusionWeb/06star_blue.gif"
                Case 7 : nom = "Images/DiffusionWeb/07star_red.gif"
                Case 8 : nom = "Images/DiffusionWeb/08star_yellow.gif"
                Case 9 : nom = "Images/DiffusionWeb/09symbol_dollar.gif"
                Case 10 : nom = "Images/DiffusionWeb/10workplace.gif"
            End Select

            Return nom
        End Get
    End Property

    ''' <summary>
    ''' Not persisted; DeleteObject copies this principal onto the freshly loaded typed object
    ''' before calling its Delete.
    ''' </summary>
    Public Property AlrotoPrincipal As AlrotoPrincipal
        Get
            Return m_principal
        End Get
        Set(ByVal value As AlrotoPrincipal)
            m_principal = value
        End Set
    End Property

    Public Property PrintConfidentialityLevel As String
        Get
            Return Me.m_printConfidentialityLevel
        End Get
        Set(ByVal value As String)
            Me.m_printConfidentialityLevel = value
        End Set
    End Property

    Public Property ModifMarqueurUsager As String
        Get
            Return m_modifMarqueurUsager
        End Get
        Set(ByVal Value As String)
            m_modifMarqueurUsager = Value
        End Set
    End Property

    ''' <summary>
    ''' Date de corbeille complétée
    ''' </summary>
    Public Property CorbeilleLe As DateTime
        Get
            Return m_corbeilleLe
        End Get
        Set(ByVal Value As DateTime)
            m_corbeilleLe = Value
        End Set
    End Property

    Public Property CorbeillePar As String
        Get
            Return m_corbeillePar
        End Get
        Set(ByVal Value As String)
            m_corbeillePar = Value
        End Set
    End Property

    Public ReadOnly Property CodeClassificationVolume As String
        Get
            ' The classification code and VolumeAff are joined with no separator;
            ' CalendrierConservation and its CalendrierCodeClassification must both be set before
            ' reading this property.
            Return Me.CalendrierConservation.CalendrierCodeClassification.Code + Me.VolumeAff
        End Get

    End Property


    ''' <summary>
    ''' Informations sur l'objet.
    ''' </summary>
    Private _InfosTooltip As String = String.Empty
    Public Property InfosTooltip As String
        Get
            Return _InfosTooltip
        End Get
        Set(value As String)
            _InfosTooltip = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou initialise le json associé au titre.
    ''' </summary>
    Public Property JsonStructureTitre As String
        Get
            Return Me.m_jsonStructureTitre
        End Get
        Set(ByVal value As String)
            Me.m_jsonStructureTitre = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou initialise la valeur de la propriété ModifiedDateMicrosoft365.
    ''' </summary>
    ''' <returns>DateTime</returns>
    Public Property ModifiedDateMicrosoft365 As DateTime
        Get
            Return Me.m_modifiedDateMicrosoft365
        End Get
        Set(ByVal Value As DateTime)
            m_modifiedDateMicrosoft365 = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou initialise la valeur de la propriété CreatedDateMicrosoft365.
    ''' </summary>
    ''' <returns>DateTime</returns>
    Public Property CreatedDateMicrosoft365 As DateTime
        Get
            Return Me.m_createdDateMicrosoft365
        End Get
        Set(ByVal Value As DateTime)
            m_createdDateMicrosoft365 = Value
        End Set
    End Property

#End Region
    Public Function GetProprietaire() As String Implements ACL.IObjetSecure.GetProprietaire

        ' The owner reported to the ACL layer is the creator name kept by GEDEntite in CreerPar.
        Return Me.CreerPar
    End Function

    Public Function GetSID() As String Implements ACL.IObjetSecure.GetSID
        ' Returns the generated GUID unless ObjetSecureSID replaced it; Deplacer uses this value
        ' both to find this object's ACL and as the new parent SID of moved children.
        Return Me.m_objetSecureId
    End Function

    Public Function GetTypeObjetSecure() As ACL.ObjetSecureType Implements ACL.IObjetSecure.GetTypeObjetSecure
        ' Only the three folder kinds listed map to the Dossier secure type; every other kind,
        ' Dossier365 included, is reported as a plain OBJET.
        If (Me.Type = GEDObjetTypes.DossierPhysique) OrElse (Me.Type = GEDObjetTypes.Dossier) OrElse (Me.Type = GEDObjetTypes.DossierGID) Then
            Return ACL.ObjetSecureType.Dossier
        Else
            Return ACL.ObjetSecureType.OBJET
        End If
    End Function



    Public Overridable Sub Dupliquer(ByVal dosDestination As GEDObjet, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)

    End Sub


    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        Dim dacl As ACL.DACLManager = ACL.DACLManager.GetInstance
    End Sub

    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)

    End Sub


    Public Overridable Sub Deplacer(ByVal dosDestination As GEDObjet, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As Commun.DAL.DALSession)
        ' The base version only reparents the permission entry: it looks up the ACL by this
        ' object's SID and, when one exists, makes the destination's SID its parent and writes it
        ' back in the caller's session. IDParent is not changed here, and dosDestination is read
        ' only when an ACL was found.
        Dim dacl As ACL.DACLManager = ACL.DACLManager.GetInstance
        Dim objAcl As ACL.ACL = dacl.GetACL(Me.GetSID)

        If objAcl IsNot Nothing Then
            objAcl.SIDParent = dosDestination.GetSID
            dacl.UpdateACL(objSession, objAcl)
        End If

    End Sub

    ''' <summary>
    ''' Valide l'objet.
    ''' </summary>
    Protected Overrides Sub Validate()

    End Sub

    ''' <summary>
    ''' Picks which stored date (creation or last modification) is the starting point for the
    ''' transfer computation.
    ''' </summary>
    Public Overridable Function ObtenirBaseDateTransfert(ByVal params As DAL.Parametres, ByVal Declassement As Boolean) As Date
        Dim retour As Date

        'Regarder si la règle a préséance sur le paramétrage de GED
        Dim varBaseDate As ParametresDateValidationTypes
        ' The GED-wide setting is the default choice.
        varBaseDate = params.CalCalDatElectASA

        If Me.CalendrierConservation IsNot Nothing AndAlso Me.CalendrierConservation.CalendrierRegleConservation IsNot Nothing Then

            ' A retention rule replaces the GED-wide setting only when its ApplyParamRulerCalDates
            ' flag is set; a missing calendar or rule keeps the default.
            If CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates Then
                varBaseDate = Me.CalendrierConservation.CalendrierRegleConservation.CalCalDatElectASA
            End If

        End If

        ' Any setting other than DateDeCreation falls back to ModifieLe. Example: GED says
        ' DateDeCreation, but the calendar's rule has ApplyParamRulerCalDates set and holds a
        ' different choice, so ModifieLe is returned.
        If varBaseDate = ParametresDateValidationTypes.DateDeCreation Then
            retour = Me.CreerLe
        Else
            retour = Me.ModifieLe
        End If

        Return retour

    End Function

    Public Overridable Function ObtenirBaseDateDisposition(ByVal param As DAL.Parametres) As Date

    End Function


    ''' <summary>
    ''' Releases only the retention calendar, skipping it when Nothing; Dispose calls it, and its
    ''' Friend scope lets other types in the same assembly call it too.
    ''' </summary>
    Friend Sub DisposeGEDObject()

        If m_CalendrierConservation IsNot Nothing Then
            m_CalendrierConservation.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Vérifie si on a un dossier reçu en paramètres
    ''' </summary>
    ''' <param name="dosDestination">Dossier qui doit être valide</param>
    ''' <param name="usager">Doit contenir le nom de l'usager actuellement connecté à GED</param>
    ''' <param name="objSession">La sessions d'accès à la BD</param>
    Protected Overridable Sub ChkArguments(ByVal dosDestination As Dossier, ByVal usager As String, ByVal objSession As Commun.DAL.DALSession)

        ' Rejects a Nothing folder before delegating with its ID, because the ID overload can only
        ' test whether a folder id exists.
        If dosDestination Is Nothing Then
            m_logger.Error("L'argument 'dosDestination' de ChkArguments est à Nothing")
            Throw New ArgumentNullException("dosDestination")
        End If


        ChkArguments(dosDestination.ID, usager, objSession)

    End Sub


    Protected Overridable Sub ChkArguments(ByVal dosDestinationId As Long, ByVal usager As String, ByVal objSession As Commun.DAL.DALSession)

        ' Checks run in a fixed order: session, usager reference, existence of the destination
        ' folder (a database read through the given session), then empty usager. An empty usager
        ' with an unknown folder therefore reports the folder error first.
        If objSession Is Nothing Then
            Throw New ArgumentException(ERREURSESSIONINEXISTANTE)
        ElseIf usager Is Nothing Then
            m_logger.Error("L'argument 'usager' de ChkArguments est à Nothing")
            Throw New ArgumentNullException("usager")
        ElseIf (Dossier.GetDossier(dosDestinationId, objSession) Is Nothing) Then
            m_logger.Error("L'argument 'dosDestination' de ChkArguments est inexistant")
            Throw New ArgumentException(ERREURDOSSIERINEXISTANT, "dosDestination")
        ElseIf usager = "" Then
            m_logger.Error("L'argument 'usager' de ChkArguments est à blanc")
            Throw New ArgumentException(ERREURCHAINEUSAGER, "usager")
        End If

    End Sub

    ''' <summary>
    ''' Obtient la liste des événements de notre objet (m_id) selon le type 
    ''' </summary>
    ''' <param name="typeEventSelect"> 0 ==> Exécution , 1 === > RAZ </param>
    Public Shared Function GetListeEvenement(ByVal id As Long, ByVal typeEventSelect As Integer, ByVal groupTask As Long) As EvenementList

        ' Opens its own session; returning from inside Using still disposes it after the DAL has
        ' built the list. The request is for GEDObjet entities, filtered by typeEventSelect and
        ' groupTask.
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession
            Return CType(GEDEntite.DALFactory.GetDAL(objSession, "evenement"), DAL.IEvenementDAL).GetListeEvenement(id, GEDEntiteTypes.GEDObjet, typeEventSelect, groupTask)
        End Using

    End Function

    Public Shared Sub UpdateViewingDate(ByVal objSession As Commun.DAL.DALSession, ByRef obj As GEDObjet)
        ' Works in the caller's session; the DAL receives the object reference as it stands, and
        ' nothing here reassigns the ByRef argument.
        CType(GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL).UpdateViewingDate(obj)
    End Sub

    Public Function HasChildren(ByVal objSession As Commun.DAL.DALSession) As Boolean
        ' Asks the object DAL about children of this ID within the caller's session.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL).HasChildren(Me.ID)
    End Function

    ''' <summary>
    ''' Collects the objects linked to idSource that the principal may read, following links stored
    ''' in either direction and skipping one task link.
    ''' </summary>
    Shared Function DuplicateReferences(ByVal idSource As Long, ByRef objSession As Commun.DAL.DALSession, ByRef alrotoPrincipal As AlrotoPrincipal) As GEDOjetList
        Dim refListOjet As New GEDOjetList
        Dim refObj As GEDObjet = Nothing
        Dim idRef As Long
        Dim refTaskList As Commun.SortableBindingList(Of Task) = Nothing

        ' A link can store the source on either side, so the other end is taken: with idSource 10,
        ' link (10, 25) gives 25 and link (40, 10) gives 40.
        For Each objetLink As ObjetRef In ObjetRef.GetObjetRefBiDirection(objSession, idSource)
            If idSource = objetLink.IdObjet1 Then
                idRef = objetLink.IdObjet2
            Else
                idRef = objetLink.IdObjet1
            End If

            'Tasks liées
            If objetLink.TypeRef = ObjetRefTypes.TaskObjectReference Then
                ' The task reference list is loaded once, on the first task link, and
                ' reused for the following links.
                If refTaskList Is Nothing Then
                    refTaskList = Task.GetTasksReferences(objSession, idSource)
                End If

                'Un objet ne peux s'associer qu'à une tache LLevel, sauf si une autre task fait référence à la tache LLevel en id1
                If refTaskList.Count > 0 AndAlso refTaskList.Item(0).ID = idRef Then
                    Continue For
                End If
            End If

            ' Each linked object is loaded in the same session, then kept when the principal is an
            ' administrator or holds read permission on it.
            refObj = ObjetSysteme.GetObjet(idRef, objSession)
            If alrotoPrincipal.IsAdministrator OrElse alrotoPrincipal.HasPermissions(Commun.ACL.PermissionType.LECTURE, refObj, True) Then refListOjet.Add(refObj)
        Next

        Return refListOjet
    End Function


    ''' <summary>
    ''' Compares the object in memory with its stored copy and returns one History entry per changed
    ''' field, each with a localized title and a readable new value; an unchanged object yields an
    ''' empty list.
    ''' </summary>
    Public Shared Function ValiderModificationsObjet(objet As GEDObjet) As HistoryList
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Dim list As New HistoryList
        ' The stored copy is fetched by ID in this method's own session, so the comparison is
        ' against what the database holds now.
        Dim objetBase As GEDObjet = ObjetSysteme.GetObjet(objet.ID, objSession)
        Dim hist As History

        If objet.Titre <> objetBase.Titre Then
            hist = New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnValue = objet.Titre
            hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Titre")
            list.Add(hist)
        End If

        If objet.description <> objetBase.description Then
            hist = New History
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnValue = objet.description
            hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Description")
            list.Add(hist)
        End If

        If objet.IdConfidentiality <> objetBase.IdConfidentiality Then
            hist = New History

            ' A positive id is resolved to its level description; 0 or less is recorded as the
            ' localized NA text.
            If objet.IdConfidentiality > 0 Then
                Dim _confidentiality As Confidentiality
                _confidentiality = Confidentiality.GetConfidentiality(objSession, objet.IdConfidentiality)
                hist.ColumnValue = _confidentiality.LevelDescription
            Else
                hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("NiveauConfidentialite")
            list.Add(hist)
        End If

        If objet.IdUniteAdministrative <> objetBase.IdUniteAdministrative Then
            hist = New History

            ' Same rule for the administrative unit: a positive id shows the unit's formatted
            ' code, otherwise NA.
            If objet.IdUniteAdministrative > 0 Then
                Dim _uniteAdministrative As UniteAdministrative
                _uniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, objet.IdUniteAdministrative)
                hist.ColumnValue = _uniteAdministrative.CodeFormat
            Else
                hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            hist.IdColumnName = History.HistoryColumnName.ModificationObjet
            hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("UniteAdministrative")
            list.Add(hist)
        End If

        If objet.CalendrierConservation IsNot Nothing Then
            Dim calendrierBase As Calendrier
            ' The stored calendar is fetched by the object's ID and compared field by field with
            ' the calendar in memory.
            calendrierBase = Calendrier.GetCalendrier(objet.ID, objSession)
            Dim subDivContexte As New SubdivisionContexte

            ' Classification is compared on formatted codes, not on object identity.
            If objet.CalendrierConservation.CalendrierCodeClassification.CodeFormat <> calendrierBase.CalendrierCodeClassification.CodeFormat Then
                hist = New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnValue = objet.CalendrierConservation.CalendrierCodeClassification.CodeFormat
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("CodeClassification")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.TypeExemplaire <> calendrierBase.TypeExemplaire Then
                hist = New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                ' PRIMAIRE is shown as "Principal"; every other copy type is shown as
                ' "Secondaire".
                If objet.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Principal")
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Secondaire")
                End If
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Exemplaire")
                list.Add(hist)
            End If

            ' A rule carried only by its ID has an empty code, which would compare unequal to the
            ' stored code; the full rule is loaded first and assigned back onto the object's own
            ' calendar.
            If objet.CalendrierConservation.CalendrierRegleConservation.ID > 0 AndAlso String.IsNullOrEmpty(objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat) Then
                objet.CalendrierConservation.CalendrierRegleConservation = _
                RegleConservation.GetRegleConservation(objet.CalendrierConservation.CalendrierRegleConservation.ID, objSession)
            End If

            If objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat <> calendrierBase.CalendrierRegleConservation.CodeFormat Then
                hist = New History

                ' An empty new code is recorded as NA rather than as blank text.
                If objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat <> String.Empty Then
                    hist.ColumnValue = objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
                End If
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("RegleConservation")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.IDSubdivisionUniforme <> calendrierBase.IDSubdivisionUniforme Then
                hist = New History

                ' Subdivisions are compared by ID; a positive ID is shown through its description
                ' obtained from SubdivisionContexte, otherwise NA.
                If objet.CalendrierConservation.IDSubdivisionUniforme > 0 Then
                    Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionUniforme)
                    hist.ColumnValue = _subDiv.Description
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
                End If
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionUniforme")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.IDSubdivisionSpecifique <> calendrierBase.IDSubdivisionSpecifique Then
                hist = New History

                If objet.CalendrierConservation.IDSubdivisionSpecifique > 0 Then
                    Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionSpecifique)
                    hist.ColumnValue = _subDiv.Description
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
                End If
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionSpecifique")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.IDSubdivisionNominative <> calendrierBase.IDSubdivisionNominative Then
                hist = New History

                If objet.CalendrierConservation.IDSubdivisionNominative > 0 Then
                    Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionNominative)
                    hist.ColumnValue = _subDiv.Description
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
                End If
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionNominative")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.NumeroSequence <> calendrierBase.NumeroSequence Then
                hist = New History

                ' An empty sequence number is recorded as NA.
                If objet.CalendrierConservation.NumeroSequence <> String.Empty Then
                    hist.ColumnValue = objet.CalendrierConservation.NumeroSequence
                Else
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
                End If
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("NumeroSequence")
                list.Add(hist)
            End If

            If objet.CalendrierConservation.Etat <> calendrierBase.Etat Then
                hist = New History
                hist.IdColumnName = History.HistoryColumnName.ModificationObjet
                ' Four states get a localized label; any other Etat leaves ColumnValue unassigned
                ' while the entry is still added.
                If objet.CalendrierConservation.Etat = EtatsCalendrier.Actif Then
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Actif")
                ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.Detruit Then
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Detruit")
                ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.Inactif Then
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Inactif")
                ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF Then
                    hist.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("SemiActif")
                End If
                hist.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Etat")
                list.Add(hist)
            End If
        End If
        Return list
        End Using
    End Function

    ''' <summary>
    ''' Builds the history of a newly created object: unlike ValiderModificationsObjet it compares
    ''' nothing and records every field, with the title as the only conditional entry.
    ''' </summary>
    Public Shared Function ConserverHistoriqueCreation(objet As GEDObjet) As HistoryList
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Dim list As New HistoryList

        ' The title entry appears only when the title is non-empty, while the description entry
        ' that follows is always added, even when empty.
        If Not String.IsNullOrEmpty(objet.Titre) Then
            Dim historyTitre As New History
            historyTitre.IdColumnName = History.HistoryColumnName.ModificationObjet
            historyTitre.ColumnValue = objet.Titre
            historyTitre.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Titre")
            list.Add(historyTitre)
        End If

        Dim history1 As New History
        history1.IdColumnName = History.HistoryColumnName.ModificationObjet
        history1.ColumnValue = objet.description
        history1.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Description")
        list.Add(history1)

        Dim history2 As New History
        ' Same rule as in the comparison: a positive id is resolved in this method's session,
        ' otherwise NA is recorded.
        If objet.IdConfidentiality > 0 Then
            Dim _confidentiality As Confidentiality
            _confidentiality = Confidentiality.GetConfidentiality(objSession, objet.IdConfidentiality)
            history2.ColumnValue = _confidentiality.LevelDescription
        Else
            history2.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
        End If
        history2.IdColumnName = History.HistoryColumnName.ModificationObjet
        history2.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("NiveauConfidentialite")
        list.Add(history2)

        Dim history3 As New History
        If objet.IdUniteAdministrative > 0 Then
            Dim _uniteAdministrative As UniteAdministrative
            _uniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, objet.IdUniteAdministrative)
            history3.ColumnValue = _uniteAdministrative.CodeFormat
        Else
            history3.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
        End If
        history3.IdColumnName = History.HistoryColumnName.ModificationObjet
        history3.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("UniteAdministrative")
        list.Add(history3)

        ' Calendar entries are written only when the object carries a calendar; each subdivision
        ' and the sequence number fall back to NA when unset.
        If objet.CalendrierConservation IsNot Nothing Then

            Dim calendrierBase As Calendrier
            calendrierBase = Calendrier.GetCalendrier(objet.ID, objSession)
            Dim subDivContexte As New SubdivisionContexte

            Dim history5 As New History
            history5.IdColumnName = History.HistoryColumnName.ModificationObjet
            history5.ColumnValue = objet.CalendrierConservation.CalendrierCodeClassification.CodeFormat
            history5.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("CodeClassification")
            list.Add(history5)

            Dim history6 As New History
            history6.IdColumnName = History.HistoryColumnName.ModificationObjet
            If objet.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                history6.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Principal")
            Else
                history6.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Secondaire")
            End If
            history6.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Exemplaire")
            list.Add(history6)

            Dim history7 As New History
            history7.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' As in ValiderModificationsObjet, a rule holding only its ID is reloaded and assigned
            ' back onto the object's calendar so its formatted code can be recorded.
            If objet.CalendrierConservation.CalendrierRegleConservation.ID > 0 AndAlso String.IsNullOrEmpty(objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat) Then
                objet.CalendrierConservation.CalendrierRegleConservation = RegleConservation.GetRegleConservation(objet.CalendrierConservation.CalendrierRegleConservation.ID, objSession)
            End If

            If objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat <> String.Empty Then
                history7.ColumnValue = objet.CalendrierConservation.CalendrierRegleConservation.CodeFormat
            Else
                history7.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            history7.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("RegleConservation")
            list.Add(history7)

            Dim history8 As New History
            If objet.CalendrierConservation.IDSubdivisionUniforme > 0 Then
                Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionUniforme)
                history8.ColumnValue = _subDiv.Description
            Else
                history8.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            history8.IdColumnName = History.HistoryColumnName.ModificationObjet
            history8.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionUniforme")
            list.Add(history8)

            Dim history9 As New History
            If objet.CalendrierConservation.IDSubdivisionSpecifique > 0 Then
                Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionSpecifique)
                history9.ColumnValue = _subDiv.Description
            Else
                history9.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            history9.IdColumnName = History.HistoryColumnName.ModificationObjet
            history9.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionSpecifique")
            list.Add(history9)

            Dim history10 As New History
            If objet.CalendrierConservation.IDSubdivisionNominative > 0 Then
                Dim _subDiv As Subdivision = subDivContexte.ObtenirUneSubdivision(objet.CalendrierConservation.IDSubdivisionNominative)
                history10.ColumnValue = _subDiv.Description
            Else
                history10.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            history10.IdColumnName = History.HistoryColumnName.ModificationObjet
            history10.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("SubdivisionNominative")
            list.Add(history10)

            Dim history11 As New History
            history11.IdColumnName = History.HistoryColumnName.ModificationObjet
            If objet.CalendrierConservation.NumeroSequence <> String.Empty Then
                history11.ColumnValue = objet.CalendrierConservation.NumeroSequence
            Else
                history11.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("NA")
            End If
            history11.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("NumeroSequence")
            list.Add(history11)

            Dim history12 As New History
            history12.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Only Actif, Detruit, Inactif and SEMI_ACTIF get a label; another state leaves
            ' ColumnValue unassigned.
            If objet.CalendrierConservation.Etat = EtatsCalendrier.Actif Then
                history12.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Actif")
            ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.Detruit Then
                history12.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Detruit")
            ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.Inactif Then
                history12.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("Inactif")
            ElseIf objet.CalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF Then
                history12.ColumnValue = My.Resources.GEDObjet.ResourceManager.GetString("SemiActif")
            End If
            history12.ColumnTitle = My.Resources.GEDObjet.ResourceManager.GetString("Etat")
            list.Add(history12)
        End If
        Return list
        End Using
    End Function


    ''' <summary>
    ''' Compare si deux objets sont égaux
    ''' </summary>
    ''' <param name="obj">Objet à trouver l'égalité</param>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Equality rests on ID alone, so two GEDObjet instances of different derived types with
        ' the same ID are equal, and two unsaved objects both holding ID 0 compare equal.
        If obj Is Nothing Then Return False
        If Not TypeOf obj Is GEDObjet Then Return False
        If ID = CType(obj, GEDObjet).ID Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Obtient l'enregistrement du verrou de l'objet à partir de son identifiant et le nom d'usager. 
    ''' Note : La méthode IsObjetLocked du DAL est utilisée.
    ''' </summary>
    ''' <param name="idObjet">L'identifiant de l'objet à tester.</param>
    ''' <param name="userName">Le nom d'usager.</param>
    ''' <returns>Une instance de la classe ObjetVerrou. Nothing si non verrouillé.</returns>
    Public Shared Function IsObjetVerrouille(ByVal idObjet As Long, ByVal userName As String) As ObjetVerrou
        ' Opens its own session; the lock record is looked up by object id only and Nothing comes
        ' back when no lock exists.
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Dim verrouDal As DAL.IObjetVerrouDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "ObjetVerrou"), DAL.IObjetVerrouDAL)
        Dim res As ObjetVerrou = verrouDal.IsObjetLocked(idObjet)

        Return res
        End Using

    End Function

    ''' <summary>
    ''' Verrouiller un objet.
    ''' Note : La méthode InsertObjetVerrou du DAL est utilisée.
    ''' </summary>
    ''' <param name="idObjet">Identifiant du verrou.</param>
    ''' <param name="userName">La personne qui verrouille.</param>
    Public Shared Sub VerrouillerObjet(ByVal idObjet As Long, ByVal userName As String)
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Dim verrouDal As DAL.IObjetVerrouDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "ObjetVerrou"), DAL.IObjetVerrouDAL)
        ' The lock is stamped with the local time of this machine through Date.Now and stored
        ' under the given user name.
        Dim objVerrou As New ObjetVerrou(idObjet, userName, Date.Now)

        verrouDal.InsertObjetVerrou(objVerrou)
        End Using

    End Sub

    ''' <summary>
    ''' Déverrouiller un objet.
    ''' Note : La méthode DeleteObjetVerrou du DAL est utilisée.
    ''' </summary>
    ''' <param name="idObjet">Identifiant du verrou.</param>
    Public Shared Sub DeverouillerObjet(ByVal idObjet As Long)
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Dim verrouDal As DAL.IObjetVerrouDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "ObjetVerrou"), DAL.IObjetVerrouDAL)

        ' The lock is removed by object id alone, whoever placed it.
        verrouDal.DeleteObjetVerrou(idObjet)
        End Using
    End Sub

    ''' <summary>
    ''' Implémentation de l'interface IDisposable
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose

        'Dispose les objets de la CLASSE ICI!!!!

        DisposeGEDObject()

        'On s'enlève de la finalisation!
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Vérifier si le parent existe
    ''' </summary>
    ''' <param name="idParent">long de l'id du parent potentiel</param>
    ''' <returns>Un booléen qui indique si il existe ou non</returns>
    Public Shared Function IsParentExist(ByVal idParent As Long) As Boolean
        ' Id 0 means no parent and counts as existing without a database call; any other id is
        ' checked through the object DAL.
        If idParent = 0 Then Return True
        Using objSession As Commun.DAL.DALSession = GEDEntite.DALFactory.OpenSession()
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Objet"), DAL.IObjetDAL).IsParentExist(idParent)
        End Using
    End Function

    Public Shared Sub DeleteFromCorbeille(ByRef objSession As Commun.DAL.DALSession, obj As GEDObjet)
        ' Permanent removal from the trash goes to the DAL matching the object's kind; Dossier365
        ' shares the folder branch, and a type without a Case does nothing.
        Select Case obj.Type
            Case GEDObjetTypes.Fichier
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Document"), DAL.IDocumentDAL).DeleteDocumentPermanently(obj)
            Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID, GEDObjetTypes.Dossier365
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Dossier"), DAL.IDossierDAL).DeleteDossierPermanently(obj)
            Case GEDObjetTypes.VersionFicher
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Document"), DAL.IDocumentDAL).DeleteVersionFichierPermanently(obj)
            Case GEDObjetTypes.URL
                CType(GEDEntite.DALFactory.GetDAL(objSession, "URL"), DAL.IURLDAL).DeleteURLPermanently(obj)
            Case GEDObjetTypes.Raccourci
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Raccourci"), DAL.IRaccourciDAL).DeleteRaccourciPermanently(obj)
            Case GEDObjetTypes.DocumentPhysique
                CType(GEDEntite.DALFactory.GetDAL(objSession, "DocumentPhysique"), DAL.IDocumentPhysiqueDAL).SupprimerDocumentPhysiquePermanently(obj)
            Case GEDObjetTypes.DossierPhysique
                CType(GEDEntite.DALFactory.GetDAL(objSession, "DossierPhysique"), DAL.IDossierPhysiqueDAL).DeleteDossierPhysiquePermanently(obj)
            Case GEDObjetTypes.Contenant
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Contenant"), DAL.IContenantDAL).SupprimerUnContenantPermanently(obj)
            Case GEDObjetTypes.ContenuSommaire
                CType(GEDEntite.DALFactory.GetDAL(objSession, "ContenuSommaire"), DAL.IContenuSommaireDAL).SupprimerUnContenuSommairePermanently(obj)
            Case GEDObjetTypes.Email
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Email"), DAL.IEmailDAL).DeleteEmailPermanently(obj)
            Case GEDObjetTypes.Task
                CType(GEDEntite.DALFactory.GetDAL(objSession, "Task"), DAL.ITaskDAL).DeleteTaskPermanently(obj)
            Case GEDObjetTypes.FicheDescriptive
                CType(GEDEntite.DALFactory.GetDAL(objSession, "FicheDescriptive"), DAL.IFicheDescriptiveDAL).DeleteFicheDescriptivePermanently(obj)
            Case GEDObjetTypes.Convention

        End Select
    End Sub

    Public Sub Restore(ByRef objSession As Commun.DAL.DALSession)
        ' Runs only for objects marked "O"; for any other Supprime value the call does nothing.
        If Supprime = "O" Then
            Try
                Select Case Type
                    Case GEDObjetTypes.Fichier
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Document"), DAL.IDocumentDAL).RestoreDocument(Me)
                    Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID, GEDObjetTypes.Dossier365
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Dossier"), DAL.IDossierDAL).RestoreDossier(Me)
                    Case GEDObjetTypes.VersionFicher
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Document"), DAL.IDocumentDAL).RestoreVersionFichier(Me)
                    Case GEDObjetTypes.URL
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "URL"), DAL.IURLDAL).RestoreURL(Me)
                    Case GEDObjetTypes.Raccourci
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Raccourci"), DAL.IRaccourciDAL).RestoreRaccourci(Me)
                    Case GEDObjetTypes.DocumentPhysique
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "DocumentPhysique"), DAL.IDocumentPhysiqueDAL).RestoreDocumentPhysique(Me)
                    Case GEDObjetTypes.DossierPhysique
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "DossierPhysique"), DAL.IDossierPhysiqueDAL).RestoreDossierPhysique(Me)
                    Case GEDObjetTypes.Contenant
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Contenant"), DAL.IContenantDAL).RestaurerUnContenant(Me)
                    Case GEDObjetTypes.ContenuSommaire
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "ContenuSommaire"), DAL.IContenuSommaireDAL).RestaurerUnContenuSommaire(Me)
                    Case GEDObjetTypes.Email
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Email"), DAL.IEmailDAL).RestoreEmail(Me)
                    Case GEDObjetTypes.Task
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "Task"), DAL.ITaskDAL).RestoreTask(Me)
                    Case GEDObjetTypes.FicheDescriptive
                        CType(GEDEntite.DALFactory.GetDAL(objSession, "FicheDescriptive"), DAL.IFicheDescriptiveDAL).RestoreFicheDescriptive(Me)
                    Case GEDObjetTypes.Convention

                End Select

                ' Once the DAL has restored the object, an indexing request is sent and a
                ' Restaurer event is logged, all in the same session and in that order.
                Dim indexCmd As New Command.SendIndexingRequestCommand(ID, IdConvention, objSession)
                indexCmd.Executer()

                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Restaurer, Me.ID, Commun.GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
            Catch ex As Commun.DAL.DALException
                m_logger.Error("Erreur à la restauration de l'objet ID:" & Me.ID.ToString, ex)
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes through each kind's own entity: the full typed object is loaded by ID in the
    ''' caller's session, given the caller's principal where the branch assigns one, and its Delete
    ''' runs in that session.
    ''' </summary>
    Public Shared Sub DeleteObject(ByRef objSession As Commun.DAL.DALSession, ByRef obj As GEDObjet)
        Select Case obj.Type
            Case GEDObjetTypes.Fichier
                Dim f As Fichier = Fichier.GetFichier(obj.ID, objSession)
                f.AlrotoPrincipal = obj.AlrotoPrincipal
                f.Delete(objSession)
            Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                Dim dos As Dossier = Dossier.GetDossierSimple(obj.ID, objSession)
                dos.AlrotoPrincipal = obj.AlrotoPrincipal
                dos.Delete(objSession)
            Case GEDObjetTypes.VersionFicher
                ' Version files are fetched straight from the document DAL instead of a typed Get
                ' method.
                Dim vf As VersionFichier = CType(GEDEntite.DALFactory.GetDAL(objSession, "Document"), DAL.IDocumentDAL).FetchVersionFichier(obj.ID, True)
                vf.Delete(objSession)
            Case GEDObjetTypes.URL
                Dim u As URL = URL.GetURL(obj.ID, objSession)
                u.AlrotoPrincipal = obj.AlrotoPrincipal
                u.Delete(objSession)
            Case GEDObjetTypes.Raccourci
                Dim rac As Raccourci = Raccourci.GetRaccourci(obj.ID, objSession)
                rac.Delete(objSession)
            Case GEDObjetTypes.DocumentPhysique
                Dim dp As DocumentPhysique = DocumentPhysique.ObtenirDocumentPhysique(obj.ID, objSession)
                dp.AlrotoPrincipal = obj.AlrotoPrincipal
                dp.Delete(objSession)
            Case GEDObjetTypes.DossierPhysique
                Dim dp As DossierPhysique = DossierPhysique.ObtenirDossierPhysique(obj.ID, objSession)
                dp.AlrotoPrincipal = obj.AlrotoPrincipal
                dp.Delete(objSession)
            Case GEDObjetTypes.Contenant
                Dim cont As Contenant = Contenant.GetContenant(obj.ID, objSession)
                cont.AlrotoPrincipal = obj.AlrotoPrincipal
                cont.Delete(objSession)
            Case GEDObjetTypes.ContenuSommaire
                Dim cs As ContenuSommaire = ContenuSommaire.GetContenuSommaire(obj.ID, objSession)
                cs.AlrotoPrincipal = obj.AlrotoPrincipal
                cs.Delete(objSession)
            Case GEDObjetTypes.Email
                Dim courriel As Email = Email.GetEmail(obj.ID, objSession)
                courriel.AlrotoPrincipal = obj.AlrotoPrincipal
                courriel.Delete(objSession)
            Case GEDObjetTypes.Task
                Dim tache As Task = Task.GetTask(obj.ID, objSession)
                tache.AlrotoPrincipal = obj.AlrotoPrincipal
                tache.Delete(objSession)
            Case GEDObjetTypes.FicheDescriptive
                ' Descriptive sheets are loaded and deleted through their DAL rather than through
                ' an entity Delete, after the principal has been copied onto the loaded sheet.
                Dim ficheDal As DAL.IFicheDescriptiveDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "FicheDescriptive"), DAL.IFicheDescriptiveDAL)
                Dim ficheDesc As FicheDescriptive = ficheDal.Get(obj.ID)
                ficheDesc.AlrotoPrincipal = obj.AlrotoPrincipal
                ficheDal.DeleteFicheDescriptive(ficheDesc)
            Case GEDObjetTypes.Convention

        End Select
    End Sub

End Class
