' Stand-in for the Infragistics Windows Forms controls that CGPro's main window uses (UltraTree,
' UltraProgressBar and the dock manager's panes), which are a commercial library that can't be had.
' Built on the Windows Forms controls: the tree is a TreeView whose nodes carry a key, a tag, a
' check state and a node style; only the members frmMain calls. Compiled into CGPro.
Imports System.Windows.Forms

Namespace Global.Infragistics.Win.UltraWinTree

    Public Enum NodeStyle
        [Default]
        Standard
        CheckBox
    End Enum

    ''' <summary>
    ''' The node's own appearance settings; only its style is used.
    ''' </summary>
    Public Class Override
        Public NodeStyle As NodeStyle = NodeStyle.Default
    End Class

    Public Class NodeEventArgs
        Inherits EventArgs
        Public ReadOnly TreeNode As UltraTreeNode
        Public Sub New(ByVal pNode As UltraTreeNode)
            TreeNode = pNode
        End Sub
    End Class

    Public Class SelectEventArgs
        Inherits EventArgs
        Public ReadOnly NewSelections As UltraTreeNode()
        Public Sub New(ByVal ParamArray pNodes As UltraTreeNode())
            NewSelections = pNodes
        End Sub
    End Class

    Public Class NodeEnumerator
        Private moInner As IEnumerator
        Public Sub New(ByVal pNodes As TreeNodeCollection)
            moInner = pNodes.GetEnumerator
        End Sub
        Public Function MoveNext() As Boolean
            Return moInner.MoveNext
        End Function
        Public ReadOnly Property Current() As UltraTreeNode
            Get
                Return CType(moInner.Current, UltraTreeNode)
            End Get
        End Property
    End Class

    Public Class TreeNodesCollection
        Private moNodes As TreeNodeCollection
        Public Sub New(ByVal pNodes As TreeNodeCollection)
            moNodes = pNodes
        End Sub
        Public Function Add(ByVal pNode As UltraTreeNode) As UltraTreeNode
            moNodes.Add(pNode)
            Return pNode
        End Function
        ''' <summary>
        ''' A node with a key alone shows its key.
        ''' </summary>
        Public Function Add(ByVal Key As String, Optional ByVal Text As String = Nothing) As UltraTreeNode
            Dim oNode As New UltraTreeNode
            oNode.Key = Key
            oNode.Text = If(Text Is Nothing, Key, Text)
            Return Add(oNode)
        End Function
        Default Public ReadOnly Property Item(ByVal Index As Integer) As UltraTreeNode
            Get
                Return CType(moNodes(Index), UltraTreeNode)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return moNodes.Count
            End Get
        End Property
        Public Sub Clear()
            moNodes.Clear()
        End Sub
        Public Function GetEnumerator() As NodeEnumerator
            Return New NodeEnumerator(moNodes)
        End Function
    End Class

    Public Class UltraTreeNode
        Inherits TreeNode

        Public ReadOnly Override As New Override

        Public Property Key() As String
            Get
                Return Name
            End Get
            Set(ByVal Value As String)
                Name = Value
            End Set
        End Property

        Public Shadows ReadOnly Property Nodes() As TreeNodesCollection
            Get
                Return New TreeNodesCollection(MyBase.Nodes)
            End Get
        End Property

        Public Shadows ReadOnly Property Parent() As UltraTreeNode
            Get
                Return TryCast(MyBase.Parent, UltraTreeNode)
            End Get
        End Property

        Public Property Selected() As Boolean
            Get
                Return TreeView IsNot Nothing AndAlso TreeView.SelectedNode Is Me
            End Get
            Set(ByVal Value As Boolean)
                If TreeView Is Nothing Then Return
                If Value Then
                    TreeView.SelectedNode = Me
                ElseIf Selected Then
                    TreeView.SelectedNode = Nothing
                End If
            End Set
        End Property

        Public Property Expanded() As Boolean
            Get
                Return IsExpanded
            End Get
            Set(ByVal Value As Boolean)
                If Value Then Expand() Else Collapse()
            End Set
        End Property

        ''' <summary>
        ''' Setting it on a node in a tree raises the tree's AfterCheck when the state changes.
        ''' </summary>
        Public Property CheckedState() As CheckState
            Get
                Return If(Checked, CheckState.Checked, CheckState.Unchecked)
            End Get
            Set(ByVal Value As CheckState)
                Checked = (Value = CheckState.Checked)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The tree's selection; one node at most.
    ''' </summary>
    Public Class SelectedNodesCollection
        Private moTree As UltraTree
        Public Sub New(ByVal pTree As UltraTree)
            moTree = pTree
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Integer) As UltraTreeNode
            Get
                If Index <> 0 OrElse Count = 0 Then Throw New ArgumentOutOfRangeException("Index")
                Return CType(moTree.SelectedNode, UltraTreeNode)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return If(moTree.SelectedNode Is Nothing, 0, 1)
            End Get
        End Property
        Public Sub Clear()
            moTree.SelectedNode = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' A tree whose nodes show check boxes; the user can check only nodes styled CheckBox, code can
    ''' check any.
    ''' </summary>
    Public Class UltraTree
        Inherits TreeView

        Public Shadows Event AfterCheck(ByVal sender As Object, ByVal e As NodeEventArgs)
        Public Shadows Event AfterSelect(ByVal sender As Object, ByVal e As SelectEventArgs)

        Public Sub New()
            CheckBoxes = True
            HideSelection = False
        End Sub

        Public Shadows ReadOnly Property Nodes() As TreeNodesCollection
            Get
                Return New TreeNodesCollection(MyBase.Nodes)
            End Get
        End Property

        Public ReadOnly Property SelectedNodes() As SelectedNodesCollection
            Get
                Return New SelectedNodesCollection(Me)
            End Get
        End Property

        Public Function GetNodeFromPoint(ByVal X As Integer, ByVal Y As Integer) As UltraTreeNode
            Return TryCast(GetNodeAt(X, Y), UltraTreeNode)
        End Function

        Protected Overrides Sub OnBeforeCheck(ByVal e As TreeViewCancelEventArgs)
            Dim oNode As UltraTreeNode = TryCast(e.Node, UltraTreeNode)
            If e.Action <> TreeViewAction.Unknown AndAlso (oNode Is Nothing OrElse oNode.Override.NodeStyle <> NodeStyle.CheckBox) Then
                e.Cancel = True
            End If
            MyBase.OnBeforeCheck(e)
        End Sub

        Protected Overrides Sub OnAfterCheck(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterCheck(e)
            RaiseEvent AfterCheck(Me, New NodeEventArgs(TryCast(e.Node, UltraTreeNode)))
        End Sub

        Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            RaiseEvent AfterSelect(Me, New SelectEventArgs(TryCast(e.Node, UltraTreeNode)))
        End Sub
    End Class

End Namespace

Namespace Global.Infragistics.Win.UltraWinProgressBar

    Public Class UltraProgressBar
        Inherits ProgressBar
    End Class

End Namespace

Namespace Global.Infragistics.Win.UltraWinDock

    ''' <summary>
    ''' The dock manager arranges the panes below; here they are docked panels, so it holds nothing.
    ''' </summary>
    Public Class UltraDockManager
        Inherits System.ComponentModel.Component
    End Class

    ''' <summary>
    ''' An edge of the form that holds docked panes.
    ''' </summary>
    Public Class WindowDockingArea
        Inherits Panel
    End Class

    ''' <summary>
    ''' A pane inside a docking area that holds one control.
    ''' </summary>
    Public Class DockableWindow
        Inherits Panel
    End Class

    ''' <summary>
    ''' An edge's strip of tabs for panes that are hidden; panes are never unpinned here.
    ''' </summary>
    Public Class UnpinnedTabArea
        Inherits Panel
    End Class

    Public Class AutoHideControl
        Inherits Panel
    End Class

End Namespace
