' Declares template data access on the shared base contract, adding usage checks by object id and
' a listing filtered by several template types within one convention id.
Imports GALMEZA.Weldarex.AlroTo.Commun


Namespace DAL.Form
    Public Interface IModelTemplateDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.ModelTemplate)

        Function ModelExists(ByVal idObject As Long) As Boolean

        Function GetAllByTypeTemplate(ByVal ListTypeTemplate As List(Of Commun.Enums.TemplateTypeEnum), ByVal idConvention As Long) As SortableBindingList(Of GED.Form.ModelTemplate)

        Function IsUsedInModelTemplate(ByVal idObject As Long) As Boolean

    End Interface
End Namespace
