' Data access contract for vote result descriptions, adding a lookup of a single entry by its
' description text within a convention id.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionResultVoteDescriptionDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_ResultVoteDescription)

#Region "Get"
        Function GetByDescription(ByVal description As String, ByVal idConvention As Long) As CouncilSession_ResultVoteDescription
#End Region

    End Interface
End Namespace
