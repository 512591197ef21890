' Declares storage for search options, search profiles and the links between them. Options are
' addressed by a String name and profiles are ProfileRechercheSIS records. Links tie a profile to
' a user id or group id, and Long option ids to a profile.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IProfileRechercheSimplifieeDAL
        '''' --- OPTION DE RECHERCHE

        Sub CreateOptionRecherche(ByVal optionName As String)

        'Delete an option.
        Function DeleteOptionRecherche(ByVal optionName As String) As Boolean

        'Get the option.
        Function GetOptionRecherche(ByVal optionName As String) As OptionRechercheData

        ''' <summary>
        ''' Takes no argument and returns a String array.
        ''' </summary>
        Function GetAllOptionRecherche() As String()


        '''' --- PROFILS DE RECHERCHE

        'Insert a new Profil
        Function CreateProfileRechercheSIS(ByVal profile As ProfileRechercheSIS) As ProfileRechercheSIS

        'Update a Profil
        Sub UpdateProfileRechercheSIS(ByVal profile As ProfileRechercheSIS)

        'Delete a profile.
        Function DeleteProfileRechercheSIS(ByVal profileID As Long) As Boolean

        'Return a Profil recherche.
        Function GetProfileRechercheSIS(ByVal profileID As Long) As ProfileRechercheSIS

        'Retourne tous les profils recherches.
        Function GetAllProfileRechercheSIS() As ProfileRechercheSISList

        ''' <summary>
        ''' This overload of GetProfileRechercheSIS takes a titre String instead of a Long id. The
        ''' argument's type decides which overload is called.
        ''' </summary>
        Function GetProfileRechercheSIS(ByVal titre As String) As ProfileRechercheSIS
        ''' <summary>
        ''' A Boolean check keyed by profile id, separate from DeleteProfileRechercheSIS, which also
        ''' returns a Boolean.
        ''' </summary>
        Function CanDeleteProfileRechercheSIS(ByVal profileID As Long) As Boolean

        'Assignation des profils aux usagers et aux groupes

        Function GetProfileRechercheForUser(ByVal userName As String) As ProfileRechercheSIS

        ''' <summary>
        ''' Keyed by a group name String, while DeleteProfileRechercheFromGroup and
        ''' AddProfileRechercheToGroup take a Long group id.
        ''' </summary>
        Function GetProfileRechercheForGroup(ByVal groupName As String) As ProfileRechercheSIS

        ''' <summary>
        ''' Takes only the user id, with no profile id.
        ''' </summary>
        Sub DeleteProfileRechercheFromUser(ByVal usagerID As Long)

        Sub DeleteProfileRechercheFromGroup(ByVal groupID As Long)

        ''' <summary>
        ''' The Add methods take a user id or a group id together with a profile id.
        ''' AddProfileRechercheTo takes both a user id and a group id along with the profile id.
        ''' </summary>
        Sub AddProfileRechercheToUser(ByVal usagerID As Long, ByVal IdProfileRecherche As Long)

        Sub AddProfileRechercheToGroup(ByVal groupID As Long, ByVal IdProfileRecherche As Long)

        '''' --- OPTIONS SELON PROFIL 
        Sub AddProfileRechercheTo(ByVal usagerID As Long, ByVal IdProfileRecherche As Long, ByVal idGroup As Long)
        ''' <summary>
        ''' Returns a String array for a profile id, while AddOptionsToProfileRecherche and
        ''' RemoveOptionsFromProfileRecherche work with Long option ids.
        ''' </summary>
        Function GetOptionsForProfileRecherche(ByVal IdProfileRecherche As Long) As String()

        Sub AddOptionsToProfileRecherche(ByVal optionID As Long, ByVal profileRechercheID As Long)

        Sub RemoveOptionsFromProfileRecherche(ByVal optionID As Long, ByVal profileRechercheID As Long)

    End Interface
End Namespace
