' Exposes key phrases of council sessions through the shared facade base and adds one lookup that
' filters by phrase type and convention id; it builds a data-access object per call from the
' caller's session.
Imports System

Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Council

Public Class CouncilSessionKeyPhraseFacade
        Inherits Facades(Of ICouncilSessionKeyPhraseDAL, CouncilSession_KeyPhrase)

        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_KeyPhrase)
            Get
                Return CType(DALFactory.GetDAL(session, "councilsessionkeyphrase"), ICouncilSessionKeyPhraseDAL)
            End Get
        End Property


        ''' <summary>
        ''' Both filters are forwarded unchanged; the session only selects the data-access object.
        ''' </summary>
        Public Function GetByType(ByVal type As KeyPhraseTypeEnum, ByVal idConvention As Long, ByVal session As DALSession) As SortableBindingList(Of CouncilSession_KeyPhrase)
            Return CType(CreateDal(session), ICouncilSessionKeyPhraseDAL).GetByType(type, idConvention)
        End Function

    End Class
End Namespace
