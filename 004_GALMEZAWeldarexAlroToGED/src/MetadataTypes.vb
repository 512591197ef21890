''' <summary>
''' Value kinds of a metadata field, 1 to 6; Date_ sidesteps the Date keyword.
''' </summary>
Public Enum MetadataTypes
  Texte = 1
  Entier = 2
  Date_ = 3
  Booleen = 4
  ListeValeurs = 5
  ListeUsagers = 6
End Enum
