''' <summary>
''' Classe de gestion de données d'une tache
''' </summary>
Public Class TaskAssignedTo
    Implements System.IDisposable

#Region " Attributes "

    ''' <summary>
    ''' Key of this assignment record, set by callers; nothing in the class derives it.
    ''' </summary>
    Private m_idTaskAssignedTo As Long
    Private m_idTask As Long
    Private m_iduser As Long
    Private m_idUserFunction As Long
    ''' <summary>
    ''' Optional user record. When it is set, FullName and Email fall back to it, and Dispose
    ''' disposes it.
    ''' </summary>
    Private m_user As Commun.UserData = Nothing
    ''' <summary>
    ''' Stays empty until it is set directly or filled from User on the first read of Email.
    ''' </summary>
    Private m_email As String = String.Empty
    ''' <summary>
    ''' Stays empty until it is set directly or filled from User.Nom on the first read of FullName.
    ''' </summary>
    Private m_fullName As String = String.Empty
    Private m_groupTask As Long
    ''' <summary>
    ''' Flag held as a digit character. It is '1' or '0' when written through IsCC, and Chr(0) until
    ''' something assigns it.
    ''' </summary>
    Private m_cc As Char
    Private m_isNewInstance As Boolean = False
    ''' <summary>
    ''' Second flag, kept in the same digit form as m_cc and read through IsCCC.
    ''' </summary>
    Private m_ccc As Char

#End Region

#Region " Properties "

    Public Property IdTaskAssignedTo As Long
        Get
            Return m_idTaskAssignedTo
        End Get
        Set(ByVal Value As Long)
            m_idTaskAssignedTo = Value
        End Set
    End Property

    Public Property IdTask() As Long
        Get
            Return m_idTask
        End Get
        Set(ByVal value As Long)
            m_idTask = value
        End Set
    End Property

    Public Property IdUser() As Long
        Get
            Return m_iduser
        End Get
        Set(ByVal value As Long)
            m_iduser = value
        End Set
    End Property
    Public Property IdUserFunction() As Long
        Get
            Return m_idUserFunction
        End Get
        Set(ByVal value As Long)
            m_idUserFunction = value
        End Set
    End Property

    Public Property User() As GALMEZA.Weldarex.AlroTo.Commun.UserData
        Get
            Return m_user
        End Get
        Set(ByVal value As Commun.UserData)
            m_user = value
        End Set
    End Property

    Public Property GroupTask() As Long
        Get
            Return m_groupTask
        End Get
        Set(ByVal value As Long)
            m_groupTask = value
        End Set
    End Property

    Public Property FullName() As String
        Get
            ' Lazy fill: User.Nom is copied only when the name is empty and a User is attached.
            ' After that the copy is cached, so attaching another User does not change the name
            ' until FullName is set back to an empty string.
            If String.IsNullOrEmpty(m_fullName) AndAlso (Not Me.User Is Nothing) Then
                m_fullName = User.Nom
            End If
            Return m_fullName
        End Get
        Set(ByVal Value As String)
            m_fullName = Value
        End Set
    End Property

    Public Property Email As String
        Get
            ' Same lazy rule as FullName. User.Email is copied once into m_email and returned from
            ' then on.
            If String.IsNullOrEmpty(m_email) AndAlso (Not Me.User Is Nothing) Then
                m_email = User.Email
            End If
            Return m_email
        End Get
        Set(ByVal value As String)
            m_email = value
        End Set
    End Property

    Public Property CC As Char
        Get
            Return m_cc
        End Get
        Set(ByVal value As Char)
            m_cc = value
        End Set
    End Property

    Public Property IsCC() As Boolean
        Get
            Try
                ' Parses the character as a number. For example, '1' gives True and '0' gives
                ' False. The unassigned Chr(0), or any non-digit, makes Integer.Parse throw, and
                ' the getter then returns False.
                Return IIf(Integer.Parse(CC.ToString) > 0, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Stores the digit form, so IsCC = True leaves CC = '1'.
            CC = IIf(value, "1", "0")
        End Set
    End Property

    Public Property CCC As Char
        Get
            Return m_ccc
        End Get
        Set(ByVal value As Char)
            m_ccc = value
        End Set
    End Property

    Public Property IsCCC() As Boolean
        Get
            Try
                ' Same parsing rule as IsCC, applied to CCC. A missing or non-digit value reads as
                ' False.
                Return IIf(Integer.Parse(CCC.ToString) > 0, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal value As Boolean)
            CCC = IIf(value, "1", "0")
        End Set
    End Property

    Public Property IsNewInstance As Boolean
        Get
            Return m_isNewInstance
        End Get
        Set(ByVal value As Boolean)
            m_isNewInstance = value
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Long argument selects this overload, while a Boolean selects the IsNewInstance one. For
    ''' example, New(5) sets IdUser and New(True) sets IsNewInstance.
    ''' </summary>
    Public Sub New(ByVal idUser As Long)
        Me.IdUser = idUser
    End Sub

    Public Sub New(ByVal isNewInstance As Boolean)
        Me.IsNewInstance = isNewInstance
    End Sub

    Public Sub New(ByVal idUser As Long, ByVal fullName As String)
        Me.IdUser = idUser
        Me.FullName = fullName
    End Sub

    Public Sub New(ByVal idUser As Long, ByVal idUserFunction As Long, ByVal fullName As String)
        Me.IdUser = idUser
        Me.IdUserFunction = idUserFunction
        Me.FullName = fullName
    End Sub

    ''' <summary>
    ''' Fills every field the other constructors set. IsCC and IsCCC are stored as '1' or '0' in CC
    ''' and CCC.
    ''' </summary>
    Public Sub New(ByVal idUser As Long, ByVal idUserFunction As Long, ByVal fullName As String, ByVal isCC As Boolean, ByVal isNewInstance As Boolean, ByVal isCCC As Boolean)
        Me.IdUser = idUser
        Me.IdUserFunction = idUserFunction
        Me.FullName = fullName
        Me.IsCC = isCC
        Me.IsNewInstance = isNewInstance
        Me.IsCCC = isCCC
    End Sub

#End Region

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' The attached UserData is treated as owned by this assignment and is disposed with it.
        ' Any other holder of the same instance sees it disposed.
        If Not Me.User Is Nothing Then
            Me.User.Dispose()
        End If
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
