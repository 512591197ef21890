' Provides a list of RegleConservation rules with lookup by ID, plus an enumeration of three
' criterion names.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class RegleConservationList : Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of RegleConservation)

    ''' <summary>
    ''' Scans in index order and returns the first item whose ID equals id, or Nothing when none
    ''' matches or the list is empty.
    ''' </summary>
    Public Function GetRegleConservationById(ByVal id As Long) As RegleConservation
        For i As Integer = 0 To Me.Count - 1
            If Me(i).ID = id Then
                Return Me(i)
            End If
        Next

        Return Nothing
    End Function

    Public Enum Critere
        RegleRecueil
        RecueilConservation
        Convention
    End Enum

End Class
