Namespace DAL.Form
    ''' <summary>
    ''' Trust models of forms: the base DAL members only (GetDAL "trustmodel").
    ''' </summary>
    Public Interface ITrustModelDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.TrustModel)

    End Interface
End Namespace
