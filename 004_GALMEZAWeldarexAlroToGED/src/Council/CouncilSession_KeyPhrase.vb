' Holds one key phrase for a convention id: a title, a KeyPhraseTypeEnum type and the phrase text.
' TypeID exposes the enum's underlying integer for code that needs a number. There is no
' constructor, so the strings start as Nothing and the type starts at the enum's zero value.
#Region "Imports"

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

Namespace Council

    <System.Serializable()>
    Public Class CouncilSession_KeyPhrase
        Inherits NewClass.BusinessEntity

        Shared m_logger As Logger = LoggingManager.GetLogger

        Private _ConventionId As Long
        Public Property ConventionId() As Long
            Get
                Return _ConventionId
            End Get
            Set(ByVal Value As Long)
                _ConventionId = Value
            End Set
        End Property


        Private _Title As String
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal Value As String)
                _Title = Value
            End Set
        End Property
        Private _Type As Commun.Enums.KeyPhraseTypeEnum
        Public Property Type() As Commun.Enums.KeyPhraseTypeEnum
            Get
                Return _Type
            End Get
            Set(ByVal Value As Commun.Enums.KeyPhraseTypeEnum)
                _Type = Value
            End Set
        End Property
        Private _TextPhrase As String
        Public Property TextPhrase() As String
            Get
                Return _TextPhrase
            End Get
            Set(ByVal Value As String)
                _TextPhrase = Value
            End Set
        End Property
        ''' <summary>
        ''' TypeID is computed from Type on every read and has no setter, so change it through Type.
        ''' If Type holds a member whose underlying value is 2, TypeID returns 2.
        ''' </summary>
        Public ReadOnly Property TypeID As Integer
            Get
                Return CType(Type, Integer)
            End Get
        End Property
    End Class
End Namespace
