' Declares access to Parametres records. It covers insert, delete and update of a whole
' Parametres; fetches by id, as a list or by convention; and getters and updaters for single
' settings keyed by idConvention.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IParametresDAL

#Region " méthodes d'accès aux données "
        'Methodes "statiques" applicables à toute les classes avec structure similaire.

        Sub InsererUnParametre(ByVal oParametres As Parametres)
        Sub SupprimerUnParametre(ByVal oParametres As Parametres)
        Sub MettreAJourUnParametre(ByVal oParametres As Parametres)

        ''' <summary>
        ''' ObtenirUnParametre and ObtenirUnSeulParametre share the same signature, Long to
        ''' Parametres, so the signature alone does not tell them apart.
        ''' </summary>
        Function ObtenirUnParametre(ByVal id As Long) As Parametres
        Function ObtenirUnSeulParametre(ByVal id As Long) As Parametres
        Function ObtenirParametreList() As SortableBindingList(Of Parametres)
        Function ObtenirParametreSelonConvention(ByVal idConvention As Long) As Parametres
        Function CountIsSecurityOnConvention() As Long
        ''' <summary>
        ''' Incr is an Integer, so the type lets a caller pass a negative step as well as a positive
        ''' one.
        ''' </summary>
        Sub UpdateNbrObjSuppr(ByVal idConvention As Long, ByVal Incr As Integer)
        Sub UpdateNextResolutionNumber(ByVal idConvention As Long, ByVal NextResolutionNumber As Long)
        Function GetParamAutoLockModifyFile(ByVal idConvention As Long) As Boolean
        Function GetParamSequenceSeparator(ByVal idConvention As Long) As String
        ''' <summary>
        ''' Returns a Boolean and also writes isManagePermissiveSecurity back through ByRef, so one
        ''' call yields two flags.
        ''' </summary>
        Function GetParamsPermissiveSecurity(ByVal idConvention As Long, ByRef isManagePermissiveSecurity As Boolean) As Boolean
        Function HasCspConvInBD() As Boolean
        Function GetParamIsCspConv(ByVal idConvention As Long) As Boolean
        Function GetParamExtractContentForm(ByVal idConvention As Long) As Boolean
        Function GetLineReturnCommentReso(ByVal idConvention As Long) As Boolean
        ''' <summary>
        ''' Returns a Long, unlike the Boolean and String getters around it.
        ''' </summary>
        Function GetNextNumberCreditCertificate(ByVal idConvention As Long) As Long
        Sub UpdateResolutionNumberStaticPart(ByVal idConvention As Long, ByVal ResolutionNumberStaticPart As String)
        Function GetCreateFactSheet(ByVal idConvention As Long) As Boolean
        Sub UpdateCouncilSessionNumber(ByVal idConvention As Long, ByVal CouncilSessionNumber As String)
#End Region

    End Interface
End Namespace
