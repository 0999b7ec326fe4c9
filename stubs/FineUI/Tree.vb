' Stand-in for FineUI's tree control (FineUI.Tree, TreeNode, TreeNodeCollection, TreeCheckEventArgs):
' nodes held in memory, each knowing its parent node; FindNode searches the whole tree by node id.
Imports System.Collections.ObjectModel

Namespace FineUI

    Public Class TreeNode
        Public Property NodeID As String = ""
        Public Property Text As String = ""
        Public Property Expanded As Boolean
        Public Property Checked As Boolean
        Public Property Leaf As Boolean
        Public Property IconUrl As String = ""
        Public Property Icon As Icon
        Public Property EnablePostBack As Boolean
        Public Property AutoPostBack As Boolean
        Public Property NavigateUrl As String = ""
        Public Property OnClientClick As String = ""
        Public Property Target As String = ""
        Public Property EnableCheckBox As Boolean
        Public Property CommandName As String = ""
        Public Property CommandArgument As String = ""
        Public ReadOnly Property Nodes As New TreeNodeCollection(Me)
        ''' <summary>The node whose Nodes holds this one; Nothing at the top level.</summary>
        Public Property ParentNode As TreeNode
    End Class

    Public Class TreeNodeCollection
        Inherits Collection(Of TreeNode)
        Private ReadOnly Owner As TreeNode
        Public Sub New(Optional ByVal owner As TreeNode = Nothing)
            Me.Owner = owner
        End Sub
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TreeNode)
            item.ParentNode = Owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class TreeCheckEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As TreeNode
        Public ReadOnly Property Checked As Boolean
        Public Sub New(ByVal node As TreeNode, ByVal checked As Boolean)
            Me.Node = node
            Me.Checked = checked
        End Sub
    End Class

    ''' <summary>
    ''' The tree writes only its bare WebControl tag and no markup for its nodes. The FineUI tree
    ''' shows its nodes as a client-side widget.
    ''' </summary>
    Public Class Tree
        Inherits ControlBase
        Public ReadOnly Property Nodes As New TreeNodeCollection
        Public Property SelectedNodeIDArray As String() = New String() {}
        Public Property EnableIcons As Boolean = True
        Public Property EnableSingleExpand As Boolean
        Public Property EnableArrows As Boolean
        Public Property AutoScroll As Boolean
        Public Property EnableLines As Boolean = True
        Public Property EnableAnimate As Boolean
        Public Property EnableMultiSelect As Boolean

        Private Shared Iterator Function AllNodes(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
            For Each n In nodes
                Yield n
                For Each c In AllNodes(n.Nodes)
                    Yield c
                Next
            Next
        End Function

        ''' <summary>The first node, at any depth, whose NodeID is nodeID; Nothing if none.</summary>
        Public Function FindNode(ByVal nodeID As String) As TreeNode
            Return AllNodes(Nodes).FirstOrDefault(Function(n) n.NodeID = nodeID)
        End Function

        ''' <summary>Checks the given nodes and all nodes below them.</summary>
        Public Sub CheckAllNodes(ByVal nodes As TreeNodeCollection)
            For Each n In AllNodes(nodes)
                n.Checked = True
            Next
        End Sub

        Public Sub UncheckAllNodes(ByVal nodes As TreeNodeCollection)
            For Each n In AllNodes(nodes)
                n.Checked = False
            Next
        End Sub

        Public Function GetCheckedNodes() As TreeNode()
            Return AllNodes(Nodes).Where(Function(n) n.Checked).ToArray()
        End Function
    End Class

End Namespace
