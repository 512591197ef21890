Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Task
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Task", GetType(Task).Assembly)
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
        '''  Recherche une chaîne localisée semblable à Assignation.
        '''</summary>
        Friend Shared ReadOnly Property Assignation() As String
            Get
                Return ResourceManager.GetString("Assignation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Auteur.
        '''</summary>
        Friend Shared ReadOnly Property Auteur() As String
            Get
                Return ResourceManager.GetString("Auteur", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date de complétion.
        '''</summary>
        Friend Shared ReadOnly Property DateComplete() As String
            Get
                Return ResourceManager.GetString("DateComplete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date d&apos;échéance.
        '''</summary>
        Friend Shared ReadOnly Property DateEcheance() As String
            Get
                Return ResourceManager.GetString("DateEcheance", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date de report.
        '''</summary>
        Friend Shared ReadOnly Property DateReport() As String
            Get
                Return ResourceManager.GetString("DateReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date de transmission.
        '''</summary>
        Friend Shared ReadOnly Property DateTransmission() As String
            Get
                Return ResourceManager.GetString("DateTransmission", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à N/A.
        '''</summary>
        Friend Shared ReadOnly Property NA() As String
            Get
                Return ResourceManager.GetString("NA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Priorité.
        '''</summary>
        Friend Shared ReadOnly Property Priorite() As String
            Get
                Return ResourceManager.GetString("Priorite", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Raison du report.
        '''</summary>
        Friend Shared ReadOnly Property RaisonReport() As String
            Get
                Return ResourceManager.GetString("RaisonReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque.
        '''</summary>
        Friend Shared ReadOnly Property Remarque() As String
            Get
                Return ResourceManager.GetString("Remarque", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Annulée.
        '''</summary>
        Friend Shared ReadOnly Property StatusTypeCancelled() As String
            Get
                Return ResourceManager.GetString("StatusTypeCancelled", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Complétée.
        '''</summary>
        Friend Shared ReadOnly Property StatusTypeCompleted() As String
            Get
                Return ResourceManager.GetString("StatusTypeCompleted", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Détruite.
        '''</summary>
        Friend Shared ReadOnly Property StatusTypeDestroyed() As String
            Get
                Return ResourceManager.GetString("StatusTypeDestroyed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à En cours.
        '''</summary>
        Friend Shared ReadOnly Property StatusTypeInProgress() As String
            Get
                Return ResourceManager.GetString("StatusTypeInProgress", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Statut.
        '''</summary>
        Friend Shared ReadOnly Property Statut() As String
            Get
                Return ResourceManager.GetString("Statut", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Tâche détruite.
        '''</summary>
        Friend Shared ReadOnly Property TacheDetruite() As String
            Get
                Return ResourceManager.GetString("TacheDetruite", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Type.
        '''</summary>
        Friend Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
