' Data access contract for council attachment notes, extending the generic base contract with two
' reads that return sortable lists.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilAttachmentNotesDAL
        Inherits IBaseDal(Of CouncilAttachmentNote)

#Region "Get"
        Overloads Function [Get](ByVal councilAttachment As Council_Attachment) As Commun.SortableBindingList(Of CouncilAttachmentNote)
        ''' <summary>
        ''' Takes a user name plus a list of Long ids and returns the matching notes.
        ''' </summary>
        Function GetNotesForMember(ByVal user As String, ByVal councilItemNotes As List(Of Long)) As Commun.SortableBindingList(Of CouncilAttachmentNote)
#End Region

    End Interface
End Namespace
