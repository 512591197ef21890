' Gives callers access to the vote rows of a council session item without touching the data layer
' directly. The class keeps no state of its own: each method obtains a data-access object for the
' DALSession it is given, casts it to the vote interface and forwards its arguments unchanged,
' returning whatever the data layer returns.
Imports System
Imports System.Collections.Generic

Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Council

Public Class CouncilSessionItemVoteFacade
        Inherits Facades(Of ICouncilSessionItemVoteDAL, CouncilSession_ItemVote)

#Region "Properties"

        ''' <summary>
        ''' Resolves the data-access object registered under the key "CouncilSessionItemVote"; CType
        ''' throws InvalidCastException if the factory returns an object that does not implement the
        ''' vote interface.
        ''' </summary>
        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_ItemVote)
            Get
                Return CType(DALFactory.GetDAL(session, "CouncilSessionItemVote"), ICouncilSessionItemVoteDAL)
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The Boolean result and the meaning of newItem come entirely from the data layer; the
        ''' list is passed through as is.
        ''' </summary>
        Public Function SaveAll(ByVal list As SortableBindingList(Of CouncilSession_ItemVote), ByVal councilItemId As Long, ByVal newItem As Boolean, ByVal session As DALSession) As Boolean
            Return CType(CreateDal(session), ICouncilSessionItemVoteDAL).SaveAll(list, councilItemId, newItem)
        End Function

        Public Function GetAllByCouncilItem(councilItemId As Long, ByVal session As DALSession) As SortableBindingList(Of CouncilSession_ItemVote)
            Return CType(CreateDal(session), ICouncilSessionItemVoteDAL).GetAllByCouncilItem(councilItemId)
        End Function

        Public Function HasVoteByCouncilItem(councilItemId As Long, ByVal session As DALSession) As Boolean
            Return CType(CreateDal(session), ICouncilSessionItemVoteDAL).HasVoteByCouncilItem(councilItemId)
        End Function

        Public Function CouncillorPresentInVote(ByVal councilItemId As Long, ByVal councillorId As Long, ByVal session As DALSession) As Boolean
            Return CType(CreateDal(session), ICouncilSessionItemVoteDAL).CouncillorPresentInVote(councilItemId, councillorId)
        End Function

        Public Sub DeleteCouncillorFromVote(ByVal councilItemId As Long, ByVal councillorId As Long, ByVal session As DALSession)
            CType(CreateDal(session), ICouncilSessionItemVoteDAL).DeleteCouncillorFromVote(councilItemId, councillorId)
        End Sub

#End Region

    End Class
End Namespace
