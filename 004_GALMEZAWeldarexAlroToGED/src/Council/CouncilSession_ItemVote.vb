' Records one councillor's vote on one council item, keyed by CouncilItemID and CouncillorID. It
' holds whether the councillor took part and whether the vote was for, and copies the councillor's
' name, number, president flag and number of votes. Every property is a plain field with no
' validation or change tracking. The constructor sets defaults, so a new record is a
' non-participating, not-for vote of weight 1.
#Region "Imports"

Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

Namespace Council

    <Serializable()>
    Public Class CouncilSession_ItemVote
        Inherits NewClass.BusinessEntity


        Private _CouncilItemID As Long

        Public Property CouncilItemID() As Long
            Get
                Return _CouncilItemID
            End Get
            Set(ByVal Value As Long)
                _CouncilItemID = Value
            End Set
        End Property
        Private _CouncillorID As Long
        Public Property CouncillorID() As Long
            Get
                Return _CouncillorID
            End Get
            Set(ByVal Value As Long)
                _CouncillorID = Value
            End Set
        End Property
        ''' <summary>
        ''' Nothing here links ParticipateVote and IsFor. With IsFor False the record may mean a
        ''' vote against or no vote at all, so read both flags together.
        ''' </summary>
        Private _ParticipateVote As Boolean
        Public Property ParticipateVote() As Boolean
            Get
                Return _ParticipateVote
            End Get
            Set(ByVal Value As Boolean)
                _ParticipateVote = Value
            End Set
        End Property
        Private _IsFor As Boolean
        Public Property IsFor() As Boolean
            Get
                Return _IsFor
            End Get
            Set(ByVal Value As Boolean)
                _IsFor = Value
            End Set
        End Property
        Private _CouncillorName As String
        Public Property CouncillorName() As String
            Get
                Return _CouncillorName
            End Get
            Set(ByVal Value As String)
                _CouncillorName = Value
            End Set
        End Property
        Private _CouncillorNumber As String
        Public Property CouncillorNumber() As String
            Get
                Return _CouncillorNumber
            End Get
            Set(ByVal Value As String)
                _CouncillorNumber = Value
            End Set
        End Property
        Private _CouncillorPresident As Boolean
        Public Property CouncillorPresident() As Boolean
            Get
                Return _CouncillorPresident
            End Get
            Set(ByVal Value As Boolean)
                _CouncillorPresident = Value
            End Set
        End Property
        ''' <summary>
        ''' Holds how many votes this councillor counts for. It starts at 1 rather than 0, so code
        ''' that sums this field over ballots counts each councillor once unless told otherwise.
        ''' </summary>
        Private _CouncillorNumberOfVotes As Integer
        Public Property CouncillorNumberOfVotes() As Integer
            Get
                Return _CouncillorNumberOfVotes
            End Get
            Set(ByVal Value As Integer)
                _CouncillorNumberOfVotes = Value
            End Set
        End Property


        ''' <summary>
        ''' Strings start as String.Empty rather than Nothing, so display or concatenation code gets
        ''' "" for a record that has not been filled.
        ''' </summary>
        Public Sub New()
            Me.CouncilItemID = 0
            Me.CouncillorID = 0
            Me.ParticipateVote = False
            Me.IsFor = False
            Me.CouncillorName = String.Empty
            Me.CouncillorNumber = String.Empty
            Me.CouncillorPresident = False
            CouncillorNumberOfVotes = 1
        End Sub


    End Class
End Namespace
