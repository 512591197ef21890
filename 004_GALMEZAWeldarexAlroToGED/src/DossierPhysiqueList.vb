Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class DossierPhysiqueList
    Inherits SortableBindingList(Of DossierPhysique)

#Region " Accesseurs "


    ''' <summary>
    ''' Retourne un dossier physique par rapport à son idalise
    ''' </summary>
    ''' <param name="id">idalise du dossier</param>
    ''' <returns>dossier physique</returns>
    Public Function GetDossierPhysiqueById(ByVal id As Long) As DossierPhysique
        ' Linear scan; with duplicate IDs, the first one in list order wins.
        For i As Integer = 0 To Me.Count - 1
            If Me(i).ID = id Then
                GetDossierPhysiqueById = Me(i)
                Exit Function
            End If
        Next

        ' An empty list or no match gives Nothing, so callers must check the result.
        GetDossierPhysiqueById = Nothing
    End Function


#End Region


End Class
