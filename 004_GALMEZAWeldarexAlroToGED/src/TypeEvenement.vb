''' <summary>
''' Event type codes numbered consecutively from 1 to 32, covering additions, edits, deletions,
''' moves, versions, approval, security, locking, mail and transfer.
''' </summary>
Public Enum TypeEvenement
  Ajouter = 1
  Modifier = 2
  Supprimer = 3
  Copier = 4
  Deplacer = 5
  Consulter = 6
  Restaurer = 7
  Declasser = 8
  Prolonger = 9
  Reactivation = 10
  MAJRegle = 11
  CourrielEnvoye = 12
  PropagationMetadata = 13
  Annulation = 14
  EnCours = 15
  Complete = 16
  ModifSecurite = 17
  VersionAjout = 18
  VersionExtrait = 19
  Diffusion = 20
  DateReelleModif = 21
  Desapprobation = 22
  Approbation = 23
  AjoutMetadonnee = 24
  VersionSynchroAjout = 25
  SecuritePermissive = 26
  Verrouiller = 27
  Deverrouiller = 28
  TransfertSharePoint = 29
  AppobationEnArret = 30
  ApprobateursAbsents = 31
  CourrielJoint = 32
End Enum
