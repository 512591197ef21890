' Holds one access entry that links a user name or a group id to a convention, with grant and
' admin flags stored as "O"/"N" strings and exposed as booleans. Shared methods fetch, delete and
' bulk-replace these entries through an IConventionSecurityDAL that DALFactory builds for the
' caller's session. A bulk save replaces everything an owner has: it may first pass the new list
' to the selection-history helper, then deletes all existing entries for that user or group, then
' saves each list item stamped with the owner. The ConserverHistoriqueDetaille app setting decides
' whether the history step runs.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration

Public Class ConventionSecurity
    Inherits GEDEntite


#Region "Attributes & Properties"

    Private m_userName As String = String.Empty
    Public Property UserName As String
        Get
            Return m_userName
        End Get
        Set(value As String)
            m_userName = value
        End Set
    End Property


    Private m_idconvention As Long

    Public Property Idconvention As Long
        Get
            Return m_idconvention
        End Get
        Set(value As Long)
            m_idconvention = value
        End Set
    End Property

    ''' <summary>
    ''' Stored flag for access to the convention: "O" means granted, and the default "N" means not
    ''' granted.
    ''' </summary>
    Private m_grant As String = "N"

    Public Property Grant_ As String
        Get
            Return m_grant
        End Get
        Set(value As String)
            m_grant = value
        End Set
    End Property

    ''' <summary>
    ''' Reads True only when Grant_ is exactly "O"; "N", Nothing or any other text reads False.
    ''' Setting it writes "O" or "N", so the two properties always stay in step.
    ''' </summary>
    Public Property IsGrant As Boolean
        Get
            Try
                Return IIf(Grant_ = "O", True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)
            Grant_ = IIf(value, "O", "N")
        End Set
    End Property

    Private m_codeConvention As String
    Public Property CodeConvention As String
        Get
            Return m_codeConvention
        End Get
        Set(value As String)
            m_codeConvention = value
        End Set
    End Property

    Private m_idGroup As Long
    Public Property IdGroup As Long
        Get
            Return m_idGroup
        End Get
        Set(value As Long)
            m_idGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Admin flag for the convention, with the same "O"/"N" rule as the grant flag and "N" by
    ''' default.
    ''' </summary>
    Private m_grantAdmin As String = "N"

    Public Property GrantAdmin As String
        Get
            Return m_grantAdmin
        End Get
        Set(value As String)
            m_grantAdmin = value
        End Set
    End Property

    Public Property IsGrantAdmin As Boolean
        Get
            Try
                Return IIf(GrantAdmin = "O", True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)
            GrantAdmin = IIf(value, "O", "N")
        End Set
    End Property

#End Region

    Public Sub New()

    End Sub

    Public Sub New(idconvention As Long, codeConvention As String)
        Me.Idconvention = idconvention
        Me.CodeConvention = codeConvention
    End Sub

    ''' <summary>
    ''' Going through IsGrant and IsGrantAdmin turns the booleans into the stored "O"/"N" strings.
    ''' </summary>
    Public Sub New(idconvention As Long, codeConvention As String, isGrant As Boolean, isGrantAdmin As Boolean)
        Me.Idconvention = idconvention
        Me.CodeConvention = codeConvention
        Me.IsGrant = isGrant
        Me.IsGrantAdmin = isGrantAdmin
    End Sub

    ''' <summary>
    ''' The DAL writes the entry with its current UserName or IdGroup, so the owner must be set
    ''' before this call, as SaveAllConventionSecurity does.
    ''' </summary>
    Public Overrides Sub Save(objSession As Commun.DAL.DALSession)
        GetIDAL(objSession).SaveConventionSecurity(Me)
    End Sub

    ''' <summary>
    ''' An entry is not deleted alone: DeleteAllConventionSecurity clears a user's or a group's entries.
    ''' </summary>
    Public Overrides Sub Delete(objSession As Commun.DAL.DALSession)
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Fetches by user: the group id is passed as 0 and the user name carries the filter.
    ''' </summary>
    Public Shared Function GetAllConventionSecurity(userName As String, objSession As DALSession) As SortableBindingList(Of ConventionSecurity)
        Return GetIDAL(objSession).GetAllConventionSecurity(userName, 0)
    End Function

    ''' <summary>
    ''' Fetches by group: the user name is passed as an empty string and the group id carries the
    ''' filter.
    ''' </summary>
    Public Shared Function GetAllConventionSecurity(idGroup As Long, objSession As DALSession) As SortableBindingList(Of ConventionSecurity)
        Return GetIDAL(objSession).GetAllConventionSecurity(String.Empty, idGroup)
    End Function

    Public Shared Sub DeleteAllConventionSecurity(userName As String, objSession As DALSession)
        GetIDAL(objSession).DeleteAllConventionSecurity(userName)
    End Sub

    Public Shared Sub DeleteAllConventionSecurity(idGroup As Long, objSession As DALSession)
        GetIDAL(objSession).DeleteAllConventionSecurity(idGroup)
    End Sub

    ''' <summary>
    ''' Supprimer les données des autorisations de conventions de sécurité existantes pour les utilisateurs.
    ''' </summary>
    ''' <param name="userName">Le nom de l'utilisateur</param>
    ''' <param name="objSession">La session à utiliser pour la BD</param>
    ''' <param name="objProfileUserHistoUtils">L'historique des profiles utilisateurs</param>
    Public Shared Sub DeleteAllConventionSecurity(userName As String, objSession As DALSession, objProfileUserHistoUtils As ProfileUserHistoUtils)
        'Obtenir valeur du clé permettant de vérifier si historique des sélections d'utilisateurs doivent être conservées
        Dim sKeyHistoriqueDetaille As String = ConfigurationManager.AppSettings("ConserverHistoriqueDetaille")
        ' A missing key makes AppSettings return Nothing, and VB compares Nothing as an empty
        ' string, so a missing or empty setting keeps the history just as "TRUE" does; any other
        ' value skips this step.
        If sKeyHistoriqueDetaille = Nothing OrElse sKeyHistoriqueDetaille = "TRUE" Then
            objProfileUserHistoUtils.DeselectionConventionSecurite(objSession)
        End If

        GetIDAL(objSession).DeleteAllConventionSecurity(userName)
    End Sub

    ''' <summary>
    ''' Supprimer les conventions de sécurité données existantes pour un groupe d'utilisateurs.
    ''' </summary>
    ''' <param name="idGroup">L'identifiant du groupe d'utilisateurs</param>
    ''' <param name="objSession">La session à utiliser pour la BD</param>
    ''' <param name="objProfileUserHistoUtils">L'historique des profiles utilisateurs</param>
    Public Shared Sub DeleteAllConventionSecurity(idGroup As Long, objSession As DALSession, objProfileUserHistoUtils As ProfileUserHistoUtils)
        Dim sKeyHistoriqueDetaille As String = ConfigurationManager.AppSettings("ConserverHistoriqueDetaille")
        ' Same setting check as the user overload; the history step runs before the group's
        ' entries are deleted.
        If sKeyHistoriqueDetaille = Nothing OrElse sKeyHistoriqueDetaille = "TRUE" Then
            objProfileUserHistoUtils.DeselectionConventionSecurite(objSession)
        End If

        GetIDAL(objSession).DeleteAllConventionSecurity(idGroup)
    End Sub

    ''' <summary>
    ''' Enregistrer toutes les conventions de sécurité pour un utilisateur;
    ''' </summary>
    Public Shared Sub SaveAllConventionSecurity(objSession As DALSession, userName As String, list As SortableBindingList(Of ConventionSecurity), objProfileUserHistoUtils As ProfileUserHistoUtils)
        'Obtenir valeur du clé permettant de vérifier si historique des sélections d'utilisateurs doivent être conservées
        Dim sKeyHistoriqueDetaille As String = ConfigurationManager.AppSettings("ConserverHistoriqueDetaille")
        ' The new list is checked against the history before the old entries are removed, while
        ' both the stored and the new selections still exist.
        If sKeyHistoriqueDetaille = Nothing OrElse sKeyHistoriqueDetaille = "TRUE" Then
            objProfileUserHistoUtils.VerificationSelectionConventionSecurite(objSession, list)
        End If

        ' Calls the two-argument overload, so the deselection history step is not run a second
        ' time. With an empty list the user ends up with no entries at all.
        DeleteAllConventionSecurity(userName, objSession)
        ' Each entry is stamped with the user name before saving, so entries built without an
        ' owner, for example by the two-argument constructor, are stored for this user.
        For Each conventionSecurity As ConventionSecurity In list
            conventionSecurity.UserName = userName
            conventionSecurity.Save(objSession)
        Next
    End Sub

    ''' <summary>
    ''' Enregistrer toutes les conventions de sécurité pour un groupe;
    ''' </summary>
    Public Shared Sub SaveAllConventionSecurity(objSession As DALSession, idGroup As Long, list As SortableBindingList(Of ConventionSecurity), objProfileUserHistoUtils As ProfileUserHistoUtils)
        'Obtenir valeur du clé permettant de vérifier si historique des sélections d'utilisateurs doivent être conservées
        Dim sKeyHistoriqueDetaille As String = ConfigurationManager.AppSettings("ConserverHistoriqueDetaille")
        If sKeyHistoriqueDetaille = Nothing OrElse sKeyHistoriqueDetaille = "TRUE" Then
            objProfileUserHistoUtils.VerificationSelectionConventionSecurite(objSession, list)
        End If

        ' Clears every entry of the group before writing the new list; the user-name overload is
        ' left alone.
        DeleteAllConventionSecurity(idGroup, objSession)
        For Each conventionSecurity As ConventionSecurity In list
            ' Only IdGroup is set here; UserName keeps whatever value the entry already had.
            conventionSecurity.IdGroup = idGroup
            conventionSecurity.Save(objSession)
        Next
    End Sub

    ''' <summary>
    ''' Looks up the DAL by the "ConventionSecurity" key and casts it; each shared method calls this
    ''' again for the session it is given.
    ''' </summary>
    Shared Function GetIDAL(objSession As DALSession) As IConventionSecurityDAL
        Return DirectCast(DALFactory.GetDAL(objSession, "ConventionSecurity"), IConventionSecurityDAL)
    End Function

    ''' <summary>
    ''' Passes the convention id and user name to the DAL and returns its integer result as is.
    ''' </summary>
    Public Shared Function GetConventionSecurityAdmin(objSession As DALSession, idConvention As Long, username As String) As Integer
        Return GetIDAL(objSession).GetConventionSecurityAdmin(idConvention, username)
    End Function

    ''' <summary>
    ''' Releases nothing; it only stops the finalizer from running for this instance.
    ''' </summary>
    Public Sub Dispose()
        GC.SuppressFinalize(Me)
    End Sub
End Class
