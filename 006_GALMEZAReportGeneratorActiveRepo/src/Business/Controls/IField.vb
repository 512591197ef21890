' Declares a computed field through a default value, a formula string and the FieldType it yields.
Imports System.ComponentModel

Namespace Business.Controls

    Public Interface IField
        Inherits IPGControl

        Property DefaultValue As String

        Property Formula As String

        Property FieldType As FieldType

    End Interface
End Namespace
