' Binds council-session assembly types to the shared facade base and only supplies the data access
' object, which the factory looks up for the given session under the lowercase key
' "councilsessionassemblytype".
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
Public Class CouncilSessionAssemblyTypeFacade
    Inherits Facades(Of ICouncilSessionAssemblyTypeDAL, CouncilSession_AssemblyType)

    Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_AssemblyType)
        Get
            Return CType(DALFactory.GetDAL(session, "councilsessionassemblytype"), ICouncilSessionAssemblyTypeDAL)
        End Get
    End Property

End Class
End Namespace
