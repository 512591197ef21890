' Stand-in for Telerik UI for WinForms' RadTreeView (Telerik.WinControls.UI), which no registry
' serves. Built on System.Windows.Forms.TreeView with the members part 012 uses: its nodes as
' RadTreeNode, the designer's Telerik-only properties, ISupportInitialize, and the events
' SelectedNodeChanged and NodeCheckedChanged raised from TreeView's AfterSelect and AfterCheck.

Imports System.ComponentModel
Imports System.Windows.Forms
Imports Telerik.WinControls

Namespace Telerik.WinControls.UI

    Public Delegate Sub RadTreeViewEventHandler(ByVal sender As Object, ByVal e As RadTreeViewEventArgs)
    Public Delegate Sub TreeNodeCheckedEventHandler(ByVal sender As Object, ByVal e As TreeNodeCheckedEventArgs)

    Public Class RadTreeView
        Inherits TreeView
        Implements ISupportInitialize

        Private ReadOnly m_Nodes As RadTreeNodeCollection
        Private ReadOnly m_RootElement As New RootRadElement()

        ''' <summary>Raised after a node has been selected.</summary>
        Public Event SelectedNodeChanged As RadTreeViewEventHandler
        ''' <summary>Raised after a node's check box has changed.</summary>
        Public Event NodeCheckedChanged As TreeNodeCheckedEventHandler

        Public Sub New()
            MyBase.New()
            m_Nodes = New RadTreeNodeCollection(MyBase.Nodes)
        End Sub

        ''' <summary>The top-level nodes.</summary>
        Public Shadows ReadOnly Property Nodes As RadTreeNodeCollection
            Get
                Return m_Nodes
            End Get
        End Property

        ''' <summary>Kept for the designer; selection stays single, as in TreeView.</summary>
        Public Property MultiSelect As Boolean

        ''' <summary>Kept for the designer; -1 leaves TreeView's own item height.</summary>
        Public Property SpacingBetweenNodes As Integer = -1

        ''' <summary>Kept for the designer; TreeView draws with the system theme.</summary>
        Public Property ThemeName As String = String.Empty

        Public ReadOnly Property RootElement As RootRadElement
            Get
                Return m_RootElement
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub

        Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            RaiseEvent SelectedNodeChanged(Me, New RadTreeViewEventArgs(TryCast(e.Node, RadTreeNode)))
        End Sub

        Protected Overrides Sub OnAfterCheck(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterCheck(e)
            RaiseEvent NodeCheckedChanged(Me, New TreeNodeCheckedEventArgs(TryCast(e.Node, RadTreeNode)))
        End Sub

    End Class

End Namespace
