Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class ContenuSommaire
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ContenuSommaire", GetType(ContenuSommaire).Assembly)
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
        
        Friend Shared ReadOnly Property AnneeFinanciere() As String
            Get
                Return ResourceManager.GetString("AnneeFinanciere", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClassificationDebut() As String
            Get
                Return ResourceManager.GetString("ClassificationDebut", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClassificationFin() As String
            Get
                Return ResourceManager.GetString("ClassificationFin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateFermeture() As String
            Get
                Return ResourceManager.GetString("DateFermeture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateOuverture() As String
            Get
                Return ResourceManager.GetString("DateOuverture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NA() As String
            Get
                Return ResourceManager.GetString("NA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Quantite() As String
            Get
                Return ResourceManager.GetString("Quantite", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Regle() As String
            Get
                Return ResourceManager.GetString("Regle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerieDossiers() As String
            Get
                Return ResourceManager.GetString("SerieDossiers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Support() As String
            Get
                Return ResourceManager.GetString("Support", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
