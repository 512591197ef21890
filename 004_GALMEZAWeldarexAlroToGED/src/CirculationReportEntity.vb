' Holds one row of circulation report data: classification codes, retention stage, copy type,
' borrower, loan dates, location and contents ids. Lists of these rows come from an
' ICirculationReportEntityDAL that DALFactory resolves by name, and each shared function hands its
' filters to it unchanged. Most properties only store values. The Support, SupportDescr and
' SupportContenuSomm setters instead turn an incoming id into codes or descriptions by querying
' through OSession, so OSession must be assigned before them. Support also reads TypeExemplaire
' and Etat, so those must be set first. The id setters flag the object dirty only when the value
' actually changes.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

Public Class CirculationReportEntity
    Inherits GEDObjet

#Region "Fields"

    ''' <summary>
    ''' Session handed to every lookup made inside the setters and to the DAL calls; while it is
    ''' unset, the Support, SupportDescr and SupportContenuSomm setters pass it on as Nothing.
    ''' </summary>
    Private m_osession As DALSession

    Private m_convention As String
    Private m_titre As String
    Private m_volume As Long
    Private m_dateOuverture As Nullable(Of DateTime)
    ''' <summary>
    ''' Copy type compared with "P" (primary) and "S" (secondary) in the Support setter; any other
    ''' value makes that setter skip every support lookup.
    ''' </summary>
    Private m_exemplaire As String
    ''' <summary>
    ''' Retention stage compared exactly with "Actif", "Semi-Actif" or "Inactif" by the Support
    ''' setter, and with "Semi-Actif" by DateTransfertDisposition.
    ''' </summary>
    Private m_etat As String
    Private m_codeUnitAdmin As String
    Private m_descrUnitAdmin As String
    Private m_codeUnitAdmin2 As String
    Private m_descrUnitAdmin2 As String
    Private m_codeclass As String
    Private m_codeclassdeb As String
    Private m_codeclassfin As String
    ''' <summary>
    ''' Holds the comma-joined support codes computed by the Support setter, not the retention rule
    ''' id that was assigned.
    ''' </summary>
    Private m_support As String
    ''' <summary>
    ''' Holds the description returned by the support lookup in the SupportDescr setter, not the
    ''' value that was assigned.
    ''' </summary>
    Private m_SupportDescr As String
    ''' <summary>
    ''' Stored exactly as assigned, unlike m_SupportDescr, which is filled from a lookup.
    ''' </summary>
    Private m_SupportDescription As String
    ''' <summary>
    ''' Holds the description looked up by the SupportContenuSomm setter, replacing the id that was
    ''' assigned.
    ''' </summary>
    Private m_supportcontenusomm As String
    Private m_numerosequence As String
    Private m_description As String
    Private m_dateCreation As Nullable(Of DateTime)
    ''' <summary>
    ''' Starts as Nothing, so DateTransfertDisposition returns Nothing for a row that is not
    ''' Semi-Actif until a transfer date is set.
    ''' </summary>
    Private m_dateTransfert As Nullable(Of DateTime) = Nothing
    ''' <summary>
    ''' Starts as Nothing, so DateTransfertDisposition returns Nothing for a Semi-Actif row until a
    ''' disposition date is set.
    ''' </summary>
    Private m_dateDisposition As Nullable(Of DateTime) = Nothing
    Private m_affVolume As String
    Private m_nbreEtiquette As Integer
    Private m_emprunteur As String
    Private m_telephone As String
    Private m_courriel As String
    Private m_reservationEmprunt As String
    Private m_sortie As Nullable(Of DateTime)
    Private m_retourPrevue As Nullable(Of DateTime)
    Private m_CalendrierCodeClassComplet As String
    Private m_typeobjet As Long
    Private m_enHistorique As String
    Private m_noContenant As String
    Private m_retour As Nullable(Of DateTime)
    Private m_idLocalisationEtendue As Long
    Private m_idContenuSommaire As Long
    Private m_titreContenuSommaire As String
    Private m_idCirculation As Long
    Private m_codeLocalisationEtendue As String
    Private m_poste As String
    Private m_remarque As String
    Private m_typeContenant As String
    Private m_objetTitre As String
    Private m_idDocumentPhysique As Long
    Private m_titreDocumentPhysique As String
#End Region

#Region "properties"
    Public Property OSession() As DALSession
        Get
            Return Me.m_osession
        End Get
        Set(ByVal Value As DALSession)
            Me.m_osession = Value
        End Set
    End Property

    Public Property Convention() As String
        Get
            Return Me.m_convention
        End Get
        Set(ByVal Value As String)
            Me.m_convention = Value
        End Set
    End Property

    Public Property Volume() As Long
        Get
            Return Me.m_volume
        End Get
        Set(ByVal Value As Long)
            Me.m_volume = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the "P"/"S" copy type; changing it after Support was assigned does not recompute the
    ''' stored support codes.
    ''' </summary>
    Public Property TypeExemplaire() As String
        Get
            Return Me.m_exemplaire
        End Get
        Set(ByVal Value As String)
            Me.m_exemplaire = Value
        End Set
    End Property

    ''' <summary>
    ''' DateTransfertDisposition reads this on every call, but the Support setter reads it only
    ''' once, when Support is assigned.
    ''' </summary>
    Public Property Etat() As String
        Get
            Return Me.m_etat
        End Get
        Set(ByVal Value As String)
            Me.m_etat = Value
        End Set
    End Property

    Public Property CodeClass() As String
        Get
            Return Me.m_codeclass
        End Get
        Set(ByVal Value As String)
            Me.m_codeclass = Value
        End Set
    End Property

    Public Property CodeClassdeb() As String
        Get
            Return Me.m_codeclassdeb
        End Get
        Set(ByVal Value As String)
            Me.m_codeclassdeb = Value
        End Set
    End Property

    Public Property CodeClassfin() As String
        Get
            Return Me.m_codeclassfin
        End Get
        Set(ByVal Value As String)
            Me.m_codeclassfin = Value
        End Set
    End Property

    Public Property CodeUnitAdmin() As String
        Get
            Return Me.m_codeUnitAdmin
        End Get
        Set(ByVal Value As String)
            Me.m_codeUnitAdmin = Value
        End Set
    End Property

    Public Property DescrUnitAdmin() As String
        Get
            Return Me.m_descrUnitAdmin
        End Get
        Set(ByVal Value As String)
            Me.m_descrUnitAdmin = Value
        End Set
    End Property

    Public Property CodeUnitAdmin2() As String
        Get
            Return Me.m_codeUnitAdmin2
        End Get
        Set(ByVal Value As String)
            Me.m_codeUnitAdmin2 = Value
        End Set
    End Property

    Public Property DescrUnitAdmin2() As String
        Get
            Return Me.m_descrUnitAdmin2
        End Get
        Set(ByVal Value As String)
            Me.m_descrUnitAdmin2 = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes a retention rule id as text and stores the codes of up to three supports
    ''' chosen by copy type and stage; the getter returns those codes.
    ''' </summary>
    Public Property Support() As String
        Get
            Return Me.m_support
        End Get
        Set(ByVal value As String)
            If value <> Me.m_support Then
                'les bordereaux doivent afficher la colonne Supports lorsque semi-Actifs(Dispositions) pour usagers  
                'n ramène plus le support du niveau actif ( cela crée un doublon des supports dans le bordereaux ) 
                'en tenant compte du niveau conservation et l'exemplaire le support sera choisit ( actif, semi actif, inactif )
                'si exemplaire = primaire et etat = actif (row.item("SUPPORT") & "," & row.item("SUPPORTSEMIACTIF")) 
                'ou exemplaire = primaire et etat = semi_actif (row.item("SUPPORTSEMIACTIF"))
                'ou exemplaire = primaire et etat = inactif (row.item("SUPPORTINACTIF")) 
                'ou exemplaire = secondaire et etat = actif (row.item("SUPPORTCOPIEACTIF"))
                'ou exemplaire = secondaire et etat = semi_actif (row.item("SUPPORTCOPIESEMIACTIF"))
                'ou exemplaire = secondaire et etat = inactif (row.item("SUPPORTCOPIEINACTIF"))"
                Dim oRegleConservation As New RegleConservation
                ' The three holders start as new instances so their Code can be read below without
                ' a null check when a slot has no id or no branch matches.
                Dim oSupport1 As New Support
                Dim oSupport2 As New Support
                Dim oSupport3 As New Support

                ' VB treats a Nothing string as empty here, so Nothing, "" and "0" all keep the
                ' default rule. Non-numeric text makes CLng throw InvalidCastException.
                If value <> Nothing AndAlso CLng(value) <> 0 Then
                    oRegleConservation = RegleConservation.GetRegleConservation(CType(value, Long), OSession)
                End If

                ' A "P" copy reads its support ids from ExemplairePrimaire and an "S" copy from
                ' ExemplaireSecondaire. Etat then picks the Actif, SemiActif or Inactif triple,
                ' and any id of zero or less leaves that slot's default instance in place.
                If m_exemplaire = "P" Then
                    If m_etat = "Actif" Then
                        If oRegleConservation.ExemplairePrimaire.IDSupportActif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportActif1)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportActif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportActif2)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportActif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportActif3)
                        End If
                    ElseIf m_etat = "Semi-Actif" Then
                        If oRegleConservation.ExemplairePrimaire.IDSupportSemiActif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportSemiActif1)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportSemiActif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportSemiActif2)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportSemiActif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportSemiActif3)
                        End If
                    ElseIf m_etat = "Inactif" Then
                        If oRegleConservation.ExemplairePrimaire.IDSupportInactif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportInactif1)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportInactif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportInactif2)
                        End If
                        If oRegleConservation.ExemplairePrimaire.IDSupportInactif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplairePrimaire.IDSupportInactif3)
                        End If
                    End If
                ElseIf m_exemplaire = "S" Then
                    ' Mirrors the primary branch, using the secondary copy's support ids for the
                    ' same three stages.
                    If m_etat = "Actif" Then
                        If oRegleConservation.ExemplaireSecondaire.IDSupportActif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportActif1)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportActif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportActif2)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportActif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportActif3)
                        End If
                    ElseIf m_etat = "Semi-Actif" Then
                        If oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif1)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif2)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportSemiActif3)
                        End If
                    ElseIf m_etat = "Inactif" Then
                        If oRegleConservation.ExemplaireSecondaire.IDSupportInactif1 > 0 Then
                            oSupport1 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportInactif1)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportInactif2 > 0 Then
                            oSupport2 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportInactif2)
                        End If
                        If oRegleConservation.ExemplaireSecondaire.IDSupportInactif3 > 0 Then
                            oSupport3 = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, oRegleConservation.ExemplaireSecondaire.IDSupportInactif3)
                        End If
                    End If

                End If
                ' Blank slots are passed as "" rather than Nothing, because the helper calls Trim
                ' on codes 2 and 3. Example: codes "PAP", Nothing, "NUM" give
                ' GetStringSupportsCodes("PAP", "", "NUM"), which yields "PAP, NUM". When only
                ' slot 1 has a code, that code is stored directly.
                If oSupport2.Code Is Nothing And oSupport3.Code Is Nothing Then
                    m_support = oSupport1.Code
                ElseIf oSupport2.Code IsNot Nothing And oSupport3.Code Is Nothing Then
                    m_support = GetStringSupportsCodes(oSupport1.Code, oSupport2.Code, "")
                ElseIf oSupport2.Code Is Nothing And oSupport3.Code IsNot Nothing Then
                    m_support = GetStringSupportsCodes(oSupport1.Code, "", oSupport3.Code)
                Else
                    m_support = GetStringSupportsCodes(oSupport1.Code, oSupport2.Code, oSupport3.Code)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter passes its value to the string overload of Support.GetSupport and keeps only the
    ''' returned description.
    ''' </summary>
    Public Property SupportDescr() As String
        Get
            Return Me.m_SupportDescr
        End Get
        Set(ByVal Value As String)
            ' The new value is compared with the stored description, not with the last assigned
            ' value.
            If Value <> Me.m_SupportDescr Then
                Dim oSupport As New Support
                oSupport = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, Value)
                Me.m_SupportDescr = oSupport.Description
            End If
        End Set
    End Property

    Public Property SupportDescription() As String
        Get
            Return Me.m_SupportDescription
        End Get
        Set(ByVal Value As String)
            Me.m_SupportDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter converts its value to Long and keeps only the description of the support found
    ''' under that id.
    ''' </summary>
    Public Property SupportContenuSomm() As String
        Get
            Return Me.m_supportcontenusomm
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_supportcontenusomm Then
                Dim oSupport As New Support
                ' CLng throws for empty or non-numeric text, so this setter needs a numeric id
                ' string.
                oSupport = GALMEZA.Weldarex.AlroTo.GED.Support.GetSupport(Me.OSession, CLng(Value))
                Me.m_supportcontenusomm = oSupport.Description
            End If
        End Set
    End Property

    Public Property NumeroSequence() As String
        Get
            Return Me.m_numerosequence
        End Get
        Set(ByVal Value As String)
            Me.m_numerosequence = Value
        End Set
    End Property

    Public Property UniteAdm_Description() As String
        Get
            Return Me.m_description
        End Get
        Set(ByVal Value As String)
            Me.m_description = Value
        End Set
    End Property

    Public Property DateCreation() As Nullable(Of DateTime)
        Get
            Return Me.m_dateCreation
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_dateCreation = Value
        End Set
    End Property

    Public Property AffVolume() As String
        Get
            Return Me.m_affVolume
        End Get
        Set(ByVal Value As String)
            Me.m_affVolume = Value
        End Set
    End Property

    Public Property NbreEtiquette() As Integer
        Get
            Return Me.m_nbreEtiquette
        End Get
        Set(ByVal Value As Integer)
            Me.m_nbreEtiquette = Value
        End Set
    End Property

    Public Property DateTransfert() As Nullable(Of DateTime)
        Get
            Return Me.m_dateTransfert
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_dateTransfert = Value
        End Set
    End Property

    Public Property DateDisposition() As Nullable(Of DateTime)
        Get
            Return Me.m_dateDisposition
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_dateDisposition = Value
        End Set
    End Property

    ''' <summary>
    ''' Example: Etat "Semi-Actif" returns DateDisposition, while "Actif", "Inactif" or any other
    ''' value returns DateTransfert. Etat is read on each call, so the result follows later changes
    ''' to it.
    ''' </summary>
    Public ReadOnly Property DateTransfertDisposition() As Nullable(Of DateTime)
        Get
            If Me.Etat = "Semi-Actif" Then
                Return Me.DateDisposition
            Else
                Return Me.DateTransfert
            End If
        End Get
    End Property

    Public Property Emprunteur() As String
        Get
            Return Me.m_emprunteur
        End Get
        Set(ByVal Value As String)
            Me.m_emprunteur = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return Me.m_telephone
        End Get
        Set(ByVal Value As String)
            Me.m_telephone = Value
        End Set
    End Property

    Public Property Courriel() As String
        Get
            Return Me.m_courriel
        End Get
        Set(ByVal Value As String)
            Me.m_courriel = Value
        End Set
    End Property

    Public Property ReservationEmprunt() As String
        Get
            Return Me.m_reservationEmprunt
        End Get
        Set(ByVal Value As String)
            Me.m_reservationEmprunt = Value
        End Set
    End Property

    Public Property Sortie() As Nullable(Of DateTime)
        Get
            Return Me.m_sortie
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_sortie = Value
        End Set
    End Property

    Public Property RetourPrevue() As Nullable(Of DateTime)
        Get
            Return Me.m_retourPrevue
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_retourPrevue = Value
        End Set
    End Property

    Public Property CalendrierCodeClassComplet() As String
        Get
            Return Me.m_CalendrierCodeClassComplet
        End Get
        Set(ByVal Value As String)
            Me.m_CalendrierCodeClassComplet = Value
        End Set
    End Property

    Public Property TypeObjet() As Long
        Get
            Return Me.m_typeobjet
        End Get
        Set(ByVal Value As Long)
            Me.m_typeobjet = Value
        End Set
    End Property

    Public Property EnHistorique() As String
        Get
            Return Me.m_enHistorique
        End Get
        Set(ByVal Value As String)
            Me.m_enHistorique = Value
        End Set
    End Property

    Public Property NoContenant() As String
        Get
            Return Me.m_noContenant
        End Get
        Set(ByVal Value As String)
            Me.m_noContenant = Value
        End Set
    End Property

    Public Property TitreContenuSommaire() As String
        Get
            Return Me.m_titreContenuSommaire
        End Get
        Set(ByVal Value As String)
            Me.m_titreContenuSommaire = Value
        End Set
    End Property

    Public Property Retour() As Nullable(Of DateTime)
        Get
            Return Me.m_retour
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me.m_retour = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the same id again leaves the dirty state untouched; only a change calls the
    ''' inherited MarkDirty.
    ''' </summary>
    Public Property IdLocalisationEtendue() As Long
        Get
            Return Me.m_idLocalisationEtendue
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_idLocalisationEtendue Then
                m_idLocalisationEtendue = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same change-only dirty marking as IdLocalisationEtendue.
    ''' </summary>
    Public Property IdContenuSommaire() As Long
        Get
            Return Me.m_idContenuSommaire
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_idContenuSommaire Then
                m_idContenuSommaire = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same change-only dirty marking as IdLocalisationEtendue.
    ''' </summary>
    Public Property IdCirculation() As Long
        Get
            Return Me.m_idCirculation
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_idCirculation Then
                m_idCirculation = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property CodeLocalisationEtendue() As String
        Get
            Return Me.m_codeLocalisationEtendue
        End Get
        Set(ByVal Value As String)
            Me.m_codeLocalisationEtendue = Value
        End Set
    End Property

    Public Property Poste() As String
        Get
            Return Me.m_poste
        End Get
        Set(ByVal Value As String)
            Me.m_poste = Value
        End Set
    End Property

    Public Property Remarque() As String
        Get
            Return Me.m_remarque
        End Get
        Set(ByVal Value As String)
            Me.m_remarque = Value
        End Set
    End Property

    Public Property TypeContenant() As String
        Get
            Return Me.m_typeContenant
        End Get
        Set(ByVal Value As String)
            Me.m_typeContenant = Value
        End Set
    End Property

    Public Property ObjetTitre() As String
        Get
            Return Me.m_objetTitre
        End Get
        Set(ByVal Value As String)
            Me.m_objetTitre = Value
        End Set
    End Property

    ''' <summary>
    ''' Same change-only dirty marking as the other id properties; the title fields below do not
    ''' mark the object dirty.
    ''' </summary>
    Public Property IdDocumentPhysique() As Long
        Get
            Return Me.m_idDocumentPhysique
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_idDocumentPhysique Then
                m_idDocumentPhysique = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property TitreDocumentPhysique() As String
        Get
            Return Me.m_titreDocumentPhysique
        End Get
        Set(ByVal Value As String)
            Me.m_titreDocumentPhysique = Value
        End Set
    End Property

#End Region

#Region "Shared"

    ''' <summary>
    ''' Resolves the implementation registered under the key "CirculationReportEntity" and casts it.
    ''' If that key is mapped to a type that does not implement ICirculationReportEntityDAL, CType
    ''' throws InvalidCastException.
    ''' </summary>
    Private Shared Function GetDAL(ByVal session As DALSession) As DAL.ICirculationReportEntityDAL
        Return CType(DALFactory.GetDAL(session, "CirculationReportEntity"), DAL.ICirculationReportEntityDAL)
    End Function

    ''' <summary>
    ''' All range, state, criterion, day-count, date and sort arguments reach the DAL as given; how
    ''' they filter and order the rows is decided there.
    ''' </summary>
    Public Shared Function GetCirculationReport(oSession As DALSession, ByVal idConvention As Long, ByVal choixRapport As String, ByVal typeRapport As String,
                                                ByVal CodeDe As String, ByVal CodeA As String, ByVal seqDe As String, ByVal seqA As String, ByVal etatReservation As String(), ByVal etat As String(), ByVal critere As Long, ByVal nbrJours As String, ByVal dateDu As Date, ByVal dateAu As Date, ByVal tri As Long,
                                                ByVal unitAdmList As List(Of Long)) As List(Of CirculationReportEntity)

        Return GetDAL(oSession).GetCirculationReport(oSession, idConvention, choixRapport, typeRapport, CodeDe, CodeA, seqDe, seqA, etatReservation, etat, critere, nbrJours, dateDu, dateAu, tri, unitAdmList)
    End Function

    ''' <summary>
    ''' Returns the users recorded in circulation for one convention id, loaded entirely through the
    ''' DAL.
    ''' </summary>
    Public Shared Function GetUsagersCirculation(oSession As DALSession, ByVal idConvention As Long) As List(Of CirculationReportEntity)
        Return GetDAL(oSession).GetUsagersCirculation(oSession, idConvention)
    End Function

#End Region
    ''' <summary>
    ''' Joins support codes for display. code1 is appended as is, while code2 and code3 are trimmed
    ''' and added after ", " only when they are not blank. Example: ("BOITE", " CD ", "") gives
    ''' "BOITE, CD". Passing Nothing as code2 or code3 would throw a NullReferenceException on Trim.
    ''' </summary>
    Private Function GetStringSupportsCodes(code1 As String, code2 As String, code3 As String) As String
        Dim produit As New StringBuilder
        produit.Append(code1)
        If Not code2.Trim = String.Empty Then
            produit.Append(", " + code2.Trim())
        End If
        If Not code3.Trim = String.Empty Then
            produit.Append(", " + code3.Trim())
        End If
        Return produit.ToString
    End Function


    ''' <summary>
    ''' Loan statistics for one convention, filtered by object types, stages, reservation states and
    ''' a loan date range, all passed straight to the DAL.
    ''' </summary>
    Public Shared Function GetStatsEmprunt(osession As DALSession, ByVal idconvention As Long, ByVal typeObjet As Integer(), ByVal etat As String(), ByVal etatReservation As String(), ByVal ucDateEmpruntDe As Date, ByVal ucDateEmpruntA As Date) As List(Of CirculationReportEntity)
        Return GetDAL(osession).GetStatsEmprunt(osession, idconvention, typeObjet, etat, etatReservation, ucDateEmpruntDe, ucDateEmpruntA)
    End Function

    ''' <summary>
    ''' Performs the same factory lookup and cast as GetDAL, written with fully qualified names,
    ''' then forwards the processing flag, the selections and the date range unchanged.
    ''' </summary>
    Public Shared Function GetBordereauEmprunt(oSession As DALSession, typeTraitement As Boolean, ByVal idconvention As Long, ByVal selectionMult As List(Of String), ByVal selectionUniteAdm As List(Of Long), ByVal etatCirculation As String(), ByVal DateEmpruntDe As Date, ByVal DateEmpruntA As Date, ByVal etat As String()) As List(Of CirculationReportEntity)
        Return CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(oSession, "CirculationReportEntity"), GALMEZA.Weldarex.AlroTo.GED.DAL.ICirculationReportEntityDAL).GetBordereauEmprunt(oSession, typeTraitement, idconvention, selectionMult, selectionUniteAdm, etatCirculation, DateEmpruntDe, DateEmpruntA, etat)
    End Function
End Class
