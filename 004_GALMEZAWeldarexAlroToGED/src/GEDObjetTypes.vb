''' <summary>
''' Numbers each kind of stored object; All is zero and the named kinds run from 1 to 15.
''' </summary>
Public Enum GEDObjetTypes
  All = 0
  Convention = 1
  Fichier = 2
  Dossier = 3
  VersionFicher = 4
  URL = 5
  Raccourci = 6
  DocumentPhysique = 7
  DossierPhysique = 8
  Contenant = 9
  ContenuSommaire = 10
  Email = 11
  Task = 12
  DossierGID = 13
  FicheDescriptive = 14
  Dossier365 = 15
End Enum
