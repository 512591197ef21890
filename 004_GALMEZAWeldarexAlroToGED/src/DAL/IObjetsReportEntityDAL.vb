' Declares report queries that take a Commun.DAL.DALSession first, then a convention id, and
' return a List(Of ObjetsReportEntity). Seven of them narrow rows by a selectionNoSeq list of
' Strings. Four of them add paired De and A String bounds. The two statistics queries take
' DateTime bounds instead.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IObjetsReportEntityDAL
        ''' <summary>
        ''' The six interval Strings come in De and A pairs for repondant, nom and prenom.
        ''' GetResumeDocument repeats this exact parameter list.
        ''' </summary>
        Function GetBordereauTransmission(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity)

        Function GetResumeDocument(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity)

        Function GetImpObjet(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal objectType As String) As List(Of ObjetsReportEntity)

        ''' <summary>
        ''' DateTime is a value type, so Nothing passed for either bound arrives as
        ''' DateTime.MinValue. GetStatsElimination has the same shape.
        ''' </summary>
        Function GetStatsRepondant(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal ucDateReceptionDe As DateTime, ByVal ucDateReceptionA As DateTime) As List(Of ObjetsReportEntity)

        Function GetStatsElimination(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal ucDateEliminationDe As DateTime, ByVal ucDateEliminationA As DateTime) As List(Of ObjetsReportEntity)

        Function GetReferencesObjet(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String)) As List(Of ObjetsReportEntity)

        ''' <summary>
        ''' GetFicheTransmission and GetFicheTransmissionParCommande share this exact signature.
        ''' TraitementParGestionTaches and IdsTaches are passed together with a taskNumberActivate
        ''' flag.
        ''' </summary>
        Function GetFicheTransmission(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal intervDeAuteur As String, ByVal intervAAuteur As String, ByVal intervDeDestinataire As String, ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity)

        Function GetFicheTransmissionParCommande(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal intervDeAuteur As String, ByVal intervAAuteur As String, ByVal intervDeDestinataire As String, ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity)

        ''' <summary>
        ''' Takes the task parameters of GetFicheTransmission but none of its author or recipient
        ''' bounds.
        ''' </summary>
        Function GetSommaireCorrespondance(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity)

        ''' <summary>
        ''' Unlike the methods above, IdsTaches is a single String rather than a List(Of Long), and
        ''' isEVDAVEL is added.
        ''' </summary>
        Function GetTableauSommaireCorrespondance(oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal IdsTaches As String, ByVal taskNumberActivate As Boolean, ByVal isEVDAVEL As Boolean) As List(Of ObjetsReportEntity)
    End Interface
End Namespace
