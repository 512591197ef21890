' Holds one flat record that brings together file, document, tracking, respondent, order and
' action values, read from or written to JSON with Newtonsoft.Json. The class has no behaviour of
' its own. Json.NET uses the parameterless constructor, then sets each property whose JSON key
' matches a JsonProperty name. String properties start as String.Empty and the rest start as
' Nothing or zero. As a result, a key missing from the JSON leaves a predictable value rather than
' an uninitialised one.
Imports System.Web
Imports System.Configuration.ConfigurationManager
Imports Newtonsoft.Json

''' <summary>
''' With OptOut, every public property is serialized unless it is marked JsonIgnore. Each explicit
''' PropertyName fixes the JSON key, so renaming a property in code does not change the wire format.
''' </summary>
<JsonObject(MemberSerialization.OptOut)>
Public Class EVDAVEL_SYST_ETAPE

    ''' <summary>
    ''' Json.NET needs this parameterless constructor to create the object before it assigns any
    ''' properties.
    ''' </summary>
    Public Sub New()

    End Sub
    <JsonProperty(PropertyName:="Convention_Code")>
    Property Convention_Code As String = String.Empty

    <JsonProperty(PropertyName:="ID_Dossier")>
    Property ID_Dossier As Long

    <JsonProperty(PropertyName:="Dossier_UniteAdm")>
    Property Dossier_UniteAdm As String = String.Empty

    <JsonProperty(PropertyName:="Dossier_CodeClass")>
    Property Dossier_CodeClass As String = String.Empty

    <JsonProperty(PropertyName:="No_Suivi")>
    Property No_Suivi As Long?

    <JsonProperty(PropertyName:="ID_Document")>
    Property ID_Document As Long

    <JsonProperty(PropertyName:="Document_Titre")>
    Property Document_Titre As String = String.Empty

    <JsonProperty(PropertyName:="Repondant_Usager")>
    Property Repondant_Usager As String = String.Empty

    <JsonProperty(PropertyName:="Suivi_Statut")>
    Property Suivi_Statut As String = String.Empty

    <JsonProperty(PropertyName:="Document_Etat")>
    Property Document_Etat As Integer?

    <JsonProperty(PropertyName:="Repondant_Nom")>
    Property Repondant_Nom As String = String.Empty

    <JsonProperty(PropertyName:="Repondant_Prenom")>
    Property Repondant_Prenom As String = String.Empty

    <JsonProperty(PropertyName:="Commande_Code")>
    Property Commande_Code As String = String.Empty

    <JsonProperty(PropertyName:="Commande_Date_Transmis")>
    Property Commande_Date_Transmis As DateTime?

    <JsonProperty(PropertyName:="Commande_Date_Echeance")>
    Property Commande_Date_Echeance As DateTime?

    <JsonProperty(PropertyName:="Commande_Date_Completee")>
    Property Commande_Date_Completee As DateTime?

    <JsonProperty(PropertyName:="Commande_Description")>
    Property Commande_Description As String = String.Empty

    <JsonProperty(PropertyName:="Commande_Modele")>
    Property Commande_Modele As String = String.Empty

    <JsonProperty(PropertyName:="Commande_Sequence")>
    Property Commande_Sequence As Integer?

    <JsonProperty(PropertyName:="Action_Sequence")>
    Property Action_Sequence As Integer?

    <JsonProperty(PropertyName:="Action_Code")>
    Property Action_Code As String = String.Empty

    <JsonProperty(PropertyName:="Action_Date_Completee")>
    Property Action_Date_Completee As DateTime?

    <JsonProperty(PropertyName:="Action_De")>
    Property Action_De As String = String.Empty

    <JsonProperty(PropertyName:="Action_A")>
    Property Action_A As String = String.Empty

    <JsonProperty(PropertyName:="Action_Date_Transmis")>
    Property Action_Date_Transmis As DateTime?

    <JsonProperty(PropertyName:="Action_Date_Echeance")>
    Property Action_Date_Echeance As DateTime?

    <JsonProperty(PropertyName:="Action_Description")>
    Property Action_Description As String = String.Empty

    <JsonProperty(PropertyName:="Action_Modele")>
    Property Action_Modele As String = String.Empty

End Class
