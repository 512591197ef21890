' Declares read access to a set of EVDAVEL view types. Every view except EVDAVEL_SYST_ETAPE has a
' Count function returning a Long next to a GetAll function that returns a List of that view's
' type. Six of the GetAll functions take a lastDateExtraction argument; the other three take no
' argument at all.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

    Public Interface IMEES_VuesDAL

        Function CountTotalUnitesAdmin() As Long
        ''' <summary>
        ''' lastDateExtraction is a Nullable(Of DateTime), so a caller may pass Nothing. Five other
        ''' GetAll functions here take this same parameter.
        ''' </summary>
        Function GetAllUnitesAdmin(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_UniteAdmin)
        Function CountTotalIndividus() As Long
        Function GetAllIndividus(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_Individu)
        Function CountTotalIndividusUnitesAdmin() As Long
        ''' <summary>
        ''' Unlike its neighbours, this takes no lastDateExtraction argument. GetAllEtape and
        ''' GetAllDestinatairesTaches take none either.
        ''' </summary>
        Function GetAllIndividusUnitesAdmin() As List(Of EVDAVEL_Vue_Individu_Unite_Admin)
        Function CountTotalIndividusFonctions() As Long
        Function GetAllIndividusFonctions(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_Individu_Fonction)
        Function CountTotalTaches() As Long
        Function GetAllTaches(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_Tache)
        Function CountTotalDocuments() As Long
        Function GetAllDocuments(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_Document)
        Function CountTotalDossiers() As Long
        Function GetAllDossiers(ByVal lastDateExtraction As Nullable(Of DateTime)) As List(Of EVDAVEL_Vue_Dossier)
        ''' <summary>
        ''' This is the only list here with no Count partner, and its element type is
        ''' EVDAVEL_SYST_ETAPE rather than a Vue type.
        ''' </summary>
        Function GetAllEtape() As List(Of EVDAVEL_SYST_ETAPE)
        Function CountTotalDestinatairesTaches() As Long
        Function GetAllDestinatairesTaches() As List(Of EVDAVEL_Vue_Destn_Tache)


    End Interface
End Namespace
