' Shows a list of requirement nodes and, for the selected one, draws a design map rooted at that
' node in the ObteNix1 graph control, with a WPF block filter pane and a property pane beside it.
' Selecting a list item runs SetCurrentNode to find the node and ShowRequirement to build, filter
' and display its map. Graph events and block filter events then keep hidden blocks, selection,
' highlighting and the property page in step with each other. Project and RequirementNodes are
' meant to be set before the form loads, and CurrentRequirement only takes effect in Load, where
' it preselects a list item.
Imports ObteNix
Imports DranoTo
Imports DevComponents.DotNetBar
Imports System.Windows.Forms.Integration
Imports DmWpfControls

Partial Friend Class frmDesignView 
    Inherits System.Windows.Forms.Form
    Private m_addinDoc As KNAddinShared.KNAddinDocument = Nothing

    Private analysis As New DranoTo.KNAnalysis
    ''' <summary>
    ''' All nodes passed to RequirementNodes, kept so SetCurrentNode can map a selected list label
    ''' back to its node; entries may be Nothing.
    ''' </summary>
    Private m_nodes As System.Collections.ArrayList
    ''' <summary>
    ''' Node whose map is shown; only SetCurrentNode assigns it, and it is not cleared when no label
    ''' matches.
    ''' </summary>
    Private m_currentNode As DranoTo.KNNode
    Private m_project As DranoTo.KNProject
    ''' <summary>
    ''' True after SetCurrentNode when a current node exists.
    ''' </summary>
    Private m_nodesSet As Boolean
    ''' <summary>
    ''' Label to preselect in Load; an empty string means no preselection.
    ''' </summary>
    Private m_defaultReference As String = ""
    Private m_filter As DranoTo.KNCustomziedFilter
    ''' <summary>
    ''' The linker is looked up once, on the first selection change; the Loaded flag stops a lookup
    ''' that returned Nothing from being repeated.
    ''' </summary>
    Private m_ustnLinker As DranoTo.ApplicationLinker = Nothing
    Private m_ustnLinkerLoaded As Boolean = False
    ''' <summary>
    ''' Shared system object used for the repository, block filter initialization and node watching.
    ''' </summary>
    Private m_sys As New DranoTo.KNSystem

    Sub New(ByVal addinDoc As KNAddinDocument)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' ObteNix1, blockFilter1 and the property page are created only in Initialize, not in
        ' InitializeComponent, so this call must come before any code that uses them.
        Initialize()

        ' add navigator initialization code
        btnZoomIn.Enabled = False
        ' Navigation buttons stay off until a requirement is shown; the selection handler then
        ' enables the zoom buttons and setNodeDisplayList the orientation buttons, both according
        ' to ManualEdit.
        btnZoomOut.Enabled = False
        btnBirdView.Enabled = True
        btnFitInWindow.Enabled = False
        btnActualSize.Enabled = False
        btnLeft.Enabled = False
        btnRight.Enabled = False
        btnUp.Enabled = False
        btnDown.Enabled = False
        m_addinDoc = addinDoc

        ' localize
        btnZoomIn.Tooltip = PublicVars.GetLocalizedString("strZoomIn")
        btnZoomOut.Tooltip = PublicVars.GetLocalizedString("strZoomOut")
        btnFitInWindow.Tooltip = PublicVars.GetLocalizedString("strFitinWindow")
        btnActualSize.Tooltip = PublicVars.GetLocalizedString("strActualSize")
        btnBirdView.Tooltip = PublicVars.GetLocalizedString("strBirdView")
        btnLeft.Tooltip = PublicVars.GetLocalizedString("strDisplayRootatLeft")
        btnRight.Tooltip = PublicVars.GetLocalizedString("strDisplayRootatRight")
        btnUp.Tooltip = PublicVars.GetLocalizedString("strDisplayRootatTop")
        btnDown.Tooltip = PublicVars.GetLocalizedString("strDisplayRootatBottom")
        btnRefresh.Tooltip = PublicVars.GetLocalizedString("strRefresh")
        cmdClose.Text = PublicVars.GetLocalizedString("strClose")
        ColumnHeader1.Text = PublicVars.GetLocalizedString("strRequirement")
        mnuRename.Text = PublicVars.GetLocalizedString("strRename")
        Label1.Text = PublicVars.GetLocalizedString("strBlocks")
        mnuRequirement.Text = PublicVars.GetLocalizedString("strRequirement")
        ButtonItem1.Text = PublicVars.GetLocalizedString("strRename")
        Bar2.Text = PublicVars.GetLocalizedString("strProperties")
        DockContainerItem2.Text = PublicVars.GetLocalizedString("strProperties")
        DockContainerItem3.Text = PublicVars.GetLocalizedString("strBlockFilter")
        btnZoomIn.Text = PublicVars.GetLocalizedString("strZoomIn")
        btnZoomOut.Text = PublicVars.GetLocalizedString("strZoomOut")
        btnFitInWindow.Text = PublicVars.GetLocalizedString("strFitInWindow")
        btnActualSize.Text = PublicVars.GetLocalizedString("strActualSize")
        btnBirdView.Text = PublicVars.GetLocalizedString("strBirdView")
        btnLeft.Text = PublicVars.GetLocalizedString("strLeft")
        btnRight.Text = PublicVars.GetLocalizedString("strRight")
        btnUp.Text = PublicVars.GetLocalizedString("strUp")
        btnDown.Text = PublicVars.GetLocalizedString("strDown")
        btnRefresh.Text = PublicVars.GetLocalizedString("strRefresh")
        dockContainerItem4.Text = PublicVars.GetLocalizedString("strBlockFilter")

        Me.Text = PublicVars.GetLocalizedString("strNavigatorTitle")
    End Sub

    ''' <summary>
    ''' Resets the block filter's KDM filter info before handing it the project; ShowRequirement
    ''' later reads m_project for the knowledge store ID and the system map ID.
    ''' </summary>
    Public WriteOnly Property Project() As KNProject
        Set(ByVal Value As KNProject)
            m_project = Value
            blockFilter1.SetKDMFilterInfo(1, Nothing)
            blockFilter1.Project = m_project
        End Set
    End Property
    ''' <summary>
    ''' Lists the ShortText of each node that is not Nothing and has a LegacyObject, yet stores the
    ''' whole list, skipped entries included, in m_nodes.
    ''' </summary>
    Public WriteOnly Property RequirementNodes() As System.Collections.ArrayList
        Set(ByVal Value As System.Collections.ArrayList)
            Dim rmnode As DranoTo.KNNode

            lstRequirement.Items.Clear()
            For Each rmnode In Value
                If Not (rmnode Is Nothing) Then
                    If Not (rmnode.LegacyObject Is Nothing) Then
                        ' The item text and SubItems(0) are the same text, so both end up holding
                        ' ShortText.
                        With lstRequirement.Items.Add(FormatString(rmnode.ShortText))
                            .SubItems(0).Text = rmnode.ShortText
                        End With
                    End If
                End If
            Next
            m_nodes = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stores the label; Load uses it, so setting it after the form has loaded has no effect.
    ''' </summary>
    Public WriteOnly Property CurrentRequirement() As String
        Set(ByVal Value As String)
            m_defaultReference = Value
        End Set
    End Property
    ''' <summary>
    ''' Prompts for a new name; when the trimmed input is non-empty and differs from ShortText,
    ''' clones the node under the untrimmed name, registers it as a new version, commits the node
    ''' through the cache and replaces the selected list item. Example: current "A" and input " A "
    ''' trims to "A", so nothing changes; a cancelled prompt returns "" and is ignored too.
    ''' </summary>
    Private Sub RenameRequirement()
        Dim Name As String

        If Not (m_currentNode Is Nothing) Then
            Name = InputBox(PublicVars.GetLocalizedString("strInputNewName"), DranoTo.KNSystem.ProductLongTitle, m_currentNode.ShortText)
            If Name.Trim <> m_currentNode.ShortText And Name.Trim <> "" Then

                'create a new version
                Dim newVersion As KNNode
                newVersion = m_currentNode.Clone
                newVersion.ShortText = Name
                m_currentNode.CreateNewVersion(newVersion, Nothing, New ArrayList)

                Dim system As New DranoTo.KNSystem
                Dim knCache As DranoTo.KNNodeCache
                knCache = system.GetNodeCache()

                knCache.CommitNode(m_currentNode.ID())


                ' Removing the selected item raises SelectedIndexChanged with nothing selected;
                ' SetCurrentNode then fails on SelectedItems(0) and its catch swallows it.
                If lstRequirement.SelectedItems.Count > 0 Then lstRequirement.SelectedItems(0).Remove()
                ' The new item goes to the end of the list, and selecting it raises
                ' SelectedIndexChanged again.
                lstRequirement.Items.Add(Name).Selected = True
                lstRequirement.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Compares each node's formatted ShortText with the first selected item's text; the last match
    ''' wins, and with no match the previous node stays current.
    ''' </summary>
    Private Sub SetCurrentNode()
        Dim rmnode As KNNode
        Dim name As String

        m_nodesSet = False
        ' Any exception, such as an empty selection, is swallowed and leaves m_currentNode
        ' unchanged.
        Try
            For Each rmnode In m_nodes
                If rmnode Is Nothing Then Continue For
                name = FormatString(rmnode.ShortText)
                If name = lstRequirement.SelectedItems(0).SubItems.Item(0).Text Then
                    m_currentNode = rmnode
                End If
            Next rmnode
        Catch ex As Exception

        End Try
        If Not (m_currentNode Is Nothing) Then
            m_nodesSet = True
        End If
    End Sub
    Private Sub ShowRequirement()
        Dim designmap As KNDesignMap
        Dim designmapnode As KNDesignMapNode
        Dim nodes As New KNDesignMapNodes
        Dim Sys As New KNSystem
        Dim prevDisp As ObteNix.KNCustomizedDisplaySetting

        If Not (m_currentNode Is Nothing) Then
            ObteNix1.ClearGraph()
            KnNodePropertyPage1.DesignMapNode = Nothing

            designmap = New KNDesignMap
            designmap.Nodes = nodes
            ' The map starts with just the current node at its latest revision.
            designmapnode = New KNDesignMapNode(m_currentNode.ID, m_currentNode.LatestRevision)
            nodes.Add(designmapnode)
            designmap.CurrentNode = designmapnode
            ' Without a project the map gets no knowledge store ID.
            If Not m_project Is Nothing Then designmap.KnowledgeStoreID = m_project.ID
            ' filter the display according to the deth defined in the filterTab
            If blockFilter1.KDMDepth > 0 Then
                Dim filter As KNCustomziedFilter
                Dim filterDesign As KNDesignMapFilter
                Dim maps As ArrayList

                Sys.GetFilters()
                filter = New KNCustomziedFilter("Default")
                filter.SetDirection(KNDesignMapFilter.enumFDirection.TO_AND_FROM_ROOT2)
                filterDesign = New KNDesignMapFilter()
                filterDesign.Depth = blockFilter1.KDMDepth
                maps = blockFilter1.KDMFilter
                ' The project's system map is added to the map IDs the filter searches.
                If m_project IsNot Nothing Then maps.Add(m_project.GetSystemMapID)
                filterDesign.Maps = maps
                designmap = filter.FilterWithMaps(designmap, filterDesign, True, Nothing)
                ' If filtering leaves no nodes, the single-node collection is restored so the
                ' requirement itself still appears.
                If designmap.Nodes.Count = 0 Then
                    designmap.Nodes = nodes
                End If
            End If

            designmap.IsBrowserMap = True
            ' The display setting is captured before the map is assigned; if loading the map
            ' changes the default block display, compared by Name, the earlier one is reapplied
            ' with its view's ManualEdit flag.
            prevDisp = ObteNix1.Settings.DefBlockDisplayInfo
            ' The control is hidden while the map is loaded and laid out and is shown again after
            ' Show.
            ObteNix1.Visible = False
            ObteNix1.DesignMap = designmap
            blockFilter1.Initialize(ObteNix1.DesignMap, m_sys)
            ObteNix1.GraphMode = ObteNix.EnumGraphMode.NavigateMode
            ' Registers the shown nodes for watching in the node cache; Activated repeats this
            ' when the form regains focus.
            Sys.GetNodeCache().SetNodeWatch(designmap.Nodes)
            If ObteNix1.Settings.DefBlockDisplayInfo.Name <> prevDisp.Name Then
                Dim nextDispInfo As KNDesignMapView
                Dim manualEdit As Boolean = False
                nextDispInfo = ObteNix1.GetView(prevDisp.Name)
                If Not nextDispInfo Is Nothing Then manualEdit = nextDispInfo.ManualEdit
                ObteNix1.ChangeDisplaySetting(prevDisp, manualEdit)
            End If
            ObteNix1.Show(False, False)
            ObteNix1.Visible = True
            setNodeDisplayList()

            ' The root requirement starts selected, which raises SelectionChange and fills the
            ' property page.
            ObteNix1.Selection.SetSelection(m_currentNode.ID)

        End If
    End Sub
    ''' <summary>
    ''' Refreshes the property page from the current graph selection whenever its host is shown or
    ''' hidden.
    ''' </summary>
    Private Sub OnPropertypaneVisibleChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles PropertyPanelHost.VisibleChanged
        SetPropertyPaneNode(ObteNix1.Selection)
    End Sub
    Private Sub cmdClose_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmDesignView_Shown(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Shown
        ' Resets the block filter when the form is first shown, keeping the map already on display.
        blockFilter1.SetDisplayMode(BlockFilterTabControl.DisplayMode.ReportCenter)
        blockFilter1.SetKDMFilterInfo(1, Nothing)
        blockFilter1.AppList = Nothing
        blockFilter1.Initialize(ObteNix1.DesignMap, m_sys)

    End Sub
    Private Sub frmDesignView_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        ' Opens the block filter tab, turns the grid off, sorts the list and preselects the
        ' default requirement.
        m_sys.Repository.RegisterRepositorySpecTypes()
        Bar2.SelectedDockContainerItem = DockContainerItem3
        Bar2.Visible = True
        Bar2.AutoHide = False
        ObteNix1.ShowGrid = False
        ' Setting the sorter sorts the items already added by RequirementNodes using CompareLable.
        lstRequirement.ListViewItemSorter = New CompareLable

        ' Every item whose text matches is selected, and each selection raises
        ' SelectedIndexChanged, which shows the map.
        If m_defaultReference <> "" Then
            For Each item As ListViewItem In lstRequirement.Items
                If item.SubItems.Item(0).Text = FormatString(m_defaultReference) Then
                    item.Selected = True
                End If
            Next
        End If

    End Sub
    Private Sub lstRequirement_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        SetCurrentNode()
        ShowRequirement()

    End Sub
    ''' <summary>
    ''' Returns the text unchanged, so list labels and node ShortText are compared exactly as
    ''' stored.
    ''' </summary>
    Private Function FormatString(ByRef in_str As String) As String
        Return in_str
    End Function
    ''' <summary>
    ''' Toolbar and menu clicks are routed by item Name; names without a Case are ignored.
    ''' </summary>
    Private Sub DotNetBarManager1_ItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DotNetBarManager1.ItemClick
        Select Case CType(sender, BaseItem).Name
            Case "btnRefresh"
                ShowRequirement()
            Case "btnZoomIn"
                ObteNix1.Zoom(True)
            Case "btnZoomOut"
                ObteNix1.Zoom(False)
            Case "btnBirdView"
                ObteNix1.ToggleBirdView()
            Case "btnActualSize"
                ' btnActualSize passes a ratio of 1.0 and btnFitInWindow 0.0 to the same Zoom
                ' overload.
                ObteNix1.Zoom(1.0!, False, False)
            Case "btnFitInWindow"
                ObteNix1.Zoom(0.0!, False, False)
            Case "btnLeft"
                ' Root at left uses the Up orientation value and root at right the Down value.
                ObteNix1.Orientation = DranoTo.KNDesignMapView.enumOrientation.Up
            Case "btnRight"
                ObteNix1.Orientation = DranoTo.KNDesignMapView.enumOrientation.Down
            Case "btnUp"

                ' Root at top and bottom are set through the Left and Right orientation
                ' values.
                ObteNix1.Orientation = DranoTo.KNDesignMapView.enumOrientation.Left
            Case "btnDown"

                ObteNix1.Orientation = DranoTo.KNDesignMapView.enumOrientation.Right
            Case "mnuRequirementRename"
                RenameRequirement()
        End Select
    End Sub
    ''' <summary>
    ''' When a pop-up is forced, the property tab is brought forward first; the page is only filled
    ''' while it is visible.
    ''' </summary>
    Private Sub ObteNix1_ShowPropertyPage(ByVal in_DesignNode As DranoTo.KNDesignMapNode, ByVal In_ReadOnlyMode As Boolean, ByVal in_ForcePopUp As Boolean) Handles ObteNix1.ShowPropertyPage

        If in_ForcePopUp Then
            Bar2.SelectedDockContainerItem = DockContainerItem2
            Bar2.Visible = True
            Bar2.AutoHide = False
        End If
        If KnNodePropertyPage1.Visible Then
            KnNodePropertyPage1.DesignMapNode = in_DesignNode
        End If

    End Sub
    ''' <summary>
    ''' Loads a map opened from inside the graph; a named view is kept only when it is manually
    ''' edited, otherwise the default layout is used.
    ''' </summary>
    Private Sub ObteNix1_OpenView(ByVal in_designMap As DranoTo.KNDesignMap, ByVal in_currentNodeId As String, ByVal in_Mode As ObteNix.EnumGraphMode, ByVal view As DranoTo.KNDesignMapView, ByVal orientation As DranoTo.KNDesignMapView.enumOrientation) Handles ObteNix1.OpenTestView
        ObteNix1.DesignMap = in_designMap
        ObteNix1.GraphMode = in_Mode
        If Not (view Is Nothing) AndAlso view.ManualEdit Then
            ObteNix1.View = view.Name
        Else
            ObteNix1.View = Nothing
        End If

        ' The filter and the orientation buttons are refreshed for the newly loaded map.
        blockFilter1.Initialize(ObteNix1.DesignMap, m_sys)
        setNodeDisplayList()

    End Sub
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub ObteNix1_Modechange(ByVal in_oldMode As ObteNix.EnumGraphMode, ByVal in_newMode As ObteNix.EnumGraphMode, ByVal in_argument As Object) Handles ObteNix1.Modechange

    End Sub
    ''' <summary>
    ''' Redraws only when the selection resolves to a different node, so reselecting the same label
    ''' or a failed match leaves the map as is.
    ''' </summary>
    Private Sub lstRequirement_SelectedIndexChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstRequirement.SelectedIndexChanged
        Dim pNode As KNNode = m_currentNode

        SetCurrentNode()
        If pNode IsNot m_currentNode Then
            ShowRequirement()
            ' Zoom buttons are disabled while the shown view is manually edited.
            btnZoomIn.Enabled = Not ObteNix1.ManualEdit
            btnZoomOut.Enabled = Not ObteNix1.ManualEdit
            btnFitInWindow.Enabled = Not ObteNix1.ManualEdit
            btnActualSize.Enabled = Not ObteNix1.ManualEdit
        End If
    End Sub

    Private Sub PanelRequirement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelRequirement.Click

    End Sub

    Private Sub mnuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRename.Click
        RenameRequirement()
    End Sub
    ''' <summary>
    ''' Enables the orientation buttons only when the view is not manually edited.
    ''' </summary>
    Private Sub setNodeDisplayList()
        Dim dispSetting As New KNCustomizedDisplaySettings
        ' The static flag makes any re-entrant call return at once and is cleared when the outer
        ' call ends.
        Static Executing As Boolean = False ' check for recursive call

        If Executing Then Exit Sub
        Executing = True

        btnLeft.Enabled = Not ObteNix1.ManualEdit
        btnRight.Enabled = Not ObteNix1.ManualEdit
        btnUp.Enabled = Not ObteNix1.ManualEdit
        btnDown.Enabled = Not ObteNix1.ManualEdit

        setNodeDisplayList()

        Executing = False
    End Sub

    Private Sub SetCurrentView()
        setNodeDisplayList()

    End Sub

    ''' <summary>
    ''' Re-registers the shown nodes for watching each time the form is activated, once a map
    ''' exists.
    ''' </summary>
    Private Sub frmDesignView_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        If ObteNix1 IsNot Nothing AndAlso ObteNix1.DesignMap IsNot Nothing Then
            m_sys.GetNodeCache().SetNodeWatch(ObteNix1.DesignMap.Nodes)
        End If
    End Sub
    ''' <summary>
    ''' With no current node ShowRequirement does nothing, and only the orientation button state is
    ''' refreshed.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ShowRequirement()
        setNodeDisplayList()
    End Sub

    Private Sub OnPropertyTabVisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub OnBlockFilterHideBlocks(ByVal sender As Object, ByVal e As DmWpfControls.HideBlocksEventArgs) Handles blockFilter1.HideBlocks
        ' The flag from the event decides whether existing hidden blocks are cleared before the
        ' given IDs are hidden.
        ObteNix1.EnforceHiddenBlocks(e.needClearHidden) = e.blockIds

    End Sub
    ''' <summary>
    ''' Removes the given IDs from the hidden set and writes the rest back. Example: hidden {A, B,
    ''' C} and shown {B} gives hidden {A, C}; an empty ID list leaves the new set empty, so every
    ''' hidden block is shown.
    ''' </summary>
    Private Sub OnBlockFilterShowBlocks(ByVal sender As Object, ByVal e As DmWpfControls.ShowBlocksEventArgs) Handles blockFilter1.ShowBlocks
        Dim selSet As New SortedList
        Dim newHiddenNodes As New ArrayList
        Dim currHiddenNodes As ArrayList
        Dim ix As Integer

        currHiddenNodes = ObteNix1.EnforceHiddenBlocks(False)
        For ix = 0 To e.blockIds.Count - 1
            ' The SortedList acts as a set; assigning through Item instead of Add lets duplicate
            ' IDs pass without error.
            selSet.Item(e.blockIds.Item(ix)) = Nothing
        Next

        If e.blockIds.Count <> 0 Then
            For ix = 0 To currHiddenNodes.Count - 1
                If Not selSet.ContainsKey(currHiddenNodes.Item(ix)) Then
                    newHiddenNodes.Add(currHiddenNodes.Item(ix))
                End If
            Next
        End If
        ObteNix1.EnforceHiddenBlocks(True) = newHiddenNodes

    End Sub
    ''' <summary>
    ''' Selects the filter's blocks in the graph, first clearing the selection when the event asks
    ''' for it.
    ''' </summary>
    Private Sub OnBlockFilterSelChanged(ByVal sender As Object, ByVal e As DmWpfControls.SelectBlocksEventArgs) Handles blockFilter1.SelectBlocks
        Dim currentSelection As KNGSelection

        currentSelection = ObteNix1.Selection
        If Not currentSelection Is Nothing Then
            If e.needClearSelection Then currentSelection.SelectNone()
            currentSelection.SetSelection(e.blockIds, False, e.selectOnlyCircular)
        End If
    End Sub
    ''' <summary>
    ''' Pushes hidden-block changes made in the graph back into the filter pane.
    ''' </summary>
    Private Sub OnGraphHiddenBlocksChange(ByVal blocks As ArrayList) Handles ObteNix1.HiddenBlocksChange
        blockFilter1.SetHiddenNodes(blocks, True)
    End Sub
    ''' <summary>
    ''' Shows a node in the property page only when the page is visible and the current object is a
    ''' graph node; otherwise the page is cleared.
    ''' </summary>
    Private Sub SetPropertyPaneNode(ByVal in_currrentSelection As ObteNix.KNGSelection)
        Dim selNode As KNDesignMapNode = Nothing

        If in_currrentSelection Is Nothing Then
            KnNodePropertyPage1.DesignMapNode = Nothing
            Exit Sub
        End If
        If KnNodePropertyPage1.Visible AndAlso Not in_currrentSelection.CurrentObject Is Nothing AndAlso TypeOf in_currrentSelection.CurrentObject Is ObteNix.KNGNode Then
            selNode = CType(in_currrentSelection.CurrentObject, ObteNix.KNGNode).DesignMapNode
        End If
        KnNodePropertyPage1.DesignMapNode = selNode

    End Sub
    ''' <summary>
    ''' Updates the property page, sends the highlighted nodes to the block filter, then asks the
    ''' UstnLinker, if one exists, to highlight the legacy objects of selected design map nodes
    ''' whose legacy type matches the linker's name.
    ''' </summary>
    Private Sub OnGraphSelChange(ByVal in_currrentSelection As ObteNix.KNGSelection) Handles ObteNix1.SelectionChange
        Dim hilightedNodes As System.Collections.SortedList
        Dim selectedItems() As DranoTo.KNLegacyObject
        Dim paItems As System.Collections.ArrayList
        Dim linkers As DranoTo.ApplicationLinkers

        If in_currrentSelection Is Nothing Then
            KnNodePropertyPage1.DesignMapNode = Nothing
            Exit Sub
        Else
            SetPropertyPaneNode(in_currrentSelection)
        End If

        hilightedNodes = ObteNix1.Selection.HighlightedNodes()
        blockFilter1.SetHighlightedNodes(hilightedNodes, True)

        If Not m_ustnLinkerLoaded Then
            linkers = New DranoTo.ApplicationLinkers
            m_ustnLinker = linkers.GetApplicationLinkerByName("UstnLinker")
            m_ustnLinkerLoaded = True
        End If
        If Not m_ustnLinker Is Nothing Then
            Dim idx As Integer
            selectedItems = Nothing
            ' Starts as an empty array.
            ReDim selectedItems(-1)
            paItems = ObteNix1.Selection.Items
            If Not paItems Is Nothing Then
                ' map selected entries back to objects

                If Not (ObteNix1.DesignMap Is Nothing) Then
                    ' The array is sized from the highlighted count and trimmed below to the
                    ' matched count; with no matches idx stays 0 and ReDim Preserve(-1) leaves it
                    ' empty.
                    ReDim selectedItems(hilightedNodes.Count - 1)
                    idx = 0
                    Dim iterator As Object
                    For Each iterator In paItems
                        Dim obj As Object = iterator
                        If TypeOf obj Is DranoTo.KNDesignMapNode Then
                            Dim dmNode As DranoTo.KNDesignMapNode = CType(obj, DranoTo.KNDesignMapNode)
                            If Not (dmNode Is Nothing) _
                            AndAlso Not (dmNode.LegacyObject Is Nothing) _
                            AndAlso dmNode.LegacyObject.LegacyObjectType.Name = m_ustnLinker.GetLinkerName() Then
                                selectedItems(idx) = dmNode.LegacyObject
                                idx += 1
                            End If
                        End If
                    Next iterator
                    ReDim Preserve selectedItems(idx - 1)
                    m_ustnLinker.HighlightObjects(selectedItems)
                End If
            End If
        End If
    End Sub
    Private Sub OnToggleBirdView(ByVal birdViewShown As Boolean) Handles ObteNix1.BirdViewToggled
        btnBirdView.Checked = birdViewShown
    End Sub
    ''' <summary>
    ''' Opens another design map through the repository, passing the node ID to select.
    ''' </summary>
    Private Sub ObteNix1_OnOpenDMX(ByVal in_designMapId As String, ByVal in_selNodeId As String) Handles ObteNix1.Open
        Dim sys As DranoTo.KNSystem
        sys = New DranoTo.KNSystem
        sys.Repository.OpenDesignMapByMoniker(in_designMapId, in_selNodeId)
    End Sub
    ''' <summary>
    ''' Creates the graph control, block filter and property page in code, hosts the two WPF
    ''' controls in ElementHost controls and adds everything to panels built by InitializeComponent,
    ''' so that call must run first.
    ''' </summary>
    Private Sub Initialize()
        Me.ObteNix1 = New ObteNix.ObteNix
        Dim settings1 As New ObteNix.KNSettings
        Me.ObteNix1.AllowGroup = True
        Me.ObteNix1.AllowLabelEdit = False
        Me.ObteNix1.AllowTest = True
        Me.ObteNix1.AutoHighlightSelection = True
        Me.ObteNix1.Closure = Nothing
        Me.ObteNix1.CompactMode = False
        Me.ObteNix1.DesignMap = Nothing
        Me.ObteNix1.DesignMapChanged = False
        Me.ObteNix1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ObteNix1.Filter = Nothing
        Me.ObteNix1.GraphMode = ObteNix.EnumGraphMode.NavigateMode
        Me.ObteNix1.GroupLayOut = False
        Me.ObteNix1.IsFreeStyle = False
        Me.ObteNix1.IsReadOnly = False
        Me.ObteNix1.Location = New System.Drawing.Point(0, 0)
        Me.ObteNix1.ManualEdit = False
        Me.ObteNix1.MaximumZoomRatio = 5.0!
        Me.ObteNix1.Name = "ObteNix1"
        Me.ObteNix1.Orientation = DranoTo.KNDesignMapView.enumOrientation.Up
        Me.ObteNix1.OwnerDraw = False
        Me.ObteNix1.SelectMode = ObteNix.EnumSelectMode.None
        Me.ObteNix1.Settings = settings1
        Me.ObteNix1.ShowBirdView = False
        Me.ObteNix1.ShowLinkText = True
        Me.ObteNix1.ShowScrollBar = True
        Me.ObteNix1.ShowToolTip = True
        Me.ObteNix1.Size = New System.Drawing.Size(438, 573)
        Me.ObteNix1.TabIndex = 26
        Me.ObteNix1.View = ""
        Me.ObteNix1.ZoomRatio = 1.25!
        Me.ObteNix1.UseLinkerMenuForBlocks = False
        '
        'blockFilter1
        '
        Me.blockFilter1 = New DmWpfControls.BlockFilterTabControl
        Me.blockFilter1.Name = "blockFilter1"
        Me.blockFilter1.Project = Nothing
        Me.BlockFilterPanelHost = New System.Windows.Forms.Integration.ElementHost
        Me.BlockFilterPanelHost.Child = Me.blockFilter1
        Me.BlockFilterPanelHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilterPanelHost.Location = New System.Drawing.Point(0, 0)
        Me.BlockFilterPanelHost.Size = New System.Drawing.Size(265, 522)
        Me.BlockFilterPanelHost.TabIndex = 1
        '
        'KnNodePropertyPage1
        '
        Me.KnNodePropertyPage1 = New DmWpfControls.PropertyTabControl
        Me.KnNodePropertyPage1.DesignMapNode = Nothing
        Me.KnNodePropertyPage1.Name = "KnNodePropertyPage1"
        Me.KnNodePropertyPage1.Width = 262.0R
        Me.KnNodePropertyPage1.Height = 522.0R
        Me.KnNodePropertyPage1.TabIndex = 29
        '
        'PropertyPanelHost
        '
        Me.PropertyPanelHost = New System.Windows.Forms.Integration.ElementHost
        Me.PropertyPanelHost.Child = Me.KnNodePropertyPage1
        Me.PropertyPanelHost.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'PanelEx1
        '
        Me.PanelEx1.Controls.Add(Me.ObteNix1)
        Me.PanelDockContainer2.Controls.Add(Me.BlockFilterPanelHost)
        Me.PanelDockContainer1.Controls.Add(Me.PropertyPanelHost)
    End Sub
    ''' <summary>
    ''' Sorts list labels by their leading token, before the first space or NUL, split on dots:
    ''' parts that are both numeric compare as integers, other parts as strings. Example: "1.9 A"
    ''' and "1.10 B" give [1, 9] and [1, 10]; 1 equals 1 and 9 is less than 10, so 1.9 sorts first.
    ''' </summary>
    Private Class CompareLable
        Inherits Object
        Implements System.Collections.IComparer

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xList() As String
            Dim yList() As String
            Dim xItem As String
            Dim yItem As String
            Dim Separators As Char() = New Char(1) {}

            Separators(0) = " "c
            Separators(1) = ChrW(0)
            xItem = CType(x, Windows.Forms.ListViewItem).Text.Split(Separators)(0)
            yItem = CType(y, Windows.Forms.ListViewItem).Text.Split(Separators)(0)

            ' The same array now splits on dots and NUL.
            Separators(0) = "."c
            xList = xItem.Split(Separators)
            yList = yItem.Split(Separators)

            Dim i As Integer = 0
            While i < xList.Length And i < yList.Length
                ' A numeric part is compared as a number only when both sides are numeric;
                ' otherwise they are compared as strings.
                If IsNumeric(xList(i)) And IsNumeric(yList(i)) Then
                    If CInt(xList(i)) = CInt(yList(i)) Then
                        i += 1
                        Continue While
                    End If
                    Return (CInt(xList(i)).CompareTo(CInt(yList(i))))

                Else
                    If xList(i) <> yList(i) Then
                        Return (xList(i).CompareTo(yList(i)))
                    End If
                End If
                i += 1
            End While
            ' When all shared parts are equal, as with "1.2" and "1.2.1", the full item texts
            ' decide the order.
            Return (CType(x, Windows.Forms.ListViewItem).Text.CompareTo(CType(y, Windows.Forms.ListViewItem).Text))
        End Function
    End Class

End Class
