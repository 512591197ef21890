' Holds one note for a council, referenced by CouncilID, with its text and a NoteTypeEnum value.
' The constructor starts with id 0, empty text and NotAChoice, so a new note has no real type
' until one is assigned. Properties store values as given, with no checks, and the shared m_logger
' is created once for the type.
#Region "Imports"

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

Namespace Council

    <System.Serializable()>
    Public Class CouncilSessionNotes
        Inherits NewClass.BusinessEntity

        Shared m_logger As Logger = LoggingManager.GetLogger
        Private _CouncilID As Long
        Public Property CouncilID() As Long
            Get
                Return _CouncilID
            End Get
            Set(ByVal Value As Long)
                _CouncilID = Value
            End Set
        End Property


        Private _Note As String

        Public Property Note() As String
            Get
                Return _Note
            End Get
            Set(ByVal Value As String)
                _Note = Value
            End Set
        End Property

        Private _NoteType As Commun.Enums.NoteTypeEnum
        Public Property NoteType() As Commun.Enums.NoteTypeEnum
            Get
                Return _NoteType
            End Get
            Set(ByVal Value As Commun.Enums.NoteTypeEnum)
                _NoteType = Value
            End Set
        End Property

        Public Sub New()
            CouncilID = 0
            Note = String.Empty
            NoteType = Commun.Enums.NoteTypeEnum.NotAChoice
        End Sub


    End Class
End Namespace
