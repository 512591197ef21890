' Describes a folder row for JSON exchange with Newtonsoft.Json. Its first eight properties and
' its creation, modification and deletion fields carry the same JSON keys and types as
' EVDAVEL_Vue_Document. The same JSON object can therefore be read into either class, and keys
' that a class does not declare are ignored by default. The remaining fields add volume, opening
' and closing dates, fiscal year and consultation details.
Imports Newtonsoft.Json
''' <summary>
''' OptOut serializes every public property, each under the key given in its JsonProperty attribute.
''' </summary>
<JsonObject(MemberSerialization.OptOut)>
Public Class EVDAVEL_Vue_Dossier
    Public Sub New()

    End Sub
    <JsonProperty(PropertyName:="ID_Unique")>
    Public Property ID_Unique As Long

    <JsonProperty(PropertyName:="Convention")>
    Public Property Convention As String = String.Empty

    <JsonProperty(PropertyName:="Type")>
    Public Property Type As Integer?

    <JsonProperty(PropertyName:="Etat")>
    Public Property Etat As Integer?

    <JsonProperty(PropertyName:="ID_Parent")>
    Public Property ID_Parent As Long?

    <JsonProperty(PropertyName:="Titre")>
    Public Property Titre As String = String.Empty

    <JsonProperty(PropertyName:="Description")>
    Public Property Description As String = String.Empty

    <JsonProperty(PropertyName:="Unite_Admin_ID_unique")>
    Public Property Unite_Admin_ID_unique As Long?

    <JsonProperty(PropertyName:="Classification")>
    Public Property Classification As String = String.Empty

    <JsonProperty(PropertyName:="Volume")>
    Public Property Volume As Integer?

    <JsonProperty(PropertyName:="Date_Ouverture")>
    Public Property Date_Ouverture As Date?

    <JsonProperty(PropertyName:="Date_Fermeture")>
    Public Property Date_Fermeture As Date?

    <JsonProperty(PropertyName:="Annee_Financiere")>
    Public Property Annee_Financiere As String = String.Empty

    <JsonProperty(PropertyName:="Niveau_Confidentialite")>
    Public Property Niveau_Confidentialite As Integer?

    <JsonProperty(PropertyName:="Date_Creation")>
    Public Property Date_Creation As Date?

    <JsonProperty(PropertyName:="Date_Modification")>
    Public Property Date_Modification As Date?

    <JsonProperty(PropertyName:="Usager_Creation")>
    Public Property Usager_Creation As String = String.Empty

    <JsonProperty(PropertyName:="Usager_Modification")>
    Public Property Usager_Modification As String = String.Empty

    <JsonProperty(PropertyName:="Date_Consultation")>
    Public Property Date_Consultation As Date?

    <JsonProperty(PropertyName:="Usager_Consultation")>
    Public Property Usager_Consultation As String = String.Empty

    <JsonProperty(PropertyName:="Date_Suppression")>
    Public Property Date_Suppression As Date?
End Class
