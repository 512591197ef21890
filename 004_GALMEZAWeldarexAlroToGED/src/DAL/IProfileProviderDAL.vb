' Declares persistence for ProfileData records. It covers delete, insert, update, fetch by user
' name, and paged or filtered listings.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IProfileProviderDAL

        ''' <summary>
        ''' Takes a single String named usernames and returns an Integer.
        ''' </summary>
        Function DeleteProfile(ByVal usernames As String) As Integer

        ''' <summary>
        ''' UpdateProfileData and InsertProfileData share the same parameters: a
        ''' ProfileUserHistoUtils plus two Booleans. Of the two, only InsertProfileData returns a
        ''' ProfileData.
        ''' </summary>
        Sub UpdateProfileData(ByVal profile As ProfileData, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)

        Function InsertProfileData(ByVal profile As ProfileData, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) As ProfileData

        Function GetProfile(ByVal userName As String, ByVal checkHiddenUser As Boolean) As ProfileData

        ''' <summary>
        ''' userInactiveSinceDate is typed Object, so any value or Nothing compiles. totalRecords is
        ''' ByRef, so its value is written back to the caller's variable.
        ''' </summary>
        Function GetProfileInfo(ByVal usernameToMatch As String, ByVal userInactiveSinceDate As Object, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileDataList

        Function GetNumberOfInactiveProfiles(ByVal userInactiveSinceDate As Object) As Integer

        Function CountUserAdmin() As Integer
        Function GetListProfileBySharedFolderName(ByVal sharedFolderName As String) As ProfileDataList

        Function GetListeProfile() As ProfileDataList

    End Interface
End Namespace
