' Describes a menu entry and its children; SubMenuDefinition holds entries of the same type, so
' definitions form a tree.
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Business.Menus

    Public Interface IMenuDefinition
        Property Tag As Object
        Property Name As String
        Property Description As String
        Property SubMenuDefinition As IList(Of IMenuDefinition)
    End Interface
End Namespace
