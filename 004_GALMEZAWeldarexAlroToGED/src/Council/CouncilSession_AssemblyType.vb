' Business entity for a council session assembly type, holding a convention ID and two titles;
' both titles start as empty strings rather than Nothing, and the ID starts at 0.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Namespace Council

    Public Class CouncilSession_AssemblyType
        Inherits BusinessEntity

        Private _ConventionId As Int64
        Private _Title As String = String.Empty
        Private _Title2 As String = String.Empty

        Public Property ConventionId() As Int64
            Get
                Return _ConventionId
            End Get
            Set(ByVal value As Int64)
                _ConventionId = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        Public Property Title2() As String
            Get
                Return _Title2
            End Get
            Set(ByVal value As String)
                _Title2 = value
            End Set
        End Property

    End Class

End Namespace
