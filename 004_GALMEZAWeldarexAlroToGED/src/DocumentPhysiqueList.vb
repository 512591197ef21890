' Holds DocumentPhysique items and looks them up by a linear scan, returning the first ID match or
' Nothing.
Imports System.ComponentModel


Public Class DocumentPhysiqueList
    Inherits BindingList(Of DocumentPhysique)

    Public Sub New()

    End Sub


    Public Function ObtenirDocumentPhysiqueById(ByVal id As Integer) As DocumentPhysique
        For i As Integer = 0 To Me.Count - 1
            If Me.Item(i).ID = id Then Return Me.Item(i)
        Next

        Return Nothing
    End Function

End Class
