''' <summary>
''' A plain property bag with no logic of its own. The constructor sets all ten String properties to
''' String.Empty, and every other member except ID_Unique is nullable, so unset numbers and dates
''' read as Nothing.
''' </summary>
Public Class EVDAVEL_Vue_Tache
    Sub New()
        Convention = String.Empty
        Type_Tache = String.Empty
        Modele = String.Empty
        Titre = String.Empty
        Description = String.Empty
        Remarque = String.Empty
        Raison_Report = String.Empty
        Report_Demande = String.Empty
        Usager_Creation = String.Empty
        Usager_Modification = String.Empty
    End Sub

    ''' <summary>
    ''' Being a plain Long, an ID_Unique that was never assigned reads as 0, not Nothing.
    ''' </summary>
    Public Property ID_Unique As Long
    Public Property Convention As String
    Public Property ID_Parent As Long?
    Public Property Type_Tache As String
    Public Property Niveau_Tache As Integer?
    Public Property Modele As String
    ''' <summary>
    ''' Statut and Priorite are bare Integer? values with no range check or enumeration, so any
    ''' number or Nothing is accepted.
    ''' </summary>
    Public Property Statut As Integer?
    Public Property Priorite As Integer?
    Public Property Titre As String
    Public Property Description As String
    Public Property Remarque As String
    Public Property ID_Fonction_De As Long?
    Public Property ID_Fonction_A As Long?
    Public Property Date_Transmis As Date?
    Public Property Date_Echeance As Date?
    Public Property Date_Report As Date?
    Public Property Date_Completee As Date?
    Public Property No_Suivi As Long?
    Public Property ID_Document As Long?
    Public Property Raison_Report As String
    Public Property Report_Demande As String
    Public Property Rang As Integer?
    Public Property ID_Groupe_Tache As Long?
    Public Property Date_Creation As Date?
    Public Property Date_Modification As Date?
    Public Property Usager_Creation As String
    Public Property Usager_Modification As String
    Public Property Date_Suppression As Date?
End Class
