' Storage contract for access-control lists, keyed by sid, and their entries, read by id or by
' list and identity.
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL

Namespace ACL
    Public Interface IPermissionDAL
        Function FetchACL(ByVal sid As String) As ACL
        Sub CreerACL(ByVal theACL As ACL)
        Sub DetruireACL(ByVal sid As String)
        Sub UpdateACL(ByVal theACL As ACL)
        ''' <summary>
        ''' Fills ACElist and level through ByRef parameters instead of returning them.
        ''' </summary>
        Sub FetchACElist(ByVal sid As String, ByVal sidParent As String, ByVal recursivePermission As Boolean, ByRef ACElist As ACEList, ByRef level As Integer)

        Function FetchACE(ByVal id As Long) As ACE
        Function FetchACE(ByVal idACL As String, ByVal identity As String) As ACE
        Function InsertACE(ByVal theACE As ACE) As Long
    End Interface
End Namespace
