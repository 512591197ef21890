' Declares management of Groupe records and user membership: fetch by id or name, list, insert,
' update, destroy, membership queries in both directions, assign, remove and search.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

Public Interface IGroupeDAL

#Region "Methodes"

    Function Fetch(ByVal id As Long) As Groupe
    Function Fetch(ByVal nom As String) As Groupe

    Function FetchGroupList() As GroupeList
    ''' <summary>
    ''' Update and Inserer both require a ProfileUserHistoUtils and two verification flags, so every
    ''' group write must supply history handling and both security checks.
    ''' </summary>
    Sub Update(ByVal grp As Groupe, objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)
    Function Inserer(ByVal grp As Groupe, objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) As Groupe

    Sub Detruire(ByVal id As Long)

    Function FetchUserListInGroupe(ByVal groupe As String) As List(Of String)
    Function FetchGroupListForUser(ByVal username As String) As List(Of String)
    ''' <summary>
    ''' Returns group names and also fills the caller's id list ByRef.
    ''' </summary>
    Function FetchGroupListForUserSecurity(ByVal username As String, ByRef id As List(Of Long)) As List(Of String)

    Sub AssignUserToGroup(ByVal username As String, ByVal groupname As String)
    Sub RemoveUserFromGroup(ByVal username As String, ByVal groupname As String)

    Function FindGroupsBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeList

#End Region

End Interface
End Namespace
