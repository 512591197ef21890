' Data access contract for votes on council session items, keyed by a council item id: list and
' presence reads, a bulk save, and removal of one councillor.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionItemVoteDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_ItemVote)

#Region "Get"
        Function GetAllByCouncilItem(ByVal councilItemId As Long) As Commun.SortableBindingList(Of CouncilSession_ItemVote)
        Function HasVoteByCouncilItem(ByVal councilItemId As Long) As Boolean
#End Region

#Region "Save"
        ''' <summary>
        ''' Returns a Boolean result; the newItem flag is passed along with the item id.
        ''' </summary>
        Function SaveAll(ByVal list As Commun.SortableBindingList(Of CouncilSession_ItemVote), ByVal councilItemId As Long, ByVal newItem As Boolean) As Boolean
#End Region

#Region "Delete"
        Function CouncillorPresentInVote(ByVal councilItemId As Long, ByVal councillorId As Long) As Boolean
        Sub DeleteCouncillorFromVote(ByVal councilItemId As Long, ByVal councillorId As Long)
#End Region

    End Interface
End Namespace
