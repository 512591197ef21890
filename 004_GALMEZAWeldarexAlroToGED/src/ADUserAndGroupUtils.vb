' Synchronises directory users and groups into the application's own database: groups are saved by
' name together with the directory's change stamp, users become membership accounts plus profiles,
' and group membership is written in bulk. Each public method opens its own DAL session and
' disposes it in Finally, and the write paths wrap their changes in that session's transaction.
' EnregistrerUsager chooses between CreateUser and UpdateUser, and both of those finish through
' EditProfile, which stores the profile and reports its ID back through idUser.
' ObtenirListeUsagers flattens a directory group tree into one list of users.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication
Imports System.Web.Security
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.ADUserAuthentication.ExternalUser

Public Class ADUserAndGroupUtils

    ''' <summary>
    ''' Adds every name in userlist to the group in lower case, skipping names already in its
    ''' current member list. With deleteAll, every existing member is removed first inside the same
    ''' transaction. Returns True whenever it finishes; any failure is rethrown after rollback.
    ''' </summary>
    Public Shared Function AssignUsersToGroup(ByVal groupname As String, ByVal userlist As Generic.List(Of String), ByVal deleteAll As Boolean) As Boolean
        Dim objGroupe As Groupe = Nothing
        Dim dsession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        'métier
        Dim objIGroupeDAL As IGroupeDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(dsession, "Groupe"), IGroupeDAL)


        Try


            objGroupe = objIGroupeDAL.Fetch(groupname)
            ' A missing group is reported before the transaction starts, so the Catch below finds
            ' no transaction to roll back.
            If objGroupe Is Nothing Then
                Throw New NullReferenceException("Le groupe est introuvable dans la bd")
            End If

            ' This list is both the starting membership and the running record of names added,
            ' which is how duplicates inside userlist are also skipped.
            Dim currentGroupUsers As Generic.List(Of String) = objIGroupeDAL.FetchUserListInGroupe(groupname)

            dsession.BeginTransaction()
            If deleteAll = True Then
                For Each userName As String In currentGroupUsers
                    objIGroupeDAL.RemoveUserFromGroup(userName, objGroupe.Nom)
                Next
                ' After the removals the member list is emptied, so every name in userlist is
                ' assigned again.
                currentGroupUsers = New Generic.List(Of String)
            End If

            For Each userName As String In userlist
                ' The lookup uses the lower-case name. For userlist {"Bob", "bob"}, the first
                ' entry adds "bob" and the second finds it at index 0 and is skipped.
                If currentGroupUsers.IndexOf(userName.ToLower) = -1 Then
                    objIGroupeDAL.AssignUserToGroup(userName.ToLower, objGroupe.Nom)
                    currentGroupUsers.Add(userName.ToLower)
                End If
            Next

            dsession.CommitTransaction()

        Catch ex As Exception
            ' Rollback happens only if BeginTransaction was reached, and the exception is always
            ' rethrown.
            If dsession.TransactionState = DALSession.TransactionStates.InTransaction Then
                dsession.RollbackTransaction()
            End If
            Throw
        Finally
            dsession.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Wraps one name in a list and calls AssignUsersToGroup with deleteAll False, so existing
    ''' members are kept.
    ''' </summary>
    Public Shared Function AssignUserToGroup(ByVal groupname As String, ByVal userName As String) As Boolean


        Dim userLst As New Generic.List(Of String)
        userLst.Add(userName)


        Return ADUserAndGroupUtils.AssignUsersToGroup(groupname, userLst, False)

    End Function

    ''' <summary>
    ''' Returns Fetch's result unchanged. The other methods here treat Nothing from Fetch as a group
    ''' that does not exist.
    ''' </summary>
    Public Shared Function CheckGroupExist(ByVal groupname As String) As Groupe

        Dim objGroupe As Groupe

        Dim dsession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Try
            Dim objIGroupeDAL As IGroupeDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(dsession, "Groupe"), IGroupeDAL)
            objGroupe = objIGroupeDAL.Fetch(groupname)

        Finally
            dsession.Dispose()
        End Try
        Return objGroupe

    End Function

    ''' <summary>
    ''' Creates the group by name, or updates an existing one, and stores extGroup.WhenChanged on
    ''' it. Returns False without writing anything when verification is requested and the stored
    ''' stamp matches. Otherwise it saves, logs, returns True and sets idGroup.
    ''' </summary>
    Public Shared Function SaveGroup(ByVal extGroup As ADUserAuthentication.ExternalGroup, ByVal verifyWhenChangedAD As Boolean, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByRef idGroup As Long, ByRef isNewGroup As Boolean) As Boolean
        Dim objGroupe As Groupe = Nothing
        Dim dsession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()


        Try
            'métier
            Dim objIGroupeDAL As IGroupeDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(dsession, "Groupe"), IGroupeDAL)

            objGroupe = objIGroupeDAL.Fetch(extGroup.Name)

            If Not objGroupe Is Nothing Then
                ' The skip applies only to an existing group whose stored stamp is set and equal
                ' to the directory's. A group that has never been stamped is always saved again.
                If verifyWhenChangedAD AndAlso objGroupe.WhenChangedAD <> Nothing AndAlso objGroupe.WhenChangedAD = extGroup.WhenChanged Then ' pas de changement dans AD
                    Return False
                End If
            Else
                objGroupe = New Groupe()
                objGroupe.Nom = extGroup.Name
                objGroupe.Description = objGroupe.Nom
                ' isNewGroup is only ever set to True here. For an existing group the caller's
                ' value is left as passed in.
                isNewGroup = True
            End If

            ' The stamp is copied before saving, so the next call with verifyWhenChangedAD can
            ' recognise an unchanged group.
            objGroupe.WhenChangedAD = extGroup.WhenChanged

            dsession.BeginTransaction()
            objGroupe.Save(dsession, objProfileUserHistoUtils, True, True)
            dsession.CommitTransaction()
            If isNewGroup Then
                idGroup = objGroupe.Id
                Commun.LoggingManager.GetLogger().Warn(System.String.Format(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageAddedGroup"), objGroupe.Nom))
            Else
                idGroup = objGroupe.Id
                Commun.LoggingManager.GetLogger().Warn(System.String.Format(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageModifiedGroup"), objGroupe.Nom))
            End If


        Catch ex As Exception
            dsession.RollbackTransaction()
            Throw
        Finally
            dsession.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Enregistrer l'usager s'il est en dehors de AlroTo ou le mettre à jour s'il est déjà dans AlroTo
    ''' </summary>
    ''' <param name="user"></param>
    ''' <returns>Si l'user a été enregistré (créé ou modifié)</returns>
    ''' <remarks></remarks>
    Public Shared Function EnregistrerUsager(ByVal user As ExternalUser, ByRef isAddMode As Boolean, ByVal isApprouved As Boolean, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByRef idUser As Long) As Boolean
        ' Result is False only when CreateUser refuses a disabled account; UpdateUser always
        ' yields True.
        Dim result As Boolean = False
        Dim dsession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()

        Try

            ' This transaction belongs to this method's session. CreateUser and UpdateUser each
            ' open sessions of their own.
            dsession.BeginTransaction()

            Dim isInAlroTo As Boolean = user.IsInAlroTo
            ' isAddMode tells the caller which branch ran, and it is set before any write can
            ' fail.
            isAddMode = Not isInAlroTo
            Commun.LoggingManager.GetLogger().Debug(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageStartFunctionEnregistrerUsager").ToString)


            If isInAlroTo Then
                result = ADUserAndGroupUtils.UpdateUser(user, objProfileUserHistoUtils, idUser)
                Commun.LoggingManager.GetLogger().Warn(String.Format(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageModifiedUser"), user.UserName))
            Else
                result = ADUserAndGroupUtils.CreateUser(user, isApprouved, objProfileUserHistoUtils, idUser)
                Commun.LoggingManager.GetLogger().Warn(String.Format(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageAddedUser"), user.UserName))
            End If

            dsession.CommitTransaction()
            Commun.LoggingManager.GetLogger().Debug(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageEndFunctionEnregistrerUsager").ToString)

        Catch ex As Exception
            Commun.LoggingManager.GetLogger().Debug(My.Resources.ADUserAndGroupUtils.ResourceManager.GetString("MessageError").ToString + ex.Message)
            dsession.RollbackTransaction()
            Throw
        Finally
            dsession.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loads the profile by user name, or starts a new one when GetProfile raises
    ''' RecordInexistantException. It then copies the names, the lower-case user name and the
    ''' directory path, and inserts or updates the record.
    ''' </summary>
    Public Shared Sub EditProfile(ByVal user As ExternalUser, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByRef idUser As Long, ByVal domainPathAD As String)

        Dim profile As ProfileData = Nothing
        Dim dSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()
        Dim profileDAL As IProfileProviderDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(dSession, "ProfileProvider"), IProfileProviderDAL)

        Try
        Try
            profile = profileDAL.GetProfile(user.UserName, True)

        Catch ex As RecordInexistantException
            profile = New ProfileData
        End Try

        profile.Prenom = user.FirstName
        profile.Nom = user.LastName
        profile.UserName = user.UserName.ToLower
        profile.DomainPathAD = domainPathAD

        ' An ID below 1 means the profile is not stored yet, so it is inserted; otherwise it is
        ' updated.
        If profile.ID = 0 OrElse profile.ID < 1 Then
            profileDAL.InsertProfileData(profile, objProfileUserHistoUtils, True, True)
        Else
            profileDAL.UpdateProfileData(profile, objProfileUserHistoUtils, True, True)
        End If

        ' idUser is read after the save, so it reports whatever ID the insert or update leaves on
        ' the profile.
        idUser = profile.ID

        Finally
            If dSession IsNot Nothing Then
                dSession.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Créer un compte Sysged à partir de valeurs provenant d'un annuaire LDAP comme AD
    ''' </summary>
    ''' <param name="user">Information sur l'usager à créer</param>
    ''' <returns>true si l'usager a été créé. Par contre, s'il était invalide, retourne false</returns>
    ''' <remarks>Crée aussi le profil avec les informations représentant un usager AlroTo</remarks>
    Public Shared Function CreateUser(ByVal user As ExternalUser, ByVal isApprouved As Boolean, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByRef idUser As Long) As Boolean
        ' A disabled directory account is refused before any session is opened, and nothing is
        ' written.
        If user.IsAccountDisable Then
            Return False
        Else
            Dim objMembershipUser As New MembershipUserData
            objMembershipUser.DatePassword = Now
            If user.Email.CompareTo("") = 0 Then
                objMembershipUser.Email = user.UserName & "@" & user.UserName & ".com"
            Else
                objMembershipUser.Email = user.Email
            End If

            objMembershipUser.EstApprouve = isApprouved
            ' The password is "a" followed by the 32 hex digits of a new GUID once its dashes are
            ' removed, 33 characters in all.
            objMembershipUser.Password = "a" & System.Guid.NewGuid.ToString
            objMembershipUser.Password = objMembershipUser.Password.Replace("-", "")
            objMembershipUser.Username = user.UserName.ToLower
            objMembershipUser.DateDerniereActivite = Now()
            objMembershipUser.WhenChangedAD = user.WhenChanged
            objMembershipUser.IsAzureADUser = user.IsAzureADUser

            Dim dSession As DALSession = Nothing

            Try

                ' The membership account goes through the Commun.DAL factory instance, while
                ' EditProfile uses the GEDEntite factory.
                dSession = Commun.DAL.DALFactory.GetInstance().OpenSession()

                Dim IMembershipProviderDAL As IMembershipProviderDAL = CType(Commun.DAL.DALFactory.GetInstance().GetDAL(dSession, "MembershipProvider"), IMembershipProviderDAL)
                IMembershipProviderDAL.CreateUser(objMembershipUser)

                ADUserAndGroupUtils.EditProfile(user, objProfileUserHistoUtils, idUser, user.DomainPathAD)

                Return True
            Catch ex As Exception
                ' Any failure, including one in EditProfile, is passed on to the caller.
                Throw
            Finally
                If dSession IsNot Nothing Then
                    dSession.Dispose()
                End If
            End Try

        End If

    End Function

    ''' <summary>
    ''' met à jour si les informations du membershipUser et du Profile.FullName ne sont pas identiques
    ''' </summary>
    ''' <param name="user"></param>
    ''' <param name="idUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateUser(ByVal user As ExternalUser, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByRef idUser As Long) As Boolean

        ' Writes to the membership account and profile only when the directory's change stamp
        ' differs from the stored one. It always returns True, and when nothing changed idUser is
        ' left untouched.
        Dim dSession As DALSession = Commun.DAL.DALFactory.GetInstance().OpenSession()


        Try
            'métier
            Dim IMembershipProviderDAL As IMembershipProviderDAL = CType(Commun.DAL.DALFactory.GetInstance().GetDAL(dSession, "MembershipProvider"), IMembershipProviderDAL)

            Dim objMembershipUser As MembershipUserData = IMembershipProviderDAL.GetUser(user.UserName)

            ' MinValue marks an account never stamped, so it is always updated. For example, a
            ' stored stamp equal to user.WhenChanged skips the whole block.
            If objMembershipUser.WhenChangedAD = DateTime.MinValue OrElse user.WhenChanged <> objMembershipUser.WhenChangedAD Then

                ' On met à jour les champs importants ayant change
                objMembershipUser.WhenChangedAD = user.WhenChanged

                objMembershipUser.DateDerniereActivite = Now()

                ' An empty address from the directory keeps the stored one rather than clearing
                ' it.
                If Not String.IsNullOrEmpty(user.Email) Then
                    objMembershipUser.Email = user.Email
                End If

                'Si changement dans AD, le compte est désactivé, alors on doit le rendre inactif
                objMembershipUser.EstApprouve = Not user.IsAccountDisable
                objMembershipUser.IsAzureADUser = user.IsAzureADUser

                IMembershipProviderDAL.UpdateUser(objMembershipUser)

                ADUserAndGroupUtils.EditProfile(user, objProfileUserHistoUtils, idUser, user.DomainPathAD)


            End If

        Catch ex As Exception
            Throw
        Finally
            If dSession IsNot Nothing Then
                dSession.Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Retourne la liste complète des usagers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Récursif pour l'instant. </remarks>
    Public Shared Function ObtenirListeUsagers(ByVal CurrentExternalGroup As ExternalGroup) As ExternalUser.ExternalUserList
        'Essayons une liste non triée pour le moment

        Dim ExternalUsers As New ExternalUser.ExternalUserList

        ' Works depth first: users from each subgroup, gathered recursively, come before this
        ' group's direct users. Duplicates are dropped through the list's Contains, so what counts
        ' as the same user is decided by ExternalUserList.
        For Each grp As ExternalGroup In CurrentExternalGroup.ExternalGroupList
            For Each subUser As ExternalUser In ObtenirListeUsagers(grp)
                If Not ExternalUsers.Contains(subUser) Then
                    ExternalUsers.Add(subUser)
                End If
            Next
        Next

        ' Direct members already reached through a subgroup are not added a second time.
        For Each user As ExternalUser In CurrentExternalGroup.ExternalUserList
            If Not ExternalUsers.Contains(user) Then
                ExternalUsers.Add(user)
            End If

        Next

        Return ExternalUsers
    End Function

End Class
