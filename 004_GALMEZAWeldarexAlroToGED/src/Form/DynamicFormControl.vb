' Describes one control on a dynamic form: its type, label, codes, edit formats, display flags,
' column count and titles, and bilingual titles. Instances are collected in DynamicForm.Controls.
' The class only stores values. The constructor sets the control type to String and gives every
' string property an empty starting value rather than Nothing. ControlTypeID is the one derived
' member and is computed from ControlType on each read.
Namespace Form

    Public Class DynamicFormControl
        Inherits Commun.NewClass.BusinessEntity

#Region "Constructor"
        ''' <summary>
        ''' Hidden, Enabled, Require and IsEditable are not set here and start False, and
        ''' ModelControlID starts at 0. AddLang2 is set to False explicitly.
        ''' </summary>
        Public Sub New()
            Me.ControlType = Commun.Enums.ControlTypeEnum.[String]
            Me.Label = String.Empty
            Me.Code = String.Empty
            Me.Code2 = String.Empty
            Me.ObjectID = 0
            Me.EditFormat = String.Empty
            Me.EditFormat2 = String.Empty
            ' The column count is held as text, not as a number. Code that needs a count must
            ' parse it, and the empty default does not parse as an integer.
            Me.NbColumns = String.Empty
            Me.ColumnsTitles = String.Empty
            Me.AddLang2 = False
            Me.BilingualColumnsTitles = String.Empty
        End Sub
#End Region

#Region "Properties"
        Private _ControlType As Commun.Enums.ControlTypeEnum
        Public Property ControlType() As Commun.Enums.ControlTypeEnum
            Get
                Return Me._ControlType
            End Get
            Set(ByVal Value As Commun.Enums.ControlTypeEnum)
                Me._ControlType = Value
            End Set
        End Property

        Private _Label As String
        Public Property Label() As String
            Get
                Return Me._Label
            End Get
            Set(ByVal Value As String)
                Me._Label = Value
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

        Private _Code2 As String
        Public Property Code2() As String
            Get
                Return Me._Code2
            End Get
            Set(ByVal Value As String)
                Me._Code2 = Value
            End Set
        End Property

        Private _ObjectID As Long
        Public Property ObjectID() As Long
            Get
                Return Me._ObjectID
            End Get
            Set(ByVal Value As Long)
                Me._ObjectID = Value
            End Set
        End Property

        Private _Hidden As Boolean
        Public Property Hidden() As Boolean
            Get
                Return Me._Hidden
            End Get
            Set(ByVal Value As Boolean)
                Me._Hidden = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts False, like Hidden and Require, until a caller sets it.
        ''' </summary>
        Private _Enabled As Boolean
        Public Property Enabled() As Boolean
            Get
                Return Me._Enabled
            End Get
            Set(ByVal Value As Boolean)
                Me._Enabled = Value
            End Set
        End Property

        Private _EditFormat As String
        Public Property EditFormat() As String
            Get
                Return Me._EditFormat
            End Get
            Set(ByVal Value As String)
                Me._EditFormat = Value
            End Set
        End Property

        Private _EditFormat2 As String
        Public Property EditFormat2() As String
            Get
                Return Me._EditFormat2
            End Get
            Set(ByVal Value As String)
                Me._EditFormat2 = Value
            End Set
        End Property

        Private _ModelControlID As Long
        Public Property ModelControlID() As Long
            Get
                Return Me._ModelControlID
            End Get
            Set(ByVal Value As Long)
                Me._ModelControlID = Value
            End Set
        End Property

        Private _Require As Boolean
        Public Property Require() As Boolean
            Get
                Return Me._Require
            End Get
            Set(ByVal Value As Boolean)
                Me._Require = Value
            End Set
        End Property

        Private _NbColumns As String
        Public Property NbColumns() As String
            Get
                Return Me._NbColumns
            End Get
            Set
                Me._NbColumns = Value
            End Set
        End Property

        Private _ColumnsTitles As String
        Public Property ColumnsTitles() As String
            Get
                Return Me._ColumnsTitles
            End Get
            Set
                Me._ColumnsTitles = Value
            End Set
        End Property

        Private _AddLang2 As Boolean
        Public Property AddLang2() As Boolean
            Get
                Return Me._AddLang2
            End Get
            Set
                Me._AddLang2 = Value
            End Set
        End Property

        Private _BilingualColumnsTitles As String
        Public Property BilingualColumnsTitles() As String
            Get
                Return Me._BilingualColumnsTitles
            End Get
            Set
                Me._BilingualColumnsTitles = Value
            End Set
        End Property

        ''' <summary>
        ''' Has no backing field and no setter. It is computed on each read from ControlType and
        ''' returns that enum's numeric value as an Integer, so it can never disagree with
        ''' ControlType.
        ''' </summary>
        Public ReadOnly Property ControlTypeID() As Integer
            Get
                Return Me.ControlType
            End Get
        End Property

        ''' <summary>
        ''' Not set by the constructor. It holds whatever Guid a caller assigns.
        ''' </summary>
        Private _IdTemp As Guid
        Public Property IdTemp() As Guid
            Get
                Return Me._IdTemp
            End Get
            Set(ByVal Value As Guid)
                Me._IdTemp = Value
            End Set
        End Property

        Private _IsEditable As Boolean
        'This property is use to know if we can edit the control
        Public Property IsEditable() As Boolean
            Get
                Return Me._IsEditable
            End Get
            Set(ByVal Value As Boolean)
                Me._IsEditable = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
