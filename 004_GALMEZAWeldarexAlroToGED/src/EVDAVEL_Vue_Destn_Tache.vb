''' <summary>
''' Holds ID_Tache, ID_Destinataire and an optional ID_Fonction_Destinataire; the constructor starts
''' Copie_Conforme as an empty string.
''' </summary>
Public Class EVDAVEL_Vue_Destn_Tache
    Sub New()
        Copie_Conforme = String.Empty
    End Sub

    Public Property ID_Unique As Long
    Public Property ID_Tache As Long
    Public Property ID_Destinataire As Long
    Public Property ID_Fonction_Destinataire As Long?
    Public Property Copie_Conforme As String
End Class
