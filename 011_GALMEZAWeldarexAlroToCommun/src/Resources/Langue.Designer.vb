Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the resource Langue.resx (the module Visual Studio generates for it).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Langue

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GALMEZA.Weldarex.AlroTo.Commun.Langue", GetType(Langue).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>Français</summary>
        Friend ReadOnly Property FrCA() As String
            Get
                Return ResourceManager.GetString("FrCA", resourceCulture)
            End Get
        End Property

        ''' <summary>English</summary>
        Friend ReadOnly Property EnUS() As String
            Get
                Return ResourceManager.GetString("EnUS", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
