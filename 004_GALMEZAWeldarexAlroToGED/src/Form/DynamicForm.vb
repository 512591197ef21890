' Holds the settings of one dynamic form model: identifiers, titles and codes, the list of its
' controls, and a set of flags whose use lies outside this class. There is no logic here. Every
' property is a plain get/set over a private field, and the constructor only fixes starting
' values. Controls starts as Nothing, so whoever builds a form must assign a SortableBindingList
' before adding DynamicFormControl items to it. DynamicFormLink keeps a reference to an instance
' of this class as its template.
Namespace Form

    Public Class DynamicForm
        Inherits Commun.NewClass.BusinessEntity

#Region "Constructor"
        ''' <summary>
        ''' Sets explicit starting values. Three flags start True: GenerateNoResolution,
        ''' IncludeDetailFormInDiary and HideForm. The numeric identifiers start at 0, and
        ''' TitleItem2 and ExtensionFile start empty. String properties not named here, such as
        ''' TitleItem, Code and ModelTitle, stay Nothing, and ReplaceSectionTitleByForm keeps the
        ''' field default of False.
        ''' </summary>
        Public Sub New()
            ' Left as Nothing rather than an empty list, so reading Controls.Count or adding to
            ' Controls on a fresh instance throws until a list has been assigned.
            Controls = Nothing
            Me.TitleItem2 = String.Empty
            Me.GenerateNoResolution = True
            Me.IdUniteAdministrative = 0
            Me.IdConfidentiality = 0
            Me.ResoFolderIdGD = 0
            Me.IncludeDetailFormInDiary = True
            Me.CodeClassIdCSP = 0
            ' Starts True, so by default the form is taken out of the classification plan, as the
            ' comment on HideForm describes, until a caller sets it to False.
            Me.HideForm = True
            Me.ExtensionFile = String.Empty
        End Sub
#End Region

#Region "Properties"
        Private _IdOriginal As Long
        Public Property IdOriginal() As Long
            Get
                Return Me._IdOriginal
            End Get
            Set(ByVal Value As Long)
                Me._IdOriginal = Value
            End Set
        End Property

        Private _IdCodeClass As Long
        Public Property IdCodeClass() As Long
            Get
                Return Me._IdCodeClass
            End Get
            Set(ByVal Value As Long)
                Me._IdCodeClass = Value
            End Set
        End Property

        Private _TitleModelForm As String
        Public Property TitleModelForm() As String
            Get
                Return Me._TitleModelForm
            End Get
            Set(ByVal Value As String)
                Me._TitleModelForm = Value
            End Set
        End Property

        Private _Code As String
        Public Property Code() As String
            Get
                Return Me._Code
            End Get
            Set(ByVal Value As String)
                Me._Code = Value
            End Set
        End Property

        Private _CodeClassification As String
        Public Property CodeClassification() As String
            Get
                Return Me._CodeClassification
            End Get
            Set(ByVal Value As String)
                Me._CodeClassification = Value
            End Set
        End Property

        Private _CodeTitle As String
        Public Property CodeTitle() As String
            Get
                Return Me._CodeTitle
            End Get
            Set(ByVal Value As String)
                Me._CodeTitle = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the given list reference, not a copy, so changes made through the
        ''' caller's list are seen through this property as well.
        ''' </summary>
        Private _Controls As Commun.SortableBindingList(Of DynamicFormControl)
        Public Property Controls() As Commun.SortableBindingList(Of DynamicFormControl)
            Get
                Return Me._Controls
            End Get
            Set(ByVal Value As Commun.SortableBindingList(Of DynamicFormControl))
                Me._Controls = Value
            End Set
        End Property

        Private _IdTrustModel As Long
        Public Property IdTrustModel() As Long
            Get
                Return Me._IdTrustModel
            End Get
            Set(ByVal Value As Long)
                Me._IdTrustModel = Value
            End Set
        End Property

        Private _ModelTitle As String
        Public Property ModelTitle() As String
            Get
                Return Me._ModelTitle
            End Get
            Set(ByVal Value As String)
                Me._ModelTitle = Value
            End Set
        End Property

        Private _TitleItem As String
        Public Property TitleItem() As String
            Get
                Return Me._TitleItem
            End Get
            Set(ByVal Value As String)
                Me._TitleItem = Value
            End Set
        End Property

        Private _TitleItem2 As String
        Public Property TitleItem2() As String
            Get
                Return Me._TitleItem2
            End Get
            Set(ByVal Value As String)
                Me._TitleItem2 = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True through the constructor rather than to the False a Boolean field would
        ''' otherwise hold.
        ''' </summary>
        Private _GenerateNoResolution As Boolean
        Public Property GenerateNoResolution() As Boolean
            Get
                Return Me._GenerateNoResolution
            End Get
            Set(ByVal Value As Boolean)
                Me._GenerateNoResolution = Value
            End Set
        End Property

        Private _IdUniteAdministrative As Long
        Public Property IdUniteAdministrative() As Long
            Get
                Return Me._IdUniteAdministrative
            End Get
            Set(ByVal Value As Long)
                Me._IdUniteAdministrative = Value
            End Set
        End Property

        Private _IdConfidentiality As Long
        Public Property IdConfidentiality() As Long
            Get
                Return Me._IdConfidentiality
            End Get
            Set(ByVal Value As Long)
                Me._IdConfidentiality = Value
            End Set
        End Property

        Private _ReplaceSectionTitleByForm As Boolean
        Public Property ReplaceSectionTitleByForm() As Boolean
            Get
                Return Me._ReplaceSectionTitleByForm
            End Get
            Set(ByVal Value As Boolean)
                Me._ReplaceSectionTitleByForm = Value
            End Set
        End Property

        Private _ResoFolderIdGD As Long
        Public Property ResoFolderIdGD() As Long
            Get
                Return Me._ResoFolderIdGD
            End Get
            Set(ByVal Value As Long)
                Me._ResoFolderIdGD = Value
            End Set
        End Property

        Private _IncludeDetailFormInDiary As Boolean
        Public Property IncludeDetailFormInDiary() As Boolean
            Get
                Return Me._IncludeDetailFormInDiary
            End Get
            Set(ByVal Value As Boolean)
                Me._IncludeDetailFormInDiary = Value
            End Set
        End Property

        Private _CodeClassIdCSP As Long
        Public Property CodeClassIdCSP() As Long
            Get
                Return Me._CodeClassIdCSP
            End Get
            Set(ByVal Value As Long)
                Me._CodeClassIdCSP = Value
            End Set
        End Property

        Private _HideForm As Boolean
        'Permet de savoir si le formulaire sera retiré du plan de classification, il est utile pour faire apparaitre un formulaire pour une raison spéciale, une date de création du document par exemple.
        Public Property HideForm() As Boolean
            Get
                Return Me._HideForm
            End Get
            Set(ByVal Value As Boolean)
                Me._HideForm = Value
            End Set
        End Property

        Private _ExtensionFile As String
        Public Property ExtensionFile() As String
            Get
                Return Me._ExtensionFile
            End Get
            Set(ByVal Value As String)
                Me._ExtensionFile = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
