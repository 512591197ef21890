Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    ''' <summary>
    ''' Assembly types of council sessions: the base DAL members only (both back-ends implement
    ''' Get, GetAll, Save and Delete, reached through GetDAL "councilsessionassemblytype").
    ''' </summary>
    Public Interface ICouncilSessionAssemblyTypeDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_AssemblyType)

    End Interface
End Namespace
