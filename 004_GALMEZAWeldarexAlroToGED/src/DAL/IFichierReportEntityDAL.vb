' Declares report queries that return FichierReportEntity rows: a document listing, a duplicate
' listing and space statistics for administrative units.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL

Public Interface IFichierReportEntityDAL
#Region "Methodes"

    Function GetFichierListeRapport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String,
                                ByVal de As String, ByVal a As String, ByVal seqDe As String, ByVal seqA As String,
                                ByVal etat As String(), ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long)) As List(Of FichierReportEntity)

    Function GetDoublonFichier(ByVal oSession As DALSession, ByVal idConvention As Long) As List(Of FichierReportEntity)


    ''' <summary>
    ''' Receives the administrative units as a SortableBindingList of UniteAdministrative objects
    ''' rather than ids, together with Parametres and a loadNoUnitAdm flag.
    ''' </summary>
    Function GetStatsSpaceUnits(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal params As Parametres, ByVal lstAdminUnits As SortableBindingList(Of UniteAdministrative), ByVal loadNoUnitAdm As Boolean) As List(Of FichierReportEntity)
#End Region

End Interface
End Namespace
