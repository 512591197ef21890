''' <summary>
''' Each initial has the same value as its EtatsCalendrier member, A = ACTIF through V = VERSE,
''' so keep both enums aligned.
''' </summary>
Public Enum InitialEtatsCalendrier
    Actif = 0
    SemiActif = 1
    Inactif = 2
    Detruit = 3
    Verse = 4
End Enum

Public Enum EtatsCalendrier
    ''' <summary>
    ''' No state (part 004 tests a copied or moved calendar against it); no stored entry has it.
    ''' </summary>
    Aucun = -1
    ACTIF = 0
    SEMI_ACTIF = 1
    INACTIF = 2

    DETRUIT = 3
    VERSE = 4

End Enum

Public Enum GEDEntiteTypes
    GEDObjet = 1
    RegleConservation = 6
    'Module Gestion documentaire
    Usager = 13
    GroupeUsager = 14
    Parametres = 15
    UniteAdmin = 16
    FonctionUsager = 17
    'Module GED 
    Dossier = 18
    Document = 19
    Tache = 20
End Enum

Public Enum ExemplaireTypes
    ''' <summary>
    ''' The zero of a calendar whose copy type is not chosen yet (Calendrier's validation refuses it).
    ''' </summary>
    NonDefini = 0
    SECONDAIRE = 1
    PRIMAIRE = 2
    PRIMAIRE_NUMERIQUE = 3
    SECONDAIRE_NUMERIQUE = 4
End Enum

Public Enum ParametresDateValidationTypes
    Blanc = -1
    DateDeCreation = 0
    DateDeModification = 1
    DateDuDocument = 2
End Enum

''' <summary>
''' Values are codes, not day counts: SeptJours is 2, not 7.
''' </summary>
Public Enum parametresDelaisMFA
    UnJour = 1
    SeptJours = 2
    QuatorzeJours = 3
    TrenteJours = 4
    SoixanteJours = 5
    QuatreVingDixJours = 6
    TroisCentSoixanteCinq = 7

End Enum

''' <summary>
''' Blanc is 0 here but -1 in ParametresDateValidationTypes, so one blank test cannot serve
''' both.
''' </summary>
Public Enum parametresdateValidationDossierPhysique
    Blanc = 0
    DateOuverture = 1
    DateFermeture = 2
    AnneFinanciere = 3
End Enum
