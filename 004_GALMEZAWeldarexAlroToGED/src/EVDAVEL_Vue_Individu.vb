''' <summary>
''' Three property bags with no logic, which share Username; the second and third also share
''' Convention and Unite_Admin_ID_unique. Each constructor sets every String property to
''' String.Empty, so a new object never holds Nothing in its text fields, though callers can still
''' assign Nothing afterwards. Dates are nullable and start as Nothing, while plain Long IDs start
''' at 0.
''' </summary>
Public Class EVDAVEL_Vue_Individu

    Sub New()
        Username = String.Empty
        Nom = String.Empty
        Prenom = String.Empty
        Langage = String.Empty
        Telephone = String.Empty
        Poste = String.Empty
        Courriel = String.Empty
        Type_Usager = String.Empty
        Commentaire = String.Empty
        ' Est_Approuve and Est_Barre are strings, so an unset flag is an empty string rather than
        ' False.
        Est_Approuve = String.Empty
        Est_Barre = String.Empty
        Usager_Creation = String.Empty
        Usager_Modification = String.Empty
    End Sub

    Public Property Username As String
    Public Property Nom As String
    Public Property Prenom As String
    Public Property Langage As String
    Public Property Telephone As String
    Public Property Poste As String
    Public Property Courriel As String
    Public Property Type_Usager As String
    Public Property Niveau_Confidentialite_Defaut As Integer?
    Public Property Commentaire As String
    Public Property Est_Approuve As String
    Public Property Est_Barre As String
    Public Property Date_Creation As Date?
    Public Property Date_Modification As Date?
    ''' <summary>
    ''' ID_Unique_Usager is nullable but ID_Unique_Profil below is not, so an unset profile ID reads
    ''' as 0.
    ''' </summary>
    Public Property ID_Unique_Usager As Long?
    Public Property ID_Unique_Profil As Long
    Public Property Usager_Creation As String
    Public Property Usager_Modification As String
    Public Property Date_Suppression As Date?
End Class

Public Class EVDAVEL_Vue_Individu_Unite_Admin

    Sub New()
        Username = String.Empty
        Convention = String.Empty
    End Sub

    Public Property Username As String
    Public Property Convention As String
    Public Property Unite_Admin_ID_unique As Long
End Class

''' <summary>
''' Unlike the class above it has its own ID_Unique, and Date_Inactive sits beside Date_Suppression,
''' both Nothing until set.
''' </summary>
Public Class EVDAVEL_Vue_Individu_Fonction

    Sub New()
        Username = String.Empty
        Titre = String.Empty
        Convention = String.Empty
        Courriel = String.Empty
        Usager_Creation = String.Empty
        Usager_Modification = String.Empty
    End Sub

    Public Property ID_Unique As Long
    Public Property Username As String
    Public Property Titre As String
    Public Property Unite_Admin_ID_unique As Long
    Public Property Convention As String
    Public Property Date_Inactive As Date?
    Public Property Courriel As String
    Public Property Date_Creation As Date?
    Public Property Date_Modification As Date?
    Public Property Usager_Creation As String
    Public Property Usager_Modification As String
    Public Property Date_Suppression As Date?
End Class
