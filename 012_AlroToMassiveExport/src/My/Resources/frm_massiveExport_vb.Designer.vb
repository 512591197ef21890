Namespace My.Resources

    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class frm_massiveExport_vb

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AlroToMassiveExport.frm_massiveExport.vb", GetType(frm_massiveExport_vb).Assembly)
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

        Friend Shared ReadOnly Property btnExit() As String
            Get
                Return ResourceManager.GetString("btnExit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property btnStart() As String
            Get
                Return ResourceManager.GetString("btnStart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property btnStartSelection() As String
            Get
                Return ResourceManager.GetString("btnStartSelection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chkExportCourriel() As String
            Get
                Return ResourceManager.GetString("chkExportCourriel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chkExportFichier() As String
            Get
                Return ResourceManager.GetString("chkExportFichier", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblConvention() As String
            Get
                Return ResourceManager.GetString("lblConvention", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblDest() As String
            Get
                Return ResourceManager.GetString("lblDest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mess_finish_emails() As String
            Get
                Return ResourceManager.GetString("mess_finish_emails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mess_finish_files() As String
            Get
                Return ResourceManager.GetString("mess_finish_files", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mess_path() As String
            Get
                Return ResourceManager.GetString("mess_path", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
