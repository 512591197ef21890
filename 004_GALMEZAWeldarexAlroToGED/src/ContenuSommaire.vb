' Represents a summary-content record and persists it through a DAL that a factory returns for the
' key "ContenuSommaire". Save creates the record when ID is 0 and updates it otherwise. When the
' history setting allows it, Save first builds a list of History entries, then sends an indexing
' request and logs an event. It then stamps that event's id on each entry before saving it. Delete
' refuses to run while active circulations exist. The nested FieldReferences class resolves the
' related objects from the stored ids, and only after LoadReferences is called.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL

''' --<summary>
''' Classe support pour les contenu sommaires.
''' </summary>
Public Class ContenuSommaire
  Inherits GEDObjet

  ''' --<summary>
  ''' Gère les fichiers journaux de l'application
  ''' </summary>
  Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Champs privés utilisés pour la conservation des propriétés publiques"
  Private m_anneeFinanciere As String
  ''' <summary>
  ''' Start and end classification code ids. FieldReferences loads each one only when it is
  ''' non-zero, but both history builders look them up without checking for zero.
  ''' </summary>
  Private m_idCodeClassifiDebut As Long
  Private m_idCodeClassifiFin As Long
  Private m_idTypeDeContenant As Long
  Private m_idSerieDeDossiers As Long
  Private m_idSupport As Long
  ''' <summary>
  ''' Stored delay id. LoadReferences does not pass it to FieldReferences, which takes the delay
  ''' from the rule's primary copy instead.
  ''' </summary>
  Private m_idDelais As Long
  Private m_idContenant As Long
  Private m_dateOuverture As Date
  Private m_dateFermeture As Date
  Private m_quantite As Long
  Private m_idregle As Long
  Private m_logEvenement As Boolean = True
  ''' <summary>
  ''' Change entries for an update. ValiderModificationsObjet creates this list,
  ''' ValiderModificationsContenuSommaire appends to it, and Save saves its entries once the event
  ''' id is known.
  ''' </summary>
  Private m_historiqueModifications As HistoryList = Nothing
  ''' <summary>
  ''' Creation entries for a new record. ConserverHistoriqueCreation creates this list,
  ''' ConserverHistoriqueCreationContenuSommaire appends to it, and Save saves its entries after the
  ''' Ajouter event is logged.
  ''' </summary>
  Private m_historiqueCreation As HistoryList = Nothing
  ''' --<summary>
  ''' Associe de façon explicite le champ de classe de sécurité pour chaque type de dossiers. De plus, cela permet de s'assurer du bon fonctionnement
  ''' dans les contextes à Multiples objets
  ''' </summary>
  Private m_fieldReferences As FieldReferences
#End Region

#Region "Accesseurs & Mutateurs"
  ''' --<summary>
  ''' Identifiant de la ressource Documentaire
  ''' </summary>
  Public ReadOnly Property IdContenuSommaire() As Long
    Get
      ' Exposes the inherited ID. Save treats a value of 0 as a record that does not yet exist.
      Return Me.ID
    End Get
  End Property

  ''' --<summary>
  ''' Identifiant du conteneur de contenu
  ''' </summary>
  Public Property IdContenant() As Long
    Get
      Return m_idContenant
    End Get
    Set(ByVal value As Long)
      m_idContenant = value
    End Set
  End Property

  ''' --<summary>
  ''' Année financière du contenu sommaire
  ''' </summary>
  Public Property AnneeFinanciere() As String
    Get
      Return m_anneeFinanciere
    End Get
    Set(ByVal value As String)
      m_anneeFinanciere = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant du code de classification
  ''' </summary>
  Public Property IdCodeClassificationDebut() As Long
    Get
      Return m_idCodeClassifiDebut
    End Get
    Set(ByVal value As Long)
      m_idCodeClassifiDebut = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant du code de classification de fin
  ''' </summary>
  Public Property IdCodeClassificationFin() As Long
    Get
      Return m_idCodeClassifiFin
    End Get
    Set(ByVal value As Long)
      m_idCodeClassifiFin = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant du type de contenant
  ''' </summary>
  Public Property IdTypeDeContenant() As Long
    Get
      Return m_idTypeDeContenant
    End Get
    Set(ByVal value As Long)
      m_idTypeDeContenant = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant de série de dossier
  ''' </summary>
  Public Property IdSerieDeDossiers() As Long
    Get
      Return m_idSerieDeDossiers
    End Get
    Set(ByVal value As Long)
      m_idSerieDeDossiers = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant du délais de conservation
  ''' </summary>
  Public Property IdDelais() As Long
    Get
      Return m_idDelais
    End Get
    Set(ByVal value As Long)
      m_idDelais = value
    End Set
  End Property

  ''' --<summary>
  ''' Date de fermeture
  ''' </summary>
  Public Property DateFermeture() As Date
    Get
      Return m_dateFermeture
    End Get
    Set(ByVal value As Date)
      m_dateFermeture = value
    End Set
  End Property

  ''' --<summary>
  ''' quantité
  ''' </summary>
  Public Property Quantite() As Long
    Get
      Return m_quantite
    End Get
    Set(ByVal value As Long)
      m_quantite = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant unique du type de support
  ''' </summary>
  Public Property IdSupport() As Long
    Get
      Return m_idSupport
    End Get
    Set(ByVal value As Long)
      m_idSupport = value
    End Set
  End Property

  ''' --<summary>
  ''' Identifiant de la règle de conservation
  ''' </summary>
  Public Property IdRegle() As Long
    Get
      Return m_idregle
    End Get
    Set(ByVal value As Long)
      m_idregle = value
    End Set
  End Property

  Public Shared Function CanDeleteClassificationCode(ByVal objSession As DALSession, ByVal idCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean
    ' Passes the ByRef title arguments straight through to the DAL, so any value the DAL assigns
    ' reaches the caller together with the Boolean result.
    Return GetIDAL(objSession).CanDeleteClassificationCode(idCode, objTitle, codeTitle)
  End Function

  ''' --<summary>
  ''' Obtenir un objet Contenu sommaire
  ''' </summary>
  ''' <param name="id">Identifiant unique de l'objet contenu sommaire</param>
  ''' <param name="objSession">Session de base de données</param>
  Public Overloads Shared Function GetContenuSommaire(ByVal id As Long, ByVal objSession As DALSession) As ContenuSommaire
    ' True asks the DAL for the object with its dependencies. GetContenuSommaireSimple passes
    ' False for the lighter load.
    Return GetIDAL(objSession).ObtenirUnContenuSommaire(id, True)
  End Function

  ''' --<summary>
  ''' Obtenir un objet ContenuSOmmaire sans ses dépendances
  ''' </summary>
  Public Overloads Shared Function GetContenuSommaireSimple(ByVal id As Long, ByVal objSession As DALSession) As ContenuSommaire
    Return GetIDAL(objSession).ObtenirUnContenuSommaire(id, False)
  End Function

  Public Shared Shadows Function GetIDAL(ByVal oSession As DALSession) As IContenuSommaireDAL
    ' Asks the factory again on every call, using the string key "ContenuSommaire". The returned
    ' DAL is used as IContenuSommaireDAL, so the key must map to an implementation of that
    ' interface.
    Return AlroTo.Commun.GEDEntite.DALFactory.GetDAL(oSession, "ContenuSommaire")
  End Function
#End Region

#Region "Constructeur"
  ''' --<summary>
  ''' Initialise une instance de la classe contenu Sommaire
  ''' </summary>
  Public Sub New()
    MyBase.New()
    ' Set right after base construction, so every new instance carries the summary-content object
    ' type and the "contenusommaire" icon key before any property is assigned.
    Me.Type = GEDObjetTypes.ContenuSommaire
    Me.NumeroIcone = "contenusommaire"
  End Sub
#End Region

#Region "Subs public"
  ''' --<summary>
  ''' Conserver un objet GedObjet (État permanent)
  ''' </summary>
  ''' <param name="objSession">Objet session de données</param>
  Public Overrides Sub Save(ByVal objSession As DALSession)
    Dim typeEve As TypeEvenement
    Dim evenement As Evenement
    Try
      ' Starts as Ajouter and is switched to Modifier only on the update branch. The later history
      ' loop therefore picks the list that matches the branch taken.
      typeEve = TypeEvenement.Ajouter
      ' An ID of 0 means the record has not been persisted yet, so the create path runs.
      If ID = 0 Then
        ' History is kept when the setting is missing or empty, because a VB String compared to
        ' Nothing also matches "", or when it equals "TRUE". Any other value, such as "FALSE",
        ' skips history.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
          ' Must run before the next line, because ConserverHistoriqueCreationContenuSommaire
          ' appends to this list and needs it to exist.
          m_historiqueCreation = ConserverHistoriqueCreation(Me)
          ConserverHistoriqueCreationContenuSommaire(objSession)
        End If
        ' The creation history was built from the in-memory values before this insert, so it
        ' describes what is being written.
        GetIDAL(objSession).CreerUnContenuSommaire(Me)
        'Créer les ACLs standard
        DACLManager.GetInstance.CreerACLStandard(objSession, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, objSession))
      Else
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
          ' Builds the base list of object changes. The class-specific method below appends to
          ' this list rather than replacing it.
          m_historiqueModifications = ValiderModificationsObjet(Me)
          ' Must run before the update below, because it reloads the stored record and compares
          ' field by field. After MettreAJourUnContenuSommaire the stored values would equal the
          ' new ones, and no change would be recorded.
          ValiderModificationsContenuSommaire(objSession)
        End If
        GetIDAL(objSession).MettreAJourUnContenuSommaire(Me)
        ' Marks the update so the event is logged as Modifier and the modification list is saved
        ' instead of the creation list.
        typeEve = TypeEvenement.Modifier
      End If

      ' The indexing request is sent on both the create and the update path, using the object's ID
      ' and convention id.
      Dim indexingRequest = New Command.SendIndexingRequestCommand(Me.ID, Me.IdConvention, objSession)
      indexingRequest.Executer()
      ' The event is logged after the data write and after indexing. Its id is kept in
      ' IdCreatedEvent so that each History row below can point to it.
      evenement = GestionnaireEvenements.LoguerEvenement(typeEve, Me.ID, GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
      Me.IdCreatedEvent = evenement.IdEvenement

      If typeEve = TypeEvenement.Modifier Then
        ' The list is Nothing when history was skipped, and it may be empty when nothing changed.
        ' In both cases no History is saved.
        If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
          For Each oHistory As History In m_historiqueModifications
            ' Each entry is tied to the Modifier event before saving. Saving before the event was
            ' logged would leave the entry without an event id.
            oHistory.IdEvenement = Me.IdCreatedEvent
            oHistory.Save(objSession)
          Next
        End If
      Else
        If typeEve = TypeEvenement.Ajouter Then
          ' Same guard as the update branch. Here every field was recorded, so with history
          ' enabled this list holds at least the eight class-specific entries.
          If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
            For Each oHistory As History In m_historiqueCreation
              oHistory.IdEvenement = Me.IdCreatedEvent
              oHistory.Save(objSession)
            Next
          End If
        End If
      End If

    Catch ex As DALException
      ' Only DALException is logged here. Throw rethrows it with its original stack, and other
      ' exception types propagate without this log line.
      m_logger.Error("Error in sub save : Contenu sommaire ID=" & Me.ID.ToString, ex)
      Throw
    End Try
  End Sub

  ''' --<summary>
  ''' Supprimer un objet Ged
  ''' </summary>
  ''' <param name="objSession">Session de données</param>
  Public Overrides Sub Delete(ByVal objSession As DALSession)
    ' The active-circulation count is read before anything is deleted. The Using block disposes
    ' the circulation context before the decision is made.
    Dim nbCirculationsActives As Integer
    Using oCirculationContexte As New CirculationContexte()
      ' The context is initialised with the DAL registered under "ContenuSommaireCirculation",
      ' cast to ICirculationDAL. The cast fails if that key maps to another type.
      oCirculationContexte.Init(DirectCast(AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "ContenuSommaireCirculation"), ICirculationDAL))
      nbCirculationsActives = oCirculationContexte.ObtenirListActiveCirculationBy(Me.ID).Count
    End Using
    'Si il y a une circulation active, on empèche la suppression.
    If nbCirculationsActives > 0 Then
      ' With one or more active circulations, nothing is deleted, no removal request is sent and
      ' no event is logged. The message comes from DALException.GetErrorMessage with the key
      ' "CirculationFoundException".
      Throw New CirculationFoundException(DALException.GetErrorMessage("CirculationFoundException"))
    Else
      Try
        ' The order is fixed: database delete first, then the removal request, then the Supprimer
        ' event. If the delete throws, neither of the later steps runs.
        GetIDAL(objSession).SupprimerUnContenuSommaire(Me)
        Dim objectRemovalRequest = New Command.SendObjectRemovalCommand(Me.ID, Me.IdConvention, objSession)
        objectRemovalRequest.Executer()
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.ID, GEDEntiteTypes.GEDObjet, Me.Titre, objSession)
      Catch ex As DALException
        Throw
      End Try
    End If
  End Sub
#End Region

#Region "Methodes privées"
  ''' <summary>
  ''' Compares the current values with the stored record and appends one History entry per field
  ''' that differs, in a fixed order. Ids are shown as a description or code, and an id of 0 or less
  ''' is shown as the "NA" resource. For example, if IdSupport changes from 3 to 0, one entry is
  ''' added with the title from the "Support" resource and the value NA. This method requires
  ''' m_historiqueModifications to already be created.
  ''' </summary>
  Private Sub ValiderModificationsContenuSommaire(ByVal objSession As DALSession)
    Dim intranetHist As History
    ' Loaded with dependencies (True) from the same session, before any update. It therefore holds
    ' the values currently in the database.
    Dim oldContenuSommaire As ContenuSommaire = GetContenuSommaire(Me.ID, objSession)
    If Me.AnneeFinanciere <> oldContenuSommaire.AnneeFinanciere Then
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnValue = Me.AnneeFinanciere
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("AnneeFinanciere")
      m_historiqueModifications.Add(intranetHist)
    End If



    If Me.IdSerieDeDossiers <> oldContenuSommaire.IdSerieDeDossiers Then
      intranetHist = New History
      ' A positive id is resolved to the series description. An id of 0 or less is recorded as NA
      ' without any lookup.
      If Me.IdSerieDeDossiers > 0 Then
        ' Unlike FieldReferences, this context is built without the session passed to this method.
        Dim oCont As SerieDeDossiersContexte = New SerieDeDossiersContexte()
        Dim oSerieDossiers As SerieDeDossiers = oCont.ObtenirUneSerieDeDossiers(Me.IdSerieDeDossiers)
        intranetHist.ColumnValue = oSerieDossiers.Description
      Else
        intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
      End If
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("SerieDossiers")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.IdSupport <> oldContenuSommaire.IdSupport Then
      intranetHist = New History
      If Me.IdSupport > 0 Then
        Dim oSupport As Support = Support.GetSupport(objSession, Me.IdSupport)
        intranetHist.ColumnValue = oSupport.Description
      Else
        intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
      End If
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Support")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.IdRegle <> oldContenuSommaire.IdRegle Then
      intranetHist = New History
      If Me.IdRegle > 0 Then
        Dim oRegle As RegleConservation = RegleConservation.GetRegleConservation(Me.IdRegle, objSession)
        intranetHist.ColumnValue = oRegle.Code
      Else
        intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
      End If
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Regle")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.DateOuverture <> oldContenuSommaire.DateOuverture Then
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      ' The opening date comes from the inherited DateOuverture and is always formatted as
      ' year-month-day with dashes, with no NA case.
      intranetHist.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("DateOuverture")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.DateFermeture <> oldContenuSommaire.DateFermeture Then
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      ' Comparing a Date to Nothing tests for the default Date value. An unset closing date is
      ' therefore recorded as NA instead of as a formatted default date.
      If Me.DateFermeture = Nothing Then
        intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
      Else
        intranetHist.ColumnValue = Me.DateFermeture.ToString("yyyy-MM-dd")
      End If
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("DateFermeture")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.Quantite <> oldContenuSommaire.Quantite Then
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnValue = Me.Quantite.ToString
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Quantite")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.IdCodeClassificationDebut <> oldContenuSommaire.IdCodeClassificationDebut Then
      ' The classification code is looked up on every change, and its formatted code (CodeFormat)
      ' becomes the recorded value.
      Dim oCodeClass As CodeClassification = CodeClassification.GetCodeClassification(objSession, Me.IdCodeClassificationDebut)
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnValue = oCodeClass.CodeFormat
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("ClassificationDebut")
      m_historiqueModifications.Add(intranetHist)
    End If
    If Me.IdCodeClassificationFin <> oldContenuSommaire.IdCodeClassificationFin Then
      Dim oCodeClass As CodeClassification = CodeClassification.GetCodeClassification(objSession, Me.IdCodeClassificationFin)
      intranetHist = New History
      intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
      intranetHist.ColumnValue = oCodeClass.CodeFormat
      intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("ClassificationFin")
      m_historiqueModifications.Add(intranetHist)
    End If
  End Sub

  ''' <summary>
  ''' Records every class-specific field without comparing, using the same titles, order, NA
  ''' fallbacks and date format as ValiderModificationsContenuSommaire. It appends eight entries to
  ''' m_historiqueCreation, which ConserverHistoriqueCreation must already have created.
  ''' </summary>
  Private Sub ConserverHistoriqueCreationContenuSommaire(ByVal objSession As DALSession)
    Dim intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnValue = Me.AnneeFinanciere
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("AnneeFinanciere")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    ' As in the modification history, a series id of 0 or less records NA and skips the lookup.
    If Me.IdSerieDeDossiers > 0 Then
      Dim oCont As SerieDeDossiersContexte = New SerieDeDossiersContexte()
      Dim oSerieDossiers As SerieDeDossiers = oCont.ObtenirUneSerieDeDossiers(Me.IdSerieDeDossiers)
      intranetHist.ColumnValue = oSerieDossiers.Description
    Else
      intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
    End If
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("SerieDossiers")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    If Me.IdSupport > 0 Then
      Dim oSupport As Support = Support.GetSupport(objSession, Me.IdSupport)
      intranetHist.ColumnValue = oSupport.Description
    Else
      intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
    End If
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Support")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    If Me.IdRegle > 0 Then
      Dim oRegle As RegleConservation = RegleConservation.GetRegleConservation(Me.IdRegle, objSession)
      intranetHist.ColumnValue = oRegle.Code
    Else
      intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
    End If
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Regle")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnValue = Me.DateOuverture.ToString("yyyy-MM-dd")
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("DateOuverture")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    ' A closing date left at the default Date value is recorded as NA, the same as in the
    ' modification history.
    If Me.DateFermeture = Nothing Then
      intranetHist.ColumnValue = My.Resources.ContenuSommaire.ResourceManager.GetString("NA")
    Else
      intranetHist.ColumnValue = Me.DateFermeture.ToString("yyyy-MM-dd")
    End If
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("DateFermeture")
    m_historiqueCreation.Add(intranetHist)

    intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnValue = Me.Quantite.ToString
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("Quantite")
    m_historiqueCreation.Add(intranetHist)

    ' Both classification codes are always resolved here, with no positive-id check like the one
    ' applied to the series, support and rule.
    Dim oCodeClass As CodeClassification = CodeClassification.GetCodeClassification(objSession, Me.IdCodeClassificationDebut)
    intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnValue = oCodeClass.CodeFormat
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("ClassificationDebut")
    m_historiqueCreation.Add(intranetHist)


    oCodeClass = CodeClassification.GetCodeClassification(objSession, Me.IdCodeClassificationFin)
    intranetHist = New History
    intranetHist.IdColumnName = History.HistoryColumnName.ModificationObjet
    intranetHist.ColumnValue = oCodeClass.CodeFormat
    intranetHist.ColumnTitle = My.Resources.ContenuSommaire.ResourceManager.GetString("ClassificationFin")
    m_historiqueCreation.Add(intranetHist)
  End Sub
#End Region

#Region "FieldReferences"
  ''' <summary>
  ''' Charge les champs en lien – Ajout suite ajout de la fonctionnalité à multiples objets
  ''' </summary>
  Public Sub LoadReferences(ByVal objSession As DALSession)
    ' Takes a snapshot of the related objects for the ids as they are now. Changing IdSupport or
    ' another id later does not update Reference until LoadReferences is called again. IdDelais is
    ' not passed.
    m_fieldReferences = New FieldReferences(objSession, m_idregle, m_idTypeDeContenant,
                                            m_idSupport, m_idCodeClassifiDebut, m_idCodeClassifiFin, m_idSerieDeDossiers)
  End Sub

  ''' <summary>
  ''' Permet d’obtenir les valeurs associés aux champs du contenu sommaire à chaque type d’objet – Ajout suite ajout de la 
  ''' fonctionnalité à multiples objets
  ''' </summary>
  ''' <value>Objet de lien pour les objets secondaires</value>
  Public ReadOnly Property Reference() As FieldReferences
    Get
      ' Stays Nothing until LoadReferences has run. ContenuSommaireContexte calls it in
      ' ObtenirUnContenuSommaire, and in the list method when load is True.
      Return m_fieldReferences
    End Get
  End Property

  Public Overrides Sub Dispose()
    ' The related objects are released first, then the base cleanup runs. A Nothing reference,
    ' when LoadReferences was never called, is skipped.
    If m_fieldReferences IsNot Nothing Then
      m_fieldReferences.Dispose()
    End If
    DisposeGEDObject()
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Holds the objects resolved from a summary's ids: rule, container type, support, start and end
  ''' classification codes, series, and the delay derived from the rule. Each stays Nothing when its
  ''' id was 0. Dispose releases the ones that were loaded.
  ''' </summary>
  Public Class FieldReferences
    Implements IDisposable
    Private m_loaded As Boolean = False
    Private m_regle As RegleConservation
    Private m_Support As Support
    Private m_delai As DelaisConservation
    Private m_codeClassificationDebut As CodeClassification
    Private m_codeClassificationFin As CodeClassification
    Private m_typeDeContenant As TypeDeContenant
    Private m_SerieDeDossiers As SerieDeDossiers

    ''' <summary>
    ''' Obtient ou définit la règle de conservation – Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Règle</value>
    Public Property Regle() As RegleConservation
      Get
        Return m_regle
      End Get
      Set(ByVal value As RegleConservation)
        m_regle = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit le support – Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Support</value>
    Public Property Support() As Support
      Get
        Return m_Support
      End Get
      Set(ByVal value As Support)
        m_Support = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit le délai de conservation – Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Délai de conservation</value>
    Public Property Delai() As DelaisConservation
      Get
        Return m_delai
      End Get
      Set(ByVal value As DelaisConservation)
        m_delai = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit le code de classification du début– Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Code de classification du début</value>
    Public Property CodeClassificationDebut() As CodeClassification
      Get
        Return m_codeClassificationDebut
      End Get
      Set(ByVal value As CodeClassification)
        m_codeClassificationDebut = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit le code de classification de fin– Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Code de classification de fin</value>
    Public Property CodeClassificationFin() As CodeClassification
      Get
        Return m_codeClassificationFin
      End Get
      Set(ByVal value As CodeClassification)
        m_codeClassificationFin = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit le type de contenant– Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Type de contenant</value>
    Public Property TypeDeContenant() As TypeDeContenant
      Get
        Return m_typeDeContenant
      End Get
      Set(ByVal value As TypeDeContenant)
        m_typeDeContenant = value
      End Set
    End Property
    ''' <summary>
    ''' Obtient ou définit la série de dossiers– Ajout suite à l’ajout de la fonctionnalité à multiples objets
    ''' </summary>
    ''' <value>Série de dossiers</value>
    Public Property SerieDeDossiers() As SerieDeDossiers
      Get
        Return m_SerieDeDossiers
      End Get
      Set(ByVal value As SerieDeDossiers)
        m_SerieDeDossiers = value
      End Set
    End Property


    ''' <summary>
    ''' Each lookup runs only for a non-zero id, so a negative id is still looked up. With idRegle =
    ''' 0 and idSupport = 5, only Support and whatever other non-zero ids were given are set, while
    ''' Regle and Delai stay Nothing.
    ''' </summary>
    Public Sub New(ByVal oSession As DALSession, ByVal idRegle As Long, ByVal idTypeDeContenant As Long, ByVal idSupport As Long,
                   ByVal idCodeClassDebut As Long, ByVal idCodeClassFin As Long, ByVal idSerieDossier As Long)
      If idRegle <> 0 Then
        Me.m_regle = RegleConservation.GetRegleConservation(idRegle, oSession)
      End If
      If idTypeDeContenant <> 0 Then
        ' Unlike the history code, these contexts receive the caller's session, so the lookups use
        ' the same connection.
        Dim oTypeDeContenantCont As New TypeDeContenantContexte(oSession)
        Me.m_typeDeContenant = oTypeDeContenantCont.ObtenirTypeDeContenant(idTypeDeContenant)
      End If
      If idCodeClassDebut <> 0 Then
        Me.m_codeClassificationDebut = CodeClassification.GetCodeClassification(oSession, idCodeClassDebut)
      End If
      If idCodeClassFin <> 0 Then
        Me.m_codeClassificationFin = CodeClassification.GetCodeClassification(oSession, idCodeClassFin)
      End If
      If idSupport <> 0 Then
        Me.m_Support = Support.GetSupport(oSession, idSupport)
      End If
      If idSerieDossier <> 0 Then
        Dim oCont As SerieDeDossiersContexte = New SerieDeDossiersContexte(oSession)
        Dim oSerieDossiers As SerieDeDossiers = oCont.ObtenirUneSerieDeDossiers(idSerieDossier)
        Me.m_SerieDeDossiers = oSerieDossiers
      End If
      If Not m_regle Is Nothing Then
        ' Must come after the rule lookup. The delay is the active delay of the rule's primary
        ' copy (ExemplairePrimaire.IDDelaisActif), so Delai is Nothing whenever no rule was
        ' loaded.
        Me.m_delai = DelaisConservation.GetDelaisConservation(oSession, Me.m_regle.ExemplairePrimaire.IDDelaisActif)
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Each loaded reference is disposed, and those left Nothing by a zero id are skipped.
      If Me.m_regle IsNot Nothing Then
        Me.m_regle.Dispose()
      End If
      If Me.m_Support IsNot Nothing Then
        Me.m_Support.Dispose()
      End If
      If Me.m_delai IsNot Nothing Then
        Me.m_delai.Dispose()
      End If
      If Me.m_codeClassificationDebut IsNot Nothing Then
        Me.m_codeClassificationDebut.Dispose()
      End If
      If Me.m_codeClassificationFin IsNot Nothing Then
        Me.m_codeClassificationFin.Dispose()
      End If
      If Me.m_typeDeContenant IsNot Nothing Then
        Me.m_typeDeContenant.Dispose()
      End If
      If Me.m_SerieDeDossiers IsNot Nothing Then
        Me.m_SerieDeDossiers.Dispose()
      End If
      GC.SuppressFinalize(Me)
    End Sub
  End Class

#End Region
End Class
