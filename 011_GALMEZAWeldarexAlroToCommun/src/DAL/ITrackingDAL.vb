Namespace DAL
    ''' <summary>
    ''' A logout receives a userid and a guid but no sessionID, so callers must keep what is needed
    ''' to match it to its login.
    ''' </summary>
    Public Interface ITrackingDAL

#Region "Method"

        ''' <summary>
        ''' Méthode utilisée pour tracer la connexion d'un utilisateur.
        ''' </summary>
        ''' <param name="userid">Identifiant de l'utilisateur.</param>
        ''' <remarks></remarks>
        Sub LogIN(ByVal userid As String, ByVal userType As String, ByVal sessionID As String, ByVal guid As String)

        ''' <summary>
        ''' Méthode utilisée pour tracer la deconnexion d'un utilisateur.
        ''' </summary>
        ''' <param name="userid">Identifiant de l'utilisateur.</param>
        ''' <remarks></remarks>
        Sub LogOUT(ByVal userid As String, ByVal userguid As String)

#End Region

    End Interface
End Namespace
