' Stand-in for Aspose.Cells (paid, not served): the workbook property collections under the names
' Aspose.Cells gives them; their members are shared in Aspose.Common/Properties/DocumentProperties.vb.

Namespace Properties

    Public Class BuiltInDocumentPropertyCollection
        Inherits BuiltInPropertyCollection
    End Class

    Public Class CustomDocumentPropertyCollection
        Inherits CustomPropertyCollection
    End Class

End Namespace
