' Searches councillors through the councillor data layer, passing a search type, search text,
' convention id and inactive-date options straight through on each call.
Imports System

Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Council
Public Class CouncillorFacade
    Inherits Facades(Of ICouncillorDAL, Councillor)

        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of Councillor)
            Get
                Return CType(DALFactory.GetDAL(session, "councillor"), ICouncillorDAL)
            End Get
        End Property

        ''' <summary>
        ''' The session is used only to create the data-access object and is not passed on; the
        ''' other arguments keep their order, a caller that omits councilSessionID sends 0, and the
        ''' nullable date is forwarded as given, including Nothing.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String,
                               ByVal idConvention As Long, ByVal session As DALSession,
                               ByVal manageInactiveDate As Boolean, ByVal dateToValidateInactiveCoucillor? As Date,
                               Optional ByVal councilSessionID As Long = 0) As SortableBindingList(Of Councillor)
            Return CType(CreateDal(session), ICouncillorDAL).GetAll(typeSearch, textSearch, idConvention, manageInactiveDate, dateToValidateInactiveCoucillor, councilSessionID)
        End Function

    End Class
End Namespace
