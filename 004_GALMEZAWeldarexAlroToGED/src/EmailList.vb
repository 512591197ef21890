' A list of Email items that raises change notifications for data binding.
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Public Class EmailList
    Inherits BindingList(Of Email)
End Class
