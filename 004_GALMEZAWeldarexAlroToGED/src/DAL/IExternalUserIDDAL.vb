' Declares get by external identifier string, save, update and delete by Long id for
' ExternalUserID records.
Namespace DAL
Public Interface IExternalUserIDDAL

    Function GetExternalUserID(ByVal externalUserID As String) As ExternalUserID
    Function SaveExternalUserID(ByVal newObject As ExternalUserID) As ExternalUserID
    Sub UpdateExternalUserID(ByVal obj As ExternalUserID)
    Sub DeleteExternalUserID(ByVal id As Long)

End Interface
End Namespace
