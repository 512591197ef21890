' Runs the approval circuit for a document's trust model: it records approvals and disapprovals
' through the data layer, decides who must be notified next, and sends and logs the matching
' emails. Approve stores an approval and then calls CheckSendEmail. CheckSendEmail walks the
' object's trust list level by level and mails the next approver, that approver's delegates or
' sub-delegates, or the author when everyone is absent. It can call Approve again, which
' auto-approves absent approvers and moves the circuit on. SendEmail and SendEmailForDisapproving
' build templated messages, send them over SMTP from application settings, and write event and
' history records. Every data access goes through the DALSession passed in by the caller.
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Council
Imports System.Security.Principal

Namespace Form

    ''' <summary>
    ''' Facade over the trust-model DAL, typed on IFileObjectTrustModelDAL and FileObjectTrustModel;
    ''' every public method creates its DAL from the session it is given.
    ''' </summary>
    Public Class FileObjectTrustModelFacade
        Inherits GALMEZA.Weldarex.AlroTo.Commun.Facades.Facades(Of IFileObjectTrustModelDAL, FileObjectTrustModel)

#Region ""


        ''' <summary>
        ''' Format text for facade errors; the {0} placeholder takes the name of the command that
        ''' failed.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "

#End Region


        ''' <summary>
        ''' French and English header prefixes for the text copy of each sent email that is stored
        ''' in history; the French set is chosen when the profile language contains "Fr".
        ''' </summary>
        Private Const EFrom As String = "De : "
        Private Const EFrom_EN As String = "From : "
        Private Const ETo As String = "À : "
        Private Const ETo_EN As String = "To : "
        ''' <summary>
        ''' Only one CC prefix exists, so it appears in both the French and the English history
        ''' header.
        ''' </summary>
        Private Const ECC As String = "CC : "
        Private Const ESubject As String = "Objet : "
        Private Const ESubject_EN As String = "Object : "

        ''' <summary>
        ''' Shared by every instance; the two email senders use it to log SMTP failures before
        ''' rethrowing them.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region " Properties "
        ''' <summary>
        ''' Default property indexed by session that asks the DAL factory for the
        ''' "fileobjecttrustmodel" DAL; the CType cast throws if the factory returns an object that
        ''' does not implement IFileObjectTrustModelDAL.
        ''' </summary>
        Default Public Overloads Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of FileObjectTrustModel)
            Get
                Return CType(Me.DALFactory.GetDAL(session, "fileobjecttrustmodel"), IFileObjectTrustModelDAL)
            End Get
        End Property

#End Region

#Region "Méthodes"
        ''' <summary>
        ''' Records an approval of trust line Id and then lets CheckSendEmail notify the next level;
        ''' returns True only when CheckSendEmail reports the circuit finished. Example: approving
        ''' user 5, current user 7, line owner 5, lineApproved False: the delegate is 7 and
        ''' directAccreditation is True; if the line owner were 7, the delegate would be reset to 0
        ''' and directAccreditation set to True.
        ''' </summary>
        Public Function Approve(ByVal idUserApproving As Long, ByVal Id As Long, ByVal RequestUrlAbsoluteUri As String, ByVal session As DALSession, ByVal autoApprove As Boolean, ByVal idCurrentUser As Long, ByVal lineApproved As Boolean) As Boolean

            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Dim delegateUser As Long = 0
            Dim file As FileObjectTrustModel = dalObject.Get(Id)
            Dim directAccreditation As Boolean = False

            ' A current user other than the approving user counts as acting for them, so that user
            ' is stored as the delegate; the accreditation is direct only when the approving user
            ' owns this line.
            If idCurrentUser > 0 AndAlso idUserApproving <> idCurrentUser Then
                delegateUser = idCurrentUser
                If idUserApproving = file.IdUser Then
                    directAccreditation = True
                End If
            End If

            ' lineApproved turns off direct accreditation, but the owner check below can turn it
            ' back on.
            If lineApproved Then
                directAccreditation = False
            End If

            ' When the current user owns the line, the approval is always direct and no delegate
            ' is recorded, whatever the checks above decided.
            If file.IdUser = idCurrentUser Then
                directAccreditation = True
                delegateUser = 0
            End If

            ' firstApp is passed as False, so CheckSendEmail looks one level past this line's
            ' NumberSort for the next approvers.
            dalObject.Approve(Id, delegateUser, directAccreditation)
            Return CheckSendEmail(idUserApproving, Id, False, RequestUrlAbsoluteUri, session, True, autoApprove, idCurrentUser)

        End Function

        ''' <summary>
        ''' Decides and sends the notifications for the object behind trust line id. It returns True
        ''' when the circuit is complete, either because the line sits at NumberSort equal to the
        ''' list count or because no unapproved line remains, and False otherwise, including every
        ''' path that sent or delegated a mail. The delegation rules come from the object's
        ''' convention parameters.
        ''' </summary>
        Public Function CheckSendEmail(ByVal idUserApproving As Long, ByVal id As Long, ByVal firstApp As Boolean, ByVal RequestUrlAbsoluteUri As String, ByVal session As DALSession, ByVal isApproved As Boolean, ByVal autoApprove As Boolean, ByVal idCurrentUser As Long) As Boolean

            ''Indique qu'il reste au moins une approbation en attente dans le circuit
            Dim pendingApproval As Boolean = False
            ' The target level is item.NumberSort + numberIncrement. After an approval (firstApp
            ' False), the approvers to notify are one level below the approved line; on the first
            ' call they sit on the item's own level.
            Dim numberIncrement As Long = 0

            ''Si au clic "Approuver" , le currentUser est different de l'utilisateur approuvant c'est qu'il s'agissait de la délégation
            If Not firstApp Then
                ''Cette variable permet de tenir en compte de la ligne d'approbation de l'utilisateur delegue (currentUser)
                numberIncrement = 1
            End If

            Dim item As FileObjectTrustModel = Me.Get(id, session)
            Dim approverName As String = String.Empty
            Dim delegateName As String = String.Empty

            ' The object's convention supplies params, whose RegleDelegation flags select the
            ' absence and delegation rule applied below.
            Dim gedObj As GEDObjet = ObjetSysteme.GetObjetSimple(item.IdObject, session)
            Dim conv As Convention = Convention.GetConvention(gedObj.IdConvention, session)

            Dim params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres = conv.Params

            ''On fetch tous les items dans la bdd qui correspondent à cette convention et a cet idObjet, le idObjet est déjà unique
            If item IsNot Nothing Then
                Dim trustList As SortableBindingList(Of FileObjectTrustModel) = GetTrustList(item.IdObject, session)

                ''Si l'élément approuvé est au dernier niveau du circuit, le circuit est terminé
                If trustList.Count <> 1 OrElse item.ApprovalDateTime IsNot Nothing Then
                    ' Example: three lines with NumberSort 1, 2 and 3 and the item at 3 return
                    ' True at once. A lone line returns here only if it already carries an
                    ' approval date.
                    If item.NumberSort = trustList.Count Then
                        Return True
                    End If
                End If

                ' ind walks the whole trust list; each pass of the outer loop handles one group of
                ' lines that share a NumberSort.
                Dim count As Integer = trustList.Count
                Dim ind As Integer = 0

                ''On a ici notre list - des membres et on boucle pour deux choses 
                ''1-voir si ça marche avec normau grouper , gestion des utilisateurs absent/delaguee/etatsimultanee etc seulement sans tenir en compte de la gestion du user en cours
                ''2- Ensuite séparer pour envoyer le bon courriel

                ''1-  
                While ind < count

                    ' Collects the group that starts at ind; this relies on lines of equal
                    ' NumberSort being adjacent in the list returned by GetTrustList.
                    Dim sortableTrustList As New SortableBindingList(Of FileObjectTrustModel)()

                    ''Functional group
                    sortableTrustList.Add(trustList(ind))

                    ' Stops at the last element or when the next NumberSort differs, leaving ind
                    ' on the group's last member. Example: sorts 1,2,2,3 give groups [1], [2,2]
                    ' and [3], with ind ending at 0, 2 and 3.
                    While ind < count
                        If ind = count - 1 OrElse Not (trustList(ind).NumberSort = trustList(ind + 1).NumberSort) Then
                            Exit While
                        End If
                        sortableTrustList.Add(trustList(ind + 1))
                        ind += 1
                    End While

                    ' Reset for each group and set to True after each member, so only the first
                    ' member of a group is mailed with sameLevelEmail False; for the others
                    ' SendEmail skips the history and event records.
                    Dim precedentApprove As Boolean = False

                    For Each trustItem As FileObjectTrustModel In sortableTrustList

                        ''2- on gere le renvoie du courriel ici

                        ''verif si user approuve est present et que son niveau de sort est synchro 
                        ''et verifier qu'on est au niveau du user qui approuve , pour éviter  qu'on erxecute ici en meme temps qu'au 
                        ''prochain user qui si toutes les conditions avant le( If vérifient aussi

                        ''Chercher s'il y'a des delegues pour envoyer, sinon on prend la suite
                        If trustItem.ApprovalDateTime Is Nothing Then

                            ' Any unapproved line anywhere in the list marks the circuit as still
                            ' pending, even a line on a level that is not notified now.
                            pendingApproval = True

                            ' Only unapproved lines on the target level get a notification in this
                            ' call.
                            If (item.NumberSort + numberIncrement) = trustItem.NumberSort Then

                                ''Ajouté pour envoyer le courriel si on est vraiment le user approuveur
                                If idUserApproving = 0 OrElse idUserApproving = item.IdUser OrElse autoApprove Then

                                    ' The name put in the mail is the name of the line's owner
                                    ' (trustItem), not the owner of the approved item.
                                    Dim userApprover As UserData = UserData.GetUser(session, String.Empty, item.IdUser, 0, False)
                                    Dim userCurrent As UserData = UserData.GetUser(session, String.Empty, trustItem.IdUser, 0, False)

                                    approverName = userCurrent.Nom

                                    ''verif : (user absent, ranck 1 delegue 1)
                                    ''Si l'utilisateur est absent
                                    If UserAbsence.IsUserAbsent(trustItem.IdUser, session) Then
                                        ''Si l'option (AccreditationDelegueEchangeable) est cochee on permet l'accreditation du user un juste avant avoir envoyé
                                        ''le courriel selon l'heure
                                        If params.RegleDelegation3 Then

                                            ' Rule 3: an absent approver who is not the last line
                                            ' of the whole list is auto-approved so the circuit
                                            ' moves past them, and only the group's last member
                                            ' triggers that.
                                            If Not trustItem.Equals(trustList.Last()) Then

                                                ''Envoie pour le dernier delegue de la liste si tout les approbateurs sont absents
                                                If pendingApproval AndAlso trustItem.Equals(sortableTrustList.Last()) Then

                                                    ''Verif que tous les users sont absents
                                                    If sortableTrustList.Count > 1 Then

                                                        ' In a group of several lines, the auto-approval
                                                        ' happens only when every member of the group is
                                                        ' absent; otherwise nothing is sent and the call
                                                        ' still returns False below.
                                                        If AllUsersAbsent(sortableTrustList, session) Then

                                                            ''Si tous les users sont absents on approuve les en amont l'ancien approbateurs en amont
                                                            For Each fot As FileObjectTrustModel In sortableTrustList
                                                                If Not fot.Equals(trustItem) Then
                                                                    If fot.ApprovalDateTime Is Nothing Then
                                                                        ' The other unapproved lines of the group are
                                                                        ' approved with no delegate and no mail, so that
                                                                        ' only trustItem's own approval continues the
                                                                        ' circuit.
                                                                        ApproveWithoutMail(fot.Id, session, 0)
                                                                    End If
                                                                End If
                                                            Next

                                                            ' doSendEmail is False here, so no message leaves;
                                                            ' the call only logs history and events for the
                                                            ' absent approver.
                                                            SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                                      RequestUrlAbsoluteUri, session, True, approverName, delegateName,
                                                                      isApproved, autoApprove, False, precedentApprove, False, String.Empty, False, Nothing)

                                                            ' Recursion: Approve with autoApprove True and
                                                            ' idCurrentUser 0 records this line with no
                                                            ' delegate, then calls CheckSendEmail again for the
                                                            ' next level. That call passes the approver check
                                                            ' through autoApprove, so consecutive absent levels
                                                            ' are skipped one after another.
                                                            Approve(trustItem.IdUser, trustItem.Id, RequestUrlAbsoluteUri, session, True, 0, False)
                                                        End If

                                                    Else

                                                        SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                                  RequestUrlAbsoluteUri, session, True, approverName, delegateName,
                                                                  isApproved, autoApprove, False, precedentApprove, False, String.Empty, False, Nothing)

                                                        Approve(trustItem.IdUser, trustItem.Id, RequestUrlAbsoluteUri, session, True, 0, False)

                                                    End If

                                                    ' Leaves the whole method after the auto-approval
                                                    ' path; the recursive call has already handled the
                                                    ' next level.
                                                    Return False
                                                End If

                                            End If

                                            ''Sinon on envoie a l'utilisateur actuel seulement s'il est le dernier approbateur de la liste
                                            If Not trustItem.Equals(trustList.Last()) OrElse Not pendingApproval OrElse Not trustItem.Equals(sortableTrustList.Last()) Then
                                                ' Rule 3 mails an absent approver only when they are
                                                ' the last line of the list and the last of their
                                                ' group; every other absent case jumps to the label
                                                ' and sends nothing.
                                                GoTo SautCourriel
                                            End If

                                            ' The last approver is absent: the "all absent"
                                            ' template without a delegate list is sent, and
                                            ' SendEmail copies the document author.
                                            SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject, RequestUrlAbsoluteUri, session, False, approverName, String.Empty, isApproved, autoApprove, True, precedentApprove, False, String.Empty, True, Nothing)
                                            Return False

                                        End If

                                        ' Without rule 3, the absent approver's delegates are
                                        ' tried in ascending Rank, one rank at a time.
                                        Dim delegateUsers As SortableBindingList(Of UserDelegate) = UserDelegate.GetAllUserDelegate(trustItem.IdUser, session)

                                        Dim listUserDelegate As New List(Of String)

                                        ' These counters record how many delegates and
                                        ' sub-delegates were found present at the rank being
                                        ' processed; a non-zero count stops the walk before the
                                        ' next rank.
                                        Dim numbreUserDelegationPresent As Integer = 0
                                        Dim numbreUserSubDelegationPresent As Integer = 0
                                        ''si y a pas de delegues on rentre pas

                                        If delegateUsers.Count > 0 Then

                                            Dim ind1 As Integer = 0
                                            Dim currentRank As Integer = 1
                                            ' Sorting by Rank keeps each rank together, which the
                                            ' look-ahead comparisons with the next element below
                                            ' rely on.
                                            delegateUsers.SortList("Rank", System.ComponentModel.ListSortDirection.Ascending)

                                            For Each itemA As UserDelegate In delegateUsers

                                                ' Every delegate reached, present or not, is added
                                                ' to listUserDelegate; that list later fills the
                                                ' "absent delegates" mail.
                                                Dim delegateUserData As UserData = UserData.GetUser(session, String.Empty, itemA.DelegateID, 0, False)
                                                listUserDelegate.Add(delegateUserData.Nom)
                                                ' Only delegates whose rank equals currentRank are
                                                ' acted on. currentRank starts at 1 and rises by one
                                                ' only when a whole rank had nobody present.
                                                If itemA.Rank = currentRank Then
                                                    If Not UserAbsence.IsUserAbsent(itemA.DelegateID, session) Then
                                                        userCurrent = delegateUserData
                                                        delegateName = userCurrent.Nom
                                                        ' A present delegate gets the delegate mail
                                                        ' (isDelegate True) naming the absent approver and
                                                        ' themselves.
                                                        SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                                  RequestUrlAbsoluteUri, session, True, approverName,
                                                                  delegateName, isApproved,
                                                                  autoApprove, True, precedentApprove, False, String.Empty, False, Nothing)

                                                        ' The delegate's rights on the object are checked
                                                        ' through a principal built from their user name and
                                                        ' the convention.
                                                        Dim secretaryModelP As AlrotoPrincipal = GetAlrotoPrincipal(delegateUserData.UserName, conv)

                                                        ' Missing either read or modify rights is enough to
                                                        ' grant both, but only when the convention enables
                                                        ' permissive security and allows delegation to grant
                                                        ' permissions.
                                                        If secretaryModelP.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, gedObj, True) = False OrElse secretaryModelP.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, gedObj, True) = False Then
                                                            If conv.Params.IsManagePermissiveSecurity AndAlso conv.Params.DelegationGrantPermissions Then
                                                                Dim prm As New PermissiveSecurity
                                                                prm.ObjectId = gedObj.ID
                                                                prm.IdUser = delegateUserData.IdUser
                                                                prm.IsGrantRead = True
                                                                prm.IsGrantWrite = True
                                                                prm.Save(session)
                                                            End If
                                                        End If
                                                        numbreUserDelegationPresent = numbreUserDelegationPresent + 1

                                                    ElseIf params.RegleDelegation4 Then

                                                        ' Rule 4: an absent delegate's own delegates are
                                                        ' walked with the same rank logic, one level deep
                                                        ' only.
                                                        Dim delegateUsersUserDelegate As SortableBindingList(Of UserDelegate) = UserDelegate.GetAllUserDelegate(itemA.DelegateID, session)

                                                        If delegateUsersUserDelegate.Count > 0 Then
                                                            Dim ind2 As Integer = 0
                                                            Dim currentRankV2 As Integer = 1
                                                            delegateUsersUserDelegate.SortList("Rank", System.ComponentModel.ListSortDirection.Ascending)
                                                            For Each itemAV2 As UserDelegate In delegateUsersUserDelegate
                                                                ' Example: sub-delegate ranks 1,1,2 with both rank-1
                                                                ' users absent: at the second rank-1 entry the next
                                                                ' rank differs and the count is 0, so currentRankV2
                                                                ' becomes 2 and the rank-2 user is notified.
                                                                If itemAV2.Rank = currentRankV2 Then
                                                                    If Not UserAbsence.IsUserAbsent(itemAV2.DelegateID, session) Then
                                                                        ''Si c'est le delegue on fait un courriel de maniere differente pour lui sinon pareil ça sera le courriel de delegue
                                                                        userCurrent = UserData.GetUser(session, String.Empty, itemAV2.DelegateID, 0, False)
                                                                        delegateName = userCurrent.Nom

                                                                        ' The sub-delegate mail names the present
                                                                        ' sub-delegate as DelegateName and the absent
                                                                        ' first-level delegate as AbsentDelegateName.
                                                                        SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject, RequestUrlAbsoluteUri,
                                                                                  session, False, approverName, delegateName,
                                                                                  isApproved, autoApprove, True, precedentApprove, True, UserData.GetUser(session, String.Empty, itemA.DelegateID, 0, False).Nom, False, Nothing)
                                                                        Dim secretaryModelP As AlrotoPrincipal = GetAlrotoPrincipal(userCurrent.UserName, conv)

                                                                        If secretaryModelP.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, gedObj, True) = False OrElse secretaryModelP.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, gedObj, True) = False Then
                                                                            If conv.Params.IsManagePermissiveSecurity AndAlso conv.Params.DelegationGrantPermissions Then
                                                                                Dim prm As New PermissiveSecurity
                                                                                prm.ObjectId = gedObj.ID
                                                                                prm.IdUser = userCurrent.IdUser
                                                                                prm.IsGrantRead = True
                                                                                prm.IsGrantWrite = True
                                                                                prm.Save(session)
                                                                            End If
                                                                        End If

                                                                        ''On associe un formulaire à un approveUser
                                                                        Dim formApprovalUser As New DynamicFormApprovalUser()
                                                                        ' Links the form to the sub-delegate as an approval
                                                                        ' user, so that the sub-delegate is recorded for
                                                                        ' this form.
                                                                        formApprovalUser.IdForm = trustItem.IdObject
                                                                        formApprovalUser.IdUser = itemAV2.DelegateID
                                                                        formApprovalUser.Save(session)

                                                                        numbreUserSubDelegationPresent = numbreUserSubDelegationPresent + 1
                                                                    End If

                                                                    ' Look-ahead over the sub-delegates: at a rank
                                                                    ' boundary the walk stops if someone was present,
                                                                    ' otherwise it moves to the next rank; ind2 only
                                                                    ' advances on entries of the current rank.
                                                                    If ind2 + 1 < delegateUsersUserDelegate.Count Then
                                                                        If delegateUsersUserDelegate(ind2 + 1).Rank <> itemAV2.Rank Then
                                                                            If numbreUserSubDelegationPresent > 0 Then
                                                                                Exit For
                                                                            Else
                                                                                numbreUserSubDelegationPresent = 0
                                                                                ''ça fait que ça passe au niveau d'en dessous s'il n'y avait pas du tous de presence
                                                                                currentRankV2 = currentRankV2 + 1
                                                                                ind2 = ind2 + 1
                                                                            End If
                                                                        Else
                                                                            ind2 = ind2 + 1
                                                                        End If

                                                                    End If

                                                                End If

                                                            Next

                                                        End If
                                                    End If

                                                    ''Envoie au niveau de délégué seulement
                                                    If ind1 + 1 < delegateUsers.Count Then
                                                        ' The same rank-boundary rule for first-level
                                                        ' delegates. A present sub-delegate also ends the
                                                        ' walk, so lower delegate ranks are never mailed
                                                        ' once someone at this rank is reachable.
                                                        If delegateUsers(ind1 + 1).Rank <> itemA.Rank Then
                                                            If numbreUserDelegationPresent > 0 OrElse numbreUserSubDelegationPresent > 0 Then
                                                                Exit For
                                                            Else
                                                                numbreUserDelegationPresent = 0
                                                                ''ça fait que ça passe au niveau d'en dessous s'il n'y avait pas du tous de presence
                                                                currentRank = currentRank + 1
                                                                ind1 = ind1 + 1
                                                            End If
                                                        Else
                                                            ind1 = ind1 + 1
                                                        End If

                                                    End If

                                                End If
                                            Next

                                        End If

                                        ''Envoie du courriel aux utilisateur approbateurs absent des le moment qu'il ne reste plus de courriel à envoyer aux utilisateur délegué disponible au même niveau de délégation du currentUser
                                        If numbreUserDelegationPresent = 0 Then

                                            ' No direct delegate was present (or none exist). Rule
                                            ' 2 repeats the rule 3 auto-approval flow, but the
                                            ' final mail also lists the delegates that were tried.
                                            If params.RegleDelegation2 Then
                                                ''Si l'user actuel est different que le dernier donc l'user approbateur pour faire tout cette logique , forcer à utiliser le currentUser
                                                If Not trustItem.Equals(trustList.Last()) Then

                                                    ''Envoie pour le dernier delegue de la liste si tout les approbateurs sont absents
                                                    If pendingApproval AndAlso trustItem.Equals(sortableTrustList.Last()) Then

                                                        ''Verif que tous les users sont absents
                                                        If sortableTrustList.Count > 1 Then

                                                            If AllUsersAbsent(sortableTrustList, session) Then

                                                                ''Si tous les users sont absents on approuve les en amont l'ancien approbateurs en amont
                                                                For Each fot As FileObjectTrustModel In sortableTrustList
                                                                    If Not fot.Equals(trustItem) Then
                                                                        If fot.ApprovalDateTime Is Nothing Then
                                                                            ApproveWithoutMail(fot.Id, session, 0)
                                                                        End If
                                                                    End If
                                                                Next

                                                                SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                                          RequestUrlAbsoluteUri, session, True, approverName, delegateName,
                                                                          isApproved, autoApprove, False, precedentApprove, False, String.Empty, False, Nothing)

                                                                Approve(trustItem.IdUser, trustItem.Id, RequestUrlAbsoluteUri, session, True, 0, False)
                                                            End If

                                                        Else

                                                            SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                                      RequestUrlAbsoluteUri, session, True, approverName, delegateName,
                                                                      isApproved, autoApprove, False, precedentApprove, False, String.Empty, False, Nothing)

                                                            Approve(trustItem.IdUser, trustItem.Id, RequestUrlAbsoluteUri, session, True, 0, False)

                                                        End If

                                                        Return False
                                                    End If
                                                End If

                                                ' As under rule 3, only the last line of the list
                                                ' and of its group is mailed; the others skip to the
                                                ' label.
                                                If Not trustItem.Equals(trustList.Last()) OrElse Not pendingApproval OrElse Not trustItem.Equals(sortableTrustList.Last()) Then
                                                    GoTo SautCourriel
                                                End If

                                                ' With a non-empty listUserDelegate, SendEmail picks
                                                ' the "absent delegates" body and joins the names
                                                ' into AbsentDelegateNameList.
                                                SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject,
                                                          RequestUrlAbsoluteUri, session, False, approverName, String.Empty, isApproved,
                                                          autoApprove, True, precedentApprove, False, String.Empty, True, listUserDelegate)

                                                Return False

                                            Else
                                                ''Regle 1
                                                If (params.RegleDelegation4 AndAlso numbreUserSubDelegationPresent = 0) Or params.RegleDelegation1 Then
                                                    ' Rule 1, or rule 4 with no sub-delegate found,
                                                    ' mails the absent approver with the list of
                                                    ' delegates tried; Or evaluates both sides, which
                                                    ' only read flags and a counter.
                                                    SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject, RequestUrlAbsoluteUri, session, False, approverName, String.Empty, isApproved, autoApprove, True, precedentApprove, False, String.Empty, True, listUserDelegate)
                                                End If

                                            End If

                                        End If

                                    Else
                                        ''Si l'utilisateur existe on envoie le courriel à l'utlisateur
                                        SendEmail(idUserApproving, userCurrent.Email, userCurrent.Language, trustItem.IdObject, RequestUrlAbsoluteUri, session, False, approverName, String.Empty, isApproved, autoApprove, True, precedentApprove, False, String.Empty, False, Nothing)
                                    End If
                                End If
                            End If

                        End If

' Target of the GoTo jumps; precedentApprove is still set for the skipped line, so later lines of
' the same group are treated as same-level mails.
SautCourriel:
                        precedentApprove = True

                    Next

                    ' Moves past the last member of the group that was just processed, onto the
                    ' first line of the next group.
                    ind += 1
                End While

                ' Every line carries an approval date, so the circuit is finished.
                If Not pendingApproval Then
                    Return True
                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Sends the disapproval mail first and only then records the disapproval, so an SMTP
        ''' exception rethrown by the sender leaves the DAL state unchanged. ApproverRank and
        ''' ApproverId are strings converted with CLng, which throws on non-numeric text.
        ''' </summary>
        Public Sub Disapprove(ByVal ID As Long, ByVal IdObject As Long, ByVal CurrentUser As String, ByVal EmailTo As String, ByVal EmailCC As String, ByVal EmailObject As String, ByVal EmailText As String, ByVal ApproverRank As String, ByVal ApproverId As String, ByVal RequestUrlAbsoluteUri As String, ByVal session As DALSession)

            SendEmailForDisapproving(IdObject, CurrentUser, EmailTo, EmailCC, EmailObject, EmailText, RequestUrlAbsoluteUri, session, ApproverId)

            ' Disapprove form on DAL
            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            ' The DAL receives the object id and the rank, not the trust line ID.
            dalObject.Disapprove(IdObject, CLng(ApproverRank))
        End Sub

        ''' <summary>
        ''' Returns the object's trust lines as the DAL orders them; CheckSendEmail groups them by
        ''' adjacent NumberSort.
        ''' </summary>
        Public Function GetTrustList(ByVal IdObject As Long, ByVal session As DALSession) As SortableBindingList(Of FileObjectTrustModel)
            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Return dalObject.GetTrustList(IdObject)
        End Function

        ''' <summary>
        ''' Attaches trust model idTrustModel to object idObject through the DAL and returns the
        ''' stored line.
        ''' </summary>
        Public Function Save(ByVal idObject As Long, ByVal idTrustModel As Long, ByVal session As DALSession) As FileObjectTrustModel

            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Return dalObject.Save(idObject, idTrustModel)

        End Function

        ''' <summary>
        ''' Thin pass-through to the DAL; the meaning of "in process" is decided there.
        ''' </summary>
        Public Function isFormInApproveProcess(ByVal objectID As Long, ByVal session As DALSession) As Boolean
            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Return dalObject.IsFormInApproveProcess(objectID)

        End Function

        ''' <summary>
        ''' SendEmail also uses this, on a fresh facade, to log the approval start event when the
        ''' process has not started yet.
        ''' </summary>
        Public Function isApproveProcessStarted(ByVal objectID As Long, ByVal session As DALSession) As Boolean
            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Return dalObject.IsApproveProcessStarted(objectID)
        End Function

        ''' <summary>
        ''' Trust lines of one user within one convention, as returned by the DAL.
        ''' </summary>
        Public Function GetTrustListForUser(ByVal idConvention As Long, ByVal idUser As Long, ByVal session As DALSession) As SortableBindingList(Of FileObjectTrustModel)

            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            Return dalObject.GetTrustListForUser(idConvention, idUser)

        End Function

        ''' <summary>
        ''' Ids of the forms that use trust model idModel, as returned by the DAL.
        ''' </summary>
        Public Function GetListIdFormsUsingTrustModel(ByVal idModel As Long, ByVal session As Global.GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As List(Of Long)

            Dim dalObject As IFileObjectTrustModelDAL = MyBase.CreateDal(session)
            Return dalObject.GetListIdFormsUsingTrustModel(idModel)

        End Function


        ''' <summary>
        ''' Builds one approval notification from templates in Language's folder, sends it only when
        ''' doSendEmail is True, and writes events and history unless sameLevelEmail is True. The
        ''' body is chosen in priority order isDelegate, isSubDelegate, allDelegatesAbsent. An
        ''' unknown object makes the call do nothing. Only SMTP exceptions are logged before being
        ''' rethrown; other exceptions reach the caller unlogged.
        ''' </summary>
        Private Sub SendEmail(ByVal idCurrentUser As Long, ByVal userToSendEmail As String, ByVal Language As String, ByVal idObject As Long, ByVal RequestUrlAbsoluteUri As String,
                              ByVal session As DALSession, ByVal isDelegate As Boolean, ByVal approverName As String, ByVal delegateName As String,
                              ByVal isApproved As Boolean, ByVal autoApprove As Boolean,
                              ByVal doSendEmail As Boolean, ByVal sameLevelEmail As Boolean,
                              ByVal isSubDelegate As Boolean, ByVal subDelegateName As String,
                              ByVal allDelegatesAbsent As Boolean, ByVal delegatesNameList As List(Of String))

            Try

                Dim gedObj As GEDObjet = ObjetSysteme.GetObjetSimple(idObject, session)

                If gedObj IsNot Nothing Then

                    ' MailMessage expects comma-separated address lists, so semicolon-separated
                    ' recipients are converted first.
                    userToSendEmail = userToSendEmail.Replace(";", ",")

                    Dim subjectFR As String = "\TitreCourrielFichierApprouve"
                    Dim subjectEN As String = "\TitreCourrielFichierApprouve2"

                    Dim bodyFR As String = "\CourrielFichierApprouve"

                    ' The absent template without names is used when the delegate list is Nothing
                    ' or empty; a non-empty list selects the template that lists the absent
                    ' delegates.
                    If isDelegate Then
                        bodyFR = "\CourrielFichierApprouveDelegue"
                    ElseIf isSubDelegate Then
                        bodyFR = "\CourrielFichierApprouveSubDelegue"
                    ElseIf allDelegatesAbsent Then
                        If delegatesNameList Is Nothing Then
                            bodyFR = "\CourrielAbsent"
                        Else
                            If delegatesNameList.Count = 0 Then
                                bodyFR = "\CourrielAbsent"
                            Else
                                bodyFR = "\CourrielDelegueAbsent"
                            End If
                        End If
                    End If

                    Dim councilItemFacade As New GALMEZA.Weldarex.AlroTo.GED.Facades.Council.CouncilSessionItemFacade
                    Dim councilItem As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_Item = councilItemFacade.GetByObjectId(Nothing, idObject, False, session)

                    Dim template As PGTemplate

                    ' Objects tied to a council session get the second subject template, filled
                    ' with the assembly type and the session date; all others use the first one.
                    If councilItem IsNot Nothing Then
                        template = New PGTemplate(Language & subjectEN)
                        Dim councilFacade As CouncilSessionFacade = New CouncilSessionFacade
                        Dim councilSession As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession = councilFacade.Get(councilItem.IdCouncil, session)
                        template.RemplaceAttribut("Council", councilSession.AssemblyTypeTitle)
                        template.RemplaceAttribut("Date", CStr(councilSession.CouncilSessionDate.Value))
                    Else
                        template = New PGTemplate(Language & subjectFR)
                    End If

                    template.RemplaceAttribut("FileName", GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(gedObj.Titre))

                    Dim coventionCode As String = String.Empty
                    If gedObj.IdConvention > 0 Then
                        coventionCode = Convention.GetConvention(gedObj.IdConvention, session).Code
                    End If

                    template.RemplaceAttribut("Repository", coventionCode)
                    Dim subject As String = template.ToString()
                    Dim subjectEnglish As String = String.Empty
                    If Not String.IsNullOrEmpty(subject) Then
                        ' MailMessage rejects a subject containing CR or LF, so line breaks from
                        ' the template are turned into spaces.
                        If (subject.Contains(vbCrLf) OrElse subject.Contains(Chr(10)) OrElse subject.Contains(Chr(13))) Then
                            subject = subject.Replace(vbCrLf, " ")
                            subject = subject.Replace(Chr(10), " ")
                            subject = subject.Replace(Chr(13), " ")
                        End If
                    End If

                    ' A copy of the cleaned subject, taken before any approval suffix is added,
                    ' later becomes the text of the "approvers absent" event.
                    If allDelegatesAbsent Then
                        subjectEnglish = subject
                    End If

                    ' The same template object now holds the body; the subject string was already
                    ' captured above.
                    template.ChargeTemplateInterne(Language & bodyFR)

                    Dim webUrl As String = RequestUrlAbsoluteUri.ToLower()
                    ' Links coming from edit, viewer, home or simplified approval pages are turned
                    ' into the consultation page and cut after the first "aspx". Example:
                    ' "formviewer.aspx?x=1" for object 42 becomes
                    ' "consultationfichier.aspx?ID=42", and the tab parameter is added below.
                    If webUrl.Contains("editionfichier.aspx") OrElse webUrl.Contains("formviewer.aspx") OrElse webUrl.Contains("personalhomepage.aspx") OrElse webUrl.Contains("20simplifie") Then
                        webUrl = webUrl.Replace("editionfichier.aspx", "consultationfichier.aspx")
                        webUrl = webUrl.Replace("formviewer.aspx", "consultationfichier.aspx")
                        webUrl = webUrl.Replace("personalhomepage.aspx", "consultationfichier.aspx")
                        webUrl = webUrl.Replace("/alroto%20simplifie/mesapprobations.aspx", "/consultationfichier.aspx")

                        Dim index As Integer = webUrl.IndexOf("aspx")
                        webUrl = webUrl.Substring(0, index + 4) + "?ID=" + idObject.ToString()
                    End If

                    ' The check ignores case, so a link that already selects the approval tab
                    ' keeps a single tab parameter.
                    If Not webUrl.ToLower().Contains("activetab=approbation") Then
                        webUrl = String.Concat(webUrl, "&ActiveTab=Approbation")
                    End If
                    template.RemplaceAttribut("HyperLinkFile", webUrl)
                    ' The author is looked up from the object's creator; when no user is found,
                    ' AuthorName is left unset.
                    Dim objUserData As UserData = UserData.GetUser(session, gedObj.CreerPar, 0, 0, False)
                    If objUserData IsNot Nothing Then
                        template.RemplaceAttribut("AuthorName", objUserData.Nom)
                    End If
                    template.RemplaceAttribut("ApproverName", approverName)


                    If isDelegate Then
                        template.RemplaceAttribut("DelegateName", delegateName)
                    ElseIf isSubDelegate Then
                        template.RemplaceAttribut("DelegateName", delegateName)
                        template.RemplaceAttribut("AbsentDelegateName", subDelegateName)
                    ElseIf allDelegatesAbsent Then
                        If Not delegatesNameList Is Nothing Then
                            If delegatesNameList.Count > 0 Then
                                Dim delegatesList As String = String.Join(" , ", delegatesNameList)
                                template.RemplaceAttribut("AbsentDelegateNameList", delegatesList)
                            End If
                        End If
                    End If

                    ' FileName and Repository are set again here because they were filled before
                    ' the body template was loaded at the ChargeTemplateInterne call.
                    template.RemplaceAttribut("FileName", GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(gedObj.Titre))
                    template.RemplaceAttribut("Repository", coventionCode)


                    Dim senderMail As String = System.Configuration.ConfigurationManager.AppSettings("AdresseEnvoyeur")
                    ' The sender comes from the AdresseEnvoyeur setting. When all approvers are
                    ' absent, the author found above is copied, if one was found.
                    Dim courriel As Net.Mail.MailMessage = New Net.Mail.MailMessage(senderMail, userToSendEmail, subject, template.ToString())
                    If allDelegatesAbsent AndAlso objUserData IsNot Nothing Then
                        courriel.CC.Add(objUserData.Email)
                    End If

                    ' The setting is process-wide: any explicit protocol selection is replaced by
                    ' TLS 1.2, and SystemDefault is left as it is.
                    If System.Net.ServicePointManager.SecurityProtocol <> System.Net.SecurityProtocolType.SystemDefault Then
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                    End If

                    Dim smtp As Net.Mail.SmtpClient = New Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("ServeurSMTP"))

                    ' An empty PortSMTP keeps the client's default port, and CInt throws on
                    ' non-numeric text. Credentials are set only when both the user name and the
                    ' password settings are non-empty.
                    If Not System.Configuration.ConfigurationManager.AppSettings("PortSMTP") = "" Then
                        smtp.Port = CInt(System.Configuration.ConfigurationManager.AppSettings("PortSMTP"))
                    End If

                    If Not System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP") = "" AndAlso Not System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP") = "" Then

                        smtp.UseDefaultCredentials = False
                        smtp.Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP"), System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP"))
                    End If

                    ' SSL is turned on only for the text "true" in any letter case; a missing
                    ' setting leaves it off.
                    If System.Configuration.ConfigurationManager.AppSettings("EnableSSL") IsNot Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("EnableSSL").ToString().ToUpper() = "TRUE" Then
                        smtp.EnableSsl = True
                    End If

                    ' Client and message are disposed whether or not a send was requested or
                    ' succeeded.
                    Try
                        If doSendEmail Then
                            smtp.Send(courriel)
                        End If
                    Finally
                        smtp.Dispose()
                        courriel.Dispose()
                    End Try


                    ' Same-level mails, meaning later members of a group, leave no history or
                    ' events, so each group logs once.
                    If Not sameLevelEmail Then

                        Dim objectBuilder As New System.Text.StringBuilder()
                        If Language.Contains("Fr") Then
                            objectBuilder.Append(EFrom + vbTab + senderMail + vbCrLf)
                            objectBuilder.Append(ETo + vbTab + userToSendEmail + vbCrLf)
                            objectBuilder.Append(ESubject + vbTab + subject + vbCrLf + vbCrLf)
                        Else
                            objectBuilder.Append(EFrom_EN + vbTab + senderMail + vbCrLf)
                            objectBuilder.Append(ETo_EN + vbTab + userToSendEmail + vbCrLf)
                            objectBuilder.Append(ESubject_EN + vbTab + subject + vbCrLf + vbCrLf)
                        End If

                        objectBuilder.Append(template.ToString())

                        Dim CourrielEnvoyeHistory As String = objectBuilder.ToString()


                        ' Keeps the stored copy within 4000 characters, the limit this history
                        ' column is written with.
                        If CourrielEnvoyeHistory.Length > 4000 Then
                            CourrielEnvoyeHistory = CourrielEnvoyeHistory.Substring(0, 4000)
                        End If

                        Dim currentUserData As UserData = Nothing
                        Dim UserDataDelegate As UserData = Nothing

                        ' CultureInfo throws for a Language that is not a valid culture name; the
                        ' resource strings for the subject suffixes use that culture.
                        Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(Language)
                        Dim res As System.Resources.ResourceManager = My.Resources.ResourceGlobal.ResourceManager

                        ' The thread principal's user id is compared with idCurrentUser, which
                        ' holds the approving user's id. When they differ and the approval is not
                        ' automatic, the subject reads "by principal for approver"; otherwise it
                        ' names only the approver.
                        If Me.getIDUserDelegate(session) > 0 AndAlso Me.getIDUserDelegate(session) <> idCurrentUser AndAlso Not autoApprove Then
                            currentUserData = UserData.GetUser(session, String.Empty, idCurrentUser, 0, False)
                            UserDataDelegate = UserData.GetUser(session, String.Empty, Me.getIDUserDelegate(session), 0, False)
                            subject = subject + " (" + res.GetString("Message.ApprobationPar", culture) + " " + UserDataDelegate.Nom + " " + res.GetString("Message.ApprobationPour", culture) + " " + currentUserData.Nom + ")"
                        Else
                            If Not autoApprove Then
                                currentUserData = UserData.GetUser(session, String.Empty, idCurrentUser, 0, False)
                                subject = subject + " (" + res.GetString("Message.ApprobationPar", culture) + " " + currentUserData.Nom + ")"
                            End If

                        End If

                        ' A separate facade instance asks whether approval has started; if not, a
                        ' start event is logged before the approval event.
                        Dim form As FileObjectTrustModelFacade = New FileObjectTrustModelFacade()
                        If form.isApproveProcessStarted(idObject, session) = False Then
                            Dim eventText As String = res.GetString("Message.DemarrageApprobation", culture)
                            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Approbation, idObject, GEDEntiteTypes.Document, eventText, session)
                        End If

                        ' Automatic approvals log the event with the auto-approval suffix and no
                        ' stored mail copy; manual approvals attach the mail copy to the event
                        ' history.
                        If isApproved Then
                            If autoApprove Then
                                currentUserData = UserData.GetUser(session, String.Empty, idCurrentUser, 0, False)
                                subject = subject + " (" + res.GetString("Message.ApprobationAutomatique", culture) + " " + currentUserData.Nom + ")"

                                GestionnaireEvenements.LoguerEvenement(TypeEvenement.Approbation, idObject, GEDEntiteTypes.Document, subject, session)
                            Else
                                Dim item As GALMEZA.Weldarex.AlroTo.GED.Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Approbation, idObject, GEDEntiteTypes.Document, subject, session)
                                GALMEZA.Weldarex.AlroTo.GED.History.AddHistoryItem(item.IdEvenement, GALMEZA.Weldarex.AlroTo.GED.History.HistoryColumnName.Courriel, CourrielEnvoyeHistory, session)
                            End If

                        End If

                        ' The absent-approvers event uses the subject copy taken before the
                        ' approval suffixes, with its own suffix, and stores the mail copy.
                        If allDelegatesAbsent Then
                            subjectEnglish = subjectEnglish + " (" + res.GetString("Message.ApprobateursAbsents", culture) + ")"
                            Dim item As GALMEZA.Weldarex.AlroTo.GED.Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.ApprobateursAbsents,
                            idObject, GEDEntiteTypes.Document, subjectEnglish, session)

                            GALMEZA.Weldarex.AlroTo.GED.History.AddHistoryItem(item.IdEvenement, GALMEZA.Weldarex.AlroTo.GED.History.HistoryColumnName.Courriel, CourrielEnvoyeHistory, session)
                        End If

                    End If
                End If

            Catch ex As System.Net.Mail.SmtpFailedRecipientException

                ' SmtpFailedRecipientException derives from SmtpException and is caught first;
                ' both branches log and rethrow, so callers still see the failure.
                m_logger.[Error]("Erreur avec le serveur smtp lors de l'envoie du courriel" + ex.Message, ex)

                Throw

            Catch ex As System.Net.Mail.SmtpException
                m_logger.[Error]("Erreur avec le serveur smtp lors de l'envoie du courriel" + ex.Message, ex)

                Throw

            End Try

        End Sub

        ''' <summary>
        ''' Returns the membership id of the user named by the thread's current principal, or 0 when
        ''' no user matches or the lookup throws. Each call queries the DAL again.
        ''' </summary>
        Private Function getIDUserDelegate(ByVal objSession As DALSession) As Long

            Dim objUser As MembershipUserData = Nothing
            Try
                objUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), GALMEZA.Weldarex.AlroTo.GED.DAL.IMembershipProviderDAL).GetUser(System.Threading.Thread.CurrentPrincipal.Identity.Name)
                If objUser IsNot Nothing Then
                    Return objUser.Id
                End If

                Return 0

            Catch ex As Exception

                Return 0
            End Try

        End Function
        ''' <summary>
        ''' Same lookup for an explicit user name; 0 means not found or failed, which callers treat
        ''' as "no user".
        ''' </summary>
        Private Function getIDCurrentUser(ByVal objSession As DALSession, ByVal userName As String) As Long

            Dim objUser As MembershipUserData = Nothing
            Try
                objUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), GALMEZA.Weldarex.AlroTo.GED.DAL.IMembershipProviderDAL).GetUser(userName)
                If objUser IsNot Nothing Then
                    Return objUser.Id
                End If

                Return 0

            Catch ex As Exception

                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Sends the disapproval mail from the connected user's own address, then logs a
        ''' disapproval event with a stored copy. A missing profile, or any failure while loading
        ''' the user or the profile, falls back to an empty ProfileData; connectedUserData can then
        ''' stay Nothing.
        ''' </summary>
        Private Sub SendEmailForDisapproving(ByVal IdObject As Long, ByVal CurrentUser As String, ByVal EmailTo As String, ByVal EmailCC As String, ByVal EmailObject As String, ByVal EmailText As String, ByVal RequestUrlAbsoluteUri As String, ByVal session As DALSession, ByVal ApproverId As String)
            Try
                Dim connectedUserData As UserData = Nothing
                Dim connectedProfileData As ProfileData = Nothing
                Dim gedObj As GEDObjet = ObjetSysteme.GetObjetSimple(IdObject, session)

                Try
                    Dim userDataDAL As IUserDataDAL = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "UserData"), IUserDataDAL)
                    Dim profileProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "ProfileProvider"),
                                                                                GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL)

                    ' CurrentUser is a user name, not an id; the same name is used for the profile
                    ' and later for the membership id lookups.
                    connectedUserData = userDataDAL.GetUser(CurrentUser, 0, 0, False, False)

                    Try
                        connectedProfileData = profileProviderDAL.GetProfile(CurrentUser, True)
                    Catch ex As Global.GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
                        connectedProfileData = New ProfileData()
                    End Try

                Catch e As Exception
                    connectedProfileData = New ProfileData()

                End Try

                Dim webUrl As String = RequestUrlAbsoluteUri.ToLower()
                If webUrl.Contains("editionfichier.aspx") OrElse webUrl.Contains("formviewer.aspx") OrElse webUrl.Contains("personalhomepage.aspx") OrElse webUrl.Contains("20simplifie") Then
                    webUrl = webUrl.Replace("editionfichier.aspx", "consultationfichier.aspx")
                    webUrl = webUrl.Replace("formviewer.aspx", "consultationfichier.aspx")
                    webUrl = webUrl.Replace("personalhomepage.aspx", "consultationfichier.aspx")
                    webUrl = webUrl.Replace("/alroto%20simplifie/mesapprobations.aspx", "/consultationfichier.aspx")

                    Dim index As Integer = webUrl.IndexOf("aspx")
                    webUrl = webUrl.Substring(0, index + 4) + "?ID=" + IdObject.ToString()
                End If

                ' The body template is taken from the folder of the connected user's profile
                ' language.
                Dim body As New PGTemplate(connectedProfileData.Langage & "\CourrielFichierDesapprouve")

                Dim coventionCode As String = Convention.GetConvention(gedObj.IdConvention, session).Code

                body.RemplaceAttribut("EmailTexte", EmailText)
                body.RemplaceAttribut("HyperLinkFile", webUrl)
                body.RemplaceAttribut("FileName", GALMEZA.AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(gedObj.Titre))
                body.RemplaceAttribut("Repository", coventionCode)

                Dim senderMail As String = connectedUserData.Email

                ' Recipients and subject come from the caller unchanged; CC is added only when
                ' EmailCC is non-empty.
                Dim courriel As New System.Net.Mail.MailMessage(senderMail, EmailTo, EmailObject, body.ToString())
                If Not String.IsNullOrEmpty(EmailCC) Then
                    courriel.CC.Add(EmailCC)
                End If

                If System.Net.ServicePointManager.SecurityProtocol <> System.Net.SecurityProtocolType.SystemDefault Then
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                End If

                Dim smtp As Net.Mail.SmtpClient = New Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("ServeurSMTP"))

                If Not System.Configuration.ConfigurationManager.AppSettings("PortSMTP") = "" Then
                    smtp.Port = CInt(System.Configuration.ConfigurationManager.AppSettings("PortSMTP"))
                End If

                If Not System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP") = "" AndAlso Not System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP") = "" Then

                    smtp.UseDefaultCredentials = False
                    smtp.Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("UsernameSMTP"), System.Configuration.ConfigurationManager.AppSettings("PasswordSMTP"))
                End If

                If System.Configuration.ConfigurationManager.AppSettings("EnableSSL") IsNot Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("EnableSSL").ToString().ToUpper() = "TRUE" Then
                    smtp.EnableSsl = True
                End If

                Try
                    smtp.Send(courriel)
                Finally
                    smtp.Dispose()
                    courriel.Dispose()
                End Try

                Dim objectBuilder As New System.Text.StringBuilder()
                If connectedProfileData.Langage.Contains("Fr") Then
                    objectBuilder.Append(EFrom + vbTab + senderMail + vbCrLf)
                    objectBuilder.Append(ETo + vbTab + EmailTo + vbCrLf)
                    ' Unlike approval mails, this copy always includes a CC line, even when no CC
                    ' was given.
                    objectBuilder.Append(ECC + vbTab + EmailCC + vbCrLf)
                    objectBuilder.Append(ESubject + vbTab + EmailObject + vbCrLf + vbCrLf)
                Else
                    objectBuilder.Append(EFrom_EN + vbTab + senderMail + vbCrLf)
                    objectBuilder.Append(ETo_EN + vbTab + EmailTo + vbCrLf)
                    objectBuilder.Append(ECC + vbTab + EmailCC + vbCrLf)
                    objectBuilder.Append(ESubject_EN + vbTab + EmailObject + vbCrLf + vbCrLf)
                End If


                objectBuilder.Append(body.ToString())

                Dim CourrielEnvoyeHistory As String = objectBuilder.ToString()


                ' The same 4000-character limit as for approval mail copies.
                If CourrielEnvoyeHistory.Length > 4000 Then
                    CourrielEnvoyeHistory = CourrielEnvoyeHistory.Substring(0, 4000)
                End If

                Dim objCurrentUser As UserData = Nothing
                Dim objDelegateUser As UserData = Nothing
                Dim objApproverUser As UserData = Nothing

                ' A positive ApproverId names the approver shown in the subject; 0 or less falls
                ' back to the object's creator.
                If CLng(ApproverId) > 0 Then
                    objApproverUser = UserData.GetUser(session, String.Empty, CLng(ApproverId), 0, False)
                Else
                    objApproverUser = UserData.GetUser(session, gedObj.CreerPar, 0, 0, False)
                End If


                Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(connectedProfileData.Langage)
                Dim res As System.Resources.ResourceManager = My.Resources.ResourceGlobal.ResourceManager

                ' When the named current user differs from the thread principal, the subject reads
                ' "disapproved by principal for current user to approver"; otherwise it names only
                ' the current user. getIDCurrentUser runs up to three DAL lookups here.
                If Me.getIDCurrentUser(session, CurrentUser) > 0 AndAlso Me.getIDCurrentUser(session, CurrentUser) <> Me.getIDUserDelegate(session) Then
                    objCurrentUser = UserData.GetUser(session, String.Empty, Me.getIDCurrentUser(session, CurrentUser), 0, False)
                    objDelegateUser = UserData.GetUser(session, String.Empty, Me.getIDUserDelegate(session), 0, False)
                    EmailObject = EmailObject + " (" + res.GetString("Message.DesapprobationPar", culture) + " " + objDelegateUser.Nom + " " + res.GetString("Message.ApprobationPour", culture) + " " + objCurrentUser.Nom + " " +
                        res.GetString("Message.DesapprobationA", culture) + " " + objApproverUser.Nom + ")"
                Else
                    objCurrentUser = UserData.GetUser(session, String.Empty, Me.getIDCurrentUser(session, CurrentUser), 0, False)
                    EmailObject = EmailObject + " (" + res.GetString("Message.DesapprobationPar", culture) + " " + objCurrentUser.Nom + " " +
                        res.GetString("Message.DesapprobationA", culture) + " " + objApproverUser.Nom + ")"
                End If

                ' The event text is the annotated subject, and the mail copy is attached to it as
                ' history.
                Dim historyEvent As GALMEZA.Weldarex.AlroTo.GED.Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.Desapprobation,
                                                                        IdObject, GEDEntiteTypes.Document, EmailObject, session)
                GALMEZA.Weldarex.AlroTo.GED.History.AddHistoryItem(historyEvent.IdEvenement, GALMEZA.Weldarex.AlroTo.GED.History.HistoryColumnName.Courriel, CourrielEnvoyeHistory, session)

            Catch ex As System.Net.Mail.SmtpFailedRecipientException
                m_logger.[Error]("Erreur avec le serveur smtp lors de l'envoie du courriel" + ex.Message, ex)
                Throw

            Catch ex As System.Net.Mail.SmtpException
                m_logger.[Error]("Erreur avec le serveur smtp lors de l'envoie du courriel" + ex.Message, ex)
                Throw

            End Try
        End Sub
        ''' <summary>
        ''' Records an approval for line Id with idCurrentUser as the delegate, never direct, and
        ''' sends no mail; the callers in CheckSendEmail pass 0.
        ''' </summary>
        Private Sub ApproveWithoutMail(ByVal Id As Long, ByVal session As DALSession, ByVal idCurrentUser As Long)

            Dim dalObject As IFileObjectTrustModelDAL = CreateDal(session)
            dalObject.Approve(Id, idCurrentUser, False)

        End Sub

        ''Vérification si tout les utilisateurs sont absents dans la même ligne
        Private Function AllUsersAbsent(ByVal lst As SortableBindingList(Of FileObjectTrustModel), ByVal session As DALSession) As Boolean

            ' Returns False at the first present user, so an empty list gives True; CheckSendEmail
            ' only calls this for groups of two or more lines.
            For Each fileObjectAbsent As FileObjectTrustModel In lst
                If Not UserAbsence.IsUserAbsent(fileObjectAbsent.IdUser, session) Then
                    Return False
                End If
            Next

            Return True

        End Function
        ''' <summary>
        ''' Wraps a role-less GenericPrincipal for userName with the given convention, so that a
        ''' delegate's object permissions can be checked without that delegate being signed in.
        ''' </summary>
        Private Function GetAlrotoPrincipal(userName As String, userConvention As Convention) As AlrotoPrincipal

            Dim GId As New GenericIdentity(userName)
            Dim GP As New GenericPrincipal(GId, Nothing)
            Dim defaultConvention As Convention = userConvention

            Return New AlrotoPrincipal(GP, defaultConvention)
        End Function


#End Region
    End Class
End Namespace
