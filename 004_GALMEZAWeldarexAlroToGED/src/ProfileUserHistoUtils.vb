' Builds an in-memory audit trail of changes to user accounts, profiles, job functions,
' administrative-unit permissions, groups, mandataries, delegates and convention rights, then
' saves it under a logged event. Each builder method compares old and new data, or reads the
' current stored state through the DAL, and appends History entries to the shared historiqueList.
' Each entry carries a category from History.HistoryColumnName, a ColumnTitle and a ColumnValue,
' mostly taken from localized resource labels. Builders that read stored state have to run before
' the new data is persisted, or they find nothing to compare. A caller runs one or more builders
' on the same instance, then calls one of the SaveHisto methods (or SaveHistoFonction), which
' stamp every collected entry with a single event id and save it.
Imports System.Web.Security
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' One instance collects entries across any number of builder calls, in call order. No method here
''' clears historiqueList, so a new batch needs a new instance or the property reset to Nothing.
''' </summary>
Public Class ProfileUserHistoUtils


#Region "Variable membre"

    ''' <summary>
    ''' Stays Nothing until the first builder runs. Most builders create it lazily, and the first
    ''' SaveHisto overload checks for Nothing, so an instance with no recorded changes saves
    ''' nothing.
    ''' </summary>
    Private m_historiqueList As HistoryList = Nothing

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Public so a caller can read the collected entries or hand in an existing list. Assigning a
    ''' list that is shared with another instance makes both instances append to the same batch.
    ''' </summary>
    Public Property historiqueList() As HistoryList
        Get
            Return m_historiqueList
        End Get
        Set(ByVal Value As HistoryList)
            m_historiqueList = Value
        End Set
    End Property

#End Region

#Region "Methode"

    ''' <summary>
    ''' Compares two membership users. Email and comment are logged only when they differ, with the
    ''' new value. The approval flag is logged on every call as a yes or no label, so one call adds
    ''' one to three entries.
    ''' </summary>
    Public Sub ValiderModificationsUsager(ByVal oldUsager As MembershipUser, ByVal newUsager As MembershipUser)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As New History()

        ' VB string comparison treats Nothing and an empty string as equal. An email going from
        ' Nothing to "" therefore adds no entry, and only a real text change does.
        If oldUsager.Email <> newUsager.Email Then
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            ' When the emails differ, the new email must not be Nothing, because calling ToString
            ' on Nothing throws before the entry is added.
            objHisto.ColumnValue = newUsager.Email.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Email
            historiqueList.Add(objHisto)
        End If

        ' A new History is created before each check because the previous instance may already be
        ' in the list, and changing its fields would rewrite that earlier entry.
        objHisto = New History()
        If oldUsager.Comment <> newUsager.Comment Then
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = newUsager.Comment.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Commentaire
            historiqueList.Add(objHisto)
        End If

        ' The approval entry is added with no comparison, so a call where nothing changed still
        ' adds this one entry.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If newUsager.IsApproved Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EstApprouve
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Logs the state of a new membership user with no comparison: email, comment and approval,
    ''' always in that order, so every call adds exactly three entries.
    ''' </summary>
    Public Sub CreationUsager(ByVal newUsager As MembershipUser)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As New History()

        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = newUsager.Email.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Email
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        ' Comment is written through ToString, so the new user's comment must be set. A Nothing
        ' comment throws here, after the email entry has already been added to the list.
        objHisto.ColumnValue = newUsager.Comment.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Commentaire
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If newUsager.IsApproved Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If

        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EstApprouve
        historiqueList.Add(objHisto)

    End Sub

    ''' <summary>
    ''' Reads the stored profile and compares it with profileUsager, so this must run before the
    ''' new profile is written. After the write, both sides are equal and only the entries
    ''' logged on every call remain. Text fields are logged only when they differ. Flags such as
    ''' IsSystemUser, CanExtractionArchiving, NoSynchroSecurGrp, AdminAllRepository and
    ''' ConnectToAlroToSimplified, and the language, are logged on every call.
    ''' </summary>
    Public Sub ValiderModificationsProfile(ByVal objSession As DALSession, ByVal profileDAL As IProfileProviderDAL, ByVal profileUsager As ProfileData, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        ' Loads the stored profile by user name through the given DAL. This call must come before
        ' the new profile is saved, or old and new are the same. If no profile comes back, the
        ' first comparison below throws.
        Dim oldProfileUsager As ProfileData = profileDAL.GetProfile(profileUsager.UserName, True)

        Dim objHisto As New History()
        ' From here on, each text field is compared with VB string semantics: Nothing equals "",
        ' and a change adds one entry that holds the new value.
        If profileUsager.Nom <> oldProfileUsager.Nom Then
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.Nom.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Nom
            historiqueList.Add(objHisto)
        End If

        If profileUsager.Poste <> oldProfileUsager.Poste Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.Poste.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Poste
            historiqueList.Add(objHisto)
        End If


        If profileUsager.Prenom <> oldProfileUsager.Prenom Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.Prenom.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Prenom
            historiqueList.Add(objHisto)
        End If

        If profileUsager.Telephone <> oldProfileUsager.Telephone Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.Telephone.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Telephone
            historiqueList.Add(objHisto)
        End If

        ' The comparison uses the TypeOfUser values, but the entry shows TypeOfUserDescription so
        ' that the history reads as text rather than a number.
        If profileUsager.TypeOfUser <> oldProfileUsager.TypeOfUser Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.TypeOfUserDescription.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TypeOfUser
            historiqueList.Add(objHisto)
        End If

        ' IsSystemUser is logged on every call, whether or not it changed, as the yes or no
        ' resource label.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.IsSystemUser Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon

        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IsSystemUser
        historiqueList.Add(objHisto)

        ' The optional state and task security entries go into the list between the system-user
        ' flag and the language, which fixes their position in the saved trail.
        If verificationSecuriteEtat Then
            VerificationSelectionSecuriteEtatUsager(profileUsager)
        End If

        If verificationSecuriteTache Then
            VerificationSelectionSecuriteTacheUsager(profileUsager)
        End If

        ' The language is logged on every call through Langage.ToString(), with no comparison with
        ' the stored profile.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Langage.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Langue
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.CanExtractionArchiving Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ExtractionArchivage
        historiqueList.Add(objHisto)


        If profileUsager.SharedFolderName <> oldProfileUsager.SharedFolderName Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.SharedFolderName.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.SharedFolderName
            historiqueList.Add(objHisto)
        End If

        ' The confidentiality entry is added whenever the id changed, even when no description can
        ' be shown.
        If profileUsager.DefaultConfidentiality <> oldProfileUsager.DefaultConfidentiality Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            ' Only positive ids are looked up. For a change such as 3 to 0, or an id with no
            ' matching record, the entry is added with its title and with ColumnValue left unset.
            If profileUsager.DefaultConfidentiality > 0 Then
                Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, profileUsager.DefaultConfidentiality)
                If Not objConfidentiality Is Nothing Then
                    objHisto.ColumnValue = objConfidentiality.LevelDescription.ToString()
                End If
            End If
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.NiveauConfidentialite
            historiqueList.Add(objHisto)
        End If


        If profileUsager.BrancheLDAP <> oldProfileUsager.BrancheLDAP Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.BrancheLDAP.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.BrancheLDAP
            historiqueList.Add(objHisto)
        End If


        If profileUsager.DomainPathAD <> oldProfileUsager.DomainPathAD Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.DomainPathAD.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.DomainPathAD
            historiqueList.Add(objHisto)
        End If

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.NoSynchroSecurGrp Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.NoSynchroSecurGrp
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.AdminAllRepository Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.AdminAllRepository
        historiqueList.Add(objHisto)

        ' The IMAP and Google settings below are logged only when they differ from the stored
        ' profile. This differs from the yes/no flags around them, which are logged on every call.
        If (profileUsager.IMAPServer <> oldProfileUsager.IMAPServer) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.IMAPServer.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPServer
            historiqueList.Add(objHisto)
        End If

        ' The port is compared by value and written with ToString, so a change from 143 to 993 is
        ' logged as "993".
        If (profileUsager.IMAPPort <> oldProfileUsager.IMAPPort) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.IMAPPort.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPPort
            historiqueList.Add(objHisto)
        End If

        ' Unlike IsSystemUser or CanExtractionArchiving, the SSL flag is logged only on change,
        ' and it is shown as the yes or no label.
        If (profileUsager.IMAPSSLEnabled <> oldProfileUsager.IMAPSSLEnabled) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            If (profileUsager.IMAPSSLEnabled) Then
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
            Else
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
            End If
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPSSLEnabled
            historiqueList.Add(objHisto)
        End If

        If (profileUsager.IMAPUserName <> oldProfileUsager.IMAPUserName) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.IMAPUserName.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPUserName
            historiqueList.Add(objHisto)
        End If

        ' A changed password is recorded as a fixed mask, so the history shows that it changed but
        ' never holds the password text.
        If (profileUsager.IMAPPassword <> oldProfileUsager.IMAPPassword) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = "********"
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPPassword
            historiqueList.Add(objHisto)
        End If

        If (profileUsager.IMAPAuthenticateMode <> oldProfileUsager.IMAPAuthenticateMode) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.IMAPAuthenticateMode.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IMAPAuthenticateMode
            historiqueList.Add(objHisto)
        End If

        If (profileUsager.IsGMailLinkEnabled <> oldProfileUsager.IsGMailLinkEnabled) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            If (profileUsager.IsGMailLinkEnabled) Then
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
            Else
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
            End If
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IsGMailLinkEnabled
            historiqueList.Add(objHisto)
        End If

        If (profileUsager.IsGoogleDriveLinkEnabled <> oldProfileUsager.IsGoogleDriveLinkEnabled) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            If (profileUsager.IsGoogleDriveLinkEnabled) Then
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
            Else
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
            End If
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IsGoogleDriveLinkEnabled
            historiqueList.Add(objHisto)
        End If

        If (profileUsager.GoogleAccountUserName <> oldProfileUsager.GoogleAccountUserName) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = profileUsager.GoogleAccountUserName.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.GoogleAccountUserName
            historiqueList.Add(objHisto)
        End If

        ' The Google account password follows the same rule as the IMAP password: a change is
        ' recorded as the mask only.
        If (profileUsager.GoogleAccountPassword <> oldProfileUsager.GoogleAccountPassword) Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
            objHisto.ColumnValue = "********"
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.GoogleAccountPassword
            historiqueList.Add(objHisto)
        End If

        ' ConnectToAlroToSimplified is logged on every call and closes the profile entries.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.ConnectToAlroToSimplified Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ConnectAlroToSimplified
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Logs a newly created profile by writing every field with no comparison. It covers the same
    ''' fields as ValiderModificationsProfile in the same order, but has no IMAP or Google entries.
    ''' Every text field is read with ToString, so each one must be non-Nothing.
    ''' </summary>
    Public Sub CreationProfilUsager(ByVal objSession As DALSession, ByVal profileUsager As ProfileData, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Nom.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Nom
        historiqueList.Add(objHisto)


        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Poste.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Poste
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Prenom.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Prenom
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Telephone.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Telephone
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.TypeOfUserDescription.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TypeOfUser
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.IsSystemUser Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon

        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.IsSystemUser
        historiqueList.Add(objHisto)

        ' Same position as in the modification path: the state and task security entries fall
        ' between IsSystemUser and the language.
        If verificationSecuriteEtat Then
            VerificationSelectionSecuriteEtatUsager(profileUsager)
        End If

        If verificationSecuriteTache Then
            VerificationSelectionSecuriteTacheUsager(profileUsager)
        End If

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.Langage.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Langue
        historiqueList.Add(objHisto)


        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.CanExtractionArchiving Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ExtractionArchivage
        historiqueList.Add(objHisto)


        ' The shared folder name is always logged here, even when it is empty, because there is
        ' nothing to compare it with.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.SharedFolderName.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.SharedFolderName
        historiqueList.Add(objHisto)


        ' The confidentiality entry is always added. For an id of 0 or below, or an id the lookup
        ' does not find, it holds only its title.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.DefaultConfidentiality > 0 Then
            Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, profileUsager.DefaultConfidentiality)
            If Not objConfidentiality Is Nothing Then
                objHisto.ColumnValue = objConfidentiality.LevelDescription.ToString()
            End If
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.NiveauConfidentialite
        historiqueList.Add(objHisto)


        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.BrancheLDAP.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.BrancheLDAP
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        objHisto.ColumnValue = profileUsager.DomainPathAD.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.DomainPathAD
        historiqueList.Add(objHisto)


        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.NoSynchroSecurGrp Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.NoSynchroSecurGrp
        historiqueList.Add(objHisto)


        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.AdminAllRepository Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.AdminAllRepository
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileUsager
        If profileUsager.ConnectToAlroToSimplified Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ConnectAlroToSimplified
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Reconciles two lists of user functions by Id. An old function missing from the new list is
    ''' logged as deleted. A function in both lists gets one entry that summarises the changed
    ''' fields. A function only in the new list is logged as created. Deletions and changes come
    ''' first in the list, then creations.
    ''' </summary>
    Public Sub VerificationModificationListFonctionUsager(ByVal objSession As DALSession, ByVal oldUsagerFonctionsList As UsagerFonctionsList, ByVal newUsagerFonctionList As UsagerFonctionsList)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        ' The ids are collected in the same order as newUsagerFonctionList, so an index returned
        ' by IndexOf can be used directly on that list.
        Dim listId As New Generic.List(Of Int64)
        For Each objUsagerFonctions As UsagerFonctions In newUsagerFonctionList
            listId.Add(objUsagerFonctions.Id)
        Next

        For Each oldUsagerFonctions As UsagerFonctions In oldUsagerFonctionsList

            ' IndexOf is a linear scan, so the matching is O(old × new). If an id appears twice,
            ' only its first position in the new list is used.
            Dim index As Integer = listId.IndexOf(oldUsagerFonctions.Id)
            Dim changeValue As String = String.Empty
            ' A missing id goes to SuppressionFonctionUsager. That method reads the stored record,
            ' so it must run before the deletion is persisted. changeValue stays empty on this
            ' path, so no modification entry follows.
            If index = -1 Then
                SuppressionFonctionUsager(objSession, oldUsagerFonctions)
            Else
                ' A title change only adds a fixed label. The new title appears as the entry's
                ' ColumnTitle, and the old title is not recorded.
                If oldUsagerFonctions.TitreFonction <> newUsagerFonctionList(index).TitreFonction Then
                    If String.IsNullOrEmpty(changeValue) Then
                        changeValue = My.Resources.ProfileUserHistoUtils.TitreFonctionModif
                    Else
                        changeValue += ", " & My.Resources.ProfileUserHistoUtils.TitreFonctionModif
                    End If
                End If

                ' Each changed field is added after ", " when changeValue already holds text. An
                ' email change followed by a unit change gives "[email label][new email], [unit
                ' label][unit code]".
                If oldUsagerFonctions.Email <> newUsagerFonctionList(index).Email Then
                    If String.IsNullOrEmpty(changeValue) Then
                        changeValue = My.Resources.ProfileUserHistoUtils.CourrielFonction & newUsagerFonctionList(index).Email
                    Else
                        changeValue += ", " & My.Resources.ProfileUserHistoUtils.CourrielFonction & newUsagerFonctionList(index).Email
                    End If
                End If

                ' The inactive date is compared first, and then only a real new date is written.
                If oldUsagerFonctions.InactiveDate <> newUsagerFonctionList(index).InactiveDate Then
                    If String.IsNullOrEmpty(changeValue) Then
                        ' DateTime.MinValue counts as no date. Clearing an inactive date (old date
                        ' to MinValue) adds nothing to the summary, and when nothing else changed
                        ' no entry is produced.
                        If newUsagerFonctionList(index).InactiveDate > DateTime.MinValue Then
                            changeValue = My.Resources.ProfileUserHistoUtils.InactiveDate & newUsagerFonctionList(index).InactiveDate.ToString()
                        End If
                    Else
                        If newUsagerFonctionList(index).InactiveDate > DateTime.MinValue Then
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.InactiveDate & newUsagerFonctionList(index).InactiveDate.ToString()
                        End If
                    End If
                End If

                ' The new unit is looked up by id so that its code can be shown. If the lookup
                ' returns Nothing, the unit change is left out of the summary.
                If oldUsagerFonctions.IDUniteAdministrative <> newUsagerFonctionList(index).IDUniteAdministrative Then
                    If String.IsNullOrEmpty(changeValue) Then
                        Dim objUniteAdm As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, newUsagerFonctionList(index).IDUniteAdministrative)
                        If Not objUniteAdm Is Nothing Then
                            changeValue = My.Resources.ProfileUserHistoUtils.IDUniteAdministrativeFonction & objUniteAdm.Code
                        End If
                    Else
                        Dim objUniteAdm As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, newUsagerFonctionList(index).IDUniteAdministrative)
                        If Not objUniteAdm Is Nothing Then
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.IDUniteAdministrativeFonction & objUniteAdm.Code
                        End If
                    End If
                End If
            End If

            ' An entry is added only when at least one field produced text. That only happens when
            ' index is a valid position, so reading newUsagerFonctionList(index) here is safe.
            If Not String.IsNullOrEmpty(changeValue) Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationFonctionUsager
                objHisto.ColumnValue = changeValue
                objHisto.ColumnTitle = newUsagerFonctionList(index).TitreFonction
                historiqueList.Add(objHisto)
            End If


        Next

        ' A second pass builds the set of old ids so that functions present only in the new list
        ' can be found and logged as additions.
        Dim listIdOldFonctionUsager As New Generic.List(Of Int64)
        For Each objUsagerFonctions As UsagerFonctions In oldUsagerFonctionsList
            listIdOldFonctionUsager.Add(objUsagerFonctions.Id)
        Next

        For Each newUsagerFonction As UsagerFonctions In newUsagerFonctionList
            If listIdOldFonctionUsager.IndexOf(newUsagerFonction.Id) = -1 Then
                CreationFonctionUsager(objSession, newUsagerFonction)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Logs a newly assigned function as one entry. The summary lists the email if it is non-empty,
    ''' the inactive date if it is above DateTime.MinValue, and the unit code if the unit lookup
    ''' succeeds, joined by ", ".
    ''' </summary>
    Public Sub CreationFonctionUsager(ByVal objSession As DALSession, ByVal FonctionUsager As UsagerFonctions)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If


        Dim changeValue As String = String.Empty
        If String.IsNullOrEmpty(changeValue) Then
            If Not String.IsNullOrEmpty(FonctionUsager.Email) Then
                changeValue = My.Resources.ProfileUserHistoUtils.CourrielFonction & FonctionUsager.Email
            End If
        Else
            If Not String.IsNullOrEmpty(FonctionUsager.Email) Then
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.CourrielFonction & FonctionUsager.Email
            End If
        End If

        ' Same MinValue rule as in the modification path: a function with no inactive date
        ' contributes no date text.
        If String.IsNullOrEmpty(changeValue) Then
            If FonctionUsager.InactiveDate > DateTime.MinValue Then
                changeValue = My.Resources.ProfileUserHistoUtils.InactiveDate & FonctionUsager.InactiveDate.ToString()
            End If
        Else
            If FonctionUsager.InactiveDate > DateTime.MinValue Then
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.InactiveDate & FonctionUsager.InactiveDate.ToString()
            End If
        End If

        ' The unit is always looked up, with no check on the id. A missing unit adds nothing.
        If String.IsNullOrEmpty(changeValue) Then
            Dim objUniteAdm As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, FonctionUsager.IDUniteAdministrative)
            If Not objUniteAdm Is Nothing Then
                changeValue = My.Resources.ProfileUserHistoUtils.IDUniteAdministrativeFonction & objUniteAdm.Code
            End If
        Else
            Dim objUniteAdm As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, FonctionUsager.IDUniteAdministrative)
            If Not objUniteAdm Is Nothing Then
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.IDUniteAdministrativeFonction & objUniteAdm.Code
            End If
        End If

        ' When no part produced text, for example no email, no date and no unit found, the
        ' creation is not logged at all.
        If Not String.IsNullOrEmpty(changeValue) Then
            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationFonctionUsager
            ' The add label goes first. For example, a function with only a unit gives "[add
            ' label], [unit label][code]".
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.FonctionAjout & ", " & changeValue
            objHisto.ColumnTitle = FonctionUsager.TitreFonction
            historiqueList.Add(objHisto)
        End If


    End Sub

    ''' <summary>
    ''' Logs a removed function. The title shown is the one read back from storage by id, so this
    ''' must run before the row is deleted. If the fetch returns Nothing, the entry is still added,
    ''' with ColumnValue unset.
    ''' </summary>
    Public Sub SuppressionFonctionUsager(ByVal objSession As DALSession, ByVal FonctionUsager As UsagerFonctions)
        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationFonctionUsager
        Dim objFonctionUsager As UsagerFonctions = UsagerFonctions.FetchUsagerFonction(FonctionUsager.Id, objSession)
        If Not objFonctionUsager Is Nothing Then
            objHisto.ColumnValue = objFonctionUsager.TitreFonction
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreFonctionSuppression
        historiqueList.Add(objHisto)

    End Sub

    ''' <summary>
    ''' Compares a new permission list for administrative units with the one currently stored. The
    ''' stored list is loaded per user when idGroup is 0, and per group otherwise. Removed units,
    ''' units with new grants, and newly added units each get one entry. The loading must happen
    ''' before the new permissions are saved.
    ''' </summary>
    Public Sub VerificationModificationUnitAdm(ByVal objSession As DALSession, ByVal newUniteAdmSecurityList As UniteAdministrativeSecurityList, ByVal userName As String, ByVal idConvention As Int64, ByVal idGroup As Int64)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim oldUnitAdmList As UniteAdministrativeSecurityList
        ' An idGroup of 0 selects the user overload keyed by userName. Any other value selects the
        ' group overload, so only one of userName or idGroup matters on each call.
        If idGroup = 0 Then
            oldUnitAdmList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(userName, objSession, idConvention, False)
        Else
            oldUnitAdmList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(idGroup, objSession, idConvention, False)
        End If

        ' The unit ids of the new list are kept in list order, so that an IndexOf result can index
        ' newUniteAdmSecurityList directly.
        Dim listIdUnitAdm As New Generic.List(Of Int64)
        For Each uniteAdmSecurity As UniteAdministrativeSecurity In newUniteAdmSecurityList
            listIdUnitAdm.Add(uniteAdmSecurity.Iduniteadministrative)
        Next

        Dim changeValue As String = String.Empty
        For Each oldUnitAdmSecurity As UniteAdministrativeSecurity In oldUnitAdmList
            Dim index As Integer = listIdUnitAdm.IndexOf(oldUnitAdmSecurity.Iduniteadministrative)

            ' changeValue is reset for each stored row, so every unit gets its own summary.
            changeValue = String.Empty
            ' A unit that is stored but missing from the new list is logged as removed. Its
            ' ColumnTitle is the unit code, and ColumnValue holds the removal label.
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteUnitAdm
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SuppressionUnitAdm
                Dim oldUnitAdm As New UniteAdministrative()
                ' When the stored row has no code, the code comes from a lookup by unit id, and
                ' that lookup must find the unit for Code to be read.
                If String.IsNullOrEmpty(oldUnitAdmSecurity.CodeUnitAdm) Then
                    oldUnitAdm = UniteAdministrative.GetUniteAdministrative(objSession, oldUnitAdmSecurity.Iduniteadministrative)
                    objHisto.ColumnTitle = oldUnitAdm.Code
                Else
                    objHisto.ColumnTitle = oldUnitAdmSecurity.CodeUnitAdm.ToString()
                End If

                historiqueList.Add(objHisto)
            Else

                ' Only grants that switch to "O" (any case, through ToUpper) are described. A
                ' revoke such as "O" to "N" adds no text, so a unit whose grants were only removed
                ' produces no entry.
                If oldUnitAdmSecurity.GrantRead <> newUniteAdmSecurityList(index).GrantRead Then
                    If newUniteAdmSecurityList(index).GrantRead.ToUpper = "O" Then
                        If String.IsNullOrEmpty(changeValue) Then
                            changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationLecture.ToString()
                        End If
                    End If
                End If

                ' Each later grant is joined with ", ". A row gaining add and delete gives "[add
                ' label], [delete label]".
                If oldUnitAdmSecurity.GrantAdd <> newUniteAdmSecurityList(index).GrantAdd Then
                    If newUniteAdmSecurityList(index).GrantAdd.ToUpper = "O" Then
                        If String.IsNullOrEmpty(changeValue) Then
                            changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationAjout.ToString()
                        Else
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationAjout.ToString()
                        End If
                    End If
                End If

                If oldUnitAdmSecurity.GrantModify <> newUniteAdmSecurityList(index).GrantModify Then
                    If newUniteAdmSecurityList(index).GrantModify.ToUpper = "O" Then
                        If String.IsNullOrEmpty(changeValue) Then
                            changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationModification.ToString()
                        Else
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationModification.ToString()
                        End If
                    End If
                End If

                If oldUnitAdmSecurity.GrantDelete <> newUniteAdmSecurityList(index).GrantDelete Then
                    If newUniteAdmSecurityList(index).GrantDelete.ToUpper = "O" Then
                        If String.IsNullOrEmpty(changeValue) Then
                            changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationSuppression.ToString()
                        Else
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationSuppression.ToString()
                        End If
                    End If
                End If

                If oldUnitAdmSecurity.Default_ <> newUniteAdmSecurityList(index).Default_ Then
                    If newUniteAdmSecurityList(index).Default_.ToUpper = "O" Then
                        If String.IsNullOrEmpty(changeValue) Then
                            changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmDefaut.ToString()
                        Else
                            changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmDefaut.ToString()
                        End If
                    End If
                End If

                ' A confidentiality change is described only when the new id is positive and the
                ' lookup finds it. A change to 0 is not described.
                If oldUnitAdmSecurity.IdConfidentiality <> newUniteAdmSecurityList(index).IdConfidentiality Then
                    If newUniteAdmSecurityList(index).IdConfidentiality > 0 Then
                        If String.IsNullOrEmpty(changeValue) Then
                            Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, newUniteAdmSecurityList(index).IdConfidentiality)
                            If Not objConfidentiality Is Nothing Then
                                changeValue = My.Resources.ProfileUserHistoUtils.IdConfidentialite.ToString() & objConfidentiality.LevelDescription
                            End If
                        Else
                            Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, newUniteAdmSecurityList(index).IdConfidentiality)
                            If Not objConfidentiality Is Nothing Then
                                changeValue += ", " & My.Resources.ProfileUserHistoUtils.IdConfidentialite.ToString() & objConfidentiality.LevelDescription
                            End If
                        End If

                    End If
                End If

                ' A modification entry is added only when at least one newly granted right or
                ' confidentiality produced text.
                If changeValue <> String.Empty Then


                    Dim objHisto As New History()
                    objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteUnitAdm
                    objHisto.ColumnValue = changeValue
                    Dim oldUnitAdm As New UniteAdministrative()
                    If String.IsNullOrEmpty(oldUnitAdmSecurity.CodeUnitAdm) Then
                        ' The lookup uses the new row's unit id, which equals the old one because
                        ' the rows were matched on that id.
                        oldUnitAdm = UniteAdministrative.GetUniteAdministrative(objSession, newUniteAdmSecurityList(index).Iduniteadministrative)
                        objHisto.ColumnTitle = oldUnitAdm.Code
                    Else
                        objHisto.ColumnTitle = oldUnitAdmSecurity.CodeUnitAdm.ToString()
                    End If

                    historiqueList.Add(objHisto)

                End If

            End If

        Next

        Dim listIdOldUnitAdm As New Generic.List(Of Int64)
        For Each oldUnitAdmSecurity As UniteAdministrativeSecurity In oldUnitAdmList
            listIdOldUnitAdm.Add(oldUnitAdmSecurity.Iduniteadministrative)
        Next

        ' Units present only in the new list are passed to CreationUnitAdm, which always adds an
        ' entry, so every added unit appears in the history.
        For Each newUnitAdm As UniteAdministrativeSecurity In newUniteAdmSecurityList
            If listIdOldUnitAdm.IndexOf(newUnitAdm.Iduniteadministrative) = -1 Then
                CreationUnitAdm(newUnitAdm, objSession)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Describes the rights of a newly added unit: read, add, modify, delete and default when set
    ''' to "O" in any case, plus confidentiality when its id is positive and found. The grant
    ''' strings are read with ToUpper, so they must not be Nothing.
    ''' </summary>
    Public Sub CreationUnitAdm(ByVal uniteAdmSecurity As UniteAdministrativeSecurity, ByVal objSession As DALSession)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim changeValue As String = String.Empty
        ' Read is checked first, and at that point changeValue is always empty. For example, read
        ' "o", add "N", default "O" and confidentiality 0 give "[read], [default]".
        If uniteAdmSecurity.GrantRead.ToUpper = "O" Then
            If String.IsNullOrEmpty(changeValue) Then
                changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationLecture.ToString()
            End If
        End If

        If uniteAdmSecurity.GrantAdd.ToUpper = "O" Then
            If String.IsNullOrEmpty(changeValue) Then
                changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationAjout.ToString()
            Else
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationAjout.ToString()
            End If
        End If

        If uniteAdmSecurity.GrantModify.ToUpper = "O" Then
            If String.IsNullOrEmpty(changeValue) Then
                changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationModification.ToString()
            Else
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationModification.ToString()
            End If
        End If

        If uniteAdmSecurity.GrantDelete.ToUpper = "O" Then
            If String.IsNullOrEmpty(changeValue) Then
                changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationSuppression.ToString()
            Else
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmAutorisationSuppression.ToString()
            End If
        End If

        If uniteAdmSecurity.Default_.ToUpper = "O" Then
            If String.IsNullOrEmpty(changeValue) Then
                changeValue = My.Resources.ProfileUserHistoUtils.UnitAdmDefaut.ToString()
            Else
                changeValue += ", " & My.Resources.ProfileUserHistoUtils.UnitAdmDefaut.ToString()
            End If
        End If

        ' Confidentiality is added only for a positive id that the lookup resolves to a record
        ' with a level description.
        If uniteAdmSecurity.IdConfidentiality > 0 Then
            If String.IsNullOrEmpty(changeValue) Then
                Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, uniteAdmSecurity.IdConfidentiality)
                If Not objConfidentiality Is Nothing Then
                    changeValue = My.Resources.ProfileUserHistoUtils.IdConfidentialite.ToString() & objConfidentiality.LevelDescription
                End If
            Else
                Dim objConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(objSession, uniteAdmSecurity.IdConfidentiality)
                If Not objConfidentiality Is Nothing Then
                    changeValue += ", " & My.Resources.ProfileUserHistoUtils.IdConfidentialite.ToString() & objConfidentiality.LevelDescription
                End If
            End If
        End If

        ' With rights, the entry reads "[add label], [rights]". With no right at all, the else
        ' branch still logs the addition with only the add label.
        If changeValue <> String.Empty Then


            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteUnitAdm
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.AjoutUnitAdm & ", " & changeValue

            Dim oldUnitAdm As New UniteAdministrative()
            If String.IsNullOrEmpty(uniteAdmSecurity.CodeUnitAdm) Then
                oldUnitAdm = UniteAdministrative.GetUniteAdministrative(objSession, uniteAdmSecurity.Iduniteadministrative)
                objHisto.ColumnTitle = oldUnitAdm.Code
            Else
                objHisto.ColumnTitle = uniteAdmSecurity.CodeUnitAdm.ToString()
            End If

            historiqueList.Add(objHisto)
        Else
            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteUnitAdm
            objHisto.ColumnValue = changeValue
            ' This assignment replaces the one on the line above, so the entry for a unit with no
            ' rights holds only the add label.
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.AjoutUnitAdm
            Dim oldUnitAdm As New UniteAdministrative()
            If String.IsNullOrEmpty(uniteAdmSecurity.CodeUnitAdm) Then
                oldUnitAdm = UniteAdministrative.GetUniteAdministrative(objSession, uniteAdmSecurity.Iduniteadministrative)
                objHisto.ColumnTitle = oldUnitAdm.Code
            Else
                objHisto.ColumnTitle = uniteAdmSecurity.CodeUnitAdm.ToString()
            End If
            historiqueList.Add(objHisto)

        End If

    End Sub

    ''' <summary>
    ''' Every permission row currently stored for the user or group is logged as removed, so
    ''' this must run before the rows are deleted. When CodeUnitAdm is empty, the unit is looked
    ''' up by id for its code. Here ColumnValue holds the code and ColumnTitle holds the label,
    ''' the reverse of VerificationModificationUnitAdm.
    ''' </summary>
    Public Sub SuppressionUnitAdm(ByVal objSession As DALSession, ByVal userName As String, ByVal idConvention As Int64, ByVal idGroup As Int64)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim oldUnitAdmList As UniteAdministrativeSecurityList
        If idGroup = 0 Then
            oldUnitAdmList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(userName, objSession, idConvention, False)
        Else
            oldUnitAdmList = UniteAdministrativeSecurity.GetAllUniteAdmSecurity(idGroup, objSession, idConvention, True)
        End If

        For Each oldUnitAdmSecurity As UniteAdministrativeSecurity In oldUnitAdmList
            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteUnitAdm
            If String.IsNullOrEmpty(oldUnitAdmSecurity.CodeUnitAdm) Then
                Dim oldUnitAdm As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, oldUnitAdmSecurity.Iduniteadministrative)
                objHisto.ColumnValue = oldUnitAdm.Code
            Else
                objHisto.ColumnValue = oldUnitAdmSecurity.CodeUnitAdm.ToString()
            End If
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.SuppressionUnitAdm
            historiqueList.Add(objHisto)
        Next

    End Sub

    ''' <summary>
    ''' For each old group, logs whether it is still selected: deselected if its id is missing from
    ''' the new list, selected otherwise. Groups found only in the new list produce no entry. This
    ''' method never reads storage.
    ''' </summary>
    Public Sub VerificationSelectionGroupeUsager(ByVal newGroupeUsagerList As GroupeList, ByVal oldGroupeUsagerList As GroupeList)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim listIdGroupeUsager As New Generic.List(Of Int64)
        For Each objGroupeUsager As Groupe In newGroupeUsagerList
            listIdGroupeUsager.Add(objGroupeUsager.Id)
        Next

        ' One entry per old group, titled with the group name, so an unchanged membership still
        ' adds "selected" entries.
        For Each oldGroupeUsager As Groupe In oldGroupeUsagerList
            Dim index As Integer = listIdGroupeUsager.IndexOf(oldGroupeUsager.Id)
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
                objHisto.ColumnTitle = oldGroupeUsager.Nom.ToString()
                historiqueList.Add(objHisto)
            Else
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
                objHisto.ColumnTitle = oldGroupeUsager.Nom.ToString()
                historiqueList.Add(objHisto)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as the group selection, applied to menu security profiles keyed by ID and
    ''' titled with Titre: every old item is logged as selected or deselected, and new-only items
    ''' are not logged.
    ''' </summary>
    Public Sub VerificationSelectionProfileMenu(ByVal objSession As DALSession, ByVal oldProfileSecuriteList As ProfileSecuriteList, ByVal newProfileSecuriteList As ProfileSecuriteList)
        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim listId As New Generic.List(Of Int64)
        For Each objProfileSecurite As ProfileSecurite In newProfileSecuriteList
            listId.Add(objProfileSecurite.ID)
        Next

        For Each oldProfileSecurite As ProfileSecurite In oldProfileSecuriteList
            Dim index As Integer = listId.IndexOf(oldProfileSecurite.ID)
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileMenuSecurite
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
                objHisto.ColumnTitle = oldProfileSecurite.Titre.ToString()
                historiqueList.Add(objHisto)
            Else
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationProfileMenuSecurite
                objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
                objHisto.ColumnTitle = oldProfileSecurite.Titre.ToString()
                historiqueList.Add(objHisto)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares mandatary lists keyed by MandataryOf. Entries missing from the new list are logged
    ''' as removed, and entries new to it as added. When MandataryName is Nothing, the user is
    ''' fetched by that id to get Nom.
    ''' </summary>
    Public Sub VerificationModificationMendataire(ByVal objSession As DALSession, ByVal oldListMendataire As SortableBindingList(Of Mandatary), ByVal newListMendataire As SortableBindingList(Of Mandatary))

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        ' IndexOf on Int64 ids makes each match a linear scan. Duplicate ids in the new list match
        ' the first occurrence.
        Dim listIdMendataire As New Generic.List(Of Int64)
        For Each objMendataire As Mandatary In newListMendataire
            listIdMendataire.Add(objMendataire.MandataryOf)
        Next

        For Each oldobjMendataire As Mandatary In oldListMendataire
            Dim index As Integer = listIdMendataire.IndexOf(oldobjMendataire.MandataryOf)
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationMendataire
                ' A missing name triggers a user lookup by MandataryOf, whose result is used
                ' directly, so that user must exist.
                If oldobjMendataire.MandataryName Is Nothing Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, oldobjMendataire.MandataryOf, 0, False)
                    objHisto.ColumnValue = objUserData.Nom
                Else
                    objHisto.ColumnValue = oldobjMendataire.MandataryName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreMendataireSupp
                historiqueList.Add(objHisto)
            End If
        Next

        ' The reverse pass finds additions by looking up each new MandataryOf in the old ids.
        Dim listIdOldMendataire As New Generic.List(Of Int64)
        For Each objOldMendataire As Mandatary In oldListMendataire
            listIdOldMendataire.Add(objOldMendataire.MandataryOf)
        Next

        For Each objNewMendataire As Mandatary In newListMendataire
            If listIdOldMendataire.IndexOf(objNewMendataire.MandataryOf) = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationMendataire
                If objNewMendataire.MandataryName Is Nothing Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, objNewMendataire.MandataryOf, 0, False)
                    objHisto.ColumnValue = objUserData.Nom
                Else
                    objHisto.ColumnValue = objNewMendataire.MandataryName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreMendataireAjout
                historiqueList.Add(objHisto)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same reconciliation as VerificationModificationMendataire, but keyed by UserId, and with
    ''' entries filed under the ModificationMesMendataires category.
    ''' </summary>
    Public Sub VerificationModificationMesMendataires(ByVal objSession As DALSession, ByVal oldListMendataire As SortableBindingList(Of Mandatary), ByVal newListMendataire As SortableBindingList(Of Mandatary))

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        ' Matching on UserId rather than MandataryOf. This is the only difference from the other
        ' mandatary method besides the category.
        Dim listIdMendataire As New Generic.List(Of Int64)
        For Each objMendataire As Mandatary In newListMendataire
            listIdMendataire.Add(objMendataire.UserId)
        Next

        For Each oldobjMendataire As Mandatary In oldListMendataire
            Dim index As Integer = listIdMendataire.IndexOf(oldobjMendataire.UserId)
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationMesMendataires
                If oldobjMendataire.MandataryName Is Nothing Then
                    ' The fallback name is fetched by UserId, the same key used for matching.
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, oldobjMendataire.UserId, 0, False)
                    objHisto.ColumnValue = objUserData.Nom
                Else
                    objHisto.ColumnValue = oldobjMendataire.MandataryName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreMendataireSupp
                historiqueList.Add(objHisto)
            End If
        Next

        Dim listIdOldMendataire As New Generic.List(Of Int64)
        For Each objOldMendataire As Mandatary In oldListMendataire
            listIdOldMendataire.Add(objOldMendataire.UserId)
        Next

        For Each objNewMendataire As Mandatary In newListMendataire
            If listIdOldMendataire.IndexOf(objNewMendataire.UserId) = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationMesMendataires
                If objNewMendataire.MandataryName Is Nothing Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, objNewMendataire.UserId, 0, False)
                    objHisto.ColumnValue = objUserData.Nom
                Else
                    objHisto.ColumnValue = objNewMendataire.MandataryName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreMendataireAjout
                historiqueList.Add(objHisto)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Compares delegate lists by DelegateID and logs removals, then additions. When DelegateName
    ''' is Nothing, the user is fetched and shown as "Nom, Prenom".
    ''' </summary>
    Public Sub VerificationModificationUserDelegate(ByVal objSession As DALSession, ByVal oldListUserDelegate As SortableBindingList(Of UserDelegate), newListUserDelegate As SortableBindingList(Of UserDelegate))

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim listIdUserDelegate As New Generic.List(Of Int64)
        For Each objUserDelegate As UserDelegate In newListUserDelegate
            listIdUserDelegate.Add(objUserDelegate.DelegateID)
        Next

        For Each oldObjUserDelegate As UserDelegate In oldListUserDelegate
            Dim index As Integer = listIdUserDelegate.IndexOf(oldObjUserDelegate.DelegateID)
            If index = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationUserDelegate
                If oldObjUserDelegate.DelegateName Is Nothing Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, oldObjUserDelegate.DelegateID, 0, False)
                    ' Unlike the mandatary methods, the fallback value joins last and first name
                    ' with ", ".
                    objHisto.ColumnValue = objUserData.Nom & ", " & objUserData.Prenom
                Else
                    objHisto.ColumnValue = oldObjUserDelegate.DelegateName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreUserDelegateSupp
                historiqueList.Add(objHisto)
            End If
        Next

        Dim listIdOldUserDelegate As New Generic.List(Of Int64)
        For Each objOldUserDelegate As UserDelegate In oldListUserDelegate
            listIdOldUserDelegate.Add(objOldUserDelegate.DelegateID)
        Next

        For Each objNewUserDelegate As UserDelegate In newListUserDelegate
            If listIdOldUserDelegate.IndexOf(objNewUserDelegate.DelegateID) = -1 Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationUserDelegate
                If objNewUserDelegate.DelegateName Is Nothing Then
                    Dim objUserData As UserData = UserData.GetUser(objSession, String.Empty, objNewUserDelegate.DelegateID, 0, False)
                    objHisto.ColumnValue = objUserData.Nom & ", " & objUserData.Prenom
                Else
                    objHisto.ColumnValue = objNewUserDelegate.DelegateName.ToString()
                End If
                objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TitreUserDelegateAjout
                historiqueList.Add(objHisto)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Logs the rights of every convention in the new list, with no comparison with old rights. A
    ''' convention with neither grant set to "O" is skipped.
    ''' </summary>
    Public Sub VerificationSelectionConventionSecurite(ByVal objSession As DALSession, ByVal newConventionSecurityList As SortableBindingList(Of ConventionSecurity))

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        For Each objConventionSecurity As ConventionSecurity In newConventionSecurityList
            Dim changeValue As String = String.Empty

            ' Grant_ and GrantAdmin are compared with "O" as written, with no ToUpper, so a
            ' lowercase "o" counts as not granted. The unit permission code treats case
            ' differently.
            If objConventionSecurity.Grant_ = "O" Then
                If String.IsNullOrEmpty(changeValue) Then
                    changeValue = My.Resources.ProfileUserHistoUtils.ConvAutoriser.ToString()
                End If
            End If

            ' Both grants together give "[grant label], [admin label]", titled with the convention
            ' code.
            If objConventionSecurity.GrantAdmin = "O" Then
                If String.IsNullOrEmpty(changeValue) Then
                    changeValue = My.Resources.ProfileUserHistoUtils.ConvAutoriserAdmin.ToString()
                Else
                    changeValue += ", " & My.Resources.ProfileUserHistoUtils.ConvAutoriserAdmin.ToString()
                End If
            End If

            If changeValue <> String.Empty Then
                Dim objHisto As New History()
                objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteConvention
                objHisto.ColumnValue = changeValue
                objHisto.ColumnTitle = objConventionSecurity.CodeConvention.ToString()
                historiqueList.Add(objHisto)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Logs every convention returned by ObtenirConventionList as deselected, one entry each titled
    ''' with its code, whatever the user held before.
    ''' </summary>
    Public Sub DeselectionConventionSecurite(ByVal objSession As DALSession)
        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As History = Nothing
        Dim conventionList As ConventionsList = Convention.ObtenirConventionList(objSession)
        For Each objConventionSecurity As Convention In conventionList
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteConvention
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
            objHisto.ColumnTitle = objConventionSecurity.Code.ToString()
            historiqueList.Add(objHisto)
        Next
    End Sub

    ''' <summary>
    ''' Logs the three document-state rights (active, semi-active, inactive) as selected or not, on
    ''' every call.
    ''' </summary>
    Public Sub VerificationSelectionSecuriteEtatUsager(ByVal ProfileUsager As ProfileData)

        ' This method does not create historiqueList. It relies on the list already existing, as
        ' it does when it is called from the profile methods, which create it first.
        Dim objHisto As New History()

        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If ProfileUsager.IsStateActiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatActif
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If ProfileUsager.IsStateSemiActiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatSemiActif
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If ProfileUsager.IsStateInactiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatInactif
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Logs five task rights on every call: read, add, modify, delete and sender/recipient. Like
    ''' the state method, it expects historiqueList to exist already.
    ''' </summary>
    Public Sub VerificationSelectionSecuriteTacheUsager(ByVal ProfileUsager As ProfileData)

        Dim objHisto As New History()

        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If ProfileUsager.IsTasksGrantRead Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheLecture
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If ProfileUsager.IsTasksGrantAdd Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheAjout
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If ProfileUsager.IsTasksGrantModify Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheModification
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If ProfileUsager.IsTasksGrantDelete Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheSuppression
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        ' IsExpDest is logged under the same task security category as the four grants.
        If ProfileUsager.IsExpDest Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheExpediteurDestinateur
        historiqueList.Add(objHisto)

    End Sub

    ''' <summary>
    ''' Group version of the state-right logging. It reads the same three flags from a Groupe and
    ''' likewise expects historiqueList to exist already.
    ''' </summary>
    Public Sub VerificationSelectionSecuriteEtatGroupe(ByVal objGroupe As Groupe)

        Dim objHisto As New History()

        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If objGroupe.IsStateActiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatActif
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If objGroupe.IsStateSemiActiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatSemiActif
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteEtat
        If objGroupe.IsStateInactiveGrant Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EtatInactif
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Group version of the task-right logging: the same five entries, read from a Groupe, with the
    ''' list created beforehand.
    ''' </summary>
    Public Sub VerificationSelectionSecuriteTacheGroupe(ByVal objGroupe As Groupe)

        Dim objHisto As New History()

        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If objGroupe.IsTasksGrantRead Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheLecture
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If objGroupe.IsTasksGrantAdd Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheAjout
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If objGroupe.IsTasksGrantModify Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheModification
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If objGroupe.IsTasksGrantDelete Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheSuppression
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationSecuriteTache
        If objGroupe.IsExpDest Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuSelectionnee
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.MenuNonSelectionnee
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TacheExpediteurDestinateur
        historiqueList.Add(objHisto)

    End Sub

    ''' <summary>
    ''' The stored group is fetched by newGroupe.Id. If it is not found, the first comparison
    ''' throws. Name, description, type and shared folder are logged only when they differ. The
    ''' flags are logged on every call.
    ''' </summary>
    Public Sub ValiderModificationsGroupeUsager(ByVal objSession As DALSession, ByVal newGroupe As Groupe, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        ' The stored group must be read before the new one is saved, or every comparison sees
        ' equal values.
        Dim oldGroupe As Groupe = Groupe.GetGroupeSimple(newGroupe.Id, objSession)

        Dim objHisto As New History()

        ' The name entry reuses the History created above. Later checks each create a new one
        ' before their entry is added.
        If oldGroupe.Nom <> newGroupe.Nom Then
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            objHisto.ColumnValue = newGroupe.Nom.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Nom
            historiqueList.Add(objHisto)
        End If

        If oldGroupe.Description <> newGroupe.Description Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            objHisto.ColumnValue = newGroupe.Description.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Description
            historiqueList.Add(objHisto)
        End If

        If oldGroupe.TypeOfUser <> newGroupe.TypeOfUser Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            Dim typeOfUserValue As String = String.Empty
            ' The user type is turned into a localized label. Any value outside the four listed
            ' types becomes the "none" label.
            Select Case newGroupe.TypeOfUser
                Case Enums.UserType.Standard
                    typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeStandard
                Case Enums.UserType.ViewingOnly
                    typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeViewingOnly
                Case Enums.UserType.Administrator
                    typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeAdministrator
                Case Enums.UserType.Member
                    typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeMember
                Case Else
                    typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeNone
            End Select
            objHisto.ColumnValue = typeOfUserValue
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TypeOfUser
            historiqueList.Add(objHisto)
        End If

        ' The state and task security entries sit between the type and the archiving flag, in the
        ' same position as in CreationGroupeUsager.
        If verificationSecuriteEtat Then
            VerificationSelectionSecuriteEtatGroupe(newGroupe)
        End If

        If verificationSecuriteTache Then
            VerificationSelectionSecuriteTacheGroupe(newGroupe)
        End If

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.CanExtractionArchiving Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ExtractionArchivage
        historiqueList.Add(objHisto)

        ' The shared folder name is the only field after the security block that is compared. The
        ' three flags that follow are logged on every call.
        If oldGroupe.SharedFolderName <> newGroupe.SharedFolderName Then
            objHisto = New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            objHisto.ColumnValue = newGroupe.SharedFolderName.ToString()
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.SharedFolderName
            historiqueList.Add(objHisto)
        End If

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.EstPermanent Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EstPermanent
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.AdminAllRepository Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.AdminAllRepository
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.ConnectToAlroToSimplified Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ConnectAlroToSimplified
        historiqueList.Add(objHisto)
    End Sub

    ''' <summary>
    ''' Logs a newly created group with no comparison: name, description, type label, the optional
    ''' security entries, then archiving, shared folder, permanent, all-repository admin and
    ''' simplified-connection flags. Every call adds at least eight entries.
    ''' </summary>
    Public Sub CreationGroupeUsager(ByVal objSession As DALSession, ByVal newGroupe As Groupe, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)

        If historiqueList Is Nothing Then
            historiqueList = New HistoryList()
        End If

        Dim objHisto As New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        objHisto.ColumnValue = newGroupe.Nom.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Nom
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        objHisto.ColumnValue = newGroupe.Description.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.Description
        historiqueList.Add(objHisto)


        ' Same type-to-label mapping as the modification path, with the none label for any other
        ' value.
        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        Dim typeOfUserValue As String = String.Empty
        Select Case newGroupe.TypeOfUser
            Case Enums.UserType.Standard
                typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeStandard
            Case Enums.UserType.ViewingOnly
                typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeViewingOnly
            Case Enums.UserType.Administrator
                typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeAdministrator
            Case Enums.UserType.Member
                typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeMember
            Case Else
                typeOfUserValue = My.Resources.ProfileUserHistoUtils.UserTypeNone
        End Select
        objHisto.ColumnValue = typeOfUserValue
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.TypeOfUser
        historiqueList.Add(objHisto)

        If verificationSecuriteEtat Then
            VerificationSelectionSecuriteEtatGroupe(newGroupe)
        End If

        If verificationSecuriteTache Then
            VerificationSelectionSecuriteTacheGroupe(newGroupe)
        End If

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.CanExtractionArchiving Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ExtractionArchivage
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        objHisto.ColumnValue = newGroupe.SharedFolderName.ToString()
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.SharedFolderName
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.EstPermanent Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.EstPermanent
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.AdminAllRepository Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.AdminAllRepository
        historiqueList.Add(objHisto)

        objHisto = New History()
        objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
        If newGroupe.ConnectToAlroToSimplified Then
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionOui
        Else
            objHisto.ColumnValue = My.Resources.ProfileUserHistoUtils.SelectionNon
        End If
        objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ConnectAlroToSimplified
        historiqueList.Add(objHisto)
    End Sub


    ''' <summary>
    ''' Compares group members by UserName. It adds at most two entries, one listing removed names
    ''' and one listing added names, and returns True when either was added. It does not create
    ''' historiqueList, so a caller must have set it.
    ''' </summary>
    Public Function VerificationModificationGroupeUsager(ByVal oldListUsager As UserDataList, ByVal newListUsager As UserDataList) As Boolean

        Dim valueChange As Boolean = False
        Dim changeValue As String = String.Empty
        ' For each old user, a full scan of the new list. Example: old {a, b} and new {b, c} give
        ' removed "a", added "c", and True.
        For Each oldUser As UserData In oldListUsager

            Dim existeNewUser As Boolean = False
            For Each newUser As UserData In newListUsager
                ' The loop does not stop at the first match, so duplicate names in either list
                ' still count as present.
                If oldUser.UserName = newUser.UserName Then
                    existeNewUser = True
                End If
            Next
            If existeNewUser = False Then
                If String.IsNullOrEmpty(changeValue) Then
                    changeValue = oldUser.UserName
                Else
                    changeValue += ", " & oldUser.UserName
                End If

            End If

        Next

        ' All removed names go into one comma-separated entry, rather than one entry per user.
        If Not String.IsNullOrEmpty(changeValue) Then
            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            objHisto.ColumnValue = changeValue
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ListeUsagerEnlever
            historiqueList.Add(objHisto)
            valueChange = True
        End If

        ' changeValue is reset so that the added list does not carry the removed names.
        changeValue = String.Empty
        For Each newUser As UserData In newListUsager
            Dim existeOldUser As Boolean = False
            For Each oldUser As UserData In oldListUsager
                If oldUser.UserName = newUser.UserName Then
                    existeOldUser = True
                End If
            Next
            If existeOldUser = False Then
                If String.IsNullOrEmpty(changeValue) Then
                    changeValue = newUser.UserName
                Else
                    changeValue += ", " & newUser.UserName
                End If

            End If

        Next

        If Not String.IsNullOrEmpty(changeValue) Then
            Dim objHisto As New History()
            objHisto.IdColumnName = History.HistoryColumnName.ModificationGroupeUsager
            objHisto.ColumnValue = changeValue
            objHisto.ColumnTitle = My.Resources.ProfileUserHistoUtils.ListeUsagerAjouter
            historiqueList.Add(objHisto)
            valueChange = True
        End If

        ' False means both lists hold the same set of user names and no entry was added.
        Return valueChange
    End Function

    ''' <summary>
    ''' Shared, so it needs no instance. It opens its own DAL session, fetches the event list for
    ''' the entity id, type and event filter, and returns it after the session has been disposed.
    ''' </summary>
    Public Shared Function GetListeEvenement(ByVal id As Int64, ByVal typeEventSelect As Integer, ByVal typeEntite As Commun.GEDEntiteTypes) As EvenementList

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objListe As EvenementList = Nothing
        ' Using disposes the session after the single query, including when the query throws.
        Using objSession
            objListe = (CType(GEDEntite.DALFactory.GetDAL(objSession, "evenement"), IEvenementDAL)).GetListeEvenement(id, typeEntite, typeEventSelect, -1)
        End Using
        Return objListe
    End Function

    ''' <summary>
    ''' Saves the batch under one newly logged event, but only when there is at least one entry. The
    ''' event is logged for objID and objTitre, and under userName when one is given. Each History
    ''' then gets that event's id and is saved through the same session.
    ''' </summary>
    Public Sub SaveHisto(ByVal objSession As DALSession, ByVal typeEven As TypeEvenement, ByVal objID As Long, ByVal objTitre As String, typeEntite As Commun.GEDEntiteTypes, Optional ByVal userName As String = "")
        ' Nothing or an empty list means no event is logged, so a call with no detected changes
        ' leaves no trace.
        If Not historiqueList Is Nothing AndAlso historiqueList.Count > 0 Then
            Dim objEvenement As Evenement
            ' An empty or omitted userName uses the LoguerEvenement overload without a user name.
            If Not String.IsNullOrEmpty(userName) Then
                objEvenement = GestionnaireEvenements.LoguerEvenement(typeEven, objID, typeEntite, objTitre, objSession, userName)
            Else
                objEvenement = GestionnaireEvenements.LoguerEvenement(typeEven, objID, typeEntite, objTitre, objSession)

            End If


            ' Every entry is linked to the same event before it is saved, so entries from several
            ' builder calls appear under one event. The list is not cleared afterwards.
            For Each objHisto As History In historiqueList
                objHisto.IdEvenement = objEvenement.IdEvenement
                objHisto.Save(objSession)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Saves the batch under an event for the user whose name is objTitre. idEven is ByRef: when it
    ''' is 0, a new event is logged and its id is written back, so later calls that pass the same
    ''' variable add their entries to that event.
    ''' </summary>
    Public Sub SaveHistoFonction(ByVal objSession As DALSession, ByVal typeEven As TypeEvenement, ByVal objTitre As String, typeEntite As Commun.GEDEntiteTypes, ByRef idEven As Int64)

        ' historiqueList is read with no Nothing check, so at least one builder must have run on
        ' this instance.
        If historiqueList.Count > 0 Then
            ' The user is looked up by name. If it is not found, nothing is saved and idEven stays
            ' unchanged.
            Dim objUsager As UserData = UserData.GetUser(objSession, objTitre, 0, 0, False)

            If Not objUsager Is Nothing Then

                ' Example: the first call with idEven 0 logs event 57 and sets idEven to 57. A
                ' second call with 57 skips logging and adds its entries to event 57.
                If idEven = 0 Then
                    Dim objEvenement As Evenement = GestionnaireEvenements.LoguerEvenement(typeEven, objUsager.IdUser, typeEntite, objTitre, objSession)
                    idEven = objEvenement.IdEvenement
                End If

                For Each objHisto As History In historiqueList
                    objHisto.IdEvenement = idEven
                    objHisto.Save(objSession)
                Next
            End If

        End If
    End Sub


    ''' <summary>
    ''' Attaches the entries to an event that already exists, given by idEven, and logs no new
    ''' event. As in SaveHistoFonction, historiqueList must have been created by a builder before
    ''' this call.
    ''' </summary>
    Public Sub SaveHisto(ByVal objSession As DALSession, ByVal typeEven As TypeEvenement, ByVal objID As Long, ByVal objTitre As String, typeEntite As Commun.GEDEntiteTypes, ByVal idEven As Int64)
        If historiqueList.Count > 0 Then
            For Each objHisto As History In historiqueList
                objHisto.IdEvenement = idEven
                objHisto.Save(objSession)
            Next
        End If
    End Sub

#End Region

End Class
