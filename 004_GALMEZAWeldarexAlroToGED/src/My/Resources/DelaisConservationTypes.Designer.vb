Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class DelaisConservationTypes
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DelaisConservationTypes", GetType(DelaisConservationTypes).Assembly)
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
        
        Friend Shared ReadOnly Property DelaisTypeANNEES() As String
            Get
                Return ResourceManager.GetString("DelaisTypeANNEES", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeCONSERVATION() As String
            Get
                Return ResourceManager.GetString("DelaisTypeCONSERVATION", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeDESTRUCTION() As String
            Get
                Return ResourceManager.GetString("DelaisTypeDESTRUCTION", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeECHANTILLONNAGE() As String
            Get
                Return ResourceManager.GetString("DelaisTypeECHANTILLONNAGE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeJOURS() As String
            Get
                Return ResourceManager.GetString("DelaisTypeJOURS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeMISAJOURS() As String
            Get
                Return ResourceManager.GetString("DelaisTypeMISAJOURS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeMOIS() As String
            Get
                Return ResourceManager.GetString("DelaisTypeMOIS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeTRI() As String
            Get
                Return ResourceManager.GetString("DelaisTypeTRI", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeVERIFICATION() As String
            Get
                Return ResourceManager.GetString("DelaisTypeVERIFICATION", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelaisTypeVIGUEUR() As String
            Get
                Return ResourceManager.GetString("DelaisTypeVIGUEUR", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
