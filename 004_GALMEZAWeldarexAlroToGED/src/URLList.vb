''' <summary>
''' Binding list of URL objects, searched by ID.
''' </summary>
Public Class URLList
    Inherits System.ComponentModel.BindingList(Of URL)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne un URL en fonction de son ID
    ''' </summary>
    ''' <param name="id">Id de l'URL</param>
    ''' <returns>L'objet URl qui a l'Id ou Nothing si pas trouvé</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetURLById(ByVal id As Integer) As URL
        ' Linear scan that returns the first match. The Integer argument is widened to compare
        ' with ID. Returns Nothing when no item matches.
        Dim i As Integer
        For i = 0 To Me.Count - 1
            If Item(i).ID = id Then
                Return Item(i)
            End If
        Next i
        Return Nothing
    End Function
End Class
