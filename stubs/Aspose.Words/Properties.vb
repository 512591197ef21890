' Stand-in for Aspose.Words (paid, not served): the document property collections under the names
' Aspose.Words gives them; their members are shared in Aspose.Common/Properties/DocumentProperties.vb.

Namespace Properties

    Public Class BuiltInDocumentProperties
        Inherits BuiltInPropertyCollection
    End Class

    Public Class CustomDocumentProperties
        Inherits CustomPropertyCollection
    End Class

End Namespace
