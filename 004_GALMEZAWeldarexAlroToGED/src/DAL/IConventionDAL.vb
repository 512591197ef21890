Namespace DAL
Public Interface IConventionDAL

#Region "Methodes"

    Function FetchConvention(ByVal conventionID As Long) As Commun.Convention
    Sub UpdateConvention(ByVal objConvention As Commun.Convention)
    ''' <summary>
    ''' SaveConvention returns a Convention while UpdateConvention returns nothing. Keep the
    ''' returned instance, which may carry values assigned on insert.
    ''' </summary>
    Function SaveConvention(ByVal newConvention As Commun.Convention) As Commun.Convention
    Function FetchConventionList() As Commun.ConventionsList
    Sub DeleteConvention(ByVal conventionId As Long)
#End Region

End Interface
End Namespace
