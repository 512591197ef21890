' Gives council-attachment notes a facade whose data access object is looked up from the factory
' under the key "CouncilAttachmentNote" for each session. The member-note lookup is forwarded to
' that object after it is cast to the notes interface.
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace Council
Public Class CouncilAttachmentNoteFacade
    Inherits Facades(Of ICouncilAttachmentNotesDAL, CouncilAttachmentNote)

    ''' <summary>
    ''' Retourne la DAL à utiliser en fonction de la session
    ''' </summary>
    ''' <param name="session">session utilisée</param>
    ''' <value></value>
    ''' <returns>la DAL à utiliser</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilAttachmentNote)
        Get
            Return CType(DALFactory.GetDAL(session, "CouncilAttachmentNote"), ICouncilAttachmentNotesDAL)
        End Get
    End Property

    Public Function GetNotesForMember(ByVal session As DALSession, ByVal user As String, ByVal councilAttachmentIds As List(Of Long)) As Commun.SortableBindingList(Of CouncilAttachmentNote)
        ' A DAL is built for the given session. The user and the attachment id list go to it
        ' unchanged, since no check on either is made here.
        Return CType(CreateDal(session), ICouncilAttachmentNotesDAL).GetNotesForMember(user, councilAttachmentIds)
    End Function
End Class
End Namespace
