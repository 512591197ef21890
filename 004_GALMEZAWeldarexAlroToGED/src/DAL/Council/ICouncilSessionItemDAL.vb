' Data access contract for items of a council session, adding session-scoped reads, a vote-info
' save and an existence check to the generic base operations.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionItemDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_Item)

#Region "Get"
        Overloads Function GetAll(ByVal councilSession As CouncilSession) As Commun.SortableBindingList(Of CouncilSession_Item)
        Overloads Function [Get](ByVal councilSession As CouncilSession, ByVal itemID As Long, ByVal loadListCouncilItemVote As Boolean) As CouncilSession_Item
        ''' <summary>
        ''' Same shape as the [Get] overload, but looks the item up by an object id rather than an
        ''' item id.
        ''' </summary>
        Function GetByObjectId(ByVal councilSession As CouncilSession, ByVal objectid As Long, ByVal loadListCouncilItemVote As Boolean) As CouncilSession_Item

#End Region

#Region "Save"
        Function SaveInfosVote(ByVal councilSession As CouncilSession_Item) As CouncilSession_Item
        Function ExistsInACouncilSessionProcess(ByVal idObject As Long) As Boolean
#End Region


    End Interface
End Namespace
