' Holds one vote-result description for a convention: a 64-bit id, two description texts, a
' display order and a HideNumReso flag. All members are plain stored values with no logic. Only
' Description2 gets an explicit default (""), so Description starts as Nothing while Description2
' starts empty.
#Region "Imports"

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

Namespace Council

    <Serializable()>
    Public Class CouncilSession_ResultVoteDescription
        Inherits NewClass.BusinessEntity
        Private _IdResultVoteDescription As Int64

        Public Property IdResultVoteDescription() As Int64
            Get
                Return _IdResultVoteDescription
            End Get
            Set(ByVal Value As Int64)
                _IdResultVoteDescription = Value
            End Set
        End Property

        Private _ConventionId As Long
        Public Property ConventionId() As Long
            Get
                Return _ConventionId
            End Get
            Set(ByVal Value As Long)
                _ConventionId = Value
            End Set
        End Property

        Private _Description As String
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                _Description = Value
            End Set
        End Property

        ''' <summary>
        ''' Initialised to "" while Description stays Nothing until set, so the two texts behave
        ''' differently in code that tests for Nothing.
        ''' </summary>
        Private _Description2 As String = String.Empty
        Public Property Description2() As String
            Get
                Return _Description2
            End Get
            Set(ByVal Value As String)
                _Description2 = Value
            End Set
        End Property

        ''' <summary>
        ''' Only stores the order value; nothing in this class sorts by it or checks that it is
        ''' unique.
        ''' </summary>
        Private _ItemOrder As Integer
        Public Property ItemOrder() As Integer
            Get
                Return _ItemOrder
            End Get
            Set(ByVal Value As Integer)
                _ItemOrder = Value
            End Set
        End Property
        Private _HideNumReso As Boolean
        Public Property HideNumReso() As Boolean
            Get
                Return _HideNumReso
            End Get
            Set(ByVal Value As Boolean)
                _HideNumReso = Value
            End Set
        End Property

        ''' <summary>
        ''' The empty constructor leaves ids and ItemOrder at 0, HideNumReso at False and
        ''' Description at Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

    End Class

End Namespace
