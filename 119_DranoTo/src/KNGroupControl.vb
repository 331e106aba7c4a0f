' Presents a design map's blocks in two switchable tree views and keeps a shared list of hidden
' block IDs in step with them. A combo box picks either the entry localized from "strAll", which
' files every block under a visible or a hidden folder, or one of the map's node trees, built as
' nested container nodes with check boxes. Check boxes, context-menu commands and the
' InvisibleBlocks property all edit m_invisibleBlocks, then re-sync the views and raise
' HiddenBlocksChange. Selecting a node raises SelectionChange with the IDs under it. Code that
' changes check marks must set m_isSettingGroupsTree around the change so that the AfterCheck
' handler ignores it.
Imports DranoTo.Controls

Public Class KNGroupControl

#Region "Exposed Events"

    ''' <summary>
    ''' Raised after a group tree chosen in the combo box is built and stored as the map's
    ''' DefaultNodeTree.
    ''' </summary>
    Public Event NodeTreeChange(ByVal tree As KNDesignMapNodeTree)
    ''' <summary>
    ''' Carries the design node IDs of the selected tree node and its descendants; the list is empty
    ''' when a top-level node is selected.
    ''' </summary>
    Public Event SelectionChange(ByVal selectedBlocks As ArrayList)
    ''' <summary>
    ''' Raised by the Expand and Collapse menu items after the container's Visible flag has been set
    ''' to match expand.
    ''' </summary>
    Public Event OperateGroup(ByVal node As KNContainerTreeNode, ByVal expand As Boolean)
    ''' <summary>
    ''' Passes the m_invisibleBlocks list object itself, so handlers see any later edits made to it.
    ''' </summary>
    Public Event HiddenBlocksChange(ByVal blocks As ArrayList)

#End Region

#Region "Member Fields"

    Dim m_designMap As KNDesignMap
    ''' <summary>
    ''' True while code is setting check marks. trvGroup_AfterCheck returns at once while it is set,
    ''' because each Checked change made from code raises AfterCheck again.
    ''' </summary>
    Dim m_isSettingGroupsTree As Boolean
    ''' <summary>
    ''' Design node IDs of hidden blocks. In the group tree, a container whose ID is in this list is
    ''' shown unchecked.
    ''' </summary>
    Dim m_invisibleBlocks As New ArrayList
#End Region

#Region "Exposed Properties"
    Public Property DesignMap() As KNDesignMap
        Get
            Return m_designMap
        End Get
        Set(ByVal value As KNDesignMap)
            m_designMap = value
            ' Clears the hidden list and refills the combo box; the resulting selection change
            ' rebuilds the visible tree through cboGroups_SelectedIndexChanged.
            RefreshBrowseTree()
        End Set
    End Property
    ''' <summary>
    ''' Searches every root of trvGroup for a container with a matching DesignNodeID; if several
    ''' roots match, the last match stays selected. trvGroup_AfterSelect raises SelectionChange only
    ''' when trvGroup has focus.
    ''' </summary>
    Public Sub SetSelection(ByVal in_id As String)
        Dim trvNode, selNode As TreeNode
        For Each trvNode In Me.trvGroup.Nodes
            selNode = FindTreeNodeByDesignMapNodeID(in_id, trvNode)
            If selNode IsNot Nothing Then
                trvGroup.SelectedNode = selNode
                selNode.EnsureVisible()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets only the container's Visible flag, the same flag that the Expand and Collapse menu
    ''' items toggle; this method raises no event and changes no check marks.
    ''' </summary>
    Public Sub ChangeGroupStatus(ByVal in_groupID As String, ByVal in_status As Boolean)
        Dim trvNode, selNode As TreeNode
        For Each trvNode In Me.trvGroup.Nodes
            selNode = FindTreeNodeByDesignMapNodeID(in_groupID, trvNode)
            If selNode IsNot Nothing Then
                CType(selNode.Tag, KNContainerTreeNode).Visible = in_status
            End If
        Next
    End Sub

    Public Property InvisibleBlocks() As ArrayList
        Get
            Return m_invisibleBlocks
        End Get
        Set(ByVal value As ArrayList)
            m_invisibleBlocks = value
            ' Replacing the list re-syncs the check marks but does not raise HiddenBlocksChange.
            SynTreeGroupList()
        End Set
    End Property
    ''' <summary>
    ''' The only place that raises HiddenBlocksChange; callers edit m_invisibleBlocks first and then
    ''' call this.
    ''' </summary>
    Private Sub EnforceHiddenBlocks()

        RaiseEvent HiddenBlocksChange(m_invisibleBlocks)

    End Sub
#End Region

#Region "Event Handlers"

#Region "Combobox Event Handlers"
    Private Sub cboGroups_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboGroups.SelectedIndexChanged
        ' With On Error Resume Next, a failing statement is skipped and the handler goes on with
        ' the next line instead of throwing.
        On Error Resume Next
        trvGroup.Nodes.Clear()

        ' Cleared first so that the "All" view leaves the map without a default tree; only a group
        ' selection below sets it again.
        m_designMap.DefaultNodeTree = Nothing

        If cboGroups.SelectedIndex > -1 Then
            If cboGroups.SelectedItem.ToString = GetLocalizedString("strAll") Then
                trvHiddenShow.BringToFront()
                TreeBuildSetHiddenShowTree()
            Else
                trvGroup.BringToFront()
                m_isSettingGroupsTree = True
                If Not m_designMap Is Nothing Then
                    If Not m_designMap.NodeTrees Is Nothing Then
                        ' Combo entry 0 is the "All" item added by RefreshBrowseTree, so entry n
                        ' maps to NodeTrees(n - 1); for example, picking entry 2 builds
                        ' NodeTrees(1).
                        TreeBuildGroupTree(m_designMap.NodeTrees(cboGroups.SelectedIndex - 1))
                        ' Must run after the build so that the new nodes take their check marks
                        ' from the hidden list.
                        treeSynGroupsTreeWithHiddenList()
                        m_designMap.DefaultNodeTree = m_designMap.NodeTrees(cboGroups.SelectedIndex - 1)
                        RaiseEvent NodeTreeChange(m_designMap.NodeTrees(cboGroups.SelectedIndex - 1))
                    End If
                End If
                m_isSettingGroupsTree = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The two fixed parent folders of trvHiddenShow, created once and reused across rebuilds.
    ''' </summary>
    Dim visibleParent As TreeNode
    Dim invisibleParent As TreeNode

    ''' <summary>
    ''' Files each design map node under either the hidden or the visible folder, depending on
    ''' whether its ID is in m_invisibleBlocks.
    ''' </summary>
    Private Sub TreeBuildSetHiddenShowTree()

        ' Both folders are recreated if either one is missing or if the tree has been emptied;
        ' otherwise only their children are rebuilt.
        If visibleParent Is Nothing OrElse invisibleParent Is Nothing OrElse trvHiddenShow.Nodes.Count < 1 Then
            trvHiddenShow.Nodes.Clear()
            visibleParent = trvHiddenShow.Nodes.Add(GetLocalizedString("strVisibleBlocks"))
            invisibleParent = trvHiddenShow.Nodes.Add(GetLocalizedString("strHiddenBlocks"))
        End If

        visibleParent.Nodes.Clear()
        invisibleParent.Nodes.Clear()

        ' A Nothing list set through InvisibleBlocks is replaced here so that the Contains calls
        ' below work.
        If m_invisibleBlocks Is Nothing Then
            m_invisibleBlocks = New ArrayList
        End If

        Dim dmn As KNDesignMapNode

        For Each dmn In m_designMap.Nodes
            If m_invisibleBlocks.Contains(dmn.ID) Then
                AddKNNodeInTree(invisibleParent, dmn)
            Else
                AddKNNodeInTree(visibleParent, dmn)
            End If
        Next
    End Sub
#End Region

#Region "Group Treeview Event Handlers"
    ''' <summary>
    ''' Checking or unchecking a node applies to the node and to every container below it. Their
    ''' design node IDs are removed from or added to the hidden list, then every check mark is
    ''' re-synced and HiddenBlocksChange is raised.
    ''' </summary>
    Private Sub trvGroup_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvGroup.AfterCheck
        On Error Resume Next
        Dim trvNode As TreeNode
        trvNode = e.Node
        ' Leave at once when the change comes from code that is already setting check marks.
        If m_isSettingGroupsTree Then Exit Sub
        m_isSettingGroupsTree = True
        Dim uncheckedBlocks As New ArrayList
        Dim id As String
        If TypeOf trvNode.Tag Is KNContainerTreeNode Then
            Dim knNode As KNContainerTreeNode
            knNode = CType(trvNode.Tag, KNContainerTreeNode)
            If Len(knNode.DesignNodeID) > 0 Then uncheckedBlocks.Add(knNode.DesignNodeID)
        End If
        ' SetCheckedSelection also sets the children's Checked, which raises AfterCheck again; the
        ' flag set above makes those nested calls return at once.
        uncheckedBlocks.AddRange(SetCheckedSelection(trvNode, trvNode.Checked))
        ' For example, unchecking a group with containers A and B below it adds the group's own ID
        ' (if it has one), A and B to the hidden list, skipping any ID already present.
        If trvNode.Checked = False Then
            For Each id In uncheckedBlocks
                If Not m_invisibleBlocks.Contains(id) Then
                    m_invisibleBlocks.Add(id)
                End If
            Next
        Else
            For Each id In uncheckedBlocks
                If m_invisibleBlocks.Contains(id) Then
                    m_invisibleBlocks.Remove(id)
                End If
            Next
        End If

        'Fires the event instead
        treeSynGroupsTreeWithHiddenList()
        EnforceHiddenBlocks()
        trvGroup.SelectedNode = trvNode
        m_isSettingGroupsTree = False
    End Sub

    Private Sub trvGroup_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles trvGroup.AfterLabelEdit
        Dim tn As KNContainerTreeNode
        tn = CType(e.Node.Tag, KNContainerTreeNode)
        If Not tn Is Nothing Then
            Dim kn As KNNode
            kn = g_nodeCache.GetNode(tn.DesignNodeID, False, False)
            ' e.Label is Nothing when the edit is cancelled. A real label is written to the cached
            ' node's ShortText and to the container's Name, and then the cache is notified with
            ' the node's ID.
            If ((Not kn Is Nothing) And (Not e.Label Is Nothing)) Then
                kn.ShortText = e.Label
                tn.Name = e.Label
                g_nodeCache.NotifyNodeUpdate(tn.DesignNodeID)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shared by both trees. Only a selection in the focused tree raises SelectionChange, so
    ''' selections set from code while the tree lacks focus raise nothing.
    ''' </summary>
    Private Sub trvGroup_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvGroup.AfterSelect, trvHiddenShow.AfterSelect
        'Get the selected Node element
        On Error Resume Next
        If e.Node.TreeView.Focused Then

            GetTreeSelection(e.Node)
        End If
    End Sub

    Private Sub trvGroup_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvGroup.MouseMove, trvHiddenShow.MouseMove
        ' Stores the node under the pointer (Nothing over empty space) in the menu's Tag, where
        ' the Opening and ItemClicked handlers read it. sender is bound late to whichever tree
        ' raised the event.
        Dim info As TreeViewHitTestInfo = sender.HitTest(e.X, e.Y)
        treeContextMenuStrip.Tag = info.Node
    End Sub
#End Region

#Region "Treeview Context Menu Event Handlers"
    ''' <summary>
    ''' Dispatches on the clicked item's text, matched against the same localized strings that
    ''' treeContextMenuStrip_Opening used to build the menu. Any other text is treated as a custom
    ''' command of the node's design map node.
    ''' </summary>
    Private Sub treeContextMenuStrip_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles treeContextMenuStrip.ItemClicked
        On Error Resume Next
        Dim trvNode As TreeNode
        Dim id As String

        Select Case e.ClickedItem.Text
            Case GetLocalizedString("strShow")
                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                ' GetTreeNodeID returns an empty string for nodes without a design node ID, such
                ' as the folders and group roots, so those nodes are ignored.
                id = GetTreeNodeID(trvNode)
                If id = "" Then Exit Sub

                ' Only an actual change raises HiddenBlocksChange and re-syncs the views.
                If m_invisibleBlocks.Contains(id) Then
                    m_invisibleBlocks.Remove(id)
                    EnforceHiddenBlocks()
                    SynTreeGroupList()
                End If

            Case GetLocalizedString("strHide")

                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                id = GetTreeNodeID(trvNode)
                If id = "" Then Exit Sub

                If Not m_invisibleBlocks.Contains(id) Then
                    m_invisibleBlocks.Add(id)
                    EnforceHiddenBlocks()
                    SynTreeGroupList()
                End If

            Case GetLocalizedString("strShowThisOnly")

                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                ' Show This Only hides every map node outside the clicked node's descendants. For
                ' example, with map nodes A, B and C, and A and B below the clicked node, the
                ' hidden list becomes just C.
                Dim ids As New ArrayList
                GetTreeSelection(ids, trvNode)

                m_invisibleBlocks.Clear()
                Dim objNode As KNDesignMapNode
                For Each objNode In m_designMap.Nodes
                    If Not ids.Contains(objNode.ID) Then
                        m_invisibleBlocks.Add(objNode.ID)
                    End If
                Next

                EnforceHiddenBlocks()
                SynTreeGroupList()

                ' GetTreeSelection is called directly so that SelectionChange is raised even when
                ' the tree lacks focus and trvGroup_AfterSelect stays silent.
                trvNode.TreeView.SelectedNode = trvNode
                GetTreeSelection(trvNode)

            Case GetLocalizedString("strShowAll")
                m_invisibleBlocks.Clear()
                EnforceHiddenBlocks()
                SynTreeGroupList()

            Case GetLocalizedString("strExpand")
                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                ' Expand acts only on container nodes: it sets Visible and passes the container to
                ' OperateGroup.
                If TypeOf trvNode.Tag Is KNContainerTreeNode Then
                    Dim kn As KNContainerTreeNode
                    kn = CType(trvNode.Tag, KNContainerTreeNode)
                    kn.Visible = True
                    RaiseEvent OperateGroup(trvNode.Tag, True)
                End If

            Case GetLocalizedString("strCollapse")
                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                If TypeOf trvNode.Tag Is KNContainerTreeNode Then
                    Dim kn As KNContainerTreeNode
                    kn = CType(trvNode.Tag, KNContainerTreeNode)
                    kn.Visible = False
                    RaiseEvent OperateGroup(trvNode.Tag, False)
                End If

            Case Else
                If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
                    trvNode = treeContextMenuStrip.Tag
                Else
                    Exit Sub
                End If

                id = GetTreeNodeID(trvNode)
                If id = "" Then Exit Sub

                Dim dmn As KNDesignMapNode
                ' The map's Nodes collection is looked up by the ID taken from the tree node.
                dmn = m_designMap.Nodes(id)
                If dmn Is Nothing Then Exit Sub

                ' Count is used as a Boolean here, so any nonzero count passes. The first command
                ' whose Name equals the clicked text runs with its Value.
                If Not dmn.CustomCommands Is Nothing AndAlso dmn.CustomCommands.Count Then
                    Dim kvp As KNNameValue
                    For Each kvp In dmn.CustomCommands
                        If kvp.Name = e.ClickedItem.Text Then
                            dmn.DoCommand(kvp.Value)
                            Exit For
                        End If
                    Next kvp
                End If
        End Select

        ' Forgets the node that the menu was opened for.
        treeContextMenuStrip.Tag = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds the menu each time it opens, based on the node recorded by MouseMove. With no node
    ''' there is only Show All, and only when something is hidden. A node with children gives Show
    ''' All for the hidden folder; otherwise it gives Show This Only (group tree only) and an
    ''' Expand/Collapse toggle for containers. A leaf gives Show or Hide plus its custom commands
    ''' after a separator.
    ''' </summary>
    Private Sub treeContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles treeContextMenuStrip.Opening
        Dim trvNode As TreeNode
        treeContextMenuStrip.Items.Clear()
        If Not TypeOf treeContextMenuStrip.Tag Is TreeNode Then
            'Tree Contextmenu
            If m_invisibleBlocks.Count > 0 Then
                treeContextMenuStrip.Items.Add(GetLocalizedString("strShowAll"))
            End If
        Else
            'node contextmenu
            trvNode = treeContextMenuStrip.Tag
            ' Selecting the node here goes through trvGroup_AfterSelect like any other selection.
            trvNode.TreeView.SelectedNode = trvNode
            If trvNode.Nodes.Count > 0 Then
                ' The hidden folder is recognised by its display text, so that text must match the
                ' string TreeBuildSetHiddenShowTree used.
                If trvNode.Text = GetLocalizedString("strHiddenBlocks") Then
                    treeContextMenuStrip.Items.Add(GetLocalizedString("strShowAll"))
                Else
                    If trvNode.TreeView Is trvGroup Then treeContextMenuStrip.Items.Add(GetLocalizedString("strShowThisOnly"))
                    If TypeOf trvNode.Tag Is KNContainerTreeNode Then
                        Dim kn As KNContainerTreeNode
                        kn = CType(trvNode.Tag, KNContainerTreeNode)
                        If kn.DesignNodeID IsNot Nothing Then
                            ' The toggle follows the container's current Visible flag: a visible
                            ' container offers Collapse and a hidden one offers Expand.
                            If kn.Visible Then
                                treeContextMenuStrip.Items.Add(GetLocalizedString("strCollapse"))
                            Else
                                treeContextMenuStrip.Items.Add(GetLocalizedString("strExpand"))
                            End If
                        End If
                    End If
                End If
            Else
                'leaf contextmenu
                Dim dmn As KNDesignMapNode
                dmn = Nothing
                If TypeOf trvNode.Tag Is KNDesignMapNode Then
                    dmn = CType(trvNode.Tag, KNDesignMapNode)
                ElseIf TypeOf trvNode.Tag Is KNContainerTreeNode Then
                    Dim knct As KNContainerTreeNode
                    knct = CType(trvNode.Tag, KNContainerTreeNode)
                    ' A leaf container is resolved to its design map node through its
                    ' DesignNodeID.
                    dmn = m_designMap.Nodes(knct.DesignNodeID)
                End If
                If dmn IsNot Nothing Then
                    If m_invisibleBlocks.Contains(dmn.ID) Then
                        treeContextMenuStrip.Items.Add(GetLocalizedString("strShow"))
                    Else
                        treeContextMenuStrip.Items.Add(GetLocalizedString("strHide"))
                    End If
                    If Not dmn.CustomCommands Is Nothing AndAlso dmn.CustomCommands.Count Then
                        Dim kvp As KNNameValue
                        treeContextMenuStrip.Items.Add("-")
                        For Each kvp In dmn.CustomCommands
                            ' Each command's Value is stored in the item's Tag, but ItemClicked
                            ' looks the command up again by its name.
                            treeContextMenuStrip.Items.Add(kvp.Name).Tag = kvp.Value
                        Next kvp
                    End If
                End If
            End If
        End If
        ' An empty menu is cancelled so that nothing pops up, and the stored node is dropped.
        If treeContextMenuStrip.Items.Count = 0 Then
            e.Cancel = True
            treeContextMenuStrip.Tag = Nothing
        End If
    End Sub
#End Region
#End Region

#Region "TreeView Events"
    ''' <summary>
    ''' Refreshes whichever view the combo box currently shows from m_invisibleBlocks, with the
    ''' guard flag set so that the check-mark changes do not feed back into AfterCheck.
    ''' </summary>
    Friend Sub SynTreeGroupList()
        m_isSettingGroupsTree = True
        If cboGroups.SelectedIndex > -1 Then
            If cboGroups.SelectedItem.ToString = GetLocalizedString("strAll") Then
                TreeBuildSetHiddenShowTree()
            Else
                If cboGroups.SelectedIndex > 0 Then
                    treeSynGroupsTreeWithHiddenList()
                End If
            End If
        End If
        m_isSettingGroupsTree = False
    End Sub

    ''' <summary>
    ''' Follows Parent links up to the top-level node; a Nothing input gives Nothing.
    ''' </summary>
    Private Function GetGroupRoot(ByVal in_treeNode As TreeNode) As TreeNode
        If in_treeNode Is Nothing Then
            GetGroupRoot = Nothing
        ElseIf in_treeNode.Parent Is Nothing Then
            GetGroupRoot = in_treeNode
        Else
            GetGroupRoot = GetGroupRoot(in_treeNode.Parent)
        End If
    End Function
    ''' <summary>
    ''' Returns the KNDesignMapNodeTree stored on the top-level group node, or Nothing when there is
    ''' no root or the root holds something else.
    ''' </summary>
    Private Function GetGroupTree(ByVal in_Node As TreeNode) As KNDesignMapNodeTree
        Dim objRootNode As TreeNode
        objRootNode = GetGroupRoot(in_Node)
        If objRootNode Is Nothing Then
            GetGroupTree = Nothing
        ElseIf TypeOf objRootNode.Tag Is KNDesignMapNodeTree Then
            GetGroupTree = CType(objRootNode.Tag, KNDesignMapNodeTree)
        Else
            GetGroupTree = Nothing
        End If
    End Function
    ''' <summary>
    ''' Collects, without duplicates, the design node IDs of every unchecked container below
    ''' in_Root; in_Root itself is not tested. GetNodeUnCheckedSelection repeats the same check for
    ''' deeper levels.
    ''' </summary>
    Private Function GetUnCheckedSelection(ByVal in_Root As TreeNode) As ArrayList
        Dim ret As New ArrayList
        Dim objTrvNode As TreeNode
        For Each objTrvNode In in_Root.Nodes
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then
                    If Not ret.Contains(knNode.DesignNodeID) Then
                        If Not objTrvNode.Checked Then
                            ret.Add(knNode.DesignNodeID)
                        End If
                    End If
                End If
            End If
            GetNodeUnCheckedSelection(ret, objTrvNode)
        Next
        GetUnCheckedSelection = ret
    End Function
    Private Sub GetNodeUnCheckedSelection(ByVal in_ret As ArrayList, ByVal in_Node As TreeNode)
        Dim objTrvNode As TreeNode
        For Each objTrvNode In in_Node.Nodes
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then
                    If Not in_ret.Contains(knNode.DesignNodeID) Then
                        If Not objTrvNode.Checked Then
                            in_ret.Add(knNode.DesignNodeID)
                        End If
                    End If
                End If
            End If
            GetNodeUnCheckedSelection(in_ret, objTrvNode)
        Next
    End Sub
    ''' <summary>
    ''' Raises SelectionChange with the node's own ID followed by the IDs of all its descendants;
    ''' selecting a top-level node such as a group root or folder sends an empty list.
    ''' </summary>
    Private Sub GetTreeSelection(ByVal in_node As TreeNode)

        Dim ret As New ArrayList

        If in_node.Parent IsNot Nothing Then
            If TypeOf in_node.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(in_node.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then

                    ret.Add(knNode.DesignNodeID)
                End If
            ElseIf TypeOf in_node.Tag Is KNDesignMapNode Then
                ' Nodes in the "All" view carry the KNDesignMapNode itself instead of a container,
                ' so both Tag types are read.
                ret.Add(CType(in_node.Tag, KNDesignMapNode).ID)
            End If
            GetTreeSelection(ret, in_node)
        End If
        RaiseEvent SelectionChange(ret)
    End Sub

    ''' <summary>
    ''' Collects descendant IDs depth-first in tree order, skipping empty IDs and duplicates;
    ''' in_Node itself is not added.
    ''' </summary>
    Private Sub GetTreeSelection(ByVal in_ret As ArrayList, ByVal in_Node As TreeNode)
        If Not in_Node Is Nothing Then
            Dim objTrvNode As TreeNode
            For Each objTrvNode In in_Node.Nodes
                If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                    Dim knNode As KNContainerTreeNode
                    knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                    If Len(knNode.DesignNodeID) > 0 Then
                        If Not in_ret.Contains(knNode.DesignNodeID) Then

                            in_ret.Add(knNode.DesignNodeID)
                        End If
                    End If
                ElseIf TypeOf objTrvNode.Tag Is KNDesignMapNode Then
                    Dim dmNode As KNDesignMapNode
                    dmNode = CType(objTrvNode.Tag, KNDesignMapNode)
                    If Len(dmNode.ID) > 0 Then
                        If Not in_ret.Contains(dmNode.ID) Then

                            in_ret.Add(dmNode.ID)
                        End If
                    End If
                End If
                GetTreeSelection(in_ret, objTrvNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets every descendant's check mark to in_CheckIt and returns the descendants' container IDs
    ''' depth-first. The result may hold duplicates, which the caller's Contains checks absorb.
    ''' </summary>
    Private Function SetCheckedSelection(ByVal in_node As TreeNode, ByVal in_CheckIt As Boolean) As ArrayList
        Dim objTrvNode As TreeNode
        Dim ret As New ArrayList
        For Each objTrvNode In in_node.Nodes
            objTrvNode.Checked = in_CheckIt
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then ret.Add(knNode.DesignNodeID)
            End If
            If objTrvNode.Nodes.Count > 0 Then ret.AddRange(SetCheckedSelection(objTrvNode, in_CheckIt))
        Next
        SetCheckedSelection = ret
    End Function
    ''' <summary>
    ''' Sets the check marks of descendants whose IDs are in in_IDs, then checks in_node only if all
    ''' of its direct children end up checked; a node with no children ends up checked.
    ''' </summary>
    Private Sub SynChildrenCheck(ByVal in_node As TreeNode, ByVal in_IDs As ArrayList, ByVal in_CheckSet As Boolean)
        Dim objTrvNode As TreeNode
        Dim ret As Boolean
        ret = True
        For Each objTrvNode In in_node.Nodes
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then
                    If in_IDs.Contains(knNode.DesignNodeID) Then objTrvNode.Checked = in_CheckSet
                End If
            End If
            If objTrvNode.Nodes.Count > 0 Then SynChildrenCheck(objTrvNode, in_IDs, in_CheckSet)
            ret = objTrvNode.Checked And ret
        Next
        in_node.Checked = ret
    End Sub
    ''' <summary>
    ''' Top-level pass: each root takes its mark from the hidden list if it carries an ID, then its
    ''' branch is re-synced, which overwrites the root's mark with the result from its children.
    ''' </summary>
    Private Sub treeSynGroupsTreeWithHiddenList()
        Dim objTrvNode As TreeNode
        For Each objTrvNode In trvGroup.Nodes
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then
                    If m_invisibleBlocks.Contains(knNode.DesignNodeID) Then
                        objTrvNode.Checked = False
                    Else
                        objTrvNode.Checked = True
                    End If
                End If
            End If
            If objTrvNode.Nodes.Count > 0 Then treeSynGroupsBranchWithHiddenList(objTrvNode)
        Next
    End Sub
    ''' <summary>
    ''' Bottom-up sync: each container is checked unless its ID is hidden, and then the parent is
    ''' checked only when every child is checked. For example, a group with children A (hidden) and
    ''' B gives A unchecked, B checked and the group unchecked, even when the group's own ID is not
    ''' hidden.
    ''' </summary>
    Private Sub treeSynGroupsBranchWithHiddenList(ByVal in_node As TreeNode)
        Dim objTrvNode As TreeNode
        Dim ret As Boolean
        ret = True
        For Each objTrvNode In in_node.Nodes
            If TypeOf objTrvNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(objTrvNode.Tag, KNContainerTreeNode)
                If Len(knNode.DesignNodeID) > 0 Then
                    If m_invisibleBlocks.Contains(knNode.DesignNodeID) Then
                        objTrvNode.Checked = False
                    Else
                        objTrvNode.Checked = True
                    End If
                End If
            End If
            If objTrvNode.Nodes.Count > 0 Then treeSynGroupsBranchWithHiddenList(objTrvNode)
            If Not objTrvNode.Checked Then ret = False
        Next
        in_node.Checked = ret
    End Sub


    ''' <summary>
    ''' Adds a design map node to the "All" view at its sorted position by ShortText, with the node
    ''' itself as the Tag.
    ''' </summary>
    Private Function AddKNNodeInTree(ByVal in_treeParentNode As TreeNode, ByVal in_Node As KNDesignMapNode) As TreeNode
        Dim treeNewNode As TreeNode
        treeNewNode = InsertSortTreeNode(in_treeParentNode, in_Node.KNNode.ShortText)
        treeNewNode.Tag = in_Node
        treeNewNode.ContextMenuStrip = treeContextMenuStrip
        AddKNNodeInTree = treeNewNode
    End Function
    ''' <summary>
    ''' Builds one root node named after the tree, then places each container from GetFolderTree
    ''' under its parent, adding missing ancestors first. Any exception ends the build and is
    ''' discarded, leaving the nodes added so far.
    ''' </summary>
    Private Sub TreeBuildGroupTree(ByRef in_tree As KNDesignMapNodeTree)
        Try
            Dim dmnt As KNDesignMapNodeTree
            dmnt = in_tree

            Dim trvNode As TreeNode
            trvNode = trvGroup.Nodes.Add(dmnt.Name)
            trvNode.Tag = dmnt

            Dim lstAll As ArrayList
            lstAll = dmnt.GetFolderTree
            Dim containerTreeNode As KNContainerTreeNode
            For Each containerTreeNode In lstAll
                If Not containerTreeNode Is Nothing Then AddContainerNodeToTree(containerTreeNode, lstAll, trvNode)
            Next

            'Check the number of children for nodes
            Dim objNode As TreeNode
            ' Running this only after all containers are placed keeps the " (n)" suffixes out of
            ' InsertSortTreeNode's text comparisons.
            For Each objNode In trvNode.Nodes
                SetTreeNodeChildrenCount(objNode)
            Next objNode

            trvNode.Expand()

        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends " (n)" to a node's text, where n counts only the children that have children of
    ''' their own. For example, three children of which two have sub-nodes give " (2)". Recurses
    ''' into those branch children.
    ''' </summary>
    Private Sub SetTreeNodeChildrenCount(ByVal in_Node As TreeNode)
        Dim children As Integer
        children = 0
        If in_Node IsNot Nothing Then
            Dim objTreeNode As TreeNode
            For Each objTreeNode In in_Node.Nodes
                If objTreeNode.Nodes.Count > 0 Then
                    children = children + 1
                    SetTreeNodeChildrenCount(objTreeNode)
                End If
            Next objTreeNode
            If children > 0 Then in_Node.Text = in_Node.Text & " (" & children.ToString & ")"
        End If

    End Sub

    ''' <summary>
    ''' Returns the tree node for a container, creating it if needed. A container already in the
    ''' tree is returned as it is. One whose parent is in neither the tree nor in_containerTree goes
    ''' directly under containerRoot. Otherwise the parent chain is added recursively first, so the
    ''' order of in_containerTree does not matter.
    ''' </summary>
    Private Function AddContainerNodeToTree(ByRef in_containerNode As KNContainerTreeNode, ByRef in_containerTree As ArrayList, ByRef containerRoot As TreeNode) As TreeNode

        AddContainerNodeToTree = Nothing

        On Error Resume Next
        If in_containerNode Is Nothing Then Exit Function

        Dim newParentTreeNode As TreeNode
        Dim newTreeNode As TreeNode

        'First check if the in_containerNode is already in the tree
        newTreeNode = FindTreeNode(in_containerNode.ID, containerRoot)

        If newTreeNode IsNot Nothing Then
            AddContainerNodeToTree = newTreeNode
            Exit Function
        End If

        'If not then check if the Parent Node is already in the tree
        newParentTreeNode = FindTreeNode(in_containerNode.ParentID, containerRoot)
        Dim newparentContainerNode As KNContainerTreeNode
        If newParentTreeNode Is Nothing Then
            ' The parent is not in the tree yet, so look for it in the flat container list.
            newparentContainerNode = FindContainerNode(in_containerNode.ParentID, in_containerTree)
            If newparentContainerNode Is Nothing Then
                newTreeNode = InsertSortTreeNode(containerRoot, in_containerNode.Name)
                newTreeNode.Tag = in_containerNode
                newTreeNode.ContextMenuStrip = treeContextMenuStrip
                Return newTreeNode
            Else
                'this parent is a container node then we need to add it in as well
                newParentTreeNode = AddContainerNodeToTree(newparentContainerNode, in_containerTree, containerRoot)
            End If
        End If

        'Add the container node (in_containerNode) to the parent node
        If newParentTreeNode IsNot Nothing Then
            newTreeNode = InsertSortTreeNode(newParentTreeNode, in_containerNode.Name)
            newTreeNode.Tag = in_containerNode
            newTreeNode.ContextMenuStrip = treeContextMenuStrip
            AddContainerNodeToTree = newTreeNode
        End If
    End Function

    ''' <summary>
    ''' Inserts the new node before the first sibling whose text compares greater, which keeps
    ''' siblings sorted. For example, siblings "Alpha" and "Gamma" with new "Beta" stop at i = 1. If
    ''' no sibling is greater, the loop ends with i equal to Count and the node is appended.
    ''' </summary>
    Private Function InsertSortTreeNode(ByVal in_Parents As TreeNode, ByVal in_InsertName As String) As TreeNode
        Dim i As Integer
        For i = 0 To in_Parents.Nodes.Count - 1
            If in_Parents.Nodes(i).Text > in_InsertName Then
                Exit For
            End If
        Next
        InsertSortTreeNode = in_Parents.Nodes.Insert(i, in_InsertName)
    End Function
    ''' <summary>
    ''' Clears the hidden list in place, so holders of the list object see it empty. Then it refills
    ''' the combo box with the "All" entry plus one entry per node tree, and reselects the map's
    ''' default tree by name or falls back to entry 0.
    ''' </summary>
    Public Sub RefreshBrowseTree()
        Dim objDesignMapNodeTree As KNDesignMapNodeTree
        If Not m_designMap Is Nothing Then
            If Not m_designMap.NodeTrees Is Nothing Then
                cboGroups.Items.Clear()
                trvGroup.Nodes.Clear()
                cboGroups.Items.Add(GetLocalizedString("strAll"))
                If Not m_invisibleBlocks Is Nothing Then
                    m_invisibleBlocks.Clear()
                End If
                For Each objDesignMapNodeTree In m_designMap.NodeTrees
                    cboGroups.Items.Add(objDesignMapNodeTree.Name)
                Next

                ' Matching is by name, so when two trees share a name the first matching entry is
                ' selected.
                If Not m_designMap.DefaultNodeTree Is Nothing AndAlso cboGroups.Items.Contains(m_designMap.DefaultNodeTree.Name) Then
                    cboGroups.SelectedItem = m_designMap.DefaultNodeTree.Name
                Else
                    cboGroups.SelectedIndex = 0
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Depth-first search by container ID that checks in_root before its children; a KNContainer
    ''' tag is matched on its RootID instead.
    ''' </summary>
    Private Function FindTreeNode(ByVal in_containerNodeID As String, ByVal in_root As TreeNode) As TreeNode
        If TypeOf in_root.Tag Is KNContainer Then
            If DirectCast(in_root.Tag, KNContainer).RootID = in_containerNodeID Then
                Return in_root
            End If
        Else
            If CType(in_root.Tag, KNContainerTreeNode).ID = in_containerNodeID Then
                Return in_root
            End If
        End If
        For Each objTrvChildNode As TreeNode In in_root.Nodes
            If CType(objTrvChildNode.Tag, KNContainerTreeNode).ID Is in_containerNodeID Then
                Return objTrvChildNode
            Else
                Dim foundLower As TreeNode = FindTreeNode(in_containerNodeID, objTrvChildNode)

                If foundLower IsNot Nothing Then
                    Return foundLower
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Linear search of the flat container list that skips Nothing entries.
    ''' </summary>
    Private Function FindContainerNode(ByVal in_containerID As String, ByVal in_arr As ArrayList) As KNContainerTreeNode
        For Each objKNnode As KNContainerTreeNode In in_arr
            If objKNnode IsNot Nothing AndAlso objKNnode.ID = in_containerID Then
                Return objKNnode
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Returns the design node ID from a container or design map node tag, or an empty string for
    ''' any other tag. The result is also empty unless treeContextMenuStrip.Tag holds a TreeNode.
    ''' </summary>
    Private Function GetTreeNodeID(ByVal in_trNode As TreeNode) As String
        Dim id As String
        id = ""
        If TypeOf treeContextMenuStrip.Tag Is TreeNode Then
            If TypeOf in_trNode.Tag Is KNContainerTreeNode Then
                Dim knNode As KNContainerTreeNode
                knNode = CType(in_trNode.Tag, KNContainerTreeNode)
                id = knNode.DesignNodeID
            ElseIf TypeOf in_trNode.Tag Is KNDesignMapNode Then
                Dim dmNode As KNDesignMapNode
                dmNode = CType(in_trNode.Tag, KNDesignMapNode)
                id = dmNode.ID
            End If
        End If
        GetTreeNodeID = id
    End Function

    ''' <summary>
    ''' Depth-first search by DesignNodeID that checks in_root before its descendants; nodes with
    ''' other tags are not matched, but the nodes below them are still searched.
    ''' </summary>
    Private Function FindTreeNodeByDesignMapNodeID(ByVal in_nodeID As String, ByVal in_root As TreeNode) As TreeNode
        If TypeOf in_root.Tag Is KNContainerTreeNode Then
            If CType(in_root.Tag, KNContainerTreeNode).DesignNodeID = in_nodeID Then
                Return in_root
            End If
        End If
        For Each objTrvChildNode As TreeNode In in_root.Nodes
            Dim foundLower As TreeNode = FindTreeNodeByDesignMapNodeID(in_nodeID, objTrvChildNode)

            If foundLower IsNot Nothing Then
                Return foundLower
            End If
        Next
        Return Nothing
    End Function
#End Region
End Class
