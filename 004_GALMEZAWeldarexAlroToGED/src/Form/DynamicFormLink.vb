' Pairs a dynamic form template with the object identified by IdObjet, and carries the HTML,
' titles, field values and RTF titles for that pairing, plus the same output flags as DynamicForm.
' Besides plain properties, the class offers GetCorrectRTFFormat, which rewrites a string by
' removing square brackets and replacing certain HTML entities. The constructor gives each string
' property an empty starting value and sets two flags True. DynamicFormTemplate stays Nothing
' until a caller assigns it.
Namespace Form

    Public Class DynamicFormLink
        Inherits Commun.NewClass.BusinessEntity

#Region "Constructor"
        ''' <summary>
        ''' GenerateNoResolution and IncludeDetailFormInDiary start True, matching DynamicForm's
        ''' constructor. HasProposedBy and HasSupportedBy are not set and start False.
        ''' </summary>
        Public Sub New()
            Me.HTML = String.Empty
            Me.TitleItem = String.Empty
            Me.TitleItem2 = String.Empty
            Me.Valuefields = String.Empty
            Me.GenerateNoResolution = True
            Me.ResoFolderIdGD = 0
            Me.IncludeDetailFormInDiary = True
            Me.CodeClassIdCSP = 0
            Me.TitreRTF = String.Empty
            Me.TitreRTF2 = String.Empty
        End Sub
#End Region

#Region "Properties"
        Private _IdObjet As Long
        Public Property IdObjet() As Long
            Get
                Return Me._IdObjet
            End Get
            Set(ByVal Value As Long)
                Me._IdObjet = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds a reference to the DynamicForm, not a copy, so changes made to that form through
        ''' another reference show here too.
        ''' </summary>
        Private _DynamicFormTemplate As DynamicForm
        Public Property DynamicFormTemplate() As DynamicForm
            Get
                Return Me._DynamicFormTemplate
            End Get
            Set(ByVal Value As DynamicForm)
                Me._DynamicFormTemplate = Value
            End Set
        End Property

        Private _HTML As String
        Public Property HTML() As String
            Get
                Return Me._HTML
            End Get
            Set(ByVal Value As String)
                Me._HTML = Value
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

        Private _Valuefields As String
        Public Property Valuefields() As String
            Get
                Return Me._Valuefields
            End Get
            Set(ByVal Value As String)
                Me._Valuefields = Value
            End Set
        End Property

        Private _GenerateNoResolution As Boolean
        Public Property GenerateNoResolution() As Boolean
            Get
                Return Me._GenerateNoResolution
            End Get
            Set(ByVal Value As Boolean)
                Me._GenerateNoResolution = Value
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

        Private _HasProposedBy As Boolean
        Public Property HasProposedBy() As Boolean
            Get
                Return Me._HasProposedBy
            End Get
            Set(ByVal Value As Boolean)
                Me._HasProposedBy = Value
            End Set
        End Property

        Private _HasSupportedBy As Boolean
        Public Property HasSupportedBy() As Boolean
            Get
                Return Me._HasSupportedBy
            End Get
            Set(ByVal Value As Boolean)
                Me._HasSupportedBy = Value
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

        Private _TitreRTF As String
        Public Property TitreRTF() As String
            Get
                Return Me._TitreRTF
            End Get
            Set(ByVal Value As String)
                Me._TitreRTF = Value
            End Set
        End Property

        Private _TitreRTF2 As String
        Public Property TitreRTF2() As String
            Get
                Return Me._TitreRTF2
            End Get
            Set(ByVal Value As String)
                Me._TitreRTF2 = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs five Replace passes in a fixed order. It reads no field of the instance. The
        ''' argument must not be Nothing, because Replace is called on it directly. Example:
        ''' "[A]&amp;nbsp;&amp;laquo;_&amp;raquo;" becomes "A&amp;nbsp;&amp;laquo;_&amp;raquo;",
        ''' then "A &amp;laquo;_&amp;raquo;", then "A &amp;nbsp;".
        ''' </summary>
        Public Function GetCorrectRTFFormat(rtf As String) As String
            ' Removes every square bracket wherever it appears, not only matched pairs.
            rtf = rtf.Replace("[", String.Empty)
            rtf = rtf.Replace("]", String.Empty)
            ' Must run before the placeholder replacements below. If it ran after them, it would
            ' turn the &nbsp; they insert into plain spaces.
            rtf = rtf.Replace("&nbsp;", " ")
            ' The placeholder escaped a second time, with & written as &amp;. Both this form and
            ' the plain form on the next line end as the same entity.
            rtf = rtf.Replace("&amp;laquo;_&amp;raquo;", "&nbsp;")
            rtf = rtf.Replace("&laquo;_&raquo;", "&nbsp;")

            Return rtf
        End Function
#End Region

    End Class

End Namespace
