' Declares link data access on the shared base contract, adding lookups by owning object id and a
' presence check by code.
Namespace DAL.Form
    Public Interface IDynamicFormLinkDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.DynamicFormLink)

        Function IsGenerateResolutionForm(ByVal idObject As Long) As Boolean
        Function GetIDTemplate(ByVal idObject As Long) As Long
        Function IsDynamicFormLinkPresent(ByVal code As String, ByVal idObject As Long) As Boolean

    End Interface
End Namespace
