Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Diffusion
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Diffusion", GetType(Diffusion).Assembly)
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
        '''  Recherche une chaîne localisée semblable à [CheminFichierDiffusion].
        '''</summary>
        Friend Shared ReadOnly Property ChampsPredefinis_DiffusionFilePath() As String
            Get
                Return ResourceManager.GetString("ChampsPredefinis_DiffusionFilePath", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à [CheminDiffusion].
        '''</summary>
        Friend Shared ReadOnly Property ChampsPredefinis_DiffusionGeneralPath() As String
            Get
                Return ResourceManager.GetString("ChampsPredefinis_DiffusionGeneralPath", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Fichier temporaire de vérification de la destination de diffusion..
        '''</summary>
        Friend Shared ReadOnly Property ContenuFichierTemp() As String
            Get
                Return ResourceManager.GetString("ContenuFichierTemp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Diffusion d&apos;un document.
        '''</summary>
        Friend Shared ReadOnly Property DiffusionEMailDefaultSubject() As String
            Get
                Return ResourceManager.GetString("DiffusionEMailDefaultSubject", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la création du fichier temporaire sur le serveur FTP..
        '''</summary>
        Friend Shared ReadOnly Property ErreurCreationFichierTempFTP() As String
            Get
                Return ResourceManager.GetString("ErreurCreationFichierTempFTP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la création du fichier temporaire sur le serveur HTTP..
        '''</summary>
        Friend Shared ReadOnly Property ErreurCreationFichierTempHttp() As String
            Get
                Return ResourceManager.GetString("ErreurCreationFichierTempHttp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la création du fichier temporaire dans le chemin réseau..
        '''</summary>
        Friend Shared ReadOnly Property ErreurCreationFichierTempUNC() As String
            Get
                Return ResourceManager.GetString("ErreurCreationFichierTempUNC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le chemin réseau de la destination de diffusion n&apos;existe pas..
        '''</summary>
        Friend Shared ReadOnly Property ErreurPathUNCNotExist() As String
            Get
                Return ResourceManager.GetString("ErreurPathUNCNotExist", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la suppression du fichier temporaire sur le serveur FTP..
        '''</summary>
        Friend Shared ReadOnly Property ErreurSuppressionFichierTempFTP() As String
            Get
                Return ResourceManager.GetString("ErreurSuppressionFichierTempFTP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la suppression du fichier temporaire sur le serveur HTTP..
        '''</summary>
        Friend Shared ReadOnly Property ErreurSuppressionFichierTempHttp() As String
            Get
                Return ResourceManager.GetString("ErreurSuppressionFichierTempHttp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la suppression du fichier temporaire dans le chemin réseau..
        '''</summary>
        Friend Shared ReadOnly Property ErreurSuppressionFichierTempUNC() As String
            Get
                Return ResourceManager.GetString("ErreurSuppressionFichierTempUNC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la connexion au chemin réseau (WNetAddConnection2), code : .
        '''</summary>
        Friend Shared ReadOnly Property ErreurWNetAddConnection2() As String
            Get
                Return ResourceManager.GetString("ErreurWNetAddConnection2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de la déconnexion du chemin réseau (WNetCancelConnection2), code : .
        '''</summary>
        Friend Shared ReadOnly Property ErreurWNetCancelConnection2() As String
            Get
                Return ResourceManager.GetString("ErreurWNetCancelConnection2", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
