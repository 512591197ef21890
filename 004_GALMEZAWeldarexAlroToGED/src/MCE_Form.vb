' Holds the text of one submitted form, linked to an email record by its id and tagged with the
' kind of form it is.
Imports System.Web
Imports System.Runtime.CompilerServices
Imports NewtonSoft.JSON
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MCE_Form
#Region "Attributes"

    Private m_ID As Long

    ''' <summary>
    ''' Refers to the related email record and is filled by the three-argument constructor.
    ''' </summary>
    Private m_ID_Email As Long

    Private m_FormType As eFORMTYPE

    Private m_FormText As String

#End Region ' Attributes

#Region "PropertiesLoad"

    Public Property Id() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
        End Set
    End Property

    Public Property Id_Email() As Long
        Get
            Return m_ID_Email
        End Get
        Set(ByVal Value As Long)
            m_ID_Email = Value
        End Set
    End Property

    Public Property FormType() As eFORMTYPE
        Get
            Return m_FormType
        End Get
        Set(ByVal Value As eFORMTYPE)
            m_FormType = Value
        End Set
    End Property

    Public Property FormText() As String
        Get
            Return m_FormText
        End Get
        Set(ByVal Value As String)
            m_FormText = Value
        End Set
    End Property

    Public Enum eFORMTYPE
        NousJoindre = 1
        ''' <summary>
        ''' Takes the value 2, after NousJoindre = 1, so an unset FormType of 0 matches neither
        ''' member.
        ''' </summary>
        Voeux
    End Enum

#End Region ' PropertiesLoad

#Region "New"

    ''' <summary>
    ''' Leaves both ids at 0, FormType at 0 and FormText Nothing until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Does not set Id, which stays 0.
    ''' </summary>
    Public Sub New(ByVal IdEmail As Long, FormType As eFORMTYPE, FormText As String)
        Me.Id_Email = IdEmail
        Me.FormType = FormType
        Me.FormText = FormText
    End Sub

#End Region

End Class
