' Describes a document row for JSON exchange with Newtonsoft.Json. Json.NET creates the object
' through the empty constructor and fills each property from the key named in its JsonProperty
' attribute. Only ID_Unique is a non-nullable number. Every other numeric or date field is
' nullable, so a missing value stays Nothing instead of becoming 0 or a default date.
Imports Newtonsoft.Json

''' <summary>
''' OptOut serializes every public property. Adding a property therefore adds a JSON key unless it
''' is marked JsonIgnore.
''' </summary>
<JsonObject(MemberSerialization.OptOut)>
Public Class EVDAVEL_Vue_Document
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

    <JsonProperty(PropertyName:="Date_Document")>
    Public Property Date_Document As Date?

    <JsonProperty(PropertyName:="Taille_Document")>
    Public Property Taille_Document As Long?

    <JsonProperty(PropertyName:="Nom_Fichier_Document")>
    Public Property Nom_Fichier_Document As String = String.Empty

    <JsonProperty(PropertyName:="Classification")>
    Public Property Classification As String = String.Empty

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

    <JsonProperty(PropertyName:="Date_Suppression")>
    Public Property Date_Suppression As Date?


End Class
