' Generic data-access contract for one entity type: load by id, save, delete, and list a
' convention's entities with optional search.
Namespace DAL
    Public Interface IBaseDal(Of tEntity)
        Function [Get](ByVal id As Long) As tEntity
        Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As tEntity
        Function Save(ByVal entity As tEntity) As tEntity
        Function Delete(ByVal id As Long) As Boolean
        ''' <summary>
        ''' Every GetAll overload takes idConvention; the others add search type and text and the
        ''' loadAllChild flag.
        ''' </summary>
        Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of tEntity)
        Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of tEntity)
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of tEntity)
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of tEntity)
    End Interface
End Namespace
