' Holds the document objects in a sortable binding list. GetObjetById walks the list in order and
' returns the first item whose ID matches, or Nothing.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class GEDOjetList
    Inherits SortableBindingList(Of GEDObjet)

    ' --------------------------------- 
    ' > GetObjetById
    ' --------------------------------- 
#Region "GetObjetById"
    Public Function GetObjetById(ByVal id As Integer) As GEDObjet
        For i As Integer = 0 To Me.Count - 1
            If (Me(i).ID = id) Then Return Me(i)
        Next
        Return Nothing
    End Function
#End Region

End Class
