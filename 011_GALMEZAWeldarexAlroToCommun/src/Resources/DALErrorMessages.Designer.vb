Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the resource DALErrorMessages.resx (the module Visual Studio generates for it).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module DALErrorMessages

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GALMEZA.Weldarex.AlroTo.Commun.DALErrorMessages", GetType(DALErrorMessages).Assembly)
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

        ''' <summary>Ce formulaire est utilisé dans un horaire et ne peut pas être supprimé.</summary>
        Friend ReadOnly Property FormInUseInScheduleExceptionDelete() As String
            Get
                Return ResourceManager.GetString("FormInUseInScheduleExceptionDelete", resourceCulture)
            End Get
        End Property

        ''' <summary>Ce formulaire est utilisé dans un horaire et ne peut pas être déplacé.</summary>
        Friend ReadOnly Property FormInUseInScheduleExceptionMove() As String
            Get
                Return ResourceManager.GetString("FormInUseInScheduleExceptionMove", resourceCulture)
            End Get
        End Property

        ''' <summary>Cet élément fait l'objet d'une circulation en cours et ne peut pas être supprimé.</summary>
        Friend ReadOnly Property CirculationFoundException() As String
            Get
                Return ResourceManager.GetString("CirculationFoundException", resourceCulture)
            End Get
        End Property

        ''' <summary>Une tâche en cours est liée à cet objet.</summary>
        Friend ReadOnly Property TaskInProgressFoundException() As String
            Get
                Return ResourceManager.GetString("TaskInProgressFoundException", resourceCulture)
            End Get
        End Property

        ''' <summary>Vous n'avez pas la permission de détruire cet objet.</summary>
        Friend ReadOnly Property NoPermissionToDestroyException() As String
            Get
                Return ResourceManager.GetString("NoPermissionToDestroyException", resourceCulture)
            End Get
        End Property

        ''' <summary>Le nombre maximal d'objets pouvant être supprimés en une seule opération est dépassé.</summary>
        Friend ReadOnly Property MaxObjSupprException() As String
            Get
                Return ResourceManager.GetString("MaxObjSupprException", resourceCulture)
            End Get
        End Property

        ''' <summary>Ce fichier est verrouillé par un autre utilisateur.</summary>
        Friend ReadOnly Property LockedFileException() As String
            Get
                Return ResourceManager.GetString("LockedFileException", resourceCulture)
            End Get
        End Property

        ''' <summary>Cette opération n'est pas permise sur une fiche descriptive.</summary>
        Friend ReadOnly Property FactSheetException() As String
            Get
                Return ResourceManager.GetString("FactSheetException", resourceCulture)
            End Get
        End Property

        ''' <summary>Un formulaire dynamique ne peut pas être copié ou déplacé à cet endroit.</summary>
        Friend ReadOnly Property DynamicFormClipboardException() As String
            Get
                Return ResourceManager.GetString("DynamicFormClipboardException", resourceCulture)
            End Get
        End Property

        ''' <summary>Un formulaire ne peut pas être collé dans le répertoire des formulaires.</summary>
        Friend ReadOnly Property DynamicFormRepositoryClipboardException() As String
            Get
                Return ResourceManager.GetString("DynamicFormRepositoryClipboardException", resourceCulture)
            End Get
        End Property

        ''' <summary>Un formulaire ne peut pas être copié dans ce dossier.</summary>
        Friend ReadOnly Property CopyFormIntoFolderException() As String
            Get
                Return ResourceManager.GetString("CopyFormIntoFolderException", resourceCulture)
            End Get
        End Property

        ''' <summary>Un formulaire ne peut pas être copié depuis ce dossier.</summary>
        Friend ReadOnly Property CopyFormFromFolderException() As String
            Get
                Return ResourceManager.GetString("CopyFormFromFolderException", resourceCulture)
            End Get
        End Property

        ''' <summary>La configuration du tableau est invalide.</summary>
        Friend ReadOnly Property InvalidArrayConfigException() As String
            Get
                Return ResourceManager.GetString("InvalidArrayConfigException", resourceCulture)
            End Get
        End Property

        ''' <summary>Des membres ont ajouté des notes à cet élément; l'opération est impossible.</summary>
        Friend ReadOnly Property HasMembersNotesException() As String
            Get
                Return ResourceManager.GetString("HasMembersNotesException", resourceCulture)
            End Get
        End Property

        ''' <summary>Ce formulaire est utilisé dans un modèle et ne peut pas être supprimé.</summary>
        Friend ReadOnly Property FormUsedInModelTemplateException() As String
            Get
                Return ResourceManager.GetString("FormUsedInModelTemplateException", resourceCulture)
            End Get
        End Property

        ''' <summary>Ce dossier est utilisé dans les paramètres et ne peut pas être supprimé.</summary>
        Friend ReadOnly Property DeleteIMDFolderFromParametersException() As String
            Get
                Return ResourceManager.GetString("DeleteIMDFolderFromParametersException", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
