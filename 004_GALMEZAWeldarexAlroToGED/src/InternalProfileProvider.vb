' Stores ASP.NET profile data through a DAL rather than a database provider of its own. Each
' public override opens a DALSession from DALFactory, obtains the IProfileProviderDAL registered
' under "ProfileProvider", and disposes the session when done. The search overrides check paging
' and then call GetProfileInfo, which converts the DAL's ProfileDataList into a
' ProfileInfoCollection; the delete overrides remove profiles one user name at a time.
' GetPropertyValues and SetPropertyValues map nine fixed property names onto ProfileData fields,
' and saving chooses insert or update from the profile ID, optionally writing a history entry.
Imports System.Configuration
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Web.Profile

Public Class InternalProfileProvider
    Inherits System.Web.Profile.ProfileProvider
#Region "Variables membres privées"
    ''' <summary>
    ''' Shared by every provider instance; each catch block below logs through it and then rethrows
    ''' with a bare Throw, so callers still get the original exception and stack trace.
    ''' </summary>
    Private Shared m_logger As log4net.ILog = LoggingManager.GetLogger()

#End Region

#Region "Propriétés publiques"
    Private m_applicationName As String = String.Empty
    ''' <summary>
    ''' The value is only stored and returned; no query in this class filters by it.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Return m_applicationName
        End Get
        Set(ByVal value As String)
            ' La valeur nécessaire pour profiter d'un profileProvider partagé entre les applications est NULL
            m_applicationName = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' A missing configuration collection is rejected before the base class reads the provider name
    ''' from it.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        If (config Is Nothing) Then
            Throw New ArgumentNullException("config")
        End If

        MyBase.Initialize(name, config)
    End Sub

#Region "Tsable de profil ProfileProvider impémentés"


#Region "Suppression"

    ''' <summary>
    ''' Reuses the inactive-profile search as the delete list by asking for page 1 with a page size
    ''' of 99999. The returned number is the totalRecords value that the search fills in, not a
    ''' count kept by the delete loop. The authenticationOption is passed to GetAllInactiveProfiles,
    ''' which does not pass it on.
    ''' </summary>
    Public Overrides Function DeleteInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime) As Integer
        Dim rowsAffected As Integer
        Try
            DeleteProfiles(GetAllInactiveProfiles(authenticationOption, userInactiveSinceDate, 1, 99999, rowsAffected))
        Catch ex As Exception
            m_logger.Error("Erreur lors de la destruction des profils usager inactif", ex)
            Throw
        End Try
        Return rowsAffected
    End Function

    ''' <summary>
    ''' Deletes each name through the DAL in array order and counts only the calls that return. If
    ''' any delete throws, the error is logged and rethrown, so the caller gets no count. The
    ''' session is disposed in Finally on both paths.
    ''' </summary>
    Public Overrides Function DeleteProfiles(ByVal usernames() As String) As Integer
        Dim rowsAffected As Integer
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Try
            For Each username As String In usernames
                objProfilProviderDAL.DeleteProfile(username)
                rowsAffected += 1
            Next
        Catch ex As Exception
            m_logger.Error("Erreur lors de la destruction d'un profile usager", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return rowsAffected
    End Function

    ''' <summary>
    ''' Same loop as the user-name overload, but it reads UserName from each ProfileInfo. This makes
    ''' a collection returned by the search methods directly usable for deletion.
    ''' </summary>
    Public Overrides Function DeleteProfiles(ByVal profiles As System.Web.Profile.ProfileInfoCollection) As Integer
        Dim rowsAffected As Integer
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Try
            For Each [profile] As ProfileInfo In profiles
                objProfilProviderDAL.DeleteProfile([profile].UserName)
                rowsAffected += 1
            Next
        Catch ex As Exception
            m_logger.Error("Erreur lors de la destruction d'un profile usager", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return rowsAffected
    End Function

#End Region

#Region "Query"

    ''' <summary>
    ''' All four search overrides follow one pattern: check paging, then call GetProfileInfo with
    ''' Nothing for the filter they do not use. None of them passes authenticationOption on.
    ''' </summary>
    Public Overloads Overrides Function FindInactiveProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal userInactiveSinceDate As DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        CheckParameters(pageIndex, pageSize)
        Return GetProfileInfo(usernameToMatch, userInactiveSinceDate, pageIndex, pageSize, totalRecords)
    End Function

    Public Overrides Function FindProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        CheckParameters(pageIndex, pageSize)
        ' Nothing in the date position means "no inactivity filter", which is why GetProfileInfo
        ' takes the date as Object.
        Return GetProfileInfo(usernameToMatch, Nothing, pageIndex, pageSize, totalRecords)
    End Function

    Public Overrides Function GetAllInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        CheckParameters(pageIndex, pageSize)
        Return GetProfileInfo(Nothing, userInactiveSinceDate, pageIndex, pageSize, totalRecords)
    End Function

    Public Overrides Function GetAllProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        CheckParameters(pageIndex, pageSize)
        Return GetProfileInfo(Nothing, Nothing, pageIndex, pageSize, totalRecords)
    End Function

    ''' <summary>
    ''' Calls GetProfileInfo directly with page 0 and size 0, skipping CheckParameters, because only
    ''' the ByRef totalRecords result is wanted; the returned collection is discarded.
    ''' </summary>
    Public Overrides Function GetNumberOfInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime) As Integer
        Dim InactiveProfiles As Integer = 0
        GetProfileInfo(Nothing, userInactiveSinceDate, 0, 0, InactiveProfiles)
        Return InactiveProfiles
    End Function

#End Region

#Region "Get/Set PropertyValues"

    ' Récupère les valeurs des champs personnalisés d’un profil utilisateur.
    Public Overrides Function GetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal ppc As System.Configuration.SettingsPropertyCollection) As System.Configuration.SettingsPropertyValueCollection

        ' The ASP.NET profile system supplies these context keys. IsAuthenticated and logonName
        ' are read but not used below.
        Dim Username As String = CStr(context("UserName"))

        Dim IsAuthenticated As Boolean = CBool(context("IsAuthenticated"))
        Dim logonName As String = Username

        ' The session is disposed right after the load, so myProfile is used afterwards as a
        ' detached ProfileData object.
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim myProfile As ProfileData = Nothing
        Try
            myProfile = GetProfile(Username, objSession)
        Finally
            objSession.Dispose()
        End Try
        Dim values As New SettingsPropertyValueCollection()

        Dim pv As SettingsPropertyValue
        ' Names are matched after ToLower, so "Prenom" and "PRENOM" both reach the "prenom" case.
        ' Both "modifiele" and "datedernieremodification" read the same ModifieLe field. Any
        ' property declared in the profile configuration outside these nine names aborts the whole
        ' read with a ProviderException.
        For Each prop As SettingsProperty In ppc
            pv = New SettingsPropertyValue(prop)
            Select Case prop.Name.ToLower
                Case "nom" : pv.PropertyValue = myProfile.Nom
                Case "prenom" : pv.PropertyValue = myProfile.Prenom
                Case "langage" : pv.PropertyValue = myProfile.Langage
                Case "modifiele" : pv.PropertyValue = myProfile.ModifieLe
                Case "datedernieremodification" : pv.PropertyValue = myProfile.ModifieLe
                Case "datederniereactivite" : pv.PropertyValue = myProfile.DateDerniereActivite
                Case "creerle" : pv.PropertyValue = myProfile.CreerLe
                Case "creerpar" : pv.PropertyValue = myProfile.CreerPar
                Case "modifiepar" : pv.PropertyValue = myProfile.ModifiePar
                Case Else : Throw New System.Configuration.Provider.ProviderException("Propriété non supportée.")
            End Select
            values.Add(pv)
        Next

        Return values
    End Function
    ''' <summary>
    ''' An ID of 0 marks a profile that is not yet stored, so it is inserted and the DAL's returned
    ''' copy (with its new ID) is given back. Any other ID is updated in place, and the same object
    ''' is returned.
    ''' </summary>
    Private Function SaveProfileData(ByVal profile As ProfileData) As ProfileData

        Dim updatedProfile As New ProfileData

        If (profile.ID = 0 Or profile.ID = 0) Then

            updatedProfile = InsertProfileData(profile)
        Else
            UpdateProfileData(profile)
            updatedProfile = profile
        End If
        Return updatedProfile
    End Function

    ''' <summary>
    ''' The history helper is handed to the DAL insert first, and SaveHisto runs afterwards because
    ''' it needs the ID that the insert returns. Both calls use the same session before it is
    ''' disposed.
    ''' </summary>
    Private Function InsertProfileData(ByVal profile As ProfileData) As ProfileData
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim objReturnedProfile As New ProfileData
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Try
            Dim objHistoriqueUser As ProfileUserHistoUtils = New ProfileUserHistoUtils
            objReturnedProfile = objProfilProviderDAL.InsertProfileData(profile, objHistoriqueUser, True, True)
            ' Under VB string comparison, "= Nothing" is true for both a missing and an empty
            ' setting. History is therefore written when ConserverHistoriqueDetaille is absent,
            ' empty or "TRUE"; a value such as "FALSE" turns it off.
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                objHistoriqueUser.SaveHisto(objSession, TypeEvenement.Ajouter, objReturnedProfile.ID, objReturnedProfile.UserName, GEDEntiteTypes.Usager, "")
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'ajout d'un profile usager '" & profile.UserName & "'", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return objReturnedProfile
    End Function

    ''' <summary>
    ''' Mirrors InsertProfileData but logs a Modifier event using the profile's existing ID. Nothing
    ''' is returned, since the caller already holds the updated object.
    ''' </summary>
    Private Sub UpdateProfileData(ByVal profile As ProfileData)
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim objReturnedProfile As New ProfileData
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Try
            Dim objHistoriqueUser As ProfileUserHistoUtils = New ProfileUserHistoUtils
            objProfilProviderDAL.UpdateProfileData(profile, objHistoriqueUser, True, True)
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                objHistoriqueUser.SaveHisto(objSession, TypeEvenement.Modifier, profile.ID, profile.UserName, GEDEntiteTypes.Usager, "")
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de la mise à jour d'un profile usager '" & profile.UserName & "'", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the current profile, overwrites only the fields named in ppc, and then saves the whole
    ''' record. Loading first keeps unlisted fields from being blanked. The DAL obtained here is not
    ''' used, because SaveProfileData opens its own sessions.
    ''' </summary>
    Public Overrides Sub SetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal ppc As System.Configuration.SettingsPropertyValueCollection)
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Dim Username As String = CStr(context("UserName"))
        Dim IsAuthenticated As Boolean = CBool(context("IsAuthenticated"))
        Dim logonName As String = Username

        Dim myProfile As ProfileData = Nothing
        Try
            myProfile = GetProfile(Username, objSession)
        Finally
            objSession.Dispose()
        End Try

        ' Values go through CStr or CDate, so a date property whose value cannot be converted
        ' throws before anything is saved. An unknown name throws ProviderException, with the same
        ' effect.
        For Each pv As SettingsPropertyValue In ppc
            Select Case pv.Name.ToLower
                Case "nom" : myProfile.Nom = CStr(pv.PropertyValue)
                Case "prenom" : myProfile.Prenom = CStr(pv.PropertyValue)
                Case "langage" : myProfile.Langage = CStr(pv.PropertyValue)
                Case "modifiele" : myProfile.ModifieLe = CDate(pv.PropertyValue)
                Case "datedernieremodification" : myProfile.ModifieLe = CDate(pv.PropertyValue)
                Case "datederniereactivite" : myProfile.DateDerniereActivite = CDate(pv.PropertyValue)
                Case "creerle" : myProfile.CreerLe = CDate(pv.PropertyValue)
                Case "creerpar" : myProfile.CreerPar = CStr(pv.PropertyValue)
                Case "modifiepar" : myProfile.ModifiePar = CStr(pv.PropertyValue)
                Case Else : Throw New System.Configuration.Provider.ProviderException("Propriété non supportée.")
            End Select
        Next
        SaveProfileData(myProfile)
    End Sub

    ''' <summary>
    ''' The caller owns objSession: this method neither opens nor disposes it, and the DAL must be
    ''' used while that session is still open.
    ''' </summary>
    Public Function GetProfile(ByVal userName As String, ByVal objSession As DALSession) As ProfileData
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Return objProfilProviderDAL.GetProfile(userName, True)
    End Function

#End Region

#End Region

#Region "Fonctions et Méthodes"
    ''' <summary>
    ''' Like GetProfile, this borrows the caller's session and leaves its disposal to the caller.
    ''' </summary>
    Public Function CountUserAdmin(ByVal objSession As DALSession) As Integer
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Return objProfilProviderDAL.CountUserAdmin()
    End Function
#Region "Utilitaires"

    ''' <summary>
    ''' Enforces a zero-based page index and a page size of at least one. For example, pageIndex -1
    ''' or pageSize 0 throws ArgumentException with the bad value in the message.
    ''' </summary>
    Private Sub CheckParameters(ByVal pageIndex As Integer, ByVal pageSize As Integer)
        If (pageIndex < 0) Then Throw New ArgumentException("Page index doit être plus grand ou égal à zéro (" & pageIndex.ToString() & ")")
        If (pageSize < 1) Then Throw New ArgumentException("Page size doit être plus grand que zéro (" & pageSize.ToString() & ")")
    End Sub
    ''' <summary>
    ''' A Nothing usernameToMatch or userInactiveSinceDate is passed through as "no filter"; the
    ''' date is typed Object so that it can be Nothing. The DAL fills totalRecords through the ByRef
    ''' parameter. The list is converted to ProfileInfoCollection only after the session is
    ''' disposed, so the conversion works on data already loaded.
    ''' </summary>
    Private Function GetProfileInfo(ByVal usernameToMatch As String, ByVal userInactiveSinceDate As Object, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()

        Dim objProfilDataList As New ProfileDataList
        Dim objProfilProviderDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL = objDALFactory.GetDAL(Of IProfileProviderDAL)(objSession, "ProfileProvider")
        Try
            objProfilDataList = objProfilProviderDAL.GetProfileInfo(usernameToMatch, userInactiveSinceDate, pageIndex, pageSize, totalRecords)
        Catch ex As Exception
            m_logger.Error("Erreur lors de la recherche des profils usager", ex)
            Throw
        Finally
            objSession.Dispose()
        End Try
        Return objProfilDataList.ToProfileInfoCollection()
    End Function
#End Region
#End Region
End Class
