' Declares fetch, insert and delete of History entries, and listing by owning event, either in
' full or filtered by an integer type.
Namespace DAL
Public Interface IHistoryDAL

    Function GetHistory(ByVal idHistory As Long) As History

    Sub DeleteHistory(ByVal idHistory As Long)

    Function InsertHistory(ByVal newHistory As History) As History

    Function GetListHistoryByEvenement(ByVal idEvenement As Long) As HistoryList

    Function GetHistoryModifByEvenement(ByVal idEvenement As Long, ByVal type As Integer) As HistoryList


End Interface
End Namespace
