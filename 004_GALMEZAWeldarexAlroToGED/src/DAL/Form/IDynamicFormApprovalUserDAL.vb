' Persistence contract for dynamic form approval users: a single save that returns the saved user,
' a list save by object id, and delete and read by form id.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace DAL.Form
    Public Interface IDynamicFormApprovalUserDAL
        Function Save(DynamicFormApprovalUser As DynamicFormApprovalUser) As DynamicFormApprovalUser
        Sub SaveAll(list As SortableBindingList(Of DynamicFormApprovalUser), objectID As Long)
        Sub DeleteAll(idForm As Long)
        Function GetAll(idForm As Long) As SortableBindingList(Of DynamicFormApprovalUser)

    End Interface
End Namespace
