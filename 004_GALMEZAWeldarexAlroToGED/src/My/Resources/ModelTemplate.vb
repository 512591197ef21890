' Gives typed access to the template-type label strings stored in the "ModelTemplate" resources of
' this assembly. The ResourceManager property creates one shared manager on first use, and each
' label property asks it for one fixed key. Every lookup uses the shared Culture value, so setting
' Culture changes the text that all five labels return from then on.
Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class ModelTemplate
        
        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read. After that, every later call reuses
        ''' this one instance.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        ''' <summary>
        ''' Nothing by default. In that case GetString uses the current thread's UI culture.
        ''' </summary>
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
                ' The manager is built lazily, so just loading the class does not touch the
                ' resources.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the embedded resource's manifest name. If it does
                    ' not, GetString throws MissingManifestResourceException.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ModelTemplate", GetType(ModelTemplate).Assembly)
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
                ' The change applies to every later label lookup made through this class.
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property TemplateTypeEnumDiary() As String
            Get
                ' GetString returns Nothing when the key is absent in this culture and in all of
                ' its fallbacks.
                Return ResourceManager.GetString("TemplateTypeEnumDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TemplateTypeEnumOther() As String
            Get
                Return ResourceManager.GetString("TemplateTypeEnumOther", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TemplateTypeEnumPV() As String
            Get
                Return ResourceManager.GetString("TemplateTypeEnumPV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TemplateTypeEnumResolution() As String
            Get
                Return ResourceManager.GetString("TemplateTypeEnumResolution", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TemplateTypeEnumSchedule() As String
            Get
                Return ResourceManager.GetString("TemplateTypeEnumSchedule", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
