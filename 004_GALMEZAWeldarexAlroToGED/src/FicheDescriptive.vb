' Describes a stored document that is either a plain file or an email, with the kind held in
' FicheDescriptiveType, which the constructor sets to Fichier. The file data is a file name and a
' content type. The email data covers the sender, the recipients, copies and blind copies, the
' subject, the body text, the delivery time, the email type, and the ID and unique file name of an
' RTF body. IDObjetProperietaire ties the record to the object that owns it, and everything else
' comes from GEDObjet. The class adds no logic beyond these fields and that default.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Web.Script.Serialization
Imports GALMEZA.ActiveReports.Extensions
Imports GALMEZA.Weldarex.AlroTo.Commun.Configurations
Imports GALMEZA.Weldarex.AlroTo.Commun.Application
Imports GALMEZA.Weldarex.AlroTo.Commun.Classes
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.AntiXSSProtection

Public Class FicheDescriptive

    Inherits GEDObjet

#Region "Enums"
    ''' <summary>
    ''' The values start at 1, so 0 is not a named member. That is why the constructor assigns a
    ''' type explicitly.
    ''' </summary>
    Public Enum FicheDescriptiveTypes
        Fichier = 1
        Courriel = 2
    End Enum
#End Region

#Region "Declaration des champs"

    ''' <summary>
    ''' ID of the object this record describes. It stays 0 until a caller sets it.
    ''' </summary>
    Private _IDObjetProperietaire As Long

    Private _FicheDescriptiveType As FicheDescriptiveTypes

    Private _NomFichier As String

    ''' <summary>
    ''' Content type of the stored file, kept as free text.
    ''' </summary>
    Private _TypeContenu As String

    ' Propriétés d'un courriel
    Private _From As String
    ''' <summary>
    ''' The recipient fields are plain strings. Any splitting of several addresses is left to the
    ''' code that fills or reads them.
    ''' </summary>
    Private _SentTo As String
    Private _CopyTo As String
    Private _BlindCopyTo As String
    Private _Subject As String
    Private _Message As String
    ''' <summary>
    ''' DateTime is a value type, so an email whose delivery time was never set reads as
    ''' DateTime.MinValue, not Nothing.
    ''' </summary>
    Private _DeliveredDate As DateTime

    ''' <summary>
    ''' Uses the EMAILTYPE enum declared on Email rather than one of its own.
    ''' </summary>
    Private _TypeEmail As Email.EMAILTYPE

    ''' <summary>
    ''' ID of the RTF body, 0 when none has been set.
    ''' </summary>
    Private _IdBodyRTF As Long

    ''' <summary>
    ''' Kept next to IdBodyRTF so the RTF body can be found by name as well as by ID.
    ''' </summary>
    Private _UniqueFileNameBodyRTF As String

#End Region

#Region "Declaration des proprietes"


    Public Property IDObjetProperietaire() As Long
        Get
            Return _IDObjetProperietaire
        End Get
        Set(ByVal value As Long)
            _IDObjetProperietaire = value
        End Set
    End Property

    Public Property FicheDescriptiveType() As FicheDescriptiveTypes
        Get
            Return _FicheDescriptiveType
        End Get
        Set(ByVal value As FicheDescriptiveTypes)
            _FicheDescriptiveType = value
        End Set
    End Property

    Public Property NomFichier() As String
        Get
            Return _NomFichier
        End Get
        Set(ByVal value As String)
            _NomFichier = value
        End Set
    End Property

    Public Property TypeContenu() As String
        Get
            Return _TypeContenu
        End Get
        Set(ByVal value As String)
            _TypeContenu = value
        End Set
    End Property

    Public Property From() As String
        Get
            Return _From
        End Get
        Set(ByVal value As String)
            _From = value
        End Set
    End Property

    Public Property SentTo() As String
        Get
            Return _SentTo
        End Get
        Set(ByVal value As String)
            _SentTo = value
        End Set
    End Property

    Public Property CopyTo() As String
        Get
            Return _CopyTo
        End Get
        Set(ByVal value As String)
            _CopyTo = value
        End Set
    End Property

    Public Property BlindCopyTo() As String
        Get
            Return _BlindCopyTo
        End Get
        Set(ByVal value As String)
            _BlindCopyTo = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Public Property DeliveredDate() As DateTime
        Get
            Return _DeliveredDate
        End Get
        Set(ByVal value As DateTime)
            _DeliveredDate = value
        End Set
    End Property

    Public Property TypeEmail() As Email.EMAILTYPE
        Get
            Return _TypeEmail
        End Get
        Set(ByVal value As Email.EMAILTYPE)
            _TypeEmail = value
        End Set
    End Property

    Public Property IdBodyRTF() As Long
        Get
            Return _IdBodyRTF
        End Get
        Set(ByVal value As Long)
            _IdBodyRTF = value
        End Set
    End Property

    Public Property UniqueFileNameBodyRTF() As String
        Get
            Return _UniqueFileNameBodyRTF
        End Get
        Set(ByVal value As String)
            _UniqueFileNameBodyRTF = value
        End Set
    End Property

#End Region

    Public Sub New()

        ' Without this line the field would hold 0, which is neither Fichier nor Courriel.
        Me.FicheDescriptiveType = FicheDescriptiveTypes.Fichier

    End Sub

End Class
