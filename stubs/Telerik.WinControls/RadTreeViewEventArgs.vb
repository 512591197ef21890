' Stand-in for Telerik UI for WinForms' tree event arguments (Telerik.WinControls.UI), which no
' registry serves: the node the event is about.

Namespace Telerik.WinControls.UI

    Public Class RadTreeViewEventArgs
        Inherits EventArgs

        Private ReadOnly m_Node As RadTreeNode

        Public Sub New(ByVal node As RadTreeNode)
            m_Node = node
        End Sub

        Public ReadOnly Property Node As RadTreeNode
            Get
                Return m_Node
            End Get
        End Property

    End Class

    Public Class TreeNodeCheckedEventArgs
        Inherits RadTreeViewEventArgs

        Public Sub New(ByVal node As RadTreeNode)
            MyBase.New(node)
        End Sub

    End Class

End Namespace
