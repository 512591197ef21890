' Declares save, update, delete and fetch of PermissiveSecurity records, plus a Boolean permission
' check.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

    Public Interface IPermissiveSecurityDAL
        Function SavePermissiveSecurity(ByVal newObject As PermissiveSecurity) As PermissiveSecurity
        Sub UpdatePermissiveSecurity(ByVal newObject As PermissiveSecurity)
        Sub DeletePermissiveSecurity(ByVal id As Long)
        Function GetAllPermissiveSecurity(ByVal idObject As Long, ByVal loadAllInfos As Boolean) As PermissiveSecurityList
        Function GetPermissiveSecurity(ByVal idSecurity As Long, ByVal loadAllinfos As Boolean) As PermissiveSecurity
        ''' <summary>
        ''' Combines object, parent and user ids, a list of group ids and a Long permission into one
        ''' Boolean result. The caller supplies the group ids.
        ''' </summary>
        Function HasPermissiveSecurityPermission(ByVal idObject As Long, ByVal idParent As Long, ByVal idUser As Long, ByVal groupIds As List(Of Long), ByVal permission As Long) As Boolean
    End Interface

End Namespace
