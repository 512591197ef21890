Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ObjetSharePoint
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ObjetSharePoint", GetType(ObjetSharePoint).Assembly)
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
        '''  Recherche une chaîne localisée semblable à Un site Sharepoint avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur10() As String
            Get
                Return ResourceManager.GetString("CodeErreur10", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le dossier avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur11() As String
            Get
                Return ResourceManager.GetString("CodeErreur11", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le fichier avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur12() As String
            Get
                Return ResourceManager.GetString("CodeErreur12", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le compte d&apos;utilisateur avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur13() As String
            Get
                Return ResourceManager.GetString("CodeErreur13", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Les attributs de compteurs ne peuvent être supprimés..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur14() As String
            Get
                Return ResourceManager.GetString("CodeErreur14", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il y a déjà un compte d&apos;utilisateur configuré dans l&apos;application web..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur15() As String
            Get
                Return ResourceManager.GetString("CodeErreur15", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Il y a déjà un client de base configuré dans l&apos;application web..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur16() As String
            Get
                Return ResourceManager.GetString("CodeErreur16", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Impossible de lire le contenu du fichier. Le {0} {1} est verrouillé..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur17() As String
            Get
                Return ResourceManager.GetString("CodeErreur17", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le classeur avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur18() As String
            Get
                Return ResourceManager.GetString("CodeErreur18", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le tiroir avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur19() As String
            Get
                Return ResourceManager.GetString("CodeErreur19", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à L&apos;exemplaire avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur2() As String
            Get
                Return ResourceManager.GetString("CodeErreur2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à La boîte avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur3() As String
            Get
                Return ResourceManager.GetString("CodeErreur3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le local avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur4() As String
            Get
                Return ResourceManager.GetString("CodeErreur4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le dépôt avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur5() As String
            Get
                Return ResourceManager.GetString("CodeErreur5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Une unité administrative avec identifiant unique {0} n&apos;a pas été retrouvée ou elle est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur6() As String
            Get
                Return ResourceManager.GetString("CodeErreur6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le dossier physique avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur7() As String
            Get
                Return ResourceManager.GetString("CodeErreur7", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le dossier conceptuel avec identifiant unique {0} n&apos;a pas été retrouvé ou il est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur8() As String
            Get
                Return ResourceManager.GetString("CodeErreur8", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Une application web avec identifiant unique {0} n&apos;a pas été retrouvée ou elle est introuvable..
        '''</summary>
        Friend Shared ReadOnly Property CodeErreur9() As String
            Get
                Return ResourceManager.GetString("CodeErreur9", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
