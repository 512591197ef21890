''' <summary>
''' Topics are keyed by a string id and a language code, so one topicId can hold several
''' localized texts.
''' </summary>
Public Interface IHelpProvider
    ''' <summary>
    ''' Obtenir un topic d'aide particulier
    ''' </summary>
    ''' <param name="topicId">Le Id du topic à obtenir</param>
    ''' <param name="lang">Code de langue (fr, en, et cetera)</param>
    ''' <returns>Un objet HelpTopic qui contient le texte localisé du topic</returns>
    ''' <remarks></remarks>
    Function GetHelpTopic(ByVal topicId As String, ByVal lang As String) As HelpTopic
End Interface
