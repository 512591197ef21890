' Declares access to Convention records: fetch one or the full ConventionsList, update, delete by
' id, and SaveConvention, which returns the stored object.
Namespace DAL
Public Interface IConventionDAL

#Region "Methodes"

    Function FetchConvention(ByVal conventionID As Long) As Convention
    Sub UpdateConvention(ByVal objConvention As Convention)
    Function SaveConvention(ByVal newConvention As Convention) As Convention
    Function FetchConventionList() As ConventionsList
    Sub DeleteConvention(ByVal conventionId As Long)
#End Region

End Interface
End Namespace
