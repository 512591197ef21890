' Declares fetch, save and delete of ConventionSecurity rows, keyed by user name or group id.
Namespace DAL
Public Interface IConventionSecurityDAL

#Region "Methodes"

    Function GetAllConventionSecurity(ByVal userName As String, ByVal idGroup As Long) As Commun.SortableBindingList(Of ConventionSecurity)

    Function SaveConventionSecurity(ByVal newObject As ConventionSecurity) As ConventionSecurity

    ''' <summary>
    ''' DeleteAllConventionSecurity is overloaded by argument type: a String argument selects the
    ''' user-name version and a Long selects the group-id version.
    ''' </summary>
    Sub DeleteAllConventionSecurity(ByVal userName As String)
    Sub DeleteAllConventionSecurity(ByVal idGroup As Long)


    Function GetConventionSecurityAdmin(ByVal idConvention As Long, ByVal username As String) As Integer
#End Region

End Interface
End Namespace
