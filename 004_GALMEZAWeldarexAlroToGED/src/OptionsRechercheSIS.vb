Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun

''' <summary>
''' One advanced search option in a two-level tree. Parents have ParentId 0, and each child carries
''' the Id of its parent.
''' </summary>
Public Class OptionsRechercheSIS
#Region "Champs Const"
    ''' <summary>
    ''' Parent codes are stored in the Code of the four parent entries. They are not OPTnnn codes,
    ''' and the Get* filter methods never return them, because each filter selects entries by
    ''' ParentId and parents have ParentId 0.
    ''' </summary>
    Private Const PARENT_RECHERCHEAVANCEE = "Parent_RechercheAvancee"
    Private Const PARENT_INTERVALLES = "Parent_Intervalles"
    Private Const PARENT_LOCALISATION = "Parent_Localisation"
    Private Const PARENT_AUTRESOPTION = "Parent_AutresOptions"
    ''' <summary>
    ''' Parent ids leave room for their children: 2 to 18 sit under 1, 101 to 105 under 100, 201 to
    ''' 204 under 200, and 301 to 302 under 300.
    ''' </summary>
    Private Const PARENT_ID_RECHERCHEAVANCEE As Integer = 1
    ''' <summary>
    ''' These ids are used both when the list is built and when the filter methods below select
    ''' children. A change here therefore moves the whole category at once, but each child's literal
    ''' Id stays as written in GetAllOptionsRechercheSIS.
    ''' </summary>
    Private Const PARENT_ID_INTERVALLES As Integer = 100
    Private Const PARENT_ID_LOCALISATION As Integer = 200
    Private Const PARENT_ID_AUTRESOPTIONS As Integer = 300

    ''' <summary>
    ''' These codes are sent to the search service and also serve as resource keys for the localized
    ''' descriptions. Ids and codes do not run in step, since OPT028 has Id 18.
    ''' </summary>
    Public Const RechercheAvancee_TypeObjetDocumentPhysique As String = "OPT001"
    ''' <summary>
    ''' The codes are public so that callers can compare a selected code against a named constant
    ''' instead of a literal, as GetAllOptionsTypeObjet does.
    ''' </summary>
    Public Const RechercheAvancee_TypeObjetDossierPhysique As String = "OPT002"
    Public Const RechercheAvancee_TypeObjetContenuSommaire As String = "OPT003"
    Public Const RechercheAvancee_TypeObjetDossierClassement As String = "OPT004"
    Public Const RechercheAvancee_TypeObjetDossierGID As String = "OPT005"
    Public Const RechercheAvancee_TypeObjetURL As String = "OPT006"
    Public Const RechercheAvancee_TypeObjetFichier As String = "OPT007"
    Public Const RechercheAvancee_TypeObjetCourriel As String = "OPT008"
    Public Const RechercheAvancee_TypeObjetContenant As String = "OPT009"
    Public Const RechercheAvancee_TypeObjetRaccourci As String = "OPT010"
    Public Const RechercheAvancee_TypeObjetFicheDescriptive As String = "OPT011"
    Public Const RechercheAvancee_Etats As String = "OPT012"
    Public Const RechercheAvancee_Exemplaire As String = "OPT013"
    Public Const RechercheAvancee_Conventions As String = "OPT014"
    Public Const RechercheAvancee_DateCreation As String = "OPT015"
    Public Const RechercheAvancee_AnneeFinanciere As String = "OPT016"
    Public Const RechercheAvancee_Dossier365 As String = "OPT028"

    ''' <summary>
    ''' Given the full list, GetAllOptionsIntervalles returns exactly these five codes, because each
    ''' one is built with ParentId 100.
    ''' </summary>
    Public Const Intervalles_UnitesAdministratives As String = "OPT017"
    Public Const Intervalles_CodeClassification As String = "OPT018"
    Public Const Intervalles_SubdivisionUniforme As String = "OPT019"
    Public Const Intervalles_SubdivisionSpecifique As String = "OPT020"
    Public Const Intervalles_SubdivisionNominative As String = "OPT021"

    ''' <summary>
    ''' Given the full list, GetAllOptionsLocalisation returns exactly these four codes, because
    ''' each one is built with ParentId 200.
    ''' </summary>
    Public Const Localisation_Local As String = "OPT022"
    Public Const Localisation_Boite As String = "OPT023"
    Public Const Localisation_Depot As String = "OPT024"
    Public Const Localisation_NoContenant As String = "OPT025"

    ''' <summary>
    ''' Given the full list, GetAllOptionsAutresOptions returns exactly these two codes, because
    ''' each one is built with ParentId 300.
    ''' </summary>
    Public Const AutresOptions_Metadonnee As String = "OPT026"
    Public Const AutresOptions_AccesProprietes As String = "OPT027"

#End Region

    ''' <summary>
    ''' Within a list built by GetAllOptionsRechercheSIS, every Id appears once: 1, 100, 200 and 300
    ''' for parents, then 2 to 18, 101 to 105, 201 to 204 and 301 to 302.
    ''' </summary>
    Private m_Id As Integer
    Private m_code As String
    Private m_description As String
    ''' <summary>
    ''' The parent/child link lives only in this field. The filter methods read ParentId and never
    ''' Id, so an entry's category depends solely on this value.
    ''' </summary>
    Private m_ParentId As Integer

    ''' <summary>
    ''' Values are stored exactly as given, with no checks. Description can be Nothing when the
    ''' resource lookup finds no key for the current culture.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal parentId As Integer)
        m_Id = id
        m_code = code
        m_description = description
        m_ParentId = parentId
    End Sub

    ''' <summary>
    ''' Leaves Id and ParentId at 0 and Code and Description at Nothing. With ParentId 0 such an
    ''' instance looks like a parent, so none of the category filters return it until ParentId is
    ''' set.
    ''' </summary>
    Public Sub New()
        'Do Nothing
    End Sub

    Public Property Code() As String
        Get
            Return m_code
        End Get
        Set(value As String)
            m_code = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(value As String)
            m_description = value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return m_Id
        End Get
        Set(value As Integer)
            m_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Setting ParentId after construction moves the entry into whichever category matches the new
    ''' value, since the filters compare against this property each time they run.
    ''' </summary>
    Public Property ParentId() As Integer
        Get
            Return m_ParentId
        End Get
        Set(value As Integer)
            m_ParentId = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the full flat list, parents included, and rebuilds it on every call. Descriptions
    ''' are read for the current UI culture.
    ''' </summary>
    Public Shared Function GetAllOptionsRechercheSIS() As OptionsRechercheSISList
        ' A fresh list is built on every call, so a caller may reorder or edit the result without
        ' affecting other callers.
        Dim lstOptions As New OptionsRechercheSISList()
        ' Inferred as the ResourceManager of the OptionsRechercheSIS resources. Its GetString with
        ' no culture argument uses the current UI culture and returns Nothing when a key is
        ' absent.
        Dim ResSysGED = My.Resources.OptionsRechercheSIS.ResourceManager
        ' Parent codes are the Parent_ names rather than OPTnnn, so their text comes from the
        ' ParentOption_ keys instead.
        lstOptions.Add(New OptionsRechercheSIS(PARENT_ID_RECHERCHEAVANCEE, PARENT_RECHERCHEAVANCEE, ResSysGED.GetString("ParentOption_RechercheAvancee"), 0))
        lstOptions.Add(New OptionsRechercheSIS(PARENT_ID_INTERVALLES, PARENT_INTERVALLES, ResSysGED.GetString("ParentOption_Intervalles"), 0))
        lstOptions.Add(New OptionsRechercheSIS(PARENT_ID_LOCALISATION, PARENT_LOCALISATION, ResSysGED.GetString("ParentOption_Localisation"), 0))
        lstOptions.Add(New OptionsRechercheSIS(PARENT_ID_AUTRESOPTIONS, PARENT_AUTRESOPTION, ResSysGED.GetString("ParentOption_AutresOptions"), 0))

        ' Child ids are literals, not derived from the parent constants. A new child needs an
        ' unused id inside its parent's block and the parent constant as the last argument. The
        ' category filters depend only on that last argument.
        lstOptions.Add(New OptionsRechercheSIS(2, RechercheAvancee_TypeObjetDocumentPhysique, ResSysGED.GetString(RechercheAvancee_TypeObjetDocumentPhysique), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(3, RechercheAvancee_TypeObjetDossierPhysique, ResSysGED.GetString(RechercheAvancee_TypeObjetDossierPhysique), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(4, RechercheAvancee_TypeObjetContenuSommaire, ResSysGED.GetString(RechercheAvancee_TypeObjetContenuSommaire), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(5, RechercheAvancee_TypeObjetDossierClassement, ResSysGED.GetString(RechercheAvancee_TypeObjetDossierClassement), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(6, RechercheAvancee_TypeObjetDossierGID, ResSysGED.GetString(RechercheAvancee_TypeObjetDossierGID), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(7, RechercheAvancee_TypeObjetURL, ResSysGED.GetString(RechercheAvancee_TypeObjetURL), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(8, RechercheAvancee_TypeObjetFichier, ResSysGED.GetString(RechercheAvancee_TypeObjetFichier), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(9, RechercheAvancee_TypeObjetCourriel, ResSysGED.GetString(RechercheAvancee_TypeObjetCourriel), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(10, RechercheAvancee_TypeObjetContenant, ResSysGED.GetString(RechercheAvancee_TypeObjetContenant), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(11, RechercheAvancee_TypeObjetRaccourci, ResSysGED.GetString(RechercheAvancee_TypeObjetRaccourci), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(12, RechercheAvancee_TypeObjetFicheDescriptive, ResSysGED.GetString(RechercheAvancee_TypeObjetFicheDescriptive), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(13, RechercheAvancee_Etats, ResSysGED.GetString(RechercheAvancee_Etats), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(14, RechercheAvancee_Exemplaire, ResSysGED.GetString(RechercheAvancee_Exemplaire), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(15, RechercheAvancee_Conventions, ResSysGED.GetString(RechercheAvancee_Conventions), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(16, RechercheAvancee_DateCreation, ResSysGED.GetString(RechercheAvancee_DateCreation), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(17, RechercheAvancee_AnneeFinanciere, ResSysGED.GetString(RechercheAvancee_AnneeFinanciere), PARENT_ID_RECHERCHEAVANCEE))
        lstOptions.Add(New OptionsRechercheSIS(18, RechercheAvancee_Dossier365, ResSysGED.GetString(RechercheAvancee_Dossier365), PARENT_ID_RECHERCHEAVANCEE))

        lstOptions.Add(New OptionsRechercheSIS(101, Intervalles_UnitesAdministratives, ResSysGED.GetString(Intervalles_UnitesAdministratives), PARENT_ID_INTERVALLES))
        lstOptions.Add(New OptionsRechercheSIS(102, Intervalles_CodeClassification, ResSysGED.GetString(Intervalles_CodeClassification), PARENT_ID_INTERVALLES))
        lstOptions.Add(New OptionsRechercheSIS(103, Intervalles_SubdivisionUniforme, ResSysGED.GetString(Intervalles_SubdivisionUniforme), PARENT_ID_INTERVALLES))
        lstOptions.Add(New OptionsRechercheSIS(104, Intervalles_SubdivisionSpecifique, ResSysGED.GetString(Intervalles_SubdivisionSpecifique), PARENT_ID_INTERVALLES))
        lstOptions.Add(New OptionsRechercheSIS(105, Intervalles_SubdivisionNominative, ResSysGED.GetString(Intervalles_SubdivisionNominative), PARENT_ID_INTERVALLES))

        ' Location children use ids 201 to 204, and their codes OPT022 to OPT025 double as
        ' resource keys, just as in the blocks above.
        lstOptions.Add(New OptionsRechercheSIS(201, Localisation_Local, ResSysGED.GetString(Localisation_Local), PARENT_ID_LOCALISATION))
        lstOptions.Add(New OptionsRechercheSIS(202, Localisation_Boite, ResSysGED.GetString(Localisation_Boite), PARENT_ID_LOCALISATION))
        lstOptions.Add(New OptionsRechercheSIS(203, Localisation_Depot, ResSysGED.GetString(Localisation_Depot), PARENT_ID_LOCALISATION))
        lstOptions.Add(New OptionsRechercheSIS(204, Localisation_NoContenant, ResSysGED.GetString(Localisation_NoContenant), PARENT_ID_LOCALISATION))

        lstOptions.Add(New OptionsRechercheSIS(301, AutresOptions_Metadonnee, ResSysGED.GetString("OPT0026"), PARENT_ID_AUTRESOPTIONS))
        lstOptions.Add(New OptionsRechercheSIS(302, AutresOptions_AccesProprietes, ResSysGED.GetString("OPT0027"), PARENT_ID_AUTRESOPTIONS))

        ' Sorting by localized Description mixes parents and children, and the order changes with
        ' the language. Callers must group by ParentId, not by position.
        lstOptions.SortList("Description", ListSortDirection.Ascending)
        Return lstOptions
    End Function

#Region "List pour le renvoi au service"
    ''' <summary>
    ''' Cette fonctio retourne les options de type objet
    ''' </summary>
    Public Shared Function GetAllOptionsTypeObjet(optionRechercheLst As List(Of String)) As List(Of String)
        ' Keeps only the object-type codes OPT001 to OPT011, in input order and with duplicates
        ' kept. OPT012 to OPT016 and OPT028 are dropped. An empty input gives an empty list.
        Dim lstOptions As New List(Of String)
        ' optionRechercheLst must not be Nothing, because For Each over Nothing throws
        ' NullReferenceException. Example: {"OPT012","OPT001","OPT007","OPT001"} gives
        ' {"OPT001","OPT007","OPT001"}, since OPT012 is a state option rather than an object type
        ' and the repeated OPT001 is kept.
        For Each codeOption In optionRechercheLst
            ' Codes are matched against the named constants, so an input code with other text,
            ' such as a parent code like Parent_RechercheAvancee, never matches and is left out.
            If codeOption = RechercheAvancee_TypeObjetContenant OrElse
                    codeOption = RechercheAvancee_TypeObjetContenuSommaire OrElse
                    codeOption = RechercheAvancee_TypeObjetCourriel OrElse
                    codeOption = RechercheAvancee_TypeObjetDocumentPhysique OrElse
                    codeOption = RechercheAvancee_TypeObjetDossierClassement OrElse
                    codeOption = RechercheAvancee_TypeObjetDossierClassement OrElse
                    codeOption = RechercheAvancee_TypeObjetDossierGID OrElse
                    codeOption = RechercheAvancee_TypeObjetDossierPhysique OrElse
                    codeOption = RechercheAvancee_TypeObjetFicheDescriptive OrElse
                    codeOption = RechercheAvancee_TypeObjetFichier OrElse
                    codeOption = RechercheAvancee_TypeObjetRaccourci OrElse
                    codeOption = RechercheAvancee_TypeObjetURL Then
                lstOptions.Add(codeOption)
            End If
        Next
        Return lstOptions
    End Function

    ''' <summary>
    ''' Works on any OptionsRechercheSISList, not only one from GetAllOptionsRechercheSIS. On that
    ''' full list it yields 17 codes (OPT001 to OPT016 and OPT028), ordered by their localized
    ''' descriptions because the list was sorted before being returned.
    ''' </summary>
    Public Shared Function GetAllOptionsRechercheAvancee(optionRecherchelst As OptionsRechercheSISList) As List(Of String)
        ' Returns the codes of the direct children of the advanced search parent, in list order.
        ' Parents have ParentId 0 and are never returned.
        Dim lstOptions As New List(Of String)
        ' Each entry is tested on its own, so an empty list gives an empty result. Entries built
        ' with the parameterless constructor have ParentId 0 and are skipped.
        For Each optionRecherche In optionRecherchelst
            If optionRecherche.ParentId = PARENT_ID_RECHERCHEAVANCEE Then
                lstOptions.Add(optionRecherche.Code)
            End If
        Next
        Return lstOptions
    End Function

    ''' <summary>
    ''' On the full list this yields the five codes OPT017 to OPT021, in the order the description
    ''' sort left them.
    ''' </summary>
    Public Shared Function GetAllOptionsIntervalles(optionRecherchelst As OptionsRechercheSISList) As List(Of String)
        ' Same filtering for the ranges category, which takes only the children whose ParentId is
        ' 100.
        Dim lstOptions As New List(Of String)
        ' Only ParentId is compared, so a hand-built entry with ParentId 100 is returned whatever
        ' its Id or Code.
        For Each optionRecherche In optionRecherchelst
            If optionRecherche.ParentId = PARENT_ID_INTERVALLES Then
                lstOptions.Add(optionRecherche.Code)
            End If
        Next
        Return lstOptions
    End Function

    ''' <summary>
    ''' On the full list this yields the four codes OPT022 to OPT025, in description order.
    ''' </summary>
    Public Shared Function GetAllOptionsLocalisation(optionRecherchelst As OptionsRechercheSISList) As List(Of String)
        ' Same filtering for the location category, which takes only the children whose ParentId
        ' is 200.
        Dim lstOptions As New List(Of String)
        ' As in the other filters, the list must not be Nothing, and list order is kept in the
        ' result.
        For Each optionRecherche In optionRecherchelst
            If optionRecherche.ParentId = PARENT_ID_LOCALISATION Then
                lstOptions.Add(optionRecherche.Code)
            End If
        Next
        Return lstOptions
    End Function

    ''' <summary>
    ''' On the full list this yields the two codes OPT026 and OPT027, in description order.
    ''' </summary>
    Public Shared Function GetAllOptionsAutresOptions(optionRecherchelst As OptionsRechercheSISList) As List(Of String)
        ' Same filtering for the other options category, which takes only the children whose
        ' ParentId is 300.
        Dim lstOptions As New List(Of String)
        ' Parents never appear here, since no entry built with ParentId 0 can equal 300.
        For Each optionRecherche In optionRecherchelst
            If optionRecherche.ParentId = PARENT_ID_AUTRESOPTIONS Then
                lstOptions.Add(optionRecherche.Code)
            End If
        Next
        Return lstOptions
    End Function


#End Region

End Class
''' <summary>
''' Declares no members of its own. Its sorting and binding come from SortableBindingList, and
''' GetAllOptionsRechercheSIS relies on that base class through the SortList call.
''' </summary>
Public Class OptionsRechercheSISList
    Inherits SortableBindingList(Of OptionsRechercheSIS)
End Class
