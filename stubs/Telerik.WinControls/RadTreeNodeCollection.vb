' Stand-in for Telerik UI for WinForms' RadTreeNodeCollection (Telerik.WinControls.UI), which no
' registry serves. A view over a System.Windows.Forms.TreeNodeCollection that holds RadTreeNodes.

Imports System.Windows.Forms

Namespace Telerik.WinControls.UI

    ''' <summary>
    ''' Only a RadTreeNode can be added in this stub, unlike Telerik's collection, which also has
    ''' Add overloads taking just the node's text.
    ''' </summary>
    Public Class RadTreeNodeCollection
        Implements IEnumerable(Of RadTreeNode)

        Private ReadOnly m_Inner As TreeNodeCollection

        Friend Sub New(ByVal inner As TreeNodeCollection)
            m_Inner = inner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Inner.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As RadTreeNode
            Get
                Return CType(m_Inner(index), RadTreeNode)
            End Get
        End Property

        Public Sub Add(ByVal node As RadTreeNode)
            m_Inner.Add(node)
        End Sub

        Public Sub Clear()
            m_Inner.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of RadTreeNode) Implements IEnumerable(Of RadTreeNode).GetEnumerator
            Dim nodes As New List(Of RadTreeNode)
            For Each node As TreeNode In m_Inner
                nodes.Add(CType(node, RadTreeNode))
            Next
            Return nodes.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
