' Declares CRUD for DiffusionDestination and DiffusionObject records. Objects are listed either by
' destination and convention, or by an object id.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IDiffusionDAL

    Function FetchDiffusionDestination(ByVal id As Long) As DiffusionDestination
    Sub UpdateDiffusionDestination(ByVal obj As DiffusionDestination)
    Function InsertDiffusionDestination(ByVal newObj As DiffusionDestination) As DiffusionDestination
    Sub DeleteDiffusionDestination(ByVal id As Long)
    ''' <summary>
    ''' Takes no filter, unlike FetchDiffusionObjectList, which is scoped by destination and
    ''' convention.
    ''' </summary>
    Function FetchDiffusionDestinationList() As SortableBindingList(Of DiffusionDestination)

    Function FetchDiffusionObjectList(ByVal idDiffDest As Long, ByVal conventionID As Long) As SortableBindingList(Of DiffusionObject)
    Function FetchDiffObjectListByIdObject(ByVal id As Long) As SortableBindingList(Of DiffusionObject)
    Function InsertDiffusionObject(ByVal newObj As DiffusionObject) As DiffusionObject
    Sub UpdateDiffusionObject(ByVal obj As DiffusionObject)
    Sub DeleteDiffusionObject(ByVal id As Long)

End Interface
End Namespace
