' Holds one history record: an action type, the user who performed it, when it happened, and the
' entity it concerns, along with display fields such as title, classification and state. It turns
' the action and object-type codes into labels from the Evenement resource set. It is stored and
' queried through an IEvenementDAL that DALFactory resolves under the "evenement" key. Save only
' inserts, and Save and Delete open and dispose their own session when given Nothing. The shared
' query methods use the caller's session and leave it open. Dispose also disposes any session held
' in OSession.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Web.HttpContext
Imports Newtonsoft.Json

''' <summary>
''' Overrides the Save, Delete and Validate hooks of GEDEntite and uses its shared DALFactory for
''' every data access. It implements IDisposable only so it can release the session assigned to
''' OSession.
''' </summary>
Public Class Evenement
    Inherits GEDEntite
    Implements IDisposable

    ''' <summary>
    ''' Shared by all instances. Only CreateDalEvenement uses it, to log a failure to build the data
    ''' access object before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    Private m_titreEntite As String = String.Empty
    Private m_Osession As DALSession
    Private m_CodeClassification As String = String.Empty
    Private m_CodeUA As String = String.Empty
    Private m_DescriptionUA As String = String.Empty
    Private m_Etat As String = String.Empty
    Private m_TypeEven As String = String.Empty
    Private m_TypeObjet As String = String.Empty

#Region "Structure"

    ''' <summary>
    ''' Zero means the record has not been stored yet. Save refuses any value above zero, so a
    ''' loaded record cannot be saved again.
    ''' </summary>
    Public Property IdEvenement As Long = 0
    Public Property TypeEvenement As TypeEvenement
    Public Property TypeEntite As GEDEntiteTypes
    Public Property Usager As String = String.Empty
    ''' <summary>
    ''' Set to the current time when the object is built. The full constructor overwrites it with
    ''' the caller's timestamp.
    ''' </summary>
    Public Property SurvenuLe As Date = Date.Now
    Public Property IdEntite As Long = 0

    Public Property NumberHistoryItem As Long = 0

    Public Property Convention As String = String.Empty

    ''' <summary>
    ''' These Date fields use Date.MinValue to mean "no date". DateAffString tests DateAff against
    ''' this value, so any other default would print as a real date.
    ''' </summary>
    Public Property DateEven As Date = Date.MinValue

    Public Property DateDocumentFichier As Date = Date.MinValue

    Public Property DateDocumentDocPhysique As Date = Date.MinValue

    Public Property DateOuvertureDossPhysique As Date = Date.MinValue

    Public Property DateOuvertureDossier As Date = Date.MinValue

    Public Property IdContenuSommaire As Long

    Public Property DateEmail As Date = Date.MinValue

    Public Property DateTransmissionTache As Date = Date.MinValue

    Public Property DateAff As Date = Date.MinValue

    Public Property PathImage As String = String.Empty

#End Region


#Region "Propriete non details"

    ''' <summary>
    ''' Returns "N/A" when the stored title is Nothing or empty. Setting an empty title and reading
    ''' it back gives "N/A", and a Json serialization of the object writes "N/A" for it.
    ''' </summary>
    Public Property TitreEntite As String
        Get
            If String.IsNullOrEmpty(m_titreEntite) Then Return "N/A"
            Return m_titreEntite
        End Get
        Set(value As String)
            m_titreEntite = value
        End Set
    End Property


    Public ReadOnly Property EvenementDescription As String
        Get
            Dim str As String = String.Empty
            ' Each action type is looked up in the Evenement resources under its own key, in the
            ' current UI culture. ResourceManager.GetString returns Nothing when a key is absent
            ' from the resources.
            Select Case Me.TypeEvenement
                Case TypeEvenement.Ajouter
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAjouter")
                Case TypeEvenement.Copier
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCopier")
                Case TypeEvenement.Deplacer
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeplacer")
                Case TypeEvenement.Modifier
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementModifier")
                Case TypeEvenement.Supprimer
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementSupprimer")
                Case TypeEvenement.Consulter
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementConsulter")
                Case TypeEvenement.Restaurer
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementRestaurer")
                Case TypeEvenement.Declasser
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeclasser")
                Case TypeEvenement.Prolonger
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementProlonger")
                Case TypeEvenement.Reactivation
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementReactivation")
                Case TypeEvenement.MAJRegle
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementMAJRegle")
                Case TypeEvenement.CourrielEnvoye
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCourrielEnvoye")
                Case TypeEvenement.PropagationMetadata
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementPropagation")
                Case TypeEvenement.Annulation
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAnnulation")
                Case TypeEvenement.EnCours
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementEnCours")
                Case TypeEvenement.Complete
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementComplete")
                Case TypeEvenement.ModifSecurite
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementModifSecurite")
                Case TypeEvenement.VersionAjout
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionAjout")
                Case TypeEvenement.VersionExtrait
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionExtrait")
                Case TypeEvenement.Diffusion
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDiffusion")
                Case TypeEvenement.DateReelleModif
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDateReelleModif")
                Case TypeEvenement.Desapprobation
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDesapprobation")
                Case TypeEvenement.Approbation
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementApprobation")
                Case TypeEvenement.AjoutMetadonnee
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAjoutMetadonnee")
                Case TypeEvenement.VersionSynchroAjout
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionSynchroAjout")
                Case TypeEvenement.SecuritePermissive
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementSecuritePermissive")
                Case TypeEvenement.Verrouiller
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVerrouiller")
                Case TypeEvenement.Deverrouiller
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeverrouiller")
                Case TypeEvenement.TransfertSharePoint
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementTransfertSharepoint")
                ' This case reuses the "TypeEvenementApprobation" key, so it shows the same label
                ' as an approval.
                Case TypeEvenement.AppobationEnArret
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementApprobation")
                Case TypeEvenement.ApprobateursAbsents
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementApprobateursAbsents")
                Case TypeEvenement.CourrielJoint
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCourrielJoint")
                ' Any action value not listed above, including one built by the parameterless
                ' constructor and never set, gets the undefined label.
                Case Else
                    str = My.Resources.Evenement.ResourceManager.GetString("TypeEvenementNonDefini")
            End Select
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Builds a new two-column table on each read, for binding a list of action types. The "text"
    ''' column holds the localized label and the "value" column holds a numeric code. The codes are
    ''' written as literals here, so nothing ties them to the TypeEvenement enum; adding a new
    ''' action type means adding a row here as well.
    ''' </summary>
    Public Shared ReadOnly Property EventTypeList(ByVal addItemAll As Boolean) As DataTable
        Get
            Dim objTable As New DataTable

            objTable.Columns.Add("text")
            ' The value column is typed String, so the Integer codes are stored as text. For
            ' example, the row for the "add" label holds "1", not 1, and a caller comparing values
            ' must compare strings.
            objTable.Columns.Add("value", GetType(String))

            ' The optional "all" row comes first with code 0, which lets a caller treat 0 as "no
            ' filter on action type".
            If addItemAll Then
                objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAll"), 0)
            End If

            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAjoutMetadonnee"), 24)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAnnulation"), 14)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementApprobation"), 23)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeplacer"), 5)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementConsulter"), 6)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCourrielEnvoye"), 12)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementAjouter"), 1)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCopier"), 4)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeclasser"), 8)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDesapprobation"), 22)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDeverrouiller"), 28)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDiffusion"), 20)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementMAJRegle"), 11)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementModifier"), 2)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementDateReelleModif"), 21)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementModifSecurite"), 17)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementProlonger"), 9)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementPropagation"), 13)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementReactivation"), 10)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementRestaurer"), 7)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementSecuritePermissive"), 26)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementComplete"), 16)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementEnCours"), 15)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementSupprimer"), 3)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVerrouiller"), 27)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionAjout"), 18)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionSynchroAjout"), 25)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementVersionExtrait"), 19)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementTransfertSharepoint"), 29)

            ' The codes listed run from 1 to 32 with no row for 30. Rows are added in this fixed
            ' order, not sorted by code.
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementApprobateursAbsents"), 31)
            objTable.Rows.Add(My.Resources.Evenement.ResourceManager.GetString("TypeEvenementCourrielJoint"), 32)

            Return objTable
        End Get
    End Property

    ''' <summary>
    ''' Kept out of Json serialization, so a serialized event never carries its database session.
    ''' The session is owned by this object once assigned, since Dispose disposes it.
    ''' </summary>
    <JsonIgnore()> Public Property OSession As DALSession
        Get
            Return m_Osession
        End Get
        Set(value As DALSession)
            m_Osession = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as TitreEntite: Nothing or empty reads back as "N/A". CodeUA, DescriptionUA and
    ''' Etat below behave the same way.
    ''' </summary>
    Public Property CodeClassification As String
        Get
            If String.IsNullOrEmpty(m_CodeClassification) Then Return "N/A"
            Return m_CodeClassification
        End Get
        Set(value As String)
            m_CodeClassification = value
        End Set
    End Property

    Public Property CodeUA As String
        Get
            If String.IsNullOrEmpty(m_CodeUA) Then Return "N/A"
            Return m_CodeUA
        End Get
        Set(value As String)
            m_CodeUA = value
        End Set
    End Property

    Public Property DescriptionUA As String
        Get
            If String.IsNullOrEmpty(m_DescriptionUA) Then Return "N/A"
            Return m_DescriptionUA
        End Get
        Set(value As String)
            m_DescriptionUA = value
        End Set
    End Property

    Public Property Etat As String
        Get
            If String.IsNullOrEmpty(m_Etat) Then Return "N/A"
            Return m_Etat
        End Get
        Set(value As String)
            m_Etat = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike the neighbouring properties, this one returns the stored text unchanged, with no
    ''' "N/A" substitution. TypeObjetDescript reads the raw field.
    ''' </summary>
    Public Property TypeObjet As String
        Get
            Return m_TypeObjet
        End Get
        Set(value As String)
            m_TypeObjet = value
        End Set
    End Property

    Public ReadOnly Property TypeObjetDescript As String
        Get
            Dim descript As String = String.Empty
            ' m_TypeObjet is a String compared against Integer cases, so each case converts it
            ' to a number first: "03" matches Case 3. An empty string gets the undefined label;
            ' any other value must be numeric before this property is read.
            If Me.m_TypeObjet IsNot Nothing AndAlso Me.m_TypeObjet.Length = 0 Then
                Return My.Resources.Evenement.ResourceManager.GetString("TypeObjetNonDefini")
            End If
            Select Case Me.m_TypeObjet
                Case 0
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetAll")
                Case 1
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetConvention")
                Case 2
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetFichier")
                Case 3
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetDossier")
                Case 4
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetVersionFicher")
                Case 5
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetURL")
                Case 6
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetRaccourci")
                Case 7
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetDocumentPhysique")
                Case 8
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetDossierPhysique")
                Case 9
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetContenant")
                Case 10
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetContenuSommaire")
                Case 11
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetEmail")
                Case 12
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetTask")
                Case 13
                    descript = My.Resources.Evenement.ResourceManager.GetString("DossierGID")
                ' Numbers outside 0 to 13 fall here and get the same undefined label as the empty
                ' case.
                Case Else
                    descript = My.Resources.Evenement.ResourceManager.GetString("TypeObjetNonDefini")
            End Select
            Return descript
        End Get
    End Property

    Public ReadOnly Property DateAffString As String
        Get
            ' Uses the Date.MinValue sentinel to show "N/A". Otherwise it formats with "d", the
            ' current culture's short date pattern, so the time part is dropped.
            If Me.DateAff = Date.MinValue Then Return "N/A"
            Return String.Format("{0:d}", Me.DateAff)
        End Get
    End Property

    Public ReadOnly Property HasHistory As Boolean
        Get
            ' True for any nonzero count, negative values included. For example, 0 gives False,
            ' and both 3 and -1 give True.
            Return If(NumberHistoryItem = 0, False, True)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The constructors chain to the six-argument one below. This one stamps the event with the
    ''' current time.
    ''' </summary>
    Public Sub New(ByVal typeEve As TypeEvenement, ByVal usager As String)
        MyClass.New(typeEve, usager, Date.Now)
    End Sub

    Public Sub New(ByVal typeEve As TypeEvenement, ByVal usager As String, ByVal survenule As Date)
        ' Passes 0 for both the entity id and the entity type (0 is converted to GEDEntiteTypes),
        ' and an empty title, which TitreEntite then reads as "N/A".
        MyClass.New(typeEve, usager, survenule, 0, 0, String.Empty)
    End Sub

    Public Sub New(ByVal typeEve As TypeEvenement, ByVal usager As String, ByVal idEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal titreEntite As String)
        MyClass.New(typeEve, usager, Date.Now, idEntite, typeEntite, titreEntite)
    End Sub


    ''' <summary>
    ''' All other constructors end here. This is the one place that applies the Usager default and
    ''' stores the caller's timestamp.
    ''' </summary>
    Public Sub New(ByVal typeEve As TypeEvenement, ByVal usager As String, ByVal survenuLe As Date, ByVal idEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal titreEntite As String)
        Me.TypeEvenement = typeEve

        ' A Nothing or empty user becomes "system", so a stored event always names a user.
        If String.IsNullOrEmpty(usager) Then
            Me.Usager = "system"
        Else
            Me.Usager = usager
        End If

        Me.IdEntite = idEntite
        Me.TypeEntite = typeEntite
        Me.SurvenuLe = survenuLe
        Me.TitreEntite = titreEntite
    End Sub

    ''' <summary>
    ''' Leaves every property at its declared default. TypeEvenement stays at the enum's zero value
    ''' and Usager stays empty, because the "system" default is applied only in the parameterized
    ''' constructor.
    ''' </summary>
    Public Sub New()
        'Utiliser pour la serialization
    End Sub

    Public Overrides Sub Delete(ByVal Session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' If a session is passed, the delete runs inside it and the caller keeps ownership. If
        ' Nothing is passed, a new session is opened here and must be closed in Finally.
        Dim openSession As DALSession = If(Session, GEDEntite.DALFactory.OpenSession)
        Try
            Dim objDal As IEvenementDAL = CreateDalEvenement(openSession)

            'je ne suis pas certain comment cette méthode est utiliser.
            objDal.DeleteEvenement(Me.IdEvenement)
        Finally
            ' Only the session opened by this method is disposed; a session passed in by the
            ' caller stays open.
            If Session Is Nothing Then openSession.Dispose()
        End Try
    End Sub

    Public Overrides Sub Save(ByVal Session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' Same ownership rule as Delete: use the caller's session, or open one that is disposed in
        ' Finally.
        Dim openSession As DALSession = If(Session, GEDEntite.DALFactory.OpenSession)
        Try
            Dim objDal As IEvenementDAL = CreateDalEvenement(openSession)

            ' Events are insert-only. The check runs after the data access object is created but
            ' inside Try, so a self-opened session is still disposed when the exception is thrown.
            If Me.IdEvenement > 0 Then
                Throw New NotImplementedException("Impossible de faire une modification d'un événement")
            End If

            ' The whole object is handed to the data layer, which reads its properties. The
            ' getters that return "N/A" supply that text for empty fields.
            objDal.InsertEvenement(Me)
        Finally
            If Session Is Nothing Then openSession.Dispose()
        End Try

    End Sub

    Protected Overrides Sub Validate()

    End Sub

    ''' <summary>
    ''' Resolves the data access object under the "evenement" key for the given session. The result
    ''' of GetDAL is returned as IEvenementDAL.
    ''' </summary>
    Private Function CreateDalEvenement(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As IEvenementDAL
        Dim factory As DALFactory
        factory = GEDEntite.DALFactory
        Try
            Return factory.GetDAL(session, "evenement")
        Catch ex As Exception
            m_logger.Error("Impossible de creer le DAL evenement")
            ' A bare Throw rethrows the original exception with its stack trace intact, after the
            ' log entry is written.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' An instance method that uses no instance state: it ignores OSession and always opens its own
    ''' session. typeEventSelect and groupTask are passed to the data layer unchanged.
    ''' </summary>
    Public Function GetListeEvenement(ByVal id As Long, ByVal typeEventSelect As Integer, ByVal groupTask As Long) As EvenementList
        Dim objDal As IEvenementDAL
        Dim result As EvenementList
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession

        Using objSession
            objDal = GEDEntite.DALFactory.GetDAL(objSession, "evenement")
            ' The entity type is always GEDObjet here, whatever the id refers to. The session
            ' opened above is disposed at End Using, right after the query.
            result = objDal.GetListeEvenement(id, GEDEntiteTypes.GEDObjet, typeEventSelect, groupTask)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' The shared query methods below take the caller's session and never dispose it. The caller
    ''' must keep it open for the call and close it afterwards.
    ''' </summary>
    Public Shared Function GetEvenement(ByVal id As Long, objSession As DALSession) As Evenement
        Return GEDEntite.DALFactory.GetDAL(objSession, "evenement").GetEvenement(id)
    End Function

    ''' <summary>
    ''' All filters go to the data layer as given. How an empty list, an empty Usagers string or a
    ''' maxResults of zero is handled is up to that layer.
    ''' </summary>
    Public Shared Function GetHistoriqueEvenements(objSession As DALSession, ByVal idConvention As Long, ByVal TypesObjet As List(Of Integer), ByVal TypesEven As List(Of Integer), ByVal Usagers As String, ByVal dateModifDe As Date, ByVal dateModifA As Date, ByVal maxResults As Long, ByVal idList As List(Of Long)) As SortableBindingList(Of Evenement)
        Return GEDEntite.DALFactory.GetDAL(objSession, "Evenement").GetHistoriqueEvenements(idConvention, TypesObjet, TypesEven, Usagers, dateModifDe, dateModifA, maxResults, idList)
    End Function

    ''' <summary>
    ''' Ramene tous les evenements survenu depuis une date donner et pour un type_entite et type_evenement bien specifique.
    ''' </summary>
    ''' <param name="objSession">La sesion de base de donner courante</param>
    ''' <param name="date_">Date specifiant jusqu'a quand on recherche les evenements.</param>
    ''' <param name="typeEvent">Le type d'evenement a rechercher</param>
    ''' <param name="typeEntite">Le type d'objet ou l'evenement a ete declencher</param>
    ''' <returns>EvenemntList des evenements respectant les criteres de recherche</returns>
    Public Shared Function GetListEventAfterDate(objSession As DALSession, ByVal [date_] As Date, ByVal typeEvent As TypeEvenement, ByVal typeEntite As GEDEntiteTypes) As EvenementList
        ' Unlike the summary's wording, this method applies no date logic itself; date_ is
        ' forwarded unchanged with the two type filters.
        Return GEDEntite.DALFactory.GetDAL(objSession, "Evenement").GetListEventAfterDate([date_], typeEvent, typeEntite)
    End Function

    ''' <summary>
    ''' Returns whatever single event the data layer picks as the approval record for objectId.
    ''' </summary>
    Public Shared Function GetEvenementApprobation(ByVal objectId As Long, ByVal objSession As DALSession) As Evenement
        Return GEDEntite.DALFactory.GetDAL(objSession, "evenement").GetEvenementApprobation(objectId)
    End Function

    ''' <summary>
    ''' Same shape as GetEvenementApprobation, but delegates to the data-layer query that covers
    ''' both approval and disapproval events.
    ''' </summary>
    Public Shared Function GetEvenementApprobationDesapprovation(ByVal objectId As Long, ByVal objSession As DALSession) As Evenement
        Return GEDEntite.DALFactory.GetDAL(objSession, "evenement").GetEvenementApprobationDesapprovation(objectId)
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' Ce code est ajouté par Visual Basic pour permettre l'implémentation correcte du modèle supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the event also disposes any session assigned to OSession. A session still
        ' needed elsewhere should not be assigned to OSession.
        If Me.OSession IsNot Nothing Then
            Me.OSession.Dispose()
        End If
        ' Runs after the session is released and sets the disposedValue flag. GC.SuppressFinalize
        ' then tells the runtime not to finalize this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
