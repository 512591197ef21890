' Holds the fields of one wishes request as plain auto-implemented properties, with no behaviour
' of its own. The fields cover a main person, a second person (the "2" fields), a second address
' block (the Aut fields), a resource person (the PersRess fields), and the request's channel
' details (language, message, e-mail, subject, IP address). TypeVoeux classifies the request, and
' AdresseMessage chooses between the two addresses named in AdresseJubilaire.
Option Strict On
Public Class AlroToEmailServiceVoeux

#Region " Énumération "

    ''' <summary>
    ''' Members are numbered from 1. A new instance's Type property is therefore 0, which matches no
    ''' named member until it is assigned.
    ''' </summary>
    Public Enum TypeVoeux
        Naissance = 1
        Mariage = 2
        Vie_religieuse = 3
        Autre = 4
        Forces_armees = 5
    End Enum

    ''' <summary>
    ''' Adresse_du_jubilaire is 0, so it is the value AdresseMessage holds on a freshly created
    ''' instance.
    ''' </summary>
    Public Enum AdresseJubilaire

        Adresse_du_jubilaire = 0
        Autre_adresse = 1
    End Enum


#End Region

#Region " Propriétés "

#Region " Propriétés Existantes dans EntityALROTO "

    Public Property ID As Int64
    Public Property ObjectID As Int64
    Public Property DateReception As Date
    ''' <summary>
    ''' The Int64 year fields and the Date fields start at 0 and Date.MinValue when they are not
    ''' assigned.
    ''' </summary>
    Public Property AnMariage As Int64
    Public Property AnNaissance As Int64
    Public Property AnReligion As Int64
    Public Property AnAutre As Int64
    Public Property DateEven As Date
    Public Property DateRequis As Date
    Public Property Apellation As String
    Public Property Prenom As String
    Public Property Nom As String
    Public Property Apellation2 As String
    Public Property Prenom2 As String
    Public Property Nom2 As String
    Public Property Numero As String
    Public Property Rue As String
    Public Property App As String
    Public Property CasePostal As String
    Public Property Ville As String
    Public Property Province As String
    Public Property CodePostal As String
    Public Property Telephone As String
    Public Property AutApellation As String
    Public Property AutPrenom As String
    Public Property AutNom As String
    Public Property AutNumero As String
    Public Property AutRue As String
    Public Property AutApp As String
    Public Property AutCasePostal As String
    Public Property AutVille As String
    Public Property AutProvince As String
    Public Property AutCodePostal As String
    Public Property AutTelephone As String
    Public Property AdresseMessage As AdresseJubilaire
    Public Property Langue As String
    Public Property Message As String
    Public Property AccuseReception As String
    Public Property Courriel As String
    Public Property Sujet As String
    Public Property FormText As String
    Public Property AdresseIP As String
    Public Property AnAutPrecisez As String
    Public Property AnService As Int64
    Public Property DateLiberation As Date
    Public Property DateCeremonie As Date
    Public Property Rang As String
    Public Property AutRang As String
    Public Property AutPosteTel As String
    Public Property AutCourriel As String
    Public Property PersRessAppelation As String
    Public Property PersRessPrenom As String
    Public Property PersRessNom As String
    Public Property PersRessTelephone As String
    Public Property PersRessCourriel As String
    Public Property Titre As String
    Public Property Paroisse As String

    ''' <summary>
    ''' Stored as the enum itself. The numeric values 1 to 5 are what TypeVoeux defines.
    ''' </summary>
    Public Property Type As TypeVoeux

#End Region

#End Region


End Class
