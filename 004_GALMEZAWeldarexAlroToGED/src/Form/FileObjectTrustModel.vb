' Stores one approver entry of a trust model for an object: which user, in what sort position,
' when they approved and through which delegate. The class has no methods. The constructor only
' sets the delegate id to 0 and RankLevelApprover to False, values those fields would hold anyway.
Namespace Form

    Public Class FileObjectTrustModel
        Inherits Commun.NewClass.BusinessEntity
#Region "Constructor"
        Public Sub New()
            Me.iDDelegateuserApproving = 0
            RankLevelApprover = False
        End Sub
#End Region

#Region "Propreties"
        Private _IdObject As Long
        Public Property IdObject() As Long
            Get
                Return Me._IdObject
            End Get
            Set(ByVal Value As Long)
                Me._IdObject = Value
            End Set
        End Property

        Private _Ids As String
        Public Property Ids() As String
            Get
                Return Me._Ids
            End Get
            Set(ByVal Value As String)
                Me._Ids = Value
            End Set
        End Property

        Private _IdModel As Long
        Public Property IdModel() As Long
            Get
                Return Me._IdModel
            End Get
            Set(ByVal Value As Long)
                Me._IdModel = Value
            End Set
        End Property


        Private _IdUser As Long
        Public Property IdUser() As Long
            Get
                Return Me._IdUser
            End Get
            Set(ByVal Value As Long)
                Me._IdUser = Value
            End Set
        End Property

        Private _IdsUser As String
        Public Property IdsUser() As String
            Get
                Return Me._IdsUser
            End Get
            Set(ByVal Value As String)
                Me._IdsUser = Value
            End Set
        End Property

        ''' <summary>
        ''' Position of this approver among the model's entries. Nothing in this class sorts by it.
        ''' </summary>
        Private _NumberSort As Long
        Public Property NumberSort() As Long
            Get
                Return Me._NumberSort
            End Get
            Set(ByVal Value As Long)
                Me._NumberSort = Value
            End Set
        End Property

        Private _Username As String
        Public Property Username() As String
            Get
                Return Me._Username
            End Get
            Set(ByVal Value As String)
                Me._Username = Value
            End Set
        End Property

        Private _CompleteName As String
        Public Property CompleteName() As String
            Get
                Return Me._CompleteName
            End Get
            Set(ByVal Value As String)
                Me._CompleteName = Value
            End Set
        End Property

        ''' <summary>
        ''' Has no value until an approval time is assigned. Readers must check HasValue before
        ''' reading Value, which throws InvalidOperationException when empty.
        ''' </summary>
        Private _ApprovalDateTime As Nullable(Of DateTime)
        Public Property ApprovalDateTime() As Nullable(Of DateTime)
            Get
                Return Me._ApprovalDateTime
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                Me._ApprovalDateTime = Value
            End Set
        End Property

        ''' <summary>
        ''' Set to 0 by the constructor. Nothing in this class compares it with IdUser.
        ''' </summary>
        Private _iDDelegateuserApproving As Long
        Public Property iDDelegateuserApproving() As Long
            Get
                Return Me._iDDelegateuserApproving
            End Get
            Set(ByVal Value As Long)
                Me._iDDelegateuserApproving = Value
            End Set
        End Property

        Private _RankLevelApprover As Boolean
        'User Can approuve by level of approuver 
        Public Property RankLevelApprover() As Boolean
            Get
                Return Me._RankLevelApprover
            End Get
            Set(ByVal Value As Boolean)
                Me._RankLevelApprover = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
