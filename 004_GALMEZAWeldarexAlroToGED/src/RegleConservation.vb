Imports System.Configuration
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Holds one rule record and persists it through IRegleConservationDAL. The record has a code,
''' titles, remarks, dates, flags and a holder group. It also has four Exemplaire copies, each with
''' a delay, three support slots and a remark for the active, semi-active and inactive phases, plus
''' date calculation settings. Save validates first, then updates the stored rule when ID is above
''' zero and inserts it otherwise. Before the write it compares the instance with the stored copy
''' (update) or lists every current value (insert), filling m_historiqueModifications or
''' m_historiqueCreation; afterwards it logs a Modifier or Ajouter event and saves each History row
''' stamped with that event's IdEvenement. The shared Get methods only resolve the DAL for the
''' caller's session and return what it yields, while Clone, IsActive and the two read-only code
''' properties work on in-memory values alone.
''' </summary>
Public Class RegleConservation : Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite : Implements ICloneable, IDisposable

#Region "Champs"

    ''' <summary>
    ''' Shared, so a single logger serves every instance of the class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

    ''' <summary>
    ''' Gates both the event logging and the history-row saving in Save. The DAL insert or update
    ''' itself runs whatever this flag holds, so with False the rule would still be written, but
    ''' without an event and without the history rows built for it.
    ''' </summary>
    Private m_logEvenement As Boolean
    ''' <summary>
    ''' Filled by ValiderModificationsRegleConservation and saved by Save after the Modifier event
    ''' has been logged.
    ''' </summary>
    Private m_historiqueModifications As HistoryList
    ''' <summary>
    ''' Replaced in Save by the list GarderHistoriqueCreation builds, just before the insert.
    ''' </summary>
    Private m_historiqueCreation As HistoryList

#Region "Constructors"

    ''' <summary>
    ''' Strings start empty and the four copies are created here because Clone and the history code
    ''' use the copies without null checks. CalCalDatElect and CalCalDatObj365 start at -1, while
    ''' the two physical settings start at 0. IdRecueil and IdRegleRecueil start at -1, and
    ''' RecueilManuel starts True.
    ''' </summary>
    Public Sub New()
        ' Events, and with them history rows, are logged on every save. No member of the shown
        ' class changes this flag afterwards.
        m_logEvenement = True
        ' Created empty here so ValiderModificationsRegleConservation can call Add on it without a
        ' null check. Save hands this list a fresh instance after each logged update, so one
        ' Save's entries are not written again by the next.
        m_historiqueModifications = New HistoryList()
        ' Starts empty. When detailed history is switched off in the configuration, Save never
        ' replaces this list, so the Ajouter event is still logged but the loop that saves
        ' creation rows finds nothing to save.
        m_historiqueCreation = New HistoryList()
        ' ID 0 routes the first Save of a new instance down the insertion branch, because Save
        ' updates only when ID is strictly greater than zero.
        ID = 0
        Code = String.Empty
        Titre = String.Empty
        Remarque = String.Empty
        Descripteur = String.Empty
        NumeroCalendrier = String.Empty
        ' Date.MinValue serves as the no-date marker throughout the class. Both history builders
        ' write the NA resource for it instead of a formatted date, so a rule without an approval
        ' date shows NA rather than the minimum calendar date.
        DateApprobation = Date.MinValue
        IsEssentiel = False
        ExemplairePrimaire = New Exemplaire()
        ExemplaireSecondaire = New Exemplaire()
        IdConvention = 0
        Specifique = False
        ' With Date.MinValue here, IsActive returns True on any day, because its second condition,
        ' InactiveDate different from Date.MinValue, is False and the whole And expression fails.
        InactiveDate = Date.MinValue
        GroupeUniteAdmDesc = String.Empty
        ' Zero means no holder group. Both history builders test for a value above zero before
        ' asking UniteAdmGroupeContexte for the group, and the creation history records NA in that
        ' case instead of a title.
        GroupeUniteAdmId = 0
        TypeDocument = String.Empty
        BanqueDonnee = String.Empty
        SystemeInfo = String.Empty
        NoAnnexe = String.Empty
        FLR = String.Empty
        ' Starts False, so the creation history of a new rule records the Non resource for this
        ' setting unless a caller sets it before Save.
        ApplyParamRulerCalDates = False
        ' The two physical settings start at 0 and the two electronic ones at -1. The history code
        ' turns these into text only through four named enum members per type; a value matching
        ' none of them leaves ColumnValue as a new History leaves it.
        CalCalDatPhyASA = 0
        CalCalDatPhySAI = 0
        CalCalDatElectASA = -1
        CalCalDatElectSAI = -1
        CalCalDatObj365ASA = -1
        CalCalDatObj365SAI = -1

        ' A new rule with this default records the text "0" in its creation history, because the
        ' value goes through ToString with no special case for zero.
        GenDureeConservation = 0
        ' Neither of these two IDs is read by Clone or by either history builder, so their values
        ' travel only through the DAL calls that receive the whole instance.
        IdRecueil = -1
        IdRegleRecueil = -1
        Recueil = String.Empty
        RegleRecueil = String.Empty
        TitreRecueil = String.Empty
        IsConfidential = False
        ExemplaireNumeriquePrimaire = New Exemplaire()
        ExemplaireNumeriqueSecondaire = New Exemplaire()
        RemarqueGenerale = String.Empty
        ' With this default, the creation history writes the Non resource under the RecueilManuel
        ' title, since that branch writes Non when the flag is True and Oui when it is False.
        RecueilManuel = True

    End Sub

#End Region

#Region "Propriétés publiques"

    ''' <summary>
    ''' Key for update, delete and the stored-copy lookup in the comparison. Save reads it again
    ''' after InsertRegleConservation returns when it logs the Ajouter event, so that event carries
    ''' whatever ID the insert leaves on the instance.
    ''' </summary>
    Public Property ID() As Long
    ''' <summary>
    ''' Validate reports an error only when this is Nothing. CodeTitre and CodeFormat start with it,
    ''' and insert failures are logged with it because no usable ID exists yet at that point.
    ''' </summary>
    Public Property Code() As String
    ''' <summary>
    ''' Passed as the label to every LoguerEvenement call in Save and Delete. CodeFormat calls Trim
    ''' on it, so a Nothing title makes that property throw NullReferenceException.
    ''' </summary>
    Public Property Titre() As String
    Public Property Remarque() As String
    Public Property Descripteur() As String
    Public Property NumeroCalendrier() As String
    Public Property DateApprobation() As Date
    Public Property IsEssentiel() As Boolean
    ''' <summary>
    ''' Each Exemplaire exposes, for each of the three phases, a delay ID, three support IDs and a
    ''' remark. The history code reads all of these, and Clone duplicates the object through
    ''' Exemplaire.Clone instead of sharing the reference.
    ''' </summary>
    Public Property ExemplairePrimaire() As Exemplaire
    Public Property ExemplaireSecondaire() As Exemplaire
    ''' <summary>
    ''' Passed with a code to GetIdRegleConservation and its Minuscule variant. Clone copies it, so
    ''' a cloned specific rule is inserted under the same convention ID as its source.
    ''' </summary>
    Public Property IdConvention() As Long
    ''' <summary>
    ''' Read by Clone only: False keeps the source ID in the clone, so saving it updates the same
    ''' row; True gives the clone ID 0, so saving it inserts.
    ''' </summary>
    Public Property Specifique() As Boolean
    ''' <summary>
    ''' Read by IsActive and recorded in history as yyyy-MM-dd text, or NA for Date.MinValue. Clone
    ''' does not copy it, so a clone is always active until a caller sets a date.
    ''' </summary>
    Public Property InactiveDate() As Date


    Public Property GroupeUniteAdmDesc() As String
    ''' <summary>
    ''' Compared in the update history with the first group UniteAdmGroupeContexte lists for the
    ''' stored rule. Zero or a negative value counts as no holder, and only the group's Titre, not
    ''' this ID, is written to history.
    ''' </summary>
    Public Property GroupeUniteAdmId() As Long
    Public Property TypeDocument() As String
    Public Property BanqueDonnee() As String
    Public Property SystemeInfo() As String
    Public Property NoAnnexe() As String
    Public Property FLR() As String
    Public Property ApplyParamRulerCalDates() As Boolean
    ''' <summary>
    ''' Typed by parametresdateValidationDossierPhysique. History turns Blanc, AnneFinanciere,
    ''' DateOuverture and DateFermeture into text from the Parametres resources; Blanc becomes an
    ''' empty string.
    ''' </summary>
    Public Property CalCalDatPhyASA() As parametresdateValidationDossierPhysique
    Public Property CalCalDatPhySAI() As parametresdateValidationDossierPhysique

    ''' <summary>
    ''' Typed by ParametresDateValidationTypes. History maps Blanc, DateDeCreation,
    ''' DateDeModification and DateDuDocument to text. The two Obj365 properties below share this
    ''' type but appear in neither the update comparison nor the creation history.
    ''' </summary>
    Public Property CalCalDatElectASA() As ParametresDateValidationTypes
    Public Property CalCalDatElectSAI() As ParametresDateValidationTypes
    Public Property CalCalDatObj365ASA() As ParametresDateValidationTypes
    Public Property CalCalDatObj365SAI() As ParametresDateValidationTypes
    ''' <summary>
    ''' A Long, compared numerically in the update check and written to history through ToString, so
    ''' it is stored as plain digits with no unit or formatting.
    ''' </summary>
    Public Property GenDureeConservation() As Long
    Public Property IdRecueil() As Long
    Public Property IdRegleRecueil() As Long
    ''' <summary>
    ''' Recorded in history under the CollectionCode title, while RegleRecueil uses
    ''' NumRuleCollection and TitreRecueil its own title. All three are compared as text, where
    ''' Nothing and empty count as equal.
    ''' </summary>
    Public Property Recueil() As String
    Public Property RegleRecueil() As String
    Public Property TitreRecueil() As String
    Public Property IsConfidential() As Boolean
    ''' <summary>
    ''' The two digital copies are duplicated by Clone through Exemplaire.Clone like the physical
    ''' ones. On update, only their delays, first support slot and remarks are compared.
    ''' </summary>
    Public Property ExemplaireNumeriquePrimaire() As Exemplaire
    Public Property ExemplaireNumeriqueSecondaire() As Exemplaire

    Public Property RemarqueGenerale() As String
    Public Property RecueilManuel() As Boolean
#End Region

#Region "Propriétés en lecture seule"

    ''' <summary>
    ''' Always inserts " - ", even with an empty title. Code "A1" with Titre "" gives "A1 - ".
    ''' </summary>
    ReadOnly Property CodeTitre() As String
        Get
            ' VB concatenation of String operands treats Nothing as empty text, so a Nothing Code
            ' with Titre "X" gives " - X" rather than throwing.
            Return Code + " - " + Titre
        End Get
    End Property

    ''' <summary>
    ''' Leaves out the separator when the title is empty or only spaces. Code "A1" with Titre "  "
    ''' gives "A1", and with Titre "Plans" gives "A1 - Plans". Titre must not be Nothing, because
    ''' Trim is called on it.
    ''' </summary>
    ReadOnly Property CodeFormat() As String
        Get
            Dim s As New StringBuilder()
            ' StringBuilder.Append with a Nothing string appends nothing. A Nothing Code with
            ' Titre "Plans" therefore yields " - Plans", and with a blank title yields an empty
            ' string.
            s.Append(Code)
            If Not String.IsNullOrEmpty(Titre.Trim()) Then
                ' The untrimmed title is appended, so leading or trailing spaces of a non-blank
                ' title are kept.
                s.Append(" - " + Titre)
            End If
            ' Built fresh on each read, so the result always reflects the current Code and Titre;
            ' nothing is cached between calls.
            Return s.ToString()
        End Get
    End Property

#End Region

#Region "Methodes publiques"

    ''' <summary>
    ''' Copies the identifying data and the four copies of the rule. A non-specific rule keeps its
    ''' ID, so saving the clone updates the same stored rule. A specific rule gets ID 0, so saving
    ''' the clone inserts a new one. Fields not copied here keep the constructor defaults in the
    ''' clone. These include InactiveDate, GroupeUniteAdmId, RemarqueGenerale, FLR, the collection
    ''' fields, IsConfidential and the date calculation settings.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' The clone starts from the constructor, so it gets its own empty history lists. Entries
        ' pending in the source's lists are not carried over to the copy.
        Dim cloneRegle As New RegleConservation()

        ' Save decides between insert and update on ID > 0 alone, so this line is what makes a
        ' clone of a specific rule become a new row.
        If Specifique = False Then cloneRegle.ID = ID Else cloneRegle.ID = 0
        ' Strings are copied by reference, but .NET strings cannot be changed in place. Assigning
        ' a new Code or Titre on either object later does not affect the other.
        cloneRegle.Code = Code
        cloneRegle.Titre = Titre
        cloneRegle.Remarque = Remarque
        cloneRegle.Descripteur = Descripteur
        cloneRegle.NumeroCalendrier = NumeroCalendrier
        cloneRegle.DateApprobation = DateApprobation
        cloneRegle.IsEssentiel = IsEssentiel
        ' Each copy is cloned through its own Clone rather than shared by reference. None of the
        ' four copies may be Nothing at this point.
        cloneRegle.ExemplairePrimaire = CType(ExemplairePrimaire.Clone(), Exemplaire)
        cloneRegle.ExemplaireSecondaire = CType(ExemplaireSecondaire.Clone(), Exemplaire)
        cloneRegle.ExemplaireNumeriquePrimaire = CType(ExemplaireNumeriquePrimaire.Clone(), Exemplaire)
        cloneRegle.ExemplaireNumeriqueSecondaire = CType(ExemplaireNumeriqueSecondaire.Clone(), Exemplaire)
        ' IdConvention and Specifique travel together, so the clone keeps both the convention and
        ' the flag that decided its ID above.
        cloneRegle.IdConvention = IdConvention
        cloneRegle.Specifique = Specifique
        cloneRegle.TypeDocument = TypeDocument
        cloneRegle.BanqueDonnee = BanqueDonnee
        cloneRegle.SystemeInfo = SystemeInfo
        cloneRegle.NoAnnexe = NoAnnexe

        ' Returned as Object to satisfy ICloneable, so callers cast the result back to
        ' RegleConservation before using its members.
        Return cloneRegle
    End Function

    ''' <summary>
    ''' Only a Nothing Code is reported. An empty Code passes, and the constructor sets Code to
    ''' String.Empty, so a fresh instance satisfies this check.
    ''' </summary>
    Protected Overrides Sub Validate()
        ' The base validation runs first, and this override only adds a Code error to whatever
        ' that call reports; it never clears earlier errors.
        MyBase.Validate()
        If (Code Is Nothing) Then
            Dim errorMsg As String = My.Resources.RegleConservation.CodeObligatoire
            ' The error is recorded rather than thrown at once. Save later checks IsValid and
            ' throws GEDException with the collected list in ErreurList.
            AjouterErreurValidation(errorMsg)
        End If
    End Sub

    ''' <summary>
    ''' The row is deleted first. The Supprimer event is logged only if DeleteRegleConservation did
    ''' not throw. A DALException is logged with the ID and rethrown, so the caller still sees the
    ''' original failure and no event is recorded.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        ' Obtained before the Try, so an exception raised while creating the DAL skips the Catch
        ' below and its log line entirely.
        Dim dal As IRegleConservationDAL = CreateDalRegleConservation(objSession)

        Try
            ' Deletion uses the ID alone. Titre is read only afterwards, as the label of the
            ' Supprimer event, so it should still hold the rule's title when Delete is called.
            dal.DeleteRegleConservation(ID)
        Catch ex As Commun.DAL.DALException
            m_logger.Error("Erreur à la destruction de la règle de conservation ID:" + ID.ToString(), ex)
            Throw
        End Try

        ' Il faut créer l'historique associé à la suppression de la mise-à-jour
        ' La transaction est locale si objSession est nothing, sinon elle est dans le dal
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, ID, GEDEntiteTypes.RegleConservation, Titre, objSession)

    End Sub

    ''' <summary>
    ''' Validates, then updates when ID is above zero and inserts otherwise. History is built before
    ''' the DAL write and saved after the matching event is logged. A DALException from the write is
    ''' logged and rethrown before any event is recorded. Every call below receives objSession as
    ''' given; when it is Nothing, the DAL instance comes from a session that
    ''' CreateDalRegleConservation opens and disposes itself.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' Resolved before validation, so a failure to obtain the DAL surfaces even for an invalid
        ' instance, and no validation exception is raised in that case.
        Dim dal As IRegleConservationDAL = CreateDalRegleConservation(objSession)
        ' Holds the event returned by LoguerEvenement; its IdEvenement is stamped on every History
        ' row saved afterwards, which is how the rows are tied to the event.
        Dim evenementLogue As Evenement

        ' Nothing is written while validation errors remain. The error list travels to the caller
        ' in ErreurList of the thrown GEDException.
        If Not IsValid Then
            Throw New GEDException("Il y a des erreurs de validation pour la classe RegleConservation") _
            With {.ErreurList = Erreurs}
        End If

        ' An ID above zero means the rule already exists and is updated. Zero or a negative value
        ' takes the insertion path. New instances start at 0, and Clone resets a specific rule to
        ' 0, so both of those are inserted as new rules when saved.
        If ID > 0 Then
            ' The Try covers both the history comparison and the update. A DALException thrown by
            ' either is logged here with the rule ID and rethrown.
            Try
                ' Detailed history is kept when the setting is absent or holds the literal TRUE.
                ' In VB the = operator treats a Nothing string as equal to an empty one, so an
                ' empty value in the configuration also turns history on. Any other text, such as
                ' FALSE, turns it off for both updates and inserts.
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                   OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' The comparison must run before UpdateRegleConservation. It reloads the
                    ' stored rule by ID through GetRegleConservation and compares this instance
                    ' against it. After the update the stored values would already match the
                    ' current ones, so no difference and no history entry would be found.
                    ValiderModificationsRegleConservation(True, objSession)
                End If
                ' Receives the whole instance. Which fields reach the store is decided inside the
                ' DAL, whereas the history list built above covers only the fields the comparison
                ' checks.
                dal.UpdateRegleConservation(Me)
            Catch ex As Commun.DAL.DALException
                ' Only a DALException is logged here, with the rule ID, and then rethrown
                ' unchanged. Other exceptions raised during the history comparison, for example
                ' from the delay or support lookups, propagate without this log line.
                m_logger.Error("Erreur à la modification de la règle de conservation ID:" + ID.ToString(), ex)
                ' Rethrowing leaves Save here, so neither the Modifier event nor any history row
                ' below is written for a failed update.
                Throw
            End Try
            ' History rows are saved only when an event is logged, because each row is given the
            ' IdEvenement of that event. The event must therefore be logged before the loop. In
            ' the shown code m_logEvenement is set only in the constructor, to True.
            If m_logEvenement Then
                ' Logged with the same ID the update used and with Titre as the label. The
                ' returned Evenement supplies the IdEvenement stamped on each detail row.
                evenementLogue = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Modifier, ID, GEDEntiteTypes.RegleConservation, Titre, objSession)
                ' The list is empty when detailed history is off or when nothing differed from the
                ' stored rule. The Modifier event is still logged in both cases, just without
                ' detail rows.
                If Not m_historiqueModifications Is Nothing AndAlso m_historiqueModifications.Count > 0 Then
                    For Each historique As History In m_historiqueModifications
                        historique.IdEvenement = evenementLogue.IdEvenement
                        ' Each row is saved with the caller's session. An exception from one row
                        ' stops the loop and also skips the list reset below.
                        historique.Save(objSession)
                    Next
                End If
                ' Reset after saving so that a second update of the same instance does not write
                ' the earlier entries again along with the new ones.
                m_historiqueModifications = New HistoryList()
            End If
        Else


            Try
                ' Any exception raised while building creation history stops Save before
                ' InsertRegleConservation runs. A failed delay or group lookup therefore prevents
                ' the insert, not just the history.
                If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                   OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' Creation history is built from the current values before the insert. It
                    ' looks up the delays, supports and holder group by ID, so every referenced ID
                    ' that is above zero must already exist in the store.
                    m_historiqueCreation = GarderHistoriqueCreation(objSession)
                End If

                ' Runs after the creation history is built, so that history reflects the values
                ' the instance held just before the insert.
                dal.InsertRegleConservation(Me)
            Catch ex As Commun.DAL.DALException
                ' Insert failures are logged with the Code, because a rule being inserted has no
                ' usable ID yet.
                m_logger.Error("Erreur à l'insertion de la règle de conservation " + Code.ToString(), ex)
                Throw
            End Try

            If m_logEvenement Then
                ' The Ajouter event and every creation history row are tied together through
                ' IdEvenement. The rows are saved one by one with the caller's session.
                evenementLogue = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Ajouter, ID, GEDEntiteTypes.RegleConservation, Titre, objSession)
                If Not m_historiqueCreation Is Nothing AndAlso m_historiqueCreation.Count > 0 Then
                    For Each historique As History In m_historiqueCreation
                        historique.IdEvenement = evenementLogue.IdEvenement
                        ' Saved one by one with the caller's session. An exception stops the loop,
                        ' and the rows already saved remain tied to the logged event.
                        historique.Save(objSession)
                    Next
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Session ownership works as follows. A session supplied by the caller is used and never
    ''' disposed here. When none is given, one is opened for the lookup and disposed in Finally
    ''' before the method returns.
    ''' </summary>
    Private Function CreateDalRegleConservation(ByVal session As DALSession) As IRegleConservationDAL
        ' Taken from the shared DALFactory exposed by GEDEntite, the same factory the shared Get
        ' methods use.
        Dim factory As DALFactory = GEDEntite.DALFactory
        Dim localSession As DALSession = session

        ' Opens a session only when none was supplied. localSession then differs from the Nothing
        ' argument, which is how Finally tells a session it opened from one it was given.
        If localSession Is Nothing Then localSession = factory.OpenSession()

        Try
            ' The Return value is evaluated before Finally runs, so the DAL instance is created
            ' while the local session is still open.
            Return CType(factory.GetDAL(localSession, "regleConservation"), _
                         IRegleConservationDAL)
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace, and the Finally block
            ' still runs.
            Throw
        Finally
            If session Is Nothing AndAlso Not localSession Is Nothing Then
                localSession.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's session as given. This method neither opens nor disposes it.
    ''' </summary>
    Public Overloads Shared Function GetRegleConservation(ByVal id As Long, _
       ByVal objSession As DALSession) As RegleConservation

        ' Passes the caller's session unchanged to the shared factory; no session is opened here,
        ' and the DAL key matches the one CreateDalRegleConservation uses.
        Dim dal As IRegleConservationDAL = CType(DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)

        ' Whatever the DAL returns goes straight back. ValiderModificationsRegleConservation
        ' treats a Nothing result as no stored rule and then records no differences.
        Return dal.GetRegleConservation(id)
    End Function

    Public Overloads Shared Function GetIdRegleConservation(ByVal code As String, _
       ByVal idConvention As Long, ByVal objSession As DALSession) As RegleConservation
        ' Returns a RegleConservation as handed back by the DAL, looked up from a code together
        ' with a convention ID; no ID is extracted here.
        Dim dal As IRegleConservationDAL = CType(DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)

        Return dal.GetIdRegleConservation(code, idConvention)

    End Function

    Public Overloads Shared Function GetIdRegleConservationMinuscule(ByVal code As String, _
       ByVal idConvention As Long, ByVal objSession As DALSession) As RegleConservation
        ' Same inputs and return type as GetIdRegleConservation, but calls the DAL's Minuscule
        ' variant. How the two lookups differ is decided entirely inside the DAL.
        Dim dal As IRegleConservationDAL = CType(DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)

        Return dal.GetIdRegleConservationMinuscule(code, idConvention)

    End Function

    Public Overloads Shared Function GetListeRegleConservationByCriteria(ByVal idCriteria As Long, _
                                                     ByVal objSession As DALSession, _
                                                     ByVal criteria As RegleConservationList.Critere) As RegleConservationList
        ' idCriteria and the Critere value are passed through as given. The DAL decides how the ID
        ' is interpreted for each criterion.
        Dim dal As IRegleConservationDAL = CType(DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)

        Return dal.GetListeRegleConservationByCriteria(idCriteria, criteria)
    End Function

    Public Overloads Shared Function GetListeRegleConservationSansConvention(ByVal objSession As DALSession) As RegleConservationList
        Dim dal As IRegleConservationDAL = CType(DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)

        ' Takes no filter argument. The selection of rules without a convention happens entirely
        ' in the DAL.
        Return dal.GetListeRegleConservationSansConvention()
    End Function

    Public Shared Function GetIntervalRulerCode(ByVal objSession As DALSession, fromCode As String, toCode As String, idConvList As List(Of Long)) As List(Of String)
        Dim factory As DALFactory = GEDEntite.DALFactory
        ' Uses GEDEntite.DALFactory directly with the caller's session. The two code bounds and
        ' the convention ID list are forwarded unchanged.
        Dim dal As IRegleConservationDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "regleConservation"), IRegleConservationDAL)
        Return dal.GetIntervalRulerCode(fromCode, toCode, idConvList)
    End Function

    ''' <summary>
    ''' Date.MinValue means no inactivation date, so the rule stays active. Otherwise the rule turns
    ''' inactive on InactiveDate itself. Today carries no time part, so a rule whose InactiveDate is
    ''' today is already inactive. And evaluates both operands, which here only compares two dates.
    ''' </summary>
    Public Function IsActive() As Boolean
        ' With InactiveDate set to tomorrow, the first test fails and the rule is active. Set to
        ' today or any earlier day, both tests hold and the method returns False.
        If Today >= InactiveDate And InactiveDate <> Date.MinValue Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' objTitle is passed ByRef so the DAL call can write a value back into the caller's variable.
    ''' </summary>
    Public Overloads Shared Function CanDeleteRegleConservation(ByVal objSession As DALSession, _
                                                                ByVal IDRegle As Long, _
                                                                ByRef objTitle As String) As Boolean
        ' Resolves the DAL through the private GetDAL helper with the caller's session. The
        ' Boolean and any title written into objTitle come straight from the DAL.
        Return GetDAL(objSession).CanDeleteRegleConservation(IDRegle, objTitle)
    End Function

    ''' <summary>
    ''' Resolves the DAL with the session passed in, which it neither opens nor disposes. It serves
    ''' only CanDeleteRegleConservation.
    ''' </summary>
    Private Overloads Shared Function GetDAL(ByVal session As DALSession) As IRegleConservationDAL
        Dim factory As DALFactory = GEDEntite.DALFactory


        ' CType throws InvalidCastException if the factory returns an object that does not
        ' implement IRegleConservationDAL, rather than returning Nothing.
        Return CType(factory.GetDAL(session, _
                                    "RegleConservation"), _
                     IRegleConservationDAL)
    End Function

    ''' <summary>
    ''' Always returns a new, empty list and makes no store access.
    ''' </summary>
    Public Shared Function GetListPrintRegleConservation() As SortableBindingList(Of RegleConservation)
        Return New SortableBindingList(Of RegleConservation)()
    End Function

    Public Shared Function GetCodeClassListByRegle(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As CodeClassificationList
        Dim dal As IRegleConservationDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "RegleConservation"), IRegleConservationDAL)
        ' Returns the DAL's list in whatever order it produces. GetIdCodeClassificationListByRegle
        ' is the variant that sorts by Code and keeps only IDs.
        Return dal.GetCodeClassListByRegle(typeSearch, textSearch, idconvention)


    End Function

    ''' <summary>
    ''' Returns only the IDs, in Code order as produced by SortList. An empty result skips the sort
    ''' and yields an empty list.
    ''' </summary>
    Public Shared Function GetIdCodeClassificationListByRegle(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As IList(Of Long)
        Dim dal As IRegleConservationDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "RegleConservation"), IRegleConservationDAL)
        ' The result must not be Nothing, because Count is read on it on the next statement.
        Dim codeClassList As CodeClassificationList = dal.GetCodeClassListByRegle(typeSearch, textSearch, idconvention)


        ' The sort runs before the IDs are copied, because the returned list keeps the order in
        ' which they are added.
        If codeClassList.Count > 0 Then codeClassList.SortList("Code", 0)

        Dim idCodeClassList As IList(Of Long) = New List(Of Long)

        For Each codeClass As CodeClassification In codeClassList

            ' Only each classification's ID is kept; every other field of the sorted list is
            ' discarded once the loop ends.
            idCodeClassList.Add(codeClass.ID)

        Next

        Return idCodeClassList
    End Function

    ''' <summary>
    ''' Compares each tracked field with the stored copy of this rule, loaded by ID, and returns
    ''' True when at least one field differs. With addHistory True, every difference appends one
    ''' History entry to m_historiqueModifications. Each entry holds the new value, not the old one.
    ''' With addHistory False the method only detects changes. When no stored rule exists for the
    ''' ID, it returns False and records nothing.
    ''' </summary>
    Public Function ValiderModificationsRegleConservation(ByVal addHistory As Boolean, ByVal objSession As DALSession) As Boolean
        ' Left at its default False and set only once at the end, from updatedCodeClassification.
        Dim modified As Boolean
        Dim initialRegle As RegleConservation
        ' Each detected difference assigns a New History to this variable before adding it, so no
        ' two entries in the list share an object.
        Dim historique As History = Nothing
        ' Set True by every detected difference whether or not addHistory is on. A call with
        ' addHistory False therefore still returns True for the same changes.
        Dim updatedCodeClassification As Boolean

        ' The stored copy is read with the caller's session, so inside a transaction it reflects
        ' whatever that session can see.
        initialRegle = GetRegleConservation(ID, objSession)
        ' Fields not compared below include IdConvention, Specifique, IdRecueil, IdRegleRecueil,
        ' GroupeUniteAdmDesc, CalCalDatObj365ASA and CalCalDatObj365SAI. Changing only those makes
        ' the method return False and leaves no history.
        If Not initialRegle Is Nothing Then
            ' VB string comparison with <> treats Nothing and an empty string as equal. A change
            ' from Nothing to String.Empty, or back, is therefore not counted as a modification
            ' for any text field here.
            If Code <> initialRegle.Code Then
                ' With addHistory False this block is skipped, but the flag below is still set, so
                ' detection and recording stay independent.
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    ' Every entry in this method uses ModificationObjet as IdColumnName. The field
                    ' is told apart by ColumnTitle, a resource string, while ColumnValue holds the
                    ' new value.
                    historique.ColumnValue = Code
                    historique.ColumnTitle = My.Resources.RegleConservation.Code
                    ' Adds to the instance list rather than to a local one. Two calls with
                    ' addHistory True before a Save would therefore leave two entries for the same
                    ' change.
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' Changing Titre from "Plans" to "Plan" adds one entry whose ColumnValue is "Plan".
            ' The old value is not kept anywhere in the entry.
            If Titre <> initialRegle.Titre Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = Titre
                    historique.ColumnTitle = My.Resources.RegleConservation.Titre
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If Remarque <> initialRegle.Remarque Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = Remarque
                    historique.ColumnTitle = My.Resources.RegleConservation.Remarque
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If Descripteur <> initialRegle.Descripteur Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = Descripteur
                    historique.ColumnTitle = My.Resources.RegleConservation.Descripteur
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If NumeroCalendrier <> initialRegle.NumeroCalendrier Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = NumeroCalendrier
                    historique.ColumnTitle = My.Resources.RegleConservation.NumeroCalendrier
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' Recorded under the CollectionCode title. RegleRecueil just below uses
            ' NumRuleCollection; both compare as text, where Nothing and empty count as equal.
            If Recueil <> initialRegle.Recueil Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = Recueil
                    historique.ColumnTitle = My.Resources.RegleConservation.CollectionCode
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If RegleRecueil <> initialRegle.RegleRecueil Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = RegleRecueil
                    historique.ColumnTitle = My.Resources.RegleConservation.NumRuleCollection
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If RecueilManuel <> initialRegle.RecueilManuel Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    ' A True flag is written as the Non resource and False as Oui. IsEssentiel and
                    ' IsConfidential below write True as Oui.
                    If RecueilManuel Then
                        historique.ColumnValue = My.Resources.RegleConservation.Non
                    Else
                        historique.ColumnValue = My.Resources.RegleConservation.Oui
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.RecueilManuel
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If TitreRecueil <> initialRegle.TitreRecueil Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = TitreRecueil
                    historique.ColumnTitle = My.Resources.RegleConservation.TitreRecueil
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' Date.MinValue stands for "no date" and is recorded with the NA resource. Any other
            ' date is written as yyyy-MM-dd, so the stored text does not depend on the current
            ' culture.
            If DateApprobation <> initialRegle.DateApprobation Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    If DateApprobation = Date.MinValue Then
                        historique.ColumnValue = My.Resources.RegleConservation.NA
                    Else
                        ' The yyyy-MM-dd format pads month and day to two digits, so the recorded
                        ' text has a fixed width for four-digit years and sorts by date.
                        historique.ColumnValue = DateApprobation.ToString("yyyy-MM-dd")
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.DateApprobation
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' Recorded through the Oui and Non resources under the Essential title; IsConfidential
            ' below follows the same mapping under the Confidential title.
            If IsEssentiel <> initialRegle.IsEssentiel Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    If IsEssentiel Then
                        historique.ColumnValue = My.Resources.RegleConservation.Oui
                    Else
                        historique.ColumnValue = My.Resources.RegleConservation.Non
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.Essential
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If IsConfidential <> initialRegle.IsConfidential Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    If IsConfidential Then
                        historique.ColumnValue = My.Resources.RegleConservation.Oui
                    Else
                        historique.ColumnValue = My.Resources.RegleConservation.Non
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.Confidential
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' Same convention as the approval date. Clearing the inactivation date back to
            ' Date.MinValue is recorded as NA.
            If InactiveDate <> initialRegle.InactiveDate Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    If InactiveDate = Date.MinValue Then
                        historique.ColumnValue = My.Resources.RegleConservation.NA
                    Else
                        historique.ColumnValue = InactiveDate.ToString("yyyy-MM-dd")
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.InactiveDate
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' The plain text fields from here to SystemeInfo share one pattern: compare, record
            ' the new text under its own resource title, set the flag.
            If TypeDocument <> initialRegle.TypeDocument Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = TypeDocument
                    historique.ColumnTitle = My.Resources.RegleConservation.TypeDocument
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If FLR <> initialRegle.FLR Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = FLR
                    historique.ColumnTitle = My.Resources.RegleConservation.FLR
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If RemarqueGenerale <> initialRegle.RemarqueGenerale Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = RemarqueGenerale
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueGenerale
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            If NoAnnexe <> initialRegle.NoAnnexe Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = NoAnnexe
                    historique.ColumnTitle = My.Resources.RegleConservation.NoAnnexe
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If
            ' SystemeInfo is the last plain text field before the holder and copy checks;
            ' BanqueDonnee is compared only at the very end.
            If SystemeInfo <> initialRegle.SystemeInfo Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = SystemeInfo
                    historique.ColumnTitle = My.Resources.RegleConservation.SystemeInfo
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The previous holder comes from the group list stored for the rule, and only its
            ' first entry is compared with GroupeUniteAdmId. There are three outcomes. If none was
            ' stored and one is now set, the new group's title is recorded. If a different group
            ' is now set, the new group's title is recorded. If none is set while one is stored,
            ' NA is recorded.
            Dim uniteAdmGroupeContext As New UniteAdmGroupeContexte(objSession)
            ' If the first stored group is 5, a GroupeUniteAdmId of 7 records the title of group
            ' 7. A value of 5 records nothing, even when more groups are stored.
            If GroupeUniteAdmId > 0 Then
                ' The list is read by the stored rule's ID, and only element 0 is compared below,
                ' so further groups in the list never affect the result.
                Dim oldDetenteur As UniteAdmGroupeList = uniteAdmGroupeContext.ObtenirListeAdmGroupeSelon(initialRegle.ID)
                ' An empty list means no stored holder, so any positive GroupeUniteAdmId counts as
                ' a change.
                If oldDetenteur.Count = 0 Then
                    If addHistory Then
                        historique = New History()
                        ' ObtenirUneUniteAdmGroupe has to return the group for GroupeUniteAdmId,
                        ' because its Titre is read without a check.
                        Dim detenteur As UniteAdmGroupe = uniteAdmGroupeContext.ObtenirUneUniteAdmGroupe(GroupeUniteAdmId)
                        historique.ColumnValue = detenteur.Titre
                        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                        historique.ColumnTitle = My.Resources.RegleConservation.DetenteurPrincipal
                        m_historiqueModifications.Add(historique)
                    End If
                    updatedCodeClassification = True
                ElseIf GroupeUniteAdmId <> oldDetenteur(0).IdUniteAdmGroupe Then
                    If addHistory Then
                        historique = New History()
                        Dim detenteur As UniteAdmGroupe = uniteAdmGroupeContext.ObtenirUneUniteAdmGroupe(GroupeUniteAdmId)
                        historique.ColumnValue = detenteur.Titre
                        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                        historique.ColumnTitle = My.Resources.RegleConservation.DetenteurPrincipal
                        m_historiqueModifications.Add(historique)
                    End If
                    updatedCodeClassification = True
                End If
            ElseIf uniteAdmGroupeContext.ObtenirListeAdmGroupeSelon(initialRegle.ID).Count > 0 Then
                If addHistory Then
                    historique = New History()
                    historique.ColumnValue = My.Resources.RegleConservation.NA
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnTitle = My.Resources.RegleConservation.DetenteurPrincipal
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If


            ' Receives the description of the new delay. It stays empty when the new delay ID is
            ' zero or negative, so removing a delay is recorded as an empty value rather than NA.
            Dim newDelai As String = String.Empty

            ' Delay IDs are compared as numbers. Each changed phase delay gets one entry, titled
            ' by copy and phase, for example DelaiActifPrimaire here.
            If ExemplairePrimaire.IDDelaisActif <> initialRegle.ExemplairePrimaire.IDDelaisActif Then
                If addHistory Then
                    If ExemplairePrimaire.IDDelaisActif > 0 Then
                        ' The returned DelaisConservation has its Description read directly, so
                        ' the new delay ID must exist in the store.
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisActif).Description
                    End If
                    ' Unlike supports, a changed delay always gets its own entry, even when the
                    ' new ID is 0 and the recorded value is therefore empty.
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The three support slots of a phase are merged into a single History entry. Each
            ' changed slot adds one line: the new support's description, or NA when the slot was
            ' cleared or the support is not found. Unchanged slots add nothing. For example, if
            ' slot 1 changes to an unknown ID, slot 2 is unchanged and slot 3 changes to an
            ' existing support, the text is "NA", vbCrLf, that support's description, vbCrLf.
            Dim newSupports As String = String.Empty

            If ExemplairePrimaire.IDSupportActif1 <> initialRegle.ExemplairePrimaire.IDSupportActif1 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportActif1 > 0 Then
                        ' GetSupport may return Nothing, and that case writes NA instead of
                        ' failing. The delay lookups, by contrast, read Description directly.
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                ' The flag is set for a changed slot even when addHistory is False and no text is
                ' built for it.
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportActif2 <> initialRegle.ExemplairePrimaire.IDSupportActif2 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportActif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportActif3 <> initialRegle.ExemplairePrimaire.IDSupportActif3 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportActif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            ' The text is non-empty only if at least one slot of the phase changed, so a single
            ' entry covers all slot changes of that phase.
            If newSupports <> String.Empty Then
                ' With addHistory False, newSupports never receives text, so this block records
                ' nothing; the flag was already set by the slot checks above.
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Remarks are compared and recorded as raw text. Nothing and empty count as equal, as
            ' for the other strings.
            If ExemplairePrimaire.RemarqueActif <> initialRegle.ExemplairePrimaire.RemarqueActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplairePrimaire.RemarqueActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Reset before each phase so a description from the previous phase never carries over
            ' into the next entry.
            newDelai = String.Empty

            ' Same delay pattern for the semi-active phase of the primary copy, recorded under
            ' DelaiSemiActifPrimaire. newDelai was just reset, so an unchanged active delay leaves
            ' no text here.
            If ExemplairePrimaire.IDDelaisSemiActif <> initialRegle.ExemplairePrimaire.IDDelaisSemiActif Then
                If addHistory Then
                    If ExemplairePrimaire.IDDelaisSemiActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisSemiActif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Reset so the lines gathered for the active phase do not appear in the semi-active
            ' entry.
            newSupports = String.Empty

            ' The semi-active slots build their own combined text. For example, slot 2 changing
            ' from 3 to 0 alone gives "NA" followed by vbCrLf.
            If ExemplairePrimaire.IDSupportSemiActif1 <> initialRegle.ExemplairePrimaire.IDSupportSemiActif1 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportSemiActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportSemiActif2 <> initialRegle.ExemplairePrimaire.IDSupportSemiActif2 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportSemiActif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportSemiActif3 <> initialRegle.ExemplairePrimaire.IDSupportSemiActif3 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportSemiActif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.RemarqueSemiActif <> initialRegle.ExemplairePrimaire.RemarqueSemiActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplairePrimaire.RemarqueSemiActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Inactive-phase delay of the primary copy, recorded under DelaiInactifPrimaire. Its
            ' description lookup uses the caller's session like the others.
            If ExemplairePrimaire.IDDelaisInactif <> initialRegle.ExemplairePrimaire.IDDelaisInactif Then
                If addHistory Then
                    If ExemplairePrimaire.IDDelaisInactif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisInactif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Reset before the inactive phase for the same reason.
            newSupports = String.Empty

            ' Inactive slots 1 to 3 of the primary copy feed one combined entry titled
            ' SupportInactifPrimaire, built the same way as the other phases.
            If ExemplairePrimaire.IDSupportInactif1 <> initialRegle.ExemplairePrimaire.IDSupportInactif1 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportInactif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportInactif2 <> initialRegle.ExemplairePrimaire.IDSupportInactif2 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportInactif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.IDSupportInactif3 <> initialRegle.ExemplairePrimaire.IDSupportInactif3 Then
                If addHistory Then
                    If ExemplairePrimaire.IDSupportInactif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplairePrimaire.RemarqueInactif <> initialRegle.ExemplairePrimaire.RemarqueInactif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplairePrimaire.RemarqueInactif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifPrimaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The secondary copy follows the same pattern as the primary: one entry per changed
            ' delay, one combined entry for the three supports, then the remark. Each phase starts
            ' from empty strings.
            newDelai = String.Empty

            ' Active delay of the secondary copy, recorded under DelaiActifSecondaire. The stored
            ' copy is read from initialRegle.ExemplaireSecondaire, so the two copies are compared
            ' independently.
            If ExemplaireSecondaire.IDDelaisActif <> initialRegle.ExemplaireSecondaire.IDDelaisActif Then
                If addHistory Then
                    If ExemplaireSecondaire.IDDelaisActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisActif).Description
                    End If
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Cleared here so the inactive supports of the primary copy do not leak into the
            ' active supports of the secondary.
            newSupports = String.Empty

            ' The secondary active slots mirror the primary ones. A change in slot 3 alone
            ' produces one line in the SupportActifSecondaire entry.
            If ExemplaireSecondaire.IDSupportActif1 <> initialRegle.ExemplaireSecondaire.IDSupportActif1 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportActif2 <> initialRegle.ExemplaireSecondaire.IDSupportActif2 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportActif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportActif3 <> initialRegle.ExemplaireSecondaire.IDSupportActif3 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportActif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.RemarqueActif <> initialRegle.ExemplaireSecondaire.RemarqueActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireSecondaire.RemarqueActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Semi-active delay of the secondary copy, recorded under DelaiSemiActifSecondaire.
            If ExemplaireSecondaire.IDDelaisSemiActif <> initialRegle.ExemplaireSecondaire.IDDelaisSemiActif Then
                If addHistory Then
                    If ExemplaireSecondaire.IDDelaisSemiActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisSemiActif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireSecondaire.IDSupportSemiActif1 <> initialRegle.ExemplaireSecondaire.IDSupportSemiActif1 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportSemiActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportSemiActif2 <> initialRegle.ExemplaireSecondaire.IDSupportSemiActif2 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportSemiActif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportSemiActif3 <> initialRegle.ExemplaireSecondaire.IDSupportSemiActif3 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportSemiActif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.RemarqueSemiActif <> initialRegle.ExemplaireSecondaire.RemarqueSemiActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireSecondaire.RemarqueSemiActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Inactive delay of the secondary copy, recorded under DelaiInactifSecondaire; this
            ' ends the physical copies, and the digital ones follow.
            If ExemplaireSecondaire.IDDelaisInactif <> initialRegle.ExemplaireSecondaire.IDDelaisInactif Then
                If addHistory Then
                    If ExemplaireSecondaire.IDDelaisInactif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisInactif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireSecondaire.IDSupportInactif1 <> initialRegle.ExemplaireSecondaire.IDSupportInactif1 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportInactif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportInactif2 <> initialRegle.ExemplaireSecondaire.IDSupportInactif2 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportInactif2 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif2)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.IDSupportInactif3 <> initialRegle.ExemplaireSecondaire.IDSupportInactif3 Then
                If addHistory Then
                    If ExemplaireSecondaire.IDSupportInactif3 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif3)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireSecondaire.RemarqueInactif <> initialRegle.ExemplaireSecondaire.RemarqueInactif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireSecondaire.RemarqueInactif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifSecondaire
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' numerical copy 
            newDelai = String.Empty
            ' The digital copies use the same delay and remark pattern, but only support slot 1 of
            ' each phase is compared. Changes to slots 2 and 3 of a digital copy do not make the
            ' method return True.
            If ExemplaireNumeriquePrimaire.IDDelaisActif <> initialRegle.ExemplaireNumeriquePrimaire.IDDelaisActif Then
                ' The digital primary copy uses the same delay pattern, recorded under
                ' DelaiActifPrimaireNumerique. A zero new delay ID records an empty value.
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisActif).Description
                    End If
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' With a single slot, the combined text has at most one line: the new description or
            ' NA.
            newSupports = String.Empty

            If ExemplaireNumeriquePrimaire.IDSupportActif1 <> initialRegle.ExemplaireNumeriquePrimaire.IDSupportActif1 Then
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDSupportActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            ' Holds at most one line here. For example, clearing slot 1 to 0 records "NA" followed
            ' by vbCrLf under SupportActifPrimaireNumerique.
            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireNumeriquePrimaire.RemarqueActif <> initialRegle.ExemplaireNumeriquePrimaire.RemarqueActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Semi-active delay of the digital primary copy, recorded under
            ' DelaiSemiActifPrimaireNumerique.
            If ExemplaireNumeriquePrimaire.IDDelaisSemiActif <> initialRegle.ExemplaireNumeriquePrimaire.IDDelaisSemiActif Then
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDDelaisSemiActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisSemiActif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireNumeriquePrimaire.IDSupportSemiActif1 <> initialRegle.ExemplaireNumeriquePrimaire.IDSupportSemiActif1 Then
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDSupportSemiActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireNumeriquePrimaire.RemarqueSemiActif <> initialRegle.ExemplaireNumeriquePrimaire.RemarqueSemiActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueSemiActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Inactive delay of the digital primary copy, recorded under
            ' DelaiInactifPrimaireNumerique.
            If ExemplaireNumeriquePrimaire.IDDelaisInactif <> initialRegle.ExemplaireNumeriquePrimaire.IDDelaisInactif Then
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDDelaisInactif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisInactif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireNumeriquePrimaire.IDSupportInactif1 <> initialRegle.ExemplaireNumeriquePrimaire.IDSupportInactif1 Then
                If addHistory Then
                    If ExemplaireNumeriquePrimaire.IDSupportInactif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportInactif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireNumeriquePrimaire.RemarqueInactif <> initialRegle.ExemplaireNumeriquePrimaire.RemarqueInactif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueInactif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifPrimaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' The digital secondary copy repeats the digital primary pattern with its own titles:
            ' each phase delay, support slot 1, then the remark.
            If ExemplaireNumeriqueSecondaire.IDDelaisActif <> initialRegle.ExemplaireNumeriqueSecondaire.IDDelaisActif Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDDelaisActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisActif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireNumeriqueSecondaire.IDSupportActif1 <> initialRegle.ExemplaireNumeriqueSecondaire.IDSupportActif1 Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDSupportActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireNumeriqueSecondaire.RemarqueActif <> initialRegle.ExemplaireNumeriqueSecondaire.RemarqueActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty

            ' Semi-active delay of the digital secondary copy, recorded under
            ' DelaiSemiActifSecondaireNumerique.
            If ExemplaireNumeriqueSecondaire.IDDelaisSemiActif <> initialRegle.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDDelaisSemiActif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisSemiActif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newSupports = String.Empty

            If ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 <> initialRegle.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If

            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If ExemplaireNumeriqueSecondaire.RemarqueSemiActif <> initialRegle.ExemplaireNumeriqueSecondaire.RemarqueSemiActif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueSemiActif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            newDelai = String.Empty


            ' Inactive delay of the digital secondary copy, the last Exemplaire field this method
            ' compares.
            If ExemplaireNumeriqueSecondaire.IDDelaisInactif <> initialRegle.ExemplaireNumeriqueSecondaire.IDDelaisInactif Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDDelaisInactif > 0 Then
                        newDelai = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisInactif).Description
                    End If
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newDelai
                    historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If


            newSupports = String.Empty


            If ExemplaireNumeriqueSecondaire.IDSupportInactif1 <> initialRegle.ExemplaireNumeriqueSecondaire.IDSupportInactif1 Then
                If addHistory Then
                    If ExemplaireNumeriqueSecondaire.IDSupportInactif1 > 0 Then
                        Dim actualSupport As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportInactif1)
                        If Not actualSupport Is Nothing Then
                            newSupports = newSupports + actualSupport.Description + vbCrLf
                        Else
                            newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                        End If
                    Else
                        newSupports = newSupports + My.Resources.RegleConservation.NA + vbCrLf
                    End If
                End If
                updatedCodeClassification = True
            End If


            If newSupports <> String.Empty Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = newSupports
                    historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If



            If ExemplaireNumeriqueSecondaire.RemarqueInactif <> initialRegle.ExemplaireNumeriqueSecondaire.RemarqueInactif Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueInactif
                    historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifSecondaireNumerique
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If


            ' Boolean settings are recorded through the Oui and Non resources, not as True or
            ' False text.
            If ApplyParamRulerCalDates <> initialRegle.ApplyParamRulerCalDates Then
                ' Recorded under the ApplyParamRulerCalculateDates title, True as Oui and False as
                ' Non, like the creation history.
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    If ApplyParamRulerCalDates Then
                        historique.ColumnValue = My.Resources.RegleConservation.Oui
                    Else
                        historique.ColumnValue = My.Resources.RegleConservation.Non
                    End If
                    historique.ColumnTitle = My.Resources.RegleConservation.ApplyParamRulerCalculateDates
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' Each physical date setting maps to one of four resource labels, and Aucun is
            ' recorded as an empty string. A value outside those four cases leaves ColumnValue as
            ' the new History left it.
            If CalCalDatPhyASA <> initialRegle.CalCalDatPhyASA Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    ' Matches on the new value. DateOuverture, for example, writes the
                    ' DateOuverture label from the Parametres resources, not the RegleConservation
                    ' ones.
                    Select Case CalCalDatPhyASA
                        Case parametresdateValidationDossierPhysique.Blanc
                            historique.ColumnValue = String.Empty
                        Case parametresdateValidationDossierPhysique.AnneFinanciere
                            historique.ColumnValue = My.Resources.Parametres.AnneeFinanciere
                        Case parametresdateValidationDossierPhysique.DateOuverture
                            historique.ColumnValue = My.Resources.Parametres.DateOuverture
                        Case parametresdateValidationDossierPhysique.DateFermeture
                            historique.ColumnValue = My.Resources.Parametres.DateFermeture
                    End Select
                    ' The title also comes from the Parametres resources, as do the titles of the
                    ' other three date settings and of GenDureeConservation.
                    historique.ColumnTitle = My.Resources.Parametres.CalCalDatPhyASA
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            If CalCalDatPhySAI <> initialRegle.CalCalDatPhySAI Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    Select Case CalCalDatPhySAI
                        Case parametresdateValidationDossierPhysique.Blanc
                            historique.ColumnValue = String.Empty
                        Case parametresdateValidationDossierPhysique.AnneFinanciere
                            historique.ColumnValue = My.Resources.Parametres.AnneeFinanciere
                        Case parametresdateValidationDossierPhysique.DateOuverture
                            historique.ColumnValue = My.Resources.Parametres.DateOuverture
                        Case parametresdateValidationDossierPhysique.DateFermeture
                            historique.ColumnValue = My.Resources.Parametres.DateFermeture
                    End Select
                    historique.ColumnTitle = My.Resources.Parametres.CalCalDatPhySAI
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The electronic settings follow the same mapping with their own four labels.
            If CalCalDatElectASA <> initialRegle.CalCalDatElectASA Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    ' Same mapping as the physical settings, but with the labels DateDeCreation,
                    ' DateDeModification and DateDuDocument.
                    Select Case CalCalDatElectASA
                        Case ParametresDateValidationTypes.Blanc
                            historique.ColumnValue = String.Empty
                        Case ParametresDateValidationTypes.DateDeCreation
                            historique.ColumnValue = My.Resources.Parametres.DateDeCreation
                        Case ParametresDateValidationTypes.DateDeModification
                            historique.ColumnValue = My.Resources.Parametres.DateDeModification
                        Case ParametresDateValidationTypes.DateDuDocument
                            historique.ColumnValue = My.Resources.Parametres.DateDuDocument
                    End Select
                    historique.ColumnTitle = My.Resources.Parametres.CalCalDatElectASA
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If


            If CalCalDatElectSAI <> initialRegle.CalCalDatElectSAI Then
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    Select Case CalCalDatElectSAI
                        Case ParametresDateValidationTypes.Blanc
                            historique.ColumnValue = String.Empty
                        Case ParametresDateValidationTypes.DateDeCreation
                            historique.ColumnValue = My.Resources.Parametres.DateDeCreation
                        Case ParametresDateValidationTypes.DateDeModification
                            historique.ColumnValue = My.Resources.Parametres.DateDeModification
                        Case ParametresDateValidationTypes.DateDuDocument
                            historique.ColumnValue = My.Resources.Parametres.DateDuDocument
                    End Select
                    historique.ColumnTitle = My.Resources.Parametres.CalCalDatElectSAI
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The value is recorded as plain number text from ToString.
            If GenDureeConservation <> initialRegle.GenDureeConservation Then
                ' Changing the value from 10 to 15 records "15" under
                ' DureeConservationNbanneeTampon.
                If addHistory Then
                    historique = New History
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = GenDureeConservation.ToString
                    historique.ColumnTitle = My.Resources.Parametres.DureeConservationNbanneeTampon
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If

            ' The last check. Entries appear in the list in the order of these checks, which is
            ' also the order Save writes them in.
            If BanqueDonnee <> initialRegle.BanqueDonnee Then
                If addHistory Then
                    historique = New History()
                    historique.IdColumnName = History.HistoryColumnName.ModificationObjet
                    historique.ColumnValue = BanqueDonnee
                    historique.ColumnTitle = My.Resources.RegleConservation.BanqueDonnee
                    m_historiqueModifications.Add(historique)
                End If
                updatedCodeClassification = True
            End If


        End If

        ' modified mirrors updatedCodeClassification. It stays False when the stored rule was not
        ' found, because the flag is only set inside that branch.
        If updatedCodeClassification Then
            modified = True
        Else
            modified = False
        End If

        ' True means at least one compared field differs. Save ignores this return value and
        ' relies only on the entries left in m_historiqueModifications.
        Return modified
    End Function

    ''' <summary>
    ''' Builds the history for a new rule. It adds one entry per field whether or not the field is
    ''' empty, and follows the same field order as ValiderModificationsRegleConservation. Every
    ''' referenced delay, support and holder group is looked up through the store with objSession.
    ''' </summary>
    Private Function GarderHistoriqueCreation(ByVal objSession As DALSession) As HistoryList

        ' A new local list on each call. Save assigns the returned list to m_historiqueCreation
        ' just before the insert.
        Dim listeHistory As New HistoryList
        Dim historique As History = Nothing

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Every field gets an entry, empty or not, so an empty Code is recorded as an empty value
        ' rather than left out.
        historique.ColumnValue = Code
        historique.ColumnTitle = My.Resources.RegleConservation.Code
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = Titre
        historique.ColumnTitle = My.Resources.RegleConservation.Titre
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = Remarque
        historique.ColumnTitle = My.Resources.RegleConservation.Remarque
        listeHistory.Add(historique)


        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = Descripteur
        historique.ColumnTitle = My.Resources.RegleConservation.Descripteur
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = NumeroCalendrier
        historique.ColumnTitle = My.Resources.RegleConservation.NumeroCalendrier
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = Recueil
        historique.ColumnTitle = My.Resources.RegleConservation.CollectionCode
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = RegleRecueil
        historique.ColumnTitle = My.Resources.RegleConservation.NumRuleCollection
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Same mapping as the update path: a True flag writes Non, False writes Oui.
        If RecueilManuel Then
            historique.ColumnValue = My.Resources.RegleConservation.Non
        Else
            historique.ColumnValue = My.Resources.RegleConservation.Oui
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.RecueilManuel
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = TitreRecueil
        historique.ColumnTitle = My.Resources.RegleConservation.TitreRecueil
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Date.MinValue is recorded as NA, and any other date as yyyy-MM-dd, as in the update
        ' comparison.
        If DateApprobation = Date.MinValue Then
            historique.ColumnValue = My.Resources.RegleConservation.NA
        Else
            historique.ColumnValue = DateApprobation.ToString("yyyy-MM-dd")
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.DateApprobation
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        If IsEssentiel Then
            historique.ColumnValue = My.Resources.RegleConservation.Oui
        Else
            historique.ColumnValue = My.Resources.RegleConservation.Non
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.Essential
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        If IsConfidential Then
            historique.ColumnValue = My.Resources.RegleConservation.Oui
        Else
            historique.ColumnValue = My.Resources.RegleConservation.Non
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.Confidential
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        If InactiveDate = Date.MinValue Then
            historique.ColumnValue = My.Resources.RegleConservation.NA
        Else
            historique.ColumnValue = InactiveDate.ToString("yyyy-MM-dd")
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.InactiveDate
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = TypeDocument
        historique.ColumnTitle = My.Resources.RegleConservation.TypeDocument
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = FLR
        historique.ColumnTitle = My.Resources.RegleConservation.FLR
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = RemarqueGenerale
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueGenerale
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = NoAnnexe
        historique.ColumnTitle = My.Resources.RegleConservation.NoAnnexe
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = SystemeInfo
        historique.ColumnTitle = My.Resources.RegleConservation.SystemeInfo
        listeHistory.Add(historique)

        ' Built on the caller's session for the single holder lookup below.
        Dim uniteAdmGroupeContext As New UniteAdmGroupeContexte(objSession)

        ' Exactly one holder entry is always added: the group's title, or NA when no positive
        ' group ID is set.
        historique = New History()
        ' A GroupeUniteAdmId of zero or below means no holder and is recorded as NA. Otherwise the
        ' group must exist, because its Titre is read directly.
        If GroupeUniteAdmId > 0 Then
            ' There is no stored list to compare with here; only the current group ID is resolved
            ' to a title.
            Dim detenteur As UniteAdmGroupe = uniteAdmGroupeContext.ObtenirUneUniteAdmGroupe(GroupeUniteAdmId)
            historique.ColumnValue = detenteur.Titre
        Else
            historique.ColumnValue = My.Resources.RegleConservation.NA
        End If
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnTitle = My.Resources.RegleConservation.DetenteurPrincipal
        listeHistory.Add(historique)

        ' A fresh DelaisConservation supplies the Description when no delay is set. Whatever its
        ' default Description is becomes the recorded value.
        Dim delais As New DelaisConservation()

        ' The default instance is replaced only for a positive delay ID. Otherwise its default
        ' Description is recorded.
        If ExemplairePrimaire.IDDelaisActif > 0 Then
            ' The lookup result replaces the default, and its Description is read just below
            ' without a null check.
            delais = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delais.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifPrimaire
        listeHistory.Add(historique)


        ' Unlike the update path, every slot adds a line here. The text therefore always has three
        ' lines, and with no supports set it reads NA three times, each followed by vbCrLf.
        Dim supports As String = String.Empty

        ' Slots holding 3, 0 and 9, where 9 does not exist, give support 3's description, NA, NA,
        ' each followed by vbCrLf.
        If ExemplairePrimaire.IDSupportActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif1)
            If Not supportTrouve Is Nothing Then
                supports = supports + supportTrouve.Description + vbCrLf
            Else
                supports = supports + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supports = supports + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif2)
            If Not supportTrouve Is Nothing Then
                supports = supports + supportTrouve.Description + vbCrLf
            Else
                supports = supports + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supports = supports + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportActif3)
            If Not supportTrouve Is Nothing Then
                supports = supports + supportTrouve.Description + vbCrLf
            Else
                supports = supports + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supports = supports + My.Resources.RegleConservation.NA + vbCrLf
        End If

        ' Always true, because each of the three slots appended a line above. The entry is always
        ' recorded.
        If supports <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supports
            historique.ColumnTitle = My.Resources.RegleConservation.SupportActifPrimaire
            listeHistory.Add(historique)
        End If

        ' Remarks are recorded even when empty, so the creation history always has the same number
        ' of remark entries.
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplairePrimaire.RemarqueActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifPrimaire
        listeHistory.Add(historique)

        ' Each phase uses its own DelaisConservation variable, so one phase's lookup never
        ' supplies another phase's description.
        Dim delaisSemiActif As New DelaisConservation()

        If ExemplairePrimaire.IDDelaisSemiActif > 0 Then
            delaisSemiActif = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisSemiActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSemiActif.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifPrimaire
        listeHistory.Add(historique)


        ' A separate string per phase keeps the active-phase lines out of this entry without any
        ' reset.
        Dim supportsSemiActif As String = String.Empty

        If ExemplairePrimaire.IDSupportSemiActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif1)
            If Not supportTrouve Is Nothing Then
                supportsSemiActif = supportsSemiActif + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportSemiActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif2)
            If Not supportTrouve Is Nothing Then
                supportsSemiActif = supportsSemiActif + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportSemiActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportSemiActif3)
            If Not supportTrouve Is Nothing Then
                supportsSemiActif = supportsSemiActif + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActif = supportsSemiActif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        ' As in the active phase, all three slots appended a line, so this entry is always added.
        If supportsSemiActif <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsSemiActif
            historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifPrimaire
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplairePrimaire.RemarqueSemiActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifPrimaire
        listeHistory.Add(historique)

        Dim delaisInactif As New DelaisConservation()

        ' Inactive delay of the primary copy; with a zero ID, the default DelaisConservation
        ' supplies the recorded Description.
        If ExemplairePrimaire.IDDelaisInactif > 0 Then
            delaisInactif = DelaisConservation.GetDelaisConservation(objSession, ExemplairePrimaire.IDDelaisInactif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisInactif.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifPrimaire
        listeHistory.Add(historique)


        Dim supportsInactif As String = String.Empty

        If ExemplairePrimaire.IDSupportInactif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif1)
            If Not supportTrouve Is Nothing Then
                supportsInactif = supportsInactif + supportTrouve.Description + vbCrLf
            Else
                supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportInactif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif2)
            If Not supportTrouve Is Nothing Then
                supportsInactif = supportsInactif + supportTrouve.Description + vbCrLf
            Else
                supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplairePrimaire.IDSupportInactif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplairePrimaire.IDSupportInactif3)
            If Not supportTrouve Is Nothing Then
                supportsInactif = supportsInactif + supportTrouve.Description + vbCrLf
            Else
                supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactif = supportsInactif + My.Resources.RegleConservation.NA + vbCrLf
        End If

        ' The three inactive slots each appended a line, so the SupportInactifPrimaire entry is
        ' always recorded.
        If supportsInactif <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsInactif
            historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifPrimaire
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplairePrimaire.RemarqueInactif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifPrimaire
        listeHistory.Add(historique)


        ' The secondary copy repeats the primary pattern: delay, three merged support slots and
        ' remark, for each of the active, semi-active and inactive phases.
        Dim delaisSecondaire As New DelaisConservation()

        ' Active delay of the secondary copy; the lookup runs only for a positive ID.
        If ExemplaireSecondaire.IDDelaisActif > 0 Then
            delaisSecondaire = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSecondaire.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifSecondaire
        listeHistory.Add(historique)


        Dim supportsSecondaire As String = String.Empty

        ' The secondary active slots build their own three-line text, recorded under
        ' SupportActifSecondaire.
        If ExemplaireSecondaire.IDSupportActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif1)
            If Not supportTrouve Is Nothing Then
                supportsSecondaire = supportsSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif2)
            If Not supportTrouve Is Nothing Then
                supportsSecondaire = supportsSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportActif3)
            If Not supportTrouve Is Nothing Then
                supportsSecondaire = supportsSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaire = supportsSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If


        If supportsSecondaire <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsSecondaire
            historique.ColumnTitle = My.Resources.RegleConservation.SupportActifSecondaire
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireSecondaire.RemarqueActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifSecondaire
        listeHistory.Add(historique)


        Dim delaisSemiActifSecondaire As New DelaisConservation()

        ' Semi-active delay of the secondary copy, recorded under DelaiSemiActifSecondaire.
        If ExemplaireSecondaire.IDDelaisSemiActif > 0 Then
            delaisSemiActifSecondaire = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisSemiActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSemiActifSecondaire.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifSecondaire
        listeHistory.Add(historique)


        Dim supportsSemiSecondaire As String = String.Empty

        If ExemplaireSecondaire.IDSupportSemiActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif1)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaire = supportsSemiSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportSemiActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif2)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaire = supportsSemiSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportSemiActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportSemiActif3)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaire = supportsSemiSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaire = supportsSemiSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsSemiSecondaire <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsSemiSecondaire
            historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifSecondaire
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireSecondaire.RemarqueSemiActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifSecondaire
        listeHistory.Add(historique)


        Dim delaisInactifSecondaire As New DelaisConservation()

        ' Inactive delay of the secondary copy, recorded under DelaiInactifSecondaire.
        If ExemplaireSecondaire.IDDelaisInactif > 0 Then
            delaisInactifSecondaire = DelaisConservation.GetDelaisConservation(objSession, ExemplaireSecondaire.IDDelaisInactif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisInactifSecondaire.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifSecondaire
        listeHistory.Add(historique)

        Dim supportsInactifSecondaire As String = String.Empty

        If ExemplaireSecondaire.IDSupportInactif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif1)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaire = supportsInactifSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportInactif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif2)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaire = supportsInactifSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireSecondaire.IDSupportInactif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireSecondaire.IDSupportInactif3)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaire = supportsInactifSecondaire + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaire = supportsInactifSecondaire + My.Resources.RegleConservation.NA + vbCrLf
        End If

        ' Three lines were always appended above, so this test always holds and the entry is
        ' always recorded.
        If supportsInactifSecondaire <> String.Empty Then

            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsInactifSecondaire
            historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifSecondaire
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireSecondaire.RemarqueInactif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifSecondaire
        listeHistory.Add(historique)

        ' numerical copy 
        Dim delaisNumeriquePrimaire As New DelaisConservation()


        ' For the digital copies all three support slots are recorded here, although the update
        ' comparison looks only at slot 1.
        If ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
            ' Active delay of the digital primary copy; a zero ID records the default Description.
            delaisNumeriquePrimaire = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisNumeriquePrimaire.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifPrimaireNumerique
        listeHistory.Add(historique)

        ' As for the other copies, every slot contributes a line, so this text always holds three
        ' lines.
        Dim supportsNumerique As String = String.Empty

        If ExemplaireNumeriquePrimaire.IDSupportActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportActif1)
            If Not supportTrouve Is Nothing Then
                supportsNumerique = supportsNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportActif2)
            If Not supportTrouve Is Nothing Then
                supportsNumerique = supportsNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportActif3)
            If Not supportTrouve Is Nothing Then
                supportsNumerique = supportsNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsNumerique = supportsNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsNumerique <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            historique.ColumnValue = supportsNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportActifPrimaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifPrimaireNumerique
        listeHistory.Add(historique)


        Dim delaisSemiActifNumerique As New DelaisConservation()

        ' Semi-active delay of the digital primary copy, recorded under
        ' DelaiSemiActifPrimaireNumerique.
        If ExemplaireNumeriquePrimaire.IDDelaisSemiActif > 0 Then
            delaisSemiActifNumerique = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSemiActifNumerique.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifPrimaireNumerique
        listeHistory.Add(historique)


        Dim supportsSemiActifNumerique As String = String.Empty

        If ExemplaireNumeriquePrimaire.IDSupportSemiActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
            If Not supportTrouve Is Nothing Then
                supportsSemiActifNumerique = supportsSemiActifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportSemiActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportSemiActif2)
            If Not supportTrouve Is Nothing Then
                supportsSemiActifNumerique = supportsSemiActifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportSemiActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportSemiActif3)
            If Not supportTrouve Is Nothing Then
                supportsSemiActifNumerique = supportsSemiActifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiActifNumerique = supportsSemiActifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsSemiActif <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the digital semi-active text, which always holds three lines because each
            ' slot appended one.
            historique.ColumnValue = supportsSemiActifNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifPrimaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueSemiActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifPrimaireNumerique
        listeHistory.Add(historique)

        Dim delaisInactifNumerique As New DelaisConservation()

        ' Inactive delay of the digital primary copy, recorded under
        ' DelaiInactifPrimaireNumerique.
        If ExemplaireNumeriquePrimaire.IDDelaisInactif > 0 Then
            delaisInactifNumerique = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriquePrimaire.IDDelaisInactif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisInactifNumerique.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifPrimaireNumerique
        listeHistory.Add(historique)


        Dim supportsInactifNumerique As String = String.Empty

        If ExemplaireNumeriquePrimaire.IDSupportInactif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportInactif1)
            If Not supportTrouve Is Nothing Then
                supportsInactifNumerique = supportsInactifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportInactif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportInactif2)
            If Not supportTrouve Is Nothing Then
                supportsInactifNumerique = supportsInactifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriquePrimaire.IDSupportInactif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriquePrimaire.IDSupportInactif3)
            If Not supportTrouve Is Nothing Then
                supportsInactifNumerique = supportsInactifNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifNumerique = supportsInactifNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsInactif <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the digital inactive text built from the three inactive slots of the digital
            ' primary copy.
            historique.ColumnValue = supportsInactifNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifPrimaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriquePrimaire.RemarqueInactif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifPrimaireNumerique
        listeHistory.Add(historique)


        Dim delaisSecondaireNumerique As New DelaisConservation()

        ' Active delay of the digital secondary copy, the start of the last copy listed in the
        ' creation history.
        If ExemplaireNumeriqueSecondaire.IDDelaisActif > 0 Then
            delaisSecondaireNumerique = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSecondaireNumerique.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiActifSecondaireNumerique
        listeHistory.Add(historique)


        Dim supportsSecondaireNumerique As String = String.Empty

        If ExemplaireNumeriqueSecondaire.IDSupportActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportActif1)
            If Not supportTrouve Is Nothing Then
                supportsSecondaireNumerique = supportsSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportActif2)
            If Not supportTrouve Is Nothing Then
                supportsSecondaireNumerique = supportsSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportActif3)
            If Not supportTrouve Is Nothing Then
                supportsSecondaireNumerique = supportsSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSecondaireNumerique = supportsSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsSecondaire <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the three-line text built from the digital secondary active slots.
            historique.ColumnValue = supportsSecondaireNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportActifSecondaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueActifSecondaireNumerique
        listeHistory.Add(historique)


        Dim delaisSemiActifSecondaireNumerique As New DelaisConservation()

        ' Semi-active delay of the digital secondary copy, recorded under
        ' DelaiSemiActifSecondaireNumerique.
        If ExemplaireNumeriqueSecondaire.IDDelaisSemiActif > 0 Then
            delaisSemiActifSecondaireNumerique = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisSemiActifSecondaireNumerique.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiSemiActifSecondaireNumerique
        listeHistory.Add(historique)


        Dim supportsSemiSecondaireNumerique As String = String.Empty

        If ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportSemiActif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportSemiActif2)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportSemiActif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportSemiActif3)
            If Not supportTrouve Is Nothing Then
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsSemiSecondaireNumerique = supportsSemiSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsSemiSecondaire <> String.Empty Then
            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the three-line text built from the digital secondary semi-active slots.
            historique.ColumnValue = supportsSemiSecondaireNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportSemiActifSecondaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueSemiActif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueSemiActifSecondaireNumerique
        listeHistory.Add(historique)


        Dim delaisInactifSecondaireNumerique As New DelaisConservation()

        ' Inactive delay of the digital secondary copy, the last delay recorded.
        If ExemplaireNumeriqueSecondaire.IDDelaisInactif > 0 Then
            delaisInactifSecondaireNumerique = DelaisConservation.GetDelaisConservation(objSession, ExemplaireNumeriqueSecondaire.IDDelaisInactif)
        End If
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = delaisInactifSecondaireNumerique.Description
        historique.ColumnTitle = My.Resources.RegleConservation.DelaiInactifSecondaireNumerique
        listeHistory.Add(historique)

        Dim supportsInactifSecondaireNumerique As String = String.Empty

        If ExemplaireNumeriqueSecondaire.IDSupportInactif1 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportInactif1)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportInactif2 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportInactif2)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If ExemplaireNumeriqueSecondaire.IDSupportInactif3 > 0 Then
            Dim supportTrouve As Support = Support.GetSupport(objSession, ExemplaireNumeriqueSecondaire.IDSupportInactif3)
            If Not supportTrouve Is Nothing Then
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + supportTrouve.Description + vbCrLf
            Else
                supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
            End If
        Else
            supportsInactifSecondaireNumerique = supportsInactifSecondaireNumerique + My.Resources.RegleConservation.NA + vbCrLf
        End If

        If supportsInactifSecondaire <> String.Empty Then

            historique = New History
            historique.IdColumnName = History.HistoryColumnName.ModificationObjet
            ' Records the three-line text built from the digital secondary inactive slots.
            historique.ColumnValue = supportsInactifSecondaireNumerique
            historique.ColumnTitle = My.Resources.RegleConservation.SupportInactifSecondaireNumerique
            listeHistory.Add(historique)
        End If

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        historique.ColumnValue = ExemplaireNumeriqueSecondaire.RemarqueInactif
        historique.ColumnTitle = My.Resources.RegleConservation.RemarqueInactifSecondaireNumerique
        listeHistory.Add(historique)



        ' Copie calcul des dates  
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' The date calculation settings are recorded with the same labels the update comparison
        ' uses. The history of a creation and of later modifications therefore reads alike.
        If ApplyParamRulerCalDates Then
            historique.ColumnValue = My.Resources.RegleConservation.Oui
        Else
            historique.ColumnValue = My.Resources.RegleConservation.Non
        End If
        historique.ColumnTitle = My.Resources.RegleConservation.ApplyParamRulerCalculateDates
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Aucun is recorded as an empty string. A value outside the four cases leaves ColumnValue
        ' as the new History left it.
        Select Case CalCalDatPhyASA
            ' Blanc becomes an empty string and the other three members become Parametres labels,
            ' exactly as in the update comparison.
            Case parametresdateValidationDossierPhysique.Blanc
                historique.ColumnValue = String.Empty
            Case parametresdateValidationDossierPhysique.AnneFinanciere
                historique.ColumnValue = My.Resources.Parametres.AnneeFinanciere
            Case parametresdateValidationDossierPhysique.DateOuverture
                historique.ColumnValue = My.Resources.Parametres.DateOuverture
            Case parametresdateValidationDossierPhysique.DateFermeture
                historique.ColumnValue = My.Resources.Parametres.DateFermeture
        End Select
        historique.ColumnTitle = My.Resources.Parametres.CalCalDatPhyASA
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        Select Case CalCalDatPhySAI
            Case parametresdateValidationDossierPhysique.Blanc
                historique.ColumnValue = String.Empty
            Case parametresdateValidationDossierPhysique.AnneFinanciere
                historique.ColumnValue = My.Resources.Parametres.AnneeFinanciere
            Case parametresdateValidationDossierPhysique.DateOuverture
                historique.ColumnValue = My.Resources.Parametres.DateOuverture
            Case parametresdateValidationDossierPhysique.DateFermeture
                historique.ColumnValue = My.Resources.Parametres.DateFermeture
        End Select
        historique.ColumnTitle = My.Resources.Parametres.CalCalDatPhySAI
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' The electronic settings use ParametresDateValidationTypes. The Obj365 pair is not
        ' recorded at all.
        Select Case CalCalDatElectASA
            Case ParametresDateValidationTypes.Blanc
                historique.ColumnValue = String.Empty
            Case ParametresDateValidationTypes.DateDeCreation
                historique.ColumnValue = My.Resources.Parametres.DateDeCreation
            Case ParametresDateValidationTypes.DateDeModification
                historique.ColumnValue = My.Resources.Parametres.DateDeModification
            Case ParametresDateValidationTypes.DateDuDocument
                historique.ColumnValue = My.Resources.Parametres.DateDuDocument
        End Select
        historique.ColumnTitle = My.Resources.Parametres.CalCalDatElectASA
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        Select Case CalCalDatElectSAI
            Case ParametresDateValidationTypes.Blanc
                historique.ColumnValue = String.Empty
            Case ParametresDateValidationTypes.DateDeCreation
                historique.ColumnValue = My.Resources.Parametres.DateDeCreation
            Case ParametresDateValidationTypes.DateDeModification
                historique.ColumnValue = My.Resources.Parametres.DateDeModification
            Case ParametresDateValidationTypes.DateDuDocument
                historique.ColumnValue = My.Resources.Parametres.DateDuDocument
        End Select
        historique.ColumnTitle = My.Resources.Parametres.CalCalDatElectSAI
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' Recorded as number text. The default of 0 appears as "0".
        historique.ColumnValue = GenDureeConservation.ToString
        ' The title comes from the Parametres resources, like the four date calculation settings
        ' above.
        historique.ColumnTitle = My.Resources.Parametres.DureeConservationNbanneeTampon
        listeHistory.Add(historique)

        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationObjet
        ' BanqueDonnee is the final entry, matching the last check of the update comparison.
        historique.ColumnValue = BanqueDonnee
        historique.ColumnTitle = My.Resources.RegleConservation.BanqueDonnee
        listeHistory.Add(historique)


        ' Every block above adds its entry either unconditionally or behind a test that always
        ' holds, so each creation gets the same set of titles.
        Return listeHistory

    End Function


#End Region

    ''' <summary>
    ''' Opens its own session instead of taking one from the caller. The Using block disposes it
    ''' even though the return happens inside the block.
    ''' </summary>
    Public Shared Function GetListeEvenement(ByVal id As Long, ByVal typeEventSelect As Integer) As EvenementList
        ' Declared, then opened on the next statement. The Using block disposes the session at End
        ' Using or when the Return leaves the block.
        Dim session As DALSession

        ' Opens a new session on every call; no session is taken from the caller.
        session = GEDEntite.DALFactory.OpenSession()

        Using session
            ' Reads events for this id with the entity type fixed to RegleConservation.
            ' typeEventSelect and the trailing -1 are passed to the DAL as given.
            Return CType(GEDEntite.DALFactory.GetDAL(session, "evenement"), _
                         IEvenementDAL).GetListeEvenement(id, GEDEntiteTypes.RegleConservation, typeEventSelect, -1)
        End Using


    End Function


#Region "IDisposable implementation"

    ''' <summary>
    ''' Disposes the primary and secondary copies when present. The checks cover copies that a
    ''' caller set to Nothing through the public properties.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If ExemplairePrimaire IsNot Nothing Then
            ' Exemplaire.Dispose is called on the object held by this property at the moment of
            ' disposal; a copy replaced earlier through the property is not reached here.
            ExemplairePrimaire.Dispose()
        End If

        If ExemplaireSecondaire IsNot Nothing Then
            ExemplaireSecondaire.Dispose()
        End If
        ' Tells the garbage collector that no finalizer needs to run for this object once it has
        ' been disposed explicitly.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
