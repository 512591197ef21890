' Holds one flattened row of report data about physical files, documents, tasks and
' correspondence, and provides shared query functions that each return a list of such rows. Every
' shared function passes its arguments unchanged to the data-access object that GetDAL gets from
' the common DAL factory under the entity's name. Most properties are plain auto-properties that
' default to empty text, zero or Nothing. Support is the exception: its setter takes a retention
' rule ID and uses OSession, TypeExemplaire and Etat to look up the rule and store a
' comma-separated list of up to three support codes, so those three must be assigned before
' Support. Several read-only properties turn nullable dates into yyyy-MM-dd text.
Option Strict On
Option Explicit On

''' <summary>
''' Inherits GEDObjet, whose MarkDirty is called only by the DateMinOuverture and DateMaxFermeture
''' setters; no other member here touches the dirty state.
''' </summary>
Public Class DossierPhysiqueReportEntity
    Inherits GEDObjet
#Region " Fields "
    ''' <summary>
    ''' Session behind OSession; the Support setter needs it to load the retention rule and its
    ''' supports, and does nothing at all while it is Nothing.
    ''' </summary>
    Private m_osession As Commun.DAL.DALSession
    ''' <summary>
    ''' Resolved support codes returned by Support; starts empty and changes only when the Support
    ''' setter runs with a session and a value that differs from what is stored.
    ''' </summary>
    Private m_support As String = String.Empty
    ''' <summary>
    ''' Backing value for CC; stays Nothing until CC is assigned, after which it holds either empty
    ''' text or the literal CC.
    ''' </summary>
    Private m_cc As String
    ''' <summary>
    ''' Backing values for DateMinOuverture and DateMaxFermeture, kept apart so their setters can
    ''' compare the old and new values before flagging the object dirty.
    ''' </summary>
    Private m_DateMinOuverture As Date?
    Private m_DateMaxFermeture As Date?
#End Region

#Region " Properties "
    ''' <summary>
    ''' String auto-properties default to String.Empty, so a string field that is never assigned
    ''' reads as empty text rather than Nothing.
    ''' </summary>
    Public Property AdresseConservation As String = String.Empty
    Public Property AffichageNbrChemiseA As String = String.Empty
    Public Property AffichageNbrChemiseDe As String = String.Empty
    Public Property AffichageVolume As String = String.Empty
    Public Property AffVolume As String = String.Empty
    Public Property AnneeFinanciere As String = String.Empty
    Public Property CalendrierCodeClassComplet As String = String.Empty
    Public Property Classeur As String = String.Empty
    Public Property CodeClass As String = String.Empty
    Public Property CodeClassIDParent As Long = 0
    Public Property CodeRegle As String = String.Empty
    Public Property CodeUnitAdmin As String = String.Empty
    Public Property Convention As String = String.Empty
    ''' <summary>
    ''' Date fields are nullable, so an absent date is Nothing; the display properties further down
    ''' also treat 0001-01-01 as absent.
    ''' </summary>
    Public Property DateCreation As Date? = Nothing
    Public Property DateDisposition As Date? = Nothing
    Public Property DateFermeture As Date? = Nothing
    Public Property DateModification As Date? = Nothing
    Public Property DateOuverture As Date? = Nothing
    Public Property DateSuppression As Date? = Nothing
    Public Property DateTransfert As Date? = Nothing
    Public Property DelaiInactif As String = String.Empty
    Public Property DelaisConservation As String = String.Empty
    Public Property Depot As String = String.Empty
    Public Property DescriptionContenant As String = String.Empty
    Public Property DescriptionLocalisation As String = String.Empty
    Public Property DispositionLocalisation As String = String.Empty
    Public Property Etagere As String = String.Empty
    ''' <summary>
    ''' Etat is compared to the exact texts Actif and Semi-Actif by the Support setter and by
    ''' DateTransfertDisposition; any other text, including empty, falls into their last branch.
    ''' </summary>
    Public Property Etat As String = String.Empty
    Public Property Local As String = String.Empty
    Public Property Microfilm As String = String.Empty
    Public Property NoContenant As String = String.Empty
    Public Property NbrChemise As Long = 0
    Public Property NbreEtiquette As Integer = 0
    Public Property NoBoite As String = String.Empty
    Public Property NumeroSequence As String = String.Empty
    Public Property Rangee As String = String.Empty
    Public Property ReferenceLocalisation As String = String.Empty
    ''' <summary>
    ''' Input and output differ: the setter receives a retention rule ID as text and stores the
    ''' support codes that rule lists for the copy type and state, while the getter returns those
    ''' codes. Example: with a session set, TypeExemplaire P, Etat Actif and a rule whose primary
    ''' active supports 1 and 2 load with codes A and B while support 3's ID is 0, the stored value
    ''' becomes A, B.
    ''' </summary>
    Public Property Support As String
        Set(ByVal value As String)
            ' The early exit compares the incoming text with the stored code list, not with a
            ' previous rule ID, so it fires only when the two texts happen to match, such as an
            ' empty or Nothing value while nothing has been resolved yet; VB treats Nothing and
            ' empty text as equal in this comparison.
            If value = Me.m_support Then Exit Property

            ' The three Support objects start as new instances, so a slot whose ID is zero or
            ' negative still has an object whose Code the combining step can read.
            Dim ORegle As New RegleConservation
            Dim OSupport1 As New Support
            Dim OSupport2 As New Support
            Dim OSupport3 As New Support

            ' Parses the value only to test it; any text that CLng cannot convert, such as ABC or
            ' empty text, makes the catch replace it with 0, so the later conversions cannot
            ' throw.
            Try
                Dim valeurTest As Long = CLng(value)
            Catch ex As Exception
                ' Replacing the value with 0 means an unparsable value is looked up as rule 0
                ' rather than raising an error to the caller.
                value = "0"
            End Try

            ' Without a session no lookup happens and m_support keeps its previous value, so
            ' callers must assign OSession before Support.
            If Not Me.OSession Is Nothing Then

                ' Normalises zero or Nothing to the text 0; because Or does not short-circuit,
                ' CLng runs first, and it cannot fail here only because the try block above
                ' already ensured a convertible value.
                If CLng(value) = 0 Or value = Nothing Then value = CStr(0)

                ' Loads the retention rule whose ID is the numeric value; the branches below read
                ' ExemplairePrimaire or ExemplaireSecondaire from whatever this call returns.
                ORegle = RegleConservation.GetRegleConservation(CLng(value), Me.OSession)

                ' TypeExemplaire selects which copy of the rule to read: P for the primary copy, S
                ' for the secondary copy; any other value loads no supports, so all three slots
                ' stay new instances.
                If Me.TypeExemplaire = "P" Then

                    ' Within the chosen copy, Etat selects one set of three support IDs: the
                    ' active set, the semi-active set, or the inactive set for every other state.
                    If Me.Etat = "Actif" Then

                        ' Each slot is loaded only when its ID is positive; a zero ID leaves the
                        ' new instance created above, so the combining step sees whatever Code a
                        ' new Support carries for that slot.
                        If ORegle.ExemplairePrimaire.IDSupportActif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportActif1)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportActif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportActif2)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportActif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportActif3)
                        End If

                    ElseIf Me.Etat = "Semi-Actif" Then

                        ' Same slot-by-slot loading as the active branch, reading the semi-active
                        ' IDs of the primary copy.
                        If ORegle.ExemplairePrimaire.IDSupportSemiActif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportSemiActif1)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportSemiActif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportSemiActif2)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportSemiActif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportSemiActif3)
                        End If

                    Else

                        ' Reached for any Etat other than Actif and Semi-Actif, including empty
                        ' text, and reads the inactive IDs of the primary copy.
                        If ORegle.ExemplairePrimaire.IDSupportInactif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportInactif1)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportInactif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportInactif2)
                        End If

                        If ORegle.ExemplairePrimaire.IDSupportInactif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplairePrimaire.IDSupportInactif3)
                        End If

                    End If

                ElseIf Me.TypeExemplaire = "S" Then

                    ' Mirrors the primary-copy logic above, but reads every ID from
                    ' ExemplaireSecondaire.
                    If Me.Etat = "Actif" Then

                        If ORegle.ExemplaireSecondaire.IDSupportActif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportActif1)
                        End If

                        If ORegle.ExemplaireSecondaire.IDSupportActif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportActif2)
                        End If
                        If ORegle.ExemplaireSecondaire.IDSupportActif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportActif3)
                        End If

                    ElseIf Me.Etat = "Semi-Actif" Then

                        If ORegle.ExemplaireSecondaire.IDSupportSemiActif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportSemiActif1)
                        End If

                        If ORegle.ExemplaireSecondaire.IDSupportSemiActif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportSemiActif2)
                        End If
                        If ORegle.ExemplaireSecondaire.IDSupportSemiActif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportSemiActif3)
                        End If

                    Else

                        ' Inactive set of the secondary copy, again used for every Etat other than
                        ' the two named states.
                        If ORegle.ExemplaireSecondaire.IDSupportInactif1 > 0 Then
                            OSupport1 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportInactif1)
                        End If

                        If ORegle.ExemplaireSecondaire.IDSupportInactif2 > 0 Then
                            OSupport2 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportInactif2)
                        End If

                        If ORegle.ExemplaireSecondaire.IDSupportInactif3 > 0 Then
                            OSupport3 = GED.Support.GetSupport(Me.OSession, ORegle.ExemplaireSecondaire.IDSupportInactif3)
                        End If

                    End If

                End If

                ' Combines the three codes. When slots 2 and 3 both have a Nothing code, support
                ' 1's code is stored as it is, without trimming. Otherwise GetStringSupportsCodes
                ' builds the list, and empty text is passed in place of a Nothing code so that its
                ' Trim calls never receive Nothing.
                If OSupport2.Code Is Nothing And OSupport3.Code Is Nothing Then
                    Me.m_support = OSupport1.Code
                ElseIf OSupport2.Code IsNot Nothing And OSupport3.Code Is Nothing Then
                    ' Example: codes PAP and MIC, with slot 3 having no code, give PAP, MIC.
                    Me.m_support = GetStringSupportsCodes(OSupport1.Code, OSupport2.Code, "")
                ElseIf OSupport2.Code Is Nothing And OSupport3.Code IsNot Nothing Then
                    ' Keeps the order 1 then 3 when slot 2 has no code; codes PAP and NUM give
                    ' PAP, NUM.
                    Me.m_support = GetStringSupportsCodes(OSupport1.Code, "", OSupport3.Code)
                Else
                    ' All three codes are non-Nothing here, for example PAP, MIC, NUM; a blank
                    ' code 2 or 3 is dropped by GetStringSupportsCodes rather than producing a
                    ' doubled separator.
                    Me.m_support = GetStringSupportsCodes(OSupport1.Code, OSupport2.Code, OSupport3.Code)
                End If
            End If

        End Set

        Get
            ' Returns the last resolved codes, not the rule ID that was assigned; reads empty
            ' until a resolution has run.
            Return Me.m_support
        End Get
    End Property

    Public Property Tablette As String = String.Empty
    Public Property Tiroir As String = String.Empty
    Public Property TitreCodeClass As String = String.Empty
    ''' <summary>
    ''' Read by the Support setter, so it must hold P or S before Support is assigned for any codes
    ''' to be found.
    ''' </summary>
    Public Property TypeExemplaire As String = String.Empty
    Public Property UniteAdm_Description As String = String.Empty
    Public Property Volume As Long = 0

    ''' <summary>
    ''' Formats the opening date as yyyy-MM-dd and returns empty text both for no value and for the
    ''' minimum date 0001-01-01, which is treated as unset; for example, 2015-03-07 14:30 gives
    ''' 2015-03-07 because the time part is dropped.
    ''' </summary>
    Public ReadOnly Property DateOuvertureDisplay As String
        Get
            If Not Me.DateOuverture.HasValue Then
                Return String.Empty
            Else
                If Me.DateOuverture.Value.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    Return String.Empty
                Else
                    Return Me.DateOuverture.Value.ToString("yyyy-MM-dd")
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as DateOuvertureDisplay, applied to DateFermeture.
    ''' </summary>
    Public ReadOnly Property DateFermetureDisplay As String
        Get
            If Not Me.DateFermeture.HasValue Then
                Return String.Empty
            Else
                If Me.DateFermeture.Value.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    Return String.Empty
                Else
                    Return Me.DateFermeture.Value.ToString("yyyy-MM-dd")
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Chooses the date shown for transfer or disposition: a Semi-Actif record returns
    ''' DateDisposition and every other state returns DateTransfert; the value is passed through
    ''' unformatted and may be Nothing.
    ''' </summary>
    Public ReadOnly Property DateTransfertDisposition As Date?
        Get
            If Me.Etat = "Semi-Actif" Then
                Return Me.DateDisposition
            Else
                Return Me.DateTransfert
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same empty-or-yyyy-MM-dd rule for DateTransfert; unlike DateTransfertDisposition, it ignores
    ''' Etat.
    ''' </summary>
    Public ReadOnly Property DateTransfertDisplay As String
        Get
            If Not Me.DateTransfert.HasValue Then
                Return String.Empty
            Else
                If Me.DateTransfert.Value.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    Return String.Empty
                Else
                    Return Me.DateTransfert.Value.ToString("yyyy-MM-dd")
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule for DateDisposition, regardless of Etat.
    ''' </summary>
    Public ReadOnly Property DateDispositionDisplay As String
        Get
            If Not Me.DateDisposition.HasValue Then
                Return String.Empty
            Else
                If Me.DateDisposition.Value.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    Return String.Empty
                Else
                    Return Me.DateDisposition.Value.ToString("yyyy-MM-dd")
                End If
            End If
        End Get
    End Property

    Public Property Cote As String = String.Empty
    Public Property Auteur As String = String.Empty
    Public Property Remarques As String = String.Empty
    Public Property Avis As String = String.Empty
    Public Property Descripteur As String = String.Empty
    Public Property Idendificateur As String = String.Empty
    Public Property DateDeliberation As Date? = Nothing

    Public Property AdrBiblio As String = String.Empty
    Public Property AnneeAcquisPubli As String = String.Empty
    Public Property CheminObjet As String = String.Empty
    Public Property TitreObjet As String = String.Empty
    Public Property DescriptionDocumentPhysique As String = String.Empty
    Public Property ConfidentialityDescriptionDossierPhysique As String = String.Empty
    Public Property ConfidentialityDescriptionDocumentPhysique As String = String.Empty
    Public Property IdDossierPhysique As Long = 0
    Public Property IdDocumentPhysique As Long = 0
    Public Property TitreMeta As String = String.Empty
    Public Property ValeurMeta As String = String.Empty

    ''' <summary>
    ''' Paired fields such as DateTransmissionPrinc and DateTransmission are independent properties;
    ''' nothing in this class copies one into the other.
    ''' </summary>
    Public Property TitreSuivi As String = String.Empty
    Public Property DescriptionTache As String = String.Empty
    Public Property IdTachePrinc As Long = 0
    Public Property IdTache As Long = 0
    Public Property RangTache As Long = 0
    Public Property IdTypeTache As Long = 0
    Public Property IdAuteur As Long = 0
    Public Property DateTransmissionPrinc As Date? = Nothing
    Public Property DateTransmission As Date? = Nothing
    Public Property DateEcheanceRefPrinc As Date? = Nothing
    Public Property DateEcheanceRef As Date? = Nothing
    Public Property DateReportPrinc As Date? = Nothing
    Public Property DateReport As Date? = Nothing
    Public Property DateCompleteePrinc As Date? = Nothing
    Public Property DateCompletee As Date? = Nothing
    Public Property RemarquesTachePrinc As String = String.Empty
    Public Property RemarquesTache As String = String.Empty
    Public Property TypeTache As String = String.Empty
    Public Property NomDe As String = String.Empty
    Public Property PrenomDe As String = String.Empty
    Public Property NomA As String = String.Empty
    Public Property PrenomA As String = String.Empty
    Public Property UAUsagerDe As String = String.Empty
    Public Property UAUsagerA As String = String.Empty
    Public Property FonctionDe As String = String.Empty
    Public Property FonctionA As String = String.Empty
    ''' <summary>
    ''' IdRegle is independent of Support; assigning it does not trigger the rule lookup that the
    ''' Support setter performs.
    ''' </summary>
    Public Property IdRegle As Long = 0


    Public Property IndexSpecialiseELVILIA As String = String.Empty
    Public Property DateReception As Date? = Nothing
    Public Property DestinataireELVILIA As String = String.Empty
    Public Property RepondantELVILIA As String = String.Empty
    Public Property SignataireELVILIA As String = String.Empty
    Public Property CodeSuiviELVILIA As String = String.Empty
    Public Property SuiviDateEcheance As Date? = Nothing
    Public Property SuiviDateCompletee As Date? = Nothing
    Public Property Organisme As String = String.Empty
    Public Property NomAuteur As String = String.Empty
    Public Property Titredefonction As String = String.Empty
    Public Property DateTransmis As Date? = Nothing
    Public Property TransmisDe As String = String.Empty
    Public Property TransmisA As String = String.Empty
    Public Property Remarque As String = String.Empty
    Public Property DateDocument As Date? = Nothing
    Public Property MemoDocument As String = String.Empty
    Public Property ModeReceptionELVILIA As String = String.Empty
    Public Property Appelation As String = String.Empty
    Public Property RemarqueSuivi As String = String.Empty
    Public Property ModeTransmissionELVILIA As String = String.Empty
    Public Property DossierBSM As String = String.Empty
    Public Property SyGID_SC As String = String.Empty
    Public Property Adresse As String = String.Empty
    Public Property Ville As String = String.Empty
    Public Property Province As String = String.Empty
    Public Property CodePostal As String = String.Empty
    Public Property Pays As String = String.Empty
    Public Property Telephone As String = String.Empty
    Public Property Telecopieur As String = String.Empty
    Public Property Courriel As String = String.Empty
    Public Property Langue As String = String.Empty
    Public Property LangueCorr As String = String.Empty
    Public Property EvenementELVILIA As String = String.Empty
    Public Property CodeGeographique As String = String.Empty
    Public Property TypeObjet As Integer = 0
    Public Property UsagerDeA As String = String.Empty

    ''' <summary>
    ''' Works as a flag converter: assigning 0 stores empty text, and any other value, including
    ''' Nothing or empty text, stores CC, so the getter never returns the assigned value itself.
    ''' Example: setting 3 and then reading gives CC.
    ''' </summary>
    Public Property CC As String

        Get
            Return Me.m_cc
        End Get
        Set(value As String)
            If (value = "0") Then
                Me.m_cc = ""
            Else
                Me.m_cc = "CC"
            End If
        End Set
    End Property

    ''' <summary>
    ''' SyGIDSC and SyGID_SC are separate properties with separate storage; setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property SyGIDSC() As String = String.Empty
    Public Property TitreTache() As String = String.Empty
    Public Property IdTacheParent As Long = 0

    Public Property IdTacheTri As Long = 0
    Public Property LLevel As Long = 0
    Public Property NbrDossiersPhysiques As Long = 0
    ''' <summary>
    ''' Assigns the value and calls MarkDirty(True) whenever either the new or the old value holds a
    ''' date. Clearing a set date therefore still marks the object dirty, writing Nothing over
    ''' Nothing does neither, and assigning the same date again still marks it dirty.
    ''' </summary>
    Public Property DateMinOuverture As Date?
        Set(ByVal value As Date?)
            If value.HasValue OrElse Me.m_DateMinOuverture.HasValue Then
                Me.m_DateMinOuverture = value
                MarkDirty(True)
            End If
        End Set
        Get
            Return Me.m_DateMinOuverture
        End Get
    End Property

    ''' <summary>
    ''' Same dirty-tracking rule as DateMinOuverture, applied to DateMaxFermeture.
    ''' </summary>
    Public Property DateMaxFermeture As Date?
        Set(ByVal value As Date?)
            If value.HasValue OrElse Me.m_DateMaxFermeture.HasValue Then
                Me.m_DateMaxFermeture = value
                MarkDirty(True)
            End If
        End Set
        Get
            Return Me.m_DateMaxFermeture
        End Get
    End Property
    Public Property PrintBox As String = String.Empty
    Public Property PrintDepot As String = String.Empty

    ''' <summary>
    ''' Twenty generic value slots, MetaValeur1 to MetaValeur20, defaulting to empty text; nothing
    ''' in this class reads or sets them.
    ''' </summary>
    Public Property MetaValeur1 As String = String.Empty
    Public Property MetaValeur2 As String = String.Empty
    Public Property MetaValeur3 As String = String.Empty
    Public Property MetaValeur4 As String = String.Empty
    Public Property MetaValeur5 As String = String.Empty
    Public Property MetaValeur6 As String = String.Empty
    Public Property MetaValeur7 As String = String.Empty
    Public Property MetaValeur8 As String = String.Empty
    Public Property MetaValeur9 As String = String.Empty
    Public Property MetaValeur10 As String = String.Empty
    Public Property MetaValeur11 As String = String.Empty
    Public Property MetaValeur12 As String = String.Empty
    Public Property MetaValeur13 As String = String.Empty
    Public Property MetaValeur14 As String = String.Empty
    Public Property MetaValeur15 As String = String.Empty
    Public Property MetaValeur16 As String = String.Empty
    Public Property MetaValeur17 As String = String.Empty
    Public Property MetaValeur18 As String = String.Empty
    Public Property MetaValeur19 As String = String.Empty
    Public Property MetaValeur20 As String = String.Empty

    ''' <summary>
    ''' Plain pass-through to m_osession with no side effects; assigning it does not rerun the
    ''' Support resolution, so set it before Support rather than after.
    ''' </summary>
    Public Property OSession() As Commun.DAL.DALSession
        Get
            Return Me.m_osession
        End Get
        Set(ByVal value As Commun.DAL.DALSession)
            Me.m_osession = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing in this class reads Params; GetBordereauTransfertCDSA takes its own Parametres
    ''' argument instead.
    ''' </summary>
    Public Property Params As DAL.Parametres
    Public Property DateDe As Date? = Nothing
    Public Property DateA As Date? = Nothing
    Public Property ModeDisposition As String = String.Empty
    Public Property PeriodeSA As String = String.Empty
    Public Property CodeRegleDisposition As String = String.Empty

    ''' <summary>
    ''' GetCorrespondances and GetAvisRelance take their own taskNumberActivate argument and do not
    ''' read TaskNumberActivate or the task number properties.
    ''' </summary>
    Public Property TaskNumber As Long = 0
    Public Property GroupTaskNumber As Long = 0
    Public Property TaskNumberActivate As Boolean = False
#End Region

#Region " Methods "
    '*************************************************************************************************
    '   Nom          : GetDossierPhysiqueListeRapport  
    '   Description  : Méthode qui renvoie la liste des dossiers physiques 
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                            idConvention (unique ID) 
    '                            typeRapport (type: PRD,PRF,SRD,SRF,SRP) 
    '                            de (Du code class) 
    '                            a (Au code class) 
    '                            seqDe (De la séquence) 
    '                            seqA (A la séquence) 
    '                            etat (Array contenant les différents valeurs possible pour le support) 
    '                            exemplaire (Type d'exemplaire)              P-Primaire, S-Secondaire 
    '                            dateOuvDe (Date d'ouverture de)  
    '                            dateOuvA (Date d'ouverture à) 
    '                            unitAdmList (Liste des unités administratives) 
    '                            tri (Type de tri à appliquer) 
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetDossierPhysiqueListeRapport(ByVal oSession As Commun.DAL.DALSession, _
                                    ByVal idConvention As Long, _
                                    ByVal typeRapport As String, _
                                    ByVal de As String, _
                                    ByVal a As String, _
                                    ByVal seqDe As String, _
                                    ByVal seqA As String, _
                                    ByVal etat() As String, _
                                    ByVal exemplaire As String, _
                                    ByVal dateOuvDe As Date, _
                                    ByVal dateOuvA As Date, _
                                    ByVal unitAdmList As List(Of Long), _
                                    ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)
        ' Passes every filter unchanged to the data-access implementation; no validation or
        ' defaulting of the ranges happens here, so an empty or inverted range is left entirely to
        ' the data layer.
        Return GetDAL(oSession).GetDossierPhysiqueListeRapport(oSession, idConvention, typeRapport, de, a, seqDe, seqA, etat, exemplaire, dateOuvDe, dateOuvA, unitAdmList, tri)
    End Function

    ''' <summary>
    ''' Passes code, sequence, creation-date and modification-date ranges, display options, label
    ''' position, unit list, selections, choice, year, states and sort column to the data layer in
    ''' this same order.
    ''' </summary>
    Public Shared Function GetDossierPhysiqueLabel(ByVal oSession As Commun.DAL.DALSession, _
                            ByVal idConvention As Long, _
                            ByVal deCode As String, _
                            ByVal aCode As String, _
                            ByVal seqDe As String, _
                            ByVal seqA As String, _
                            ByVal dateCreationDe As Date, _
                            ByVal dateCreationA As Date, _
                            ByVal dateModificationDe As Date, _
                            ByVal dateModificationA As Date, _
                            ByVal affVolume As String, _
                            ByVal affTitrePlan As String, _
                            ByVal affTitrePlanNiv1 As String, _
                            ByVal affTitrePlanNiv2 As String, _
                            ByVal LabelPosition As Integer, _
                            ByVal unitAdmList As List(Of Long), _
                            ByVal selectionMult As List(Of String), _
                            ByVal Choix As String, _
                            ByVal AnneeDossierRepetitif As Integer, _
                                  ByVal etat() As String, _
                                  ByVal sortColumn As String) As List(Of DossierPhysiqueReportEntity)
        ' Arguments are positional, and several neighbouring parameters share the String or Date
        ' type, so a swapped pair would still compile; keep this call's order exactly in step with
        ' the interface.
        Return GetDAL(oSession).GetDossierPhysiqueLabel(oSession, idConvention, deCode, aCode, seqDe, seqA, dateCreationDe, dateCreationA, dateModificationDe, dateModificationA, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, LabelPosition, unitAdmList, selectionMult, Choix, AnneeDossierRepetitif, etat, sortColumn)
    End Function


    '*************************************************************************************************
    '   Nom          : GetDossierPhysiqueLabelBinder  
    '   Description  : Méthode qui renvoie la liste des dossiers physiques étiquettés avec le récapitulatif 
    '   Paramètres   : [IN]    :  oSession (Objet DALSession)
    '                             idConvention (les dossiers seront pour la convention d'ID = idConvention) 
    '                             deCode (Du code class) 
    '                             aCode (A code class) 
    '                             seqDe (De la séquence) 
    '                             seqA (Au numéro de séquence) 
    '                             affVolume (O / N) 
    '                             unitAdmList (Liste de l'id des unités administratives) 
    '                             selectionMult (Liste des critères secondaires de plan de classification)
    '                             Choix (Choix de la méthode de tri)
    '                             etat (Array contenant les différents valeurs possible pour le support) 
    '                             LabelPosition (position de l'étiquette dans la page)
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetDossierPhysiqueLabelBinder(ByVal oSession As Commun.DAL.DALSession, _
                            ByVal idConvention As Long, _
                            ByVal deCode As String, _
                            ByVal aCode As String, _
                            ByVal seqDe As String, _
                            ByVal seqA As String, _
                            ByVal affVolume As String, _
                            ByVal unitAdmList As List(Of Long), _
                            ByVal selectionMult As List(Of String), _
                            ByVal Choix As String, _
                            ByVal etat() As String, _
                            ByVal LabelPosition As Integer) As List(Of DossierPhysiqueReportEntity)
        ' GetDAL is called again for each request, and this class keeps no reference to the
        ' data-access object between calls.
        Return GetDAL(oSession).GetDossierPhysiqueLabelBinder(oSession, idConvention, deCode, aCode, seqDe, seqA, affVolume, unitAdmList, selectionMult, Choix, etat, LabelPosition)
    End Function


    ''' <summary>
    ''' Resolves the data-access implementation through the common factory with the fixed key
    ''' DossierPhysiqueReportEntity; CType throws InvalidCastException if the returned object does
    ''' not implement IDossierPhysiqueReportEntityDAL, so every shared function fails at this step
    ''' rather than later.
    ''' </summary>
    Private Shared Function GetDAL(ByVal session As Commun.DAL.DALSession) As DAL.IDossierPhysiqueReportEntityDAL
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "DossierPhysiqueReportEntity"), DAL.IDossierPhysiqueReportEntityDAL)
    End Function

    '*************************************************************************************************
    '   Nom          : GetStringSupportsCodes  
    '   Description  : Méthode qui renvoie les support séparés par ,
    '   Paramètres   : [IN]    : code1 (code du premier support)
    '                            code2 (code du deuxième support) 
    '                            code3 (code du troisième support) 
    '                            
    '   Retours      : String: chaîne de caractère contenant les différent support séparés par ,
    '*************************************************************************************************

    Private Function GetStringSupportsCodes(ByVal code1 As String, ByVal code2 As String, ByVal code3 As String) As String
        ' Code 1 is appended as given, without trimming or checking, while codes 2 and 3 are
        ' trimmed and appended after a comma and space only when not blank. Example: A, a blank
        ' string and " C " give A, C. Callers must pass non-Nothing code2 and code3, which the
        ' Support setter ensures by substituting empty text.
        Dim strSupportCode As New System.Text.StringBuilder
        strSupportCode.Append(code1)
        ' Skipped when blank, so a missing middle support does not leave an empty entry between
        ' separators.
        If code2.Trim <> String.Empty Then
            strSupportCode.Append(", " + code2.Trim)
        End If
        If code3.Trim <> String.Empty Then
            strSupportCode.Append(", " + code3.Trim)
        End If
        Return strSupportCode.ToString
    End Function

    '*************************************************************************************************
    '   Nom          : GetDossiersIconographiques  
    '   Description  : Méthode qui renvoie une liste de dossiers Iconographiques 
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                            idConvention (unique ID) 
    '                            deCote (Code-cote de) 
    '                            aCote (Code-cote à) 
    '                            unitAdmList (Liste des unités administratives) 
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetDossiersIconographiques(ByVal oSession As Commun.DAL.DALSession, _
                                    ByVal idConvention As Long, _
                                    ByVal deCote As String, _
                                    ByVal aCote As String, _
                                    ByVal unitAdmList As List(Of Long)) As List(Of DossierPhysiqueReportEntity)
        ' Passes the convention, the cote range and the unit list unchanged.
        Return GetDAL(oSession).GetDossiersIconographiques(oSession, idConvention, deCote, aCote, unitAdmList)
    End Function

    '*************************************************************************************************
    '   Nom          : GetDossiersDeliberationProcesVerbaux  
    '   Description  : Méthode qui renvoie une liste de dossiers de délibérations et procès-verbaux 
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                            idConvention (unique ID) 
    '                            deUA (Unité administrative de) 
    '                            aUA  (Unité administrative à) 
    '                            deCote (Code-cote de) 
    '                            aCote (Code-cote à) 
    '                            deAvis (avis de) 
    '                            aAvis (avis à) 
    '                            deDescripteur (Descripteur de) 
    '                            aDescripteur (Descripteur à) 
    '                            deDateDeliberation (date déliberation de) 
    '                            aDateDeliberation (date déliberation à) 
    '                            deIdentificateur (identificateur de) 
    '                            aIdentificateur (identificateur à) 
    '                            tri (tri de l'unité administrative) 
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetDossiersDeliberationProcesVerbaux(ByVal oSession As Commun.DAL.DALSession, _
                                    ByVal idConvention As Long, _
                                    ByVal deUA As String, _
                                    ByVal aUA As String, _
                                    ByVal deCote As String, _
                                    ByVal aCote As String, _
                                    ByVal deAvis As String, _
                                    ByVal aAvis As String, _
                                    ByVal deDescripteur As String, _
                                    ByVal aDescripteur As String, _
                                    ByVal deDateDeliberation As String, _
                                    ByVal aDateDeliberation As String, _
                                    ByVal deIdentificateur As String, _
                                    ByVal aIdentificateur As String, _
                                    ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)
        ' The deliberation date bounds are strings here, unlike the Date ranges of the other
        ' functions, so any parsing or format rules belong to the data layer.
        Return GetDAL(oSession).GetDossiersDeliberationProcesVerbaux(oSession, idConvention, deUA, aUA, deCote, aCote, deAvis, aAvis, deDescripteur, aDescripteur, deDateDeliberation, aDateDeliberation, deIdentificateur, aIdentificateur, tri)
    End Function

    '*************************************************************************************************
    '   Nom          : GetReferencesBibliographiques  
    '   Description  : Méthode qui renvoie une liste de références bibliographiques 
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                            idConvention (unique ID) 
    '                            typeTRI : 0 pour Titre et 1 pour auteur 
    '                            deAuteur (Auteur de) 
    '                            aAuteur  (Auteur à) 
    '                            DeTitre (Titre de)
    '                            ATitre (Titre à)
    '                            DeAdrBiblio (Adr biblio de)
    '                            AAdrBiblio (Adr biblio à)
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetReferencesBibliographiques(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal typeTri As Long, ByVal deAuteur As String, ByVal aAuteur As String, ByVal DeTitre As String, ByVal ATitre As String, ByVal DeAdrBiblio As String, ByVal AAdrBiblio As String) As List(Of DossierPhysiqueReportEntity)
        ' typeTri is passed through as given; this layer checks only the type, so values other
        ' than 0 and 1 reach the data layer unchanged.
        Return GetDAL(oSession).GetReferencesBibliographiques(oSession, idConvention, typeTri, deAuteur, aAuteur, DeTitre, ATitre, DeAdrBiblio, AAdrBiblio)
    End Function

    '*************************************************************************************************
    '   Nom          : GetDossiersCatalographiques  
    '   Description  : Méthode qui renvoie une liste de dossiers catalographiques 
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                            idConvention (unique ID) 
    '                            typeTri (type de tri)
    '                            DeTitre (Titre de)
    '                            ATitre (Titre à)
    '                            DeAuteur (Auteur de) 
    '                            AAuteur  (Auteur à) 
    '                            DeAnAcquisPubli (Année d'acquisition/publication de)
    '                            AAnAcquisPubli (Année d'acquisition/publication à)
    '                            DeCote (Code-cote de)
    '                            ACote (Code-cote à)
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetDossiersCatalographiques(ByVal oSession As Commun.DAL.DALSession, _
                                    ByVal idConvention As Long, _
                                    ByVal typeTri As Long, _
                                    ByVal DeTitre As String, _
                                    ByVal ATitre As String, _
                                    ByVal DeAuteur As String, _
                                    ByVal AAuteur As String, _
                                    ByVal DeAnAcquisPubli As String, _
                                    ByVal AAnAcquisPubli As String, _
                                    ByVal DeCote As String, _
                                    ByVal ACote As String) As List(Of DossierPhysiqueReportEntity)
        ' Passes the title, author, year and cote ranges; the year bounds are strings, so this
        ' layer does not check them as numbers.
        Return GetDAL(oSession).GetDossiersCatalographiques(oSession, idConvention, typeTri, DeTitre, ATitre, DeAuteur, AAuteur, DeAnAcquisPubli, AAnAcquisPubli, DeCote, ACote)
    End Function
    '*************************************************************************************************
    '   Nom          : GetCorrespondances  
    '   Description  : Méthode qui renvoie la liste de la correspondance
    '   Paramètres   : [IN]    : oSession (Objet DALSession) 
    '                          : TraitementParGestionTaches (Boolean) 
    '                            idConvention (unique ID) 
    '                            deTitre (de Titre) 
    '                            aTitre (à Titre) 
    '                            deCodeClass (de Code class) 
    '                            aCodeClass (à Code class) 
    '                            deSeq (de séquence)
    '                            aSeq (à Séquence)
    '   Retours      : List(of DossierPhysiqueReportEntity) - Liste d'objets de type DossierPhysiqueReportEntity 
    '*************************************************************************************************
    Public Shared Function GetCorrespondances(ByVal oSession As Commun.DAL.DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal idConvention As Long, ByVal deTitre As String, ByVal aTitre As String, ByVal deCodeClass As String, ByVal aCodeClass As String, ByVal deSeq As String, ByVal aSeq As String, ByVal etat() As String, ByVal exemplaire As String, ByVal unitAdmList As List(Of Long), ByVal tri As Long, taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity)
        ' Besides the parameters listed above, IdsTaches, etat, exemplaire, unitAdmList, tri and
        ' taskNumberActivate are also passed on. TraitementParGestionTaches and IdsTaches travel
        ' together, and this layer does not check whether the list is empty when the flag is set.
        Return GetDAL(oSession).GetCorrespondances(oSession, TraitementParGestionTaches, IdsTaches, idConvention, deTitre, aTitre, deCodeClass, aCodeClass, deSeq, aSeq, etat, exemplaire, unitAdmList, tri, taskNumberActivate)
    End Function

    Public Shared Function GetAvisRelance(ByVal oSession As Commun.DAL.DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal idconvention As Long, ByVal typeUsager As String, ByVal IdUsager As Long, ByVal IdUsagerFonction As Long, ByVal typeTache As String, ByVal dateDe As DateTime, ByVal dateA As DateTime, ByVal idUniteAdm As Long, taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity)
        ' Passes the task selection, user, user function, task type, date range, unit and
        ' task-number flag unchanged; dateDe and dateA are non-nullable DateTime values, so
        ' callers must always supply both bounds.
        Return GetDAL(oSession).GetAvisRelance(oSession, TraitementParGestionTaches, IdsTaches, idconvention, typeUsager, IdUsager, IdUsagerFonction, typeTache, dateDe, dateA, idUniteAdm, taskNumberActivate)
    End Function
    Public Shared Function GetBordereauTransfertCDSA(ByVal oSession As Commun.DAL.DALSession, ByVal idconvention As Long, ByVal deNoBoite As String, ByVal aNoBoite As String, ByVal etat() As String, ByVal idUniteAdm As Long, ByVal params As DAL.Parametres) As List(Of DossierPhysiqueReportEntity)
        ' Takes a box-number range and its own Parametres argument; the Params property of this
        ' class plays no part.
        Return GetDAL(oSession).GetBordereauTransfertCDSA(oSession, idconvention, deNoBoite, aNoBoite, etat, idUniteAdm, params)
    End Function
    Public Shared Function GetNbrDossiersPhysiques(ByVal oSession As Commun.DAL.DALSession, ByVal idconvention As Long, ByVal NoBoite As String, ByVal etat() As String, ByVal idUniteAdm As Long) As List(Of DossierPhysiqueReportEntity)
        ' Takes one box number rather than a range and passes it on with the states and the unit.
        Return GetDAL(oSession).GetNbrDossiersPhysiques(oSession, idconvention, NoBoite, etat, idUniteAdm)
    End Function
    Public Shared Function GetDossierPhysiqueExportExcel(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal idList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity)
        ' Limits the export to the given IDs and sort code; an empty idList is passed through as
        ' it is.
        Return GetDAL(oSession).GetDossierPhysiqueExportExcel(oSession, idConvention, idList, tri)
    End Function
#End Region

End Class
