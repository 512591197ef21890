' Holds one user's profile: identity, language, task and source-state rights, user type, directory
' settings, and IMAP and Google account details, plus read-only properties derived from them. Both
' constructors give every field except DefaultConfidentiality the same defaults. The second one
' then copies the given login into UserName, Nom and Prenom and can make the user an
' administrator. IsAdministrator combines TypeOfUser with AdminAllRepository. Only for an
' administrator limited to specific conventions does it open its own data session and query
' ConventionSecurity. ToProfileInfo and ProfileDataList.ToProfileInfoCollection convert profiles
' to the System.Web.Profile types.
Imports System.Text

Public Class ProfileData
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " Champs "
    Private _ID As Long
    Private _UserName As String
    Private _Nom As String
    Private _Prenom As String
    Private _Langage As String
    Private _Telephone As String
    Private _Poste As String
    ''' <summary>
    ''' Set to the construction time by both constructors, and passed to ProfileInfo as the last
    ''' activity date.
    ''' </summary>
    Private _DateDerniereActivite As DateTime
    Private _IsSystemUser As Boolean
    Private _IsExpDest As Boolean
    ''' <summary>
    ''' New profiles may read tasks but not add, modify or delete them; the three other task flags
    ''' start False.
    ''' </summary>
    Private _IsTasksGrantRead As Boolean
    Private _IsTasksGrantAdd As Boolean
    Private _IsTasksGrantModify As Boolean
    Private _IsTasksGrantDelete As Boolean
    ''' <summary>
    ''' The three source-state read rights all start False.
    ''' </summary>
    Private _IsStateActiveGrant As Boolean
    Private _IsStateSemiActiveGrant As Boolean
    Private _IsStateInactiveGrant As Boolean
    ''Désigne la permission qui donne droit à un usager d'effectuer des extractions ou des archives
    Private _CanExtractionArchiving As Boolean
    ''Désigne la permission qui détermine si un usager est lié au succursale à partir des groupes AD 
    Private _NoSynchroSecurGrp As Boolean
    ''' <summary>
    ''' Neither constructor assigns it, so it stays 0 until set.
    ''' </summary>
    Private _DefaultConfidentiality As Long
    ''' <summary>
    ''' Read by IsAdministrator, TypeOfUserDescription and the Member check in TypeOfUsersList;
    ''' starts as Standard.
    ''' </summary>
    Private _TypeOfUser As Commun.Enums.UserType
    Private _BrancheLDAP As String
    Private _SharedFolderName As String
    Private _DomainPathAD As String
    ''' <summary>
    ''' Read only by IsAdministrator, and only for an administrator with a nonzero convention id;
    ''' True skips the per-convention database query.
    ''' </summary>
    Private _AdminAllRepository As Boolean
    ''' <summary>
    ''' If this is empty or the port is 0, IsIMAPEnabled falls back on the IMAPServer and IMAPPort
    ''' application settings.
    ''' </summary>
    Private _IMAPServer As String
    Private _IMAPPort As Long
    Private _IMAPSSLEnabled As Boolean
    Private _IMAPUserName As String
    Private _IMAPPassword As String
    ''' <summary>
    ''' Starts at 1 in both constructors; this class never reads it.
    ''' </summary>
    Private _IMAPAuthenticateMode As Long
    ''' <summary>
    ''' The GMail and Drive flags count only when both Google credentials are set; see
    ''' IsGoogleLinksEnabled.
    ''' </summary>
    Private _IsGMailLinkEnabled As Boolean
    Private _IsGoogleDriveLinkEnabled As Boolean
    Private _GoogleAccountUserName As String
    Private _GoogleAccountPassword As String
    Private _ConnectToAlroToSimplified As Boolean

#End Region

#Region " Propriétés "
    Public Property ID() As Long
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Long)
            Me._ID = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal Value As String)
            Me._UserName = Value
        End Set
    End Property

    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal Value As String)
            Me._Nom = Value
        End Set
    End Property

    Public Property Prenom() As String
        Get
            Return Me._Prenom
        End Get
        Set(ByVal Value As String)
            Me._Prenom = Value
        End Set
    End Property

    Public Property Langage() As String
        Get
            Return Me._Langage
        End Get
        Set(ByVal Value As String)
            Me._Langage = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return Me._Telephone
        End Get
        Set(ByVal Value As String)
            Me._Telephone = Value
        End Set
    End Property

    Public Property Poste() As String
        Get
            Return Me._Poste
        End Get
        Set(ByVal Value As String)
            Me._Poste = Value
        End Set
    End Property

    Public Property DateDerniereActivite() As DateTime
        Get
            Return Me._DateDerniereActivite
        End Get
        Set(ByVal Value As DateTime)
            Me._DateDerniereActivite = Value
        End Set
    End Property

    Public Property IsSystemUser() As Boolean
        Get
            Return Me._IsSystemUser
        End Get
        Set(ByVal Value As Boolean)
            Me._IsSystemUser = Value
        End Set
    End Property

    Public Property IsExpDest() As Boolean
        Get
            Return Me._IsExpDest
        End Get
        Set(ByVal Value As Boolean)
            Me._IsExpDest = Value
        End Set
    End Property

    Public Property IsTasksGrantRead() As Boolean
        Get
            Return Me._IsTasksGrantRead
        End Get
        Set(ByVal Value As Boolean)
            Me._IsTasksGrantRead = Value
        End Set
    End Property

    Public Property IsTasksGrantAdd() As Boolean
        Get
            Return Me._IsTasksGrantAdd
        End Get
        Set(ByVal Value As Boolean)
            Me._IsTasksGrantAdd = Value
        End Set
    End Property

    Public Property IsTasksGrantModify() As Boolean
        Get
            Return Me._IsTasksGrantModify
        End Get
        Set(ByVal Value As Boolean)
            Me._IsTasksGrantModify = Value
        End Set
    End Property

    Public Property IsTasksGrantDelete() As Boolean
        Get
            Return Me._IsTasksGrantDelete
        End Get
        Set(ByVal Value As Boolean)
            Me._IsTasksGrantDelete = Value
        End Set
    End Property

    ''"Droit de lecture aux sources actives",
    Public Property IsStateActiveGrant() As Boolean
        Get
            Return Me._IsStateActiveGrant
        End Get
        Set(ByVal Value As Boolean)
            Me._IsStateActiveGrant = Value
        End Set
    End Property

    ''"Droit de lecture aux sources semi-actives",
    Public Property IsStateSemiActiveGrant() As Boolean
        Get
            Return Me._IsStateSemiActiveGrant
        End Get
        Set(ByVal Value As Boolean)
            Me._IsStateSemiActiveGrant = Value
        End Set
    End Property

    ''"Droit de lecture aux sources inactives"
    Public Property IsStateInactiveGrant() As Boolean
        Get
            Return Me._IsStateInactiveGrant
        End Get
        Set(ByVal Value As Boolean)
            Me._IsStateInactiveGrant = Value
        End Set
    End Property

    ''Désigne la permission qui donne droit à un usager d'effectuer des extractions ou des archives 
    Public Property CanExtractionArchiving() As Boolean
        Get
            Return Me._CanExtractionArchiving
        End Get
        Set(ByVal Value As Boolean)
            Me._CanExtractionArchiving = Value
        End Set
    End Property

    ''Désigne la permission qui permet de lier dynamiquement un usager à une succursale à partir des groupes AD 
    Public Property NoSynchroSecurGrp() As Boolean
        Get
            Return Me._NoSynchroSecurGrp
        End Get
        Set(ByVal Value As Boolean)
            Me._NoSynchroSecurGrp = Value
        End Set
    End Property

    Public Property DefaultConfidentiality() As Long
        Get
            Return Me._DefaultConfidentiality
        End Get
        Set(ByVal Value As Long)
            Me._DefaultConfidentiality = Value
        End Set
    End Property

    Public Property TypeOfUser() As Commun.Enums.UserType
        Get
            Return Me._TypeOfUser
        End Get
        Set(ByVal Value As Commun.Enums.UserType)
            Me._TypeOfUser = Value
        End Set
    End Property

    Public Property BrancheLDAP() As String
        Get
            Return Me._BrancheLDAP
        End Get
        Set(ByVal Value As String)
            Me._BrancheLDAP = Value
        End Set
    End Property

    Public Property SharedFolderName() As String
        Get
            Return Me._SharedFolderName
        End Get
        Set(ByVal Value As String)
            Me._SharedFolderName = Value
        End Set
    End Property

    Public Property DomainPathAD() As String
        Get
            Return Me._DomainPathAD
        End Get
        Set(ByVal Value As String)
            Me._DomainPathAD = Value
        End Set
    End Property

    Public Property AdminAllRepository() As Boolean
        Get
            Return Me._AdminAllRepository
        End Get
        Set(ByVal Value As Boolean)
            Me._AdminAllRepository = Value
        End Set
    End Property

    Public Property IMAPServer() As String
        Get
            Return Me._IMAPServer
        End Get
        Set(ByVal Value As String)
            Me._IMAPServer = Value
        End Set
    End Property

    Public Property IMAPPort() As Long
        Get
            Return Me._IMAPPort
        End Get
        Set(ByVal Value As Long)
            Me._IMAPPort = Value
        End Set
    End Property

    Public Property IMAPSSLEnabled() As Boolean
        Get
            Return Me._IMAPSSLEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me._IMAPSSLEnabled = Value

        End Set
    End Property

    Public Property IMAPUserName() As String
        Get
            Return Me._IMAPUserName
        End Get
        Set(ByVal Value As String)
            Me._IMAPUserName = Value
        End Set
    End Property

    Public Property IMAPPassword() As String
        Get
            Return Me._IMAPPassword
        End Get
        Set(ByVal Value As String)
            Me._IMAPPassword = Value
        End Set
    End Property

    Public Property IMAPAuthenticateMode() As Long
        Get
            Return Me._IMAPAuthenticateMode
        End Get
        Set(ByVal value As Long)
            Me._IMAPAuthenticateMode = value
        End Set
    End Property

    Public Property IsGMailLinkEnabled() As Boolean
        Get
            Return Me._IsGMailLinkEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me._IsGMailLinkEnabled = Value
        End Set
    End Property

    Public Property IsGoogleDriveLinkEnabled() As Boolean
        Get
            Return Me._IsGoogleDriveLinkEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me._IsGoogleDriveLinkEnabled = Value
        End Set
    End Property

    Public Property GoogleAccountUserName() As String
        Get
            Return Me._GoogleAccountUserName
        End Get
        Set(ByVal Value As String)
            Me._GoogleAccountUserName = Value
        End Set
    End Property

    Public Property GoogleAccountPassword() As String
        Get
            Return Me._GoogleAccountPassword
        End Get
        Set(ByVal Value As String)
            Me._GoogleAccountPassword = Value
        End Set
    End Property

    Public Property ConnectToAlroToSimplified() As Boolean
        Get
            Return Me._ConnectToAlroToSimplified
        End Get
        Set(ByVal Value As Boolean)
            Me._ConnectToAlroToSimplified = Value
        End Set
    End Property

    '' Propriétés dérivées 
    Public ReadOnly Property NomComplet() As String
        Get
            ' The ", " separator is always written, so Nom "Doe" with an empty Prenom gives "Doe,
            ' ", and two empty names give ", ".
            Return Me.Nom & ", " & Me.Prenom
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            ' Builds "Prenom Nom" and skips empty or Nothing parts. A first name alone keeps its
            ' trailing space: Prenom "John" with no Nom gives "John ", and both empty give "".
            Dim sb As New StringBuilder
            If Not String.IsNullOrEmpty(Me.Prenom) Then
                sb.Append(Me.Prenom & " ")
            End If
            If Not String.IsNullOrEmpty(Me.Nom) Then
                sb.Append(Me.Nom)
            End If
            Return sb.ToString()
        End Get
    End Property

    ''Détermine si l'usager a le droit d'aministrer l'objet indiqué par idconvention
    ''le droit d'administrer les objets est conféré par les groupes ou par l'appartenance
    ''à une convention, mais pas par les deux à la fois .
    ''Si l'usager est défini comme administrateur et qu'il est affecté à une convention, 
    ''il ne peut administrer que cette convention. Tout autre objet non associé à cette convention
    ''n'aura pas ses droits d'administration confirmés. Le droit d'accéder à cet objet doit être confirmé 
    ''par les autres moyens que sont les groupes, permissions d'accès sécurisé etc.
    Default Public ReadOnly Property IsAdministrator(ByVal idconvention As Long) As Boolean
        Get
            ' Zero asks for general administrator status, which depends only on TypeOfUser. For a
            ' nonzero convention an administrator with AdminAllRepository gets True at once. Any
            ' other administrator gets True only when GetConventionSecurityAdmin returns 1 or more
            ' for this convention and UserName. Because the property is Default, profile(5) reads
            ' it.
            If idconvention = 0 Then
                If Me.TypeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Administrator Then
                    Return True
                Else
                    Return False
                End If
            Else
                If Me.TypeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Administrator Then
                    If Me.AdminAllRepository = False Then
                        ' The session is opened here, not taken from the caller, and Using closes
                        ' it even though both branches inside return early.
                        Using objSession As Commun.DAL.DALSession = DALFactory.OpenSession()
                            If ConventionSecurity.GetConventionSecurityAdmin(
                                objSession, idconvention, Me.UserName) < 1 Then
                                Return False
                            Else
                                Return True
                            End If
                        End Using
                    Else
                        Return True
                    End If
                End If
            End If

            ' Reached only by a non-administrator asked about a nonzero convention.
            Return False
        End Get
    End Property

    Public ReadOnly Property TypeOfUserDescription() As String
        Get
            Dim sDescription As String = String.Empty

            ' A user type outside these four cases gives String.Empty; a resource key missing from
            ' the resource file makes GetString return Nothing.
            Select Case TypeOfUser
                Case Commun.Enums.UserType.Standard
                    sDescription = My.Resources.ProfileData.ResourceManager.GetString("UserType.Standard")
                Case Commun.Enums.UserType.ViewingOnly
                    sDescription = My.Resources.ProfileData.ResourceManager.GetString("UserType.ViewingOnly")
                Case Commun.Enums.UserType.Member
                    sDescription = My.Resources.ProfileData.ResourceManager.GetString("UserType.Member")
                Case Commun.Enums.UserType.Administrator
                    sDescription = My.Resources.ProfileData.ResourceManager.GetString("UserType.Administrator")
            End Select

            Return sDescription

        End Get
    End Property

    ''Verifie si l'interface IMAP est associé à un compte
    Public ReadOnly Property IsIMAPEnabled() As Boolean

        Get
            ' The profile's own server and port come first. If either is missing, both application
            ' settings must be non-empty to continue. For example, an empty IMAPServer on the
            ' profile with both settings present still goes on to the credential check.
            If String.IsNullOrEmpty(Me.IMAPServer) OrElse Me.IMAPPort = 0 Then
                If (String.IsNullOrEmpty((System.Configuration.ConfigurationManager.AppSettings("IMAPServer"))) OrElse String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("IMAPPort"))) Then
                    Return False
                End If
            End If

            ' User name and password have no configuration fallback; both must be set on the
            ' profile itself.
            If String.IsNullOrEmpty(Me.IMAPUserName) OrElse String.IsNullOrEmpty(Me.IMAPPassword) Then
                Return False
            End If

            Return True

        End Get

    End Property

    ''Verifie si les liens Google sont associés à un compte
    Public ReadOnly Property IsGoogleLinksEnabled() As Boolean
        Get
            ' True only when both Google credentials are non-empty and at least one of the GMail
            ' or Drive flags is on.
            If String.IsNullOrEmpty(Me.GoogleAccountUserName) OrElse String.IsNullOrEmpty(Me.GoogleAccountPassword) OrElse (Me.IsGMailLinkEnabled = False And Me.IsGoogleDriveLinkEnabled = False) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Shared ReadOnly Property TypeOfUsersList(ByVal insertNone As Boolean,
        ByVal typeOfUser As Commun.Enums.UserType, ByVal objSession As Commun.DAL.DALSession) As DataTable
        Get
            ' Builds a list source whose "text" column holds the localized label and whose "value"
            ' column holds the numeric user type, stored as text because the column is typed
            ' String.
            Dim dt As New DataTable
            dt.Columns.Add("text")
            dt.Columns.Add("value", GetType(String))

            If insertNone Then
                ' The optional "none" row uses 0 as its value.
                dt.Rows.Add(My.Resources.ProfileData.ResourceManager.GetString("UserType.None"), 0)
            End If

            ' Rows always come in this order: optional none, Administrator, ViewingOnly, Standard,
            ' then Member when allowed.
            dt.Rows.Add(My.Resources.ProfileData.ResourceManager.GetString("UserType.Administrator"), CInt(GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Administrator))
            dt.Rows.Add(My.Resources.ProfileData.ResourceManager.GetString("UserType.ViewingOnly"), CInt(GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.ViewingOnly))
            dt.Rows.Add(My.Resources.ProfileData.ResourceManager.GetString("UserType.Standard"), CInt(GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Standard))

            ' Member is offered when the given type already is Member, so that value stays in the
            ' list, or when Parametres.HasCspConvInBD returns True for the session.
            If typeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Member OrElse GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.HasCspConvInBD(objSession) Then
                dt.Rows.Add(My.Resources.ProfileData.ResourceManager.GetString("UserType.Member"), CInt(GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Member))
            End If

            Return dt
        End Get
    End Property
#End Region

#Region " Méthodes "
    Public Sub New()
        ' Every string property gets String.Empty rather than Nothing, so the derived properties
        ' and ToProfileInfo can read them on a fresh profile.
        Me.ID = 0
        Me.UserName = String.Empty
        Me.Nom = String.Empty
        Me.Prenom = String.Empty
        Me.Langage = "Fr-CA"
        Me.Telephone = String.Empty
        Me.Poste = String.Empty
        ' Date.Now gives local time, not UTC.
        Me.DateDerniereActivite = Date.Now
        Me.IsSystemUser = True
        Me.IsExpDest = True
        Me.IsTasksGrantRead = True
        Me.IsTasksGrantAdd = False
        Me.IsTasksGrantModify = False
        Me.IsTasksGrantDelete = False
        Me.IsStateActiveGrant = False
        Me.IsStateSemiActiveGrant = False
        Me.IsStateInactiveGrant = False
        Me.CanExtractionArchiving = False
        Me.NoSynchroSecurGrp = False
        Me.TypeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Standard
        Me.BrancheLDAP = String.Empty
        Me.SharedFolderName = String.Empty
        Me.DomainPathAD = String.Empty
        Me.AdminAllRepository = False
        Me.IMAPServer = String.Empty
        Me.IMAPPort = 0
        Me.IMAPSSLEnabled = False
        Me.IMAPUserName = String.Empty
        Me.IMAPPassword = String.Empty
        Me.IMAPAuthenticateMode = 1
        Me.IsGMailLinkEnabled = False
        Me.IsGoogleDriveLinkEnabled = False
        Me.GoogleAccountUserName = String.Empty
        Me.GoogleAccountPassword = String.Empty
        Me.ConnectToAlroToSimplified = False
    End Sub

    Public Sub New(ByVal userName As String, ByVal isAdministrator As Boolean)
        ' Repeats all the defaults of the parameterless constructor before applying its arguments
        ' below, so any changed default must be changed in both constructors.
        Me.ID = 0
        Me.UserName = String.Empty
        Me.Nom = String.Empty
        Me.Prenom = String.Empty
        Me.Langage = "Fr-CA"
        Me.Telephone = String.Empty
        Me.Poste = String.Empty
        Me.DateDerniereActivite = Date.Now
        Me.IsSystemUser = True
        Me.IsExpDest = True
        Me.IsTasksGrantRead = True
        Me.IsTasksGrantAdd = False
        Me.IsTasksGrantModify = False
        Me.IsTasksGrantDelete = False
        Me.IsStateActiveGrant = False
        Me.IsStateSemiActiveGrant = False
        Me.IsStateInactiveGrant = False
        Me.CanExtractionArchiving = False
        Me.NoSynchroSecurGrp = False
        Me.TypeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Standard
        Me.BrancheLDAP = String.Empty
        Me.SharedFolderName = String.Empty
        Me.DomainPathAD = String.Empty
        Me.AdminAllRepository = False
        Me.IMAPServer = String.Empty
        Me.IMAPPort = 0
        Me.IMAPSSLEnabled = False
        Me.IMAPUserName = String.Empty
        Me.IMAPPassword = String.Empty
        Me.IMAPAuthenticateMode = 1
        Me.IsGMailLinkEnabled = False
        Me.IsGoogleDriveLinkEnabled = False
        Me.GoogleAccountUserName = String.Empty
        Me.GoogleAccountPassword = String.Empty
        Me.ConnectToAlroToSimplified = False
        ' The login fills UserName, Nom and Prenom alike. For "jdoe" this gives FullName "jdoe
        ' jdoe" and NomComplet "jdoe, jdoe". Passing Nothing leaves UserName Nothing, which
        ' ToProfileInfo cannot handle.
        Me.UserName = userName
        ' False keeps the Standard type set above; nothing here clears AdminAllRepository, so an
        ' administrator built this way is still limited per convention.
        If isAdministrator Then
            Me.TypeOfUser = GALMEZA.Weldarex.AlroTo.Commun.Enums.UserType.Administrator
        End If
        Me.Nom = userName
        Me.Prenom = userName
        Me.Langage = "Fr-CA"
    End Sub

    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
    End Sub

    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
    End Sub

    ''Réalise la conversion en profil pour la classe ProfileInfo
    Public Function ToProfileInfo() As System.Web.Profile.ProfileInfo
        ' Builds a non-anonymous ProfileInfo: the last activity comes from DateDerniereActivite,
        ' the last update from the base class's ModifieLe, and the size is the user name's length
        ' ("jdoe" gives 4). A Nothing UserName makes .Length throw NullReferenceException.
        Return New System.Web.Profile.ProfileInfo(Me.UserName, False, Me.DateDerniereActivite, MyBase.ModifieLe, Me.UserName.Length)
    End Function
#End Region

    Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' Bindable, sortable collection of profiles that can be converted as a whole to the ASP.NET
''' profile collection type.
''' </summary>
Public Class ProfileDataList
    Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of ProfileData)
    ''Convertit vers le type ProfileInfoCollection

    Public Function ToProfileInfoCollection() As System.Web.Profile.ProfileInfoCollection
        ' Converts each profile through ToProfileInfo in list order; an empty list gives an empty
        ' collection.
        Dim col As New System.Web.Profile.ProfileInfoCollection

        For idx As Integer = 0 To Me.Count - 1
            col.Add(Me.Item(idx).ToProfileInfo)
        Next

        Return col
    End Function

End Class
