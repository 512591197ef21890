''' <summary>
''' Classe destinée à la serialisation du lien GED sans son auroraLienCollection
''' </summary>
Public Class SerializableLienGED

    ''' <summary>
    ''' Only these two values are carried, and both stay Nothing when unset.
    ''' </summary>
    Public Property NoLien As String

    Public Property Description As String

End Class
