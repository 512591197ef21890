Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class OptionsRechercheSIS
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("OptionsRechercheSIS", GetType(OptionsRechercheSIS).Assembly)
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
        '''  Recherche une chaîne localisée semblable à Tous les dossiers ou tous les documents.
        '''</summary>
        Friend Shared ReadOnly Property OPT001() As String
            Get
                Return ResourceManager.GetString("OPT001", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossiers ou documents fermés.
        '''</summary>
        Friend Shared ReadOnly Property OPT002() As String
            Get
                Return ResourceManager.GetString("OPT002", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Toutes les tablettes.
        '''</summary>
        Friend Shared ReadOnly Property OPT0026() As String
            Get
                Return ResourceManager.GetString("OPT0026", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Toutes les rangées.
        '''</summary>
        Friend Shared ReadOnly Property OPT0027() As String
            Get
                Return ResourceManager.GetString("OPT0027", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date de fermeture.
        '''</summary>
        Friend Shared ReadOnly Property OPT003() As String
            Get
                Return ResourceManager.GetString("OPT003", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Année financière.
        '''</summary>
        Friend Shared ReadOnly Property OPT004() As String
            Get
                Return ResourceManager.GetString("OPT004", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les mots-clés.
        '''</summary>
        Friend Shared ReadOnly Property OPT005() As String
            Get
                Return ResourceManager.GetString("OPT005", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Période de conservation.
        '''</summary>
        Friend Shared ReadOnly Property OPT006() As String
            Get
                Return ResourceManager.GetString("OPT006", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Toutes les entrées.
        '''</summary>
        Friend Shared ReadOnly Property OPT007() As String
            Get
                Return ResourceManager.GetString("OPT007", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numéro d&apos;ordonation.
        '''</summary>
        Friend Shared ReadOnly Property OPT008() As String
            Get
                Return ResourceManager.GetString("OPT008", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date de transfert.
        '''</summary>
        Friend Shared ReadOnly Property OPT009() As String
            Get
                Return ResourceManager.GetString("OPT009", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date minimale de destruction.
        '''</summary>
        Friend Shared ReadOnly Property OPT010() As String
            Get
                Return ResourceManager.GetString("OPT010", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Règle de conservation.
        '''</summary>
        Friend Shared ReadOnly Property OPT011() As String
            Get
                Return ResourceManager.GetString("OPT011", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Unité administrative.
        '''</summary>
        Friend Shared ReadOnly Property OPT012() As String
            Get
                Return ResourceManager.GetString("OPT012", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Sous-unité administrative ou division.
        '''</summary>
        Friend Shared ReadOnly Property OPT013() As String
            Get
                Return ResourceManager.GetString("OPT013", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les codes de classifications.
        '''</summary>
        Friend Shared ReadOnly Property OPT014() As String
            Get
                Return ResourceManager.GetString("OPT014", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Toutes les boites.
        '''</summary>
        Friend Shared ReadOnly Property OPT015() As String
            Get
                Return ResourceManager.GetString("OPT015", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les locaux d&apos;entreposage.
        '''</summary>
        Friend Shared ReadOnly Property OPT016() As String
            Get
                Return ResourceManager.GetString("OPT016", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les classeurs.
        '''</summary>
        Friend Shared ReadOnly Property OPT017() As String
            Get
                Return ResourceManager.GetString("OPT017", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Toutes les étagères.
        '''</summary>
        Friend Shared ReadOnly Property OPT018() As String
            Get
                Return ResourceManager.GetString("OPT018", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les tiroirs.
        '''</summary>
        Friend Shared ReadOnly Property OPT019() As String
            Get
                Return ResourceManager.GetString("OPT019", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tous les cartons de microfilm.
        '''</summary>
        Friend Shared ReadOnly Property OPT020() As String
            Get
                Return ResourceManager.GetString("OPT020", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Bobines de microfiche.
        '''</summary>
        Friend Shared ReadOnly Property OPT021() As String
            Get
                Return ResourceManager.GetString("OPT021", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Attributs supplémentaires.
        '''</summary>
        Friend Shared ReadOnly Property OPT022() As String
            Get
                Return ResourceManager.GetString("OPT022", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Intervalle table d&apos;index.
        '''</summary>
        Friend Shared ReadOnly Property OPT023() As String
            Get
                Return ResourceManager.GetString("OPT023", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Intervalle de création.
        '''</summary>
        Friend Shared ReadOnly Property OPT024() As String
            Get
                Return ResourceManager.GetString("OPT024", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Intervalle versement.
        '''</summary>
        Friend Shared ReadOnly Property OPT025() As String
            Get
                Return ResourceManager.GetString("OPT025", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Identifiant unique de l&apos;élément.
        '''</summary>
        Friend Shared ReadOnly Property OPT028() As String
            Get
                Return ResourceManager.GetString("OPT028", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Autres options.
        '''</summary>
        Friend Shared ReadOnly Property ParentOption_AutresOptions() As String
            Get
                Return ResourceManager.GetString("ParentOption_AutresOptions", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Intervalles.
        '''</summary>
        Friend Shared ReadOnly Property ParentOption_Intervalles() As String
            Get
                Return ResourceManager.GetString("ParentOption_Intervalles", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Localisation.
        '''</summary>
        Friend Shared ReadOnly Property ParentOption_Localisation() As String
            Get
                Return ResourceManager.GetString("ParentOption_Localisation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Recherche avancée.
        '''</summary>
        Friend Shared ReadOnly Property ParentOption_RechercheAvancee() As String
            Get
                Return ResourceManager.GetString("ParentOption_RechercheAvancee", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
