''' <summary>
''' Typed collection of VersionFichier items whose only constructor just calls the
''' Commun.SortableBindingList base constructor, adding no behavior.
''' </summary>
Public Class VersionFichierList
    Inherits Commun.SortableBindingList(Of VersionFichier)

    Public Sub New()
        MyBase.New()

    End Sub

End Class
