Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Namespace Council

    ''' <summary>
    ''' Note and Note2 start empty, Duplicate starts False, ApplyTo starts at 0, and NoteType starts
    ''' at the enum's zero value. CouncilSession_Item stays Nothing until assigned. The setters do
    ''' no validation.
    ''' </summary>
    Public Class CouncilSession_ItemNote
        Inherits BusinessEntity

        Private _CouncilSession_Item As CouncilSession_Item
        ''' <summary>
        ''' Assigning Nothing through Note replaces this empty default, so a later read of Note
        ''' returns Nothing rather than an empty string.
        ''' </summary>
        Private _Note As String = String.Empty
        ''' <summary>
        ''' Note2 is stored and returned apart from Note; setting one never changes the other.
        ''' </summary>
        Private _Note2 As String = String.Empty
        ''' <summary>
        ''' The setter keeps any NoteTypeEnum value, including an integer converted to the enum that
        ''' matches no declared member, and the getter returns it unchanged.
        ''' </summary>
        Private _NoteType As NoteTypeEnum
        ''' <summary>
        ''' ApplyTo accepts any Integer, negatives included, and nothing in this class ties it to
        ''' NoteType.
        ''' </summary>
        Private _ApplyTo As Integer
        ''' <summary>
        ''' Duplicate is only stored and returned; no member of this class acts on it.
        ''' </summary>
        Private _Duplicate As Boolean = False


        Public Property CouncilSession_Item() As CouncilSession_Item
            Get
                ' Returns whatever was last assigned, or Nothing if the setter was never called.
                Return _CouncilSession_Item
            End Get
            Set(ByVal value As CouncilSession_Item)
                _CouncilSession_Item = value
            End Set
        End Property


        Public Property Note() As String
            Get
                Return _Note
            End Get
            Set(ByVal value As String)
                _Note = value
            End Set
        End Property

        Public Property Note2() As String
            Get
                Return _Note2
            End Get
            Set(ByVal value As String)
                _Note2 = value
            End Set
        End Property

        Public Property NoteType() As NoteTypeEnum
            Get
                Return _NoteType
            End Get
            Set(ByVal value As NoteTypeEnum)
                _NoteType = value
            End Set
        End Property

        Public Property ApplyTo() As Integer
            Get
                Return _ApplyTo
            End Get
            Set(ByVal value As Integer)
                _ApplyTo = value
            End Set
        End Property

        Public Property Duplicate() As Boolean
            Get
                Return _Duplicate
            End Get
            Set(ByVal value As Boolean)
                _Duplicate = value
            End Set
        End Property


    End Class

End Namespace
