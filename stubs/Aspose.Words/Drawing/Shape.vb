' Stand-in for Aspose.Words (paid, not served): an inline picture. Its bytes are held and written
' into the .docx as an image part; PDF output draws it.

Namespace Drawing

    Public Enum ShapeType
        Image = 75
        TextBox = 202
    End Enum

    Public Enum WrapType
        None = 0
        Inline = 1
        TopBottom = 2
        Square = 3
        Tight = 4
        Through = 5
    End Enum

    Public Class Shape
        Inherits Inline

        Friend ImageBytes As Byte()

        Public Sub New(doc As DocumentBase, type As ShapeType)
            MyBase.New(doc)
            ShapeType = type
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Shape
            End Get
        End Property

        Public ReadOnly Property ShapeType As ShapeType
        Public Property Width As Double
        Public Property Height As Double
        Public Property WrapType As WrapType = WrapType.Inline

        Public ReadOnly Property HasImage As Boolean
            Get
                Return ImageBytes IsNot Nothing
            End Get
        End Property

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Return New Shape(doc, ShapeType) With {.ImageBytes = ImageBytes, .Width = Width, .Height = Height, .RPr = CopyXml(RPr), .WrapType = WrapType}
        End Function

    End Class

End Namespace
