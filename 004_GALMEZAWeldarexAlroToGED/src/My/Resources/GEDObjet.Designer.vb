Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class GEDObjet
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GEDObjet", GetType(GEDObjet).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Actif.
        '''</summary>
        Friend Shared ReadOnly Property Actif() As String
            Get
                Return ResourceManager.GetString("Actif", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à CodeClassification.
        '''</summary>
        Friend Shared ReadOnly Property CodeClassification() As String
            Get
                Return ResourceManager.GetString("CodeClassification", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Description.
        '''</summary>
        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Detruit.
        '''</summary>
        Friend Shared ReadOnly Property Detruit() As String
            Get
                Return ResourceManager.GetString("Detruit", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Etat.
        '''</summary>
        Friend Shared ReadOnly Property Etat() As String
            Get
                Return ResourceManager.GetString("Etat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exemplaire.
        '''</summary>
        Friend Shared ReadOnly Property Exemplaire() As String
            Get
                Return ResourceManager.GetString("Exemplaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Inactif.
        '''</summary>
        Friend Shared ReadOnly Property Inactif() As String
            Get
                Return ResourceManager.GetString("Inactif", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à NA.
        '''</summary>
        Friend Shared ReadOnly Property NA() As String
            Get
                Return ResourceManager.GetString("NA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à NiveauConfidentialite.
        '''</summary>
        Friend Shared ReadOnly Property NiveauConfidentialite() As String
            Get
                Return ResourceManager.GetString("NiveauConfidentialite", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à NumeroSequence.
        '''</summary>
        Friend Shared ReadOnly Property NumeroSequence() As String
            Get
                Return ResourceManager.GetString("NumeroSequence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Principal.
        '''</summary>
        Friend Shared ReadOnly Property Principal() As String
            Get
                Return ResourceManager.GetString("Principal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à RegleConservation.
        '''</summary>
        Friend Shared ReadOnly Property RegleConservation() As String
            Get
                Return ResourceManager.GetString("RegleConservation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Secondaire.
        '''</summary>
        Friend Shared ReadOnly Property Secondaire() As String
            Get
                Return ResourceManager.GetString("Secondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Semi-actif.
        '''</summary>
        Friend Shared ReadOnly Property SemiActif() As String
            Get
                Return ResourceManager.GetString("SemiActif", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SubdivisionNominative.
        '''</summary>
        Friend Shared ReadOnly Property SubdivisionNominative() As String
            Get
                Return ResourceManager.GetString("SubdivisionNominative", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SubdivisionSpecifique.
        '''</summary>
        Friend Shared ReadOnly Property SubdivisionSpecifique() As String
            Get
                Return ResourceManager.GetString("SubdivisionSpecifique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SubdivisionUniforme.
        '''</summary>
        Friend Shared ReadOnly Property SubdivisionUniforme() As String
            Get
                Return ResourceManager.GetString("SubdivisionUniforme", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Titre.
        '''</summary>
        Friend Shared ReadOnly Property Titre() As String
            Get
                Return ResourceManager.GetString("Titre", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à UniteAdministrative.
        '''</summary>
        Friend Shared ReadOnly Property UniteAdministrative() As String
            Get
                Return ResourceManager.GetString("UniteAdministrative", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
