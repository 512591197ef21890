Namespace DAL
Public Interface IExternalUserIDDAL

    ''' <summary>
    ''' External ids are looked up by their string value, while deletes use the numeric id.
    ''' </summary>
    Function GetExternalUserID(ByVal externalUserID As String) As Commun.ExternalUserID
    Function SaveExternalUserID(ByVal newObject As Commun.ExternalUserID) As Commun.ExternalUserID
    Sub UpdateExternalUserID(ByVal obj As Commun.ExternalUserID)
    Sub DeleteExternalUserID(ByVal id As Long)

End Interface
End Namespace
