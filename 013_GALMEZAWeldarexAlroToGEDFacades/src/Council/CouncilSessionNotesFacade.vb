' Reads the council session notes that belong to one member, delegating to the notes data layer
' resolved from the caller's DALSession.
Imports System

Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun


Namespace Council

Public Class CouncilSessionNotesFacade
        Inherits Facades(Of ICouncilSessionNotesDAL, CouncilSessionNotes)

#Region "Propriétés"

        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSessionNotes)
            Get
                Return CType(DALFactory.GetDAL(session, "CouncilSessionNotes"), ICouncilSessionNotesDAL)
            End Get
        End Property

#End Region

#Region "Methodes"

        ''' <summary>
        ''' Unlike the other facades here, this method takes the session first; it is used only to
        ''' build the data-access object, while user and councilSessionID are forwarded in that
        ''' order.
        ''' </summary>
        Public Function GetNotesForMember(ByVal session As DALSession, ByVal user As String, ByVal councilSessionID As Long) As SortableBindingList(Of CouncilSessionNotes)
            Return CType(CreateDal(session), ICouncilSessionNotesDAL).GetNotesForMember(user, councilSessionID)
        End Function

#End Region

    End Class
End Namespace
