' Holds a membership account as a plain data record and converts it to and from ASP.NET's
' MembershipUser. Through GEDEntite it also carries the base audit stamps, and CreerLe serves as
' the creation date when no MembershipUser supplied one. The record adds fields that
' MembershipUser lacks, such as password, answer, failure counters, Id and several others, which
' only callers fill in. MembershipUserDataCollection turns a list of these records into a
' MembershipUserCollection for a given provider.
Imports System.web.security

Public Class MembershipUserData
    Inherits GEDEntite

    Dim m_username As String = String.Empty 'unique
    Dim m_application As String = String.Empty
    Dim m_email As String = String.Empty
    Dim m_commentaire As String = String.Empty
    Dim m_password As String = String.Empty
    Dim m_passwordQuestion As String = String.Empty
    Dim m_passwordReponse As String = String.Empty
    Dim m_estApprouve As Boolean
    ''' <summary>
    ''' Dates not assigned by a constructor or a setter stay at DateTime.MinValue.
    ''' </summary>
    Dim m_dateDerniereActivite As DateTime = DateTime.MinValue
    Dim m_dateDernierLogin As DateTime = DateTime.MinValue
    Dim m_datePassword As DateTime = DateTime.MinValue
    Dim m_estEnLigne As Boolean
    Dim m_estBarre As Boolean
    Dim m_dateBarre As DateTime = DateTime.MinValue
    Dim m_nombreEchecPassword As Integer
    Dim m_dateDebutEchecPassword As DateTime = DateTime.MinValue
    Dim m_nombreEchecQuestion As Integer
    Dim m_dateDebutEchecQuestion As DateTime = DateTime.MinValue

    Dim m_id As Long 'Refnum du membre
    ''' <summary>
    ''' These three strings have no initializer, so they start as Nothing, unlike the other strings,
    ''' which start empty.
    ''' </summary>
    Dim m_nomPrenom As String
    Dim m_issystemuser As String
    Dim m_isexpdest As String
    Dim m_whenChangedAD As DateTime
    Dim m_signatureJson As String = String.Empty
    Dim m_isAzureADUser As Boolean = False
    ''' <summary>
    ''' These two fields are set only by the constructor that takes a MembershipUser, and no
    ''' property exposes them. Any other record therefore takes the m_id and CreerLe fallbacks in
    ''' ToMembershipUser.
    ''' </summary>
    Dim m_providerUserKey As Object = Nothing
    Dim m_dateCreation As DateTime = DateTime.MinValue


    ''' <summary>
    ''' Copies only what MembershipUser exposes. Password, answer, failure counters, Id and
    ''' Application keep their defaults. user.CreationDate and user.ProviderUserKey are kept for
    ''' ToMembershipUser.
    ''' </summary>
    Public Sub New(ByVal user As MembershipUser)

        m_username = user.UserName
        m_email = user.Email
        m_commentaire = user.Comment
        m_passwordQuestion = user.PasswordQuestion
        m_estApprouve = user.IsApproved
        m_dateDerniereActivite = user.LastActivityDate
        m_dateDernierLogin = user.LastLoginDate
        m_datePassword = user.LastPasswordChangedDate
        m_estEnLigne = user.IsOnline
        m_estBarre = user.IsLockedOut
        m_dateBarre = user.LastLockoutDate
        m_providerUserKey = user.ProviderUserKey
        m_dateCreation = user.CreationDate

    End Sub

    ''' <summary>
    ''' Leaves every field at its default, while GEDEntite's initializers set CreerLe to the
    ''' construction time.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' m_id is passed as the provider key and CreerLe as the creation date. providerName must name
    ''' a configured membership provider, which the MembershipUser constructor checks. A record
    ''' built from a MembershipUser and converted back carries that user's provider key and
    ''' creation date instead.
    ''' </summary>
    Public Function ToMembershipUser(ByVal providerName As String) As MembershipUser
        ' For example, a new record with Id 7 yields provider key 7 and its CreerLe. A record
        ' built from a user whose key is a Guid keeps that Guid even if Id is later set to 7.
        Return New MembershipUser(providerName, m_username, If(m_providerUserKey, m_id), m_email, m_passwordQuestion, m_commentaire, m_estApprouve, m_estBarre, If(m_dateCreation = DateTime.MinValue, CreerLe, m_dateCreation), m_dateDernierLogin, m_dateDerniereActivite, m_datePassword, m_dateBarre)
    End Function

    ''' <summary>
    ''' Setting Id does not change the provider key of a record built from a MembershipUser.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return m_username
        End Get
        Set(ByVal value As String)
            m_username = value
        End Set
    End Property

    ''' <summary>
    ''' This value is never passed to MembershipUser; it lives only in this record.
    ''' </summary>
    Public Property Application() As String
        Get
            Return m_application
        End Get
        Set(ByVal value As String)
            m_application = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return m_email
        End Get
        Set(ByVal value As String)
            m_email = value
        End Set
    End Property

    Public Property Commentaire() As String
        Get
            Return m_commentaire
        End Get
        Set(ByVal value As String)
            m_commentaire = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. It is neither filled from a MembershipUser nor passed back by
    ''' ToMembershipUser.
    ''' </summary>
    Public Property Password() As String
        Get
            Return m_password
        End Get
        Set(ByVal value As String)
            m_password = value
        End Set
    End Property

    Public Property PasswordQuestion() As String
        Get
            Return m_passwordQuestion
        End Get
        Set(ByVal value As String)
            m_passwordQuestion = value
        End Set
    End Property

    Public Property PasswordReponse() As String
        Get
            Return m_passwordReponse
        End Get
        Set(ByVal value As String)
            m_passwordReponse = value
        End Set
    End Property

    ''' <summary>
    ''' These setters store values without calling MarkDirty, so GEDEntite's IsDirty does not
    ''' reflect changes made here.
    ''' </summary>
    Public Property EstApprouve() As Boolean
        Get
            Return m_estApprouve
        End Get
        Set(ByVal value As Boolean)
            m_estApprouve = value
        End Set
    End Property

    Public Property DateDerniereActivite() As DateTime
        Get
            Return m_dateDerniereActivite
        End Get
        Set(ByVal value As DateTime)
            m_dateDerniereActivite = value
        End Set
    End Property

    Public Property DateDernierLogin() As DateTime
        Get
            Return m_dateDernierLogin
        End Get
        Set(ByVal value As DateTime)
            m_dateDernierLogin = value
        End Set
    End Property

    Public Property DatePassword() As DateTime
        Get
            Return m_datePassword
        End Get
        Set(ByVal value As DateTime)
            m_datePassword = value
        End Set
    End Property

    ''' <summary>
    ''' This value is filled from IsOnline but not passed back by ToMembershipUser.
    ''' </summary>
    Public Property EstEnLigne() As Boolean
        Get
            Return m_estEnLigne
        End Get
        Set(ByVal value As Boolean)
            m_estEnLigne = value
        End Set
    End Property

    Public Property EstBarre() As Boolean
        Get
            Return m_estBarre
        End Get
        Set(ByVal value As Boolean)
            m_estBarre = value
        End Set
    End Property

    Public Property DateBarre() As DateTime
        Get
            Return m_dateBarre
        End Get
        Set(ByVal value As DateTime)
            m_dateBarre = value
        End Set
    End Property

    ''' <summary>
    ''' The failure counters and their start dates are reached only through these properties;
    ''' neither conversion touches them.
    ''' </summary>
    Public Property NombreEchecPassword() As Integer
        Get
            Return m_nombreEchecPassword
        End Get
        Set(ByVal value As Integer)
            m_nombreEchecPassword = value
        End Set
    End Property

    Public Property DateDebutEchecPassword() As DateTime
        Get
            Return m_dateDebutEchecPassword
        End Get
        Set(ByVal value As DateTime)
            m_dateDebutEchecPassword = value
        End Set
    End Property

    Public Property NombreEchecQuestion() As Integer
        Get
            Return m_nombreEchecQuestion
        End Get
        Set(ByVal value As Integer)
            m_nombreEchecQuestion = value
        End Set
    End Property

    Public Property DateDebutEchecQuestion() As DateTime
        Get
            Return m_dateDebutEchecQuestion
        End Get
        Set(ByVal value As DateTime)
            m_dateDebutEchecQuestion = value
        End Set
    End Property

    Public Property NomPrenom() As String
        Get
            ' Assigning to the property name sets the return value, just as Return would.
            NomPrenom = m_nomPrenom
        End Get

        Set(ByVal Value As String)
            m_nomPrenom = Value
        End Set
    End Property


    Public Property IsSystemUser() As String
        Get
            IsSystemUser = m_issystemuser
        End Get

        Set(ByVal Value As String)
            m_issystemuser = Value
        End Set
    End Property

    Public Property IsExpDest() As String
        Get
            IsExpDest = m_isexpdest
        End Get

        Set(ByVal Value As String)
            m_isexpdest = Value
        End Set
    End Property

    Public Property WhenChangedAD() As DateTime
        Get
            WhenChangedAD = m_whenChangedAD
        End Get

        Set(ByVal Value As DateTime)
            m_whenChangedAD = Value
        End Set
    End Property
    Public Property SignatureJson() As String
        Get
            SignatureJson = m_signatureJson
        End Get

        Set(ByVal Value As String)
            m_signatureJson = Value
        End Set
    End Property

    Public Property IsAzureADUser() As Boolean
        Get
            IsAzureADUser = m_isAzureADUser
        End Get

        Set(ByVal Value As Boolean)
            m_isAzureADUser = Value
        End Set
    End Property
    Public Overrides Sub Delete(ByVal objSession As DAL.DALSession)
    End Sub

    Public Overrides Sub Save(ByVal objSession As DAL.DALSession)
    End Sub

End Class

''' <summary>
''' A list of MembershipUserData records that can be converted together with
''' ToMembershipUserCollection.
''' </summary>
Public Class MembershipUserDataCollection
    Inherits SortableBindingList(Of MembershipUserData)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Records are converted in index order with the same provider name, and an empty list gives an
    ''' empty collection. MembershipUserCollection keys entries by user name, so two records with
    ''' the same Username make Add throw.
    ''' </summary>
    Public Function ToMembershipUserCollection(ByVal providerName As String) As MembershipUserCollection
        Dim muc As New MembershipUserCollection
        For i As Integer = 0 To Me.Count - 1
            muc.Add(Me(i).ToMembershipUser(providerName))
        Next
        Return muc
    End Function

End Class
