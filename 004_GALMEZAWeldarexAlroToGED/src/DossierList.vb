' Holds sortable, bindable lists of Dossier items, with a lookup by ID, and of ObjetEnfantDossier,
' which adds nothing to GEDObjet.
Imports Microsoft.VisualBasic.Devices
Imports Newtonsoft.Json
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


''' <summary>
''' Collection de dossiers
''' </summary>
Public Class DossierList
    Inherits SortableBindingList(Of Dossier)


#Region "Methodes publiques"
    ''' <summary>
    ''' Scans in index order and returns the first Dossier whose ID matches, so with duplicate IDs
    ''' the earliest wins; an empty list or no match gives Nothing.
    ''' </summary>
    Public Function GetDossierById(ByVal id As Integer) As Dossier
        For i As Integer = 0 To Count - 1
            If Me(i).ID = id Then
                Return Me(i)
            End If
        Next
        Return Nothing
    End Function

#End Region
End Class

Public Class ObjetEnfantDossier
    Inherits GEDObjet

End Class

Public Class ObjetEnfantDossierlist
    Inherits SortableBindingList(Of ObjetEnfantDossier)

End Class
