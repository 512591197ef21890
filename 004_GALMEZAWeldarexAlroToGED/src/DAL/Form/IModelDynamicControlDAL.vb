Namespace DAL.Form
    ''' <summary>
    ''' Dynamic controls of form models: the base DAL members only (GetDAL "ModelDynamicControl").
    ''' </summary>
    Public Interface IModelDynamicControlDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.ModelDynamicControl)

    End Interface
End Namespace
