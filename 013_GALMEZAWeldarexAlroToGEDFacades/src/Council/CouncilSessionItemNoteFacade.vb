' Exposes council-session item notes through the shared facade base, with the DAL looked up from
' the factory under "CouncilSessionItemNote" for each session. Each extra method builds a DAL for
' the given session, casts it to the notes interface and forwards its arguments unchanged. Between
' them they fetch one user's notes for a list of item ids, ask whether a council has member notes,
' and delete a council's notes.
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
Public Class CouncilSessionItemNoteFacade
    Inherits Facades(Of ICouncilSessionItemNoteDAL, CouncilSession_ItemNote)

    ''' <summary>
    ''' Retourne la DAL à utiliser en fonction de la session
    ''' </summary>
    ''' <param name="session">session utilisée</param>
    ''' <value></value>
    ''' <returns>la DAL à utiliser</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_ItemNote)
        Get
            Return CType(DALFactory.GetDAL(session, "CouncilSessionItemNote"), ICouncilSessionItemNoteDAL)
        End Get
    End Property

    Public Function GetNotesForMember(ByVal session As DALSession, ByVal user As String, ByVal councilSessionItemIDList As List(Of Long)) As Commun.SortableBindingList(Of CouncilSession_ItemNote)
        Return CType(CreateDal(session), ICouncilSessionItemNoteDAL).GetNotesForMember(user, councilSessionItemIDList)
    End Function

    Public Function HasMembersNotes(ByVal session As DALSession, ByVal councilID As Long) As Boolean
        Return CType(CreateDal(session), ICouncilSessionItemNoteDAL).HasMembersNotes(councilID)
    End Function

    Public Sub DeleteAllNotesOfCouncil(ByVal session As DALSession, ByVal councilID As Long)
        ' The deletion goes straight to the DAL with no check here, so a caller wanting to know
        ' whether notes exist can ask HasMembersNotes first.
        CType(CreateDal(session), ICouncilSessionItemNoteDAL).DeleteAllNotesOfCouncil(councilID)
    End Sub

End Class
End Namespace
