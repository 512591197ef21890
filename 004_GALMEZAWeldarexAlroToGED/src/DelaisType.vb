''' <summary>
''' No member is zero, so a default-initialized DelaisType is not a named value.
''' </summary>
Public Enum DelaisType
  JOURS = 1
  MOIS = 2
  ANNEES = 3
  CONSERVATION = 4
  VERIFICATION = 5
  MISEAJOUR = 6
  VIGUEUR = 7
  DESTRUCTION = 8
  TRI = 9
  ECHANTILLONNAGE = 10
End Enum
