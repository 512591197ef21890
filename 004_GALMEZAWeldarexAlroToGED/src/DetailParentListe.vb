' Sortable binding list of ObjetSysteme that also carries a TotalMatches count.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class DetailParentListe
    Inherits SortableBindingList(Of ObjetSysteme)

    ''' <summary>
    ''' Stored as given; nothing here ties it to the list's Count.
    ''' </summary>
    Private mTotalMatches As Long
    Public Property TotalMatches() As Long
        Get
            Return mTotalMatches
        End Get
        Set(ByVal value As Long)
            mTotalMatches = value
        End Set
    End Property

End Class
