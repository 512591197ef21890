Namespace DAL.Form
    ''' <summary>
    ''' A draft is addressed by user and form together; get and delete take the same pair.
    ''' </summary>
    Public Interface IUnsavedDynamicFormDAL
        ''' <summary>
        ''' Récupère UnsavedDynamicForm
        ''' </summary>
        Function GetUnsavedDynamicForm(userID As Long, formID As Long) As GED.Form.UnsavedDynamicForm

        ''' <summary>
        ''' Sauvegarde UnsavedDynamicForm
        ''' </summary>
        Function SaveUnsavedDynamicForm(newUnsavedDynamicForm As GED.Form.UnsavedDynamicForm) As GED.Form.UnsavedDynamicForm
        ''' <summary>
        ''' Supprime UnsavedDynamicForm
        ''' </summary>
        Sub DeleteUnsavedDynamicForm(userID As Long, formID As Long)
    End Interface
End Namespace
