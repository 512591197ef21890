' Describes a council member: convention id, number, name, email, two denominations, two function
' titles, a president flag and a vote count. It carries two optional inactivity dates:
' InactiveDate is specific to one cycle and CouncilInactiveDate applies across all sessions.
' IsActive checks both against a reference date that defaults to today. RemoveInactiveConcillors
' applies IsActive to prune a list in place. PresentAbsentMember is a separate holder of public
' fields that pairs presence with original and edited president and inactive flags.
Option Explicit On
Option Strict On

#Region "Imports"


Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

Namespace Council

    <Serializable()> Public Class Councillor
        Inherits NewClass.BusinessEntity

#Region "Properties"

        Private _ConventionId As Long
        Public Property ConventionId As Long
            Get
                Return _ConventionId
            End Get
            Set(value As Long)
                _ConventionId = value
            End Set
        End Property

        Private _CouncillorNumber As String
        Public Property CouncillorNumber As String
            Get
                Return _CouncillorNumber
            End Get
            Set(value As String)
                _CouncillorNumber = value
            End Set
        End Property
        Private _CouncillorName As String
        Public Property CouncillorName As String
            Get
                Return _CouncillorName
            End Get
            Set(value As String)
                _CouncillorName = value
            End Set
        End Property
        Private _CouncillorEMail As String
        Public Property CouncillorEMail As String
            Get
                Return _CouncillorEMail
            End Get
            Set(value As String)
                _CouncillorEMail = value
            End Set
        End Property
        Private _CouncillorDenomination As String
        Public Property CouncillorDenomination As String
            Get
                Return _CouncillorDenomination
            End Get
            Set(value As String)
                _CouncillorDenomination = value
            End Set
        End Property
        Private _CouncillorDenomination2 As String
        Public Property CouncillorDenomination2 As String
            Get
                Return _CouncillorDenomination2
            End Get
            Set(value As String)
                _CouncillorDenomination2 = value
            End Set
        End Property
        Private _CouncillorFunctionTitle As String
        Public Property CouncillorFunctionTitle As String
            Get
                Return _CouncillorFunctionTitle
            End Get
            Set(value As String)
                _CouncillorFunctionTitle = value
            End Set
        End Property
        Private _CouncillorFunctionTitle2 As String
        Public Property CouncillorFunctionTitle2 As String
            Get
                Return _CouncillorFunctionTitle2
            End Get
            Set(value As String)
                _CouncillorFunctionTitle2 = value
            End Set
        End Property
        'une date d'inactivité pour un cycle donné (donc une date d'inactivité spécifique à un membre)
        Private _InactiveDate As [Nullable](Of DateTime)
        Public Property InactiveDate() As [Nullable](Of DateTime)
            Get
                Return _InactiveDate
            End Get
            Set(ByVal Value As [Nullable](Of DateTime))
                _InactiveDate = Value
            End Set
        End Property
        Private _President As Boolean
        Public Property President As Boolean
            Get
                Return _President
            End Get
            Set(ByVal Value As Boolean)
                _President = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 1 through the constructor, matching the default CouncillorNumberOfVotes on
        ''' vote records.
        ''' </summary>
        Private _NumberOfVotes As Integer
        Public Property NumberOfVotes() As Integer
            Get
                Return _NumberOfVotes
            End Get
            Set(ByVal Value As Integer)
                _NumberOfVotes = Value
            End Set
        End Property
        ''' <summary>
        ''' A missing reference date, or one equal to DateTime.MinValue, is replaced by Today, which
        ''' has no time part. If InactiveDate is 10:00 today, Today is earlier than it, so the
        ''' councillor still counts as active today and inactive from tomorrow.
        ''' </summary>
        Public Function IsActive(Optional ByVal dateToValidateInactiveCoucillor As [Nullable](Of DateTime) = Nothing) As Boolean
            If (Not dateToValidateInactiveCoucillor.HasValue) OrElse dateToValidateInactiveCoucillor.Value = DateTime.MinValue Then
                dateToValidateInactiveCoucillor = Today
            End If
            'Il est actif si ...
            If (Me.InactiveDate.HasValue AndAlso dateToValidateInactiveCoucillor >= Me.InactiveDate AndAlso Me.InactiveDate <> DateTime.MinValue) _
                                    OrElse Me.CouncilInactiveDate.HasValue Then
                Return False
            Else
                Return True
            End If

        End Function
        ''' <summary>
        ''' Modifies the given list in place and calls IsActive with no argument, so activity is
        ''' judged as of today. An empty list leaves the loop without running.
        ''' </summary>
        Public Shared Sub RemoveInactiveConcillors(ByRef coucillorsList As SortableBindingList(Of Councillor))
            ' Walking from the last index down keeps RemoveAt from shifting items not yet visited;
            ' a forward loop would skip the element after each one removed.
            For i = (coucillorsList.Count - 1) To 0 Step -1
                'Valider si le conseiller doit être éliminé de la liste de conseillers
                If Not coucillorsList.Item(i).IsActive() Then
                    coucillorsList.RemoveAt(i)
                End If
            Next
        End Sub
        'Una date d'incativité qui s'applique à un conseiller de façon général toutes sessions confondues
        Private _CouncilInactiveDate As [Nullable](Of DateTime)
        Public Property CouncilInactiveDate() As [Nullable](Of DateTime)
            Get
                Return _CouncilInactiveDate
            End Get
            Set(ByVal Value As [Nullable](Of DateTime))
                _CouncilInactiveDate = Value
            End Set
        End Property
#End Region


#Region "Constructors"

        ''' <summary>
        ''' Both inactivity dates stay Nothing, so a newly built councillor is active for any date
        ''' until one of them is set.
        ''' </summary>
        Public Sub New()
            ConventionId = 0
            CouncillorNumber = String.Empty
            CouncillorName = String.Empty
            CouncillorEMail = String.Empty
            CouncillorDenomination = String.Empty
            CouncillorDenomination2 = String.Empty
            CouncillorFunctionTitle = String.Empty
            CouncillorFunctionTitle2 = String.Empty
            Me.President = False
            Me.NumberOfVotes = 1
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Plain public fields with no properties or logic, not derived from BusinessEntity and not
    ''' marked Serializable. The ...Ori and ...Edit pairs keep two values of the president and
    ''' inactive flags side by side for each member.
    ''' </summary>
    Public Class PresentAbsentMember
        Public CouncillorID As Long
        Public CouncillorNumber As String
        Public CouncillorName As String
        Public IsPresent As Boolean
        Public IsPresidentOri As Boolean
        Public IsPresidentEdit As Boolean
        Public IsInactiveOri As Boolean
        Public IsInactiveEdit As Boolean

    End Class

End Namespace
