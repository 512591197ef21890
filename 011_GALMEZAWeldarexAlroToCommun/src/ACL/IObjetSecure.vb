Namespace ACL
    ''' <summary>
    ''' Une interface décrivant un objet susceptible d'être utilisé
    ''' dans un context de permission.
    '''
    ''' Tout objet ayant implémenté cette interface est assujetti
    ''' à disposer d'un controle supplémentaire par permission.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IObjetSecure
        'Méthodes

        ''' <summary>
        ''' Retourne la clé unique de l'objet
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetSID() As String
        ''' <summary>
        ''' Returns the kind of secured object, OBJET or DOSSIER; the enumeration defines only these
        ''' two values.
        ''' </summary>
        Function GetTypeObjetSecure() As ObjetSecureType
        ''' <summary>
        ''' Retourne l'identificateur de l'objet ayant le status "proprietaire"
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetProprietaire() As String

    End Interface
End Namespace
