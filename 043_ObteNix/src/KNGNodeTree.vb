''' <summary>
''' Shows the design map's node trees in a TreeView and lets the user add new trees and folders.
''' Setting DesignMap clears the view and rebuilds it. Each KNDesignMapNodeTree becomes a top-level
''' node, and its flat folder list is hung beneath it by resolving each folder's ParentID to an
''' existing TreeNode, creating missing parents first by recursion. Every TreeNode's Tag holds its
''' model object, which GetTree, FindTreeNode and the CanModify/CanSearch properties read back.
''' DesignMap must be set before NewTree is called, because NewTree reads m_Designmap.
''' </summary>
Public Class KNGNodeTree

    ''' <summary>
    ''' The map whose NodeTrees list is both displayed here and extended by NewTree.
    ''' </summary>
    Private m_Designmap As DranoTo.KNDesignMap
    Private m_TreeView As TreeView

    Friend Sub New(ByVal in_TreeView As TreeView)
        m_TreeView = in_TreeView
    End Sub
    Public Property DesignMap() As DranoTo.KNDesignMap
        Get
            Return m_Designmap
        End Get
        Set(ByVal Value As DranoTo.KNDesignMap)
            m_Designmap = Value
            ' Every assignment rebuilds the whole view, so any earlier expansion and selection are
            ' lost.
            FillinTree()
        End Set
    End Property

    Private Sub FillinTree()
        Dim method_treeNode As DranoTo.KNDesignMapNodeTree

        ' Clearing first keeps repeated assignments from duplicating top-level nodes; with no
        ' NodeTrees the view is left empty.
        m_TreeView.Nodes.Clear()
        If m_Designmap.NodeTrees Is Nothing Then Exit Sub

        For Each method_treeNode In m_Designmap.NodeTrees
            AddnodeTree(method_treeNode)
        Next

    End Sub
    ''' <summary>
    ''' The tree object goes into the Tag so that GetTree can find it from any descendant node. Any
    ''' exception while building one tree is caught and ignored, so the remaining trees are still
    ''' added.
    ''' </summary>
    Private Sub AddnodeTree(ByRef in_tree As DranoTo.KNDesignMapNodeTree)
        Dim method_NewNode As TreeNode
        Dim method_FolderNode As DranoTo.KNContainerTreeNode
        Dim method_tree As ArrayList

        Try
            method_NewNode = m_TreeView.Nodes.Add(in_tree.Name)
            method_NewNode.Expand()
            method_NewNode.Tag = in_tree

            ' The folder list is flat and a child may come before its parent;
            ' AddContainerNodeToTree places each one, and Nothing entries are skipped.
            method_tree = in_tree.GetFolderTree
            For Each method_FolderNode In method_tree
                If Not method_FolderNode Is Nothing Then
                    AddContainerNodeToTree(method_FolderNode, method_tree, method_NewNode)
                End If
            Next

        Catch method_ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Returns the TreeNode for in_containerNode, creating it if needed. Example: list [B (parent
    ''' A), A (parent INI0)]. For B, A is not yet in the view but is found in the list, so recursion
    ''' adds A under the root and returns it, and B is added under A. When A's own turn comes,
    ''' FindTreeNode finds it and it is not added again.
    ''' </summary>
    Private Function AddContainerNodeToTree( _
            ByRef in_containerNode As DranoTo.KNContainerTreeNode, _
            ByRef in_containerTree As ArrayList, _
            ByRef containerRoot As TreeNode) As TreeNode

        Dim _containerRoot As TreeNode
        Dim _tmp As TreeNode
        Dim _tmpFolder As DranoTo.KNContainerTreeNode

        If in_containerNode Is Nothing Then Return Nothing

        Dim method_searchTreeNode As TreeNode
        Dim method_newNode As TreeNode

        ' This check stops a folder from being added twice after an earlier recursion already
        ' created it as someone's parent.
        _tmp = FindTreeNode(in_containerNode.ID, containerRoot)
        If Not _tmp Is Nothing Then
            _containerRoot = _tmp
            GoTo done
        End If

        ' A ParentID of "INI0" puts the folder directly under the tree node.
        If in_containerNode.ParentID = "INI0" Then
            method_searchTreeNode = containerRoot
        Else
            method_searchTreeNode = FindTreeNode(in_containerNode.ParentID, containerRoot)
        End If

        If method_searchTreeNode Is Nothing Then
            'The parent is not in the TreeView??

            _tmpFolder = FindContainerNode(in_containerNode.ParentID, in_containerTree)
            ' If the parent ID matches no folder in the list, the folder is still shown, directly
            ' under the tree node.
            If _tmpFolder Is Nothing Then
                'This is not found in containerTree
                _tmp = containerRoot.Nodes.Add(in_containerNode.Name)
                _tmp.Tag = in_containerNode
                _containerRoot = _tmp
                GoTo done
            End If

            'This should look for the parent and add this node by recursion
            method_searchTreeNode = AddContainerNodeToTree(_tmpFolder, in_containerTree, containerRoot)
        End If

        ' If the parent still could not be resolved, _containerRoot stays Nothing and Nothing is
        ' returned.
        If Not method_searchTreeNode Is Nothing Then
            method_newNode = method_searchTreeNode.Nodes.Add(in_containerNode.Name)
            method_newNode.Tag = in_containerNode
            _containerRoot = method_newNode
        End If

done:
        Return _containerRoot

    End Function
    ''' <summary>
    ''' Linear search by ID over the flat folder list, skipping Nothing entries; the first match
    ''' wins.
    ''' </summary>
    Private Function FindContainerNode(ByVal in_containerID As String, ByVal in_arr As ArrayList) As DranoTo.KNContainerTreeNode
        Dim method_node As DranoTo.KNContainerTreeNode

        For Each method_node In in_arr
            If Not method_node Is Nothing AndAlso method_node.ID = in_containerID Then
                Return method_node
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Depth-first search. The root is matched by RootID when its Tag is a KNContainer, otherwise
    ''' by its KNContainerTreeNode ID. Then each child is tested before its own subtree is searched.
    ''' </summary>
    Private Function FindTreeNode(ByVal in_containerNodeID As String, ByVal in_root As TreeNode) As TreeNode
        Dim _searchingNode As TreeNode
        Dim _result As TreeNode

        If TypeOf in_root.Tag Is DranoTo.KNContainer Then
            If CType(in_root.Tag, DranoTo.KNContainer).RootID = in_containerNodeID Then
                Return in_root
            End If
        Else
            If CType(in_root.Tag, DranoTo.KNContainerTreeNode).ID = in_containerNodeID Then
                Return in_root
            End If
        End If

        For Each _searchingNode In in_root.Nodes
            If CType(_searchingNode.Tag, DranoTo.KNContainerTreeNode).ID Is in_containerNodeID Then
                Return _searchingNode
            End If

            _result = FindTreeNode(in_containerNodeID, _searchingNode)
            If Not _result Is Nothing Then
                Return _result
            End If
        Next

        Return Nothing   'In this root, I don't find this one


    End Function

    ''' <summary>
    ''' Follows Parent links up to the top-level node; Nothing in gives Nothing out.
    ''' </summary>
    Private Function GetRoot(ByVal in_treeNode As TreeNode) As TreeNode

        If in_treeNode Is Nothing Then
            Return Nothing
        ElseIf in_treeNode.Parent Is Nothing Then
            Return in_treeNode
        Else
            Return GetRoot(in_treeNode.Parent)
        End If

    End Function
    ''' <summary>
    ''' The tree that owns a node is the Tag of its top-level node; the result is Nothing if that
    ''' Tag is not a KNDesignMapNodeTree.
    ''' </summary>
    Private Function GetTree(ByVal in_Node As TreeNode) As DranoTo.KNDesignMapNodeTree
        Dim _root As TreeNode

        _root = GetRoot(in_Node)
        If _root Is Nothing Then
            Return Nothing
        ElseIf TypeOf _root.Tag Is DranoTo.KNDesignMapNodeTree Then
            Return CType(_root.Tag, DranoTo.KNDesignMapNodeTree)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Returns the first tree with the given name, or Nothing when there is no NodeTrees list or no
    ''' match.
    ''' </summary>
    Private Function GetTreeByName(ByVal in_name As String) As DranoTo.KNDesignMapNodeTree
        Dim method_treeNode As DranoTo.KNDesignMapNodeTree

        If m_Designmap.NodeTrees Is Nothing Then
            Return Nothing
        End If

        For Each method_treeNode In m_Designmap.NodeTrees
            If method_treeNode.Name = in_name Then
                Return method_treeNode
            End If
        Next

        Return Nothing

    End Function
    Public Sub NewTree()
        Dim _treeName As String
        Dim _newDmTree As DranoTo.KNDesignMapNodeTree

        ' The trimmed name must be 3 to 50 characters long, so a cancelled prompt is rejected
        ' here.
        _treeName = Trim(InputBox(PublicShare.GetLocalizedString("strInputTreeName"), "", ""))
        If _treeName.Length < 3 Or _treeName.Length > 50 Then
            PublicShare.KNMsgBox("strTreeNameLength")
            Exit Sub
        End If

        ' Tree names must be unique, since lookups by name return only the first match.
        _newDmTree = GetTreeByName(_treeName)
        If Not _newDmTree Is Nothing Then
            PublicShare.KNMsgBox("strTreeNameExists")
            Exit Sub
        End If

        _newDmTree = New DranoTo.KNDesignMapNodeTree(_treeName, True)
        ' The model is updated first; AddnodeTree then adds the matching view node without a full
        ' rebuild.
        m_Designmap.NodeTrees.Add(_newDmTree)
        AddnodeTree(_newDmTree)

    End Sub
    Public Sub AddFolder()
        Dim method_NewNode As TreeNode
        Dim method_DMNodeTree As DranoTo.KNDesignMapNodeTree
        Dim _returnContainerTree As DranoTo.KNContainerTreeNode
        Dim _newFolderName As String
        Dim _containerTreeNode As DranoTo.KNContainerTreeNode

        ' The new folder goes under the selected node, which may be a tree node or a folder.
        If m_TreeView.SelectedNode Is Nothing Then Exit Sub

        method_DMNodeTree = GetTree(m_TreeView.SelectedNode)
        If method_DMNodeTree Is Nothing Then Exit Sub

        _newFolderName = Trim(InputBox(PublicShare.GetLocalizedString("InputFolderName"), "", PublicShare.GetLocalizedString("str10000")))

        ' The name must be 3 to 50 characters long and no sibling under the selected node may
        ' already have it; all three failures show the same message.
        If _newFolderName.Length < 3 Or _newFolderName.Length > 50 Or FolderNameExists(_newFolderName, m_TreeView.SelectedNode) Then
            PublicShare.KNMsgBox("FolderNameEmpty")
            Exit Sub
        End If

        If _newFolderName = method_DMNodeTree.Name Then
            'treeName can't be same as the folder name in the folder tree
            PublicShare.KNMsgBox("FolderNameInvalid")
            Exit Sub
        End If

        _containerTreeNode = New DranoTo.KNContainerTreeNode
        With _containerTreeNode
            ' Under a folder the parent is that folder's ID; under a tree node it is the tree's
            ' RootID.
            If TypeOf m_TreeView.SelectedNode.Tag Is DranoTo.KNContainerTreeNode Then
                .ParentID = CType(m_TreeView.SelectedNode.Tag, DranoTo.KNContainerTreeNode).ID
            Else
                .ParentID = method_DMNodeTree.RootID
            End If

            .Name = _newFolderName
        End With

        ' The tree decides whether the folder is added. A view node is created only when the tree
        ' returns a node, and that returned object, not the local one, becomes the Tag.
        _returnContainerTree = method_DMNodeTree.AddTreeNode(_containerTreeNode)
        If Not _returnContainerTree Is Nothing Then
            method_NewNode = m_TreeView.SelectedNode.Nodes.Add(_newFolderName)
            method_NewNode.Tag = _returnContainerTree

            ' The new folder is revealed and selected, so a following AddFolder nests inside it.
            method_NewNode.EnsureVisible()
            m_TreeView.SelectedNode = method_NewNode
        End If
    End Sub
    ''' <summary>
    ''' Only direct children's Text is compared, so the same name is allowed at different levels.
    ''' Any exception during the scan yields False.
    ''' </summary>
    Private Function FolderNameExists(ByVal in_name As String, ByVal in_node As TreeNode) As Boolean
        Dim _tn As TreeNode

        Try
            For Each _tn In in_node.Nodes
                If _tn.Text = in_name Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try

        Return False

    End Function
    ''' <summary>
    ''' Passes on the owning tree's flag; False when nothing is selected or no owning tree is found.
    ''' </summary>
    Public ReadOnly Property CanModify() As Boolean
        Get
            Dim method_tree As DranoTo.KNDesignMapNodeTree

            If m_TreeView.SelectedNode Is Nothing Then Return False

            method_tree = GetTree(m_TreeView.SelectedNode)
            If Not method_tree Is Nothing Then
                Return method_tree.CanModify
            Else
                Return False
            End If

        End Get
    End Property
    Public ReadOnly Property CanSearch() As Boolean
        Get
            Dim method_tree As DranoTo.KNDesignMapNodeTree

            If m_TreeView.SelectedNode Is Nothing Then Return False

            method_tree = GetTree(m_TreeView.SelectedNode)
            If Not method_tree Is Nothing Then
                Return method_tree.CanSearch
            Else
                Return False
            End If

        End Get
    End Property

End Class
