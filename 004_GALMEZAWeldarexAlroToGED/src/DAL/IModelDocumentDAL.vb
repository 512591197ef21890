Namespace DAL
    ''' <summary>
    ''' Document models: the base DAL members only (GetDAL "ModelDocument").
    ''' </summary>
    Public Interface IModelDocumentDAL
        Inherits Commun.DAL.IBaseDal(Of ModelDocument)

    End Interface
End Namespace
