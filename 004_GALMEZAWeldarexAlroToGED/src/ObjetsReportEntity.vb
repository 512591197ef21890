' Holds one row of the document-management reports as a flat set of properties, and offers shared
' functions that fetch lists of such rows. Each shared function asks GetDAL for the data-access
' object registered under "ObjetsReportEntity" for the given session and passes its arguments
' through, so a usable DALSession is the only thing every call needs. GetFicheTransmission is the
' only function that reworks what the DAL returns. It walks the rows in order, looks up each
' action with Task.GetTask, and folds the rows of one task and command into a single row with up
' to five action slots. String properties store what they are given and pass it through
' AntiXSSProtectionService.DecodeHTML on every read.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.AntiXSSProtection


''' <summary>
''' Instances come back from the DAL report queries and are also built up by GetFicheTransmission. A
''' field that nothing sets keeps its start value: Nothing for most strings and dates, 0 for
''' numbers, except where an explicit initializer appears below.
''' </summary>
Public Class ObjetsReportEntity
    Inherits GEDObjet
#Region "Membres"

    ''' <summary>
    ''' Session carried with the row for callers. The shared report functions in this class take the
    ''' session as a parameter and never read this field.
    ''' </summary>
    Private m_osession As DALSession
    Private m_convention As String
    Private m_adresse As String
    Private m_appelation As String
    Private m_auteurNom As String
    Private m_auteurPrenom As String
    Private m_boite As String
    Private m_codepostal As String
    Private m_codeSuivi As String
    ''' <summary>
    ''' Starts as String.Empty rather than Nothing. m_from_, m_DescriptionOrganismePublic and
    ''' m_Localisation do the same, while the other string fields start as Nothing.
    ''' </summary>
    Private m_message As String = String.Empty
    Private m_CheminObjet As String
    Private m_confidentialityDescription As String
    Private m_courriel As String
    Private m_dateCreation As Nullable(Of DateTime)
    Private m_dateDocument As Nullable(Of DateTime)
    ''' <summary>
    ''' Starts at Date.MinValue rather than Nothing, so a row never given an email date still has
    ''' HasValue True. Code that tests for a missing date must therefore compare against
    ''' Date.MinValue. m_dueDate and m_completedDate start the same way.
    ''' </summary>
    Private m_dateEmail As Nullable(Of DateTime) = Date.MinValue
    Private m_dateOuverture As Nullable(Of DateTime)
    Private m_dateFermeture As Nullable(Of DateTime)
    Private m_dateReception As Nullable(Of DateTime)
    Private m_disposition As String
    Private m_documentJoint As String
    Private m_etat As String
    Private m_exemplaire As String
    Private m_from_ As String = String.Empty
    Private m_indexsp As String
    Private m_langue As String
    Private m_languecorr As String
    Private m_MetaId As Long
    Private m_MetaTitre As String
    Private m_MetaValeure As String
    Private m_nbrObjets As Long
    Private m_objCodeClass As String
    Private m_objCodeClassParent As String
    Private m_objCodeClassTitre As String
    Private m_objCodeClassTitreParent As String
    Private m_objDescription As String
    Private m_objDescriptionParent As String
    Private m_objExemplaire As String
    Private m_objId As Long
    Private m_objIdParent As Long
    Private m_objNoSequentiel As String
    Private m_objSequence As String
    Private m_objTitre As String
    Private m_objTitreParent As String
    Private m_objType As Long
    Private m_objTypeDescription As String
    Private m_objTypeParent As Long
    Private m_objTypeExemplaire As String
    Private m_objUA As String
    Private m_objUATitre As String
    Private m_organisme As String
    Private m_pays As String
    Private m_provenance As String
    Private m_province As String
    Private m_repondant As String
    Private m_telecopieur As String
    Private m_telephone As String
    Private m_titreMeta As String
    Private m_ville As String
    Private m_volume As Long
    ''' <summary>
    ''' Date.MinValue here is the "no due date" marker that DueDateString tests. While it holds that
    ''' value, the column prints nothing, even if a postponement date is set.
    ''' </summary>
    Private m_dueDate As Nullable(Of Date) = Date.MinValue
    Private m_completedDate As Nullable(Of Date) = Date.MinValue
    Private m_UACode As String
    Private m_UADescription As String
    ''' <summary>
    ''' One counter per object type number, as the field names state. Each starts at 0, and nothing
    ''' in this class adds them up or relates them to m_nbrObjets.
    ''' </summary>
    Private m_nbrObjetsType2 As Long
    Private m_nbrObjetsType7 As Long
    Private m_nbrObjetsType8 As Long
    Private m_nbrObjetsType11 As Long
    Private m_nbrObjetsType13 As Long
    Private m_descriptionLocalisation As String
    Private m_local As String
    Private m_rangee As String
    Private m_etagere As String
    Private m_tablette As String
    Private m_classeur As String
    Private m_tiroir As String
    Private m_microFilm As String
    Private m_reference As String
    Private m_depot As String
    Private m_noContenant As String
    Private m_descriptionContenant As String
    Private m_dossierBSM As String
    Private m_SyGID_SC As String
    Private m_nomAuteurOrganisme As String
    Private m_nomCopieConformeOrganisme As String
    Private m_destinataire As String

    Private m_TitreSuivi As String
    Private m_DescriptionSuivi As String
    Private m_IdTache As Long
    Private m_IdTacheSuivi As Long
    Private m_RangTache As Long
    Private m_IdTypeTache As Long
    Private m_IdAuteur As Long
    ''' <summary>
    ''' These task dates start explicitly as Nothing, unlike m_dateEmail, m_dueDate and
    ''' m_completedDate. HasValue stays False until something assigns them.
    ''' </summary>
    Private m_DateTransmission As Nullable(Of DateTime) = Nothing
    Private m_DateEcheanceRef As Nullable(Of DateTime) = Nothing
    Private m_DateCompletee As Nullable(Of DateTime) = Nothing

    Private m_RemarquesTache As String
    Private m_TypeTache As String
    Private m_IdTacheA As Long
    Private m_NomA As String
    Private m_PrenomA As String
    Private m_FonctionA As String
    Private m_CC As String
    Private m_IdTacheTri As Long
    Private m_IdTacheParent As Long
    Private m_TitreTache As String
    Private m_DescriptionTache As String
    Private m_LLevel As Long
    Private m_DescriptionOrganismePublic As String = String.Empty
    Private m_Localisation As String = String.Empty
    Private m_Poste As String

    ''' <summary>
    ''' Five numbered action slots, paired by number with m_AuthorActionN and
    ''' _DateTransmissionActionN. GetFicheTransmission fills slot N from the Nth action row of a
    ''' command, and getOnlyLastAction rewrites slot 1 and blanks slots 2 to 5.
    ''' </summary>
    Private m_AssignedToAction1 As String
    Private m_AssignedToAction2 As String
    Private m_AssignedToAction3 As String
    Private m_AssignedToAction4 As String
    Private m_AssignedToAction5 As String

    Private m_AuthorAction1 As String
    Private m_AuthorAction2 As String
    Private m_AuthorAction3 As String
    Private m_AuthorAction4 As String
    Private m_AuthorAction5 As String
    ''' <summary>
    ''' Only getOnlyLastAction assigns this, so only rows built for the FicheTransmission3 report
    ''' get a task title here. In every other case this class leaves it untouched.
    ''' </summary>
    Private m_TitreAction As String

    ''' <summary>
    ''' Has no initializer, so it starts as Nothing. DueDateString then falls back to the due date,
    ''' because a comparison involving Nothing is not True.
    ''' </summary>
    Private m_postPonementDate As Nullable(Of Date)
    Private m_RangCommande As Long
    Private m_RangAction As Long
    ''' <summary>
    ''' This class only stores these two values. The taskNumberActivate argument of the report
    ''' functions is a separate parameter and never reads or writes them.
    ''' </summary>
    Private _TaskNumber As Long = 0
    Private _TaskNumberActivate As Boolean = False
    ''' <summary>
    ''' These are the grouping keys in GetFicheTransmission together with IdTache. A command id of 0
    ''' or less keeps a row out of the merged output. An action id of 0 or less means no Task lookup
    ''' happens for that row.
    ''' </summary>
    Private _IdTacheCommande As Long = 0
    Private _IdTacheAction As Long = 0
    ''' <summary>
    ''' Per-slot transmission dates, copied from Task.TransmittedDate. getOnlyLastAction resets
    ''' slots 2 to 5 to Nothing.
    ''' </summary>
    Private _DateTransmissionAction1 As Nullable(Of Date)
    Private _DateTransmissionAction2 As Nullable(Of Date)
    Private _DateTransmissionAction3 As Nullable(Of Date)
    Private _DateTransmissionAction4 As Nullable(Of Date)
    Private _DateTransmissionAction5 As Nullable(Of Date)
    Private _TaskNumberCommande As Long


#End Region

#Region "Proriétés"

    ''' <summary>
    ''' Plain storage with no decoding, unlike the string properties.
    ''' </summary>
    Public Property OSession() As DALSession
        Get
            Return m_osession
        End Get
        Set(ByVal value As DALSession)
            m_osession = value
        End Set
    End Property

    ''' <summary>
    ''' Every String property follows the same pattern. The setter stores the raw value, and the
    ''' getter returns AntiXSSProtectionService.DecodeHTML of it on each read. Callers therefore
    ''' read back the decoded form, not necessarily the exact string they wrote, and the decoding is
    ''' repeated on every access.
    ''' </summary>
    Public Property Convention() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_convention)
        End Get
        Set(ByVal Value As String)
            m_convention = Value
        End Set
    End Property

    Public Property Adresse() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_adresse)
        End Get
        Set(ByVal Value As String)
            m_adresse = Value
        End Set
    End Property

    Public Property Appelation() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_appelation)
        End Get
        Set(ByVal Value As String)
            m_appelation = Value
        End Set
    End Property

    Public Property AuteurNom() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_auteurNom)
        End Get
        Set(ByVal Value As String)
            m_auteurNom = Value
        End Set
    End Property

    Public Property AuteurPrenom() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_auteurPrenom)
        End Get
        Set(ByVal Value As String)
            m_auteurPrenom = Value
        End Set
    End Property

    Public Property Boite() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_boite)
        End Get
        Set(ByVal Value As String)
            m_boite = Value
        End Set
    End Property

    Public Property CheminObjet() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_CheminObjet)
        End Get
        Set(ByVal Value As String)
            m_CheminObjet = Value
        End Set
    End Property

    Public Property ConfidentialityDescription() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_confidentialityDescription)
        End Get
        Set(ByVal Value As String)
            m_confidentialityDescription = Value
        End Set
    End Property

    Public Property Codepostal() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_codepostal)
        End Get
        Set(ByVal Value As String)
            m_codepostal = Value
        End Set
    End Property

    Public Property CodeSuivi() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_codeSuivi)
        End Get
        Set(ByVal Value As String)
            m_codeSuivi = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_message)
        End Get
        Set(ByVal Value As String)
            m_message = Value
        End Set
    End Property

    Public Property Courriel() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_courriel)
        End Get
        Set(ByVal Value As String)
            m_courriel = Value
        End Set
    End Property

    ''' <summary>
    ''' Date properties return the stored Nullable exactly as held, with no decoding or validation.
    ''' </summary>
    Public Property DateCreation() As Nullable(Of DateTime)
        Get
            Return m_dateCreation
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateCreation = Value
        End Set
    End Property

    Public Property DateDocument() As Nullable(Of DateTime)
        Get
            Return m_dateDocument
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateDocument = Value
        End Set
    End Property

    ''' <summary>
    ''' Because of the field initializer, this returns Date.MinValue rather than Nothing until it is
    ''' set.
    ''' </summary>
    Public Property DateEmail() As Nullable(Of DateTime)
        Get
            Return m_dateEmail
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateEmail = Value
        End Set
    End Property

    Public Property DateOuverture() As Nullable(Of DateTime)
        Get
            Return m_dateOuverture
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateOuverture = Value
        End Set
    End Property

    Public Property DateFermeture() As Nullable(Of DateTime)
        Get
            Return m_dateFermeture
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateFermeture = Value
        End Set
    End Property

    Public Property DateReception() As Nullable(Of DateTime)
        Get
            Return m_dateReception
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_dateReception = Value
        End Set
    End Property

    Public Property Disposition() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_disposition)
        End Get
        Set(ByVal Value As String)
            m_disposition = Value
        End Set
    End Property

    Public Property DocumentJoint() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_documentJoint)
        End Get
        Set(ByVal Value As String)
            m_documentJoint = Value
        End Set
    End Property

    Public Property Etat() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_etat)
        End Get
        Set(ByVal Value As String)
            m_etat = Value
        End Set
    End Property

    Public Property Exemplaire() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_exemplaire)
        End Get
        Set(ByVal Value As String)
            m_exemplaire = Value
        End Set
    End Property

    Public Property From_() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_from_)
        End Get
        Set(ByVal Value As String)
            m_from_ = Value
        End Set
    End Property

    Public Property IndexSp() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_indexsp)
        End Get
        Set(ByVal Value As String)
            m_indexsp = Value
        End Set
    End Property

    Public Property Langue() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_langue)
        End Get
        Set(ByVal Value As String)
            m_langue = Value
        End Set
    End Property

    Public Property LangueCorr() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_languecorr)
        End Get
        Set(ByVal Value As String)
            m_languecorr = Value
        End Set
    End Property

    Public Property MetaId() As Long
        Get
            Return m_MetaId
        End Get
        Set(ByVal Value As Long)
            m_MetaId = Value
        End Set
    End Property

    Public Property MetaTitre() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_MetaTitre)
        End Get
        Set(ByVal Value As String)
            m_MetaTitre = Value
        End Set
    End Property

    Public Property MetaValeure() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_MetaValeure)
        End Get
        Set(ByVal Value As String)
            m_MetaValeure = Value
        End Set
    End Property

    ''' <summary>
    ''' Numeric properties are plain storage. No range is checked, so zero or negative counts pass
    ''' through unchanged.
    ''' </summary>
    Public Property NbrObjets() As Long
        Get
            Return m_nbrObjets
        End Get
        Set(ByVal Value As Long)
            m_nbrObjets = Value
        End Set
    End Property

    Public Property ObjCodeClass() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objCodeClass)
        End Get
        Set(ByVal Value As String)
            m_objCodeClass = Value
        End Set
    End Property

    Public Property ObjCodeClassParent() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objCodeClassParent)
        End Get
        Set(ByVal Value As String)
            m_objCodeClassParent = Value
        End Set
    End Property

    Public Property ObjCodeClassTitre() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objCodeClassTitre)
        End Get
        Set(ByVal Value As String)
            m_objCodeClassTitre = Value
        End Set
    End Property

    Public Property ObjCodeClassTitreParent() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objCodeClassTitreParent)
        End Get
        Set(ByVal Value As String)
            m_objCodeClassTitreParent = Value
        End Set
    End Property

    Public Property ObjDescription() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objDescription)
        End Get
        Set(ByVal Value As String)
            m_objDescription = Value
        End Set
    End Property

    Public Property ObjDescriptionParent() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objDescriptionParent)
        End Get
        Set(ByVal Value As String)
            m_objDescriptionParent = Value
        End Set
    End Property

    Public Property ObjExemplaire() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objExemplaire)
        End Get
        Set(ByVal Value As String)
            m_objExemplaire = Value
        End Set
    End Property

    Public Property ObjId() As Long
        Get
            Return m_objId
        End Get
        Set(ByVal Value As Long)
            m_objId = Value
        End Set
    End Property

    Public Property ObjIdParent() As Long
        Get
            Return m_objIdParent
        End Get
        Set(ByVal Value As Long)
            m_objIdParent = Value
        End Set
    End Property

    Public Property ObjNoSequentiel() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objNoSequentiel)
        End Get
        Set(ByVal Value As String)
            m_objNoSequentiel = Value
        End Set
    End Property

    Public Property ObjSequence() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objSequence)
        End Get
        Set(ByVal Value As String)
            m_objSequence = Value
        End Set
    End Property

    Public Property ObjTitre() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objTitre)
        End Get
        Set(ByVal Value As String)
            m_objTitre = Value
        End Set
    End Property

    Public Property ObjTitreParent() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objTitreParent)
        End Get
        Set(ByVal Value As String)
            m_objTitreParent = Value
        End Set
    End Property

    Public Property ObjType() As Long
        Get
            Return m_objType
        End Get
        Set(ByVal Value As Long)
            m_objType = Value
        End Set
    End Property

    Public Property ObjTypeDescription() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objTypeDescription)
        End Get
        Set(ByVal Value As String)
            m_objTypeDescription = Value
        End Set
    End Property

    Public Property ObjTypeParent() As Long
        Get
            Return m_objTypeParent
        End Get
        Set(ByVal Value As Long)
            m_objTypeParent = Value
        End Set
    End Property

    Public Property ObjTypeExemplaire() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objTypeExemplaire)
        End Get
        Set(ByVal Value As String)
            m_objTypeExemplaire = Value
        End Set
    End Property

    Public Property ObjUA() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objUA)
        End Get
        Set(ByVal Value As String)
            m_objUA = Value
        End Set
    End Property

    Public Property ObjUATitre() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_objUATitre)
        End Get
        Set(ByVal Value As String)
            m_objUATitre = Value
        End Set
    End Property

    Public Property Organisme() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_organisme)
        End Get
        Set(ByVal Value As String)
            m_organisme = Value
        End Set
    End Property

    Public Property Pays() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_pays)
        End Get
        Set(ByVal Value As String)
            m_pays = Value
        End Set
    End Property

    Public Property Provenance() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_provenance)
        End Get
        Set(ByVal Value As String)
            m_provenance = Value
        End Set
    End Property

    Public Property Province() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_province)
        End Get
        Set(ByVal Value As String)
            m_province = Value
        End Set
    End Property

    Public Property Repondant() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_repondant)
        End Get
        Set(ByVal Value As String)
            m_repondant = Value
        End Set
    End Property

    Public Property Telecopieur() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_telecopieur)
        End Get
        Set(ByVal Value As String)
            m_telecopieur = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_telephone)
        End Get
        Set(ByVal Value As String)
            m_telephone = Value
        End Set
    End Property

    Public Property TitreMeta() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_titreMeta)
        End Get
        Set(ByVal Value As String)
            m_titreMeta = Value
        End Set
    End Property

    Public Property Ville() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_ville)
        End Get
        Set(ByVal Value As String)
            m_ville = Value
        End Set
    End Property

    Public Property Volume() As Long
        Get
            Return m_volume
        End Get
        Set(ByVal Value As Long)
            m_volume = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds Date.MinValue until set. DueDateString reads the field directly, so whatever is
    ''' assigned here decides whether the due date column is empty.
    ''' </summary>
    Public Property DueDate() As Nullable(Of Date)
        Get
            Return m_dueDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            m_dueDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Also starts at Date.MinValue, so an unset completion date is not Nothing.
    ''' </summary>
    Public Property CompletedDate() As Nullable(Of Date)
        Get
            Return m_completedDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            m_completedDate = Value
        End Set
    End Property

    Public Property UACode() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_UACode)
        End Get
        Set(ByVal Value As String)
            m_UACode = Value
        End Set
    End Property

    Public Property UADescription() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_UADescription)
        End Get
        Set(ByVal Value As String)
            m_UADescription = Value
        End Set
    End Property

    Public Property NbrObjetsType2() As Long
        Get
            Return m_nbrObjetsType2
        End Get
        Set(ByVal Value As Long)
            m_nbrObjetsType2 = Value
        End Set
    End Property

    Public Property NbrObjetsType7() As Long
        Get
            Return m_nbrObjetsType7
        End Get
        Set(ByVal Value As Long)
            m_nbrObjetsType7 = Value
        End Set
    End Property

    Public Property NbrObjetsType8() As Long
        Get
            Return m_nbrObjetsType8
        End Get
        Set(ByVal Value As Long)
            m_nbrObjetsType8 = Value
        End Set
    End Property

    Public Property NbrObjetsType11() As Long
        Get
            Return m_nbrObjetsType11
        End Get
        Set(ByVal Value As Long)
            m_nbrObjetsType11 = Value
        End Set
    End Property

    Public Property NbrObjetsType13() As Long
        Get
            Return m_nbrObjetsType13
        End Get
        Set(ByVal Value As Long)
            m_nbrObjetsType13 = Value
        End Set
    End Property

    ''' <summary>
    ''' The setters from here through Depot assign only when the new value differs. Under VB string
    ''' comparison, Nothing and String.Empty count as equal. So assigning "" to a field holding
    ''' Nothing leaves it Nothing, and assigning Nothing to a field holding "" leaves it "".
    ''' </summary>
    Public Property DescriptionLocalisation() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_descriptionLocalisation)
        End Get
        Set(ByVal Value As String)
            If m_descriptionLocalisation <> Value Then
                m_descriptionLocalisation = Value
            End If
        End Set
    End Property

    Public Property Local() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_local)
        End Get
        Set(ByVal Value As String)
            If m_local <> Value Then
                m_local = Value
            End If
        End Set
    End Property

    Public Property Rangee() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_rangee)
        End Get
        Set(ByVal Value As String)
            If m_rangee <> Value Then
                m_rangee = Value
            End If
        End Set
    End Property

    Public Property Etagere() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_etagere)
        End Get
        Set(ByVal Value As String)
            If m_etagere <> Value Then
                m_etagere = Value
            End If
        End Set
    End Property

    Public Property Tablette() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_tablette)
        End Get
        Set(ByVal Value As String)
            If m_tablette <> Value Then
                m_tablette = Value
            End If
        End Set
    End Property

    Public Property Classeur() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_classeur)
        End Get
        Set(ByVal Value As String)
            If m_classeur <> Value Then
                m_classeur = Value
            End If
        End Set
    End Property

    Public Property Tiroir() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_tiroir)
        End Get
        Set(ByVal Value As String)
            If m_tiroir <> Value Then
                m_tiroir = Value
            End If
        End Set
    End Property

    Public Property MicroFilm() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_microFilm)
        End Get
        Set(ByVal Value As String)
            If m_microFilm <> Value Then
                m_microFilm = Value
            End If
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_reference)
        End Get
        Set(ByVal Value As String)
            If m_reference <> Value Then
                m_reference = Value
            End If
        End Set
    End Property

    Public Property Depot() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_depot)
        End Get
        Set(ByVal Value As String)
            If m_depot <> Value Then
                m_depot = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' From NoContenant onward, the setters assign unconditionally again.
    ''' </summary>
    Public Property NoContenant() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_noContenant)
        End Get
        Set(ByVal Value As String)
            m_noContenant = Value
        End Set
    End Property

    Public Property DescriptionContenant() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_descriptionContenant)
        End Get
        Set(ByVal Value As String)
            m_descriptionContenant = Value
        End Set
    End Property

    Public Property DossierBSM() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_dossierBSM)
        End Get
        Set(ByVal Value As String)
            m_dossierBSM = Value
        End Set
    End Property

    Public Property SyGID_SC() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_SyGID_SC)
        End Get
        Set(ByVal Value As String)
            m_SyGID_SC = Value
        End Set
    End Property

    Public Property NomAuteurOrganisme() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_nomAuteurOrganisme)
        End Get
        Set(ByVal Value As String)
            m_nomAuteurOrganisme = Value
        End Set
    End Property

    Public Property NomCopieConformeOrganisme() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_nomCopieConformeOrganisme)
        End Get
        Set(ByVal Value As String)
            m_nomCopieConformeOrganisme = Value
        End Set
    End Property

    Public Property Destinataire() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_destinataire)
        End Get
        Set(ByVal Value As String)
            m_destinataire = Value
        End Set
    End Property

    Public Property TitreSuivi() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_TitreSuivi)
        End Get
        Set(ByVal Value As String)
            m_TitreSuivi = Value
        End Set
    End Property

    Public Property DescriptionSuivi() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_DescriptionSuivi)
        End Get
        Set(ByVal Value As String)
            m_DescriptionSuivi = Value
        End Set
    End Property

    Public Property IdTache() As Long
        Get
            Return m_IdTache
        End Get
        Set(ByVal Value As Long)
            m_IdTache = Value
        End Set
    End Property

    Public Property IdTacheSuivi() As Long
        Get
            Return m_IdTacheSuivi
        End Get
        Set(ByVal Value As Long)
            m_IdTacheSuivi = Value
        End Set
    End Property

    Public Property RangTache() As Long
        Get
            Return m_RangTache
        End Get
        Set(ByVal Value As Long)
            m_RangTache = Value
        End Set
    End Property

    Public Property IdTypeTache() As Long
        Get
            Return m_IdTypeTache
        End Get
        Set(ByVal Value As Long)
            m_IdTypeTache = Value
        End Set
    End Property

    Public Property IdAuteur() As Long
        Get
            Return m_IdAuteur
        End Get
        Set(ByVal Value As Long)
            m_IdAuteur = Value
        End Set
    End Property

    Public Property DateTransmission() As Nullable(Of DateTime)
        Get
            Return m_DateTransmission
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_DateTransmission = Value
        End Set
    End Property

    Public Property DateEcheanceRef() As Nullable(Of DateTime)
        Get
            Return m_DateEcheanceRef
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_DateEcheanceRef = Value
        End Set
    End Property

    Public Property DateCompletee() As Nullable(Of DateTime)
        Get
            Return m_DateCompletee
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            m_DateCompletee = Value
        End Set
    End Property

    Public Property RemarquesTache() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_RemarquesTache)
        End Get
        Set(ByVal Value As String)
            m_RemarquesTache = Value
        End Set
    End Property

    Public Property TypeTache() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_TypeTache)
        End Get
        Set(ByVal Value As String)
            m_TypeTache = Value
        End Set
    End Property

    Public Property IdTacheA() As Long
        Get
            Return m_IdTacheA
        End Get
        Set(ByVal Value As Long)
            m_IdTacheA = Value
        End Set
    End Property

    Public Property NomA() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_NomA)
        End Get
        Set(ByVal Value As String)
            m_NomA = Value
        End Set
    End Property

    Public Property PrenomA() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_PrenomA)
        End Get
        Set(ByVal Value As String)
            m_PrenomA = Value
        End Set
    End Property

    Public Property FonctionA() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_FonctionA)
        End Get
        Set(ByVal Value As String)
            m_FonctionA = Value
        End Set
    End Property

    Public Property CC() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_CC)
        End Get
        Set(ByVal Value As String)
            m_CC = Value
        End Set
    End Property

    Public Property IdTacheParent() As Long
        Get
            Return m_IdTacheParent
        End Get
        Set(ByVal Value As Long)
            m_IdTacheParent = Value
        End Set
    End Property

    Public Property IdTacheTri() As Long
        Get
            Return m_IdTacheTri
        End Get
        Set(ByVal Value As Long)
            m_IdTacheTri = Value
        End Set
    End Property

    Public Property TitreTache() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_TitreTache)
        End Get
        Set(ByVal Value As String)
            m_TitreTache = Value
        End Set
    End Property

    Public Property DescriptionTache() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_DescriptionTache)
        End Get
        Set(ByVal Value As String)
            m_DescriptionTache = Value
        End Set
    End Property

    Public Property LLevel() As Long
        Get
            Return m_LLevel
        End Get
        Set(ByVal Value As Long)
            m_LLevel = Value
        End Set
    End Property

    Public Property DescriptionOrganismePublic() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_DescriptionOrganismePublic)
        End Get
        Set(ByVal Value As String)
            m_DescriptionOrganismePublic = Value
        End Set
    End Property

    Public Property Localisation() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_Localisation)
        End Get
        Set(ByVal Value As String)
            m_Localisation = Value
        End Set
    End Property

    Public Property Poste() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_Poste)
        End Get
        Set(ByVal Value As String)
            m_Poste = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain storage. GetFicheTransmission and the other report functions take their own
    ''' taskNumberActivate argument instead of reading this.
    ''' </summary>
    Public Property TaskNumber() As Long
        Get
            Return _TaskNumber
        End Get
        Set(ByVal Value As Long)
            _TaskNumber = Value
        End Set
    End Property

    Public Property TaskNumberActivate() As Boolean
        Get
            Return _TaskNumberActivate
        End Get
        Set(ByVal Value As Boolean)
            _TaskNumberActivate = Value
        End Set
    End Property

    Public Property IdTacheCommande() As Long
        Get
            Return _IdTacheCommande
        End Get
        Set(ByVal Value As Long)
            _IdTacheCommande = Value
        End Set
    End Property

    Public Property IdTacheAction() As Long
        Get
            Return _IdTacheAction
        End Get
        Set(ByVal Value As Long)
            _IdTacheAction = Value
        End Set
    End Property

    Public Property AssignedToAction1() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AssignedToAction1)
        End Get
        Set(ByVal Value As String)
            m_AssignedToAction1 = Value
        End Set
    End Property

    Public Property AssignedToAction2() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AssignedToAction2)
        End Get
        Set(ByVal Value As String)
            m_AssignedToAction2 = Value
        End Set
    End Property

    Public Property AssignedToAction3() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AssignedToAction3)
        End Get
        Set(ByVal Value As String)
            m_AssignedToAction3 = Value
        End Set
    End Property

    Public Property AssignedToAction4() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AssignedToAction4)
        End Get
        Set(ByVal Value As String)
            m_AssignedToAction4 = Value
        End Set
    End Property

    Public Property AssignedToAction5() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AssignedToAction5)
        End Get
        Set(ByVal Value As String)
            m_AssignedToAction5 = Value
        End Set
    End Property

    Public Property AuthorAction1() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AuthorAction1)
        End Get
        Set(ByVal Value As String)
            m_AuthorAction1 = Value
        End Set
    End Property

    Public Property AuthorAction2() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AuthorAction2)
        End Get
        Set(ByVal Value As String)
            m_AuthorAction2 = Value
        End Set
    End Property

    Public Property AuthorAction3() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AuthorAction3)
        End Get
        Set(ByVal Value As String)
            m_AuthorAction3 = Value
        End Set
    End Property

    Public Property AuthorAction4() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AuthorAction4)
        End Get
        Set(ByVal Value As String)
            m_AuthorAction4 = Value
        End Set
    End Property

    Public Property AuthorAction5() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_AuthorAction5)
        End Get
        Set(ByVal Value As String)
            m_AuthorAction5 = Value
        End Set
    End Property

    Public Property DateTransmissionAction1() As Nullable(Of DateTime)
        Get
            Return _DateTransmissionAction1
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DateTransmissionAction1 = Value
        End Set
    End Property

    Public Property DateTransmissionAction2() As Nullable(Of DateTime)
        Get
            Return _DateTransmissionAction2
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DateTransmissionAction2 = Value
        End Set
    End Property

    Public Property DateTransmissionAction3() As Nullable(Of DateTime)
        Get
            Return _DateTransmissionAction3
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DateTransmissionAction3 = Value
        End Set
    End Property

    Public Property DateTransmissionAction4() As Nullable(Of DateTime)
        Get
            Return _DateTransmissionAction4
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DateTransmissionAction4 = Value
        End Set
    End Property

    Public Property DateTransmissionAction5() As Nullable(Of DateTime)
        Get
            Return _DateTransmissionAction5
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _DateTransmissionAction5 = Value
        End Set
    End Property

    Public Property PostPonementDate() As Nullable(Of Date)
        Get
            Return m_postPonementDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            m_postPonementDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the due-date column. It is empty when the due date is Date.MinValue. Otherwise it
    ''' shows the postponement date if one other than Date.MinValue is set, and the due date if not.
    ''' Both dates are formatted with the current culture's short date pattern ("d").
    ''' </summary>
    Public ReadOnly Property DueDateString() As String
        Get
            ' This is a Nullable comparison. If m_dueDate is Nothing, the result is Nothing, which
            ' If treats as not True, so a Nothing due date falls past this branch.
            If m_dueDate = Date.MinValue Then
                Return String.Empty
            ElseIf m_postPonementDate <> Date.MinValue Then
                Return String.Format("{0:d}", m_postPonementDate)
            Else
                ' If m_dueDate is Nothing here, String.Format receives a null argument and
                ' produces an empty string. A due date of Nothing therefore also yields empty
                ' text, just by a different path than Date.MinValue.
                Return String.Format("{0:d}", m_dueDate)
            End If
        End Get
    End Property
    Public Property TaskNumberCommande() As Long
        Get
            Return _TaskNumberCommande
        End Get
        Set(ByVal Value As Long)
            _TaskNumberCommande = Value
        End Set
    End Property
    Public Property TitreAction() As String
        Get
            Return AntiXSSProtectionService.DecodeHTML(m_TitreAction)
        End Get
        Set(ByVal Value As String)
            m_TitreAction = Value
        End Set
    End Property

    Public Property RangCommande() As Long
        Get
            Return m_RangCommande
        End Get
        Set(ByVal Value As Long)
            m_RangCommande = Value
        End Set
    End Property

    Public Property RangAction() As Long
        Get
            Return m_RangAction
        End Get
        Set(ByVal Value As Long)
            m_RangAction = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Like the other report functions below, this resolves the DAL from oSession on each call and
    ''' returns the DAL's list unchanged. The interval bounds are strings passed through as given,
    ''' with no check on their order or content.
    ''' </summary>
    Public Overloads Shared Function GetBordereauTransmission(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetBordereauTransmission(oSession, idConvention, selectionNoSeq, intervDeRepondant, intervARepondant, intervDeNom, intervANom, intervDePrenom, intervAPrenom)
    End Function

    ''' <summary>
    ''' Takes the same arguments as GetBordereauTransmission but forwards them to a different DAL
    ''' query.
    ''' </summary>
    Public Overloads Shared Function GetResumeDocument(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetResumeDocument(oSession, idConvention, selectionNoSeq, intervDeRepondant, intervARepondant, intervDeNom, intervANom, intervDePrenom, intervAPrenom)
    End Function

    ''' <summary>
    ''' objectType is a string passed through unchanged. This class neither parses nor restricts it.
    ''' </summary>
    Public Overloads Shared Function GetImpObjet(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal objectType As String) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetImpObjet(oSession, idConvention, selectionNoSeq, objectType)
    End Function

    ''' <summary>
    ''' The reception date range is passed through as given. This method does not check that the
    ''' start precedes the end, and does not adjust either bound.
    ''' </summary>
    Public Overloads Shared Function GetStatsRepondant(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal ucDateReceptionDe As Date, ByVal ucDateReceptionA As Date) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetStatsRepondant(oSession, idConvention, ucDateReceptionDe, ucDateReceptionA)
    End Function

    ''' <summary>
    ''' Every report function calls this first. Shadows hides any inherited member named GetDAL, so
    ''' calls inside this class resolve here. The factory key "ObjetsReportEntity" selects the DAL
    ''' object. DirectCast throws InvalidCastException if that object does not implement
    ''' IObjetsReportEntityDAL. A Nothing result passes the cast and only fails when the caller
    ''' invokes a method on it.
    ''' </summary>
    Private Shared Shadows Function GetDAL(ByVal session As DALSession) As IObjetsReportEntityDAL
        Return DirectCast(DALFactory.GetDAL(session, "ObjetsReportEntity"), IObjetsReportEntityDAL)
    End Function

    ''' <summary>
    ''' The elimination date range is passed through unchecked, in the same way as in
    ''' GetStatsRepondant.
    ''' </summary>
    Public Overloads Shared Function GetStatsElimination(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal ucDateEliminationDe As Date, ByVal ucDateEliminationA As Date) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetStatsElimination(oSession, idConvention, ucDateEliminationDe, ucDateEliminationA)
    End Function

    ''' <summary>
    ''' A straight pass-through: the DAL's list is returned as is.
    ''' </summary>
    Public Overloads Shared Function GetReferencesObjet(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String)) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetReferencesObjet(oSession, idConvention, selectionNoSeq)
    End Function

    ''' <summary>
    ''' Builds the rows for the transmission sheets. For most report types, DAL rows that share a
    ''' task and a command are merged into one output row. The first five distinct actions of that
    ''' command go into the numbered slots AssignedToActionN, AuthorActionN and
    ''' DateTransmissionActionN. With isDRALELIOReport set, the DAL rows are returned as they are.
    ''' Example rows as (IdTache, IdTacheCommande, IdTacheAction): (10,1,100), (10,1,100),
    ''' (10,1,101), (10,2,200), (11,3,0). These give three rows. The first is (10,1) with action 100
    ''' in slot 1 and action 101 in slot 2. The second is (10,2) with action 200 in slot 1. The
    ''' third is (11,3) with no slot filled from a task.
    ''' </summary>
    Public Overloads Shared Function GetFicheTransmission(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal intervDeAuteur As String, ByVal intervAAuteur As String, ByVal intervDeDestinataire As String, ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean, ByVal isDRALELIOReport As Boolean, ByVal typeRapport As String) As List(Of ObjetsReportEntity)

        ' DRALELIO reports skip all merging. The plain GetFicheTransmission query is used,
        ' typeRapport is ignored, and no Task lookup happens.
        If isDRALELIOReport Then
            Return GetDAL(oSession).GetFicheTransmission(oSession, idConvention, TraitementParGestionTaches, IdsTaches, selectionNoSeq, intervDeAuteur, intervAAuteur, intervDeDestinataire, intervADestinataire, taskNumberActivate)
        Else
            ' All other reports use the per-command query. The loop below joins consecutive rows
            ' only, so the DAL must return the rows of one task and command next to each other. If
            ' the same pair shows up again after a different one, it starts a separate output row.
            Dim lstObjetsCommande As List(Of ObjetsReportEntity) = GetDAL(oSession).GetFicheTransmissionParCommande(oSession, idConvention, TraitementParGestionTaches, IdsTaches, selectionNoSeq, intervDeAuteur, intervAAuteur, intervDeDestinataire, intervADestinataire, taskNumberActivate)

            ' Last task, command and action ids seen. Because they start at 0, a first row whose
            ' IdTache is 0 goes into the same-task branch instead of the new-task branch.
            Dim idLastTacheCommande As Long = 0
            Dim idLastTacheAction As Long = 0
            Dim idLastTache As Long = 0
            ' The output list holds the DAL's own row objects, modified in place and kept in input
            ' order.
            Dim lstObjetSorted As New List(Of ObjetsReportEntity)
            ' 1-based position of the current row within its command. Values 2 to 5 pick a slot,
            ' and 6 or more fall to Case Else.
            Dim indexAction As Long = 0
            ' These mode flags are set from typeRapport by an If/ElseIf on exact string values, so
            ' at most one is True. Any other typeRapport leaves both False, which gives plain
            ' five-slot merging.
            Dim getOnlyFirstAction As Boolean = False
            Dim getLastActionOnly As Boolean = False
            ' FicheTransmission3 collapses each command to one action. Slots are filled as usual,
            ' then at flush getOnlyLastAction writes the most recently fetched Task into slot 1
            ' and clears slots 2 to 5. Example: actions 100, 101, 102 on one command leave
            ' tmpAction at 102. The row then shows 102 in slot 1, with that task's title in
            ' TitreAction.
            If typeRapport = "FicheTransmission3" Then
                getOnlyFirstAction = True
            ElseIf typeRapport = "FicheTransmission5" Then
                ' FicheTransmission5 keeps only the first DAL row of each command and does no Task
                ' lookup. No action slot is filled here, so the row's slots stay as they were on
                ' that row.
                getLastActionOnly = True
            End If
            ' Row currently being built. It is the first DAL row of its task and command; later
            ' rows of that command only add slot values to it.
            Dim objetTaskAction As ObjetsReportEntity = Nothing
            ' Task fetched most recently for the current command. It is set to Nothing when a
            ' command starts without an action, and is read at flush only in FicheTransmission3
            ' mode.
            Dim tmpAction As Task = Nothing
            For Each objetTache As ObjetsReportEntity In lstObjetsCommande
                ' Same task as the previous row. This is either another row of the same command or
                ' the start of a new command within the task.
                If objetTache.IdTache = idLastTache Then
                    If idLastTacheCommande = objetTache.IdTacheCommande Then
                        ' A row that repeats the previous action id is skipped, and in
                        ' FicheTransmission5 mode every later row of the command is skipped. Only
                        ' the immediately previous action is compared. So actions 100, 101, 100
                        ' fill slots 1, 2 and 3 with 100, 101 and 100.
                        If idLastTacheAction = objetTache.IdTacheAction OrElse getLastActionOnly Then
                            'on ignore cette ligne puisque c'est une meme ligne a afficher
                        Else
                            ' A row whose action id is 0 or less still uses up the next slot
                            ' number but fills nothing, since each case below checks IdTacheAction
                            ' > 0 first.
                            indexAction += 1
                            ' Each case fetches the row's Task and copies its assignees, author
                            ' and transmission date into the slot for that position. tmpAction is
                            ' updated in every mode, and FicheTransmission3 relies on that at
                            ' flush.
                            Select Case indexAction
                                Case 2
                                    If objetTache.IdTacheAction > 0 Then
                                        tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                                        objetTaskAction.AssignedToAction2 = tmpAction.AssignedToNames
                                        objetTaskAction.AuthorAction2 = tmpAction.AuthorName
                                        objetTaskAction.DateTransmissionAction2 = tmpAction.TransmittedDate
                                    End If
                                Case 3
                                    If objetTache.IdTacheAction > 0 Then
                                        tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                                        objetTaskAction.AssignedToAction3 = tmpAction.AssignedToNames
                                        objetTaskAction.AuthorAction3 = tmpAction.AuthorName
                                        objetTaskAction.DateTransmissionAction3 = tmpAction.TransmittedDate
                                    End If
                                Case 4
                                    If objetTache.IdTacheAction > 0 Then
                                        tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                                        objetTaskAction.AssignedToAction4 = tmpAction.AssignedToNames
                                        objetTaskAction.AuthorAction4 = tmpAction.AuthorName
                                        objetTaskAction.DateTransmissionAction4 = tmpAction.TransmittedDate
                                    End If
                                Case 5
                                    If objetTache.IdTacheAction > 0 Then
                                        tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                                        objetTaskAction.AssignedToAction5 = tmpAction.AssignedToNames
                                        objetTaskAction.AuthorAction5 = tmpAction.AuthorName
                                        objetTaskAction.DateTransmissionAction5 = tmpAction.TransmittedDate
                                    End If
                                ' Sixth and later actions. Other report types drop them.
                                ' FicheTransmission3 still fetches them, so tmpAction, and with it
                                ' the single slot shown, follows the last action of the command.
                                ' Example: seven actions on one command show action seven in slot
                                ' 1.
                                Case Else
                                    If objetTache.IdTacheAction > 0 Then
                                        If getOnlyFirstAction Then
                                            tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                                        End If
                                    End If
                            End Select
                            ' Updated in every case, including an action id of 0, so the next row
                            ' is compared against this one.
                            idLastTacheAction = objetTache.IdTacheAction
                        End If
                    Else
                        ' A new command within the same task, so the row built so far is flushed.
                        ' A row whose IdTacheCommande is 0 or less is never added. A command id of
                        ' 0 therefore drops its whole group from the output, even though its Task
                        ' lookups were done.
                        If Not objetTaskAction Is Nothing AndAlso objetTaskAction.IdTacheCommande > 0 Then
                            ' Only FicheTransmission3 rewrites the slots before the row is added.
                            ' The two mode flags are never both True, and tmpAction is Nothing
                            ' when the command had no fetched action, in which case the slots stay
                            ' as filled.
                            If getOnlyFirstAction AndAlso Not tmpAction Is Nothing AndAlso Not getLastActionOnly Then
                                getOnlyLastAction(tmpAction, objetTaskAction, oSession)
                            End If
                            lstObjetSorted.Add(objetTaskAction)
                        End If

                        ' Starts the new command from this DAL row. idLastTache is not changed
                        ' here because the task is the same.
                        objetTaskAction = objetTache
                        ' Slot 1 is filled from the Task unless the mode is FicheTransmission5 or
                        ' the row has no action.
                        If objetTache.IdTacheAction > 0 AndAlso Not getLastActionOnly Then
                            tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                            objetTaskAction.AssignedToAction1 = tmpAction.AssignedToNames
                            objetTaskAction.AuthorAction1 = tmpAction.AuthorName
                            objetTaskAction.DateTransmissionAction1 = tmpAction.TransmittedDate
                        Else
                            ' Clearing tmpAction stops a Task from the previous command from being
                            ' written onto this command's row in FicheTransmission3 mode.
                            tmpAction = Nothing
                        End If
                        ' Reset so that the next different action of this command lands in slot 2.
                        indexAction = 1
                        idLastTacheCommande = objetTache.IdTacheCommande
                        idLastTacheAction = objetTache.IdTacheAction
                    End If
                Else
                    ' A new task, flushed exactly as for a new command, including the rule that a
                    ' command id of 0 or less keeps the row out.
                    If Not objetTaskAction Is Nothing AndAlso objetTaskAction.IdTacheCommande > 0 Then
                        If getOnlyFirstAction AndAlso Not tmpAction Is Nothing AndAlso Not getLastActionOnly Then
                            getOnlyLastAction(tmpAction, objetTaskAction, oSession)
                        End If
                        lstObjetSorted.Add(objetTaskAction)
                    End If

                    ' Starts a row for the new task. Unlike the new-command branch, idLastTache
                    ' also moves to this task.
                    objetTaskAction = objetTache
                    If objetTache.IdTacheAction > 0 AndAlso Not getLastActionOnly Then
                        tmpAction = Task.GetTask(objetTache.IdTacheAction, oSession)
                        objetTaskAction.AssignedToAction1 = tmpAction.AssignedToNames
                        objetTaskAction.AuthorAction1 = tmpAction.AuthorName
                        objetTaskAction.DateTransmissionAction1 = tmpAction.TransmittedDate
                    Else
                        tmpAction = Nothing
                    End If

                    indexAction = 1
                    idLastTache = objetTache.IdTache
                    idLastTacheCommande = objetTache.IdTacheCommande
                    idLastTacheAction = objetTache.IdTacheAction
                End If
            Next
            ' Flushes the last row being built, since the loop adds a row only when the next group
            ' begins; without this step the final group would be lost. An empty DAL list leaves
            ' objetTaskAction as Nothing, and an empty list is returned.
            If Not objetTaskAction Is Nothing AndAlso objetTaskAction.IdTacheCommande > 0 Then
                If getOnlyFirstAction AndAlso Not tmpAction Is Nothing AndAlso Not getLastActionOnly Then
                    getOnlyLastAction(tmpAction, objetTaskAction, oSession)
                End If
                lstObjetSorted.Add(objetTaskAction)
            End If

            Return lstObjetSorted
        End If
    End Function

    ''' <summary>
    ''' Rewrites newObjet to show a single action. Slot 1 gets tmpAction's assignees, author and
    ''' transmission date. Slots 2 to 5 are cleared to String.Empty for names and Nothing for dates.
    ''' TitreAction takes the task title. The object is changed in place, and it is the same row the
    ''' caller is about to add to its output list.
    ''' </summary>
    Private Shared Sub getOnlyLastAction(ByVal tmpAction As Task, ByRef newObjet As ObjetsReportEntity, ByVal oSession As DALSession)

        newObjet.AssignedToAction1 = tmpAction.AssignedToNames
        newObjet.AssignedToAction2 = String.Empty
        newObjet.AssignedToAction3 = String.Empty
        newObjet.AssignedToAction4 = String.Empty
        newObjet.AssignedToAction5 = String.Empty

        newObjet.AuthorAction1 = tmpAction.AuthorName
        newObjet.AuthorAction2 = String.Empty
        newObjet.AuthorAction3 = String.Empty
        newObjet.AuthorAction4 = String.Empty
        newObjet.AuthorAction5 = String.Empty

        newObjet.DateTransmissionAction1 = tmpAction.TransmittedDate
        ' Date slots 2 to 5 become Nothing, so HasValue is False for them after the rewrite.
        newObjet.DateTransmissionAction2 = Nothing
        newObjet.DateTransmissionAction3 = Nothing
        newObjet.DateTransmissionAction4 = Nothing
        newObjet.DateTransmissionAction5 = Nothing

        ' This is the only place in the class that assigns TitreAction.
        newObjet.TitreAction = tmpAction.Titre

    End Sub

    ''' <summary>
    ''' Forwards directly. There is no merging and no Task lookup, unlike GetFicheTransmission, so
    ''' the rows come back exactly as the DAL produced them.
    ''' </summary>
    Public Overloads Shared Function GetSommaireCorrespondance(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity)
        Return GetDAL(oSession).GetSommaireCorrespondance(oSession, idConvention, TraitementParGestionTaches, IdsTaches, selectionNoSeq, taskNumberActivate)
    End Function

    ''' <summary>
    ''' This passes the task ids as a single string and isEVDAVEL unchanged to the DAL.
    ''' </summary>
    Public Overloads Shared Function GetTableauSommaireCorrespondance(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal IdsTaches As String, ByVal taskNumberActivate As Boolean, ByVal isEVDAVEL As Boolean) As List(Of ObjetsReportEntity)
        ' Unlike GetSommaireCorrespondance, this takes no selectionNoSeq and no
        ' TraitementParGestionTaches argument. The DAL's rows are returned without change.
        Return GetDAL(oSession).GetTableauSommaireCorrespondance(oSession, idConvention, IdsTaches, taskNumberActivate, isEVDAVEL)
    End Function

#End Region


End Class
