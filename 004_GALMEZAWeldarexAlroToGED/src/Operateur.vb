''' <summary>
''' Comparison operators: 1 to 4 are strict or inclusive greater and less, 5 is equal.
''' </summary>
Public Enum Operateur
  PlusGrand = 1
  PlusPetit = 2
  PlusGrandEgal = 3
  PlusPetitEgal = 4
  Egal = 5
End Enum
