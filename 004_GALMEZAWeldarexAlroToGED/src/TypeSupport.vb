''' <summary>
''' Medium of an item: 1 for physical, 2 for digital.
''' </summary>
Public Enum TypeSupport
  Physique = 1
  Numerique = 2
End Enum
