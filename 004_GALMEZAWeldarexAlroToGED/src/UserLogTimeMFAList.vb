''' <summary>
''' Sortable binding list of UserLogTimeMFA records, the type returned by GetUserLogTimeListMFA.
''' </summary>
Public Class UserLogTimeMFAList
    Inherits Commun.SortableBindingList(Of UserLogTimeMFA)

    Public Sub New()
        MyBase.New()

    End Sub

End Class
