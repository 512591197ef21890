' Declares form data access on the shared base contract, adding usage and existence checks for a
' form id.
Namespace DAL.Form
    Public Interface IDynamicFormDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.DynamicForm)

        Function UseFormInGenerateSchedule(ByVal Id As Long) As Long

        Function IsUsedInDynamicFormTemplate(Id As Long) As Boolean
        Function IsDynamicFormExist(ByVal idForm As Long) As Boolean

    End Interface
End Namespace
