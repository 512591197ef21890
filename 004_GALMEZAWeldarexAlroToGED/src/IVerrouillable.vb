''' <summary>
''' Lock contract: the state, time and holder of a lock, a draft flag, and lock and unlock calls by
''' user name.
''' </summary>
Public Interface IVerrouillable
  Property EstVerrouille As Boolean
  Property VerrouilleLe As DateTime
  Property VerrouillePar As String
  Property BrouillonFlag As Boolean
  Sub Verrouiller(ByVal userName As String)
  Sub Deverrouiller(ByVal userName As String, ByVal isAdmin As Boolean)
  Function PeutDeverrouiller(ByVal userName As String, ByVal isAdmin As Boolean) As Boolean
End Interface
