' Base class for reaching a directory over System.DirectoryServices. Connection settings and
' credentials are Shared, so every instance in the process uses the same values. An instance binds
' a DirectoryEntry, either injected through ValidDirectoryEntry or opened from the shared
' settings, and builds subtree DirectorySearchers on it. GetCN pulls a common name out of a path
' string.
Imports System.DirectoryServices
Imports System.Web.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Namespace ADUserAuthentication
Public Class ADDataProvider

#Region "Variables De Classe"
    Private Const NULLCONNECTIONSTRING As String = "The connection string cannot be null"
    Private Const NULLUSERNAME As String = "The user name cannot be null"
    Private Const NULLPASSWORD As String = "The password cannot be null"
    Private Const INVALIDCONNECTION As String = "The connection string is not valid"
    ''' <summary>
    ''' Holds the entry most recently bound by GetValidDirectoryEntry; CloseConnectionDirectoryEntry
    ''' closes it and clears it.
    ''' </summary>
    Protected _myDirectoryEntry As System.DirectoryServices.DirectoryEntry = Nothing
#End Region

#Region "Variables Privés"
    Private _directoryentry As DirectoryEntry = Nothing
#End Region

#Region "Variables Shared Privés"
    ''' <summary>
    ''' The Shared fields are process-wide, so setting them from one caller changes the settings for
    ''' every instance.
    ''' </summary>
    Private Shared _connectionstring As String = String.Empty
    Private Shared _authenticationtypes As String = "0"
    Private Shared _password As String = String.Empty
    Private Shared _username As String = String.Empty
    Private Shared _connexionAD As String = String.Empty
    Private Shared _cn As String = String.Empty

#End Region

#Region "Propriétés Shared Publics"
    Public Shared Property ConnectionString() As String
        Get
            Return _connectionstring
        End Get
        Set(ByVal Value As String)
            _connectionstring = Value
        End Set
    End Property

    Public Shared Property AuthenticationType() As String
        Get
            Return _authenticationtypes
        End Get
        Set(ByVal Value As String)
            _authenticationtypes = Value
        End Set
    End Property

    ''' <summary>
    ''' The stored text is converted with CInt into AuthenticationTypes flags, so the default "0"
    ''' gives None. Text that is not numeric throws when this is read.
    ''' </summary>
    Protected ReadOnly Property GetAuthenticationTypes() As Global.System.DirectoryServices.AuthenticationTypes
        Get
            Return CType(CInt(AuthenticationType), Global.System.DirectoryServices.AuthenticationTypes)
        End Get
    End Property


    Public Shared Property [Password]() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Public Shared Property [UserName]() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property

    Public Shared Property ConnexionAD() As String
        Get
            Return _connexionAD
        End Get
        Set(ByVal value As String)
            _connexionAD = value
        End Set
    End Property

    Public Shared Property CNProperty() As String
        Get

            Return _cn
        End Get
        Set(ByVal value As String)
            _cn = value
        End Set
    End Property

#End Region

#Region "Propriétés Publics"
    Public Property ValidDirectoryEntry() As DirectoryEntry
        Get
            Return _directoryentry
        End Get
        Set(ByVal Value As DirectoryEntry)
            _directoryentry = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts only a DirectoryEntry or Nothing; any other object makes DirectCast throw
    ''' InvalidCastException.
    ''' </summary>
    Public WriteOnly Property SetDirectoryEntryObject() As Object
        Set(ByVal value As Object)
            ValidDirectoryEntry = DirectCast(value, DirectoryEntry)
        End Set
    End Property
#End Region

#Region "Fonctions Protégés"
    ''' <summary>
    ''' The connection string is required only when no domain path is given. Checks run in order
    ''' (connection, then password, then user name) and the first failure throws
    ''' NullReferenceException with its message.
    ''' </summary>
    Protected Function IsConnectionParametersValid(ByVal m_username As String, ByVal m_password As String, ByVal domainPathAD As String) As Boolean
        Try
            If String.IsNullOrEmpty(ConnectionString) AndAlso String.IsNullOrEmpty(domainPathAD) Then
                Throw New NullReferenceException(NULLCONNECTIONSTRING)
            End If

            If m_password = Nothing OrElse m_password = "" Then
                Throw New NullReferenceException(NULLPASSWORD)
            End If

            If m_username = Nothing OrElse m_username = "" Then
                Throw New NullReferenceException(NULLUSERNAME)
            End If

        Catch e As Exception
            Throw
        End Try

        Return True
    End Function

    Protected Function GetValidDirectoryEntry(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_AuthenticationTypes As System.DirectoryServices.AuthenticationTypes, ByVal domainPathAD As String) As System.DirectoryServices.DirectoryEntry
        Try


            ' A per-user domain path takes precedence over the shared ConnectionString.
            If Not String.IsNullOrEmpty(domainPathAD) Then
                _myDirectoryEntry = New System.DirectoryServices.DirectoryEntry(domainPathAD, m_UserName, m_Password, m_AuthenticationTypes)
            Else
                _myDirectoryEntry = New System.DirectoryServices.DirectoryEntry(ConnectionString, m_UserName, m_Password, m_AuthenticationTypes)
            End If

            ' Reading NativeObject forces the bind, so bad credentials or paths fail here.
            ' Directory COM errors pass through unchanged, and any other error is wrapped with the
            ' invalid-connection message.
            Dim _dummy As Object = _myDirectoryEntry.NativeObject

        Catch ex As System.DirectoryServices.DirectoryServicesCOMException
            Throw
        Catch e As Exception
            Throw New System.DirectoryServices.ActiveDirectory.ActiveDirectoryOperationException(INVALIDCONNECTION, e)

        End Try

        Return _myDirectoryEntry
    End Function

    Protected Function GetValidDirectoryEntry() As System.DirectoryServices.DirectoryEntry


        'On fait apel à la fonction surchargé avec 4 paramètres pour le retour de la fonction
        Dim objDALSession As DALSession = Commun.GEDEntite.DALFactory.OpenSession()

        Dim domainPathAD As String = String.Empty

        Try
            Dim objProfileProviderDAL As IProfileProviderDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objDALSession, "ProfileProvider"), IProfileProviderDAL)
            ' The domain path comes from the profile of the shared UserName. Any lookup failure
            ' leaves it empty, so the bind falls back to ConnectionString.
            domainPathAD = objProfileProviderDAL.GetProfile(UserName, True).DomainPathAD
        Catch
            ' on laisse vide
        Finally
            If Not objDALSession Is Nothing Then
                objDALSession.Dispose()
            End If
        End Try


        Return GetValidDirectoryEntry(UserName, Password, GetAuthenticationTypes, domainPathAD)
    End Function

    Protected Function GetDirectorySearcher(ByVal filter As String, ByVal myDirectoryEntry As DirectoryEntry) As DirectorySearcher


        ' Entry precedence is the argument first, then ValidDirectoryEntry, then a newly bound
        ' entry from the shared credentials.
        If myDirectoryEntry Is Nothing Then
            If ValidDirectoryEntry Is Nothing Then
                myDirectoryEntry = GetValidDirectoryEntry()
            Else
                myDirectoryEntry = ValidDirectoryEntry
            End If
        End If

        'Instanciation de l'objet de recherche 
        Dim searcher As DirectorySearcher = New DirectorySearcher(myDirectoryEntry)


        'Définition du niveau de recherche
        searcher.SearchRoot = myDirectoryEntry
        searcher.SearchScope = SearchScope.Subtree
        searcher.Filter = filter


        ' limiter le temps pour chercher
        ' The server stops after 25 seconds, and the next line caps results at 1500 entries.
        searcher.ServerTimeLimit = New TimeSpan(0, 0, 25)

        'Définition de la limite de resultat 
        searcher.SizeLimit = 1500


        Return searcher

    End Function

    Protected Function GetDirectorySearcher(ByVal filter As String) As DirectorySearcher

        Return GetDirectorySearcher(filter, Nothing)
    End Function
#End Region

#Region "Fonctions Publics"
    ''' <summary>
    ''' Only the entry bound by GetValidDirectoryEntry is closed; an injected ValidDirectoryEntry is
    ''' left open.
    ''' </summary>
    Public Sub CloseConnectionDirectoryEntry()
        If _myDirectoryEntry IsNot Nothing Then
            _myDirectoryEntry.Close()
            _myDirectoryEntry = Nothing
        End If
    End Sub

    ''' <summary>
    ''' permet d'isoler le cn à partir d'un connectionstring (path) pour faire un configuration solide dans webconfig
    ''' </summary>
    ''' <param name="connectionstring"></param>
    ''' <param name="ADChaineARemplacerPourCN"></param>
    ''' <param name="ADChaineTemporaireDeRemplacementPourCN"></param>
    ''' <param name="ADChaineDeReplacementPourCN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCN(ByVal connectionstring As String, ByVal ADChaineARemplacerPourCN As String, ByVal ADChaineTemporaireDeRemplacementPourCN As String, ByVal ADChaineDeReplacementPourCN As String) As String
        ' Skips "cn=", matched in any case, and the spaces after it. For example, "CN=Admins,dc=ex"
        ' and "...cn= Admins,dc=ex" both yield "Admins,dc=ex". Without "cn=", IndexOf gives -1 and
        ' the cut starts at index 2.
        Dim cn As String = connectionstring.Substring(connectionstring.IndexOf("cn=", StringComparison.OrdinalIgnoreCase) + 3).TrimStart()


        ' Replacement runs only when all three strings are non-empty. Occurrences of the second
        ' argument become the third, e.g. "\," replaced by "#" turns "A\,B,dc=ex" into
        ' "A#B,dc=ex".
        If Not String.IsNullOrEmpty(ADChaineARemplacerPourCN) AndAlso Not String.IsNullOrEmpty(ADChaineTemporaireDeRemplacementPourCN) AndAlso Not String.IsNullOrEmpty(ADChaineDeReplacementPourCN) Then
            If Not String.IsNullOrEmpty(cn) AndAlso cn.Contains(ADChaineARemplacerPourCN) Then
                cn = cn.Replace(ADChaineARemplacerPourCN, ADChaineTemporaireDeRemplacementPourCN)
            End If
        End If

        ' The result is cut at the first comma, so "A#B,dc=ex" gives "A#B". With no comma, IndexOf
        ' returns -1 and Substring throws ArgumentOutOfRangeException.
        Return cn.Substring(0, cn.IndexOf(","))
    End Function

#End Region

End Class
End Namespace
