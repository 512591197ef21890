' Declares the data-access contract for dynamic form controls. Save, Get and Delete work on one
' control by its id, while SaveAll, GetAll and DeletetAll act on all controls of one owning object
' id.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL.Form

    Public Interface IDynamicFormControlDAL
        Function Save(ByVal DynamicFormControl As GED.Form.DynamicFormControl) As GED.Form.DynamicFormControl
        Function SaveAll(ByVal list As Commun.SortableBindingList(Of GED.Form.DynamicFormControl), ByVal objectID As Long) As Boolean
        Function [Get](ByVal id As Long) As GED.Form.DynamicFormControl
        Function GetAll(ByVal objectID As Long) As Commun.SortableBindingList(Of GED.Form.DynamicFormControl)
        Function Delete(ByVal id As Long) As Boolean
        Function DeletetAll(ByVal objectID As Long) As Boolean
        ''' <summary>
        ''' The presence check takes a French and an English code plus the owning object id.
        ''' </summary>
        Function IsDynamicFormControlPresent(ByVal codeFr As String, ByVal codeEng As String, ByVal idObject As Long) As Boolean

    End Interface

End Namespace
