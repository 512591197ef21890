' Reads Azure AD groups through Microsoft Graph on behalf of one user name and mirrors their
' members into AlroTo groups. The two lazy properties build a GraphDataManager and then a per-user
' Graph client, swallowing construction errors, so a failure leaves the field Nothing and
' MicrosoftGraphIsConfigured reports False. GetMemebersInGroup converts Graph members to
' ExternalUser records. SyncMemberInGroups registers those records, assigns them to the AlroTo
' group and writes security and history. SyncAllAzureGroups opens one DAL session and runs that
' sync for each group flagged SyncWithAzureAD, until an exception ends the loop. Each async Graph
' call is blocked on with Task.Run(...).Result.
Imports System.Configuration
Imports Microsoft.Graph
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class AzureADHandler

#Region "Attributes and Properties"

    Private m_userName As String


    'will manage requeste to Azure

    Private m_GraphDataManager As GraphDataManager
    ''' <summary>
    ''' Created on first access; if the constructor throws, the field stays Nothing and the next
    ''' access tries again.
    ''' </summary>
    Private ReadOnly Property GraphDataManager As GraphDataManager
        Get
            If (m_GraphDataManager Is Nothing) Then
                Try
                    m_GraphDataManager = New GraphDataManager
                Catch ex As Exception

                End Try
            End If
            Return m_GraphDataManager
        End Get
    End Property
    Private m_graphClient As GraphAPIClient
    ''' <summary>
    ''' Needs m_userName to be set first. If GraphDataManager is Nothing, the call throws, the error
    ''' is swallowed and the client stays Nothing, to be retried on the next access.
    ''' </summary>
    Private ReadOnly Property GraphClient As GraphAPIClient
        Get
            If (m_graphClient Is Nothing) Then
                Try
                    m_graphClient = GraphDataManager.GetUserGraphClient(m_userName)
                Catch ex As Exception
                End Try
            End If
            Return m_graphClient
        End Get
    End Property

    Private m_isConfigured As Boolean = False
    ''' <summary>
    ''' Passed to EnregistrerUsager for every member; nothing shown here changes it from True.
    ''' </summary>
    Private m_isApprouvedInCreation As Boolean = True

#End Region

    Public Sub New(ByVal userName As String)
        ' The name has to be assigned before GraphClient is read below, because the client is
        ' built for this user.
        m_userName = userName
        ' Reading GraphClient first also forces GraphDataManager to be created, so both checks
        ' reflect the lazy initialisation.
        If (Not GraphClient Is Nothing) AndAlso Not (GraphDataManager Is Nothing) Then
            m_isConfigured = True
        End If
    End Sub

#Region "AD methods"

    Public Function GetADGroup(ByVal groupID As String) As Microsoft.Graph.Models.Group
        ' Task.Run runs the await off the caller's synchronization context before .Result blocks.
        ' Any Graph error, or a Nothing client, surfaces as an AggregateException from .Result.
        Return System.Threading.Tasks.Task.Run(Async Function() Await GraphClient.GetGroupByID(groupID).ConfigureAwait(False)).Result
    End Function

    ''' <summary>
    ''' Search AD group starting by input
    ''' </summary>
    ''' <param name="startText"></param>
    ''' <returns></returns>
    Public Function GetAdGroupsStartingBy(ByVal startText As String) As Microsoft.Graph.Models.GroupCollectionResponse
        Return System.Threading.Tasks.Task.Run(Async Function() Await GraphClient.SearchGroupsStartingByKeyword(startText).ConfigureAwait(False)).Result
    End Function

    Public Function MicrosoftGraphIsConfigured() As Boolean
        Return m_isConfigured
    End Function
#End Region

#Region "Groups assign resolution"

    ''' <summary>
    ''' Get user in AD groupe
    ''' </summary>
    Public Function GetMemebersInGroup(ByVal groupID As String) As GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication.ExternalUser.ExternalUserList
        Dim externalUsers As New ADUserAuthentication.ExternalUser.ExternalUserList
        Dim members = System.Threading.Tasks.Task.Run(Async Function() Await GraphClient.GetUsersInGroup(groupID).ConfigureAwait(False)).Result
        ' OfType keeps only User objects, so member entries of any other directory object type are
        ' skipped.
        For Each member As Microsoft.Graph.Models.User In members.Value.OfType(Of Microsoft.Graph.Models.User)()
            Dim user As New GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication.ExternalUser
            ' Costs one extra Graph call per member to obtain the user name used as the AlroTo
            ' key.
            Dim uName As String = GraphClient.GetAzureUsername(member.Id)
            user.AddPropertyValue("UserName", uName)
            user.AddPropertyValue("LastName", member.Surname)
            user.AddPropertyValue("FirstName", member.GivenName)
            user.AddPropertyValue("Email", member.Mail)
            user.IsAzureADUser = True
            ' Only overwrites the flag when Graph returned AccountEnabled; otherwise the
            ' ExternalUser default stands.
            If member.AccountEnabled.HasValue Then user.IsAccountDisable = Not member.AccountEnabled.GetValueOrDefault
            ' Si l'utilisateur existe dans AlroTo on l'initialise pour 
            If user.IsInAlroTo Then
                ' For users already in AlroTo, the approval flag there replaces the Azure enabled
                ' state. If the lookup fails, the Azure value is kept.
                Try
                    ' Opens a separate session rather than using the caller's, and closes it when
                    ' the block ends.
                    Using dalSession As DALSession = GEDEntite.DALFactory.OpenSession
                        Dim membershipDAL As IMembershipProviderDAL = DirectCast(GEDEntite.DALFactory.GetDAL(dalSession, "MembershipProvider"), IMembershipProviderDAL)
                        Dim userAlroto = membershipDAL.GetUser(uName)
                        user.IsAccountDisable = Not userAlroto.EstApprouve

                    End Using
                Catch ex As Exception
                End Try
            Else
                ' Users not yet in AlroTo get stamps of the current local time, formatted by CStr
                ' with the current culture.
                user.AddPropertyValue("WhenCreated", CStr(System.DateTime.Now))
                user.AddPropertyValue("WhenChanged", CStr(System.DateTime.Now))
            End If
            externalUsers.Add(user)
        Next
        Return externalUsers
    End Function

#End Region

#Region "Sync AlroTo group with azure group"

    ''' <summary>
    ''' Sync member in azure group with AlroTo group
    ''' </summary>
    ''' <param name="azureGroupID">azure groupe</param>
    ''' <param name="alroToGroupId">alroto groupe</param>
    Public Sub SyncMemberInGroups(ByVal azureGroupID As String, ByVal alroToGroupId As String, ByRef objSession As DALSession)
        ' Declared once and reused for every member; whatever it holds after each
        ' EnregistrerUsager call is what gets recorded in usersActivatedList.
        Dim estNouvelUtilisateur As Boolean = False
        ' usersAdded, usersActivatedList, usersIdList and usersHistoList are filled together, so
        ' they stay index-aligned for the loop that reads them with i.
        Dim usersAdded As New List(Of String)
        Dim adUsersList As List(Of String) = Nothing
        Dim usersIdList As New List(Of Long)
        Dim usersHistoList As New List(Of ProfileUserHistoUtils)
        Dim conserverHistoDetaille As Boolean = False
        Dim usersActivatedList As New List(Of Boolean)
        ' In VB a String compared with = Nothing is also true for "", so a missing or empty
        ' setting enables detailed history, as does "TRUE"; a value such as "FALSE" disables it.
        If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse
                                  ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
            conserverHistoDetaille = True
        End If

        ' Only DALException is caught here; any other exception reaches the caller, which in
        ' SyncAllAzureGroups stops the remaining groups.
        Try
            Dim group = DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).Fetch(alroToGroupId)
            ' An unknown AlroTo group ends the sync silently, before any Azure call.
            If group Is Nothing Then Return

            ' The group is fetched through the caller's session, while the members come from
            ' Graph.
            Dim members = GetMemebersInGroup(azureGroupID)
            adUsersList = New List(Of String)
            For Each member As GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication.ExternalUser In members

                Dim histoUtils As New ProfileUserHistoUtils
                Dim userid As Long = 0
                ' Members rejected by EnregistrerUsager are neither assigned to the group nor
                ' given security or history.
                If ADUserAndGroupUtils.EnregistrerUsager(member, estNouvelUtilisateur, m_isApprouvedInCreation, histoUtils, userid) Then

                    ' IndexOf uses ordinal, case-sensitive matching, so "JDoe" and "jdoe" would
                    ' both be kept.
                    If adUsersList.IndexOf(member.UserName) = -1 Then
                        adUsersList.Add(member.UserName)
                    End If
                    If usersAdded.IndexOf(member.UserName) = -1 Then
                        usersAdded.Add(member.UserName)
                        usersActivatedList.Add(estNouvelUtilisateur)
                        usersIdList.Add(userid)
                        usersHistoList.Add(histoUtils)

                    End If
                End If


            Next
            'MAJ identification Normale dans la AlroTo
            ADUserAndGroupUtils.AssignUsersToGroup(group.Nom, adUsersList, True)

            'MAJ identification avec Azure dans la AlroTo
            If usersAdded.Count > 0 Then
                ' Starts at 0 and indexes the parallel lists in step with usersAdded.
                Dim i As Integer
                For Each userName As String In usersAdded
                    'Synchroinsation avec Azure
                    If group.SyncSecurityAzureAD Then
                        Dim ls As New List(Of String())
                        ' The security copy runs only when the AlroTo group is also flagged
                        ' SyncSecurityAzureAD.
                        SecurityGEDUtils.CopySecurityFromGroups(usersActivatedList(i), True, userName, objSession, True, usersHistoList(i), ls)
                    End If
                    'conserver l'historique d'utilisation
                    If (conserverHistoDetaille) Then
                        Dim gpList = New GroupeList

                        ' Rebuilds the user's current groups, skipping any name that
                        ' Groupe.GetGroup cannot resolve.
                        For Each grp As String In
                                TryCast(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).FetchGroupListForUser(userName)
                            Dim objGrp = Groupe.GetGroup(grp, objSession)
                            If objGrp IsNot Nothing Then
                                gpList.Add(objGrp)
                            End If
                        Next

                        ' The user's groups are checked against the full group list before history
                        ' is saved.
                        usersHistoList(i).VerificationSelectionGroupeUsager(gpList, TryCast(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).FetchGroupList)
                        ' If the recorded flag is True, an Ajouter event is logged; otherwise a
                        ' Modifier event is logged. An id of 0 logs nothing.
                        If (usersActivatedList(i)) Then
                            If usersIdList(i) > 0 Then
                                usersHistoList(i).SaveHisto(objSession, TypeEvenement.Ajouter, usersIdList(i), userName, GEDEntiteTypes.Usager, "")
                            End If
                        Else
                            If usersIdList(i) > 0 Then
                                usersHistoList(i).SaveHisto(objSession, TypeEvenement.Modifier, usersIdList(i), userName, GEDEntiteTypes.Usager, "")
                            End If
                        End If
                    End If

                    ' Advanced on every pass, whatever branches ran, so that it stays aligned with
                    ' usersAdded.
                    i += 1
                Next

            End If


        Catch ex As DALException
        End Try
    End Sub

    ''' <summary>
    ''' Uses one session for all groups, and that session is shared with SyncMemberInGroups.
    ''' </summary>
    Public Sub SyncAllAzureGroups()
        Dim dalSession As DALSession = Nothing
        Dim groups As GroupeList = Nothing
        Try
            dalSession = GEDEntite.DALFactory.OpenSession
            groups = DirectCast(GEDEntite.DALFactory.GetDAL(dalSession, "Groupe"), IGroupeDAL).FetchGroupList
            For Each group As Groupe In groups
                If group.SyncWithAzureAD Then
                    SyncMemberInGroups(group.AzureADGroupID, group.Id, dalSession)
                End If
            Next
        Catch ex As Exception
        Finally
            ' Runs even after an exception, so the session is always released.
            If Not dalSession Is Nothing Then
                dalSession.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Test if user is in this group
    ''' </summary>
    Private Function UserIsInAlrotoGroup(ByVal userName As String, ByVal group As Groupe) As Boolean
        ' Lower-cases both names so the comparison ignores case, and stops at the first match.
        Dim isMember As Boolean = False
        For Each us As String In group.UsersList
            If String.Equals(userName.ToLower, us.ToLower) Then
                isMember = True
                Exit For
            End If
        Next
        Return isMember
    End Function

#End Region

End Class
