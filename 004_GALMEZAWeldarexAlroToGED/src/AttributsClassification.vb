''' <summary>
''' The display cases that Calendrier.ObtenirClassificationPaste returns through casCalendrier
''' (Calendrier.GetViewDisplay). In cases 2 and 4 (IsClasValidCodeAvecPlan off) the pasted
''' classification is detached from the plan, so its group (sequence number, subdivisions) is lost.
''' </summary>
Public Enum AttributsClassification
  GroupeTitre = 2
  AucunGroupe = 4
End Enum
