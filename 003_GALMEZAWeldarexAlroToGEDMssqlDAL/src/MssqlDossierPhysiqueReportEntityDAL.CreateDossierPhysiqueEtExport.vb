' Builds report rows for physical files from an open SqlDataReader positioned on one row, one
' DossierPhysiqueReportEntity per call. The first builder reads columns by name and fills storage,
' depot and retention details. The second reads a fixed column order for export and resolves a box
' and depot for printing. Both write the class fields m_nbrEtiquette and m_nbrVC as a side effect,
' so a caller must read them before the next row is built. Both also apply the same
' repetitive-file year shift and the same volume or folder display rule. When EmptyLine is True,
' each returns a placeholder row instead of reading the reader.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDossierPhysiqueReportEntityDAL

    ''' <summary>
    ''' Every column is looked up by name through GetOrdinal, so the query must expose all of these
    ''' columns even when their values are NULL; a missing column makes GetOrdinal throw rather than
    ''' skip the field. The reader must already be positioned on a row, because this method never
    ''' calls Read. affTitrePlan, affTitrePlanNiv1 and affTitrePlanNiv2 act as switches only when
    ''' they equal "1". CntDe is the first folder number shown in the folder range, and
    ''' AnneeDossierRepetitif is the target year for repetitive files.
    ''' </summary>
    Private Function CreateDossierPhysiqueFromDataReader(ByVal oSession As Commun.DAL.DALSession,
                                                         ByRef objReader As SqlDataReader,
                                                         ByVal affVolume As String,
                                                         ByVal affTitrePlan As String,
                                                         ByVal affTitrePlanNiv1 As String,
                                                         ByVal affTitrePlanNiv2 As String,
                                                         ByVal EmptyLine As Boolean,
                                                         ByVal CntDe As Integer,
                                                         ByVal AnneeDossierRepetitif As Integer) As DossierPhysiqueReportEntity
        Dim newDP As New DossierPhysiqueReportEntity
        With objReader
            ' The session is attached before the EmptyLine test, so placeholder rows carry it too.
            newDP.OSession = oSession
            ' Fields whose column is NULL are never assigned and keep the entity's default values.
            If EmptyLine = False Then
#Region "127 elements "
#Region "Elements BD"
                '1
                If Not .IsDBNull(.GetOrdinal("CONVENTION_CODE")) Then
                    newDP.Convention = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CONVENTION_CODE")))
                End If
                '2
                If Not .IsDBNull(.GetOrdinal("OBJET_TITRE")) Then newDP.Titre = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJET_TITRE")))
                '3
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_VOLUME")) Then newDP.Volume = Convert.ToInt64(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_VOLUME")))
                '4
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_DATEOUVERTURE")) Then newDP.DateOuverture = .GetDateTime(.GetOrdinal("DOSSIERPHYSIQUE_DATEOUVERTURE"))
                ' The year shift runs only for rows whose DOSSIERPHYSIQUE_REPETITIF flag reads "0"
                ' and only when a positive target year is given. Any other flag, or a target year
                ' of 0 or less, keeps the stored date.
                If newDP.DateOuverture IsNot Nothing AndAlso Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF")) Then
                    If Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF"))) = "0" Then
                        If AnneeDossierRepetitif > 0 Then
                            ' AddYears takes the difference between the target year and the stored
                            ' year, so only the year changes. For example, 2015-03-10 with a
                            ' target of 2024 adds 9 years and gives 2024-03-10. A February 29 that
                            ' lands in a non-leap year becomes February 28.
                            newDP.DateOuverture = newDP.DateOuverture.Value.AddYears(AnneeDossierRepetitif - newDP.DateOuverture.Value.Year)
                        End If
                    End If
                End If
                '5
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_ETAT")) Then
                    ' The state code arrives as a decimal. Any value outside 0 to 4 matches no
                    ' Case and leaves Etat at its default.
                    Select Case .GetDecimal(.GetOrdinal("CALENDRIER_ETAT"))
                        Case 0 : newDP.Etat = "Actif"
                        Case 1 : newDP.Etat = "Semi-Actif"
                        Case 2 : newDP.Etat = "Inactif"
                        Case 3 : newDP.Etat = "Détruit"
                        Case 4 : newDP.Etat = "Versé"
                    End Select
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_EXEMPLAIRE")) Then
                    ' Only 1 and 2 map to a copy type; any other value leaves TypeExemplaire
                    ' unset.
                    Select Case .GetDecimal(.GetOrdinal("CALENDRIER_EXEMPLAIRE"))
                        Case 1 : newDP.TypeExemplaire = "S"
                        Case 2 : newDP.TypeExemplaire = "P"
                    End Select
                End If
                '7
                If Not .IsDBNull(.GetOrdinal("UNITEADMINISTRATIVE_CODE")) Then newDP.CodeUnitAdmin = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("UNITEADMINISTRATIVE_CODE")))
                '8
                If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_CODE")) Then newDP.CodeClass = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CODECLASSIFICATION_CODE")))
                '9
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDREGLE")) Then newDP.Support = .GetInt64(.GetOrdinal("CALENDRIER_IDREGLE"))
                '10
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_NUMEROSEQUENCE")) Then newDP.NumeroSequence = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CALENDRIER_NUMEROSEQUENCE")))
                '11
                If Not .IsDBNull(.GetOrdinal("UNITEADMINISTRATIVE_DESCRIP")) Then newDP.UniteAdm_Description = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("UNITEADMINISTRATIVE_DESCRIP")))
                '12
                If Not .IsDBNull(.GetOrdinal("OBJET_CREELE")) Then newDP.DateCreation = .GetDateTime(.GetOrdinal("OBJET_CREELE"))
                '13
                m_nbrEtiquette = 0
                ' The label count goes into the class field m_nbrEtiquette and not into the
                ' entity. It is reset to 0 first so that the value from a previous row cannot
                ' carry over.
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_NBREETIQUETTE")) Then m_nbrEtiquette = Convert.ToInt32(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_NBREETIQUETTE")))
                ' A NULL or zero count becomes 1, so each row yields at least one label.
                If m_nbrEtiquette = 0 Then m_nbrEtiquette = 1
                '14
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATETRANSFERT")) Then newDP.DateTransfert = .GetDateTime(.GetOrdinal("CALENDRIER_DATETRANSFERT"))
                '15
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATEDISPOSITION")) Then newDP.DateDisposition = .GetDateTime(.GetOrdinal("CALENDRIER_DATEDISPOSITION"))
                '16
                If Not .IsDBNull(.GetOrdinal("OBJET_ID")) Then newDP.ID = .GetInt64(.GetOrdinal("OBJET_ID"))
                '18
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_CLASSEUR")) Then newDP.Classeur = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_CLASSEUR")))
                '19
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_BOITE")) Then newDP.NoBoite = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_BOITE")))
                '20
                If Not .IsDBNull(.GetOrdinal("DEPOT_CODE")) Then newDP.Depot = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DEPOT_CODE")))
                '21
                Dim idSubduniforme As Int64
                ' The three subdivision ids and the convention id stay 0 when their column is
                ' NULL, and that 0 is what reaches FormaterCodeClassComplet and
                ' FormaterCodeClassCompletTitre.
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDUNIFORME")) Then
                    idSubduniforme = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDUNIFORME"))
                End If
                '22
                Dim idSubdNominative As Int64
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDNOMINATIVE")) Then
                    idSubdNominative = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDNOMINATIVE"))
                End If
                '23
                Dim idSubdSpecifique As Int64
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDSPECIFIQUE")) Then
                    idSubdSpecifique = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDSPECIFIQUE"))
                End If
                Dim idConvention As Int64
                If Not .IsDBNull(.GetOrdinal("OBJET_IDCONVENTION")) Then
                    idConvention = .GetInt64(.GetOrdinal("OBJET_IDCONVENTION"))
                End If
                ' The full classification code is built from CodeClass and NumeroSequence, which
                ' are read earlier in this method, so those two assignments must stay above this
                ' call.
                newDP.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(newDP.CodeClass, idSubduniforme, idSubdNominative, idSubdSpecifique, idConvention, newDP.NumeroSequence, Me.Session)

                '24
                If Not .IsDBNull(.GetOrdinal("OBJET_IDPARENT")) Then newDP.IDParent = .GetInt64(.GetOrdinal("OBJET_IDPARENT"))
                '26
                If Not .IsDBNull(.GetOrdinal("OBJET_MODIFIELE")) Then newDP.DateModification = .GetDateTime(.GetOrdinal("OBJET_MODIFIELE"))
                '29
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_ANNEEFINANC")) Then newDP.AnneeFinanciere = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_ANNEEFINANC")))
                '30
                If Not .IsDBNull(.GetOrdinal("OBJET_DESCRIPTION")) Then newDP.description = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJET_DESCRIPTION")))
                '31
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_NBRECHEMISE")) Then newDP.NbrChemise = Convert.ToInt32(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_NBRECHEMISE")))
                '32
                If Not .IsDBNull(.GetOrdinal("CONTENANT_NOCONTENANT")) Then newDP.NoContenant = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CONTENANT_NOCONTENANT")))
                '33
                If Not .IsDBNull(.GetOrdinal("OBJETCONTENANT_DESCRIPTION")) Then newDP.DescriptionContenant = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJETCONTENANT_DESCRIPTION")))
                '34
                If Not .IsDBNull(.GetOrdinal("REGLECONSERVATION_CODE")) Then newDP.CodeRegle = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("REGLECONSERVATION_CODE")))
                '35
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_DESCRIPTION")) Then newDP.DescriptionLocalisation = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_DESCRIPTION")))
                '36
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_LOCAL")) Then newDP.Local = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_LOCAL")))
                '37
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_RANGEE")) Then newDP.Rangee = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_RANGEE")))
                '38
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_ETAGERE")) Then newDP.Etagere = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_ETAGERE")))
                '39
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_TABLETTE")) Then newDP.Tablette = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_TABLETTE")))
                '40
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_TIROIR")) Then newDP.Tiroir = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_TIROIR")))
                '41
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_MICROFILM")) Then newDP.Microfilm = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_MICROFILM")))
                '42
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_DISPOSITION")) Then newDP.DispositionLocalisation = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_DISPOSITION")))
                '43
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_REFERENCE")) Then newDP.ReferenceLocalisation = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_REFERENCE")))
                '44
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")) AndAlso .GetInt64(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")) > 0 Then
                    ' cas 1 : on trouve le dépôt par la localisationdebase
                    Dim auxDepot As Depot = DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")))
                    ' Depot first holds DEPOT_CODE and is replaced only when a depot id is
                    ' positive and the lookup returns a depot. The ids are tried in order: base
                    ' location, then container, then extended location. If the first positive id
                    ' finds no depot, the later ids are not tried and DEPOT_CODE stays.
                    If auxDepot IsNot Nothing Then
                        newDP.Depot = auxDepot.Code
                    End If
                ElseIf Not .IsDBNull(.GetOrdinal("CONTENANT_IDDEPOT")) AndAlso .GetInt64(.GetOrdinal("CONTENANT_IDDEPOT")) > 0 Then
                    ' cas 2 : on trouve le dépôt par le contenant
                    Dim auxDepot As Depot = DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("CONTENANT_IDDEPOT")))
                    If auxDepot IsNot Nothing Then
                        newDP.Depot = auxDepot.Code
                    End If
                ElseIf Not .IsDBNull(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")) AndAlso .GetInt64(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")) > 0 Then
                    ' cas 3 : on trouve le dépôt par la localisation extérieur
                    Dim auxDepot As Depot = DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")))
                    If auxDepot IsNot Nothing Then
                        newDP.Depot = auxDepot.Code
                    End If
                Else
                    ' When no depot id is positive, Depot is cleared, which also discards any
                    ' value read from DEPOT_CODE.
                    newDP.Depot = String.Empty
                End If

                '45
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_DATEFERMETURE")) Then newDP.DateFermeture = .GetDateTime(.GetOrdinal("DOSSIERPHYSIQUE_DATEFERMETURE"))
                ' The closing date follows the same repetitive-year rule as the opening date and
                ' reads the same flag column.
                If newDP.DateFermeture IsNot Nothing AndAlso Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF")) Then
                    If Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF"))) = "0" Then
                        If AnneeDossierRepetitif > 0 Then
                            newDP.DateFermeture = newDP.DateFermeture.Value.AddYears(AnneeDossierRepetitif - newDP.DateFermeture.Value.Year)
                        End If
                    End If
                End If

                '46
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATEDESTRUCTION")) Then newDP.DateSuppression = .GetDateTime(.GetOrdinal("CALENDRIER_DATEDESTRUCTION"))
                '47
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDOBJET")) Then newDP.DelaisConservation = GetDelaisConservation(.GetInt64(.GetOrdinal("CALENDRIER_IDOBJET")), oSession)
                '48
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDOBJET")) Then newDP.DelaiInactif = GetDelaiInactif(.GetInt64(.GetOrdinal("CALENDRIER_IDOBJET")), oSession)
                '49
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONETENDUE_CODE")) Then newDP.AdresseConservation = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONETENDUE_CODE")))

#End Region

#Region "Calcul d'éléments"
                ' Afficher la ligne du volume selon le paramètre 
                newDP.AffVolume = "1"

                'Afficher le volume ou Chemise selon paramètre
                newDP.AffichageVolume = String.Empty
                ' All three display strings start empty, so a row with one volume and at most one
                ' folder shows neither a volume nor a folder range.
                newDP.AffichageNbrChemiseDe = String.Empty
                newDP.AffichageNbrChemiseA = String.Empty
                ' m_nbrVC holds the number of folder units for this row, and it defaults to 1.
                m_nbrVC = 1
                ' Volume takes priority over folders. For example, Volume 3 gives AffichageVolume
                ' "3" and uses the caller's affVolume flag, while m_nbrVC stays 1 and the folder
                ' range stays empty.
                If newDP.Volume > 1 Then
                    newDP.AffichageVolume = newDP.Volume
                    newDP.AffVolume = affVolume
                Else
                    ' With Volume at 1 or less and NbrChemise 4, CntDe 2 gives a range of "2" to
                    ' "4" and sets m_nbrVC to 4.
                    If newDP.NbrChemise > 1 Then
                        m_nbrVC = CType(newDP.NbrChemise, Integer)
                        newDP.AffichageNbrChemiseDe = CntDe.ToString()
                        newDP.AffichageNbrChemiseA = newDP.NbrChemise.ToString
                    End If
                End If

                ' Afficher le titre du code classification   
                If affTitrePlan = "1" Then

                    ' The classification title and parent id are read only when titles are
                    ' requested, so these two columns are needed by name but left unused
                    ' otherwise.
                    If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_TITRE")) Then newDP.TitreCodeClass = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CODECLASSIFICATION_TITRE")))
                    If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_IDPARENT")) Then newDP.CodeClassIDParent = .GetInt64(.GetOrdinal("CODECLASSIFICATION_IDPARENT"))

                    ' The parent-level title is fetched when either level switch is "1", but only
                    ' affTitrePlanNiv1 is passed on to GetTitresPlan.
                    If affTitrePlanNiv1 = "1" Or affTitrePlanNiv2 = "1" Then
                        Dim titrePlan As String
                        ' CodeClassIDParent keeps its default when the parent column is NULL, and
                        ' that default is what goes to GetTitresPlan.
                        titrePlan = Me.GetTitresPlan(newDP.CodeClassIDParent, affTitrePlanNiv1)
                        If Not String.IsNullOrEmpty(titrePlan) Then
                            ' The parent titles are placed before the row's own title with an
                            ' arrow separator. For example, "Administration" and "Finances" give
                            ' "Administration ► Finances".
                            newDP.TitreCodeClass = titrePlan & " ► " & newDP.TitreCodeClass
                        End If
                    End If

                    Dim calendrierTitreCodeClassComplet As String
                    ' The subdivision title is appended after a slash only when it is not empty,
                    ' so the previous example could become "Administration ► Finances/X".
                    calendrierTitreCodeClassComplet = Calendrier.FormaterCodeClassCompletTitre(idSubduniforme, idSubdNominative, idSubdSpecifique, Me.Session)
                    If Not String.IsNullOrEmpty(calendrierTitreCodeClassComplet) Then
                        newDP.TitreCodeClass &= "/" & calendrierTitreCodeClassComplet
                    End If
                End If
#End Region
#End Region
            Else
                ' A placeholder row only gets DateTime.MinValue as its opening date, and every
                ' other field keeps its default.
                newDP.DateOuverture = DateTime.MinValue
            End If
        End With
        Return newDP
    End Function

    ''' <summary>
    ''' This builder reads by column position rather than by name, so the query's SELECT order is
    ''' binding. Columns 0 to 27 follow the field order, 28 is the classification title, 29 the
    ''' repetitive flag, 30 the classification parent id, and 31 to 34 the container number,
    ''' container description, closing date and location description. Reordering the query shifts
    ''' every field. It fills fewer fields than the name-based builder, but it adds PrintBox and
    ''' PrintDepot.
    ''' </summary>
    Private Function CreateDossierPhysiqueExportFromDataReader(ByVal oSession As Commun.DAL.DALSession,
                                                               ByRef objReader As SqlDataReader,
                                                               ByVal affVolume As String,
                                                               ByVal affTitrePlan As String,
                                                               ByVal affTitrePlanNiv1 As String,
                                                               ByVal affTitrePlanNiv2 As String,
                                                               ByVal EmptyLine As Boolean,
                                                               ByVal CntDe As Integer,
                                                               ByVal AnneeDossierRepetitif As Integer) As DossierPhysiqueReportEntity
        Dim newDP As New DossierPhysiqueReportEntity
        With objReader
            newDP.OSession = oSession
            ' Apart from reading by position, the field mapping, state and copy codes and year
            ' shift here match the name-based builder.
            If EmptyLine = False Then
#Region "Elements BD/Calcul Volume et Chemise"
                '1
                If Not .IsDBNull(0) Then newDP.Convention = Commun.DAL.BaseDAL.EncodeString(.GetString(0))
                '2
                If Not .IsDBNull(1) Then newDP.Titre = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
                '3
                If Not .IsDBNull(2) Then newDP.Volume = Convert.ToInt64(.GetDecimal(2))
                '4
                If Not .IsDBNull(3) Then newDP.DateOuverture = .GetDateTime(3)
                ' Column 29 holds the repetitive flag and is read here, before the columns that
                ' come between, because the opening date needs it straight away.
                If newDP.DateOuverture IsNot Nothing AndAlso Not .IsDBNull(29) Then
                    If Commun.DAL.BaseDAL.EncodeString(.GetString(29)) = "0" Then
                        If AnneeDossierRepetitif > 0 Then
                            newDP.DateOuverture = newDP.DateOuverture.Value.AddYears(AnneeDossierRepetitif - newDP.DateOuverture.Value.Year)
                        End If
                    End If
                End If
                '5
                If Not .IsDBNull(4) Then
                    Select Case .GetDecimal(4)
                        Case 0 : newDP.Etat = "Actif"
                        Case 1 : newDP.Etat = "Semi-Actif"
                        Case 2 : newDP.Etat = "Inactif"
                        Case 3 : newDP.Etat = "Détruit"
                        Case 4 : newDP.Etat = "Versé"
                    End Select
                End If
                If Not .IsDBNull(5) Then
                    Select Case .GetDecimal(5)
                        Case 1 : newDP.TypeExemplaire = "S"
                        Case 2 : newDP.TypeExemplaire = "P"
                    End Select
                End If
                '7
                If Not .IsDBNull(6) Then newDP.CodeUnitAdmin = Commun.DAL.BaseDAL.EncodeString(.GetString(6))
                '8
                If Not .IsDBNull(7) Then newDP.CodeClass = Commun.DAL.BaseDAL.EncodeString(.GetString(7))
                '9
                If Not .IsDBNull(8) Then newDP.Support = .GetInt64(8)
                '10
                If Not .IsDBNull(9) Then newDP.NumeroSequence = Commun.DAL.BaseDAL.EncodeString(.GetString(9))
                '11
                If Not .IsDBNull(10) Then newDP.UniteAdm_Description = Commun.DAL.BaseDAL.EncodeString(.GetString(10))
                '12
                If Not .IsDBNull(11) Then newDP.DateCreation = .GetDateTime(11)
                '13
                m_nbrEtiquette = 0
                ' The label count follows the same rule as in the name-based builder: reset to 0,
                ' then NULL or 0 becomes 1, stored in m_nbrEtiquette.
                If Not .IsDBNull(12) Then m_nbrEtiquette = Convert.ToInt32(.GetDecimal(12))
                If m_nbrEtiquette = 0 Then m_nbrEtiquette = 1
                '14
                If Not .IsDBNull(13) Then newDP.DateTransfert = .GetDateTime(13)
                '15
                If Not .IsDBNull(14) Then newDP.DateDisposition = .GetDateTime(14)
                '16
                If Not .IsDBNull(15) Then newDP.ID = .GetInt64(15)
                '18
                If Not .IsDBNull(16) Then newDP.Classeur = Commun.DAL.BaseDAL.EncodeString(.GetString(16))
                '19
                If Not .IsDBNull(17) Then newDP.NoBoite = Commun.DAL.BaseDAL.EncodeString(.GetString(17))
                '20
                If Not .IsDBNull(18) Then newDP.Depot = Commun.DAL.BaseDAL.EncodeString(.GetString(18))
                '21
                Dim idSubduniforme As Int64
                If Not .IsDBNull(19) Then
                    idSubduniforme = .GetInt64(19)
                End If
                '22
                Dim idSubdNominative As Int64
                If Not .IsDBNull(20) Then
                    idSubdNominative = .GetInt64(20)
                End If
                '23
                Dim idSubdSpecifique As Int64
                If Not .IsDBNull(21) Then
                    idSubdSpecifique = .GetInt64(21)
                End If
                '24
                Dim idConvention As Int64
                If Not .IsDBNull(22) Then
                    idConvention = .GetInt64(22)
                End If
                ' As in the other builder, CodeClass and NumeroSequence must already be read, from
                ' positions 7 and 9, before this call.
                newDP.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(newDP.CodeClass, idSubduniforme, idSubdNominative, idSubdSpecifique, idConvention, newDP.NumeroSequence, Me.Session)

                '25
                If Not .IsDBNull(23) Then newDP.IDParent = .GetInt64(23)
                '26
                If Not .IsDBNull(24) Then newDP.DateModification = .GetDateTime(24)
                '29
                If Not .IsDBNull(25) Then newDP.AnneeFinanciere = Commun.DAL.BaseDAL.EncodeString(.GetString(25))
                '30
                If Not .IsDBNull(26) Then newDP.description = Commun.DAL.BaseDAL.EncodeString(.GetString(26))
                '31
                If Not .IsDBNull(27) Then newDP.NbrChemise = Convert.ToInt32(.GetDecimal(27))
                '32
                If Not .IsDBNull(31) Then newDP.NoContenant = Commun.DAL.BaseDAL.EncodeString(.GetString(31))
                '33
                If Not .IsDBNull(32) Then newDP.DescriptionContenant = Commun.DAL.BaseDAL.EncodeString(.GetString(32))
                '45
                If Not .IsDBNull(33) Then newDP.DateFermeture = .GetDateTime(33)
                ' The closing date from position 33 is shifted to the target year only under the
                ' same flag and target-year conditions as the opening date.
                If newDP.DateFermeture IsNot Nothing AndAlso Not .IsDBNull(29) Then
                    If Commun.DAL.BaseDAL.EncodeString(.GetString(29)) = "0" Then
                        If AnneeDossierRepetitif > 0 Then
                            newDP.DateFermeture = newDP.DateFermeture.Value.AddYears(AnneeDossierRepetitif - newDP.DateFermeture.Value.Year)
                        End If
                    End If
                End If
                '35
                If Not .IsDBNull(34) Then newDP.DescriptionLocalisation = Commun.DAL.BaseDAL.EncodeString(.GetString(34))

#End Region

#Region "Calcul"

                ' Afficher la ligne du volume selon le paramètre 
                newDP.AffVolume = "1"

                'Afficher le volume ou Chemise selon paramètre
                newDP.AffichageVolume = String.Empty
                newDP.AffichageNbrChemiseDe = String.Empty
                newDP.AffichageNbrChemiseA = String.Empty
                m_nbrVC = 1
                If newDP.Volume > 1 Then
                    newDP.AffichageVolume = newDP.Volume
                    newDP.AffVolume = affVolume
                Else
                    If newDP.NbrChemise > 1 Then
                        m_nbrVC = CType(newDP.NbrChemise, Integer)
                        newDP.AffichageNbrChemiseDe = CntDe.ToString()
                        newDP.AffichageNbrChemiseA = newDP.NbrChemise.ToString
                    End If
                End If

                ' Afficher le titre du code classification   
                If affTitrePlan = "1" Then

                    ' The title comes from position 28 and the parent id from position 30, and
                    ' both are read only when affTitrePlan is "1".
                    If Not .IsDBNull(28) Then newDP.TitreCodeClass = Commun.DAL.BaseDAL.EncodeString(.GetString(28))

                    If Not .IsDBNull(30) Then newDP.CodeClassIDParent = .GetInt64(30)

                    If affTitrePlanNiv1 = "1" Or affTitrePlanNiv2 = "1" Then
                        Dim titrePlan As String
                        titrePlan = Me.GetTitresPlan(newDP.CodeClassIDParent, affTitrePlanNiv1)
                        If Not String.IsNullOrEmpty(titrePlan) Then
                            newDP.TitreCodeClass = titrePlan & " ► " & newDP.TitreCodeClass
                        End If
                    End If
                    Dim calendrierTitreCodeClassComplet As String
                    calendrierTitreCodeClassComplet = Calendrier.FormaterCodeClassCompletTitre(idSubduniforme, idSubdNominative, idSubdSpecifique, Me.Session)
                    If Not String.IsNullOrEmpty(calendrierTitreCodeClassComplet) Then
                        newDP.TitreCodeClass &= "/" & calendrierTitreCodeClassComplet
                    End If
                End If

                ' The print box and depot are resolved from the file's detailed content entry,
                ' found by newDP.ID, so the ID from position 15 must be read before this point.
                Dim oContenuDetaille As ContenuDetaille = New ContenuDetailleContexte().ObtenirContenuDetaillePar(newDP.ID)
                Dim oContenant As Contenant = Nothing
                Dim oLocalisationDeBase As LocalisationDeBase = Nothing
                Dim locContexte As LocalisationDeBaseContexte = New LocalisationDeBaseContexte
                ' When a content entry exists, the box number and depot code come from its
                ' container, and the base location is not consulted.
                If oContenuDetaille IsNot Nothing Then
                    oContenant = Contenant.GetContenantSimple(oContenuDetaille.IdContenant, Session)
                    newDP.PrintBox = oContenant.NoContenant
                    newDP.PrintDepot = oContenant.CodeDepot
                Else
                    'si caisson pas trouvé, utiliser LocalisationDeBase
                    oLocalisationDeBase = locContexte.ObtenirUneLocalisationDeBaseSelonDosPhys(newDP.ID)
                    ' Without a content entry, the base location supplies the box only when its
                    ' Boite is non-empty, and the depot only when its IdDepot is positive and
                    ' resolves to a depot. Otherwise the print fields keep their defaults.
                    If oLocalisationDeBase IsNot Nothing AndAlso Not String.IsNullOrEmpty(oLocalisationDeBase.Boite) Then
                        newDP.PrintBox = oLocalisationDeBase.Boite
                    End If
                    If oLocalisationDeBase IsNot Nothing AndAlso oLocalisationDeBase.IdDepot > 0 Then
                        Dim prtDep As Depot = DepotContexte.ObtenirUnDepot(Me.Session, oLocalisationDeBase.IdDepot)
                        If prtDep IsNot Nothing Then
                            newDP.PrintDepot = prtDep.Code
                        End If
                    End If
                End If

#End Region
            Else
                ' An export placeholder clears the main text fields and sets the opening date to
                ' MinValue, so a blank line prints as empty cells. Fields not listed here, such as
                ' the dates other than the opening date, keep their defaults.
                newDP.Convention = String.Empty
                newDP.Titre = String.Empty
                newDP.DateOuverture = DateTime.MinValue
                newDP.Etat = String.Empty
                newDP.TypeExemplaire = String.Empty
                newDP.CodeUnitAdmin = String.Empty
                newDP.CodeClass = String.Empty
                newDP.Support = String.Empty
                newDP.NumeroSequence = String.Empty
                newDP.UniteAdm_Description = String.Empty
                newDP.AffVolume = String.Empty
                newDP.Classeur = String.Empty
                newDP.NoBoite = String.Empty
                newDP.Depot = String.Empty
                newDP.AnneeFinanciere = String.Empty
                newDP.description = String.Empty
            End If
        End With
        Return newDP
    End Function

End Class
