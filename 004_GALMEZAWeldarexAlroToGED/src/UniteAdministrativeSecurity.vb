Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAC
Imports System.Configuration

''' <summary>
''' Cette class représente les autorisation d'une unité administrative pour un utilisateur.
''' </summary>
Public Class UniteAdministrativeSecurity
    Inherits GEDEntite
    Implements IDisposable
#Region "Atributes"
    Private m_userName As String = String.Empty
    Private m_iduniteadministrative As Long
    ''' <summary>
    ''' Grant flags are stored as "O" or "N". Only "O" reads as granted through the Is* properties.
    ''' </summary>
    Private m_grantRead As String = "N"
    Private m_grantAdd As String = "N"
    Private m_grantModify As String = "N"
    Private m_grantDelete As String = "N"
    Private m_default As String = "N"
    Private m_codeUnitAdm As String
    ''' <summary>
    ''' -1 means no confidentiality level is set. SaveAllUniteAdmSecurity treats -1 as unset when it
    ''' decides what to write.
    ''' </summary>
    Private m_idconfidentiality As Long = -1
    Private m_idGroup As Long
    Private m_description As String = String.Empty
    ''' <summary>
    ''' New instances start as NewAdm. Nothing in this class changes State, so callers must set it.
    ''' </summary>
    Private m_state As States = States.NewAdm

    ''' <summary>
    ''' Marks whether a right is being removed, changed or added.
    ''' </summary>
    Enum States
        RemovingAdm 'Suppression
        ExistingAdm 'Modification
        NewAdm 'Ajout
    End Enum
#End Region

#Region "Properties"


    Public Property UserName() As String
        Get
            Return m_userName
        End Get
        Set(ByVal value As String)
            m_userName = value
        End Set
    End Property

    Public Property Iduniteadministrative() As Long
        Get
            Return m_iduniteadministrative
        End Get
        Set(ByVal value As Long)
            m_iduniteadministrative = value
        End Set
    End Property

    Public Property GrantRead() As String
        Get
            Return m_grantRead
        End Get
        Set(ByVal value As String)
            m_grantRead = value
        End Set
    End Property

    ''' <summary>
    ''' Any value other than "O", including Nothing, reads as False. The setter always writes "O" or
    ''' "N".
    ''' </summary>
    Public Property IsGrantRead() As Boolean
        Get
            Try
                Return CBool(IIf(GrantRead = "O", True, False))
            Catch ex As Exception
                Return False
                End Try
        End Get
        Set(ByVal value As Boolean)
            GrantRead = CChar(IIf(value = True, "O", "N"))
        End Set
    End Property

    Public Property GrantAdd() As String
        Get
            Return m_grantAdd
        End Get
        Set(ByVal value As String)
            m_grantAdd = value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same "O"/"N" rule as IsGrantRead.
    ''' </summary>
    Public Property IsGrantAdd() As Boolean
        Get
            Try
                Return CBool(IIf(GrantAdd = "O", True, False))
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            GrantAdd = CChar(IIf(value = True, "O", "N"))
        End Set
    End Property

    Public Property GrantModify() As String
        Get
            Return m_grantModify
        End Get
        Set(ByVal value As String)
            m_grantModify = value
        End Set
    End Property

    Public Property IsGrantModify() As Boolean
        Get
            Try
                Return CBool(IIf(GrantModify = "O", True, False))
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            GrantModify = CChar(IIf(value = True, "O", "N"))
        End Set
    End Property

    Public Property GrantDelete() As String
        Get
            Return m_grantDelete
        End Get
        Set(ByVal value As String)
            m_grantDelete = value
        End Set
    End Property
    Public Property IsGrantDelete() As Boolean
        Get
            Try
                Return CBool(IIf(GrantDelete = "O", True, False))
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            GrantDelete = CChar(IIf(value = True, "O", "N"))
        End Set
    End Property

    Public Property Default_() As String
        Get
            Return m_default
        End Get
        Set(ByVal value As String)
            m_default = value
        End Set
    End Property
    Public Property IsDefault() As Boolean
        Get
            Try
                Return CBool(IIf(Default_ = "O", True, False))
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            Default_ = CChar(IIf(value = True, "O", "N"))
        End Set
    End Property
    Public Property CodeUnitAdm() As String
        Get
            Return m_codeUnitAdm
        End Get
        Set(ByVal value As String)
            m_codeUnitAdm = value
        End Set
    End Property
    Public Property IdConfidentiality() As Long
        Get
            Return m_idconfidentiality
        End Get
        Set(ByVal value As Long)
            m_idconfidentiality = value
        End Set
    End Property
    Public Property IdGroup() As Long
        Get
            Return m_idGroup
        End Get
        Set(ByVal value As Long)
            m_idGroup = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            m_description = value
        End Set
    End Property

    Public Property State() As States
        Get
            Return m_state
        End Get
        Set(ByVal value As States)
            m_state = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Constructeur par défaut
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructeur.
    ''' </summary>
    Public Sub New(ByVal idUniteAdministrative As Long, ByVal codeUnitAdm As String, ByVal descriptionUnitAdm As String)

        ' Grants keep their "N" defaults and confidentiality stays -1. SaveAllUniteAdmSecurity
        ' therefore skips this instance unless a right is set afterwards.
        Me.Iduniteadministrative = idUniteAdministrative
        Me.CodeUnitAdm = codeUnitAdm
        Description = descriptionUnitAdm
    End Sub


    ''' <summary>
    ''' Constructeur.
    ''' </summary>
    Public Sub New(ByVal idUniteAdministrative As Long, ByVal isGrantRead As Boolean, ByVal isGrantAdd As Boolean, ByVal isGrantModify As Boolean, isGrantDelete As Boolean, ByVal isDefault As Boolean, ByVal idConfidentiality As Long)

        ' Goes through the Is* setters so each flag is stored as "O" or "N".
        Me.Iduniteadministrative = idUniteAdministrative
        Me.IsGrantRead = isGrantRead
        Me.IsGrantAdd = isGrantAdd
        Me.IsGrantModify = isGrantModify
        Me.IsGrantDelete = isGrantDelete
        Me.IsDefault = isDefault
        Me.IdConfidentiality = idConfidentiality
    End Sub
    ''' <summary>
    ''' Enregistre l'entité.
    ''' </summary>
    ''' <param name="objSession">Session.</param>
    Public Overrides Sub Save(objSession As DALSession)

        GetIDAL(objSession).SaveUniteAdmSecurity(Me)

    End Sub

    ''' <summary>
    ''' Permet de mettre à jour le droit d'accès de l'utilisateur à une unité administrative.
    ''' </summary>
    ''' <param name="objSession">Session.</param>
    Public Sub Update(objSession As DALSession)
        ' Writes through UpdateUniteAdmSecurity, while Save goes through SaveUniteAdmSecurity.
        ' SaveAllUniteAdmSecurity only uses Save, after deleting every existing right.
        GetIDAL(objSession).UpdateUniteAdmSecurity(Me)
    End Sub

    ''' <summary>
    ''' Supprime l'entité.
    ''' </summary>
    ''' <param name="objSession">Session.</param>
    Public Overrides Sub Delete(objSession As DALSession)
        Throw New NotImplementedException()
    End Sub


    ''' <summary>
    ''' Retourne un droit spécifique pour l'utilisateur en fonction de l'unité administrative..
    ''' </summary>
    ''' <param name="userName">Nom de l'utilisateur.</param>
    ''' <param name="objSession">Session.</param>
    ''' <returns>Un droit spécifique de l'utilisateur à une unité administrative.</returns>
    Public Shared Function GetUniteAdmSecurity(ByVal userName As String, idUniteAdministrative As Long, objSession As DALSession) As UniteAdministrativeSecurity

        Return GetIDAL(objSession).GetUniteAdmSecurity(userName, idUniteAdministrative)

    End Function

    ''' <summary>
    ''' Retourne les droits d'accès à toutes les unités administratives auquel un utilisateur à accès.
    ''' </summary>
    ''' <param name="userName">Nom de l'utilisateur.</param>
    ''' <param name="objSession">Session.</param>
    ''' <param name="getInfosUnitAdm">Détermine si les informations sur l'unité administrative doivent être récupérée (la description).</param>
    ''' <returns>Une liste des droits d'accès.</returns>
    Public Shared Function GetAllUniteAdmSecurity(ByVal userName As String, objSession As DALSession, ByVal idConvention As Long, Optional ByVal getInfosUnitAdm As Boolean = False) As UniteAdministrativeSecurityList

        ' Passes 0 as the group id so that only the user name is given to the DAL.
        Return GetIDAL(objSession).GetAllUniteAdmSecurity(userName, 0, idConvention, getInfosUnitAdm)

    End Function

    ''' <summary>
    ''' Retourne les droits d'accès à toutes les unités administratives auquel un groupe à accès.
    ''' </summary>
    ''' <param name="idGroup">ID du groupe.</param>
    ''' <param name="objSession">Session.</param>
    ''' <param name="getInfosUnitAdm">Détermine si les informations sur l'unité administrative doivent être récupérée (la description).</param>
    ''' <returns>Une liste des droits d'accès.</returns>
    Public Shared Function GetAllUniteAdmSecurity(ByVal idGroup As Long, objSession As DALSession, ByVal idConvention As Long, Optional ByVal getInfosUnitAdm As Boolean = False) As UniteAdministrativeSecurityList

        ' Passes an empty user name so that only the group id is given to the DAL.
        Return GetIDAL(objSession).GetAllUniteAdmSecurity(String.Empty, idGroup, idConvention, getInfosUnitAdm)

    End Function

    ''' <summary>
    ''' Efface tous les droits d'accès aux unités administratives d'un utilisateur.
    ''' </summary>
    ''' <param name="userName">Nom de l'utilisateur.</param>
    ''' <param name="objSession">Session.</param>
    Public Shared Sub DeleteAllUniteAdmSecurity(ByVal userName As String, objSession As DALSession, ByVal idConvention As Long)

        GetIDAL(objSession).DeleteAllUniteAdmSecurity(userName, idConvention)

    End Sub
    ''' <summary>
    ''' Efface tous les droits d'accès aux unités administratives d'un groupe.
    ''' </summary>
    ''' <param name="idGroup">ID du groupe.</param>
    ''' <param name="objSession">Session.</param>
    Public Shared Sub DeleteAllUniteAdmSecurity(ByVal idGroup As Long, objSession As DALSession, ByVal idConvention As Long)

        GetIDAL(objSession).DeleteAllUniteAdmSecurity(idGroup, idConvention)

    End Sub
    ''' <summary>
    ''' Efface tous les droits d'accès aux unités administratives d'un utilisateur.
    ''' </summary>
    ''' <param name="userName">Nom de l'utilisateur.</param>
    ''' <param name="objSession">Session.</param>
    Public Shared Sub DeleteAllUniteAdmSecurity(ByVal userName As String, objSession As DALSession, ByVal idConvention As Long, objProfileUserHistoUtils As ProfileUserHistoUtils)
        ' In Visual Basic, a string compared with Nothing is equal when it is missing or empty.
        ' History is therefore kept unless the setting holds something other than "TRUE". History
        ' is written before the delete, while the rights still exist.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            objProfileUserHistoUtils.SuppressionUnitAdm(objSession, userName, idConvention, 0)
        End If
        GetIDAL(objSession).DeleteAllUniteAdmSecurity(userName, idConvention)

    End Sub
    ''' <summary>
    ''' Efface tous les droits d'accès aux unités administratives d'un groupe.
    ''' </summary>
    ''' <param name="idGroup">ID du groupe.</param>
    ''' <param name="objSession">Session.</param>
    Public Shared Sub DeleteAllUniteAdmSecurity(ByVal idGroup As Long, objSession As DALSession, ByVal idConvention As Long, objProfileUserHistoUtils As ProfileUserHistoUtils)
        ' Follows the same setting rule as the user overload. The group is passed with an empty
        ' user name and the user is passed as 0.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            objProfileUserHistoUtils.SuppressionUnitAdm(objSession, String.Empty, idConvention, idGroup)
        End If
        GetIDAL(objSession).DeleteAllUniteAdmSecurity(idGroup, idConvention)
    End Sub


    ''' <summary>
    ''' Effectue la sauvegarde des droits d'accès.
    ''' </summary>
    ''' <param name="userName">Nom de l'utilisateur.</param>
    ''' <param name="list">Liste des droits d'accès.</param>
    ''' <param name="idConvention">ID de la convention.</param>
    Public Shared Sub SaveAllUniteAdmSecurity(Session As DALSession, ByVal userName As String, ByVal list As UniteAdministrativeSecurityList, ByVal idConvention As Long, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)
        ' The history check stays before the delete below, because once the delete runs, the
        ' rights previously stored for this user are gone. Nothing here opens or commits a
        ' transaction, so whether the delete and the saves succeed or fail together depends on the
        ' caller's session.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Détection des changements de droits sur les unités administratives
            objProfileUserHistoUtils.VerificationModificationUnitAdm(session, List, userName, idConvention, 0)
        End If

        ' Suppression de tous les droits
        DeleteAllUniteAdmSecurity(userName, Session, idConvention)

        ' Sauvegarde des droits
        For Each instance As UniteAdministrativeSecurity In list
            ' The stored set is rebuilt from scratch. Every right of the user in this convention
            ' was deleted above, and only entries with at least one grant, the default flag, or a
            ' confidentiality other than -1 are written back. Example: an entry with all flags at
            ' "N" and confidentiality -1 is dropped, which removes that right.
            If instance.IsGrantRead OrElse instance.IsGrantAdd OrElse instance.IsGrantModify OrElse instance.IsGrantDelete OrElse instance.IsDefault OrElse instance.IdConfidentiality <> -1 Then
                ' Sets the user on each entry that is kept, so the list may arrive without user
                ' names. IdGroup is left as it is.
                instance.UserName = userName
                instance.Save(Session)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Effectue la sauvegarde des droits d'accès.
    ''' </summary>
    ''' <param name="idGroup">ID du groupe.</param>
    ''' <param name="list">Liste des droits d'accès.</param>
    ''' <param name="idConvention">ID de la convention.</param>
    Public Shared Sub SaveAllUniteAdmSecurity(Session As DALSession, ByVal idGroup As Long, ByVal list As UniteAdministrativeSecurityList, ByVal idConvention As Long, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)
        ' Same order and reasoning as the user overload: history is checked first, then everything
        ' for the group is deleted and rebuilt.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Détection des changements de droits sur les unités administratives
            objProfileUserHistoUtils.VerificationModificationUnitAdm(session, List, String.Empty, idConvention, idGroup)
        End If

        ' Suppression de tous les droits
        DeleteAllUniteAdmSecurity(idGroup, Session, idConvention)

        ' Sauvegarde des droits
        For Each instance As UniteAdministrativeSecurity In list
            If instance.IsGrantRead OrElse instance.IsGrantAdd OrElse instance.IsGrantModify OrElse instance.IsGrantDelete OrElse instance.IsDefault OrElse instance.IdConfidentiality <> -1 Then
                ' Ties each entry that is kept to the group. UserName is left as it is.
                instance.IdGroup = idGroup
                instance.Save(Session)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Retourne les identifiants des unités administratives par défaut.
    ''' </summary>
    ''' <returns>Liste des identifiants.</returns>
    Public Shared Function GetAllUniteAdmSecurityDefault(objSession As DALSession, ByVal idConvention As Long) As SortableBindingList(Of Double)

        Return GetIDAL(objSession).GetAllUniteAdmSecurityDefault(idConvention)

    End Function

    ''' <summary>
    ''' Retourne l'unité administrative par défaut de l'utilisatateur.
    ''' </summary>
    ''' <returns>Le droit d'accès à l'unité administrative par défaut.</returns>
    Public Shared Function GetUniteAdmSecurityDefaultForUser(ByVal idConvention As Long, userName As String, objSession As DALSession) As UniteAdministrativeSecurity

        Return GetIDAL(objSession).GetUniteAdmSecurityDefaultForUser(idConvention, userName)

    End Function
    ''' <summary>
    ''' Retourne une liste de tous les codes des unités administratives associées à l'utilisateur
    ''' et possédant le droit de lecture.
    ''' </summary>
    ''' <returns>Liste des codes.</returns>
    Public Shared Function GetUniteAdmCodeGrantReadForUser(idConventionList As List(Of Long), userName As String, objSession As DALSession) As List(Of String)

        Return GetIDAL(objSession).GetUniteAdmCodeGrantReadForUser(idConventionList, userName)

    End Function

    ''' <summary>
    ''' Retourne une instance de l'interface des DAL (Data access layer)
    ''' </summary>
    ''' <param name="objSession">Session.</param>
    ''' <returns>DAL.IUniteAdministrativeSecurityDAL</returns>
    Public Shared Function GetIDAL(objSession As DALSession) As DAL.IUniteAdministrativeSecurityDAL

        ' CType throws InvalidCastException if the DAL registered under
        ' "UniteAdministrativeSecurity" does not implement IUniteAdministrativeSecurityDAL.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "UniteAdministrativeSecurity"), DAL.IUniteAdministrativeSecurityDAL)

    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
''' <summary>
''' Classe de liste des droits d'accès et enregistrement.
''' </summary>
Public Class UniteAdministrativeSecurityList
    Inherits SortableBindingList(Of UniteAdministrativeSecurity)

    ''' <summary>
    ''' Constructeur.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
