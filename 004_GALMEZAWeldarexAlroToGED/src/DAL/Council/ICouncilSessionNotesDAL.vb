' Data access contract for council session notes, adding a read of one user's notes for a single
' council session id.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionNotesDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSessionNotes)

#Region "Get"
        Function GetNotesForMember(ByVal user As String, ByVal councilSessionID As Long) As Commun.SortableBindingList(Of CouncilSessionNotes)
#End Region

    End Interface
End Namespace
