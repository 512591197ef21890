Namespace DAL
Public Interface IHistoryDAL

    Function GetHistory(ByVal idHistory As Long) As Commun.History

    Sub DeleteHistory(ByVal idHistory As Long)

    Function InsertHistory(ByVal newHistory As Commun.History) As Commun.History

    Function GetListHistoryByEvenement(ByVal idEvenement As Long) As Commun.HistoryList

    ''' <summary>
    ''' type narrows the modification history of one event.
    ''' </summary>
    Function GetHistoryModifByEvenement(ByVal idEvenement As Long, ByVal type As Integer) As Commun.HistoryList


End Interface
End Namespace
