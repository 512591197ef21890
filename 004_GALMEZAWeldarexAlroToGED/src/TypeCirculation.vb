''' <summary>
''' Circulation types for summary and detailed content, fixed at 107 and 108.
''' </summary>
Public Enum TypeCirculation
  typeContenuSommaire = 107
  typeContenuDetaille = 108
End Enum
