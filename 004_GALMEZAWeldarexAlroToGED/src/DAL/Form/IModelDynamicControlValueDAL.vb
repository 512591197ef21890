' Declares value data access on the shared base contract, adding a bulk delete by model id.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL.Form


    Public Interface IModelDynamicControlValueDAL
        Inherits IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.ModelDynamicControlValue)


        Sub DeleteAll(ByVal IDModele As Long)
    End Interface
End Namespace
