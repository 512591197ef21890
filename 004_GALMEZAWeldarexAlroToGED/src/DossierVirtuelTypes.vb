''' <summary>
''' Bookmark colours; the values are fixed explicitly so stored numbers keep their colour.
''' </summary>
Public Class DossierVirtuelTypes
    ''' <summary>
    ''' enum pour le bookmark
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum bl
        ''' <summary>
        ''' jaune
        ''' </summary>
        ''' <remarks></remarks>
        Jaune = 0
        ''' <summary>
        ''' vert
        ''' </summary>
        ''' <remarks></remarks>
        Vert = 1
        ''' <summary>
        ''' bleu
        ''' </summary>
        ''' <remarks></remarks>
        Bleu = 2
    End Enum
End Class
