' Declares list, bulk delete, update and insert of DiffusionSynchro rows, scoped by a diffusion
' destination id and a convention id.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IDiffusionSynchroDAL

    Function FetchListOfDiffusionSynchro(ByVal idDiffDest As Long, ByVal idConvention As Long) As SortableBindingList(Of DiffusionSynchro)
    Sub DeleteAllDiffusionSynchro(ByVal idDiffDest As Long, ByVal idConvention As Long)
    Sub UpdateDiffusionSynchro(ByVal obj As DiffusionSynchro)
    Function InsertDiffusionSynchro(ByVal newObj As DiffusionSynchro) As DiffusionSynchro

End Interface
End Namespace
