Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class DossierPhysique
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DossierPhysique", GetType(DossierPhysique).Assembly)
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
        '''  Recherche une chaîne localisée semblable à AnneeFinanciere.
        '''</summary>
        Friend Shared ReadOnly Property AnneeFinanciere() As String
            Get
                Return ResourceManager.GetString("AnneeFinanciere", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à DateFermeture.
        '''</summary>
        Friend Shared ReadOnly Property DateFermeture() As String
            Get
                Return ResourceManager.GetString("DateFermeture", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à DateOuverture.
        '''</summary>
        Friend Shared ReadOnly Property DateOuverture() As String
            Get
                Return ResourceManager.GetString("DateOuverture", resourceCulture)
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
        '''  Recherche une chaîne localisée semblable à NombreChemises.
        '''</summary>
        Friend Shared ReadOnly Property NombreChemises() As String
            Get
                Return ResourceManager.GetString("NombreChemises", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à NombreEtiquettes.
        '''</summary>
        Friend Shared ReadOnly Property NombreEtiquettes() As String
            Get
                Return ResourceManager.GetString("NombreEtiquettes", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Non.
        '''</summary>
        Friend Shared ReadOnly Property Non() As String
            Get
                Return ResourceManager.GetString("Non", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Oui.
        '''</summary>
        Friend Shared ReadOnly Property Oui() As String
            Get
                Return ResourceManager.GetString("Oui", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Repetitif.
        '''</summary>
        Friend Shared ReadOnly Property Repetitif() As String
            Get
                Return ResourceManager.GetString("Repetitif", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Volume.
        '''</summary>
        Friend Shared ReadOnly Property Volume() As String
            Get
                Return ResourceManager.GetString("Volume", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
