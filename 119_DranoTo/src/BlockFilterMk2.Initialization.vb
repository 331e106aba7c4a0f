' Sets up and drives the block filter user control: it builds three check-box trees in code, fills
' the block tree from the current design map's node groups, and keeps button enablement in step
' with two shared lists, one of highlighted nodes and one of hidden nodes. Callers push state in
' through the public setters, and each setter for the node lists ends by recomputing which buttons
' are enabled. Initialize depends on the constructor having created the trees, and it reloads
' relations, the block tree, the associated-design filter and circular relations in a fixed order.
' Layout is recalculated on load, on resize and on a mode change, so the block filter tab fills
' the space left in the explorer bar.
Imports PsFilterTools3
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar

Partial Public Class BlockFilterMk2
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Replaced by reference when a caller passes a list to SetHighlightedNodes, and emptied in
    ''' place when the caller passes Nothing.
    ''' </summary>
    Private m_highlightedNodes As New SortedList
    ''' <summary>
    ''' Follows the same ownership rule as the highlighted list. EnableButtons compares its count
    ''' with the design map's node count, so its keys are expected to be nodes of the current map.
    ''' </summary>
    Private m_hiddenNodes As New SortedList

    Private CalledFrom As String

    ''' <summary>
    ''' Keeps the value set by SetKDMFilterInfo until Initialize is called with no design map and no
    ''' project, which puts it back to 0.
    ''' </summary>
    Private m_kdmFilerInfoDepth As Integer = 0

    'Shared and persistent values of selection for A component

    Public ReadOnly MODEL_REL As String = _MODEL
    Public ReadOnly C3DPROJECT_REL As String = _C3DPROJECT
    ''' <summary>
    ''' Starts as DependencyView, so calling SetBlockFilterMode(DependencyView) on a fresh control
    ''' changes nothing and the designer's initial visibility stands.
    ''' </summary>
    Private m_displayMode As BlockFilterMode = BlockFilterMode.DependencyView

    ''' <summary>
    ''' System-color brushes are created once and held for the control's lifetime, for highlighted
    ''' and normal background and text.
    ''' </summary>
    Private ReadOnly m_bgHColorBrush As Brush = New SolidBrush(SystemColors.Highlight)
    Private ReadOnly m_textHColorBrush As Brush = New SolidBrush(SystemColors.HighlightText)
    Private ReadOnly m_bgColorBrush As Brush = New SolidBrush(SystemColors.Window)
    Private ReadOnly m_textColorBrush As Brush = New SolidBrush(SystemColors.WindowText)

    Private m_circleReload_depth As Integer = Depth
    Private m_allowLoadCircularRelations As Boolean = True

    ''' <summary>
    ''' Other code can read or set this public flag; nothing in this file changes it.
    ''' </summary>
    Public kdmCheckInProgress As Boolean = False

    ''' <summary>
    ''' CreateTreeControls must follow InitializeComponent because it adds the new trees to the
    ''' designer-made explorer bar, panels and control container. The app filter and block filter
    ''' groups share one expand handler.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        CreateTreeControls()
        DepthFilter_LoadInitialValue()
        AddHandler BlockFilter_TabControl.SelectedTabChanged, AddressOf BlockFilter_TabControl_SelectedTabChanged
        AddHandler ExplorerBarGroupItemAppFilter.ExpandChange, AddressOf ExplorerBarGroupItemBlockFilter_ExpandChange
        AddHandler ExplorerBarGroupItemBlockFilter.ExpandChange, AddressOf ExplorerBarGroupItemBlockFilter_ExpandChange
        AddHandler ExplorerBarGroupItemFileNameFilter.ExpandChange, AddressOf ExplorerBarGroupItemFileNameFilter_ExpandChange
        AddHandler ExplorerBarGroupItemRelations.ExpandChange, AddressOf ExplorerBarGroupItemRelations_ExpandChange
        AddHandler ExplorerBarGroupItemNestingFilter.ExpandChange, AddressOf ExplorerBarGroupItemNestingFilter_ExpandChange
    End Sub

    ''' <summary>
    ''' Enable states come from counts alone. ShowAll needs at least one hidden node, HideAll needs
    ''' the hidden count to differ from the map node count, and Invert needs both. With 10 map nodes
    ''' and 3 hidden, all three are on; with 0 hidden only HideAll is on; with 10 hidden only
    ''' ShowAll is on.
    ''' </summary>
    Private Sub EnableButtons()

        Dim blocksExistInDesignMap As Boolean = False
        Dim invisibleNodesExistInDesignMap As Boolean = False
        Dim visibleNodesExistInDesignMap As Boolean = False
        Dim hiddenNodesExistsInDesignMap As Boolean = False

        ' Without a design map, the block flag and the HideAll and Invert flags stay False.
        ' ShowAll can still be enabled while hidden nodes remain listed.
        If m_Designmap IsNot Nothing Then
            blocksExistInDesignMap = m_Designmap.Nodes.Count > 0
        End If

        If m_hiddenNodes IsNot Nothing Then
            ' This flag starts as "any hidden" and is narrowed below to "some hidden and some
            ' still visible".
            visibleNodesExistInDesignMap = m_hiddenNodes.Count > 0
            invisibleNodesExistInDesignMap = (m_hiddenNodes.Count <> 0)
            If m_Designmap IsNot Nothing Then
                hiddenNodesExistsInDesignMap = m_Designmap.Nodes.Count <> m_hiddenNodes.Count
                visibleNodesExistInDesignMap = visibleNodesExistInDesignMap And hiddenNodesExistsInDesignMap
            End If
        End If

        ' Single hide and show also need an application chosen in the combo box; an index of -1
        ' means none is chosen.
        Me.AppFilter_HideButton.Enabled = blocksExistInDesignMap And (Me.AppFilter_ComboBox.SelectedIndex >= 0)
        Me.AppFilter_ShowButton.Enabled = blocksExistInDesignMap And (Me.AppFilter_ComboBox.SelectedIndex >= 0)
        Me.AppFilter_HideAllButton.Enabled = hiddenNodesExistsInDesignMap
        Me.AppFilter_ShowAllButton.Enabled = invisibleNodesExistInDesignMap

        Me.NameFilter_HideAllButton.Enabled = hiddenNodesExistsInDesignMap
        Me.NameFilter_ShowAllButton.Enabled = invisibleNodesExistInDesignMap

        Me.BlockFilter_Blocks_AdvSearchButton.Enabled = blocksExistInDesignMap
        Me.BlockFilter_Blocks_HideAllButton.Enabled = hiddenNodesExistsInDesignMap
        Me.BlockFilter_Blocks_InvertVisibleButton.Enabled = visibleNodesExistInDesignMap
        Me.BlockFilter_Blocks_ShowAllButton.Enabled = invisibleNodesExistInDesignMap

        Me.BlockFilter_Circle_HideAllButton.Enabled = hiddenNodesExistsInDesignMap
        Me.BlockFilter_Circle_ShowAllButton.Enabled = invisibleNodesExistInDesignMap

        Me.BlockFilter_Associated_DepthApplyButton.Enabled = blocksExistInDesignMap
        Me.BlockFilter_Associated_SelectAllCheckBox.Enabled = blocksExistInDesignMap
    End Sub

    Public Sub Initialize(ByVal designMap As KNDesignMap)
        ' m_allIDsList is cleared together with the map change, so nothing from the previous map
        ' carries over through it.
        Me.m_Designmap = designMap
        Me.m_allIDsList = Nothing

        ' reset kudofilter info if there is no input (= clear design map & no project is loaded)
        If designMap Is Nothing And m_project Is Nothing Then
            m_kdmFilerInfoDepth = 0
            Me.m_kdmFilerInfoKDMs = Nothing
        End If

        ' Runs the name filter's text-changed handler by hand with no sender or event args, so
        ' that handler must work without them.
        Me.NameFilter_TextBox_TextChanged(Nothing, Nothing)
        EnableButtons()
        ' Relations are loaded before they are applied; the block tree, associated-design filter
        ' and circular relations are rebuilt after that.
        LoadRelations()
        ApplyCurrentRelations()
        LoadTree()
        LoadKDMFilter(False)
        LoadCircularRelations()
    End Sub

    Public Sub SetBlockFilterMode(ByVal mode As BlockFilterMode)
        ' Does nothing when the mode is unchanged, so layout is recalculated only on a real
        ' switch.
        If m_displayMode <> mode Then
            m_displayMode = mode
            Select Case mode
                Case BlockFilterMode.DependencyView
                    Me.ExplorerBarGroupItemNestingFilter.Visible = True
                    Me.ExplorerBarGroupItemRelations.Visible = True
                    Me.ExplorerBarGroupItemAppFilter.Visible = True
                    Me.BlockFilter_CircularTabItem.Visible = True
                    Me.BlockFilter_AssociatedTabItem.Visible = False
                ' DesignMap and DesignNavigator both hide the nesting, relations and application
                ' groups and the circular tab, and show the associated tab. DesignNavigator also
                ' expands the block filter group and selects that tab.
                Case BlockFilterMode.DesignMap
                    Me.ExplorerBarGroupItemNestingFilter.Visible = False
                    Me.ExplorerBarGroupItemRelations.Visible = False
                    Me.ExplorerBarGroupItemAppFilter.Visible = False
                    Me.BlockFilter_CircularTabItem.Visible = False
                    Me.BlockFilter_AssociatedTabItem.Visible = True
                Case BlockFilterMode.DesignNavigator
                    Me.ExplorerBarGroupItemNestingFilter.Visible = False
                    Me.ExplorerBarGroupItemRelations.Visible = False
                    Me.ExplorerBarGroupItemAppFilter.Visible = False
                    Me.ExplorerBarGroupItemBlockFilter.Expanded = True
                    Me.BlockFilter_CircularTabItem.Visible = False
                    Me.BlockFilter_AssociatedTabItem.Visible = True
                    Me.BlockFilter_TabControl.SelectedTab = Me.BlockFilter_AssociatedTabItem
            End Select
            ' Group visibility has changed, so the tab control height is recomputed for the new
            ' layout.
            Me.ResizeBlocksControl()

        End If
    End Sub


    ''' <summary>
    ''' Keeps the caller's list object itself, not a copy, so later changes the caller makes to it
    ''' show here. Passing Nothing empties the current list in place instead.
    ''' </summary>
    Public Sub SetHighlightedNodes(ByVal nodes As SortedList, ByVal needRefresh As Boolean)
        Dim anyItemInList As Boolean = False
        If nodes Is Nothing Then
            m_highlightedNodes.Clear()
        Else
            Me.m_highlightedNodes = nodes
            anyItemInList = nodes.Count > 0
        End If
        ' Refresh repaints the owner-drawn trees so the new highlight state appears.
        If needRefresh Then
            BlockFilter_Blocks_TreeView.Refresh()
        End If
        If needRefresh Then
            BlockFilter_Circle_TreeView.Refresh()
        End If
        ' The highlight buttons on both tabs are on only when the list has at least one entry;
        ' Nothing or an empty list turns them off.
        Me.BlockFilter_Blocks_HideHighlightedButton.Enabled = anyItemInList
        Me.BlockFilter_Blocks_ShowHighlightedButton.Enabled = anyItemInList
        Me.BlockFilter_Circle_HideHighlightedButton.Enabled = anyItemInList
        Me.BlockFilter_Circle_ShowHighlightedButton.Enabled = anyItemInList
        EnableButtons()
    End Sub

    ''' <summary>
    ''' Uses the same ownership rule as SetHighlightedNodes. EnableButtons runs afterwards because
    ''' the show, hide and invert buttons depend on the hidden count.
    ''' </summary>
    Public Sub SetHiddenNodes(ByVal nodes As SortedList, ByVal needRefresh As Boolean)
        If nodes Is Nothing Then
            m_hiddenNodes.Clear()
        Else
            Me.m_hiddenNodes = nodes
        End If
        If needRefresh Then
            BlockFilter_Blocks_TreeView.Refresh()
        End If
        If needRefresh Then
            BlockFilter_Circle_TreeView.Refresh()
        End If
        EnableButtons()
    End Sub

    ''' <summary>
    ''' Converts a list of ID strings into the keyed form, casting each element to String. Assigning
    ''' through Item instead of Add lets duplicates collapse, so A, B, A yields two keys.
    ''' </summary>
    Public Sub SetHiddenNodes(ByVal nodes As ArrayList, ByVal needRefresh As Boolean)
        Dim hiddenNodes As New SortedList
        For Each s As String In nodes
            hiddenNodes.Item(s) = Nothing
        Next
        SetHiddenNodes(hiddenNodes, needRefresh)
    End Sub

    ''' <summary>
    ''' Only stores the values; nothing is reloaded or redrawn here. Initialize resets both when it
    ''' receives no map and no project.
    ''' </summary>
    Public Sub SetKDMFilterInfo(ByVal depth As Integer, ByVal designMaps As ArrayList)
        Me.m_kdmFilerInfoDepth = depth
        Me.m_kdmFilerInfoKDMs = designMaps
    End Sub

    ''' <summary>
    ''' Each tree is first added to ExplorerBarMain and then hosted elsewhere. A WinForms control
    ''' has only one parent, so adding a tree to a panel moves it out of the explorer bar's
    ''' collection.
    ''' </summary>
    Private Sub CreateTreeControls()

        Relations_TreeView = New WorkaroundTreeView()
        Me.ExplorerBarMain.Controls.Add(Relations_TreeView)
        ' 
        ' Relations_TreeView
        ' 
        Relations_TreeView.CheckBoxes = True
        Relations_TreeView.Location = New System.Drawing.Point(10, 244)
        Relations_TreeView.Name = "Relations_TreeView"
        Relations_TreeView.Size = New System.Drawing.Size(249, 166)
        Relations_TreeView.TabIndex = 10001
        ' The relations tree is shown through this container rather than a docked panel, so it
        ' keeps the fixed location and size set above.
        Relations_ControlContainer.Control = Relations_TreeView

        BlockFilter_Blocks_TreeView = New WorkaroundTreeView()
        Me.ExplorerBarMain.Controls.Add(BlockFilter_Blocks_TreeView)
        ' 
        ' BlockFilter_Blocks_TreeView
        ' 
        BlockFilter_Blocks_TreeView.CheckBoxes = True
        BlockFilter_Blocks_TreeView.Dock = System.Windows.Forms.DockStyle.Fill
        BlockFilter_Blocks_TreeView.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        BlockFilter_Blocks_TreeView.Name = "BlockFilter_Blocks_TreeView"
        BlockFilter_Blocks_TreeView.TabIndex = 10001
        ' Only the block tree gets a node sorter; the circular tree keeps nodes in insertion
        ' order.
        BlockFilter_Blocks_TreeView.TreeViewNodeSorter = New WorkaroundTreeSortComparer()
        Me.BlockFilter_Blocks_Panel.Controls.Add(BlockFilter_Blocks_TreeView)

        BlockFilter_Circle_TreeView = New WorkaroundTreeView()
        Me.ExplorerBarMain.Controls.Add(BlockFilter_Circle_TreeView)
        ' 
        ' BlockFilter_Circle_TreeView
        ' 
        BlockFilter_Circle_TreeView.CheckBoxes = True
        BlockFilter_Circle_TreeView.Dock = System.Windows.Forms.DockStyle.Fill
        BlockFilter_Circle_TreeView.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        BlockFilter_Circle_TreeView.Name = "BlockFilter_Circle_TreeView"
        BlockFilter_Circle_TreeView.TabIndex = 10001
        Me.BlockFilter_Circular_Panel.Controls.Add(BlockFilter_Circle_TreeView)
    End Sub

    ''' <summary>
    ''' Rebuilds the block tree from scratch. Each node group whose ID names a map node with a
    ''' KNNode becomes a top-level container, and its non-group members become children.
    ''' AddOtherNodes then adds the remaining map nodes. If the map has no NodeGroups, the tree is
    ''' left empty.
    ''' </summary>
    Private Sub LoadTree()

        Me.BlockFilter_Blocks_TreeView.Nodes.Clear()
        If Not Me.DesignMap Is Nothing Then
            Dim CircularRefs As KNDesignMapNodeGroups = Me.DesignMap.NodeGroups
            If Not CircularRefs Is Nothing Then
                Dim tree As New KNDesignMapNodeTree("Circular Refs", False)
                Dim group As KNDesignMapNodeGroup = Nothing
                For Each group In CircularRefs
                    ' A group whose ID is not a map node, or whose node has no KNNode, is skipped
                    ' together with its members.
                    Dim designNode As KNDesignMapNode = Me.DesignMap.Nodes.Item(group.ID)
                    If Not designNode Is Nothing AndAlso Not designNode.KNNode Is Nothing Then
                        Dim container As New KNContainerTreeNode()
                        container.ParentID = ""
                        container.Name = designNode.KNNode.ShortText
                        container.DesignNodeID = group.ID
                        tree.AddTreeNode(container)
                        ' Reuses designNode as the loop variable; the group's own node is not
                        ' needed after this point.
                        For Each designNode In group.Nodes
                            If Not designNode.KNNode.NodeType.IsGroup Then
                                Dim container2 As New KNContainerTreeNode()
                                ' Children point at the group ID so AddNodeTree can hang them
                                ' under the group's tree node.
                                container2.ParentID = group.ID
                                container2.Name = designNode.KNNode.ShortText
                                container2.DesignNodeID = designNode.ID
                                tree.AddTreeNode(container2)
                            End If
                        Next
                    End If
                Next
                tree.AddOtherNodes(Me.DesignMap, False)
                AddNodeTree(tree)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds containers in the order GetFolderTree returns them. A parent is looked for only among
    ''' top-level nodes already added, so a child whose parent comes later or is itself nested falls
    ''' back to the root. A ParentID of INI0 skips the lookup and goes to the root directly.
    ''' </summary>
    Private Sub AddNodeTree(ByRef in_tree As KNDesignMapNodeTree)
        If Not in_tree Is Nothing Then
            Dim container As KNContainerTreeNode = Nothing
            Dim folderTree As ArrayList = in_tree.GetFolderTree()
            For Each container In folderTree
                If Not (container Is Nothing OrElse container.DesignNodeID Is Nothing) Then
                    Dim parent As TreeNode = Nothing
                    If container.ParentID <> "INI0" Then
                        parent = FindTreeNodeByID(container.ParentID)
                    End If
                    Dim newNode As New TreeNode(container.Name)
                    ' The tag carries the design node ID that FindTreeNodeByID matches on, and
                    ' every node starts checked.
                    newNode.Tag = container.DesignNodeID
                    newNode.Checked = True

                    If parent Is Nothing Then
                        Me.BlockFilter_Blocks_TreeView.Nodes.Add(newNode)
                    Else
                        parent.Nodes.Add(newNode)
                        ' Bolds and expands the parent when it receives its first child.
                        ApplyGroupNodeStyle(parent)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Searches only the top-level nodes, one by one, comparing each tag as a string. The first
    ''' match wins, and Nothing means not found.
    ''' </summary>
    Private Function FindTreeNodeByID(ByVal ID As String) As TreeNode
        Dim anode As TreeNode = Nothing
        Dim anID As String
        For Each anode In Me.BlockFilter_Blocks_TreeView.Nodes
            anID = anode.Tag
            If ID = anID Then
                Return anode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Acts only while the node is collapsed, so later children of an already expanded group do not
    ''' create another bold Font.
    ''' </summary>
    Private Sub ApplyGroupNodeStyle(ByRef trvNode As TreeNode)
        If Not trvNode.IsExpanded Then
            trvNode.NodeFont = New Font(Me.BlockFilter_Blocks_TreeView.Font, FontStyle.Bold)
            trvNode.Expand()
        End If
    End Sub

    ''' <summary>
    ''' Turns a wildcard pattern into a case-insensitive regex, where ? stands for one character and
    ''' * for any run. Nothing or an empty criteria matches every text.
    ''' </summary>
    Private Function DoesTextMatchCriteria(ByVal textToScan As String, ByVal criteria As String) As Boolean
        If String.IsNullOrEmpty(criteria) Then
            Return True
        End If
        ' Dots are escaped first; doing it after the ? replacement would turn that wildcard into a
        ' literal dot.
        criteria = criteria.Replace(".", "[.]")
        criteria = criteria.Replace("?", ".")
        criteria = criteria.Replace("*", ".*")
        Dim simpleSearch As New Regex(criteria, RegexOptions.IgnoreCase)
        ' The pattern is not anchored, so it can match anywhere: *.vb becomes .*[.]vb and matches
        ' both Form.vb and Form.vbx. Other regex characters keep their meaning, and an unbalanced
        ' one such as ( makes the Regex constructor throw.
        Return simpleSearch.IsMatch(textToScan)

    End Function

    Private Sub BlockFilterMl2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Localized texts are set before the first layout pass.
        LoadTexts()
        ResizeBlocksControl()
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty list. Otherwise the elements are added in enumeration order to a
    ''' list presized to the source count; the elements themselves are shared, not cloned.
    ''' </summary>
    Private Function CopyToArrayList(ByRef source As ICollection) As ArrayList
        If source Is Nothing Then
            Return New ArrayList
        End If
        Dim target As New ArrayList(source.Count)
        For Each x As Object In source
            target.Add(x)
        Next
        Return target
    End Function

    Private Sub ResizeBlocksControl()
        ' Layout is recalculated first so the sizes and positions read below are current.
        Me.ExplorerBarGroupItemBlockFilter.RecalcSize()
        Me.ExplorerBarMain.RecalcLayout()
        ' Declaring this as Object makes the subtraction and the Math.Max call late-bound.
        Dim newSize As Object
        ' resize control that embeds block filter group
        Dim filterGroupSize As Size = Me.ExplorerBarGroupItemRelations.Size
        newSize = ExplorerBarMain.Size.Height - BlockFilter_TabControl.Location.Y - Me.ExplorerBarMain.Padding.Bottom
        newSize -= ExplorerBarGroupItemBlockFilter.SubItemsMargin
        ' With a bar 600 high, the tab at Y 250, bottom padding 5 and margin 4, the free space is
        ' 341. The relations group height acts as a floor, so a result of 100 against a group
        ' height of 200 gives 200.
        Me.BlockFilter_TabControl.Height = Math.Max(filterGroupSize.Height, newSize)

        ' Runs again because the new tab height changes the group's size.
        Me.ExplorerBarGroupItemBlockFilter.RecalcSize()
        Me.ExplorerBarMain.RecalcLayout()

    End Sub

    ''' <summary>
    ''' Most tooltips repeat the localized button text, while the depth apply button gets only a
    ''' tooltip. HideAll and ShowAll reuse the same keys on every tab.
    ''' </summary>
    Private Sub LoadTexts()

        ' Tab 1: Applications, File name

        Me.ExplorerBarGroupItemFileNameFilter.Text = Startup.GetLocalizedString("ExplorerBarGroupItemFileNameFilter")
        Me.NameFilter_HideButton.Text = Startup.GetLocalizedString("ButtonItemFNameHide")
        Me.NameFilter_HideButton.Tooltip = Me.NameFilter_HideButton.Text
        Me.NameFilter_ShowButton.Text = Startup.GetLocalizedString("ButtonItemFNameShow")
        Me.NameFilter_ShowButton.Tooltip = Me.NameFilter_ShowButton.Text
        Me.NameFilter_HideAllButton.Text = Startup.GetLocalizedString("ButtonItemHideAll")
        Me.NameFilter_HideAllButton.Tooltip = Me.NameFilter_HideAllButton.Text
        Me.NameFilter_ShowAllButton.Text = Startup.GetLocalizedString("ButtonItemShowAll")
        Me.NameFilter_ShowAllButton.Tooltip = Me.NameFilter_ShowAllButton.Text

        ' Tab 1: Applications, Application list
        Me.ExplorerBarGroupItemAppFilter.Text = Startup.GetLocalizedString("ExplorerBarGroupItemAppFilter")
        Me.AppFilter_HideButton.Text = Startup.GetLocalizedString("ButtonItemAppListHide")
        Me.AppFilter_HideButton.Tooltip = Me.AppFilter_HideButton.Text
        Me.AppFilter_ShowButton.Text = Startup.GetLocalizedString("ButtonItemAppListShow")
        Me.AppFilter_ShowButton.Tooltip = Me.AppFilter_ShowButton.Text
        Me.AppFilter_HideAllButton.Text = Startup.GetLocalizedString("ButtonItemHideAll")
        Me.AppFilter_HideAllButton.Tooltip = Me.AppFilter_HideAllButton.Text
        Me.AppFilter_ShowAllButton.Text = Startup.GetLocalizedString("ButtonItemShowAll")
        Me.AppFilter_ShowAllButton.Tooltip = Me.AppFilter_ShowAllButton.Text

        ' Tab 2: Block filter, Nesting

        Me.ExplorerBarGroupItemNestingFilter.Text = Startup.GetLocalizedString("ExplorerBarGroupItemNestingFilter")
        Me.DepthFilter_ApplyButton.Text = Startup.GetLocalizedString("ButtonItemDepthApply")
        Me.DepthFilter_ApplyButton.Tooltip = Me.DepthFilter_ApplyButton.Text
        Me.DepthFilter_ShowAllButton.Text = Startup.GetLocalizedString("ButtonItemDepthShowAll")
        Me.DepthFilter_ShowAllButton.Tooltip = Me.DepthFilter_ShowAllButton.Text

        ' tab 2: filter block dep graph, Relations
        Me.ExplorerBarGroupItemRelations.Text = Startup.GetLocalizedString("ExplorerBarGroupItemRelations")
        Me.Relations_ApplyButton.Text = Startup.GetLocalizedString("btnRelationsApply")
        Me.Relations_ApplyButton.Tooltip = Me.Relations_ApplyButton.Text


        ' Tab 3: Block filter
        Me.ExplorerBarGroupItemBlockFilter.Text = Startup.GetLocalizedString("ExplorerBarGroupItemBlockFilter")
        Me.BlockFilter_BlocksTabItem.Text = Startup.GetLocalizedString("ExplorerBarGroupItemBlocks")
        Me.BlockFilter_Blocks_HideAllButton.Text = Startup.GetLocalizedString("ButtonItemHideAll")
        Me.BlockFilter_Blocks_HideAllButton.ToolTipText = Me.BlockFilter_Blocks_HideAllButton.Text
        Me.BlockFilter_Blocks_ShowAllButton.Text = Startup.GetLocalizedString("ButtonItemShowAll")
        Me.BlockFilter_Blocks_ShowAllButton.ToolTipText = Me.BlockFilter_Blocks_ShowAllButton.Text
        Me.BlockFilter_Blocks_AdvSearchButton.Text = Startup.GetLocalizedString("AdvancedSearch")
        Me.BlockFilter_Blocks_AdvSearchButton.ToolTipText = Me.BlockFilter_Blocks_AdvSearchButton.Text
        Me.BlockFilter_Blocks_HideHighlightedButton.Text = Startup.GetLocalizedString("ButtonItemHideHilighted")
        Me.BlockFilter_Blocks_HideHighlightedButton.ToolTipText = Me.BlockFilter_Blocks_HideHighlightedButton.Text
        Me.BlockFilter_Blocks_ShowHighlightedButton.Text = Startup.GetLocalizedString("ButtonItemShowHilighted")
        Me.BlockFilter_Blocks_ShowHighlightedButton.ToolTipText = Me.BlockFilter_Blocks_ShowHighlightedButton.Text
        Me.BlockFilter_Blocks_InvertVisibleButton.Text = Startup.GetLocalizedString("InvertVisible")
        Me.BlockFilter_Blocks_InvertVisibleButton.ToolTipText = Me.BlockFilter_Blocks_InvertVisibleButton.Text
        Me.BlockFilter_CircularTabItem.Text = Startup.GetLocalizedString("ExplorerBarGroupCircularRelations")
        Me.BlockFilter_Circle_HideHighlightedButton.Text = Startup.GetLocalizedString("ButtonItemHideHilighted")
        Me.BlockFilter_Circle_HideHighlightedButton.ToolTipText = Me.BlockFilter_Circle_HideHighlightedButton.Text
        Me.BlockFilter_Circle_ShowHighlightedButton.Text = Startup.GetLocalizedString("ButtonItemShowHilighted")
        Me.BlockFilter_Circle_ShowHighlightedButton.ToolTipText = Me.BlockFilter_Circle_ShowHighlightedButton.Text
        Me.BlockFilter_Circle_ShowAllButton.Text = Startup.GetLocalizedString("ButtonItemShowAll")
        Me.BlockFilter_Circle_ShowAllButton.ToolTipText = Me.BlockFilter_Circle_ShowAllButton.Text
        Me.BlockFilter_Circle_HideAllButton.Text = Startup.GetLocalizedString("ButtonItemHideAll")
        Me.BlockFilter_Circle_HideAllButton.ToolTipText = Me.BlockFilter_Circle_HideAllButton.Text

        ' Block Filter for Associated Design
        Me.BlockFilter_AssociatedTabItem.Text = Startup.GetLocalizedString("KDMFilterGroup")
        Me.BlockFilter_Associated_DepthLabel.Text = Startup.GetLocalizedString("KDMFilterDepth")
        Me.BlockFilter_Associated_DepthApplyButton.Tooltip = Startup.GetLocalizedString("KDMFilterApply")
        Me.BlockFilter_Associated_SelectAllCheckBox.Text = Startup.GetLocalizedString("KDMFilterCheckAll")

    End Sub

    ''' <summary>
    ''' Keeps the tab control filling the remaining space whenever the bar changes size.
    ''' </summary>
    Private Sub ExplorerBarMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExplorerBarMain.Resize
        ResizeBlocksControl()
    End Sub

End Class
