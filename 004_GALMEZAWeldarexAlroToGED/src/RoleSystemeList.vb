#Region "Imports"
Imports GALMEZA.Weldarex.AlroTo.Commun
#End Region

''' <summary>
''' Summary of RoleSystemeList.
''' </summary>
Public Class RoleSystemeList
    Inherits Commun.SortableBindingList(Of RoleSysteme)
End Class
