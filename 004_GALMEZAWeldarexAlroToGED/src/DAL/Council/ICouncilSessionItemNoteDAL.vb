' Data access contract for council session item notes: reads by note type or by user, a presence
' check, and a bulk delete keyed by council id.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionItemNoteDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_ItemNote)

#Region "Get"
        Overloads Function [Get](ByVal councilSessionItem As CouncilSession_Item, ByVal noteType As Commun.Enums.NoteTypeEnum) As Commun.SortableBindingList(Of CouncilSession_ItemNote)
        Function GetNotesForMember(ByVal user As String, ByVal councilSessionItemIDList As List(Of Long)) As Commun.SortableBindingList(Of CouncilSession_ItemNote)
        Function HasMembersNotes(ByVal councilID As Long) As Boolean

#End Region

#Region "Delete"
        ''' <summary>
        ''' Works on a whole council in one call rather than on a single item.
        ''' </summary>
        Sub DeleteAllNotesOfCouncil(ByVal councilID As Long)
#End Region

    End Interface
End Namespace
