' Holds one user's identity, function, unit, convention and grant values as plain fields, and
' computes a few read-only views from them. The shared lookups ask GEDEntite.DALFactory for the
' DAL registered under the type name "UserData", cast it to IUserDataDAL and forward their
' arguments unchanged, so all filtering and filling happens in that DAL. Results come back as
' UserData or UserDataList. DateBarre, EstBarre and IdAndIdFunction are worked out on every read
' from the stored administrator flag, bar date and ids, so they stay correct whatever order those
' fields are set in.
Imports System.ComponentModel
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class UserData
    Inherits GEDEntite
    Implements IDisposable

#Region "Attributes"

    Private m_idProfil As Int64
    Private m_idUser As Int64
    ''' <summary>
    ''' String fields start as String.Empty (m_language aside) and dates as DateTime.MinValue, so an
    ''' instance that has not been filled reads as empty text and unset dates rather than Nothing.
    ''' </summary>
    Private m_username As String = String.Empty
    Private m_email As String = String.Empty
    Private m_comment As String = String.Empty

    Private m_isApproved As Boolean
    Private m_dateDernierLogin As DateTime = DateTime.MinValue
    ''' <summary>
    ''' DateTime.MinValue is the unset marker here: DateBarre and EstBarre treat any other value as
    ''' a real bar date.
    ''' </summary>
    Private m_dateBarre As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Read and written through the Nom property; Prenom is held apart in m_Prenom and nothing here
    ''' joins the two.
    ''' </summary>
    Private m_fullName As String = String.Empty
    ''' <summary>
    ''' Besides IsAdministrator, this flag changes what DateBarre and EstBarre return, because both
    ''' read it on every call.
    ''' </summary>
    Private m_isAdministrator As Boolean
    ''' <summary>
    ''' Starts True, so a new instance counts as a system user until IsSystemUser is set to False.
    ''' </summary>
    Private m_issystemuser As Boolean = True
    Private m_isexpdest As Boolean
    ''' <summary>
    ''' Culture name returned by Language until another value is assigned.
    ''' </summary>
    Private m_language As String = "Fr-CA"

    ' Lors d'une recherche d'utilisateur, il y avait possibilite de
    ' recuperer l'information de la fonction de l'utilisateur
    ''' <summary>
    ''' A FunctionId above zero marks a user returned with a function; IdAndIdFunction depends on
    ''' that.
    ''' </summary>
    Private m_functionId As Int64
    Private m_functionTitle As String = String.Empty
    ''' <summary>
    ''' Starts as DateTime.MinValue; nothing in this class reads it except its own property.
    ''' </summary>
    Private m_functionInactiveDate As DateTime = DateTime.MinValue


    Private m_unitAdminCode As String = String.Empty
    ''' <summary>
    ''' Starts True and is only stored and returned through the obsolete IsSynchroSecurGrp; nothing
    ''' in this class recomputes it.
    ''' </summary>
    Private m_synchroSecurGrp As Boolean = True

    Private m_Prenom As String = String.Empty

    ''' <summary>
    ''' Task grant values are opaque strings to this class, which stores and returns them without
    ''' parsing or checking.
    ''' </summary>
    Private m_TasksGrantRead As String = String.Empty
    Private m_TasksGrantAdd As String = String.Empty
    Private m_TasksGrantModify As String = String.Empty
    Private m_TasksGrantDelete As String = String.Empty

    Private m_GroupeNom As String = String.Empty
    ''' <summary>
    ''' Text value, separate from the Boolean m_synchroSecurGrp; neither one is derived from the
    ''' other.
    ''' </summary>
    Private m_NoSynchroSecurGrp As String = String.Empty

    Private m_ProfileSecuriteTitre As String = String.Empty

    ''' <summary>
    ''' The state, unit, confidentiality and convention values below follow the same rule: they are
    ''' kept verbatim, with no parsing or validation.
    ''' </summary>
    Private m_StateActiveGrant As String = String.Empty
    Private m_StateSemiActiveGrant As String = String.Empty
    Private m_StateInactiveGrant As String = String.Empty
    Private m_UnitAdmDescription As String = String.Empty
    Private m_UAGrantRead As String = String.Empty
    Private m_UAGrantAdd As String = String.Empty
    Private m_UAGrantModify As String = String.Empty
    Private m_UAGrantDelete As String = String.Empty
    Private m_UADefault As String = String.Empty
    Private m_ConfidentialityDescription As String = String.Empty
    Private m_ConventionCode As String = String.Empty
    Private m_ConventionGrant As String = String.Empty
    Private m_ConventionGrantAdmin As String = String.Empty

#End Region

#Region "Properties"


    Public Property IdProfil() As Int64
        Get
            Return Me.m_idProfil
        End Get
        Set(ByVal value As Int64)
            Me.m_idProfil = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return Me.m_username
        End Get
        Set(ByVal value As String)
            Me.m_username = value
        End Set
    End Property

    Public Property Prenom() As String
        Get
            Return Me.m_Prenom
        End Get
        Set(ByVal value As String)
            Me.m_Prenom = value
        End Set
    End Property

    Public Property Nom() As String
        Get
            Return Me.m_fullName
        End Get
        Set(ByVal value As String)
            Me.m_fullName = value
        End Set
    End Property

    Public Property IsAdministrator() As Boolean
        Get
            Return Me.m_isAdministrator
        End Get
        Set(ByVal value As Boolean)
            Me.m_isAdministrator = value
        End Set
    End Property

    Public Property IsSystemUser() As Boolean
        Get
            Return Me.m_issystemuser
        End Get
        Set(ByVal value As Boolean)
            Me.m_issystemuser = value
        End Set
    End Property

    Public Property IsExpDest() As Boolean
        Get
            Return Me.m_isexpdest
        End Get
        Set(ByVal value As Boolean)
            Me.m_isexpdest = value
        End Set
    End Property

    Public Property Language() As String
        Get
            Return Me.m_language
        End Get
        Set(ByVal value As String)
            Me.m_language = value
        End Set
    End Property

    Public Property IdUser() As Int64
        Get
            Return Me.m_idUser
        End Get
        Set(ByVal value As Int64)
            Me.m_idUser = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Me.m_email
        End Get
        Set(ByVal value As String)
            Me.m_email = value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return Me.m_comment
        End Get
        Set(ByVal value As String)
            Me.m_comment = value
        End Set
    End Property

    Public Property IsApproved() As Boolean
        Get
            Return Me.m_isApproved
        End Get
        Set(ByVal value As Boolean)
            Me.m_isApproved = value
        End Set
    End Property

    Public Property DateDernierLogin() As DateTime
        Get
            Return Me.m_dateDernierLogin
        End Get
        Set(ByVal value As DateTime)
            Me.m_dateDernierLogin = value
        End Set
    End Property

    Public Property DateBarre() As DateTime
        Get
            ' A set bar date is hidden as DateTime.MinValue for administrators. With a stored date
            ' D and IsAdministrator True, the getter yields MinValue; set IsAdministrator to False
            ' and the same object yields D again.
            If Me.m_dateBarre <> DateTime.MinValue AndAlso Me.m_isAdministrator = True Then
                Return DateTime.MinValue
            Else
                Return Me.m_dateBarre
            End If
        End Get
        Set(ByVal value As DateTime)
            ' Stores the raw date whatever the administrator flag is, which is why a hidden date
            ' comes back once the flag is cleared.
            Me.m_dateBarre = value
        End Set
    End Property

    Public Property FunctionId() As Int64
        Get
            Return Me.m_functionId
        End Get
        Set(ByVal value As Int64)
            Me.m_functionId = value
        End Set
    End Property

    Public Property FunctionTitle() As String
        Get
            Return Me.m_functionTitle
        End Get
        Set(ByVal value As String)
            Me.m_functionTitle = value
        End Set
    End Property

    Public Property FunctionInactiveDate() As DateTime
        Get
            Return Me.m_functionInactiveDate
        End Get
        Set(ByVal value As DateTime)
            Me.m_functionInactiveDate = value
        End Set
    End Property

    Public ReadOnly Property EstBarre() As Boolean
        Get
            ' True only for a non-administrator with a set bar date. Every other case falls off
            ' the end of Get and returns the Boolean default, False. So EstBarre equals DateBarre
            ' <> DateTime.MinValue in all four combinations of flag and date.
            If Me.m_dateBarre <> DateTime.MinValue AndAlso Me.m_isAdministrator = False Then
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a key text from the user id and the function id, so one user listed under two
    ''' functions gives two distinct values.
    ''' </summary>
    Public ReadOnly Property IdAndIdFunction() As String
        Get
            Dim sb As New StringBuilder
            sb.Append(m_idUser.ToString())
            ' Example: IdUser 42 with FunctionId 7 gives "42=7"; with FunctionId 0 or any negative
            ' value the result is just "42".
            If (m_functionId > 0) Then
                sb.Append("=" + m_functionId.ToString())
            End If
            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the unit admin code
    ''' </summary>

    Property UnitAdminCode() As String
        Get
            Return Me.m_unitAdminCode
        End Get
        Set(ByVal value As String)
            ' Trims before storing, so " A1 " is kept as "A1"; assigning Nothing raises
            ' NullReferenceException from Trim.
            Me.m_unitAdminCode = value.Trim()
        End Set
    End Property

    Public ReadOnly Property HasComment() As Boolean
        Get
            ' Goes through the Comment property: Nothing and String.Empty give False, while a
            ' comment made only of spaces counts as present.
            If String.IsNullOrEmpty(Me.Comment) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Because of the Obsolete attribute, every use compiles with a warning; the getter only
    ''' returns the stored flag, which defaults to True.
    ''' </summary>
    <Obsolete("Ce champ ne sera plus recalculé automatiquement, l'information est à mettre à jour directement depuis le serveur de Synchro Securiité Groupe.")>
    Public Property IsSynchroSecurGrp() As Boolean
        Get
            Return Me.m_synchroSecurGrp
        End Get
        Set(ByVal value As Boolean)
            Me.m_synchroSecurGrp = value
        End Set
    End Property

    Public Property TasksGrantRead() As String
        Get
            Return Me.m_TasksGrantRead
        End Get
        Set(ByVal value As String)
            Me.m_TasksGrantRead = value
        End Set
    End Property

    Public Property TasksGrantAdd() As String
        Get
            Return Me.m_TasksGrantAdd
        End Get
        Set(ByVal value As String)
            Me.m_TasksGrantAdd = value
        End Set
    End Property

    Public Property TasksGrantModify() As String
        Get
            Return Me.m_TasksGrantModify
        End Get
        Set(ByVal value As String)
            Me.m_TasksGrantModify = value
        End Set
    End Property

    Public Property TasksGrantDelete() As String
        Get
            Return Me.m_TasksGrantDelete
        End Get
        Set(ByVal value As String)
            Me.m_TasksGrantDelete = value
        End Set
    End Property

    Public Property GroupeNom() As String
        Get
            Return Me.m_GroupeNom
        End Get
        Set(ByVal value As String)
            Me.m_GroupeNom = value
        End Set
    End Property

    Public Property NoSynchroSecurGrp() As String
        Get
            Return Me.m_NoSynchroSecurGrp
        End Get
        Set(ByVal value As String)
            Me.m_NoSynchroSecurGrp = value
        End Set
    End Property

    Public Property ProfileSecuriteTitre() As String
        Get
            Return Me.m_ProfileSecuriteTitre
        End Get
        Set(ByVal value As String)
            Me.m_ProfileSecuriteTitre = value
        End Set
    End Property

    Public Property StateActiveGrant() As String
        Get
            Return Me.m_StateActiveGrant
        End Get
        Set(ByVal value As String)
            Me.m_StateActiveGrant = value
        End Set
    End Property

    Public Property StateSemiActiveGrant() As String
        Get
            Return Me.m_StateSemiActiveGrant
        End Get
        Set(ByVal value As String)
            Me.m_StateSemiActiveGrant = value
        End Set
    End Property


    Public Property StateInactiveGrant() As String
        Get
            Return Me.m_StateInactiveGrant
        End Get
        Set(ByVal value As String)
            Me.m_StateInactiveGrant = value
        End Set
    End Property

    Public Property UnitAdmDescription() As String
        Get
            Return Me.m_UnitAdmDescription
        End Get
        Set(ByVal value As String)
            Me.m_UnitAdmDescription = value
        End Set
    End Property

    Public Property UAGrantRead() As String
        Get
            Return Me.m_UAGrantRead
        End Get
        Set(ByVal value As String)
            Me.m_UAGrantRead = value
        End Set
    End Property

    Public Property UAGrantAdd() As String
        Get
            Return Me.m_UAGrantAdd
        End Get
        Set(ByVal value As String)
            Me.m_UAGrantAdd = value
        End Set
    End Property

    Public Property UAGrantModify() As String
        Get
            Return Me.m_UAGrantModify
        End Get
        Set(ByVal value As String)
            Me.m_UAGrantModify = value
        End Set
    End Property

    Public Property UAGrantDelete() As String
        Get
            Return Me.m_UAGrantDelete
        End Get
        Set(ByVal value As String)
            Me.m_UAGrantDelete = value
        End Set
    End Property

    Public Property UADefault() As String
        Get
            Return Me.m_UADefault
        End Get
        Set(ByVal value As String)
            Me.m_UADefault = value
        End Set
    End Property

    Public Property ConfidentialityDescription() As String
        Get
            Return Me.m_ConfidentialityDescription
        End Get
        Set(ByVal value As String)
            Me.m_ConfidentialityDescription = value
        End Set
    End Property

    Public Property ConventionCode() As String
        Get
            Return Me.m_ConventionCode
        End Get
        Set(ByVal value As String)
            Me.m_ConventionCode = value
        End Set
    End Property

    Public Property ConventionGrant() As String
        Get
            Return Me.m_ConventionGrant
        End Get
        Set(ByVal value As String)
            Me.m_ConventionGrant = value
        End Set
    End Property

    Public Property ConventionGrantAdmin() As String
        Get
            Return Me.m_ConventionGrantAdmin
        End Get
        Set(ByVal value As String)
            Me.m_ConventionGrantAdmin = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Sub Save(ByVal objSession As DALSession)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Throw New NotImplementedException()
    End Sub

#End Region

#Region "Implementation de IDisposable"
    ''' <summary>
    ''' Only calls GC.SuppressFinalize; no field is released or cleared, so the object keeps its
    ''' values after Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Gets the DAL under the name "UserData" and hands the search to it; if the DAL does not
    ''' implement IUserDataDAL, DirectCast throws InvalidCastException. Every shared lookup below
    ''' follows the same pattern.
    ''' </summary>
    Public Shared Function FindUsersBy(ByVal objsession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal showAbsentUsers As Boolean) As UserDataList
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objsession, GetType(UserData).Name), IUserDataDAL).FindUsersBy(typeSearch, textSearch, showAbsentUsers)
    End Function

    ''' <summary>
    ''' Here idConvention comes before the search text, while FindUsersAndFunctionsBy takes it
    ''' after; each method passes its arguments to the DAL in its own order.
    ''' </summary>
    Public Shared Function FindUsersSecurityBy(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As UserDataList
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, GetType(UserData).Name), IUserDataDAL).FindUsersSecurityBy(idConvention, typeSearch, textSearch)
    End Function

    ''' <summary>
    ''' Forwards all six search options in the same order; isExpDestMode, isAddMode and
    ''' showAbsentUsers take effect in the DAL, not here.
    ''' </summary>
    Public Shared Function FindUsersAndFunctionsBy(objsession As DALSession, typeSearch As String, textSearch As String, idConvention As Long, isExpDestMode As Boolean, isAddMode As Boolean, showAbsentUsers As Boolean) As UserDataList
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objsession, GetType(UserData).Name), IUserDataDAL).FindUsersAndFunctionsBy(typeSearch, textSearch, idConvention, isExpDestMode, isAddMode, showAbsentUsers)
    End Function

    ''' <summary>
    '''  Obtenir un utilisateur par username ou par Nom et prenom
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <param name="username"></param>
    ''' <param name="id"></param>
    ''' <param name="idFunction"></param>
    ''' <param name="isNomPrenom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUser(ByVal objSession As DALSession, ByVal username As String, ByVal id As Int64, ByVal idFunction As Long, ByVal isNomPrenom As Boolean) As UserData
        ' Passes False for isGetUnitAdm, so this overload behaves like the six-argument GetUser
        ' called with isGetUnitAdm set to False.
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, GetType(UserData).Name), IUserDataDAL).GetUser(username, id, idFunction, isNomPrenom, False)
    End Function

    ''' <summary>
    '''  Obtenir un utilisateur par username ou par Nom et prenom 
    '''  et sa liste d'unites administratives
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <param name="username"></param>
    ''' <param name="id"></param>
    ''' <param name="idFunction"></param>
    ''' <param name="isNomPrenom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUser(ByVal objSession As DALSession, ByVal username As String, ByVal id As Int64, ByVal idFunction As Long, ByVal isNomPrenom As Boolean, ByVal isGetUnitAdm As Boolean) As UserData
        ' Forwards isGetUnitAdm as given; otherwise it is the same call as the five-argument
        ' overload.
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, GetType(UserData).Name), IUserDataDAL).GetUser(username, id, idFunction, isNomPrenom, isGetUnitAdm)
    End Function

    ''' <summary>
    ''' insertBlankItem is only forwarded; any blank entry in the result comes from the DAL, not
    ''' from this method.
    ''' </summary>
    Public Shared Function GetListUserMeta(objsession As DALSession, isAddMode As Boolean, insertBlankItem As Boolean) As UserDataList
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objsession, GetType(UserData).Name), IUserDataDAL).GetListUserMeta(isAddMode, insertBlankItem)
    End Function

    Public Shared Function GetPrintUsersList() As SortableBindingList(Of UserData)
        ' Needs no session and never reaches the DAL; each call returns a new, empty list.
        Return New SortableBindingList(Of UserData)()
    End Function

    Public Shared Function GetPrintUsersSecurityList() As SortableBindingList(Of UserData)
        ' Like GetPrintUsersList, this returns a new, empty list on every call, without a session.
        Return New SortableBindingList(Of UserData)()
    End Function

    Public Shared Function GetUniqueUserNameViaMail(ByVal objSession As DALSession, ByVal mail As String, ByVal onlyADUsers As Boolean) As String
        ' Returns the DAL's string unchanged; what comes back when no user, or more than one,
        ' matches the mail depends on the DAL.
        Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, GetType(UserData).Name), IUserDataDAL).GetUniqueUserNameViaMail(mail, onlyADUsers)
    End Function

End Class
