' Shows the folder trees of a design map in a checkable TreeView and reports which design blocks
' the user has checked or selected. Each tree becomes a top-level TreeNode tagged with its
' KNDesignMapNodeTree, and its folders are placed beneath it by parent ID, each tagged with its
' KNContainerTreeNode, whose DesignNodeID links the folder to a block. Check changes go through
' TreeView1_AfterCheck, which spreads the new state down the branch and onto other folders with
' the same block IDs before raising CheckedBlocksChanged. Selection raises CurrentBlocksChanged
' with the selected branch's block IDs. The node under the mouse, kept by MouseMove, is what the
' context menu and AddFolder act on, and DesignMap must be set before NewTree runs.
Imports System.ComponentModel

Public Class KNGTreeView
#Region "Private Variables"
    ''' <summary>
    ''' Holds every tree in NodeTrees, where names are looked up; NewTree adds to it and saves it.
    ''' </summary>
    Private m_Designmap As DranoTo.KNDesignMap
    Public Event CheckedBlocksChanged(in_BlockList As ArrayList)
    Public Event CurrentBlocksChanged(in_BlockList As ArrayList)
    Private m_RecentView As New ArrayList
    Private m_RecentSearch As New ArrayList
    ''' <summary>
    ''' Compared with the top-level node of a checked node in AfterCheck; a branch under either root
    ''' is forced checked and matched against every block in the design map.
    ''' </summary>
    Private m_MySearchRoot As TreeNode
    Private m_MyRecentRoot As TreeNode
    Private m_ReadOnly As Boolean = False
    ''' <summary>
    ''' Node under the mouse pointer as last seen by MouseMove, or Nothing; the context menu and
    ''' AddFolder work on it rather than on the selected node.
    ''' </summary>
    Private pointedNode As TreeNode
#End Region
#Region "Properties"
    Public Property DesignMap As DranoTo.KNDesignMap
        Get
            Return Me.m_Designmap
        End Get
        Set(value As DranoTo.KNDesignMap)
            m_Designmap = value
        End Set
    End Property

#End Region

#Region "Method"
    ''' <summary>
    ''' Clearing first means only the given tree is shown; Nothing leaves the view empty.
    ''' </summary>
    Public Sub FillinTree(in_tree As DranoTo.KNDesignMapNodeTree)
        Me.TreeView1.Nodes.Clear()
        If in_tree Is Nothing = False Then
            AddnodeTree(in_tree)
        End If
    End Sub

    ''' <summary>
    ''' Adds one tree as a new top-level node tagged with the tree itself; an exception while
    ''' building it is caught and dropped, leaving any nodes already added.
    ''' </summary>
    Private Sub AddnodeTree(ByRef in_tree As DranoTo.KNDesignMapNodeTree)
        Try
            Dim root As TreeNode = Me.TreeView1.Nodes.Add(in_tree.Name)
            root.Expand()
            root.Tag = in_tree
            Dim containerTree As ArrayList = in_tree.GetFolderTree
            ' Folders may arrive in any order, because AddContainerNodeToTree builds missing
            ' parents on demand, so a child listed before its parent still lands under it.
            For Each contaierNode As DranoTo.KNContainerTreeNode In containerTree
                If contaierNode Is Nothing = False Then
                    AddContainerNodeToTree(contaierNode, containerTree, root)
                End If
            Next
            ' Checking the root last runs TreeView1_AfterCheck, which checks every folder just
            ' added and raises CheckedBlocksChanged.
            root.Checked = True
        Catch ex As Exception

        End Try
    End Sub
    ''''' <summary>
    ''''' 利用給入的newcontainer node  來在tree中新增
    ''''' </summary>
    ''''' <param name="in_containerNode"></param>
    ''''' <param name="containerRoot">in node 需要新增至的樹根</param>
    ''''' <param name="in_containerTree"> in 該樹的arraylist </param>
    ''''' <returns></returns>
    Private Function AddContainerNodeToTree(ByRef in_containerNode As DranoTo.KNContainerTreeNode, ByRef in_containerTree As ArrayList, ByRef containerRoot As TreeNode) As TreeNode
        ' Returns the TreeNode for the folder, creating it and any missing ancestors. Example:
        ' list [B with ParentID A, A with ParentID INI0]. For B, A is not shown yet, so it is
        ' found in the list and put under the root by the recursive call, then B goes under it;
        ' when A's turn comes, FindTreeNode finds it and returns it unchanged.
        If in_containerNode Is Nothing Then Return Nothing
        Dim retNode As TreeNode
        Dim srcTreeNode As TreeNode
        ' Reusing a shown folder keeps one added earlier as someone's parent from being added
        ' twice.
        srcTreeNode = FindTreeNode(in_containerNode.ID, containerRoot)
        If srcTreeNode Is Nothing = False Then
            retNode = srcTreeNode
        Else
            '建立一個Node新的Treenode 來連接
            If in_containerNode.ParentID = "INI0" Then
                ' ParentID "INI0" marks a top-level folder, attached straight to the tree's root
                ' node.
                srcTreeNode = containerRoot
            Else
                srcTreeNode = FindTreeNode(in_containerNode.ParentID, containerRoot)

            End If

            If srcTreeNode Is Nothing = True Then
                ' The parent is not shown yet, so it is looked up in the folder list to be built
                ' first.
                Dim ParentContainerNode = FindContainerNode(in_containerNode.ParentID, in_containerTree)
                If ParentContainerNode Is Nothing = True Then
                    '判斷為無此parentid的folder 所以將會直接附加在樹的後段
                    srcTreeNode = containerRoot.Nodes.Add(in_containerNode.Name)
                    srcTreeNode.Tag = in_containerNode
                    Return srcTreeNode
                Else
                    ' The recursion climbs the ParentID chain until it meets a shown node, "INI0"
                    ' or a parent absent from the list.
                    srcTreeNode = AddContainerNodeToTree(ParentContainerNode, in_containerTree, containerRoot)
                End If
            End If

            If srcTreeNode Is Nothing = False Then
                Dim myNode As TreeNode = srcTreeNode.Nodes.Add(in_containerNode.Name)
                myNode.Tag = in_containerNode
                retNode = myNode
            End If
        End If
        Return retNode
    End Function

    ''' <summary>
    ''' Linear search by ID, skipping Nothing entries; the first match or Nothing is returned.
    ''' </summary>
    Private Function FindContainerNode(in_containerID As String, in_arr As ArrayList) As DranoTo.KNContainerTreeNode
        For Each item As DranoTo.KNContainerTreeNode In in_arr
            If item IsNot Nothing AndAlso item.ID = in_containerID Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search of in_root and everything below it. A node tagged with a KNContainer
    ''' matches on RootID; any other tag is cast to KNContainerTreeNode and matched on ID. Each
    ''' child is then tested, followed by its own subtree, and the first hit is returned.
    ''' </summary>
    Private Function FindTreeNode(in_containerNodeID As String, in_root As TreeNode) As TreeNode
        If TypeOf (in_root.Tag) Is DranoTo.KNContainer Then
            ' The jump skips the ID test below and goes straight to searching the children.
            If CType(in_root.Tag, DranoTo.KNContainer).RootID <> in_containerNodeID Then GoTo 1
            Return in_root

        ElseIf CType(in_root.Tag, DranoTo.KNContainerTreeNode).ID = in_containerNodeID Then
            Return in_root
        End If
1:
        For Each eachnode As TreeNode In in_root.Nodes
            If CType(eachnode.Tag, DranoTo.KNContainerTreeNode).ID Is in_containerNodeID Then
                Return eachnode
            End If
            Dim result = FindTreeNode(in_containerNodeID, eachnode)
            If result Is Nothing = False Then Return result
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Follows Parent links up to the top-level node; Nothing in gives Nothing out.
    ''' </summary>
    Private Function GetRoot(in_treeNode As TreeNode) As TreeNode
        If in_treeNode Is Nothing Then
            Return Nothing
        ElseIf in_treeNode.Parent Is Nothing Then
            Return in_treeNode
        Else
            Return GetRoot(in_treeNode.Parent)
        End If
    End Function

    ''' <summary>
    ''' The owning tree is read from the top-level node's tag; any other tag gives Nothing.
    ''' </summary>
    Private Function GetTree(in_Node As TreeNode) As DranoTo.KNDesignMapNodeTree
        Dim root = GetRoot(in_Node)
        If root Is Nothing Then
            Return Nothing
        ElseIf TypeOf root.Tag Is DranoTo.KNDesignMapNodeTree Then
            Return CType(root.Tag, DranoTo.KNDesignMapNodeTree)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Exact name match over the design map's trees, first match wins; m_Designmap must be set.
    ''' </summary>
    Private Function GetTreeByName(in_name As String) As DranoTo.KNDesignMapNodeTree
        If m_Designmap.NodeTrees Is Nothing Then
            Return Nothing
        Else
            For Each tree As DranoTo.KNDesignMapNodeTree In m_Designmap.NodeTrees
                If tree.Name = in_name Then
                    Return tree
                End If
            Next
            Return Nothing
        End If

    End Function

    Public Sub NewTree()
        ' Cancel on the input box gives an empty string, which fails the length check below.
        Dim newName = Trim(InputBox(PublicShare.GetLocalizedString("strInputTreeName"), PublicShare.GetLocalizedString("str10000")))
        ' Trimmed names of 3 to 50 characters pass: "ab" is refused, "abc" accepted.
        If newName.Length < 3 Or newName.Length > 50 Then
            PublicShare.KNMsgBox("strTreeNameLength") '--tw
            Return
        End If
        ' Tree names stay unique within the design map.
        Dim tree = GetTreeByName(newName)
        If tree Is Nothing = False Then
            PublicShare.KNMsgBox("strTreeNameExists") '--tw
            Return
        End If
        tree = New DranoTo.KNDesignMapNodeTree(newName, True)
        m_Designmap.NodeTrees.Add(tree)

        ' The map is saved before the view changes, so the new tree is stored even if building its
        ' node fails.
        m_Designmap.Save()
        ' The new tree is added as another top-level node without clearing the view.
        AddnodeTree(tree)
    End Sub

    Public Sub AddFolder()
        ' Works on the node under the mouse, and only when it belongs to a tree.
        If pointedNode Is Nothing Then Return
        Dim tree = GetTree(pointedNode)
        If tree Is Nothing Then Return
        Dim newName = Trim(InputBox(PublicShare.GetLocalizedString(
            "strEnterNewGroupName"), PublicShare.GetLocalizedString("str10000")))
        ' Same 3 to 50 rule as tree names; a name matching the text of a direct child of the
        ' pointed node is also refused, so the same name may still appear elsewhere in the tree.
        If newName.Length < 3 Or newName.Length > 50 Or FolderNameExists(newName, pointedNode) Then
            PublicShare.KNMsgBox("FolderNameEmpty") '--tw
            Return
        End If

        If newName = tree.Name Then
            PublicShare.KNMsgBox("FolderNameInvalid") '--tw
            Return
        End If

        Dim node As DranoTo.KNContainerTreeNode = New DranoTo.KNContainerTreeNode
        With node
            ' Under a folder, the new folder's parent is that folder; under the tree's root node,
            ' or any other tag, it is the tree's RootID.
            If TypeOf pointedNode.Tag Is DranoTo.KNContainerTreeNode Then
                .ParentID = CType(pointedNode.Tag, DranoTo.KNContainerTreeNode).ID
            Else
                .ParentID = tree.RootID
            End If

            .Name = newName
        End With
        ' The tree's returned object replaces the local one; Nothing leaves the view unchanged.
        node = tree.AddTreeNode(node)
        If node Is Nothing = False Then
            Dim n As TreeNode = pointedNode.Nodes.Add(newName)
            n.Tag = node
            n.EnsureVisible()
            ' Selecting the node raises AfterSelect, so CurrentBlocksChanged fires for the new
            ' folder.
            TreeView1.SelectedNode = n
        End If
    End Sub

    ''' <summary>
    ''' Looks only at direct children; an exception gives False.
    ''' </summary>
    Private Function FolderNameExists(in_name As String, in_node As TreeNode) As Boolean
        Try
            For Each eachNode As TreeNode In in_node.Nodes
                If eachNode.Text = in_name Then Return True
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' False when nothing is selected or the selection lies outside a tree; otherwise the owning
    ''' tree decides.
    ''' </summary>
    Public ReadOnly Property CanModify As Boolean
        Get
            If TreeView1.SelectedNode Is Nothing Then
                Return False
            Else
                Dim tree = GetTree(TreeView1.SelectedNode)
                If tree Is Nothing = False Then
                    Return tree.CanModify
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as CanModify, answered by the tree's CanSearch.
    ''' </summary>
    Public ReadOnly Property CanSearch As Boolean
        Get
            If TreeView1.SelectedNode Is Nothing Then
                Return False
            Else
                Dim tree = GetTree(TreeView1.SelectedNode)
                If tree Is Nothing = False Then
                    Return tree.CanSearch
                Else
                    Return False
                End If
            End If
        End Get
    End Property
#End Region
#Region "Event"
#Region "Context menu Events"
    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        Dim clickedItem As String
        ' Items are told apart by localized text, so these strings must match the ones added in
        ' the Opening handler.
        clickedItem = e.ClickedItem.Text
        If clickedItem = PublicShare.GetLocalizedString("menuItemAddGroup") Then ' Add Group
            AddGroup()
        ElseIf clickedItem = PublicShare.GetLocalizedString("menuItemShowThisGroupOnly") Then ' Show this group only
            ' Clearing each ancestor runs AfterCheck, which also clears that ancestor's branch;
            ' checking the pointed node afterwards leaves its branch as the checked part of the
            ' tree.
            UnCheckParents(pointedNode)
            pointedNode.Checked = True
        ElseIf clickedItem = PublicShare.GetLocalizedString("menuItemShowAll") Then ' Show All
            ' Checking the top-level node checks its whole tree through AfterCheck.
            Dim node As TreeNode = GetRoot(pointedNode)
            If node Is Nothing = False Then
                node.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inside a tree a folder is added under the pointed node; a pointed node outside any tree
    ''' starts a new tree instead.
    ''' </summary>
    Private Sub AddGroup()
        If pointedNode Is Nothing Then Return
        Dim tree = GetTree(pointedNode)
        If tree Is Nothing = False Then
            If TypeOf pointedNode.Tag Is DranoTo.KNContainerTreeNode Then
                AddFolder()
            ElseIf TypeOf pointedNode.Tag Is DranoTo.KNDesignMapNodeTree Then
                AddFolder()
            End If
        Else
            NewTree()
        End If
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' In read-only mode the menu keeps its previous items.
        If m_ReadOnly = True Then Return
        ' Rebuilt on each opening: Show All always, and Show this group only when the pointed node
        ' is a folder inside a tree.
        Me.ContextMenuStrip1.Items.Clear()
        Me.ContextMenuStrip1.Items.Add(PublicShare.GetLocalizedString("menuItemShowAll")) '--tw
        If pointedNode Is Nothing = False Then
            Dim tree = GetTree(pointedNode)
            If tree Is Nothing = False Then
                If TypeOf pointedNode.Tag Is DranoTo.KNContainerTreeNode Then
                    Me.ContextMenuStrip1.Items.Add(PublicShare.GetLocalizedString("menuItemShowThisGroupOnly")) '--tw
                ElseIf TypeOf pointedNode.Tag Is DranoTo.KNDesignMapNodeTree Then
                ElseIf TypeOf pointedNode.Tag Is DranoTo.KNDesignMapNode Then
                End If
            End If
        End If
    End Sub
#End Region
#Region "Checked changed"
    ''' <summary>
    ''' Clears every ancestor, nearest first, up to the top-level node; the node itself is left
    ''' alone.
    ''' </summary>
    Private Sub UnCheckParents(in_Node As TreeNode)
        If in_Node.Parent Is Nothing Then
        Else
            in_Node.Parent.Checked = False
            UnCheckParents(in_Node.Parent)
        End If
    End Sub

    ''' <summary>
    ''' Post-order: each child is synced first, and the node stays checked only if it was checked
    ''' and every child ends checked. The loop stops at the first unchecked child, so later children
    ''' are not synced.
    ''' </summary>
    Private Sub SynParentsCheck(in_Node As TreeNode)
        Dim check = in_Node.Checked
        For Each eachNode As TreeNode In in_Node.Nodes
            SynParentsCheck(eachNode)
            If eachNode.Checked = False Then
                check = False
                Exit For
            End If
        Next
        in_Node.Checked = check
    End Sub

    ''' <summary>
    ''' Sets every folder below in_node whose DesignNodeID is in in_IDs to in_CheckSet, then marks
    ''' each node with children checked only when all its children are. Example: folder F with
    ''' checked X (block b1) and Y (b2), IDs {b1}, False: X is cleared, Y stays checked, F is
    ''' cleared. A node with no children comes out checked.
    ''' </summary>
    Private Sub SynChildrenCheck(in_node As TreeNode, in_IDs As ArrayList, in_CheckSet As Boolean)
        Dim check = True
        For Each eachNode As TreeNode In in_node.Nodes
            If TypeOf (eachNode.Tag) Is DranoTo.KNContainerTreeNode Then
                Dim contNode As DranoTo.KNContainerTreeNode = CType(eachNode.Tag, DranoTo.KNContainerTreeNode)
                If Len(contNode.DesignNodeID) > 0 AndAlso in_IDs.Contains(contNode.DesignNodeID) Then
                    eachNode.Checked = in_CheckSet
                End If
            End If
            If eachNode.Nodes.Count > 0 Then
                SynChildrenCheck(eachNode, in_IDs, in_CheckSet)
            End If
            check = eachNode.Checked And check
        Next
        in_node.Checked = check
    End Sub

    Private Sub TreeView1_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterCheck
        ' Checked assignments made inside this handler raise AfterCheck again; the static flag
        ' makes those nested calls return at once, so only the outer change is processed.
        Static _running As Boolean = False
        If _running Then Return
        _running = True

        Dim IDs As New ArrayList
        Dim root = GetRoot(e.Node)
        If root Is m_MySearchRoot OrElse root Is m_MyRecentRoot Then '可能是搜尋出來的東西
            ' A node under these roots cannot be cleared: it is forced checked and every block of
            ' the design map is reported.
            e.Node.Checked = True
            For Each block As DranoTo.KNDesignMapNode In m_Designmap.Nodes
                IDs.Add(block.ID)
            Next
            SynChildrenCheck(root, IDs, True)
            RaiseEvent CheckedBlocksChanged(IDs)
        Else
            ' The node's own block and those of its whole branch take the new state.
            If TypeOf e.Node.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(e.Node.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 Then
                    IDs.Add(cntNode.DesignNodeID)
                End If
            End If
            IDs.AddRange(SetCheckedSelection(e.Node, e.Node.Checked))
            ' Applying the same IDs across the whole tree keeps other folders that refer to the
            ' same blocks in step and recomputes parent check marks.
            SynChildrenCheck(root, IDs, e.Node.Checked)
            ' The event carries every distinct checked block of this tree, not only the changed
            ' ones.
            RaiseEvent CheckedBlocksChanged(GetCheckedSelection(root))
            TreeView1.SelectedNode = e.Node
        End If

        _running = False
    End Sub

    ''' <summary>
    ''' Pre-order over the branch below in_node: sets each node's check state and collects non-empty
    ''' DesignNodeIDs, duplicates included.
    ''' </summary>
    Private Function SetCheckedSelection(in_node As TreeNode, in_CheckIt As Boolean) As ArrayList
        Dim ret As New ArrayList
        For Each eachNode As TreeNode In in_node.Nodes
            eachNode.Checked = in_CheckIt
            If TypeOf eachNode.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(eachNode.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 Then
                    ret.Add(cntNode.DesignNodeID)
                End If
            End If
            If eachNode.Nodes.Count > 0 Then
                ret.AddRange(SetCheckedSelection(eachNode, in_CheckIt))
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Distinct non-empty block IDs of checked folders anywhere below in_Root, with the root's own
    ''' tag ignored; GetNodeCheckedSelection repeats the same test for deeper levels.
    ''' </summary>
    Private Function GetCheckedSelection(in_Root As TreeNode) As ArrayList
        Dim retList As New ArrayList
        For Each node As TreeNode In in_Root.Nodes
            If TypeOf node.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(node.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 AndAlso retList.Contains(cntNode.DesignNodeID) = False AndAlso node.Checked = True Then
                    retList.Add(cntNode.DesignNodeID)
                End If
            End If
            GetNodeCheckedSelection(retList, node)
        Next

        Return retList
    End Function

    Private Sub GetNodeCheckedSelection(in_ret As ArrayList, in_Node As TreeNode)
        For Each node As TreeNode In in_Node.Nodes
            If TypeOf node.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(node.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 AndAlso in_ret.Contains(cntNode.DesignNodeID) = False AndAlso node.Checked = True Then
                    in_ret.Add(cntNode.DesignNodeID)
                End If
            End If
            GetNodeCheckedSelection(in_ret, node)
        Next
    End Sub
#End Region
#Region "Selected changed"
    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        Dim root = GetRoot(e.Node)

        GetTreeSelection(e.Node)
    End Sub
    ''' <summary>
    ''' Raises CurrentBlocksChanged with the selected folder's block plus every distinct block below
    ''' it, checked or not; selecting a top-level node sends an empty list.
    ''' </summary>
    Private Sub GetTreeSelection(in_node As TreeNode)
        Dim retArr As New ArrayList
        If in_node.Parent Is Nothing Then
        Else
            If TypeOf in_node.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(in_node.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 Then
                    retArr.Add(cntNode.DesignNodeID)
                End If
            End If
            GetTreeSelection(retArr, in_node)
        End If

        RaiseEvent CurrentBlocksChanged(retArr)
    End Sub

    ''' <summary>
    ''' Adds distinct non-empty block IDs of every folder below in_Node, depth first.
    ''' </summary>
    Private Sub GetTreeSelection(in_ret As ArrayList, in_Node As TreeNode)
        For Each node As TreeNode In in_Node.Nodes
            If TypeOf node.Tag Is DranoTo.KNContainerTreeNode Then
                Dim cntNode As DranoTo.KNContainerTreeNode = CType(node.Tag, DranoTo.KNContainerTreeNode)
                If Len(cntNode.DesignNodeID) > 0 AndAlso in_ret.Contains(cntNode.DesignNodeID) = False Then
                    in_ret.Add(cntNode.DesignNodeID)
                End If
            End If
            GetTreeSelection(in_ret, node)
        Next
    End Sub
#End Region
#Region "Treeview event"
    Private Sub TreeView1_MouseMove(sender As Object, e As MouseEventArgs) Handles TreeView1.MouseMove
        ' HitTest gives Nothing over empty space, so moving there clears pointedNode.
        Dim info As TreeViewHitTestInfo = TreeView1.HitTest(e.Location)

        pointedNode = info.Node
    End Sub
#End Region
#End Region
End Class
