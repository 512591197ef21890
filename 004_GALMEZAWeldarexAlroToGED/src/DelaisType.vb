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
  ''' <summary>Kinds of retention delay whose empty code the physical-file report shows as 777, 999 and 888.</summary>
  definitif = 11
  local = 12
  reglementaire = 13
  ''' <summary>Kinds of active or inactive delay that down-grading a container (013's DeclassementFacade) reads.</summary>
  Immediat = 14
  AnneeCivile = 15
  AnneeFinancier = 16
  AnneeFinancierDate = 17
End Enum
