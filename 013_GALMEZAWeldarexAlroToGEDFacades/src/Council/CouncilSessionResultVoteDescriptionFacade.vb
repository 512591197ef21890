' Looks up a vote-result description for a convention by its text, using a data-access object
' resolved from the given session under the key "councilsessionresultvotedescription".
Imports System

Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council

Public Class CouncilSessionResultVoteDescriptionFacade
    Inherits Facades(Of ICouncilSessionResultVoteDescriptionDAL, CouncilSession_ResultVoteDescription)


#Region "Properties"

    Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_ResultVoteDescription)
        Get
            Return CType(DALFactory.GetDAL(session, "councilsessionresultvotedescription"), ICouncilSessionResultVoteDescriptionDAL)
        End Get
    End Property

#End Region

#Region "Methods"


    ''' <summary>
    ''' Returns a single description object rather than a list; what comes back when no match exists
    ''' is decided by the data layer.
    ''' </summary>
    Public Function GetByDescription(ByVal description As String, ByVal idConvention As Long, ByVal session As DALSession) As CouncilSession_ResultVoteDescription
        Return CType(CreateDal(session), ICouncilSessionResultVoteDescriptionDAL).GetByDescription(description, idConvention)
    End Function


#End Region

End Class
End Namespace
