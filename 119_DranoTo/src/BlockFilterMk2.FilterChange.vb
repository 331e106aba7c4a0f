' Lets a user filter and select blocks from a set of tree and list views, and passes each change
' to the owner as an event. The relations tree keeps parent and child checks in step, and applying
' it stores its checked paths in m_lastAppliedRelation before raising RelationFilterChanged. Two
' owner-drawn block trees (blocks and circular relations) draw highlight colours from
' m_highlightedNodes and set checkboxes from m_hiddenNodes. Clicks on these trees are turned into
' SelectBlocks, HideBlocks or ShowBlocks events. The circular-relations tree and the
' associated-document list load only when the control, its group and their own tab are visible,
' and each keeps a snapshot of its inputs so that an unchanged state skips the reload.
#Region "Options"
Option Explicit On
#End Region

#Region "Imports"
Imports System.Drawing
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
#End Region

#Region "Blockfilter Mk2"
Partial Public Class BlockFilterMk2
    Inherits UserControl

#Region "Events"

#Region "Kdm Filter"

#End Region

#End Region

#Region "Controls"
#End Region

#Region "Members"
#End Region

#Region "Filter Change"

#Region "Relations Filter"
    ''' <summary>
    ''' Builds the path from each node's Name (not Text), root first, joined by backslashes. For
    ''' example, child "B" under root "A" gives "A\B".
    ''' </summary>
    Private Function GetRelationPathByNode(node As TreeNode) As String
        Dim path As String = node.Name
        Do Until node.Parent Is Nothing
            path = node.Parent.Name & "\" & path
            node = node.Parent
        Loop

        Return path
    End Function

    ''' <summary>
    ''' Keeps checks consistent across two levels. Setting Checked here raises AfterCheck with
    ''' Action Unknown, which the tree handler ignores, so the changes do not recurse.
    ''' </summary>
    Private Sub UpdateChecksInRelationsTreeByNode(node As TreeNode)
        If node Is Nothing Then
            Exit Sub
        End If

        ' Leaf branch: a checked leaf checks its parent, and a childless root node has nothing to
        ' update.
        If node.Nodes.Count <= 0 Then
            If node.Parent Is Nothing Then
                Exit Sub
            End If

            If node.Checked Then
                node.Parent.Checked = True
            Else
                ' noChecked becomes True as soon as any sibling (the node included) is still
                ' checked; the parent is cleared only when none is.
                Dim noChecked As Boolean = False

                For Each cNode As TreeNode In node.Parent.Nodes
                    If cNode.Checked Then
                        noChecked = True
                        Exit For
                    End If
                Next

                If noChecked = False Then
                    node.Parent.Checked = False
                End If
            End If
        Else
            ' A parent's new state is copied to its direct children only; grandchildren are not
            ' touched.
            For Each cNode As TreeNode In node.Nodes
                cNode.Checked = node.Checked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads only the root nodes and their direct children. Checked paths become keys with Nothing
    ''' values, so the SortedList acts as a sorted set. Keys must be unique, because Add throws on a
    ''' duplicate path.
    ''' </summary>
    Private Function GetCurrentEnabledRelations() As SortedList
        Dim relations As New SortedList

        'Relationsliste erstellen
        For Each RNode As TreeNode In Relations_TreeView.Nodes
            If RNode.Checked Then
                relations.Add(GetRelationPathByNode(RNode), Nothing)
            End If
            For Each CNode As TreeNode In RNode.Nodes
                If CNode.Checked Then
                    relations.Add(GetRelationPathByNode(CNode), Nothing)
                End If
            Next
        Next

        Return relations
    End Function

    Private Sub Relations_TreeView_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles Relations_TreeView.AfterCheck
        ' Checks made from code arrive with Action Unknown. Only user-made changes are propagated
        ' and update the apply button.
        If e.Action = TreeViewAction.Unknown Then
            Exit Sub
        End If

        UpdateChecksInRelationsTreeByNode(e.Node)
        UpdateApplyRelationsButtonStatus()
    End Sub

    ''' <summary>
    ''' Stores the set before raising the event so that handlers can read it from
    ''' m_lastAppliedRelation. It is stored again afterwards so ApplyCurrentRelations works on this
    ''' set even if a handler replaced the field. CircularNeedsReload later compares against this
    ''' field.
    ''' </summary>
    Private Sub Relations_ApplyButton_Click(sender As Object, e As EventArgs) Handles Relations_ApplyButton.Click
        Dim relations As SortedList = GetCurrentEnabledRelations()
        m_lastAppliedRelation = relations


        RaiseEvent RelationFilterChanged()

        m_lastAppliedRelation = relations
        ApplyCurrentRelations()
    End Sub

    Private Sub ExplorerBarGroupItemRelations_ExpandChange(sender As Object, e As EventArgs)
        ResizeBlocksControl()
    End Sub
#End Region


#Region "Kdm Filter"

    ''' <summary>
    ''' Shared by both block trees. A node whose string Tag is in m_highlightedNodes is drawn bold
    ''' in that item's textColor. Its background is blue when the item is selected, with white text
    ''' if the node is unchecked, and yellow otherwise. All other nodes use m_bgColorBrush and
    ''' m_textColorBrush.
    ''' </summary>
    Private Sub BlockFilter_TreeView_DrawNode(sender As Object, e As DrawTreeNodeEventArgs) Handles BlockFilter_Circle_TreeView.DrawNode, BlockFilter_Blocks_TreeView.DrawNode
        If e.Node.IsVisible = False Then
            e.DrawDefault = True
            Exit Sub
        End If

        Dim bgColor As Brush = m_bgColorBrush
        Dim fgColor As Brush = m_textColorBrush

        Dim nodeFont As Font = e.Node.NodeFont

        'Gfx vorbereiten
        Dim sender_tv As TreeView = DirectCast(sender, TreeView)

        'Highlight Colors
        Dim ForeColorHighlight As Brush = New SolidBrush(Color.FromArgb(251, 255, 102))
        Dim ForeColorBlue As Brush = New SolidBrush(Color.FromArgb(10, 36, 106))

        ' A node without its own font inherits the tree's font, which MeasureString below needs.
        If nodeFont Is Nothing Then
            nodeFont = sender_tv.Font
        End If

        Dim nodeID As String = CType(e.Node.Tag, String)

        ' Tagged nodes are blocks keyed by ID. Untagged nodes are group nodes, such as the
        ' circular parents created by AddSingleCircularRel.
        If nodeID IsNot Nothing Then
            If m_highlightedNodes IsNot Nothing Then

                If m_highlightedNodes.ContainsKey(nodeID) Then

                    Dim selitem As SelectionItem = CType(m_highlightedNodes(nodeID), SelectionItem)

                    nodeFont = New Font(nodeFont, FontStyle.Bold)
                    fgColor = New SolidBrush(selitem.textColor)

                    If selitem.selected Then
                        bgColor = ForeColorBlue
                        If e.Node.Checked = False Then
                            fgColor = Brushes.White
                        End If
                    Else
                        bgColor = ForeColorHighlight
                    End If
                End If
            End If

            ' Each checkbox mirrors visibility: hidden means unchecked. The block trees react only
            ' to NodeMouseClick, so setting Checked here raises no Hide or Show event.
            If (m_hiddenNodes IsNot Nothing) Then
                Dim hidden = m_hiddenNodes.ContainsKey(nodeID)
                e.Node.Checked = Not hidden
            End If
        Else
            'Checken ob ein Kindelement versteckt ist, wenn ja Checkbox auch ausgrauen.
            Dim checkstate As Boolean = True
            ' A group node shows unchecked as soon as one tagged child is hidden. For example,
            ' with children A and B and only B hidden, the group is unchecked.
            If e.Node.Nodes.Count > 0 Then
                For Each subnode As TreeNode In e.Node.Nodes
                    If subnode.Tag IsNot Nothing Then
                        Dim hidden = m_hiddenNodes.ContainsKey(subnode.Tag)
                        If hidden Then
                            checkstate = False
                            Exit For
                        End If
                    End If
                Next
            End If

            e.Node.Checked = checkstate
            e.DrawDefault = True
        End If


        'Grösse und Text erst erkennen erst hier, weil man bei den Kindelementen nonem Fontnamen etc herkommt, bweor man sie gedrawed hat.
        Dim rect As Rectangle = e.Bounds
        ' The background is sized to the measured label, shifted 1 px right, so the fill covers
        ' only the text and not the whole row. For example, a width of 57.6 becomes 58 after CInt.
        Dim ntsize As SizeF = e.Graphics.MeasureString(e.Node.Text, nodeFont)
        rect.Width = CInt(ntsize.Width)
        rect.X += 1

        e.Graphics.FillRectangle(bgColor, rect)
        'Text selber schreiben
        e.Graphics.DrawString(e.Node.Text, nodeFont, fgColor, CSng(rect.Left), CSng(rect.Top))
    End Sub
#End Region

#End Region

    Private Sub BlockFilter_Blocks_TreeView_Click(sender As Object, e As TreeNodeMouseClickEventArgs) Handles BlockFilter_Circle_TreeView.NodeMouseClick, BlockFilter_Blocks_TreeView.NodeMouseClick
        ' sender is late-bound, so HitTest is resolved at run time. A click on the label selects,
        ' a click on the state image (checkbox) changes visibility, and clicks elsewhere (indent,
        ' plus/minus) do nothing.
        Dim hit As TreeViewHitTestInfo = sender.HitTest(e.X, e.Y)
        If hit Is Nothing Then
            Exit Sub
        End If

        ' Wraps the hit node in ByMouse event args so the two handlers below can take the same
        ' argument type as tree events.
        Dim TVA_Info As New TreeViewEventArgs(hit.Node, TreeViewAction.ByMouse)

        If hit.Location = TreeViewHitTestLocations.Label Then
            Dim ctrl As Short = GetKeyState(Keys.ControlKey) 'VK_CONTROL
            BlockFilter_Blocks_TreeView_AfterSelect(TVA_Info)
        ElseIf hit.Location = TreeViewHitTestLocations.StateImage Then
            BlockFilter_Blocks_TreeView_AfterCheck(TVA_Info)
        End If
    End Sub

#Region "Block Filter"
    Private Sub BlockFilter_Blocks_TreeView_AfterSelect(e As TreeViewEventArgs)
        ' GetKeyState returns a negative value while the key is held down, because the high bit is
        ' set.
        Dim ctrl As Boolean = GetKeyState(Keys.ControlKey) < 0 'VK_CONTROL
        Dim shift As Boolean = GetKeyState(Keys.ShiftKey) < 0 'VK_SHIFT

        Dim tmpLastSelected As TreeNode = m_currentBlock
        m_currentBlock = e.Node

        ' selectOnlyDeep stays True only for a plain click, without Ctrl or Shift, on a root-level
        ' node of the circular tree.
        Dim selectOnlyDeep As Boolean = True

        If ctrl OrElse shift Then
            selectOnlyDeep = False
        End If

        If m_currentBlock Is Nothing OrElse m_currentBlock.Level > 0 Then
            selectOnlyDeep = False
        End If

        If selectOnlyDeep Then
            If m_currentBlock.TreeView Is Nothing OrElse m_currentBlock.TreeView IsNot BlockFilter_Circle_TreeView Then
                selectOnlyDeep = False
            End If
        End If

        Dim arr As ArrayList
        ' With Shift, the range runs from the previously clicked node to this one. Otherwise the
        ' clicked node's tag is collected together with those of all its descendants.
        If shift Then
            arr = SelectBlockNodesInRange(tmpLastSelected, e.Node)
        Else
            arr = SelectBlockNodes(e.Node)
        End If

        ' With Ctrl, the raised list is the new selection: clicked IDs not yet selected, plus
        ' selected IDs that were not clicked. For example, selected {A,B} and clicked {B,C} gives
        ' {C,A}, so B is deselected.
        If ctrl Then
            Dim clickedSet As SortedList = New SortedList()

            Dim toggledIDs As ArrayList = New ArrayList()

            ' Copying into SortedList keys removes any duplicate IDs from the collected list.
            For Each nodeID As String In arr
                clickedSet(nodeID) = Nothing
            Next

            For Each nodeID As String In clickedSet.Keys
                If m_highlightedNodes.ContainsKey(nodeID) Then
                    Dim selitem As SelectionItem = CType(m_highlightedNodes(nodeID), SelectionItem)
                    If Not selitem.selected Then
                        toggledIDs.Add(nodeID)
                    End If
                Else
                    toggledIDs.Add(nodeID)
                End If
            Next

            For Each nodeID As String In m_highlightedNodes.Keys
                Dim selitem As SelectionItem = CType(m_highlightedNodes(nodeID), SelectionItem)
                If selitem.selected AndAlso Not clickedSet.ContainsKey(nodeID) Then
                    toggledIDs.Add(nodeID)
                End If
            Next

            RaiseEvent SelectBlocks(toggledIDs, True, False)
        Else
            RaiseEvent SelectBlocks(arr, True, selectOnlyDeep)
        End If
    End Sub

    ''' <summary>
    ''' Acts on the node and its whole subtree. A checked node raises HideBlocks with False, and an
    ''' unchecked node raises ShowBlocks.
    ''' </summary>
    Private Sub BlockFilter_Blocks_TreeView_AfterCheck(e As TreeViewEventArgs)
        Dim arr As ArrayList = SelectBlockNodes(e.Node)

        If e.Node.Checked Then
            RaiseEvent HideBlocks(arr, False)
        Else
            RaiseEvent ShowBlocks(arr)
        End If
    End Sub

    ''' <summary>
    ''' Puts the two endpoints in tree order, then walks in pre-order from the first to the second
    ''' and collects the tags on the way. Both endpoints are included.
    ''' </summary>
    Private Function SelectBlockNodesInRange(nodeX As TreeNode, nodeY As TreeNode) As ArrayList

        Dim ret As New ArrayList

        If nodeX Is Nothing Or nodeY Is Nothing Then Return ret

        Dim intX As Integer = nodeX.Index
        Dim intY As Integer = nodeY.Index

        ' A child is ordered by its parent's index, so nodes under the same root compare as equal
        ' here and are sorted by the tie rules below.
        If nodeX.Parent IsNot Nothing Then
            intX = nodeX.Parent.Index
        End If

        If nodeY.Parent IsNot Nothing Then
            intY = nodeY.Parent.Index
        End If

        Dim switchNode As Boolean = False

        ' Tie rules: under the same root, the root comes before its child, and two children
        ' compare by their own index. For example, X as child 0 of root 2 and Y as root 2 are
        ' swapped, so the walk starts at the root.
        If intX > intY Then
            switchNode = True
        ElseIf intX = intY Then
            'gleicher Index der Parents
            If nodeX.Parent Is Nothing = False Then
                'x hat parent
                If nodeY.Parent Is Nothing Then
                    switchNode = True
                Else
                    If nodeX.Index > nodeY.Index Then
                        switchNode = True
                    End If
                End If
            Else
                'x hat kein parent
                If nodeY.Parent Is Nothing Then
                    'ebenfalls ohne parent
                    switchNode = True
                Else
                    'y ist Kind von x: x bleibt vorn
                End If
            End If
        End If

        If switchNode Then
            Dim tmpNode As TreeNode = nodeX
            nodeX = nodeY
            nodeY = tmpNode
        End If


        ' The walk stops when nodeX's FullPath equals nodeY's. Each step goes to the first child,
        ' else to the next sibling, else to the parent's next sibling. It climbs only one level,
        ' which matches the two-level trees it serves.
        While nodeX.FullPath <> nodeY.FullPath
            If CStr(nodeX.Tag) IsNot Nothing Then
                ret.Add(nodeX.Tag)
            End If

            If 0 < nodeX.Nodes.Count Then
                nodeX = nodeX.Nodes(0)
            Else
                Dim nextnode As TreeNode = nodeX.NextNode
                If nextnode Is Nothing Then
                    'Letztes Element einer Ebene, finde heraus, ob wir weitergehen können
                    nodeX = nodeX.Parent
                    ' Running past the last root without reaching nodeY returns what has been
                    ' collected so far.
                    If nodeX Is Nothing Then
                        Return ret
                    End If

                    nodeX = nodeX.NextNode
                    If nodeX Is Nothing Then
                        Return ret
                    End If
                Else
                    nodeX = nextnode
                End If
            End If
        End While


        If nodeX.Tag IsNot Nothing Then
            ret.Add(nodeX.Tag)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Collects the non-null tags of the node and all its descendants in pre-order.
    ''' </summary>
    Private Function SelectBlockNodes(ByVal node As TreeNode) As ArrayList
        Dim arr As New ArrayList
        SelectBlockNodes(node, arr)
        Return arr
    End Function

    Private Sub SelectBlockNodes(ByVal node As TreeNode, ByRef arr As ArrayList)
        If node.Tag IsNot Nothing Then
            arr.Add(node.Tag)
        End If

        For Each cNode As TreeNode In node.Nodes
            SelectBlockNodes(cNode, arr)
        Next
    End Sub

    ''' <summary>
    ''' The button stays disabled while the search runs, and the Finally block re-enables the
    ''' buttons even on an early exit. After a successful search with hits, everything is hidden,
    ''' then the matching map nodes are shown and selected.
    ''' </summary>
    Private Sub BlockFilter_Blocks_AdvSearchButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Blocks_AdvSearchButton.Click
        BlockFilter_Blocks_AdvSearchButton.Enabled = False
        Try
            Dim result As New SortedList()
            If Startup.g_repository.SearchDocumentsInDesignMap(DesignMap, result) = False Then
                Exit Sub
            End If

            If result.Count = 0 Then
                Startup.KNMsgBox("MSG_NoDocumentsFound")
                Exit Sub
            End If

            'Map anonymisieren

            RaiseEvent HideBlocks(AllNodeIDs, True)

            Dim ar As New ArrayList(result.Count)

            ' Matches on document ID, or on Reference for logical documents. The map node's own ID
            ' is what gets collected, because the events work on map node IDs.
            For Each node As KNDesignMapNode In m_Designmap.Nodes
                If node.KNNode IsNot Nothing AndAlso node.KNNode.LegacyObject IsNot Nothing AndAlso node.KNNode.LegacyObject.Document IsNot Nothing Then
                    Dim id As String = node.KNNode.LegacyObject.Document.ID

                    If "LOGICAL_DOCUMENT" = id Then
                        id = node.KNNode.LegacyObject.Reference
                    End If

                    If result.Contains(id) Then
                        ar.Add(node.ID)
                    End If
                End If
            Next

            RaiseEvent ShowBlocks(ar)
            RaiseEvent SelectBlocks(ar, True, False)
        Finally
            Me.EnableButtons()
        End Try
    End Sub

    Private Sub BlockFilter_Blocks_HideHighlightedButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Blocks_HideHighlightedButton.Click, BlockFilter_Circle_HideHighlightedButton.Click
        ' Hides the highlighted IDs with False as the second argument.
        RaiseEvent HideBlocks(CopyToArrayList(m_highlightedNodes.Keys), False)
    End Sub

    Private Sub BlockFilter_Blocks_ShowHighlightedButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Blocks_ShowHighlightedButton.Click, BlockFilter_Circle_ShowHighlightedButton.Click
        ' Hides every ID that is not highlighted, with True, so that the highlighted blocks are
        ' the ones left shown.
        Dim invertList As New ArrayList()

        For Each nodeID As String In AllNodeIDs
            If Not m_highlightedNodes.ContainsKey(nodeID) Then
                invertList.Add(nodeID)
            End If
        Next

        RaiseEvent HideBlocks(invertList, True)
    End Sub

    ''' <summary>
    ''' Hides, with True, every ID that is currently visible, which swaps the visible and hidden
    ''' sets.
    ''' </summary>
    Private Sub BlockFilter_Blocks_InvertVisibleButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Blocks_InvertVisibleButton.Click
        Dim invertList As New ArrayList()

        For Each nodeID As String In AllNodeIDs
            If Not m_hiddenNodes.ContainsKey(nodeID) Then
                invertList.Add(nodeID)
            End If
        Next

        RaiseEvent HideBlocks(invertList, True)
    End Sub

    ''' <summary>
    ''' Show-all buttons raise HideBlocks with an empty list and True, while the hide-all handler
    ''' below passes every ID with True.
    ''' </summary>
    Private Sub BlockFilter_Blocks_ShowAllButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Blocks_ShowAllButton.Click, BlockFilter_Circle_ShowAllButton.Click, AppFilter_ShowAllButton.Click, NameFilter_ShowAllButton.Click
        RaiseEvent HideBlocks(New ArrayList, True)
    End Sub

    Private Sub BlockFilter_Blocks_HideAllButton_Click(sender As Object, e As EventArgs) Handles AppFilter_HideAllButton.Click, NameFilter_HideAllButton.Click, BlockFilter_Circle_HideAllButton.Click, BlockFilter_Blocks_HideAllButton.Click
        RaiseEvent HideBlocks(AllNodeIDs, True)
    End Sub

    ''' <summary>
    ''' Both loaders run, and each checks whether its own tab is selected, so only the active tab
    ''' loads anything.
    ''' </summary>
    Private Sub BlockFilter_TabControl_SelectedTabChanged(sender As Object, e As TabStripTabChangedEventArgs)
        LoadCircularRelations()
        LoadKDMFilter_OnUICondition()
    End Sub

    ''' <summary>
    ''' Loads only when the control is visible, the group is expanded and visible, and the
    ''' associated tab is visible and selected. A non-refresh load can still skip the work when the
    ''' source is unchanged.
    ''' </summary>
    Private Sub LoadKDMFilter_OnUICondition()
        If False = Me.Visible Then
            Exit Sub
        End If

        If False = ExplorerBarGroupItemBlockFilter.Expanded Then
            Exit Sub
        End If

        If False = ExplorerBarGroupItemBlockFilter.Visible Then
            Exit Sub
        End If

        If False = BlockFilter_AssociatedTabItem.Visible Then
            Exit Sub
        End If

        If Not BlockFilter_TabControl.SelectedTab Is BlockFilter_AssociatedTabItem Then
            Exit Sub
        End If

        LoadKDMFilter(False)
    End Sub

    Private Sub ExplorerBarGroupItemBlockFilter_ExpandChange(sender As Object, e As EventArgs)
        LoadKDMFilter_OnUICondition()
        LoadCircularRelations()
        ResizeBlocksControl()
    End Sub

    ''' <summary>
    ''' Adds one untagged, checked group node with a checked child for each map node ID. Each child
    ''' is tagged with its ID so DrawNode and the click handlers can resolve it.
    ''' </summary>
    Private Sub AddSingleCircularRel(circularRel As ArrayList, nodeName As String)
        Dim mapNodes As KNDesignMapNodes = DesignMap.Nodes

        Dim parentNode As New TreeNode(nodeName)
        parentNode.Checked = True
        BlockFilter_Circle_TreeView.Nodes.Add(parentNode)

        For Each nodeID As String In circularRel
            Dim desmapNode As KNDesignMapNode = mapNodes(nodeID)
            Dim actNode As New TreeNode(desmapNode.KNNode.ShortText)
            actNode.Checked = True
            actNode.Tag = desmapNode.ID
            parentNode.Nodes.Add(actNode)
        Next
    End Sub

    ''' <summary>
    ''' Returns False only when a snapshot exists and the depth, AutomaticRoot and relation set all
    ''' match it. Any missing value or difference means a reload is needed.
    ''' </summary>
    Private Function CircularNeedsReload() As Boolean
        Dim reloadCirc As Boolean = True
        If Not (m_circleReload_automaticRoot Is Nothing Or m_circleReload_relations Is Nothing) Then
            'circulardaten sind schonmal vorhanden
            If Not Depth <> m_circleReload_depth Then
                'Tiefe unverändert
                If Not (DesignMap Is Nothing OrElse String.IsNullOrEmpty(DesignMap.AutomaticRoot)) Then
                    'Haupt KDM bekannt, daten vergleichen
                    If Not m_circleReload_automaticRoot <> DesignMap.AutomaticRoot Then
                        'KDM Name gleich
                        If Not (m_lastAppliedRelation Is Nothing) Then
                            'Beziehungen gegen den letzten anwenden
                            If Not m_lastAppliedRelation.Count <> m_circleReload_relations.Count Then
                                'gleich viele Beziehungen
                                For i As Integer = 0 To m_lastAppliedRelation.Count - 1
                                    Dim relationKey As String = CType(m_lastAppliedRelation.GetKey(i), String)
                                    ' Equal counts plus every key present (with an equal value)
                                    ' means the two sets are the same.
                                    If Not m_circleReload_relations.ContainsKey(relationKey) OrElse m_circleReload_relations(relationKey) <> m_lastAppliedRelation.GetByIndex(i) Then
                                        'etwas anderes
                                        Return True
                                    End If
                                Next
                                'alles gleich
                                reloadCirc = False
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return reloadCirc
    End Function

    Private Sub LoadCircularRelations()

        ' With no map, the tree is cleared and the snapshot root is reset, so the next map always
        ' reloads.
        If Me.DesignMap Is Nothing Then
            m_circleReload_automaticRoot = Nothing
            Me.BlockFilter_Circle_TreeView.Nodes.Clear()
            Exit Sub
        End If

        If False = m_allowLoadCircularRelations Then
            Exit Sub
        End If

        If False = Me.Visible Then
            Exit Sub
        End If

        If False = ExplorerBarGroupItemBlockFilter.Expanded Then
            Exit Sub
        End If

        If False = ExplorerBarGroupItemBlockFilter.Visible Then
            Exit Sub
        End If

        If False = BlockFilter_CircularTabItem.Visible Then
            Exit Sub
        End If

        If Not BlockFilter_TabControl.SelectedTab Is BlockFilter_CircularTabItem Then
            Exit Sub
        End If

        If Not CircularNeedsReload Then
            Exit Sub
        End If


        'circulardaten müssen neu geladen werden
        BlockFilter_Circle_TreeView.BeginUpdate()
        BlockFilter_Circle_TreeView.Nodes.Clear()
        Dim tmpCurVal As Windows.Forms.Cursor = Windows.Forms.Cursor.Current
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
            Dim CircleArray As ArrayList = DesignMap.FindCircularRelations()
            If (CircleArray Is Nothing) Then
                ' Exit Sub inside Try still runs Finally but skips the snapshot below, so the next
                ' call tries again.
                Exit Sub
            End If

            If (CircleArray.Count <= 0) Then
                Exit Sub
            End If


            Dim tmpCircularFormat As String = DranoTo.Startup.GetLocalizedString("CircularFormat")
            ' Groups are numbered from 1 into the localized format. For example, the third group
            ' gets 3.
            Dim circleCount As Integer = 1
            For Each circularRel As ArrayList In CircleArray
                AddSingleCircularRel(circularRel, String.Format(tmpCircularFormat, circleCount))

                ' After DEF_LOADED_CIRCULAR_COUNT groups, the user decides whether to go on.
                ' Answering No leaves the rest unloaded, but the snapshot is still recorded, so
                ' nothing reloads until an input changes.
                If circleCount = DEF_LOADED_CIRCULAR_COUNT Then
                    If DialogResult.No = MessageBox.Show(String.Format(DranoTo.Startup.GetLocalizedString("MSG_ContinueLoadingCircularReferences"), circleCount, CircleArray.Count), DranoTo.Startup.GetLocalizedString("MSG_Title_Continue"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                        Exit Try
                    End If
                End If

                circleCount += 1
            Next
        Finally
            BlockFilter_Circle_TreeView.EndUpdate()
            Windows.Forms.Cursor.Current = tmpCurVal
        End Try

        m_circleReload_automaticRoot = DesignMap.AutomaticRoot

        m_circleReload_depth = Depth
        If m_lastAppliedRelation Is Nothing Then
            m_circleReload_relations = Nothing
        Else
            ' Cloning keeps the snapshot independent of later edits to the list in
            ' m_lastAppliedRelation.
            m_circleReload_relations = CType(m_lastAppliedRelation.Clone(), SortedList)
        End If
    End Sub

    ''' <summary>
    ''' Fills the associated list with the documents of a project root. The project comes from
    ''' m_project if set, otherwise from the design map's document project, or from the map's
    ''' project when it has no document. The map's own document is left out, and documents without a
    ''' design map are skipped.
    ''' </summary>
    Public Sub LoadKDMFilter(refresh As Boolean)
        ' Any runtime error jumps to the invisible label, which clears the list and the cached
        ' IDs.
        On Error GoTo invisible
        If False = Me.Visible OrElse False = Me.ExplorerBarGroupItemBlockFilter.Expanded OrElse False = Me.ExplorerBarGroupItemBlockFilter.Visible _
                OrElse False = Me.BlockFilter_AssociatedTabItem.Visible OrElse Not Me.BlockFilter_TabControl.SelectedTab Is Me.BlockFilter_AssociatedTabItem Then
            Exit Sub
        End If

        Dim id As String = Nothing


        If m_project Is Nothing Then
            If m_Designmap Is Nothing Then
                Exit Sub
            End If

            If m_Designmap.Document Is Nothing Then
                m_kdmFilterDocId = ""
                id = Startup.g_repository.GetProjectRootID(m_Designmap.Project)
            ElseIf "LOGICAL_DOCUMENT" = m_Designmap.Document.ID Or m_Designmap.Document.ID = KNSystem.UnassignedDBID Then
                GoTo invisible
            Else
                ' Without refresh, the same document ID as last time means the list is already
                ' current.
                If refresh = False And m_kdmFilterDocId IsNot Nothing And m_kdmFilterDocId = m_Designmap.Document.ID Then
                    'nichts geändert
                    Exit Sub
                End If

                m_kdmFilterDocId = m_Designmap.Document.ID
                id = Startup.g_repository.GetProjectRootID(m_Designmap.Document.Project)
            End If
        Else
            ' The project branch caches by project ID in the same way.
            If refresh = False And m_kdmFilterProjId IsNot Nothing And m_kdmFilterProjId = m_project.ID Then
                'Nichts geändert
                Exit Sub
            End If

            m_kdmFilterDocId = ""
            m_kdmFilterProjId = m_project.ID
            id = Startup.g_repository.GetProjectRootID(m_project)
        End If

        BlockFilter_Associated_DepthUpDownControl.Value = m_kdmFilerInfoDepth
        BlockFilter_Associated_ListView.Items.Clear()

        If id IsNot Nothing Then
            For Each doc As KNDocument In (New KNProject With {.ID = id}).GetDocuments(True, True)
                If doc.ID = m_kdmFilterDocId Then
                    Continue For
                End If
                ' Only documents that have a design map are listed. The tag holds the design map's
                ' ID, which the saved selection in m_kdmFilerInfoKDMs is checked against.
                Dim dmap As KNDesignMap = Startup.g_client().GetDesignMapByURI(doc.ID)
                If dmap IsNot Nothing Then

                    Dim itm As New ListViewItem()
                    itm.Text = doc.Name

                    If m_kdmFilerInfoKDMs Is Nothing Then
                        itm.Checked = True
                    Else
                        ' When no saved selection exists, every item starts checked.
                        itm.Checked = m_kdmFilerInfoKDMs.Contains(dmap.ID)
                    End If

                    itm.Tag = dmap.ID

                    BlockFilter_Associated_ListView.Items.Add(itm)
                End If
            Next

            ' A normal load leaves here, before the reset code.
            Exit Sub
        End If

' Reached by GoTo for logical or unassigned documents, or on an error. Clearing both cached IDs
' makes the next call load again.
invisible:
        m_kdmFilterDocId = Nothing
        m_kdmFilterProjId = Nothing
        BlockFilter_Associated_ListView.Items.Clear()
        BlockFilter_Associated_DepthUpDownControl.Value = 0
        BlockFilter_Associated_SelectAllCheckBox.Checked = False
    End Sub

    Private Sub BlockFilter_Associated_DepthApplyButton_Click(sender As Object, e As EventArgs) Handles BlockFilter_Associated_DepthApplyButton.Click
        RaiseEvent KDMFilterChanged()
    End Sub

    Private Sub BlockFilter_Associated_SelectAllCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles BlockFilter_Associated_SelectAllCheckBox.CheckedChanged
        ' Indeterminate is set only by the ItemChecked summary, so it must not push a state down
        ' to the items.
        If CheckState.Indeterminate = BlockFilter_Associated_SelectAllCheckBox.CheckState Then
            Exit Sub
        End If

        On Error GoTo stopevent

        ' The flag stops ItemChecked from recomputing the summary once per item during the bulk
        ' update. It is cleared at stopevent even after an error.
        kdmCheckInProgress = True

        Dim check As Boolean = (CheckState.Checked = BlockFilter_Associated_SelectAllCheckBox.CheckState)

        For Each itm As ListViewItem In BlockFilter_Associated_ListView.Items
            itm.Checked = check
        Next

stopevent:
        kdmCheckInProgress = False
    End Sub

    Private Sub BlockFilter_Associated_ListView_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles BlockFilter_Associated_ListView.ItemChecked
        If kdmCheckInProgress Then
            Exit Sub
        End If

        ' Summarises the items into three states. For example, 3 of 5 checked gives Indeterminate.
        ' A resulting Checked or Unchecked re-applies to items that already match.
        If BlockFilter_Associated_ListView.CheckedItems.Count = 0 Then
            BlockFilter_Associated_SelectAllCheckBox.CheckState = CheckState.Unchecked
        ElseIf BlockFilter_Associated_ListView.CheckedItems.Count = BlockFilter_Associated_ListView.Items.Count Then
            BlockFilter_Associated_SelectAllCheckBox.CheckState = CheckState.Checked
        Else
            BlockFilter_Associated_SelectAllCheckBox.CheckState = CheckState.Indeterminate
        End If
    End Sub

    Private Sub BlockFilter_Associated_ListView_Resize(sender As Object, e As EventArgs) Handles BlockFilter_Associated_ListView.Resize
        ' Keeps the single column just inside the list's width.
        BlockFilter_Associated_ListView.Columns(0).Width = BlockFilter_Associated_ListView.Width - 4
    End Sub

#End Region
End Class

#End Region
