' Stand-in for Aspose.Words (paid, not served): an inline picture. Its bytes are held and written
' into the .docx as an image part; PDF output draws it.

Namespace Drawing

    Public Enum ShapeType
        Image = 75
        TextBox = 202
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

        Friend ReadOnly Property ShapeType As ShapeType
        Public Property Width As Double
        Public Property Height As Double

        Friend Overrides Function CloneTo(doc As DocumentBase, deep As Boolean) As Node
            Return New Shape(doc, ShapeType) With {.ImageBytes = ImageBytes, .Width = Width, .Height = Height, .RPr = CopyXml(RPr)}
        End Function

    End Class

End Namespace
