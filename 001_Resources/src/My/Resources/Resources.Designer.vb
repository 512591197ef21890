Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
    End Module
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class AvailableOfficePropertyDescription
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AvailableOfficePropertyDescription", GetType(AvailableOfficePropertyDescription).Assembly)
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
        
        Friend Shared ReadOnly Property Author() As String
            Get
                Return ResourceManager.GetString("Author", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Category() As String
            Get
                Return ResourceManager.GetString("Category", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Characters() As String
            Get
                Return ResourceManager.GetString("Characters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CharactersWithSpaces() As String
            Get
                Return ResourceManager.GetString("CharactersWithSpaces", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Comments() As String
            Get
                Return ResourceManager.GetString("Comments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentStatus() As String
            Get
                Return ResourceManager.GetString("ContentStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentType() As String
            Get
                Return ResourceManager.GetString("ContentType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateTime() As String
            Get
                Return ResourceManager.GetString("CreateTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HeadingPairs() As String
            Get
                Return ResourceManager.GetString("HeadingPairs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HiddenSlides() As String
            Get
                Return ResourceManager.GetString("HiddenSlides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HyperlinkBase() As String
            Get
                Return ResourceManager.GetString("HyperlinkBase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Keywords() As String
            Get
                Return ResourceManager.GetString("Keywords", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastPrinted() As String
            Get
                Return ResourceManager.GetString("LastPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedBy() As String
            Get
                Return ResourceManager.GetString("LastSavedBy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedTime() As String
            Get
                Return ResourceManager.GetString("LastSavedTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lines() As String
            Get
                Return ResourceManager.GetString("Lines", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Manager() As String
            Get
                Return ResourceManager.GetString("Manager", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NameOfApplication() As String
            Get
                Return ResourceManager.GetString("NameOfApplication", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Pages() As String
            Get
                Return ResourceManager.GetString("Pages", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Paragraphs() As String
            Get
                Return ResourceManager.GetString("Paragraphs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PresentationFormat() As String
            Get
                Return ResourceManager.GetString("PresentationFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RevisionNumber() As String
            Get
                Return ResourceManager.GetString("RevisionNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Security() As String
            Get
                Return ResourceManager.GetString("Security", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedDoc() As String
            Get
                Return ResourceManager.GetString("SharedDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Slides() As String
            Get
                Return ResourceManager.GetString("Slides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Subject() As String
            Get
                Return ResourceManager.GetString("Subject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitlesOfParts() As String
            Get
                Return ResourceManager.GetString("TitlesOfParts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TotalEditingTime() As String
            Get
                Return ResourceManager.GetString("TotalEditingTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Words() As String
            Get
                Return ResourceManager.GetString("Words", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class AvailableOfficePropertyDisplayName
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AvailableOfficePropertyDisplayName", GetType(AvailableOfficePropertyDisplayName).Assembly)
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
        
        Friend Shared ReadOnly Property Author() As String
            Get
                Return ResourceManager.GetString("Author", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Category() As String
            Get
                Return ResourceManager.GetString("Category", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Characters() As String
            Get
                Return ResourceManager.GetString("Characters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CharactersWithSpaces() As String
            Get
                Return ResourceManager.GetString("CharactersWithSpaces", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Comments() As String
            Get
                Return ResourceManager.GetString("Comments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentStatus() As String
            Get
                Return ResourceManager.GetString("ContentStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentType() As String
            Get
                Return ResourceManager.GetString("ContentType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateTime() As String
            Get
                Return ResourceManager.GetString("CreateTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HeadingPairs() As String
            Get
                Return ResourceManager.GetString("HeadingPairs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HiddenSlides() As String
            Get
                Return ResourceManager.GetString("HiddenSlides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HyperlinkBase() As String
            Get
                Return ResourceManager.GetString("HyperlinkBase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Keywords() As String
            Get
                Return ResourceManager.GetString("Keywords", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastPrinted() As String
            Get
                Return ResourceManager.GetString("LastPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedBy() As String
            Get
                Return ResourceManager.GetString("LastSavedBy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedTime() As String
            Get
                Return ResourceManager.GetString("LastSavedTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lines() As String
            Get
                Return ResourceManager.GetString("Lines", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Manager() As String
            Get
                Return ResourceManager.GetString("Manager", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NameOfApplication() As String
            Get
                Return ResourceManager.GetString("NameOfApplication", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Pages() As String
            Get
                Return ResourceManager.GetString("Pages", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Paragraphs() As String
            Get
                Return ResourceManager.GetString("Paragraphs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PresentationFormat() As String
            Get
                Return ResourceManager.GetString("PresentationFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RevisionNumber() As String
            Get
                Return ResourceManager.GetString("RevisionNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Security() As String
            Get
                Return ResourceManager.GetString("Security", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedDoc() As String
            Get
                Return ResourceManager.GetString("SharedDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Slides() As String
            Get
                Return ResourceManager.GetString("Slides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Subject() As String
            Get
                Return ResourceManager.GetString("Subject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitlesOfParts() As String
            Get
                Return ResourceManager.GetString("TitlesOfParts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TotalEditingTime() As String
            Get
                Return ResourceManager.GetString("TotalEditingTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Words() As String
            Get
                Return ResourceManager.GetString("Words", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class AvailableOfficePropertyType
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AvailableOfficePropertyType", GetType(AvailableOfficePropertyType).Assembly)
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
        
        Friend Shared ReadOnly Property Author() As String
            Get
                Return ResourceManager.GetString("Author", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Category() As String
            Get
                Return ResourceManager.GetString("Category", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Characters() As String
            Get
                Return ResourceManager.GetString("Characters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CharactersWithSpaces() As String
            Get
                Return ResourceManager.GetString("CharactersWithSpaces", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Comments() As String
            Get
                Return ResourceManager.GetString("Comments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentStatus() As String
            Get
                Return ResourceManager.GetString("ContentStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContentType() As String
            Get
                Return ResourceManager.GetString("ContentType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateTime() As String
            Get
                Return ResourceManager.GetString("CreateTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HeadingPairs() As String
            Get
                Return ResourceManager.GetString("HeadingPairs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HiddenSlides() As String
            Get
                Return ResourceManager.GetString("HiddenSlides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HyperlinkBase() As String
            Get
                Return ResourceManager.GetString("HyperlinkBase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Keywords() As String
            Get
                Return ResourceManager.GetString("Keywords", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastPrinted() As String
            Get
                Return ResourceManager.GetString("LastPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedBy() As String
            Get
                Return ResourceManager.GetString("LastSavedBy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastSavedTime() As String
            Get
                Return ResourceManager.GetString("LastSavedTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lines() As String
            Get
                Return ResourceManager.GetString("Lines", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Manager() As String
            Get
                Return ResourceManager.GetString("Manager", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NameOfApplication() As String
            Get
                Return ResourceManager.GetString("NameOfApplication", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Pages() As String
            Get
                Return ResourceManager.GetString("Pages", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Paragraphs() As String
            Get
                Return ResourceManager.GetString("Paragraphs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PresentationFormat() As String
            Get
                Return ResourceManager.GetString("PresentationFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RevisionNumber() As String
            Get
                Return ResourceManager.GetString("RevisionNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Security() As String
            Get
                Return ResourceManager.GetString("Security", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedDoc() As String
            Get
                Return ResourceManager.GetString("SharedDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Slides() As String
            Get
                Return ResourceManager.GetString("Slides", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Subject() As String
            Get
                Return ResourceManager.GetString("Subject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitlesOfParts() As String
            Get
                Return ResourceManager.GetString("TitlesOfParts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TotalEditingTime() As String
            Get
                Return ResourceManager.GetString("TotalEditingTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Words() As String
            Get
                Return ResourceManager.GetString("Words", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
