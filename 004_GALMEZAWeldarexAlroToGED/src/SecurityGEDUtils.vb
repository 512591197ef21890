' Derives or copies access rights for users and groups: a user's rights can be rebuilt as the
' union of the rights of every group the user belongs to, or one user's or group's rights can be
' copied onto another. Each public method first reads what it needs through GEDEntite.DALFactory
' on the shared DALSession, then opens a transaction, writes profile flags, administrative-unit
' security, convention security, menu profiles and the simplified search profile, and commits. Any
' exception rolls the session back, is logged and is rethrown to the caller. Detailed history is
' recorded through a ProfileUserHistoUtils when the ConserverHistoriqueDetaille setting is
' missing, empty or "TRUE". Menu-profile and search-profile links on the target are deleted before
' being re-added, so the target ends with exactly the set computed or copied.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports System.Xml.Serialization
Imports System.Configuration

''' <summary>
''' Holds only shared methods and no fields; all state lives in the DALSession passed in and in
''' local variables of each call.
''' </summary>
Public Class SecurityGEDUtils

    ''' <summary>
    ''' Rebuilds a user's rights from all of the user's groups so that a right granted by any group
    ''' is granted to the user. isAddMode starts from an empty unit list instead of the user's saved
    ''' one. overWriteProfileData clears the profile flags first, so only group grants survive.
    ''' validationHisto controls whether menu-profile history is computed. listUnitAdmError, when
    ''' supplied, receives {conventionId, message} pairs for conventions where groups name
    ''' conflicting default units. AdminAllRepository and SharedFolderName are never reset here, so
    ''' this method can set them but not clear them.
    ''' </summary>
    Public Shared Sub CopySecurityFromGroups(ByVal isAddMode As Boolean, ByVal overWriteProfileData As Boolean, ByVal username As String, ByRef objSession As DALSession,
                                             ByVal validationHisto As Boolean,
                                             ByVal objProfileUserHistoUtils As ProfileUserHistoUtils,
                                             ByVal Optional listUnitAdmError As List(Of String()) = Nothing)

        Try
            ' Kept in a local because the same provider both reads the profile here and writes it
            ' back inside the transaction near the end.
            Dim profileProviderDAL As IProfileProviderDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL)

            Dim newProfileListGroupeCode As List(Of String) = CType(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).FetchGroupListForUser(username)
            ' The method returns before BeginTransaction, so nothing is written and the user's
            ' saved rights stay unchanged.
            If newProfileListGroupeCode.Count = 0 Then Return 'Userless groups => no new security

            Dim objProfile As ProfileData = profileProviderDAL.GetProfile(username, True)
            ' A missing profile, or one flagged NoSynchroSecurGrp, is left entirely untouched; no
            ' group rights are applied to it.
            If objProfile Is Nothing OrElse objProfile.NoSynchroSecurGrp Then Return

            Dim objMembershipUserData As MembershipUserData = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL).GetUser(username)
            ' The membership record supplies the user Id that the menu-profile and search-profile
            ' links are keyed on later, so the method stops if it is absent.
            If objMembershipUserData Is Nothing Then Return

            ' Without this reset, flags that were already true on the profile stay true, because
            ' the group loop below only ever turns flags on.
            If (overWriteProfileData) Then
                objProfile.CanExtractionArchiving = False
                objProfile.IsExpDest = False
                objProfile.IsTasksGrantRead = False
                objProfile.IsTasksGrantAdd = False
                objProfile.IsTasksGrantModify = False
                objProfile.IsTasksGrantDelete = False
                objProfile.IsStateActiveGrant = False
                objProfile.IsStateSemiActiveGrant = False
                objProfile.IsStateInactiveGrant = False
                ' Zero means no default confidentiality; it is replaced after the loop only if
                ' some group names one.
                objProfile.DefaultConfidentiality = 0
                objProfile.ConnectToAlroToSimplified = False
            End If

            ' Holds the user's merged unit security. It is kept index-aligned with listUnitAdmSec:
            ' entry i of one describes the unit whose id is entry i of the other, and every lookup
            ' below depends on that.
            Dim uniteAdministrativeSecurityList As UniteAdministrativeSecurityList = New UniteAdministrativeSecurityList
            Dim listUnitAdmSec As New List(Of Long)
            ' Merged convention grants, index-aligned with listConventionId in the same way.
            Dim userConventionSecurityList As New SortableBindingList(Of ConventionSecurity)
            Dim listProfileSecurite As New List(Of Long)
            ' Id of the highest-level default confidentiality seen among groups so far; zero means
            ' none yet.
            Dim newDefaultConfidentiality As Long = 0

            ' In add mode these two flags are cleared even when overWriteProfileData is False, so
            ' they come only from the groups.
            If isAddMode Then
                objProfile.IsTasksGrantRead = False
                objProfile.IsExpDest = False
            Else
                ' In edit mode the user's saved units are reloaded, marked ExistingAdm and
                ' stripped of grants, with confidentiality set to -1 (unset), so only group grants
                ' are reapplied. IsDefault is kept as saved, and the default-unit pass below
                ' relies on it.
                uniteAdministrativeSecurityList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(objProfile.UserName, objSession, 0, False)
                For Each uniteAdmSec As UniteAdministrativeSecurity In uniteAdministrativeSecurityList
                    uniteAdmSec.State = UniteAdministrativeSecurity.States.ExistingAdm
                    uniteAdmSec.IsGrantRead = False
                    uniteAdmSec.IsGrantAdd = False
                    uniteAdmSec.IsGrantModify = False
                    uniteAdmSec.IsGrantDelete = False
                    uniteAdmSec.IdConfidentiality = -1
                    ' Appended in the same order as the list above to keep both lists
                    ' index-aligned.
                    listUnitAdmSec.Add(uniteAdmSec.Iduniteadministrative)
                Next

            End If


            Dim objGroupe As Groupe = Nothing
            Dim conventionSecurityList As UniteAdministrativeSecurityList = Nothing
            Dim objConventionSecurityList As SortableBindingList(Of ConventionSecurity) = Nothing
            Dim profileSecuriteList As ProfileSecuriteList = Nothing
            Dim objConfidentiality As SortableBindingList(Of Confidentiality) = Nothing
            Dim listConfLevel As New List(Of Long)
            Dim groupeList As New GroupeList()
            Dim firstValueSharedFolderName = True

            Dim listConventionId As New List(Of Long)
            ' Each entry is {groupId, conventionId} for a convention a group grants; the
            ' default-unit pass walks these pairs.
            Dim listConventionSecurity As New SortableBindingList(Of Long())
            Dim newUserListTypeOfUser As New List(Of UserType)
            Dim objProfileRechercheSISUser As ProfileRechercheSIS = Nothing
            ' Each entry is {groupId, unitId, conventionId} for a unit that a group marks as
            ' default and grants at least one right on.
            Dim listUnitTransfer As New List(Of Long())()


            For Each groupeCode As String In newProfileListGroupeCode
                objGroupe = Groupe.GetGroup(groupeCode, objSession)

                ' Every group is kept so the group selection can be compared for history after
                ' saving.
                groupeList.Add(objGroupe)
                ' Collects the distinct user types of the groups; None adds nothing, and the
                ' highest type is chosen after the loop.
                If objGroupe.TypeOfUser <> UserType.None Then
                    If Not newUserListTypeOfUser.IndexOf(objGroupe.TypeOfUser) > -1 Then
                        newUserListTypeOfUser.Add(objGroupe.TypeOfUser)
                    End If
                End If

                If (objGroupe.CanExtractionArchiving) Then
                    objProfile.CanExtractionArchiving = True

                    ' The shared folder comes from the first group, in list order, that allows
                    ' extraction and has a non-empty name; later groups do not replace it.
                    If Not String.IsNullOrEmpty(objGroupe.SharedFolderName) Then
                        If firstValueSharedFolderName = True Then
                            objProfile.SharedFolderName = objGroupe.SharedFolderName
                            firstValueSharedFolderName = False
                        End If
                    End If
                End If

                If objGroupe.IsExpDest Then
                    objProfile.IsExpDest = True
                End If

                If objGroupe.IsTasksGrantRead Then objProfile.IsTasksGrantRead = True
                If objGroupe.IsTasksGrantAdd Then objProfile.IsTasksGrantAdd = True
                If objGroupe.IsTasksGrantModify Then objProfile.IsTasksGrantModify = True
                If objGroupe.IsTasksGrantDelete Then objProfile.IsTasksGrantDelete = True

                If objGroupe.IsStateActiveGrant Then objProfile.IsStateActiveGrant = True
                If objGroupe.IsStateSemiActiveGrant Then objProfile.IsStateSemiActiveGrant = True
                If objGroupe.IsStateInactiveGrant Then objProfile.IsStateInactiveGrant = True

                ' Confidentialities are compared by Level, not by id. The list is loaded once per
                ' call and shared with the unit merge below; listConfLevel holds the ids in the
                ' same order, so IndexOf on it gives the position in objConfidentiality. Example:
                ' group A has default id 3 at level 2, group B has id 7 at level 1. After A the
                ' running default is 3; for B, 1 > 2 fails, so 3 is kept.
                If objGroupe.DefaultConfidentiality > 0 Then
                    If objConfidentiality Is Nothing Then
                        objConfidentiality = Confidentiality.ObtenirConfidentialityList(objSession)
                        For Each confidentialityItem As Confidentiality In objConfidentiality
                            listConfLevel.Add(confidentialityItem.IDConfidentiality)
                        Next
                    End If
                    ' An id missing from the list keeps level -1, so it never beats a known level
                    ' and is not taken while the running default is still zero.
                    Dim newGroupeLevel As Integer = -1
                    Dim idDefConf As Integer = listConfLevel.IndexOf(objGroupe.DefaultConfidentiality)
                    If idDefConf > -1 Then
                        newGroupeLevel = objConfidentiality.Item(idDefConf).Level
                    End If
                    Dim newProfileLevel As Integer = -1
                    If newDefaultConfidentiality > 0 Then
                        idDefConf = listConfLevel.IndexOf(newDefaultConfidentiality)
                        If idDefConf > -1 Then
                            newProfileLevel = objConfidentiality.Item(idDefConf).Level
                        End If
                    End If
                    If newGroupeLevel > newProfileLevel Then
                        newDefaultConfidentiality = objGroupe.DefaultConfidentiality
                    End If
                End If

                ' Only ever set to True here, never reset by this method.
                If objGroupe.AdminAllRepository Then
                    objProfile.AdminAllRepository = True
                End If

                If objGroupe.ConnectToAlroToSimplified Then objProfile.ConnectToAlroToSimplified = True

                ' Loads this group's unit security by group id, using the same loader that the
                ' edit-mode branch uses by user name.
                conventionSecurityList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(objGroupe.Id, objSession, 0, False)
                If conventionSecurityList.Count > 0 Then
                    For Each uniteAdmSec As UniteAdministrativeSecurity In conventionSecurityList
                        ' Units with no right and no default flag are skipped, so they neither
                        ' create an entry nor reach the default-unit pass.
                        If uniteAdmSec.IsGrantRead OrElse uniteAdmSec.IsGrantAdd OrElse uniteAdmSec.IsGrantModify OrElse uniteAdmSec.IsGrantDelete OrElse uniteAdmSec.IsDefault Then
                            Dim indexConvsec As Integer = listUnitAdmSec.IndexOf(uniteAdmSec.Iduniteadministrative)

                            ' A unit not yet known gets a new entry, and its id is appended to
                            ' listUnitAdmSec at the same position, so indexConvsec addresses both
                            ' lists.
                            If indexConvsec = -1 Then
                                uniteAdministrativeSecurityList.Add(New UniteAdministrativeSecurity(uniteAdmSec.Iduniteadministrative, String.Empty, uniteAdmSec.Description))
                                listUnitAdmSec.Add(uniteAdmSec.Iduniteadministrative)
                                indexConvsec = listUnitAdmSec.Count - 1
                            End If

                            ' Rights are OR-merged: once any group grants a right it stays
                            ' granted.
                            If uniteAdmSec.IsGrantRead Then uniteAdministrativeSecurityList(indexConvsec).IsGrantRead = True
                            If uniteAdmSec.IsGrantAdd Then uniteAdministrativeSecurityList(indexConvsec).IsGrantAdd = True
                            If uniteAdmSec.IsGrantModify Then uniteAdministrativeSecurityList(indexConvsec).IsGrantModify = True
                            If uniteAdmSec.IsGrantDelete Then uniteAdministrativeSecurityList(indexConvsec).IsGrantDelete = True

                            ' The first group to set a confidentiality on a unit supplies it
                            ' directly. Units reloaded in edit mode were reset to -1, so they take
                            ' it here too. Later groups replace it only with a higher Level,
                            ' compared the same way as the default confidentiality above.
                            If uniteAdmSec.IdConfidentiality > -1 Then
                                If uniteAdministrativeSecurityList(indexConvsec).IdConfidentiality = -1 Then
                                    uniteAdministrativeSecurityList(indexConvsec).IdConfidentiality = uniteAdmSec.IdConfidentiality
                                Else
                                    If objConfidentiality Is Nothing Then
                                        objConfidentiality = Confidentiality.ObtenirConfidentialityList(objSession)
                                        For Each confidentialityItem As Confidentiality In objConfidentiality
                                            listConfLevel.Add(confidentialityItem.IDConfidentiality)
                                        Next
                                    End If
                                    Dim newGroupeLevel As Integer = -1
                                    Dim idDefConf As Integer = listConfLevel.IndexOf(uniteAdmSec.IdConfidentiality)
                                    If idDefConf > -1 Then
                                        newGroupeLevel = objConfidentiality.Item(idDefConf).Level
                                    End If
                                    Dim newProfileLevel As Integer = -1
                                    idDefConf = listConfLevel.IndexOf(uniteAdministrativeSecurityList(indexConvsec).IdConfidentiality)
                                    If idDefConf > -1 Then
                                        newProfileLevel = objConfidentiality.Item(idDefConf).Level
                                    End If
                                    If newGroupeLevel > newProfileLevel Then
                                        uniteAdministrativeSecurityList(indexConvsec).IdConfidentiality = uniteAdmSec.IdConfidentiality
                                    End If
                                End If
                            End If

                            ' A default flag counts only when the group also grants at least one
                            ' right. convId stays 0 when the unit or its convention cannot be
                            ' found.
                            If uniteAdmSec.IsDefault Then
                                If uniteAdmSec.IsGrantRead OrElse uniteAdmSec.IsGrantAdd OrElse uniteAdmSec.IsGrantModify OrElse uniteAdmSec.IsGrantDelete Then
                                    Dim oUnitAdmin As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, uniteAdmSec.Iduniteadministrative)
                                    Dim convId As Long = 0
                                    If oUnitAdmin IsNot Nothing AndAlso oUnitAdmin.Convention IsNot Nothing Then convId = oUnitAdmin.Convention.ID

                                    Dim unitAdminInfo() As Long = New Long() {uniteAdmSec.IdGroup, uniteAdmSec.Iduniteadministrative, convId}
                                    listUnitTransfer.Add(unitAdminInfo)
                                End If
                            End If

                        End If
                    Next
                End If

                ' CountIsSecurityOnConvention greater than zero switches on per-convention
                ' security. The context object is created anew for each group.
                Dim dalWeldarex As New ParametresContexte(objSession)

                If dalWeldarex.CountIsSecurityOnConvention() > 0 Then

                    ' Granted conventions are merged across groups. IsGrantAdmin is assigned
                    ' rather than OR-merged, so the value from the last group granting a
                    ' convention is the one saved.
                    objConventionSecurityList = ConventionSecurity.GetAllConventionSecurity(objGroupe.Id, objSession)

                    If objConventionSecurityList.Count > 0 Then
                        For Each objConvSec As ConventionSecurity In objConventionSecurityList
                            If objConvSec.IsGrant Then
                                Dim indexConvsec As Integer = listConventionId.IndexOf(objConvSec.Idconvention)

                                If (indexConvsec = -1) Then
                                    userConventionSecurityList.Add(New ConventionSecurity(objConvSec.Idconvention, String.Empty))
                                    listConventionId.Add(objConvSec.Idconvention)
                                    indexConvsec = listConventionId.Count - 1
                                End If
                                userConventionSecurityList(indexConvsec).IsGrant = True
                                userConventionSecurityList(indexConvsec).IsGrantAdmin = objConvSec.IsGrantAdmin

                                Dim convSecFld(1) As Long
                                convSecFld(0) = objGroupe.Id
                                convSecFld(1) = objConvSec.Idconvention
                                listConventionSecurity.Add(convSecFld)

                            End If
                        Next
                    End If
                Else
                    ' With convention security off, each group is treated as granting every
                    ' convention. Every group/convention pair is recorded for the default-unit
                    ' pass, while userConventionSecurityList stays empty.
                    Dim listConvention As SortableBindingList(Of Convention)
                    listConvention = Convention.ObtenirConventionList(objSession)
                    For Each objConv As Convention In listConvention
                        Dim convSecFld(1) As Long
                        convSecFld(0) = objGroupe.Id
                        convSecFld(1) = objConv.ID

                        listConventionSecurity.Add(convSecFld)

                    Next
                End If

                ' Builds the union of menu-profile ids across groups; an id already present is not
                ' added twice.
                profileSecuriteList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetProfileSecuriteForGroup(objGroupe.Id)
                If profileSecuriteList.Count > 0 Then
                    For Each objProfSec As ProfileSecurite In profileSecuriteList
                        If listProfileSecurite.IndexOf(objProfSec.ID) = -1 Then
                            listProfileSecurite.Add(objProfSec.ID)
                        End If
                    Next
                End If

                'Transfert Groupe des Profils recherche simplifiée
                objProfileRechercheSISUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForGroup(groupeCode)

            Next

            ' The highest type wins: Administrator, then Standard, then ViewingOnly, else
            ' RestrictedViewing. If no group has a type, TypeOfUser is left unchanged.
            If newUserListTypeOfUser.Count > 0 Then
                If newUserListTypeOfUser.IndexOf(UserType.Administrator) > -1 Then
                    objProfile.TypeOfUser = UserType.Administrator
                ElseIf newUserListTypeOfUser.IndexOf(UserType.Standard) > -1 Then
                    objProfile.TypeOfUser = UserType.Standard
                ElseIf newUserListTypeOfUser.IndexOf(UserType.ViewingOnly) > -1 Then
                    objProfile.TypeOfUser = UserType.ViewingOnly
                Else
                    objProfile.TypeOfUser = UserType.RestrictedViewing

                End If

            End If

            ' When no group names a default, the profile keeps its current value, which is zero if
            ' overWriteProfileData cleared it.
            If newDefaultConfidentiality > 0 Then
                objProfile.DefaultConfidentiality = newDefaultConfidentiality
            End If


            Dim listUserTransfer As List(Of Long) = New List(Of Long)
            Dim defaultUnits As List(Of Long()) = New List(Of Long())
            Dim listUserError As List(Of Long()) = New List(Of Long())
            ' Resolves which unit is the default per convention. It runs only when some group
            ' marks a default unit and some group/convention pair exists; otherwise the IsDefault
            ' flags stay as merged above.
            If listUnitTransfer.Count > 0 AndAlso listConventionSecurity.Count > 0 Then
                Dim indexUnit As Integer = 0
                ' First pass: any unit not named as default by a group loses IsDefault. A unit
                ' that was default before is also marked RemovingAdm, which excludes it from the
                ' saved-default check below. indexUnit follows the list alignment.
                For Each uniteAdmId As Long In listUnitAdmSec
                    Dim unitIsDefault As Boolean = False
                    For Each unitTransfer As Long() In listUnitTransfer
                        If unitTransfer(1) = uniteAdmId Then
                            unitIsDefault = True
                            Exit For
                        End If
                    Next

                    If Not unitIsDefault Then
                        If uniteAdministrativeSecurityList(indexUnit).IsDefault Then
                            uniteAdministrativeSecurityList(indexUnit).State = UniteAdministrativeSecurity.States.RemovingAdm
                        End If
                        uniteAdministrativeSecurityList(indexUnit).IsDefault = False
                    End If

                    indexUnit += 1
                Next

                ' Second pass, for each group/convention pair and each matching default transfer.
                ' Example, add mode: G1 defaults unit 10 and G2 defaults unit 20, both under
                ' convention 5. Pair {G1,5} finds no default and records {5,10}, so unit 10
                ' becomes default. Pair {G2,5} finds {5,10} in defaultUnits; 10 differs from 20,
                ' so {5,20} goes into listUserError.
                For Each conventionSecurityUser As Long() In listConventionSecurity
                    For Each unitTransfer As Long() In listUnitTransfer
                        If conventionSecurityUser(0) = unitTransfer(0) AndAlso conventionSecurityUser(1) = unitTransfer(2) Then
                            indexUnit = listUnitAdmSec.IndexOf(unitTransfer(1))
                            If indexUnit <> -1 Then
                                Dim hasDefaultUser As Boolean = False
                                Dim unitDefaultUser As Long = 0
                                ' defaultUnits holds {conventionId, unitId} for defaults chosen in
                                ' this pass; the first unit chosen for a convention wins.
                                If defaultUnits.Count > 0 Then
                                    For Each defaultUser As Long() In defaultUnits
                                        If conventionSecurityUser(1) = defaultUser(0) Then
                                            hasDefaultUser = True
                                            unitDefaultUser = defaultUser(1)
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' Looks for a saved default on the same convention: a different
                                ' unit still in ExistingAdm state with IsDefault set, which means
                                ' the user already had it and a group still names it. The Exit For
                                ' below stops after the first pair whose group matches, so this
                                ' scan runs once per check.
                                If Not hasDefaultUser Then
                                    For Each conventionSecGroup As Long() In listConventionSecurity
                                        If conventionSecurityUser(0) = conventionSecGroup(0) Then
                                            For Each unitTransferOther As Long() In listUnitTransfer
                                                If unitTransferOther(2) = conventionSecurityUser(1) Then
                                                    Dim indexUnit2 As Integer = listUnitAdmSec.IndexOf(unitTransferOther(1))
                                                    If indexUnit2 <> -1 AndAlso uniteAdministrativeSecurityList(indexUnit2).State = UniteAdministrativeSecurity.States.ExistingAdm AndAlso uniteAdministrativeSecurityList(indexUnit2).IsDefault AndAlso uniteAdministrativeSecurityList(indexUnit2).Iduniteadministrative <> uniteAdministrativeSecurityList(indexUnit).Iduniteadministrative Then
                                                        hasDefaultUser = True
                                                        unitDefaultUser = uniteAdministrativeSecurityList(indexUnit2).Iduniteadministrative
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' The unit becomes the convention's default and is recorded, so
                                ' later units on the same convention are checked against it.
                                If Not hasDefaultUser Then
                                    ' If an unit admin is not present in dafault unit in other group, set default.
                                    Dim defaultFields As Long() = New Long() {conventionSecurityUser(1), uniteAdministrativeSecurityList(indexUnit).Iduniteadministrative}
                                    defaultUnits.Add(defaultFields)
                                    uniteAdministrativeSecurityList(indexUnit).IsDefault = True
                                ElseIf unitDefaultUser <> uniteAdministrativeSecurityList(indexUnit).Iduniteadministrative Then
                                    Dim errorFields As Long() = New Long() {conventionSecurityUser(1), uniteAdministrativeSecurityList(indexUnit).Iduniteadministrative}
                                    listUserError.Add(errorFields)
                                End If
                            End If
                        End If
                    Next
                Next
            End If


            ' Messages are built only when the caller supplies a list; the defaults chosen above
            ' are applied and saved either way.
            If listUnitAdmError IsNot Nothing Then
                For Each conventionSecurityUser As Long() In defaultUnits
                    Dim errorMessage As String = String.Empty
                    For Each errorFields As Long() In listUserError
                        ' Matches conflicts to the chosen default by convention id.
                        If errorFields(0) = conventionSecurityUser(0) Then
                            Dim unitCode As String = String.Empty
                            Dim oUnitAdmin As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, errorFields(1))
                            ' The code stays empty when the conflicting unit, or its convention,
                            ' is not found.
                            If oUnitAdmin IsNot Nothing AndAlso oUnitAdmin.Convention IsNot Nothing Then
                                unitCode = oUnitAdmin.Code
                            End If

                            ' The first conflict for a convention opens the message with the
                            ' convention title and the chosen default unit's code; later conflicts
                            ' only append their unit codes.
                            If String.IsNullOrEmpty(errorMessage) Then
                                Dim oUnitadmin2 As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, conventionSecurityUser(1))
                                Dim convTitle As String = String.Empty
                                Dim codeUnit As String = String.Empty
                                If oUnitadmin2 IsNot Nothing AndAlso oUnitadmin2.Convention IsNot Nothing Then
                                    Dim objConvention As Convention = Convention.GetConvention(oUnitadmin2.Convention.ID, objSession)
                                    If objConvention IsNot Nothing Then
                                        convTitle = objConvention.Titre
                                    End If
                                    codeUnit = oUnitadmin2.Code
                                End If

                                errorMessage = " : Il y a plus d'une unité administrative par défaut pour la convention """ & convTitle & """, l'unité suivante : """ & codeUnit & """ a été cochée et les autres unités disponibles sont : """ & unitCode & """"
                            Else
                                ' The check is on the quoted code, so each code, an empty one
                                ' included, appears at most once in the message.
                                If errorMessage.Contains("""" & unitCode & """") = False Then
                                    errorMessage &= ", """ & unitCode & """"
                                End If
                            End If
                        End If
                    Next
                    If Not String.IsNullOrEmpty(errorMessage) Then
                        ' Reported as {conventionId as text, message}, one entry per convention
                        ' that has at least one conflict.
                        Dim strError As String() = New String(1) {}
                        strError(0) = conventionSecurityUser(0).ToString
                        strError(1) = errorMessage
                        listUnitAdmError.Add(strError)
                    End If
                Next

            End If


            ' Writes start only after all reads and calculations, so every early return above
            ' leaves the database unchanged.
            objSession.BeginTransaction()

            Dim blnHistoEntite As Boolean = False
            ' True when the caller's history object already holds entries from earlier work.
            If Not objProfileUserHistoUtils.historiqueList Is Nothing AndAlso objProfileUserHistoUtils.historiqueList.Count > 0 Then
                blnHistoEntite = True
            End If

            Dim blnConserveHistoriqueDetaille As Boolean

            blnConserveHistoriqueDetaille = False
            ' A missing or empty setting counts as enabled, as does the exact value "TRUE"; any
            ' other value turns detailed history off.
            If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
                blnConserveHistoriqueDetaille = True
            End If

            ' When the caller's history already has entries, the profile update records into a
            ' fresh, discarded history object, so profile changes are not added to the caller's.
            If Not blnHistoEntite Then
                profileProviderDAL.UpdateProfileData(objProfile, objProfileUserHistoUtils, True, True)
            Else
                profileProviderDAL.UpdateProfileData(objProfile, New ProfileUserHistoUtils(), True, True)
            End If
            ' Saves the merged unit list, with the states set above, and the merged convention
            ' grants under the user name, recording into the caller's history object.
            UniteAdministrativeSecurity.SaveAllUniteAdmSecurity(objSession, username, uniteAdministrativeSecurityList, 0, objProfileUserHistoUtils)
            ConventionSecurity.SaveAllConventionSecurity(objSession, username, userConventionSecurityList, objProfileUserHistoUtils)

            'Boucle pour historique sélection Groupes
            If blnConserveHistoriqueDetaille = True Then
                ' The full group list is compared with the user's groups to record which groups
                ' are selected.
                Dim compGroupeList As GroupeList = TryCast(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).FetchGroupList()
                objProfileUserHistoUtils.VerificationSelectionGroupeUsager(groupeList, compGroupeList)
            End If
            Dim newProfileSecuriteList = New ProfileSecuriteList()
            Dim compProfileSecuriteList = New ProfileSecuriteList()
            If blnConserveHistoriqueDetaille = True Then
                ' The full menu-profile list is fetched only when detailed history is on and
                ' validationHisto is True; otherwise the comparison list stays empty.
                If validationHisto Then
                    compProfileSecuriteList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetAllProfileSecurite()
                End If
            End If

            ' All of the user's menu-profile links are removed and the merged set is re-added, so
            ' profiles that no group grants any more are dropped.
            ProfileSecurite.DeleteAllProfileSecurityFromUser(objMembershipUserData.Id, objSession)

            For Each profileSecuri As Long In listProfileSecurite
                ProfileSecurite.AddProfileSecuriteToUser(objMembershipUserData.Id, profileSecuri, objSession)
                If blnConserveHistoriqueDetaille = True Then
                    If validationHisto Then

                        ' Full menu-profile objects are loaded only to feed the history comparison
                        ' below.
                        Dim objProfileSecuri As ProfileSecurite = ProfileSecurite.GetProfileSecurite(profileSecuri)
                        If Not objProfileSecuri Is Nothing Then
                            newProfileSecuriteList.Add(objProfileSecuri)
                        End If
                    End If
                End If
            Next
            If blnConserveHistoriqueDetaille = True Then
                If validationHisto Then
                    objProfileUserHistoUtils.VerificationSelectionProfileMenu(objSession, compProfileSecuriteList, newProfileSecuriteList)
                    ' History is saved here only if the caller's history was empty on entry.
                    If Not blnHistoEntite Then
                        objProfileUserHistoUtils.SaveHisto(objSession, TypeEvenement.Modifier, objProfile.ID, objProfile.UserName, GEDEntiteTypes.Usager, "")
                    End If

                End If
            End If

            Dim profileRechercheUser As New ProfileRechercheSIS
            Dim compProfileRechercheUser As New ProfileRechercheSIS
            If blnConserveHistoriqueDetaille = True Then
                compProfileRechercheUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForUser(username)
            End If

            ' Replaces the user's simplified search profile with the one from the last group in
            ' the loop; the variable is overwritten for each group, and the loop ran at least once
            ' because empty group lists return early.
            ProfileRechercheSIS.DeleteProfileRechercheFromUser(objMembershipUserData.Id, objSession)
            ' An ID of zero or less means that group has no search profile, so the user is left
            ' with none.
            If objProfileRechercheSISUser.ID > 0 Then
                ProfileRechercheSIS.AddProfileRechercheToUser(objMembershipUserData.Id, objProfileRechercheSISUser.ID, objSession)
            End If

            ' Commits profile, units, conventions, menu profiles and search profile together.
            objSession.CommitTransaction()
        Catch ex As Exception
            ' Rolls back, logs and rethrows, so the caller still sees the exception.
            objSession.RollbackTransaction()
            LoggingManager.GetLogger().Error("Erreur à l'exécution de la fonction 'CopySecurityFromGroups'", ex)
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Makes the destination user a copy of the source: profile flags, unit and convention
    ''' security, menu profiles, group membership, mandataries and simplified search profile. All
    ''' reads happen before the transaction, and the method returns without writing if either
    ''' profile or membership record is missing.
    ''' </summary>
    Public Shared Sub CopySecurityFromOtherUser(ByVal userNameSource As String, ByVal userNameDest As String, ByRef objSession As DALSession)
        Try

            Dim profileProviderDAL As IProfileProviderDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileProvider"), IProfileProviderDAL)

            Dim objProfileSource As ProfileData = profileProviderDAL.GetProfile(userNameSource, True)
            If objProfileSource Is Nothing Then Return

            Dim objProfileDest As ProfileData = profileProviderDAL.GetProfile(userNameDest, True)
            If objProfileDest Is Nothing Then Return

            Dim objMembershipUserDataSource As MembershipUserData = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL).GetUser(userNameSource)
            If objMembershipUserDataSource Is Nothing Then Return

            Dim objMembershipUserDataDest As MembershipUserData = CType(GEDEntite.DALFactory.GetDAL(objSession, "MembershipProvider"), IMembershipProviderDAL).GetUser(userNameDest)
            If objMembershipUserDataDest Is Nothing Then Return

            ' Flags are assigned, not merged, so the destination loses any right the source lacks.
            objProfileDest.TypeOfUser = objProfileSource.TypeOfUser
            objProfileDest.CanExtractionArchiving = objProfileSource.CanExtractionArchiving
            ' The shared folder is copied only when the source can extract and has a name;
            ' otherwise the destination keeps its own.
            If objProfileSource.CanExtractionArchiving Then
                If Not String.IsNullOrEmpty(objProfileSource.SharedFolderName) Then objProfileDest.SharedFolderName = objProfileSource.SharedFolderName
            End If
            objProfileDest.IsExpDest = objProfileSource.IsExpDest
            objProfileDest.IsTasksGrantRead = objProfileSource.IsTasksGrantRead
            objProfileDest.IsTasksGrantAdd = objProfileSource.IsTasksGrantAdd
            objProfileDest.IsTasksGrantModify = objProfileSource.IsTasksGrantModify
            objProfileDest.IsTasksGrantDelete = objProfileSource.IsTasksGrantDelete
            objProfileDest.IsStateActiveGrant = objProfileSource.IsStateActiveGrant
            objProfileDest.IsStateSemiActiveGrant = objProfileSource.IsStateSemiActiveGrant
            objProfileDest.IsStateInactiveGrant = objProfileSource.IsStateInactiveGrant
            objProfileDest.DefaultConfidentiality = objProfileSource.DefaultConfidentiality
            objProfileDest.AdminAllRepository = objProfileSource.AdminAllRepository
            objProfileDest.ConnectToAlroToSimplified = objProfileSource.ConnectToAlroToSimplified

            ' The source's unit and convention security are read by the source name and saved
            ' unchanged under the destination name below.
            Dim unitAdmSecList As UniteAdministrativeSecurityList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(userNameSource, objSession, 0, False)
            Dim convSecList As SortableBindingList(Of ConventionSecurity) = ConventionSecurity.GetAllConventionSecurity(userNameSource, objSession)
            Dim profSecurList As ProfileSecuriteList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetProfileSecuriteForUser(userNameSource)

            Dim objProfileRechercheSISSource As ProfileRechercheSIS = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForUser(userNameSource)

            Dim profileUserDAL As IGroupeDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL)

            ' Both membership lists are read before any change, so the removal loop below sees the
            ' destination's original groups.
            Dim groupeListUserSource As List(Of String) = profileUserDAL.FetchGroupListForUser(userNameSource)
            Dim groupeListUserDest As List(Of String) = profileUserDAL.FetchGroupListForUser(userNameDest)

            'Copy mandataries
            Dim objMandataryListSource As SortableBindingList(Of Mandatary) = Mandatary.GetAllMandatary(objMembershipUserDataSource.Id, 0, objSession)
            ' Each entry's MandataryOf is repointed to the destination user's id before saving, so
            ' the saved copies refer to the destination rather than the source.
            Dim objMandataryOfListSource As SortableBindingList(Of Mandatary) = Mandatary.GetAllMandataryOf(objMembershipUserDataSource.Id, 0, objSession)
            For Each objMandataryOf As Mandatary In objMandataryOfListSource
                objMandataryOf.MandataryOf = objMembershipUserDataDest.Id
            Next

            objSession.BeginTransaction()

            Dim objProfilUserHisto = New ProfileUserHistoUtils
            Dim blnHistoEntite As Boolean = False

            blnHistoEntite = False
            ' Here the flag means detailed history is enabled by the setting, and history is
            ' always recorded into a fresh object owned by this method.
            If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
                blnHistoEntite = True
            End If
            ' The profile, units and conventions are saved before the membership and mandatary
            ' changes, all inside one transaction.
            profileProviderDAL.UpdateProfileData(objProfileDest, objProfilUserHisto, True, True)
            UniteAdministrativeSecurity.SaveAllUniteAdmSecurity(objSession, userNameDest, unitAdmSecList, 0, objProfilUserHisto)
            ConventionSecurity.SaveAllConventionSecurity(objSession, userNameDest, convSecList, objProfilUserHisto)

            Dim profileSecuriteList = New ProfileSecuriteList()
            Dim compProfileSecuriteList As ProfileSecuriteList = New ProfileSecuriteList()

            If blnHistoEntite = True Then
                compProfileSecuriteList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetAllProfileSecurite()
            End If

            ' Replaces the destination's menu profiles with exactly the source's.
            ProfileSecurite.DeleteAllProfileSecurityFromUser(objMembershipUserDataDest.Id, objSession)

            For Each profSecur As ProfileSecurite In profSecurList
                ProfileSecurite.AddProfileSecuriteToUser(objMembershipUserDataDest.Id, profSecur.ID, objSession)

                If blnHistoEntite = True Then

                    Dim objProfileSecuri As ProfileSecurite = ProfileSecurite.GetProfileSecurite(profSecur.ID)
                    If Not objProfileSecuri Is Nothing Then
                        profileSecuriteList.Add(objProfileSecuri)
                    End If
                End If
            Next


            'suppression
            For Each groupCode As String In groupeListUserDest
                ' Removes the destination from every group it was in; the loop below then adds the
                ' source's groups, so membership ends identical to the source's.
                profileUserDAL.RemoveUserFromGroup(userNameDest, groupCode)

            Next

            'ajout groupe
            Dim groupeList As New GroupeList()
            ' Group objects are loaded only for history; assignment uses the group code alone.
            For Each groupCode As String In groupeListUserSource

                If blnHistoEntite = True Then

                    Dim objGroupe As Groupe = Groupe.GetGroup(groupCode, objSession)
                    If Not objGroupe Is Nothing Then
                        groupeList.Add(objGroupe)
                    End If
                End If
                profileUserDAL.AssignUserToGroup(userNameDest, groupCode)

            Next

            If blnHistoEntite = True Then
                Dim compGroupeList As GroupeList = TryCast(GEDEntite.DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL).FetchGroupList()
                objProfilUserHisto.VerificationSelectionGroupeUsager(groupeList, compGroupeList)
            End If

            ' Saves the source's mandatary lists under the destination's id into the same
            ' transaction.
            Mandatary.SaveAllMandatary(objSession, objMembershipUserDataDest.Id, 0, objMandataryListSource, objProfilUserHisto)
            Mandatary.SaveAllMyMandataries(objSession, objMembershipUserDataDest.Id, 0, objMandataryOfListSource, objProfilUserHisto)

            If blnHistoEntite = True Then
                objProfilUserHisto.VerificationSelectionProfileMenu(objSession, compProfileSecuriteList, profileSecuriteList)
                ' Unlike the group-merge method, history is saved whenever detailed history is
                ' enabled.
                objProfilUserHisto.SaveHisto(objSession, TypeEvenement.Modifier, objProfileDest.ID, objProfileDest.UserName, GEDEntiteTypes.Usager, "")

            End If

            Dim profileRechercheUserSource As New ProfileRechercheSIS
            Dim compProfileRechercheUser As New ProfileRechercheSIS

            If blnHistoEntite = True Then
                compProfileRechercheUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForUser(userNameDest)
            End If

            ' Replaces the destination's search profile with the source's, or leaves none when the
            ' source's ID is zero or less.
            ProfileRechercheSIS.DeleteProfileRechercheFromUser(objMembershipUserDataDest.Id, objSession)
            If objProfileRechercheSISSource.ID > 0 Then
                ProfileRechercheSIS.AddProfileRechercheToUser(objMembershipUserDataDest.Id, objProfileRechercheSISSource.ID, objSession)
            End If

            ' Commits every change above together.
            objSession.CommitTransaction()
        Catch ex As Exception
            ' Rolls back, logs and rethrows so the caller sees the failure.
            objSession.RollbackTransaction()
            LoggingManager.GetLogger().Error("Erreur à l'exécution de la fonction 'CopySecurityFromOtherUser'", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies one group's settings onto another: flags, unit and convention security, menu profiles
    ''' and simplified search profile. Members and mandataries are not touched. Reads happen before
    ''' the transaction, and the group names are used to load both groups.
    ''' </summary>
    Public Shared Sub CopySecurityFromOtherGroup(ByVal groupNameSource As String, ByVal groupNameDest As String, ByRef objSession As DALSession)
        Dim unitAdmSecList As New UniteAdministrativeSecurityList
        Dim convSecList As New SortableBindingList(Of ConventionSecurity)
        Dim profSecurList As New ProfileSecuriteList()
        Dim objGroupSourceData As Groupe = Nothing
        Dim objGroupeDestData As Groupe = Nothing
        Dim objProfileRechercheSISDATA As ProfileRechercheSIS = Nothing
        Try
            objGroupSourceData = Groupe.GetGroup(groupNameSource, objSession)
            objGroupeDestData = Groupe.GetGroup(groupNameDest, objSession)

            ' Flags are assigned, not merged, so the destination group ends with exactly the
            ' source group's values.
            objGroupeDestData.TypeOfUser = objGroupSourceData.TypeOfUser
            objGroupeDestData.CanExtractionArchiving = objGroupSourceData.CanExtractionArchiving
            ' The shared folder is copied only when the source allows extraction and has a name;
            ' otherwise the destination keeps its own.
            If objGroupSourceData.CanExtractionArchiving Then
                If Not String.IsNullOrEmpty(objGroupSourceData.SharedFolderName) Then objGroupeDestData.SharedFolderName = objGroupSourceData.SharedFolderName
            End If


            objGroupeDestData.IsExpDest = objGroupSourceData.IsExpDest
            objGroupeDestData.IsTasksGrantRead = objGroupSourceData.IsTasksGrantRead
            objGroupeDestData.IsTasksGrantAdd = objGroupSourceData.IsTasksGrantAdd
            objGroupeDestData.IsTasksGrantModify = objGroupSourceData.IsTasksGrantModify
            objGroupeDestData.IsTasksGrantDelete = objGroupSourceData.IsTasksGrantDelete
            objGroupeDestData.IsStateActiveGrant = objGroupSourceData.IsStateActiveGrant
            objGroupeDestData.IsStateSemiActiveGrant = objGroupSourceData.IsStateSemiActiveGrant
            objGroupeDestData.IsStateInactiveGrant = objGroupSourceData.IsStateInactiveGrant
            objGroupeDestData.DefaultConfidentiality = objGroupSourceData.DefaultConfidentiality


            objGroupeDestData.AdminAllRepository = objGroupSourceData.AdminAllRepository

            objGroupeDestData.ConnectToAlroToSimplified = objGroupSourceData.ConnectToAlroToSimplified

            ' Unit and convention security are read by the source group's id and saved under the
            ' destination's id below.
            unitAdmSecList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(objGroupSourceData.Id, objSession, 0, False)

            convSecList = ConventionSecurity.GetAllConventionSecurity(objGroupSourceData.Id, objSession)
            profSecurList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetProfileSecuriteForGroup(objGroupSourceData.Id)

            objProfileRechercheSISDATA = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForGroup(groupNameSource)

            ' Every read above completes before this point, so a failure while reading writes
            ' nothing.
            objSession.BeginTransaction()

            Dim objProfilUserHisto = New ProfileUserHistoUtils
            Dim blnHistoEntite As Boolean = False

            blnHistoEntite = False
            If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
                blnHistoEntite = True
            End If

            ' Saves the destination group's flags, recording into this method's own history
            ' object.
            objGroupeDestData.Save(objSession, objProfilUserHisto, True, True)
            UniteAdministrativeSecurity.SaveAllUniteAdmSecurity(objSession, objGroupeDestData.Id, unitAdmSecList, 0, objProfilUserHisto)
            ConventionSecurity.SaveAllConventionSecurity(objSession, objGroupeDestData.Id, convSecList, objProfilUserHisto)


            Dim profileSecuriteList = New ProfileSecuriteList()
            Dim compProfileSecuriteList As ProfileSecuriteList = New ProfileSecuriteList()
            If blnHistoEntite = True Then
                compProfileSecuriteList = CType(GEDEntite.DALFactory.GetDAL(objSession, "RoleProvider"), IRoleProviderDAL).GetAllProfileSecurite()
            End If

            ' Replaces the destination group's menu profiles with exactly the source's.
            ProfileSecurite.DeleteAllProfileSecurityFromGroup(objGroupeDestData.Id, objSession)
            For Each profSecuri As ProfileSecurite In profSecurList
                ProfileSecurite.AddProfileSecuriteToGroup(objGroupeDestData.Id, profSecuri.ID, objSession)
                If blnHistoEntite = True Then

                    Dim objProfileSecuri As ProfileSecurite = ProfileSecurite.GetProfileSecurite(profSecuri.ID)
                    If Not objProfileSecuri Is Nothing Then
                        profileSecuriteList.Add(objProfileSecuri)
                    End If
                End If
            Next

            If blnHistoEntite = True Then
                objProfilUserHisto.VerificationSelectionProfileMenu(objSession, compProfileSecuriteList, profileSecuriteList)
                ' Recorded against the destination group's id and name as a group-type entity.
                objProfilUserHisto.SaveHisto(objSession, TypeEvenement.Modifier, objGroupeDestData.Id, objGroupeDestData.Nom, GEDEntiteTypes.GroupeUsager, "")
            End If


            Dim profileRechercheGroupDest As New ProfileRechercheSIS
            Dim compProfileRechercheUser As New ProfileRechercheSIS

            If blnHistoEntite = True Then
                compProfileRechercheUser = CType(GEDEntite.DALFactory.GetDAL(objSession, "ProfileRechercheSimplifiee"), IProfileRechercheSimplifieeDAL).GetProfileRechercheForUser(groupNameDest)
            End If

            ' Replaces the destination group's search profile with the source's; none remains when
            ' the source's ID is zero or less.
            ProfileRechercheSIS.DeleteProfileRechercheFromGroup(objGroupeDestData.Id, objSession)
            If objProfileRechercheSISDATA.ID > 0 Then
                ProfileRechercheSIS.AddProfileRechercheToGroup(objGroupeDestData.Id, objProfileRechercheSISDATA.ID, objSession)
            End If

            ' Commits all changes to the destination group together.
            objSession.CommitTransaction()

        Catch ex As Exception
            objSession.RollbackTransaction()
            LoggingManager.GetLogger().Error("Erreur à l'exécution de la fonction 'CopySecurityFromOtherGroup'", ex)
            Throw
        End Try
    End Sub
End Class
