Namespace DAL
    ''' <summary>
    ''' Search methods take typeSearch before textSearch, and both are String, so swapping them
    ''' still compiles. idConvention comes first in FindUsersSecurityBy but after the search text in
    ''' FindUsersAndFunctionsBy.
    ''' </summary>
    Public Interface IUserDataDAL

#Region "Méthodes"

        ''' <summary>
        ''' Permet de passer les critères de recherche pour récupérer une list des UsersBase
        ''' </summary>
        ''' <param name="typeSearch"></param>
        ''' <param name="textSearch"></param>
        ''' <param name="showAbsentUsers"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function FindUsersBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal showAbsentUsers As Boolean) As UserDataList

        ''' <summary>
        ''' Permet de récuperer les usagers selon la securite
        ''' </summary>
        ''' <param name="typeSearch">Prenom, nom, ou nom utilisateur</param>
        ''' <param name="textSearch">Texte pour faire le like</param>
        ''' <param name="idConvention">Id de la convention</param>
        ''' <returns>Collection d'usagers</returns>
        ''' <remarks></remarks>
        Function FindUsersSecurityBy(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As UserDataList

        ''' <summary>
        ''' The three trailing Boolean flags can be mixed up in a positional call without a compile
        ''' error, so passing isExpDestMode, isAddMode and showAbsentUsers by name keeps them apart.
        ''' </summary>
        Function FindUsersAndFunctionsBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal isExpDestMode As Boolean, ByVal isAddMode As Boolean, ByVal showAbsentUsers As Boolean) As UserDataList

        ''' <summary>
        ''' Accepts both a username and an id, and the contract does not say which is used when both
        ''' are set. The two trailing Booleans also swap silently if passed by position.
        ''' </summary>
        Function GetUser(ByVal username As String, ByVal id As Long, ByVal idFunction As Long, ByVal isNomPrenom As Boolean, ByVal isGetUnitAdm As Boolean) As UserData

        ''' <summary>
        ''' Permet de récupérer les usagers de DdOrcle pour les Métadonnées
        ''' </summary>
        ''' <returns>Retourner une collection d'usagers Oracle</returns>
        ''' <remarks>
        ''' 1- La liste UserDataList renvoyée contenant les informations nécessaire
        ''' 2- Aucune erreur anticipée n'est renvoyée par cette fonction
        ''' </remarks>
        Function GetListUserMeta(ByVal isAddMode As Boolean, ByVal insertBlankItem As Boolean) As UserDataList

        ''' <summary>
        ''' Permet de récupérer l'identifiant unique d'un AD user via son email en s'assurant l'unicité et le non doublon
        ''' </summary>
        ''' <param name="mail">mail à passer pour la recherche</param>
        ''' <returns>Identifiant user unique ou Nothing en cas de doublon</returns>
        ''' <remarks>
        ''' 1- En cas de doublon ou non unicité d'identifiants, on log l'erreur en erreur bloquante (cause : saisie clavier),
        ''' le user qui choisira un doublon selon le mail passant verra cette erreur en msg d'erreur qu'il devra résoudre
        ''' 2- Le param est à uniqueUserNameMail pour la compatibilité avec le DAL PG_AUTH
        ''' 3- LE mail est unique selon le critère ou on n'a pas un utilisateur supprimé via l'AD
        ''' </remarks>
        Function GetUniqueUserNameViaMail(ByVal mail As String, ByVal onlyAzureADUsers As Boolean) As String

#End Region

    End Interface
End Namespace
