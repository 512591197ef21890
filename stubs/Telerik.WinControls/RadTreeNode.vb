' Stand-in for Telerik UI for WinForms' RadTreeNode (Telerik.WinControls.UI), which no registry
' serves. A System.Windows.Forms.TreeNode whose children are RadTreeNodes, with Telerik's settable
' Expanded and Selected.

Imports System.Windows.Forms

Namespace Telerik.WinControls.UI

    Public Class RadTreeNode
        Inherits TreeNode

        Private ReadOnly m_Nodes As RadTreeNodeCollection

        Public Sub New()
            MyBase.New()
            m_Nodes = New RadTreeNodeCollection(MyBase.Nodes)
        End Sub

        ''' <summary>The child nodes.</summary>
        Public Shadows ReadOnly Property Nodes As RadTreeNodeCollection
            Get
                Return m_Nodes
            End Get
        End Property

        ''' <summary>Whether the node shows its children; setting it expands or collapses the node.</summary>
        Public Property Expanded As Boolean
            Get
                Return IsExpanded
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Expand()
                Else
                    Collapse()
                End If
            End Set
        End Property

        ''' <summary>Whether the node is its tree's selected node; setting it selects the node.</summary>
        Public Property Selected As Boolean
            Get
                Return TreeView IsNot Nothing AndAlso TreeView.SelectedNode Is Me
            End Get
            Set(ByVal value As Boolean)
                If TreeView Is Nothing Then
                    Return
                End If
                If value Then
                    TreeView.SelectedNode = Me
                ElseIf TreeView.SelectedNode Is Me Then
                    TreeView.SelectedNode = Nothing
                End If
            End Set
        End Property

    End Class

End Namespace
