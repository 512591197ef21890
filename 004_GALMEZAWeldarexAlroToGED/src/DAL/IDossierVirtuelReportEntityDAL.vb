' Declares a single label query for DossierVirtuelReportEntity rows, filtered by Choix, code and
' sequence pairs or a multiple-selection list, with a LabelPosition.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Namespace DAL
Public Interface IDossierVirtuelReportEntityDAL
#Region "Methodes"


    Function GetDossierVirtuelLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal Choix As String, ByVal Codede As String, ByVal Codea As String, ByVal seqDe As String, ByVal seqA As String, ByVal selectionMult As List(Of String), ByVal LabelPosition As Integer) As List(Of DossierVirtuelReportEntity)

#End Region


End Interface
End Namespace
