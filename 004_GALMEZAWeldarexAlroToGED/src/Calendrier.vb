' Models a retention-schedule entry attached to a GED object and persists it through an
' ICalendrierDAL that DALFactory resolves under the key "Calendrier". Property setters mark the
' entity dirty only when a value really changes. Validate collects errors for a dirty instance,
' and Save then inserts or updates depending on the private m_isNew flag, which GetCalendrier
' clears after loading. Dates are computed through CompleterInfoCalendrier, which calls
' CalculerDateTransfert and, only when that returns True, CalculerDateDisposition; both read their
' delays through ObtenirDelais for the current exemplaire type. Shared helpers build the full
' classification code and the subdivision titles, and choose which calendar a pasted object
' receives from its source and its parent.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text

''' <summary>
''' Owns one CodeClassification and one RegleConservation, both created with the instance. Dispose
''' releases both, and Clone gives the copy its own clones, so disposing one instance leaves the
''' other's sub-objects intact.
''' </summary>
Public Class Calendrier : Inherits GEDEntite : Implements ICloneable, IDisposable
    ''' <summary>
    ''' Shared by every instance and used only to log DAL failures in Delete and Save, and
    ''' delay-loading failures in ObtenirDelais, before each is rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "ICloneable"

    ''' <summary>
    ''' Clone l'Calendrier
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' IdObjet is reset to 0, so once dirty the copy fails Validate until a real object id is
        ' assigned. The new instance is left new, so its first Save inserts. InitialEtat,
        ' CalendrierCodeClassComplet and the three prolongation fields are not copied and keep
        ' their defaults. Cloning calls Clone on both sub-objects, so neither may be Nothing here.
        Return New Calendrier With {
            .IdObjet = 0,
            .NumeroSequence = Me.NumeroSequence,
            .TypeExemplaire = Me.TypeExemplaire,
            .Etat = Me.Etat,
            .DateTransfert = Me.DateTransfert,
            .DateDisposition = Me.DateDisposition,
            .DateDestruction = Me.DateDestruction,
            .IDSubdivisionNominative = Me.IDSubdivisionNominative,
            .IDSubdivisionSpecifique = Me.IDSubdivisionSpecifique,
            .IDSubdivisionUniforme = Me.IDSubdivisionUniforme,
            .RuleWithNoCodeClass = Me.RuleWithNoCodeClass,
            .CalendrierCodeClassification = CType(Me.CalendrierCodeClassification.Clone, CodeClassification),
            .CalendrierRegleConservation = CType(Me.CalendrierRegleConservation.Clone, RegleConservation)
        }
    End Function

#End Region

    ''' <summary>
    ''' Obtient ou définit le code de classification associé à la règle
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CalendrierCodeClassification() As CodeClassification
        Get
            Return m_codeClassification
        End Get
        Set(ByVal value As CodeClassification)
            ' Compared by reference with Is, so assigning a different instance marks the entity
            ' dirty even when its contents match, while reassigning the same instance does
            ' nothing.
            If Not value Is m_codeClassification Then
                m_codeClassification = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Created eagerly rather than left as Nothing, so a fresh entry already has a classification
    ''' object; Validate still rejects it unless its ID is non-zero.
    ''' </summary>
    Private m_codeClassification As New CodeClassification

    Public Property IdObjet() As Long
        Get
            Return m_IdObjet
        End Get
        Set(ByVal value As Long)
            ' Every setter in the class follows this pattern: MarkDirty(True) runs only when the
            ' value actually changes, and Validate checks nothing unless IsDirty is set.
            If value <> m_IdObjet Then
                m_IdObjet = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Must be non-zero for a dirty instance to pass Validate; Delete and the logged error messages
    ''' use it as the record key.
    ''' </summary>
    Private m_IdObjet As Long

    ''' <summary>
    ''' Obtient ou définit la règle associée à l'Calendrier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CalendrierRegleConservation() As RegleConservation
        Get
            Return m_regleConservation
        End Get
        Set(ByVal value As RegleConservation)
            ' Reference comparison again: a different RegleConservation instance with identical
            ' content still marks the entity dirty.
            If Not value Is m_regleConservation Then
                m_regleConservation = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Also created eagerly; ObtenirDelais reads its exemplaire sub-objects directly, so the date
    ''' calculations need a non-null rule here.
    ''' </summary>
    Private m_regleConservation As New RegleConservation

    ''' <summary>
    ''' Obtient ou définit le type d'exemplaire
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TypeExemplaire() As ExemplaireTypes
        Get
            Return m_exemplaire
        End Get
        Set(ByVal value As ExemplaireTypes)
            ' Drives ObtenirDelais, which picks the rule's primary, secondary, numeric primary or
            ' numeric secondary exemplaire from this value; NonDefini is rejected by Validate.
            If value <> m_exemplaire Then
                m_exemplaire = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_exemplaire As ExemplaireTypes


    ''' <summary>
    ''' Obtient ou définit  l'etat de la conservation 1- semi active 0-active
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Etat() As EtatsCalendrier
        Get
            Return m_etat
        End Get
        Set(ByVal value As EtatsCalendrier)
            ' CompleterInfoCalendrier skips recomputation when the object's calendar is Inactif,
            ' DETRUIT or VERSE; the constructor starts every new entry at Actif.
            If value <> m_etat Then
                m_etat = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_etat As EtatsCalendrier
    ''' <summary>
    ''' Kept apart from m_etat; neither the constructor, Clone nor the date calculations in this
    ''' class read or write it.
    ''' </summary>
    Dim m_initialEtat As InitialEtatsCalendrier

    Public Property InitialEtat() As InitialEtatsCalendrier
        Get
            Return m_initialEtat
        End Get
        Set(ByVal value As InitialEtatsCalendrier)
            If value <> m_initialEtat Then
                m_initialEtat = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou définit la date de destruction de l'Calendrier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DateDestruction() As Date
        Get
            Return m_dateDestruction
        End Get
        Set(ByVal value As Date)
            If (value <> m_dateDestruction) Then
                m_dateDestruction = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not computed or validated in this class; only Clone copies it, and it defaults to MinValue.
    ''' </summary>
    Private m_dateDestruction As Date = Date.MinValue


    ''' <summary>
    ''' Obtient ou définit la date diposition de l'Calendrier
    ''' </summary>
    Public Property DateDisposition() As Date
        Get
            Return m_dateDisposition
        End Get
        Set(ByVal value As Date)
            If (value <> m_dateDisposition) Then
                m_dateDisposition = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Cleared to MinValue whenever the transfer date has no reference date, and whenever the base
    ''' date for the semi-active delay is missing.
    ''' </summary>
    Private m_dateDisposition As Date = Date.MinValue

    ''' <summary>
    ''' Obtient ou définit la date de transfert de l'Calendrier
    ''' </summary>
    Public Property DateTransfert() As Date
        Get
            Return m_dateTransfert
        End Get
        Set(ByVal value As Date)
            If (value <> m_dateTransfert) Then
                m_dateTransfert = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Date.MinValue is the unset marker for the dates: the calculations write it to clear a date,
    ''' and Validate reports it as missing for transfer and disposition.
    ''' </summary>
    Private m_dateTransfert As Date = Date.MinValue

    ''' <summary>
    ''' Obtient ou définit l'Id de la subdivision uniforme associé à la règle
    ''' </summary>
    ''' <value>
    ''' Id de la subdivision uniforme associé à la règle
    ''' </value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
    Public Property IDSubdivisionUniforme() As Long
        Get
            Return m_IDSubdivisionUniforme
        End Get
        Set(ByVal value As Long)
            ' An ID of 0 means no subdivision: FormaterCodeClassComplet and
            ' FormaterCodeClassCompletTitre skip any subdivision whose ID is 0.
            If value <> Me.m_IDSubdivisionUniforme Then
                m_IDSubdivisionUniforme = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_IDSubdivisionUniforme As Long

    ''' <summary>
    ''' Obtient ou définit l'Id de la subdivision nominative associé à la règle
    ''' </summary>
    ''' <value>
    ''' Id de la subdivision nominative associé à la règle
    ''' </value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
    Public Property IDSubdivisionNominative() As Long
        Get
            Return m_IDSubdivisionNominative
        End Get
        Set(ByVal value As Long)
            If value <> Me.m_IDSubdivisionNominative Then
                m_IDSubdivisionNominative = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_IDSubdivisionNominative As Long

    ''' <summary>
    ''' Obtient ou définit l'Id de la subdivision spécifique associé à la règle
    ''' </summary>
    ''' <value>
    ''' Id de la subdivision spécifique associé à la règle
    ''' </value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
    Public Property IDSubdivisionSpecifique() As Long
        Get
            Return m_IDSubdivisionSpecifique
        End Get
        Set(ByVal value As Long)
            If value <> Me.m_IDSubdivisionSpecifique Then
                m_IDSubdivisionSpecifique = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_IDSubdivisionSpecifique As Long

    Public Property NumeroSequence() As String
        Get
            Return m_NumeroSequence
        End Get
        Set(ByVal value As String)
            ' The VB string <> operator treats Nothing and an empty string as equal, so swapping
            ' one for the other does not mark the entity dirty.
            If value <> m_NumeroSequence Then
                m_NumeroSequence = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Appended last to the full code, after the convention separator when one is configured; a
    ''' value that trims to a single NUL character counts as empty there.
    ''' </summary>
    Private m_NumeroSequence As String = String.Empty

    ''' <summary>
    ''' When this stored value is empty, GetCalendrierCodeClassComplet rebuilds the code from the
    ''' classification code, the subdivisions and the sequence number instead of returning it.
    ''' </summary>
    Public Property CalendrierCodeClassComplet() As String
        Get
            Return m_CalendrierCodeClassComplet
        End Get
        Set(ByVal value As String)
            If value <> m_CalendrierCodeClassComplet Then
                m_CalendrierCodeClassComplet = value
                MarkDirty(True)
            End If
        End Set
    End Property
    Private m_CalendrierCodeClassComplet As String = String.Empty

    ''' <summary>
    ''' Copied by Clone but not read by any other member of this class.
    ''' </summary>
    Public Property RuleWithNoCodeClass As Boolean
        Get
            Return m_RuleWithNoCodeClass
        End Get
        Set(ByVal value As Boolean)
            If value <> m_RuleWithNoCodeClass Then
                m_RuleWithNoCodeClass = value
                MarkDirty(True)
            End If
        End Set
    End Property
    Private m_RuleWithNoCodeClass As Boolean

    ''' <summary>
    ''' aucune description détaillée trouvée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RaisonProlongement() As String
        Get
            Return m_RaisonProlongement
        End Get
        Set(ByVal value As String)
            If value <> m_RaisonProlongement Then
                m_RaisonProlongement = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_RaisonProlongement As String = String.Empty

    ''' <summary>
    ''' aucune description détaillée trouvée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DateProlongement() As Date
        Get
            Return m_DateProlongement
        End Get
        Set(ByVal value As Date)
            If value <> m_DateProlongement Then
                m_DateProlongement = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_DateProlongement As Date = Date.MinValue

    ''' <summary>
    ''' aucune description détaillée trouvée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UsagerProlongement() As String
        Get
            Return m_UsagerProlongement
        End Get
        Set(ByVal value As String)
            If value <> m_UsagerProlongement Then
                m_UsagerProlongement = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
    Private m_UsagerProlongement As String = String.Empty

    'New d'Calendrier
    Public Sub New()
        'et l'etat de la conservation a active 
        m_isNew = True
        ' A fresh entry is Actif with the primary exemplaire, so ObtenirDelais reads
        ' ExemplairePrimaire until TypeExemplaire changes. m_isNew set just above keeps Save on
        ' the insert path.
        m_etat = EtatsCalendrier.Actif
        m_exemplaire = ExemplaireTypes.Primaire

    End Sub

#Region "BREEZE"


#Region "Validation"

    ''' <summary>
    ''' Validate the object. 
    ''' </summary>
    ''' <remarks>
    ''' Cette méthode est appelée par la méthode Save, avant la sauvegarde de l'objet.
    ''' On peut surcharger executer un traitement de validation avant la sauvegarde
    ''' d'un objet.
    ''' </remarks>
    Protected Overrides Sub Validate()
        ' Only a dirty instance is checked. Each failed rule adds a localized message through
        ' AjouterErreurValidation and checking continues, so one call can report several errors.
        If Me.IsDirty Then
            If Me.IdObjet = 0 Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("IdObjetZero"))
            End If

            ' Nothing and an ID of 0 both count as missing; OrElse keeps the ID from being read on
            ' Nothing.
            If Me.CalendrierCodeClassification Is Nothing OrElse Me.CalendrierCodeClassification.ID = 0 Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("CodeClassificationNothing"))
            End If

            If Me.CalendrierRegleConservation Is Nothing OrElse Me.CalendrierRegleConservation.ID = 0 Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("RegleConservationNothing"))
            End If

            If Me.TypeExemplaire = ExemplaireTypes.NonDefini Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("ExemplaireZero"))
            End If

            ' Because MinValue is the unset marker, a calendar whose dates were cleared by the
            ' calculations fails here when saved dirty.
            If Me.DateTransfert = DateTime.MinValue Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("DateTransfertNothing"))
            End If

            If Me.DateDisposition = DateTime.MinValue Then
                Me.AjouterErreurValidation(My.Resources.Calendrier.ResourceManager.GetString("DateDispositionNothing"))
            End If
        End If
    End Sub

#End Region

#Region "Methodes Public"

    ''' <summary>
    ''' Deletes this instance.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        ' With no session, the method opens its own inside Using, recurses with it and returns, so
        ' that session is disposed after the delete whether it succeeds or throws.
        If objSession Is Nothing Then
            Using ownSession As DALSession = DALFactory.OpenSession()
                Delete(ownSession)
            End Using
            Return
        End If
        ' Reached only with a non-null session, since the Nothing case has already returned above.
        Dim dalCalendrier As ICalendrierDAL = CreateDalCalendrier(objSession)
        Try
            ' A DALException is logged with the IdObjet and rethrown with a bare Throw, which
            ' keeps its stack trace; other exceptions pass through unlogged.
            dalCalendrier.DeleteCalendrier(Me.IdObjet)
        Catch ex As DALException
            m_logger.[Error]("Erreur à la destruction du calendrier de conservation IdObjet:" + Me.IdObjet.ToString(), ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    '''  Sauvegarde l'état de cet Calendrier dans le système persistant.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        ' Same own-session pattern as Delete: open, recurse, dispose at the end of the Using
        ' block.
        If objSession Is Nothing Then
            Using ownSession As DALSession = DALFactory.OpenSession()
                Save(ownSession)
            End Using
            Return
        End If
        Dim dalCalendrier As ICalendrierDAL = CreateDalCalendrier(objSession)

        ' Validation failures stop the save before any DAL call; the GEDException carries the
        ' Erreurs collection so callers can show each message.
        If Not IsValid Then
            Throw New GEDException("Il y a des erreurs de validation pour la classe Calendrier") With {
               .ErreurList = Erreurs
           }
        End If

        ' m_isNew chooses between insert and update. It turns False only after InsertCalendrier
        ' returns, so a failed insert leaves the instance on the insert path for the next attempt.
        If m_isNew Then
            Try
                dalCalendrier.InsertCalendrier(Me)
                Me.m_isNew = False
            Catch ex As Commun.DAL.DALException
                m_logger.[Error]("Erreur à l'insertion du calendrier ID: " + Me.IdObjet.ToString(), ex)
                Throw
            End Try
        Else
            Try
                ' Updates are keyed on the existing record; m_isNew stays False and the DAL error
                ' is logged and rethrown just as for an insert.
                dalCalendrier.UpdateCalendrier(Me)
            Catch ex As Commun.DAL.DALException
                m_logger.[Error]("Erreur à la modification du calendrier ID:" + Me.IdObjet.ToString(), ex)
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Create DalCalendrier
    ''' </summary>
    ''' <param name="session">DALSession</param>
    ''' <returns>
    '''ICalendrierDAL
    ''' </returns>
    Private Function CreateDalCalendrier(ByVal session As DALSession) As ICalendrierDAL
        ' Resolves the DAL through GetDAL. The Finally block disposes a session only when this
        ' method opened it itself, never one passed in by the caller.
        Dim dalFact = DALFactory
        Dim _session = session
        If (_session Is Nothing) Then
            _session = dalFact.OpenSession()
        End If

        Try
            Return GetDAL(_session)
        Catch ex As Exception
            Throw
        Finally
            If session Is Nothing AndAlso _session IsNot Nothing Then
                _session.Dispose()
            End If
        End Try
    End Function

#End Region

#Region "Methodes Shared"
    ''' <summary>
    ''' obtient l'objet CalendrierConservation avec l'Id de l'objet
    ''' </summary>
    ''' <param name="id">l' Pd de l'objet</param>
    ''' <param name="objSession">Une session ouverte vers la bd</param>
    ''' <remarks>Porté 18/04/2014</remarks>
    Public Shared Function GetCalendrier(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Calendrier
        ' Any exception from the fetch, RecordInexistantException included, yields a fresh default
        ' Calendrier instead of propagating. Callers therefore always get an object and cannot
        ' tell a missing record from a load failure by the result alone.
        Dim objCalendrier As Calendrier = Nothing
        Try
            objCalendrier = GetDAL(objSession).FetchCalendrier(id)
        Catch ex As RecordInexistantException
            objCalendrier = New Calendrier
        Catch ex As Exception
            objCalendrier = New Calendrier
        End Try

        ' Cleared even on the fallback instance, so a later Save on it goes to UpdateCalendrier
        ' rather than InsertCalendrier.
        objCalendrier.m_isNew = False

        Return objCalendrier
    End Function

    ''' <summary>
    ''' objTitle is ByRef, so the DAL call can write a value back to the caller; the Boolean result
    ''' comes straight from the DAL.
    ''' </summary>
    Public Shared Function CanDeleteRuler(ByVal objSession As Commun.DAL.DALSession, ByVal IDRegle As Long, ByRef objTitle As String) As Boolean
        Return GetDAL(objSession).CanDeleteRuler(IDRegle, objTitle)
    End Function

    ''' <summary>
    ''' Same pass-through as CanDeleteRuler, with two ByRef strings the DAL can fill.
    ''' </summary>
    Public Shared Function CanDeleteClassificationCode(ByVal objSession As Commun.DAL.DALSession, ByVal IDCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean
        Return GetDAL(objSession).CanDeleteClassificationCode(IDCode, objTitle, codeTitle)
    End Function

#End Region

#Region "Methodes Private Shared"

    ''' <summary>
    ''' Fetch DAL
    ''' </summary>
    ''' <param name="session">DALSession</param>
    ''' <returns>
    ''' ICalendrierDAL
    ''' </returns>
    Private Shared Function GetDAL(ByVal session As Commun.DAL.DALSession) As ICalendrierDAL
        ' Every DAL lookup in the class uses the key "Calendrier"; the two list fetchers at the
        ' end repeat this cast inline instead of calling here.
        Return CType(DALFactory.GetDAL(session, "Calendrier"), ICalendrierDAL)
    End Function

#End Region

    ''' <summary>
    ''' Opens its own session, loads the object through ObjetSysteme.GetObjetSimple and delegates to
    ''' the overload; the Using block disposes the session before the result is returned.
    ''' </summary>
    Public Shared Function GetCalendrierCodeClassComplet(ByVal Id As Long) As String
        Dim _CalendrierCodeClassComplet As String = String.Empty
        Dim objSession = DALFactory.OpenSession()

        Using (objSession)

            Dim objObjet As GEDObjet = ObjetSysteme.GetObjetSimple(Id, objSession)

            _CalendrierCodeClassComplet = GetCalendrierCodeClassComplet(objObjet, objSession)

        End Using
        Return _CalendrierCodeClassComplet
    End Function

    Public Shared Function GetCalendrierCodeClassComplet(ByRef objObjet As GEDObjet, ByVal objSession As Commun.DAL.DALSession) As String

        Dim _CalendrierCodeClassComplet As String = String.Empty
        ' Starts from a fresh default, so object types not listed below still produce a result
        ' from an empty calendar.
        Dim BDCalendrier As Calendrier = New Calendrier

        ' Fichier, Dossier, URL, DossierPhysique, Email, DossierGID, FicheDescriptive and
        ' Dossier365 objects carry their own calendar, which is loaded by the object's own ID.
        If (objObjet.Type = GEDObjetTypes.Fichier _
                OrElse objObjet.Type = GEDObjetTypes.Dossier _
                OrElse objObjet.Type = GEDObjetTypes.URL _
                OrElse objObjet.Type = GEDObjetTypes.DossierPhysique _
                OrElse objObjet.Type = GEDObjetTypes.Email _
                OrElse objObjet.Type = GEDObjetTypes.DossierGID _
                OrElse objObjet.Type = GEDObjetTypes.FicheDescriptive _
                OrElse objObjet.Type = GEDObjetTypes.Dossier365) Then

            BDCalendrier = GetCalendrier(objObjet.ID, objSession)
        ElseIf (objObjet.Type = GEDObjetTypes.DocumentPhysique) Then

            ' A DocumentPhysique takes its parent's calendar, loaded by IDParent.
            BDCalendrier = GetCalendrier(objObjet.IDParent, objSession)
        End If
        ' A stored full code wins when present. Otherwise the code is rebuilt only if a
        ' classification code exists; failing that, the empty stored value is returned.
        If String.IsNullOrEmpty(BDCalendrier.CalendrierCodeClassComplet) AndAlso Not String.IsNullOrEmpty(BDCalendrier.CalendrierCodeClassification.Code) Then
            _CalendrierCodeClassComplet = FormaterCodeClassComplet(BDCalendrier.CalendrierCodeClassification.Code, BDCalendrier.IDSubdivisionUniforme, BDCalendrier.IDSubdivisionNominative, BDCalendrier.IDSubdivisionSpecifique, BDCalendrier.CalendrierCodeClassification.IdConvention, BDCalendrier.NumeroSequence, objSession)
        Else
            _CalendrierCodeClassComplet = BDCalendrier.CalendrierCodeClassComplet

        End If

        ' objObjet is ByRef and receives the loaded (or default) calendar, so the caller gets it
        ' attached as a side effect.
        objObjet.CalendrierConservation = BDCalendrier
        Return _CalendrierCodeClassComplet
    End Function

    Public Shared Function FormaterCodeClassComplet(CodeClassification As String, idSubdUniforme As Long, idSubdNominative As Long, idSubdSpecifique As Long, IdConvention As Long, NumeroSequence As String, objSession As Commun.DAL.DALSession) As String
        Dim codeComplet As New StringBuilder
        ' The separator is read per convention; an empty one means the sequence number is appended
        ' directly.
        Dim séparateur As String = Parametres.GetParamSequenceSeparator(objSession, IdConvention)

        ' Segments are joined with no separators in this order: classification code, then uniform,
        ' specific and nominative subdivision codes, which differs from the parameter order. For
        ' example, code A100 with uniform U, specific 0, nominative N, sequence 7 and separator
        ' "-" gives A100UN-7.
        codeComplet.Append(CodeClassification)
        ' Each non-zero ID costs one Subdivision.GetSubdivision lookup on the given session.
        If (idSubdUniforme <> 0) Then codeComplet.Append(Subdivision.GetSubdivision(idSubdUniforme, objSession).Code)

        If (idSubdSpecifique <> 0) Then codeComplet.Append(Subdivision.GetSubdivision(idSubdSpecifique, objSession).Code)

        If (idSubdNominative <> 0) Then codeComplet.Append(Subdivision.GetSubdivision(idSubdNominative, objSession).Code)
        ' A sequence that trims to a single NUL character is treated as empty, so no separator is
        ' added for it.
        If (Trim(NumeroSequence) = Chr(0)) Then NumeroSequence = String.Empty
        If Not String.IsNullOrEmpty(NumeroSequence) Then
            If String.IsNullOrEmpty(séparateur) Then
                codeComplet.Append(NumeroSequence)
            Else
                codeComplet.Append(séparateur + NumeroSequence)
            End If
        End If
        Return codeComplet.ToString()

    End Function

    Public Shared Function FormaterCodeClassCompletTitre(idSubdUniforme As Long, idSubdNominative As Long, idSubdSpecifique As Long, objSession As Commun.DAL.DALSession) As String
        Dim codeCompletTitre As New StringBuilder


        ' Titles follow the same uniform, specific, nominative order as the codes, with "/" added
        ' only between present parts. Uniform title X and nominative title Y with no specific give
        ' X/Y, and all three IDs at 0 give an empty string.
        If (idSubdUniforme <> 0) Then codeCompletTitre.Append(Subdivision.GetSubdivision(idSubdUniforme, objSession).Titre)

        If (idSubdSpecifique <> 0) Then
            If (codeCompletTitre.Length > 0) Then
                codeCompletTitre.Append("/")
            End If
            codeCompletTitre.Append(Subdivision.GetSubdivision(idSubdSpecifique, objSession).Titre)

        End If

        If (idSubdNominative <> 0) Then
            If (codeCompletTitre.Length > 0) Then
                codeCompletTitre.Append("/")
            End If
            codeCompletTitre.Append(Subdivision.GetSubdivision(idSubdNominative, objSession).Titre)

        End If

        Return codeCompletTitre.ToString()
    End Function

    Public Shared Function ObtenirClassificationPaste(CalendrierConservation As Calendrier, ConserverClassification As Boolean, ObjetParent As ObjetSysteme, objSession As DALSession, ByRef casCalendrier As Integer) As Calendrier
        ' Several branches below return the caller's CalendrierConservation object itself after
        ' changing it, not a copy.
        Dim calendrierConservationP As New Calendrier
        Dim paramètres As Parametres = Parametres.GetParameters(objSession, ObjetParent.IdConvention)
        ' casCalendrier is set from GetViewDisplay on the parent convention's parameters before
        ' any branch runs, so the ByRef value reaches the caller even when a branch throws.
        casCalendrier = calendrierConservationP.GetViewDisplay(paramètres)
        ' ConserverClassification True keeps the source calendar when it has a classification
        ' code, and otherwise falls back to the parent's stored calendar.
        If ConserverClassification Then
            If CalendrierConservation.CalendrierCodeClassification Is Nothing Then
                Throw New RecordInexistantException(String.Empty)
            End If

            If CalendrierConservation.CalendrierCodeClassification.Code IsNot Nothing Then
                ' Same reference as the argument: every change below also changes the caller's
                ' CalendrierConservation.
                calendrierConservationP = CalendrierConservation

                ' In the GroupeTitre and AucunGroupe cases the pasted calendar takes the parent's
                ' rule, and its classification becomes specific.
                If (casCalendrier = AttributsClassification.GroupeTitre OrElse casCalendrier = AttributsClassification.AucunGroupe) Then
                    ' When IsClasValidDureeAvecCalendrier is set, a parent without a rule (no
                    ' calendar, no rule, or rule ID 0) blocks the paste with
                    ' RegleConservationValidationException.
                    If ObjetParent.CalendrierConservation Is Nothing OrElse ObjetParent.CalendrierConservation.CalendrierRegleConservation Is Nothing OrElse ObjetParent.CalendrierConservation.CalendrierRegleConservation.ID = 0 Then
                        If paramètres.IsClasValidDureeAvecCalendrier Then
                            Throw New DAL.RegleConservationValidationException(String.Empty)
                        End If
                    End If

                    ' Only a parent rule with a positive ID replaces the source rule; otherwise
                    ' the source keeps its own rule.
                    If ObjetParent.CalendrierConservation IsNot Nothing AndAlso ObjetParent.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso ObjetParent.CalendrierConservation.CalendrierRegleConservation.ID > 0 Then
                        calendrierConservationP.CalendrierRegleConservation = ObjetParent.CalendrierConservation.CalendrierRegleConservation
                    End If

                    ' Effacer l'ID de la Classification
                    calendrierConservationP.CalendrierCodeClassification.ID = 0
                    ' Both assignments act on the shared CodeClassification instance, so the
                    ' source calendar's classification changes too.
                    calendrierConservationP.CalendrierCodeClassification.Specifique = True
                End If

                ' A rule flagged Specifique has its ID zeroed in every display case. When the rule
                ' came from the parent, this also zeroes the ID on the parent's rule object,
                ' because the reference is shared.
                If calendrierConservationP.CalendrierRegleConservation.Specifique Then
                    calendrierConservationP.CalendrierRegleConservation.ID = 0
                End If
            ElseIf ObjetParent.CalendrierConservation.CalendrierCodeClassification.Code IsNot Nothing Then
                'Si Pas de classification dossier phy on prend celle du dossier Administratif et numero de sequence
                calendrierConservationP = GetDAL(objSession).FetchCalendrier(ObjetParent.ID)

                ' The parent's calendar is fetched fresh from the DAL, so only this new instance
                ' is changed here.
                If (casCalendrier = AttributsClassification.GroupeTitre OrElse casCalendrier = AttributsClassification.AucunGroupe) Then
                    calendrierConservationP.CalendrierCodeClassification.ID = 0
                    calendrierConservationP.CalendrierCodeClassification.Specifique = True
                End If
            Else
                ' Exception non définie dans breeze
                Throw New RecordInexistantException(String.Empty)
            End If
        Else
            ' Without ConserverClassification the paste follows the parent, which must have a
            ' calendar with a classification code.
            If ObjetParent.CalendrierConservation Is Nothing Then
                Throw New RecordInexistantException(String.Empty)
            End If

            If ObjetParent.CalendrierConservation.CalendrierCodeClassification.Code IsNot Nothing Then
                ' First case: the parent rule is present with ID 0 and calendar-duration
                ' validation is off. The parent's stored calendar is fetched; in AucunGroupe the
                ' source takes that rule and is returned instead.
                If ObjetParent.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso ObjetParent.CalendrierConservation.CalendrierRegleConservation.ID = 0 AndAlso Not paramètres.IsClasValidDureeAvecCalendrier Then
                    'Si pas de règle de conservation donc rubrique CalendrierConservation n'est pas vide
                    calendrierConservationP = GetDAL(objSession).FetchCalendrier(ObjetParent.ID)

                    If (casCalendrier = AttributsClassification.AucunGroupe) Then
                        CalendrierConservation.CalendrierRegleConservation = calendrierConservationP.CalendrierRegleConservation

                        calendrierConservationP = CalendrierConservation

                        calendrierConservationP.CalendrierCodeClassification.ID = 0
                        calendrierConservationP.CalendrierCodeClassification.Specifique = True
                    End If

                    ' If the chosen rule has no code, the source calendar's rule is used; on the
                    ' AucunGroupe path both already point to the same object.
                    If calendrierConservationP.CalendrierRegleConservation.Code = "" OrElse calendrierConservationP.CalendrierRegleConservation.Code Is Nothing Then
                        calendrierConservationP.CalendrierRegleConservation = CalendrierConservation.CalendrierRegleConservation
                    End If
                ElseIf ObjetParent.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso ObjetParent.CalendrierConservation.CalendrierRegleConservation.ID <> 0 Then
                    'Si pas de règle de conservation donc rubrique CalendrierConservation n'est pas vide
                    calendrierConservationP = GetDAL(objSession).FetchCalendrier(ObjetParent.ID)

                    ' Second case: the parent rule ID is non-zero. GroupeTitre and AucunGroupe
                    ' return the source calendar carrying the parent's stored rule and a specific
                    ' classification; other cases return the fetched parent calendar.
                    If (casCalendrier = AttributsClassification.GroupeTitre OrElse casCalendrier = AttributsClassification.AucunGroupe) Then
                        CalendrierConservation.CalendrierRegleConservation = calendrierConservationP.CalendrierRegleConservation

                        calendrierConservationP = CalendrierConservation

                        calendrierConservationP.CalendrierCodeClassification.ID = 0
                        calendrierConservationP.CalendrierCodeClassification.Specifique = True
                    End If

                    ' Unless the parent is a DossierPhysique, the source's state and sequence
                    ' number are kept; when the source itself is being returned, this changes
                    ' nothing.
                    If (ObjetParent.Type <> GEDObjetTypes.DossierPhysique) Then
                        calendrierConservationP.Etat = CalendrierConservation.Etat

                        calendrierConservationP.NumeroSequence = CalendrierConservation.NumeroSequence
                    End If
                Else
                    ' Any other parent rule state, namely a Nothing rule or ID 0 with duration
                    ' validation on, is rejected.
                    Throw New DAL.RegleConservationValidationException(String.Empty)
                End If
            Else
                ' Exception non définie dans breeze
                Throw New RecordInexistantException(String.Empty)
            End If
        End If
        Return calendrierConservationP
    End Function

    Public Shared Sub UpdateIDClassificationCalendrier(IDCodeClass As Long, IDObject As Long, objSession As DALSession)
        ' Thin pass-through: the DAL writes the classification ID for the given object directly,
        ' without loading or validating a Calendrier.
        GetDAL(objSession).UpdateIDClassificationCalendrier(IDCodeClass, IDObject)
    End Sub

    ''' <summary>
    ''' Recomputes this instance's dates and sets ObjGed.IdConvention as a side effect. The
    ''' state checks read ObjGed.CalendrierConservation, while the periods come from this
    ''' instance's rule. Nothing is recomputed when ObjGed has no entry, or when its state is
    ''' Inactif, Detruit or Verse. The disposition date is computed only when
    ''' CalculerDateTransfert returns True.
    ''' </summary>
    Public Function CompleterInfoCalendrier(ObjGed As GEDObjet, IdConvention As Long, objSession As Commun.DAL.DALSession) As Calendrier
        ObjGed.IdConvention = IdConvention
        If ObjGed.CalendrierConservation IsNot Nothing AndAlso ObjGed.CalendrierConservation.Etat <> EtatsCalendrier.Inactif AndAlso
           ObjGed.CalendrierConservation.Etat <> EtatsCalendrier.DETRUIT AndAlso ObjGed.CalendrierConservation.Etat <> EtatsCalendrier.VERSE Then

            ' Recomputation needs at least one of the four exemplaires of the object's rule to
            ' have a non-zero active delay ID. The delays actually used come from this instance's
            ' TypeExemplaire and rule.
            If (ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0) OrElse
                   (ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0 AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0) OrElse
                   (ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif <> 0 AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif <> 0) OrElse
                   (ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif <> 0 AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif <> 0) Then

                ' Parameters are read once here and shared by both calculations.
                Dim parametresConvention As Parametres = Parametres.GetParameters(objSession, IdConvention)
                If (CalculerDateTransfert(ObjGed, parametresConvention)) Then CalculerDateDisposition(ObjGed, parametresConvention)

            End If
        End If
        ' Returns Me so the call can be chained; the dates are written on this instance, not on
        ' ObjGed.CalendrierConservation unless both are the same object.
        Return Me
    End Function

    Public Function ObtenirDelais(type As EtatsCalendrier) As DelaisConservation
        Dim exemplaireCourant As Exemplaire

        ' The exemplaire comes from this instance's TypeExemplaire, and each value maps to the
        ' rule exemplaire with the matching name.
        If m_exemplaire = ExemplaireTypes.Primaire Then
            exemplaireCourant = CalendrierRegleConservation.ExemplairePrimaire
        ElseIf m_exemplaire = ExemplaireTypes.Secondaire Then
            exemplaireCourant = CalendrierRegleConservation.ExemplaireSecondaire
        ElseIf m_exemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
            exemplaireCourant = CalendrierRegleConservation.ExemplaireNumeriquePrimaire
        ElseIf m_exemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE Then
            exemplaireCourant = CalendrierRegleConservation.ExemplaireNumeriqueSecondaire
        End If

        Dim idDelais As Long
        ' Only Actif and SEMI_ACTIF have delays; any other state throws GEDException.
        Select Case type
            Case EtatsCalendrier.Actif
                idDelais = exemplaireCourant.IDDelaisActif
            Case EtatsCalendrier.SEMI_ACTIF
                idDelais = exemplaireCourant.IDDelaisSemiActif
            Case Else
                Throw New Commun.GEDException("specification du type de delais impossible")
        End Select

        Dim objSession As Commun.DAL.DALSession = Nothing
        Dim delais As DelaisConservation = Nothing
        ' An ID of 0 or less means no delay: Nothing is returned without opening a session.
        ' Otherwise a short-lived session is opened and disposed in Finally, and load errors are
        ' logged and rethrown.
        If (idDelais > 0) Then
            Try
                objSession = DALFactory.OpenSession()
                delais = DelaisConservation.GetDelaisConservation(objSession, idDelais)
            Catch ex As Exception
                m_logger.Error("impossible de charger le delais requis", ex)
                Throw
            Finally
                If objSession IsNot Nothing Then
                    objSession.Dispose()
                End If
            End Try
        End If

        Return delais
    End Function

    Private Function CalculerDateTransfert(ObjGed As GEDObjet, params As Parametres) As Boolean
        Dim ret As Boolean = False

        ' Returns False with the dates untouched when there is no active delay.
        Dim delais As DelaisConservation = Me.ObtenirDelais(EtatsCalendrier.Actif)
        If (delais IsNot Nothing) Then
            With delais
                ' A delay whose DelaisJours is not -1 is computed from the object's base transfer
                ' date; the -1 case is handled in the Else branch.
                If (.DelaisJours <> -1) Then
                    ret = True

                    Dim DateBase As Date = ObjGed.ObtenirBaseDateTransfert(params, False)

                    'cas ou le delais est defini 
                    ' et la date base introuvable -> effacer la date de transfert

                    If DateBase = DateTime.MinValue Then
                        'date de reference introuvable, remise a zero de la date de transfert
                        Me.DateTransfert = DateTime.MinValue
                        Me.DateDisposition = DateTime.MinValue
                        ' Returning False here also makes CompleterInfoCalendrier skip
                        ' CalculerDateDisposition, so the cleared disposition date stays cleared.
                        ret = False
                        Exit Function
                    End If

                    ' The delay's Code is parsed as the count, so it must hold an integer string
                    ' or Integer.Parse throws. The extra general duration comes from the
                    ' convention, or from the rule when its ApplyParamRulerCalDates is set.
                    Dim duree As Integer = Integer.Parse(.Code)
                    Dim dureeRegle As Integer = Convert.ToInt32(params.GenDureeConservation)
                    If (ObjGed.CalendrierConservation IsNot Nothing AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates) Then
                        dureeRegle = Convert.ToInt32(ObjGed.CalendrierConservation.CalendrierRegleConservation.GenDureeConservation)
                    End If

                    ' Both durations are added in the delay's unit, with the general duration (in
                    ' years) converted first. Code 5 in ANNEES with general 2 gives base plus 7
                    ' years; Code 6 in MOIS with general 1 gives base plus 18 months; Code 30 in
                    ' JOURS with general 1 gives base plus 395 days.
                    Select Case .TypeDelais
                        Case DelaisType.ANNEES
                            Me.DateTransfert = DateBase.AddYears(duree + dureeRegle)

                        Case DelaisType.MOIS
                            'calcule mois/annee

                            If (dureeRegle > 0) Then
                                ' The conversion runs only for a positive general duration; a
                                ' general duration of 0 adds nothing.
                                dureeRegle *= 12
                            End If

                            Me.DateTransfert = DateBase.AddMonths(duree + dureeRegle)

                        Case DelaisType.JOURS
                            If (dureeRegle > 0) Then dureeRegle *= 365
                            Me.DateTransfert = DateBase.AddDays(duree + dureeRegle)

                        Case Else
                            Throw New Commun.GEDException("type de delais non supporte")
                    End Select

                Else
                    ' The -1 case acts only for the VERIFICATION, MISEAJOUR and VIGUEUR delay
                    ' types; any other type returns False with the dates unchanged.
                    If (.TypeDelais = DelaisType.VERIFICATION OrElse .TypeDelais = DelaisType.MISEAJOUR OrElse .TypeDelais = DelaisType.VIGUEUR) Then
                        ' For DossierPhysique, DossierGID and Dossier365 objects, a SEMI_ACTIF
                        ' calendar keeps the transfer date it already has.
                        If ((ObjGed.Type = GEDObjetTypes.DossierPhysique Or ObjGed.Type = GEDObjetTypes.DossierGID OrElse ObjGed.Type = GEDObjetTypes.Dossier365) And ObjGed.CalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF) Then
                            Me.DateTransfert = ObjGed.CalendrierConservation.DateTransfert
                        ElseIf ((ObjGed.Type = GEDObjetTypes.DossierPhysique Or ObjGed.Type = GEDObjetTypes.DossierGID OrElse ObjGed.Type = GEDObjetTypes.Dossier365) And ObjGed.CalendrierConservation.Etat = EtatsCalendrier.Actif) Then
                            ' For those folder types in the Actif state,
                            ' ValidateClosingDateOpenPeriod sets the transfer date to the closing
                            ' date plus the general duration in years for DossierPhysique and
                            ' DossierGID. Dossier365, or the parameter turned off, gives MinValue.
                            If (params.ValidateClosingDateOpenPeriod) Then
                                Dim dureeRegle As Integer = Convert.ToInt32(params.GenDureeConservation)
                                If (ObjGed.Type = GEDObjetTypes.DossierPhysique) Then
                                    Dim d As DossierPhysique = CType(ObjGed, DossierPhysique)
                                    Me.DateTransfert = d.DateFermeture.AddYears(dureeRegle)
                                ElseIf (ObjGed.Type = GEDObjetTypes.DossierGID) Then
                                    Dim d As Dossier = CType(ObjGed, Dossier)
                                    Me.DateTransfert = d.Datefermeture.AddYears(dureeRegle)
                                Else
                                    Me.DateTransfert = Date.MinValue
                                End If
                            Else
                                Me.DateTransfert = Date.MinValue
                            End If
                        Else
                            Me.DateTransfert = Date.MinValue
                        End If
                        ' The disposition date is cleared and True returned, so
                        ' CompleterInfoCalendrier then runs CalculerDateDisposition on these
                        ' values.
                        Me.DateDisposition = Date.MinValue
                        ret = True

                    End If
                End If

            End With
        End If
        Return ret
    End Function

    Public Function CalculerDateDisposition(ObjGed As GEDObjet, params As Parametres) As Boolean
        Dim ret As Boolean = False

        Dim delaisAActif As DelaisConservation = Me.ObtenirDelais(EtatsCalendrier.Actif)
        Dim delaisSemiActif As DelaisConservation = Me.ObtenirDelais(EtatsCalendrier.SEMI_ACTIF)

        ' Both the active and the semi-active delays must load, otherwise False is returned with
        ' nothing changed. A semi-active delay in the -1 case also returns False unchanged.
        If (delaisAActif IsNot Nothing AndAlso delaisSemiActif IsNot Nothing) Then

            If (delaisSemiActif.DelaisJours <> -1) Then
                ret = True
                Dim datebase As Date = Date.MinValue
                Dim typeDossParamPhy As Commun.parametresdateValidationDossierPhysique = params.CalCalDatPhyASA
                Dim typeDossParamPhySAI As Commun.parametresdateValidationDossierPhysique = params.CalCalDatPhySAI
                ' As in the transfer calculation, the rule's own date parameters replace the
                ' convention's when ApplyParamRulerCalDates is set.
                If (ObjGed.CalendrierConservation IsNot Nothing AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso ObjGed.CalendrierConservation.CalendrierRegleConservation.ApplyParamRulerCalDates) Then
                    typeDossParamPhy = ObjGed.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhyASA
                    typeDossParamPhySAI = ObjGed.CalendrierConservation.CalendrierRegleConservation.CalCalDatPhySAI
                End If

                ' Only DossierPhysique and DossierGID can use ObtenirBaseDateDisposition; every
                ' other type, Dossier365 included, bases disposition on DateTransfert.
                If (ObjGed.Type = GEDObjetTypes.DossierPhysique OrElse
                    ObjGed.Type = GEDObjetTypes.DossierGID) Then
                    'Si le Parametre de la date de fermeture est differente de celui de validation de la date de cont. ad virtuel
                    If (typeDossParamPhy <> typeDossParamPhySAI) Then
                        'La date de fermeture est par defaut la date de Transfert 
                        'donc on a a Date de Disposition = Date du Transfert + delai Semi Actif
                        If (delaisAActif.DelaisJours <> -1) Then
                            'Si la date du transfert <> de vide dans ce cas passage vers etat semi actif
                            'ce qui implique delaisActif <> vide donc passage par la date de fermeture pour calcul da date de transfert
                            If (Me.DateTransfert <> Date.MinValue) Then
                                ' Used only when a transfer date exists; otherwise the base stays
                                ' MinValue and the disposition date is cleared below.
                                datebase = ObjGed.ObtenirBaseDateDisposition(params)
                            End If
                        Else
                            'dans ce cas datedisposition=date de transfert definit
                            'dans ObjGED.calculerDateTransfert
                            datebase = Me.DateTransfert
                        End If
                    Else
                        datebase = Me.DateTransfert
                    End If


                Else
                    'cas ou le delais semi actif prend appui sur la date de transfert
                    datebase = Me.DateTransfert
                End If

                ' A missing base clears the disposition date but still returns True.
                If (datebase = Date.MinValue) Then
                    Me.DateDisposition = DateTime.MinValue
                Else

                    ' Code 3 in ANNEES puts disposition three years after the base; unlike the
                    ' transfer calculation, no general duration is added.
                    Dim duree As Integer = Integer.Parse(delaisSemiActif.Code)

                    Select Case delaisSemiActif.TypeDelais
                        Case DelaisType.ANNEES
                            Me.DateDisposition = datebase.AddYears(duree)

                        Case DelaisType.MOIS
                            Me.DateDisposition = datebase.AddMonths(duree)

                        Case DelaisType.JOURS
                            Me.DateDisposition = datebase.AddDays(duree)
                        Case Else
                            Throw New Commun.GEDException("type de delais non supporte")

                    End Select
                End If

            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps three convention flags to a case number. Code-with-plan, duration-with-calendar and
    ''' modify-periods set to True/True/False give 1, False/True/False give 2, True/False/True give
    ''' 3, and False/False/True give 4. Every other combination, or Nothing parameters, gives 0.
    ''' ObtenirClassificationPaste compares the result with AttributsClassification values.
    ''' </summary>
    Private Function GetViewDisplay(objParam As Parametres) As Integer

        If objParam IsNot Nothing Then
            Dim valideCodeClassAvecPlan As Boolean = objParam.IsClasValidCodeAvecPlan
            Dim validationDureCalendrier As Boolean = objParam.IsClasValidDureeAvecCalendrier
            Dim modifierPeriode As Boolean = objParam.IsClasModifPeriodesConservation
            If (valideCodeClassAvecPlan = True) Then
                If (validationDureCalendrier = True) Then
                    If (modifierPeriode = False) Then
                        Return 1
                    End If
                End If
            End If
            If (valideCodeClassAvecPlan = False) Then
                If (validationDureCalendrier = True) Then
                    If (modifierPeriode = False) Then
                        Return 2
                    End If

                End If
            End If
            If (valideCodeClassAvecPlan = True) Then
                If (validationDureCalendrier = False) Then
                    If (modifierPeriode = True) Then
                        Return 3
                    End If

                End If
            End If
            If (valideCodeClassAvecPlan = False) Then
                If (validationDureCalendrier = False) Then
                    If (modifierPeriode = True) Then
                        Return 4
                    End If

                End If
            End If
        End If
        'Case 1 Et 2 : La validation classification qui prends en compte le calendrier, La modification du calendrier est interdit, La log utilise la règle et les codes classif. Sans Calendrier
        'Case 3 et 4: La validation classification qui prends en compte le calendrier, La modification du calendrier est permit, La log utilise la règle et les codes classif. Avec Calendrier
        Return 0
    End Function


    ''' <summary>
    ''' Starts True. GetCalendrier and a successful insert set it False, and Save reads it to choose
    ''' between insert and update.
    ''' </summary>
    Dim m_isNew As Boolean = True

    Dim m_idConvention As Long = 0

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Disposes the two owned sub-objects when present. If either property was set to an instance
    ''' shared with another calendar, this releases it for that owner as well.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If (m_codeClassification IsNot Nothing) Then m_codeClassification.Dispose()
        If (m_regleConservation IsNot Nothing) Then m_regleConservation.Dispose()

        'indique au ramasse-miettes ne pas appeler la méthode finalize de cet objet
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "FetchCalendrierListSelonCodeClassList"

    ''' <summary>
    ''' Resolves the DAL inline in the same way as GetDAL and passes the state filter through to the
    ''' DAL as a string.
    ''' </summary>
    Public Shared Function FetchCalendrierListSelonCodeClassList(ByVal IDCodeClass As Long, etat As String, ByVal session As Commun.DAL.DALSession) As CalendrierList
        Dim Objdal As ICalendrierDAL = CType(DALFactory.GetDAL(session, "Calendrier"), ICalendrierDAL)
        Return Objdal.FetchCalendrierListSelonCodeClassList(IDCodeClass, etat)
    End Function

    ''' <summary>
    ''' Same pattern, filtering by both the classification code ID and the rule ID.
    ''' </summary>
    Public Shared Function FetchCalendrierListSelonCodeClassRegleList(ByVal IDCodeClass As Long, IDRegle As Long, ByVal session As Commun.DAL.DALSession) As CalendrierList
        Dim Objdal As ICalendrierDAL = CType(DALFactory.GetDAL(session, "Calendrier"), ICalendrierDAL)
        Return Objdal.FetchCalendrierListSelonCodeClassRegleList(IDCodeClass, IDRegle)
    End Function

#End Region

End Class
