' Hosts a tool panel with two item lists and a container tree: placeable node types, statuses, and
' a project's containers with their folders and stored nodes. Setting KNSystem fills the node-type
' and status lists and their icons. Setting Project or calling ShowContainer rebuilds the tree
' from the project's containers. Right-clicks open shared popup menus whose items raise
' PlaceBlock-style events carrying the selected item's Tag, so the host does the placing. Folder
' and container edits (add, rename, move, remove) go through the project, container or client
' objects, then update the tree or reload the node list.
Imports DevComponents.DotNetBar

Namespace Tool
Partial Public Class KNToolBox
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Longest text shown for an item in the container list; ShowNodeList passes it to
    ''' ShortDisplay, which cuts longer texts to 37 characters plus "...".
    ''' </summary>
    Private Const MAX_LISTITEM_LEN As Integer = 40

    ''' <summary>
    ''' Bar objects created in Load. Their Name values "General", "Status" and "Container" are
    ''' joined with "btn" to find the tool-box buttons, and GetView and CurrentView match them to
    ''' list views.
    ''' </summary>
    Private m_generalBar As KNBar
    Private m_cpmBar As KNBar
    Private m_statusBar As KNBar
    Private m_containerBar As KNBar

    ''' <summary>
    ''' Placing permissions stored by SetMenu and Project; EnableButtons reads the first two, and
    ''' the node-type popup reads CanPlaceComponent.
    ''' </summary>
    Private m_canPlaceLink As Boolean
    Private m_canPlaceInComponent As Boolean
    Private m_canPlaceComponent As Boolean

    ''' <summary>
    ''' Image lists built from the system's node types and statuses. The container list reuses the
    ''' two node-type lists, so item ImageIndex values are positions in the system's node-type or
    ''' status sequence.
    ''' </summary>
    Private m_imageNodeType As ImageList
    Private m_smallImageNodeType As ImageList
    Private m_imageStatus As ImageList

    Private m_system As KNSystem
    Private m_project As KNProject
    ''' <summary>
    ''' Top tree node whose Tag is Nothing; GetContainer stops climbing at it, and the path helpers
    ''' return an empty string for it.
    ''' </summary>
    Private containersRoot As TreeNode

    ''' <summary>
    ''' Each placing event carries the Tag of the selected item in the current list view, a
    ''' KNNodeType or a KNNode depending on the list; listeners do the placing.
    ''' </summary>
    Public Event PlaceBlock(ByVal barObject As Object)
    Public Event PlaceBlockAndLink(ByVal barObject As Object)
    Public Event PlaceBlockInComponent(ByVal barObject As Object)
    Public Event PlaceBlockAndLinkInComponent(ByVal barObject As Object)
    Public Event StatusSelected(ByVal status As KNStatus)


    ''' <summary>
    ''' Sets the localized captions of the bar buttons and of all popup menu items; the bars
    ''' themselves are only created in Load.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.ToolBox.TitlePanel.Text = GetLocalizedString("strContainer")
        Me.btnGeneral.Text = GetLocalizedString("strDesignBlock")
        Me.btnStatus.Text = GetLocalizedString("strStatus")
        Me.btnContainer.Text = GetLocalizedString("strContainer")

        mnuContainer.Text = GetLocalizedString("strContainer")
        mnuAddContainer.Text = GetLocalizedString("strAddContainerBrowse")
        mnuAddFolder.Text = GetLocalizedString("strAddFolder")
        mnuRename.Text = GetLocalizedString("strRename")
        mnuRefresh.Text = GetLocalizedString("strRefresh")

        mnuView.Text = GetLocalizedString("strView")
        mnuPlaceBlock.Text = GetLocalizedString("strPlace")
        mnuPlaceBlockAndLink.Text = GetLocalizedString("strLink")
        mnuPlaceBlockInComponent.Text = GetLocalizedString("strAddToGroup")
        mnuPlaceBlockAndLinkInComponent.Text = GetLocalizedString("strLinkDesignBlockInComponent")
        mnuMoveTo.Text = GetLocalizedString("strMoveTo")
        mnuRemoveFrom.Text = GetLocalizedString("strRemove")

        mnuCommonPractice.Text = GetLocalizedString("strCPM")
        mnuPlaceCommonPractice.Text = GetLocalizedString("strPlaceCommonPractice")

        mnuStatus.Text = GetLocalizedString("strStatus")
        mnuClickStatus.Text = GetLocalizedString("strSetStatus")

        mnuCPMFolder.Text = GetLocalizedString("strCPMFolder")
        mnuRefreshCPMFolder.Text = GetLocalizedString("strRefresh")     'not used
    End Sub

    Public Property GeneralBar() As KNBar
        Get
            Return Me.m_generalBar
        End Get
        Set(ByVal Value As KNBar)
            Me.m_generalBar = Value
        End Set
    End Property

    Public Property CPMBar() As KNBar
        Get
            Return Me.m_cpmBar
        End Get
        Set(ByVal Value As KNBar)
            Me.m_cpmBar = Value
        End Set
    End Property

    Public Property StatusBar() As KNBar
        Get
            Return Me.m_statusBar
        End Get
        Set(ByVal Value As KNBar)
            Me.m_statusBar = Value
        End Set
    End Property

    Public Property ContainerBar() As KNBar
        Get
            Return Me.m_containerBar
        End Get
        Set(ByVal Value As KNBar)
            Me.m_containerBar = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the three placing permissions and applies the first two to the view popup. The
    ''' link-in-component item is hidden here whatever the flags, though its Enabled state still
    ''' needs both flags True. For example, SetMenu(True, False) enables Place and Link but disables
    ''' both in-component items.
    ''' </summary>
    Public Sub SetMenu(ByVal in_canPlaceLink As Boolean, ByVal in_canPlaceInComponent As Boolean, Optional ByVal in_canPlaceComponent As Boolean = True)
        m_canPlaceLink = in_canPlaceLink
        m_canPlaceInComponent = in_canPlaceInComponent
        m_canPlaceComponent = in_canPlaceComponent

        mnuView.SubItems.Item("mnuPlaceBlockAndLink").Enabled = in_canPlaceLink
        mnuView.SubItems.Item("mnuPlaceBlockAndLinkInComponent").Visible = False
        'In the bar placeBlockAndLinkInComponent replace by placeBlockInComponent
        mnuView.SubItems.Item("mnuPlaceBlockAndLinkInComponent").Enabled = in_canPlaceLink And in_canPlaceInComponent
        mnuView.SubItems.Item("mnuPlaceBlockInComponent").Enabled = in_canPlaceInComponent
    End Sub

    Public ReadOnly Property CanPlaceLink() As Boolean
        Get
            Return m_canPlaceLink
        End Get
    End Property

    Public ReadOnly Property CanPlaceInComponent() As Boolean
        Get
            Return m_canPlaceInComponent
        End Get
    End Property

    Public ReadOnly Property CanPlaceComponent() As Boolean
        Get
            Return m_canPlaceComponent
        End Get
    End Property

    ''' <summary>
    ''' Every MouseDown handler calls this first, so only the popup opened afterwards stays visible.
    ''' </summary>
    Public Sub ClosePopupMenus()
        mnuView.ClosePopup()
        mnuStatus.ClosePopup()
        mnuContainer.ClosePopup()
    End Sub

    ''' <summary>
    ''' Brings the container bar forward and selects the tree node for the folder that holds
    ''' in_containerTreeNode. Nothing happens when in_containerTreeNode is Nothing.
    ''' </summary>
    Public Sub ShowContainer(ByVal in_containerTreeNode As KNContainerTreeNode, ByVal in_refProject As KNProject)
        Dim containerRoot As TreeNode

        'Synchronize Container Tree nodes with containerNode
        If Not in_containerTreeNode Is Nothing Then
            ' The tree is rebuilt when no project is loaded, or when a project with a different ID
            ' is given; a Nothing in_refProject leaves an existing project in place.
            If (m_project Is Nothing) OrElse (Not (in_refProject Is Nothing) AndAlso (m_project.ID <> in_refProject.ID)) Then
                m_project = in_refProject
                Call SetupContainer()
            End If
            Me.SelectedBar = ContainerBar
            containerRoot = Nothing
            ' The search starts at each container node under containersRoot, not at containersRoot
            ' itself, because FindTreeNode reads the Tag of the node it is given and the root's
            ' Tag is Nothing. Selecting the result raises AfterSelect, which fills lstContainer;
            ' when no match is found the selection is cleared.
            If trvContainer.Nodes.Count > 0 Then
                For Each aNode As TreeNode In trvContainer.Nodes(0).Nodes
                    containerRoot = FindTreeNode(in_containerTreeNode.ParentID, aNode)
                    If Not (containerRoot Is Nothing) Then
                        Exit For
                    End If
                Next
                trvContainer.SelectedNode = containerRoot
            End If

        End If
    End Sub

#Region " handle Bars "

    ''' <summary>
    ''' Creates the three bars and points them back at this control; the CPM bar stays Nothing, so
    ''' code that touches m_cpmBar checks for Nothing first.
    ''' </summary>
    Private Sub KNToolBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set important bars
        m_generalBar = New KNBar("General")
        m_generalBar.ToolBox = Me
        m_statusBar = New KNBar("Status")
        m_statusBar.ToolBox = Me
        m_cpmBar = Nothing
        m_containerBar = New KNBar("Container")
        m_containerBar.ToolBox = Me

        ' The same light background colour goes on every list and on the tree;
        ' lstNodeTypes_EnabledChanged restores it when the node-type list is enabled again.
        Me.lstContainer.BackColor = Color.FromArgb(255, 223, 237, 254)
        Me.lstNodeTypes.BackColor = Color.FromArgb(255, 223, 237, 254)
        Me.lstStatus.BackColor = Color.FromArgb(255, 223, 237, 254)
        Me.trvContainer.BackColor = Color.FromArgb(255, 223, 237, 254)

        ' CanPlaceComponent stays False until Load or SetMenu has run; Load sets it True.
        m_canPlaceComponent = True
    End Sub

    ''' <summary>
    ''' Reads the bar from the Tag of the checked tool-box button. Setting it checks the button
    ''' named "btn" plus the bar's Name, and does nothing when that bar is already checked.
    ''' </summary>
    Friend Property SelectedBar() As KNBar
        Get
            Return CType(Me.ToolBox.CheckedButton.Tag, KNBar)
        End Get
        Set(ByVal Value As KNBar)
            If Me.ToolBox.CheckedButton.Tag IsNot Value Then
                CType(Me.ToolBox.Items.Item("btn" + Value.Name), ButtonItem).Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enables the bar's button and its list view together, only while the button is disabled;
    ''' GetView returns Nothing for any bar name other than the three it knows.
    ''' </summary>
    Friend Sub EnableBar(ByVal in_bar As KNBar)
        If Not CType(Me.ToolBox.Items.Item("btn" + in_bar.Name), ButtonItem).Enabled Then
            CType(Me.ToolBox.Items.Item("btn" + in_bar.Name), ButtonItem).Enabled = True
            Me.GetView(in_bar.Name).Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Mirror of EnableBar: disables the button and list view together, only while the button is
    ''' enabled.
    ''' </summary>
    Friend Sub DisableBar(ByVal in_bar As KNBar)
        If CType(Me.ToolBox.Items.Item("btn" + in_bar.Name), ButtonItem).Enabled Then
            CType(Me.ToolBox.Items.Item("btn" + in_bar.Name), ButtonItem).Enabled = False
            Me.GetView(in_bar.Name).Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The button's Enabled flag is the record of whether a bar is enabled; EnableBar and
    ''' DisableBar keep the list view in step with it.
    ''' </summary>
    Friend Function BarEnabled(ByVal in_bar As KNBar) As Boolean
        Return CType(Me.ToolBox.Items.Item("btn" + in_bar.Name), ButtonItem).Enabled
    End Function

    Private Sub btnCPM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Not used (anymore)
    End Sub

    ''' <summary>
    ''' Maps the checked bar to its list view, or Nothing for any other name. The menu handlers that
    ''' read CurrentView.SelectedItems expect one of the three named bars to be checked.
    ''' </summary>
    Public ReadOnly Property CurrentView() As ListView
        Get
            Select Case SelectedBar.Name
                Case "General"
                    CurrentView = Me.lstNodeTypes
                Case "Status"
                    CurrentView = Me.lstStatus
                Case "Container"
                    CurrentView = Me.lstContainer
                Case Else
                    CurrentView = Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same name-to-view mapping as CurrentView, for a bar given by name.
    ''' </summary>
    Public Function GetView(ByVal in_barName As String) As ListView
        Select Case in_barName
            Case "General"
                GetView = Me.lstNodeTypes
            Case "Status"
                GetView = Me.lstStatus
            Case "Container"
                GetView = Me.lstContainer
            Case Else
                GetView = Nothing
        End Select
    End Function

#End Region

#Region " Set up details for user "

    ''' <summary>
    ''' Assigning a system refills both lists and their icons; assigning Nothing keeps whatever the
    ''' lists show now.
    ''' </summary>
    Public Property KNSystem() As KNSystem
        Get
            KNSystem = m_system
        End Get
        Set(ByVal Value As KNSystem)
            m_system = Value
            If Value IsNot Nothing Then
                Call RefreshToolBox()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing clears the link and in-component permissions and disables the placing
    ''' items and bars, but leaves the container tree as it is. Assigning a project enables them.
    ''' The tree is rebuilt only when the project is a different object, so reassigning the same one
    ''' keeps the tree's expansion and selection.
    ''' </summary>
    Public Property Project() As KNProject
        Get
            Return m_project
        End Get
        Set(ByVal value As KNProject)
            If value Is Nothing Then
                m_canPlaceLink = False
                m_canPlaceInComponent = False
                Call EnableButtons(False)
                m_project = Nothing
            Else
                Call EnableButtons(True)
                If Not m_project Is value Then
                    m_project = value
                    Call SetupContainer()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Icons are built before the list items, so the ImageIndex values set by FillInNodeTypes and
    ''' FillInStatuses point into image lists that already hold the pictures.
    ''' </summary>
    Public Sub RefreshToolBox()
        If Not Me.m_system Is Nothing Then
            Call FillInNodeTypeIcons()
            Call FillInStatusIcons()
            Call FillInNodeTypes()
            Call FillInStatuses()
        End If
    End Sub

    ''' <summary>
    ''' Turns the placing items and all existing bars on or off together. A permission-dependent
    ''' item is enabled only when both in_value and its stored flag are True; with in_value True and
    ''' m_canPlaceLink False, Place is enabled but Place and Link stays disabled. The general bar is
    ''' marked selected in both cases.
    ''' </summary>
    Private Sub EnableButtons(ByVal in_value As Boolean)
        '$$ checks
        mnuView.SubItems.Item("mnuPlaceBlockInComponent").Enabled = in_value And m_canPlaceInComponent
        mnuView.SubItems.Item("mnuPlaceBlockAndLinkInComponent").Visible = False
        mnuView.SubItems.Item("mnuPlaceBlock").Enabled = in_value
        mnuView.SubItems.Item("mnuPlaceBlockAndLink").Enabled = in_value And m_canPlaceLink
        If m_generalBar IsNot Nothing Then m_generalBar.Selected = True
        If m_generalBar IsNot Nothing Then m_generalBar.Enabled = in_value
        If m_cpmBar IsNot Nothing Then m_cpmBar.Enabled = in_value
        If m_containerBar IsNot Nothing Then m_containerBar.Enabled = in_value
        If m_statusBar IsNot Nothing Then m_statusBar.Enabled = in_value
    End Sub

#End Region

#Region " Set up Nodetypes List. "

    ''' <summary>
    ''' Without a system, the designer's ImageList1 is shown. Otherwise this builds a 43x29 list of
    ''' large icons and a 24x16 list of the same pictures for the container list's small view; only
    ''' the large list goes to lstNodeTypes.
    ''' </summary>
    Public Sub FillInNodeTypeIcons()
        If Me.m_system Is Nothing Then
            Me.m_imageNodeType = Me.ImageList1
            Me.lstNodeTypes.LargeImageList = Me.m_imageNodeType
            Exit Sub
        End If

        Dim boxesOfInterest As KNNodeTypes = Me.m_system.GetNodeTypes

        Me.m_imageNodeType = New ImageList
        Me.m_imageNodeType.ColorDepth = ColorDepth.Depth32Bit
        Me.m_imageNodeType.ImageSize = New Size(43, 29)
        Me.m_smallImageNodeType = New ImageList
        Me.m_smallImageNodeType.ColorDepth = ColorDepth.Depth32Bit
        Me.m_smallImageNodeType.ImageSize = New Size(24, 16)
        Dim anNT As KNNodeType

        ' Node types without a Picture add no image, so positions in these lists match the
        ' node-type sequence only while every type has one.
        For Each anNT In boxesOfInterest
            If anNT.Picture IsNot Nothing Then
                Me.m_imageNodeType.Images.Add(anNT.Picture)
                Me.m_smallImageNodeType.Images.Add(anNT.Picture)
            End If
        Next
        Me.lstNodeTypes.LargeImageList = Me.m_imageNodeType
    End Sub

    ''' <summary>
    ''' Lists the node types that are neither common practice nor viewer-only, tagging each item
    ''' with its KNNodeType for the placing events.
    ''' </summary>
    Private Sub FillInNodeTypes()
        Dim aNT As KNNodeType
        Dim imageIndex As Integer = 0

        Dim boxesOfInterest As KNNodeTypes = Me.m_system.GetNodeTypes

        Me.lstNodeTypes.Items.Clear()

        For Each aNT In boxesOfInterest
            If Not aNT.IsCommonPractice And Not aNT.IsForViewerOnly Then
                Dim listViewItem As ListViewItem = Me.lstNodeTypes.Items.Add(aNT.DisplayName)
                listViewItem.ImageIndex = imageIndex
                listViewItem.Tag = aNT
            End If
            ' The index advances for skipped types too, so an item's ImageIndex is the type's
            ' position in the full GetNodeTypes sequence; if the second of three types is skipped,
            ' the third item gets index 2.
            imageIndex += 1
        Next
    End Sub

#End Region

#Region " Set up Statuses List. "

    ''' <summary>
    ''' Rebuilds the status image list at 43x29 from the system's statuses; statuses without a
    ''' Picture add no image.
    ''' </summary>
    Private Sub FillInStatusIcons()
        Me.m_imageStatus = New ImageList()
        Me.m_imageStatus.ImageSize = New Size(43, 29)
        Me.lstStatus.LargeImageList = Me.m_imageStatus

        For Each aStatus As KNStatus In Me.m_system.GetStatuses
            If aStatus.Picture IsNot Nothing Then
                Me.m_imageStatus.Images.Add(aStatus.Picture)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one item per status, tagged with its KNStatus, which lstStatus_MouseDown passes on
    ''' through StatusSelected.
    ''' </summary>
    Private Sub FillInStatuses()
        Dim anStatus As KNStatus
        Dim imageIndex As Integer = 0

        Me.lstStatus.Items.Clear()
        For Each anStatus In Me.m_system.GetStatuses
            Dim listViewItem As ListViewItem = Me.lstStatus.Items.Add(anStatus.DisplayName)
            listViewItem.ImageIndex = imageIndex
            listViewItem.Tag = anStatus
            imageIndex += 1
        Next
    End Sub

#End Region

#Region " Set up Container Bar "

    ''' <summary>
    ''' Rebuilds the whole container tree from m_project and empties the node list. The image lists
    ''' are those of the last FillInNodeTypeIcons call. With no project the tree stays empty and
    ''' containersRoot keeps its previous value.
    ''' </summary>
    Private Sub SetupContainer()
        Dim aContainer As KNContainer
        Dim containers As ArrayList

        Me.trvContainer.Nodes.Clear()
        Me.lstContainer.Items.Clear()

        Me.lstContainer.LargeImageList = Me.m_imageNodeType
        Me.lstContainer.SmallImageList = Me.m_smallImageNodeType

        If Me.m_project IsNot Nothing Then
            ' The root's Tag is Nothing because GetContainer stops climbing there,
            ' trvContainer_MouseDown treats it as the place to add containers, and
            ' RenameContainerFolder refuses to rename it.
            Me.containersRoot = Me.trvContainer.Nodes.Add(String.Format(GetLocalizedString("strProjectsContainers"), Me.m_project.DisplayName))
            Me.containersRoot.Tag = Nothing
            Me.containersRoot.Expand()
            containers = Me.m_project.GetContainers
            ' Each container gets one node plus its folder subtree.
            For Each aContainer In containers
                Call AddContainerInTree(aContainer)
            Next
        End If
    End Sub

    'AddContainerInTree
    '   adds a container into the containers tree
    '   adds the folders of the container
    '   the folders of the subcontainers (references) are NOT added
    Private Sub AddContainerInTree(ByRef in_container As KNContainer)
        ' Each container node gets the KNContainer as its Tag; that is how the rest of the code
        ' tells containers from folders, whose Tag is a KNContainerTreeNode.
        Dim containerRoot As TreeNode
        Dim containerFolders As ArrayList
        Dim containerFolder As KNContainerTreeNode

        If Not in_container Is Nothing Then
            ' Any exception while adding is swallowed: the remaining folders of this container are
            ' skipped, but SetupContainer goes on with the next container.
            Try
                'Add the container root node
                containerRoot = Me.containersRoot.Nodes.Add(in_container.Name)
                containerRoot.Tag = in_container

                'The the array of folders for quick access (to find parents)
                'It acts like a (ordered) stack
                containerFolders = in_container.GetFolderTree
                ' Folders can come in any order: AddContainerFolderToTree first adds missing
                ' parents by looking them up in this same list, and skips folders already added
                ' that way.
                For Each containerFolder In containerFolders
                    If Not containerFolder Is Nothing Then
                        'Add the node in the Tree
                        'This will add the node, all the nodes above and the nodes necessary to show this node
                        'This is equivalent to an expand all
                        'In this case it is not a problem because we add only one folder and the parents to show it
                        AddContainerFolderToTree(containerFolder, containerFolders, containerRoot)
                    End If
                Next containerFolder
            Catch oExcept As Exception
            End Try
        End If
    End Sub

    'AddContainerFolderToTree
    '   adds a container folder into the container tree
    '   it adds the node and its parents necessary to show that node
    Private Function AddContainerFolderToTree(ByRef in_containerNode As KNContainerTreeNode, ByRef in_containerTree As ArrayList, ByRef in_containerRoot As TreeNode) As TreeNode
        ' Returns the tree node for in_containerNode, creating it and any missing ancestors under
        ' in_containerRoot. Take folders B (parent A) and A (parent "INI0"), in that order. Adding
        ' B finds no A in the tree, looks A up in in_containerTree, recurses to add A under the
        ' container node, then adds B under A. The later call for A finds it and adds nothing.
        Dim containerParentNode As TreeNode
        Dim containerSearchResult As TreeNode
        Dim containerFolderResult As TreeNode
        Dim containerParentTreeNode As KNContainerTreeNode

        'Sanity check
        If in_containerNode Is Nothing Then
            Return Nothing
        End If

        'Find this node if it was added previously
        containerSearchResult = FindTreeNode(in_containerNode.ID, in_containerRoot)
        If Not containerSearchResult Is Nothing Then
            'Found (added previously), this is the node we want to see selected
            containerFolderResult = containerSearchResult
        Else
            'Not found
            'Find the parent
            containerParentNode = Nothing
            ' A ParentID of "INI0" marks a folder placed directly in the container, so the
            ' container node is its parent.
            If in_containerNode.ParentID = "INI0" Then
                'Folder is added directly in the container, parent is the root
                containerParentNode = in_containerRoot
            Else
                'Try to find the parent if it was added previously
                containerParentNode = FindTreeNode(in_containerNode.ParentID, in_containerRoot)
            End If
            If containerParentNode Is Nothing Then
                'Not found, add it. Add also the tree necessary to see this node
                'It will add the parent, all the nodes above and the nodes necessary to show this node
                'This is equivalent to an expand all
                'In this case it is not a problem because we add only one folder and the parents to show it
                containerParentTreeNode = FindContainerNode(in_containerNode.ParentID, in_containerTree)
                ' When the parent ID is not in the folder list, the folder itself is placed
                ' directly under the container node rather than dropped.
                If containerParentTreeNode Is Nothing Then
                    'this is the immediate parent, must be found (the root container is handled above, the FindContainerNode cannot be called)
                    'If should have been added before to in_containerTree
                    'For "safety" we handle this situation too
                    containerParentNode = in_containerRoot.Nodes.Add(in_containerNode.Name)
                    containerParentNode.Tag = in_containerNode
                    containerFolderResult = containerParentNode
                    Return containerFolderResult
                Else
                    ' Each recursive call climbs one level, until it reaches a parent already in
                    ' the tree, one placed directly in the container, or one whose parent is
                    ' missing from the list.
                    containerParentNode = AddContainerFolderToTree(containerParentTreeNode, in_containerTree, in_containerRoot)
                End If
            End If
            If Not containerParentNode Is Nothing Then
                'Found (added previously or in the line before) add node under parent
                containerFolderResult = containerParentNode.Nodes.Add(in_containerNode.Name)
                containerFolderResult.Tag = in_containerNode
            Else
                containerFolderResult = Nothing
            End If
        End If

        Return containerFolderResult
    End Function

    ''' <summary>
    ''' Linear search of the folder list by ID; returns the first match, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Function FindContainerNode(ByVal in_containerID As String, ByVal in_arr As ArrayList) As KNContainerTreeNode
        Dim aNode As KNContainerTreeNode

        aNode = Nothing
        For Each aNode In in_arr
            If aNode.ID = in_containerID Then Return aNode
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search for the node whose ID equals in_containerNodeID, starting with in_root
    ''' itself. A container node is matched on its RootID, so a folder's ParentID equal to that
    ''' RootID finds the container node. in_root must carry a Tag and children are read as
    ''' KNContainerTreeNode, so callers start at a container node or below it.
    ''' </summary>
    Private Function FindTreeNode(ByVal in_containerNodeID As String, ByVal in_root As TreeNode) As TreeNode
        If TypeOf in_root.Tag Is KNContainer Then
            If (CType(in_root.Tag, KNContainer).RootID = in_containerNodeID) Then Return in_root
        Else
            If (CType(in_root.Tag, KNContainerTreeNode).ID = in_containerNodeID) Then Return in_root
        End If
        For Each aNode As TreeNode In in_root.Nodes
            ' Children are first compared with Is, a reference comparison of the two strings; when
            ' that does not match, the recursive call compares the child's ID with = before
            ' searching the child's own children.
            If CType(aNode.Tag, KNContainerTreeNode).ID Is in_containerNodeID Then
                Return aNode
            Else
                '$$Memory heap ?
                Dim foundNode As TreeNode
                foundNode = FindTreeNode(in_containerNodeID, aNode)
                If Not foundNode Is Nothing Then Return foundNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the text is shorter than 3 or longer than 50 characters; callers treat
    ''' True as a rejection, so names of 3 to 50 characters pass. For example "ab" gives True and
    ''' "abc" gives False.
    ''' </summary>
    Public Shared Function IsOfLegalLength(ByVal valueString As String) As Boolean
        Return valueString.Length < 3 Or valueString.Length > 50
    End Function

    Public Shared Function ContainsIllegalCharacters(ByVal valueString As String) As Boolean
        ' The character literal is turned into a Char array; IndexOfAny returns -1 only when none
        ' of those characters occurs, so any occurrence gives True.
        Return Not (-1 = valueString.IndexOfAny(CType("<>:""/\|*?@", Char())))
    End Function

    ''' <summary>
    ''' Asks for a container name and checks its length, characters and uniqueness in the project.
    ''' The project then adds it, and a tree node is added for the container the project returns for
    ''' that name. Nothing happens before SetupContainer has created containersRoot, and an empty
    ''' answer is ignored.
    ''' </summary>
    Private Sub AddContainer()
        Dim containerName As String

        If Not Me.containersRoot Is Nothing Then
            containerName = Trim(KNInputBox("InputContainerName"))
            If containerName <> "" Then
                If IsOfLegalLength(containerName) Then 'size
                    KNMsgBox("ContainerNameEmpty")
                    Exit Sub
                End If

                If ContainsIllegalCharacters(containerName) Then 'content
                    KNMsgBox("ContainerNameHasInvalidCharacters")
                    Exit Sub
                End If

                ' Uniqueness relies on GetContainer by name; the same call after AddContainer
                ' fetches the new container, and no tree node is added if it returns Nothing.
                If Not Me.m_project.GetContainer(containerName) Is Nothing Then
                    KNMsgBox("ContainerNameExists")
                    Exit Sub
                End If

                Me.m_project.AddContainer(containerName)

                Dim aContainer As KNContainer = Me.m_project.GetContainer(containerName)
                If Not aContainer Is Nothing Then
                    Me.containersRoot.Nodes.Add(containerName).Tag = aContainer
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for a new name for the selected folder or container and sends it through
    ''' g_client.UpdateContainerTreeNode. The tree node is renamed only when that call returns a
    ''' node.
    ''' </summary>
    Private Sub RenameContainerFolder()
        'Rename a folder or a container
        '   The Tag of the node is
        '       not container    it is the containerTreeNode
        '       container        it is the container
        'There are some differences between handling folders and containers

        Dim nameInput As String
        ' Message keys start with folder wording and are switched to container wording when a
        ' container is selected.
        Dim nameKey As String = "InputFolderName"   ' Key to label of input/errors (container or folder or ...)
        Dim nameEmpty As String = "FolderNameEmpty"
        Dim nameExists As String = "FolderNameExistsInContainer"
        Dim nameCharacters As String = "FolderNameHasInvalidCharacters"
        Dim nameIsContainer As Boolean

        Dim s_nodeToRename As KNContainerTreeNode
        Dim s_resultNode As KNContainerTreeNode
        Dim s_contToRename As KNContainer = Nothing
        Dim s_containerToRename As DranoTo.NorteVo.ContainerTreeNode

        'Sanity check
        If (trvContainer.SelectedNode Is Nothing) OrElse (trvContainer.SelectedNode.Tag Is Nothing) OrElse (trvContainer.SelectedNode.Parent Is Nothing) Then
            Exit Sub
        End If

        'Prepare the key to labels (buttons, messages)
        If TypeOf trvContainer.SelectedNode.Tag Is KNContainerTreeNode Then
            'Folder name
            nameIsContainer = False
            s_nodeToRename = CType(trvContainer.SelectedNode.Tag, KNContainerTreeNode)
            If trvContainer.SelectedNode.Parent Is Nothing Then
                Exit Sub
            End If
            If TypeOf trvContainer.SelectedNode.Parent.Tag Is KNContainer Then
                s_contToRename = CType(trvContainer.SelectedNode.Parent.Tag, KNContainer)
            End If

        ElseIf TypeOf trvContainer.SelectedNode.Tag Is KNContainer Then
            'Container name
            nameIsContainer = True
            nameKey = "InputContainerName"
            nameEmpty = "ContainerNameEmpty"
            nameExists = "ContainerNameExists"
            nameCharacters = "ContainerNameHasInvalidCharacters"
            s_contToRename = CType(trvContainer.SelectedNode.Tag, KNContainer)
            ' A container has no KNContainerTreeNode of its own, so a stub is built with the
            ' container's RootID as both ID and parentID, and the same update call is used for
            ' both kinds.
            s_containerToRename = New DranoTo.NorteVo.ContainerTreeNode
            s_containerToRename.ID = s_contToRename.RootID
            s_containerToRename.parentID = s_containerToRename.ID
            s_containerToRename.designNodeID = "0"
            s_containerToRename.name = s_contToRename.Name
            s_nodeToRename = New KNContainerTreeNode
            s_nodeToRename.Stub = s_containerToRename
        Else
            'There is not such a thing, exit
            Exit Sub
        End If

        'Get the new name
        nameInput = Trim(KNInputBox(nameKey, s_nodeToRename.Name))
        ' Cancelling or entering only spaces gives an empty string after Trim, which ends the
        ' rename silently.
        If nameInput = "" Then Exit Sub

        'Input checks
        If IsOfLegalLength(nameInput) Then 'size
            KNMsgBox(nameEmpty)
            Exit Sub
        End If

        If ContainsIllegalCharacters(nameInput) Then 'content
            KNMsgBox(nameCharacters)
            Exit Sub
        End If

        ' FolderNameExists looks at the children of the selected node, not at its siblings;
        ' siblings are checked further down.
        If FolderNameExists(nameInput, trvContainer.SelectedNode) Then
            KNMsgBox(nameExists)
            Exit Sub
        End If

        'If the new folder name is the same as the container name, interpret it as an error
        If Not nameIsContainer AndAlso (Not s_contToRename Is Nothing) AndAlso (nameInput = s_contToRename.Name) Then
            KNMsgBox("FolderNameEmpty")
            Exit Sub
        End If

        'Perform rename
        If nameInput.ToUpper <> s_nodeToRename.Name.ToUpper Then
            'Identifier is different, check for identifier clash with existing sibling containers / folders
            For iNode As Integer = 0 To trvContainer.SelectedNode.Parent.Nodes.Count - 1
                ' Siblings are compared without regard to case, and only when the new name differs
                ' from the old one by more than case, so the selected node never matches itself;
                ' renaming "plan" to "Plan" skips this check.
                If trvContainer.SelectedNode.Parent.Nodes(iNode).Text.ToUpper = nameInput.ToUpper Then
                    KNMsgBox(nameExists)
                    Exit Sub
                End If
            Next
        End If

        'Update the node
        s_resultNode = New KNContainerTreeNode
        ' The result keeps the original stub and changes only the name; for a container this is
        ' the stub built above.
        s_resultNode.Stub = s_nodeToRename.Stub
        s_resultNode.Name = nameInput
        ' The server performs the rename; a Nothing result leaves the tree unchanged and shows no
        ' message.
        s_resultNode = g_client.UpdateContainerTreeNode(s_resultNode)
        If (Not s_resultNode Is Nothing) Then
            'Update successful, update the tree (no need to update db or containers - done by the server)
            If TypeOf trvContainer.SelectedNode.Tag Is KNContainerTreeNode Then
                trvContainer.SelectedNode.Tag = s_resultNode
                trvContainer.SelectedNode.Text = s_resultNode.Name
            ElseIf TypeOf trvContainer.SelectedNode.Tag Is KNContainer Then
                ' For a container the existing KNContainer stays as the Tag and only its Name
                ' changes, so other holders of that object see the new name.
                CType(trvContainer.SelectedNode.Tag, KNContainer).Name = s_resultNode.Name
                trvContainer.SelectedNode.Text = s_resultNode.Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for a folder name and adds the folder under the selected container or folder through
    ''' the container's AddTreeNode. The selected node must carry a Tag, which rules out
    ''' containersRoot.
    ''' </summary>
    Private Sub AddContainerFolder()
        Dim newNode As TreeNode
        Dim aContainer As KNContainer
        Dim targetNode As TreeNode
        Dim resultNode As KNContainerTreeNode
        Dim newFolder As KNContainerTreeNode
        Dim nameInput As String

        If (Me.trvContainer.SelectedNode Is Nothing) OrElse (Me.trvContainer.SelectedNode.Tag Is Nothing) Then
            Exit Sub
        End If

        newFolder = New KNContainerTreeNode
        nameInput = Trim(KNInputBox("InputFolderName", ""))
        If nameInput = "" Then Exit Sub
        'Input checks
        If IsOfLegalLength(nameInput) Then 'size
            KNMsgBox("FolderNameEmpty")
            Exit Sub
        End If

        If ContainsIllegalCharacters(nameInput) Then 'content
            KNMsgBox("FolderNameHasInvalidCharacters")
            Exit Sub
        End If

        ' Only the direct children of the selected node are compared, with exact case, so "Plans"
        ' and "plans" can coexist.
        If FolderNameExists(nameInput, trvContainer.SelectedNode) Then
            KNMsgBox("FolderNameExistsInContainer")
            Exit Sub
        End If

        ' The owning container is the node just below containersRoot on the selected node's path.
        targetNode = GetContainer(trvContainer.SelectedNode)

        If Not targetNode Is Nothing Then
            aContainer = CType(targetNode.Tag, KNContainer)
            ' A folder placed directly in a container may not share the container's name; deeper
            ' folders may.
            If (TypeOf Me.trvContainer.SelectedNode.Tag Is KNContainer) And nameInput = aContainer.Name Then
                KNMsgBox("FolderNameEmpty")
                Exit Sub
            End If
            newFolder.Name = nameInput
            If TypeOf Me.trvContainer.SelectedNode.Tag Is KNContainer Then
                ' The parent ID is the container's RootID for a top-level folder and the selected
                ' folder's ID otherwise, matching how FindTreeNode recognises container nodes by
                ' RootID.
                newFolder.ParentID = aContainer.RootID
            Else
                newFolder.ParentID = CType(Me.trvContainer.SelectedNode.Tag, KNContainerTreeNode).ID
            End If
            resultNode = aContainer.AddTreeNode(newFolder)

            If Not resultNode Is Nothing Then
                ' The tree node takes the name and object returned by AddTreeNode. Selecting it
                ' raises AfterSelect, which reloads lstContainer for the new folder.
                newNode = Me.trvContainer.SelectedNode.Nodes.Add(resultNode.Name)
                newNode.Tag = resultNode
                newNode.EnsureVisible()
                Me.trvContainer.SelectedNode = newNode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive comparison of in_name with the text of each direct child of in_node;
    ''' any exception yields False.
    ''' </summary>
    Private Function FolderNameExists(ByVal in_name As String, ByVal in_node As TreeNode) As Boolean
        Dim result As Boolean
        result = False
        Try
            For Each aNode As TreeNode In in_node.Nodes
                If aNode.Text = in_name Then
                    result = True
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return result
    End Function

    'GetContainer
    'Return the tree node representing the container that contains in_node
    'Only the containers are returned, not the reference children containers
    Private Function GetContainer(ByVal in_node As TreeNode) As TreeNode
        ' Climbs at most 50 parents, stopping when the next parent has a Nothing Tag. Starting at
        ' F2 in containersRoot > C > F1 > F2, the walk reaches F1, then C, and stops there because
        ' C's parent is the root, so C is returned. containersRoot has no parent, so starting
        ' there gives Nothing. A start more than 50 levels deep gives an ancestor that is not a
        ' container.
        Dim nodeCurrent As TreeNode
        Dim iTestNb As Integer

        nodeCurrent = in_node
        iTestNb = 0
        While (Not nodeCurrent.Parent Is Nothing) And (iTestNb < 50)
            'Test against infinite loop error in Tree
            If nodeCurrent.Parent.Tag Is Nothing Then
                'Reached the parent node of all containers, do not go further
                Exit While
            End If
            nodeCurrent = nodeCurrent.Parent
            iTestNb += 1
        End While

        If Not nodeCurrent.Parent Is Nothing Then
            'Node is the container
            Return nodeCurrent
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shows every node that the selected node's container returns from QueryNodes, whichever
    ''' folder is selected.
    ''' </summary>
    Private Sub Search()
        Dim nodes As ArrayList
        Dim aNode As TreeNode
        Dim aContainer As KNContainer

        aNode = GetContainer(trvContainer.SelectedNode)
        If Not aNode Is Nothing Then
            aContainer = CType(aNode.Tag, KNContainer)

            If Not aContainer Is Nothing Then
                nodes = aContainer.QueryNodes
                Call ShowNodeList(nodes)
            End If
        End If
    End Sub

    'ShowFolderContent
    'Show the content of the folder
    '   It is called through trvContainer_AfterSelect Event
    '   so it is called for every SelectedNode changes of treenode
    'Folder content are embedded nodes and referenced nodes
    Private Sub ShowFolderContent()
        ' Fills lstContainer with the nodes stored in the selected folder or container. It builds
        ' the folder's name path and takes its ID (the RootID for a container), then asks the
        ' container for its entries. The design node for each entry's DesignNodeID is then looked
        ' up in the node cache.
        Dim s_FoldersTar() As String
        Dim s_Container As KNContainer
        Dim l_Nodes As ArrayList
        Dim l_FoldersTar As String
        Dim i As Integer

        'Clear table with COMWEB Nodes
        lstContainer.Items.Clear()
        If m_project Is Nothing Then Exit Sub

        'Get path
        l_FoldersTar = GetContainerPath(Me.trvContainer.SelectedNode)
        ' An empty path means no selection or containersRoot itself, so the list stays empty.
        If l_FoldersTar = "" Then Exit Sub

        'Get the container
        s_Container = CType(GetContainer(Me.trvContainer.SelectedNode).Tag, KNContainer)
        If s_Container Is Nothing Then Exit Sub

        'Get the list of nodes in current folder
        'Either contained or referenced
        If TypeOf Me.trvContainer.SelectedNode.Tag Is KNContainer Then
            ' A container is queried with its RootID and the path "/"; a folder with its own ID
            ' and a name path such as "/F1/F2".
            l_Nodes = s_Container.GetNodes(l_FoldersTar, CType(Me.trvContainer.SelectedNode.Tag, KNContainer).RootID)
        Else
            l_Nodes = s_Container.GetNodes(l_FoldersTar, CType(Me.trvContainer.SelectedNode.Tag, KNContainerTreeNode).ID)
        End If
        If l_Nodes Is Nothing Then Exit Sub
        If l_Nodes.Count = 0 Then Exit Sub

        ReDim s_FoldersTar(l_Nodes.Count - 1)
        ' From here on errors are skipped: an entry whose DesignNodeID cannot be read leaves its
        ' array slot Nothing, and the statements below also go on after an error.
        On Error Resume Next
        For i = 0 To l_Nodes.Count - 1
            s_FoldersTar(i) = l_Nodes.Item(i).DesignNodeID
        Next i
        ' A new KNSystem is created here for its node cache; m_system is not used for this lookup.
        Dim aSystem As New KNSystem
        Dim nodeList As ArrayList = aSystem.GetNodeCache.GetNodes(s_FoldersTar, False, False)
        Call ShowNodeList(nodeList)
    End Sub

    'GetCurrentContainerTreeNodeID
    'Return the ContainerTreeNodeID corresponding to the nodeID
    'This is the ID of the connection between ContainerTreeID (one of the folders containing the node) and the node
    Private Function GetCurrentContainerTreeNode(ByVal in_nodeID As String) As KNContainerTreeNode
        ' Finds, among the entries of the selected folder or container, the one whose DesignNodeID
        ' equals in_nodeID, or Nothing. It empties lstContainer on the way, so callers read the
        ' selected list item before calling it and call ShowFolderContent afterwards to fill the
        ' list again.
        Dim s_Container As KNContainer
        Dim l_selectedNodeID As KNContainerTreeNode = Nothing
        Dim l_Nodes As ArrayList
        Dim s_FoldersTar As String

        lstContainer.Items.Clear()
        If m_project Is Nothing Then Return Nothing

        s_FoldersTar = GetContainerPath(Me.trvContainer.SelectedNode)
        If s_FoldersTar = "" Then Return Nothing

        s_Container = CType(GetContainer(Me.trvContainer.SelectedNode).Tag, KNContainer)
        If s_Container Is Nothing Then Return Nothing

        If TypeOf Me.trvContainer.SelectedNode.Tag Is KNContainer Then
            l_Nodes = s_Container.GetNodes(s_FoldersTar, CType(Me.trvContainer.SelectedNode.Tag, KNContainer).RootID)
        Else
            l_Nodes = s_Container.GetNodes(s_FoldersTar, CType(Me.trvContainer.SelectedNode.Tag, KNContainerTreeNode).ID)
        End If
        If l_Nodes Is Nothing Then Return Nothing

        For Each aContainerNode As KNContainerTreeNode In l_Nodes
            If aContainerNode.DesignNodeID = in_nodeID Then
                l_selectedNodeID = aContainerNode
                Exit For
            End If
        Next

        Return l_selectedNodeID
    End Function

    ''' <summary>
    ''' Builds a path from folder IDs the way GetContainerPath builds one from node texts: "/" for a
    ''' container node, "/id1/id2" for a folder two levels below it, and an empty string for Nothing
    ''' or containersRoot.
    ''' </summary>
    Private Function GetContainerIDPath(ByVal in_Node As TreeNode) As String
        Dim parentPath As String
        Dim parent As TreeNode

        If (in_Node Is Nothing) Or (in_Node Is containersRoot) Then
            Return ""
        End If

        parent = in_Node.Parent
        If parent Is containersRoot Then
            GetContainerIDPath = "/"
        Else
            parentPath = GetContainerIDPath(parent)
            If parentPath <> "/" Then
                GetContainerIDPath = parentPath + "/" + CType(in_Node.Tag, KNContainerTreeNode).ID
            Else
                GetContainerIDPath = "/" + CType(in_Node.Tag, KNContainerTreeNode).ID
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the folder path from node texts. For containersRoot &gt; C &gt; F1 &gt; F2, C gives
    ''' "/", F1 gives "/F1" and F2 gives "/F1/F2". The container's own name never appears, and
    ''' Nothing or containersRoot give an empty string.
    ''' </summary>
    Private Function GetContainerPath(ByVal in_Node As TreeNode) As String
        Dim parentPath As String
        Dim parent As TreeNode

        If (in_Node Is Nothing) Or (in_Node Is containersRoot) Then
            Return ""
        End If

        parent = in_Node.Parent
        If parent Is containersRoot Then
            GetContainerPath = "/"
        Else
            parentPath = GetContainerPath(parent)
            If parentPath <> "/" Then
                GetContainerPath = parentPath + "/" + in_Node.Text
            Else
                GetContainerPath = "/" + in_Node.Text
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces the list contents with one item per non-Nothing KNNode, tagged with the node for
    ''' the move, remove and tooltip code.
    ''' </summary>
    Private Sub ShowNodeList(ByVal in_ns As ArrayList)
        Dim aNode As KNNode
        Dim listViewItem As ListViewItem

        Me.lstContainer.Items.Clear()
        If Not in_ns Is Nothing Then
            For Each aNode In in_ns
                If Not aNode Is Nothing Then
                    listViewItem = Me.lstContainer.Items.Add(aNode.ShortText)
                    ' The image index is the node type's position in the system's node types,
                    ' which is also its position in the image lists that SetupContainer assigned.
                    listViewItem.ImageIndex = GetNodeTypeImageIndex(aNode.NodeType)
                    ' The item is created with the full short text, then shortened for display to
                    ' MAX_LISTITEM_LEN characters.
                    listViewItem.Text = ShortDisplay(aNode.ShortText, MAX_LISTITEM_LEN)
                    listViewItem.Tag = aNode
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the position of the type with the same ID in m_system.GetNodeTypes. When no type
    ''' matches, the function ends without a Return and yields 0, the first image.
    ''' </summary>
    Private Function GetNodeTypeImageIndex(ByVal in_type As KNNodeType) As Integer
        Dim i As Integer = 0

        For Each nt As KNNodeType In m_system.GetNodeTypes()
            If nt.ID = in_type.ID Then
                Return i
            End If
            i += 1
        Next
    End Function

    ''' <summary>
    ''' Cuts text longer than the limit to the limit minus 3 characters plus "...". A 50-character
    ''' text with limit 40 becomes its first 37 characters plus "...", 40 in all. A limit below 3 is
    ''' raised to 3, which shows just "..." for any longer text.
    ''' </summary>
    Private Function ShortDisplay(ByRef in_text As String, ByRef in_MaxLen As Integer) As String
        Dim reqLen As Integer

        reqLen = CType(IIf(in_MaxLen < 3, 3, in_MaxLen), Integer)
        If in_text.Length > reqLen Then
            Return in_text.Substring(0, reqLen - 3) + "..."
        Else
            Return in_text
        End If
    End Function

    ''' <summary>
    ''' Moves the entry of the first selected list item to a container and folder picked in a
    ''' dialog. The entry gets the new parent and is added to the target container; it is removed
    ''' from the source only when the add returned a node.
    ''' </summary>
    Private Sub MoveContainerContent()
        Dim containerFrom As KNContainer
        Dim containerTo As KNContainer
        Dim folderFrom As KNContainerTreeNode
        Dim folderTo As KNContainerTreeNode
        Dim selectedFolderID As String
        Dim contents As ArrayList

        If lstContainer.SelectedItems.Count = 0 Then Exit Sub

        containerFrom = CType(GetContainer(trvContainer.SelectedNode).Tag, KNContainer)
        If containerFrom IsNot Nothing Then
            ' The selected item's Tag is read before GetCurrentContainerTreeNode clears the list.
            folderFrom = GetCurrentContainerTreeNode(CType(lstContainer.SelectedItems(0).Tag, KNNode).ID)
            If folderFrom IsNot Nothing Then
                Dim containDia As KNDialogue = New KNDialogue
                containerTo = Nothing
                folderTo = Nothing
                selectedFolderID = ""

                'Get destination container and folder
                containDia.SelectContainerFolder(Me.m_project, containerTo, folderTo, selectedFolderID)

                ' Both the target container and folder are checked after the dialog, and nothing
                ' moves if either is Nothing; selectedFolderID serves below as the path argument
                ' of GetNodes.
                If Not (containerTo Is Nothing Or folderTo Is Nothing) Then
                    'Container and folder are selected
                    If Not (folderFrom.ParentID = folderTo.ID) Then
                        'If folderTo.ID is folderFrom.ParentID then nothing to do 

                        'Forbid to move a node to a container where it already exist as referenced or embedded
                        contents = containerTo.GetNodes(selectedFolderID, folderTo.ID)
                        ' The move is refused when the target folder already has an entry for the
                        ' same design node, or one with the same name.
                        For Each contentNode As KNContainerTreeNode In contents
                            If contentNode.DesignNodeID = folderFrom.DesignNodeID Or contentNode.Name = folderFrom.Name Then
                                KNMsgBox("CannotMove")
                                Call ShowFolderContent()
                                Exit Sub
                                'Folder already exists: stop process
                            End If
                        Next

                        ' ParentID is changed on the same entry object before it is added, so the
                        ' entry lands under folderTo.
                        folderFrom.ParentID = folderTo.ID
                        If containerTo.AddTreeNode(folderFrom) Is Nothing Then
                            'thisNode could not be added
                            KNMsgBox("CannotMove")
                        Else
                            ' Removing only after a successful add leaves the entry in its source
                            ' container when the add fails.
                            containerFrom.RemoveTreeNode(folderFrom)
                        End If
                    End If
                End If
            End If
            ' Reloads the list for the folder still selected in the tree, since
            ' GetCurrentContainerTreeNode emptied it.
            Call ShowFolderContent()
        End If
    End Sub

    ''' <summary>
    ''' Removes the first selected entry from the selected node's container after a Yes/No
    ''' confirmation, then reloads the folder's list, which GetCurrentContainerTreeNode had emptied.
    ''' </summary>
    Private Sub RemovMoveContainerContent()
        Dim selectedFolder As KNContainerTreeNode
        Dim selectedContainer As KNContainer

        If lstContainer.SelectedItems.Count() = 0 Then Exit Sub
        selectedContainer = CType(GetContainer(trvContainer.SelectedNode).Tag, KNContainer)
        If selectedContainer Is Nothing Then Exit Sub
        selectedFolder = GetCurrentContainerTreeNode(CType(lstContainer.SelectedItems(0).Tag, KNNode).ID)
        If selectedFolder Is Nothing Then Exit Sub
        If KNMsgBox("RemoveContainerNode", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            selectedContainer.RemoveTreeNode(selectedFolder)
        End If
        Call ShowFolderContent()
    End Sub

#End Region

#Region " handle Popups and ListViews "

    ''' <summary>
    ''' Opens the placing popup over a node type. mnuView is shared with lstContainer, so the move
    ''' and remove items are hidden here; while the general bar is disabled the whole menu is
    ''' disabled instead.
    ''' </summary>
    Private Sub lstNodeTypes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstNodeTypes.MouseDown
        ClosePopupMenus()
        If Not GeneralBar.Enabled Then
            mnuView.Enabled = False
            Exit Sub
        End If

        If Not Me.lstNodeTypes.GetItemAt(e.X, e.Y) Is Nothing Then
            mnuView.Enabled = True
            mnuView.SubItems.Item("mnuMoveTo").Visible = False
            mnuView.SubItems.Item("mnuRemoveFrom").Visible = False
            Dim nodeType As KNNodeType = CType(Me.lstNodeTypes.GetItemAt(e.X, e.Y).Tag, KNNodeType)
            ' Non-component types can always be placed, component types only when
            ' CanPlaceComponent is True; component and group types get no in-component or link
            ' items.
            mnuView.SubItems.Item("mnuPlaceBlock").Enabled = (Not nodeType.IsComponent) Or CanPlaceComponent
            mnuView.SubItems.Item("mnuPlaceBlockInComponent").Visible = (Not nodeType.IsComponent) And (Not nodeType.IsGroup)
            mnuView.SubItems.Item("mnuPlaceBlockAndLinkInComponent").Visible = False

            mnuView.SubItems.Item("mnuPlaceBlockAndLink").Visible = (Not nodeType.IsComponent) And (Not nodeType.IsGroup)
            mnuView.PopupMenu(Me.lstNodeTypes.PointToScreen(e.Location))
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked item's Name, read late-bound from sender, to the same actions as
    ''' the individual Click handlers further down.
    ''' </summary>
    Private Sub DotNetBarManager1_ItemClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles DotNetBarManager1.ItemClick
        Select Case sender.Name
            Case "mnuPlaceBlock"
                Me.Cursor = Cursors.WaitCursor
                ' Sends the Tag of the first selected item in the checked bar's list; this expects
                ' at least one selected item.
                RaiseEvent PlaceBlock(Me.CurrentView.SelectedItems(0).Tag)
                Me.Cursor = Cursors.Default
            Case "mnuPlaceBlockAndLink"
                Me.Cursor = Cursors.WaitCursor
                RaiseEvent PlaceBlockAndLink(Me.CurrentView.SelectedItems(0).Tag)
                Me.Cursor = Cursors.Default
            Case "mnuPlaceBlockInComponent"
                Me.Cursor = Cursors.WaitCursor
                RaiseEvent PlaceBlockInComponent(Me.CurrentView.SelectedItems(0).Tag)
                Me.Cursor = Cursors.Default
            Case "mnuPlaceBlockAndLinkInComponent"
                Me.Cursor = Cursors.WaitCursor
                RaiseEvent PlaceBlockAndLinkInComponent(Me.CurrentView.SelectedItems(0).Tag)
                Me.Cursor = Cursors.Default
            Case "mnuAddContainer"
                AddContainer()
            Case "mnuAddFolder"
                AddContainerFolder()
            Case "mnuRename"
                RenameContainerFolder()
            Case "mnuRefresh"
                ' Reloads the project's containers, then rebuilds the tree from them.
                If m_project IsNot Nothing Then
                    m_project.RefreshContainer()
                    SetupContainer()
                End If
            ' The CPM refresh only toggles the wait cursor.
            Case "mnuRefreshCPMFolder"
                Me.Cursor = Cursors.WaitCursor
                Me.Cursor = Cursors.Default
            Case "mnuPlaceCommonPractice"
                Me.Cursor = Cursors.WaitCursor
                RaiseEvent PlaceBlock(Me.CurrentView.SelectedItems(0).Tag)
                Me.Cursor = Cursors.Default
            Case "mnuMoveTo"
                MoveContainerContent()
            Case "mnuRemoveFrom"
                RemovMoveContainerContent()
        End Select
    End Sub

    ''' <summary>
    ''' Opens the status popup over the item, then reports the item's KNStatus through
    ''' StatusSelected without waiting for a menu choice.
    ''' </summary>
    Private Sub lstStatus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstStatus.MouseDown
        ClosePopupMenus()

        If Not Me.lstStatus.GetItemAt(e.X, e.Y) Is Nothing Then
            mnuStatus.PopupMenu(Me.lstStatus.PointToScreen(e.Location))
            RaiseEvent StatusSelected(CType(Me.lstStatus.GetItemAt(e.X, e.Y).Tag, KNStatus))
        End If
    End Sub

    ''' <summary>
    ''' Every selection change reloads the node list, including those made in code by ShowContainer
    ''' and AddContainerFolder.
    ''' </summary>
    Private Sub trvContainer_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvContainer.AfterSelect
        ShowFolderContent()
    End Sub

    ''' <summary>
    ''' Attaches the container popup to the tree only while a project is loaded. Over containersRoot
    ''' (Tag Nothing) only Add Container is enabled; over a container or folder, Add Folder and
    ''' Rename are enabled instead. A click on empty space keeps the previous states.
    ''' </summary>
    Private Sub trvContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvContainer.MouseDown
        ClosePopupMenus()
        If m_project Is Nothing Then
            Call Me.DotNetBarManager1.SetContextMenuEx(Me.trvContainer, "")
        Else
            Call Me.DotNetBarManager1.SetContextMenuEx(Me.trvContainer, "mnuContainer")
        End If
        Dim aNode As TreeNode
        aNode = Me.trvContainer.GetNodeAt(e.X, e.Y)
        If Not aNode Is Nothing Then

            If aNode.Tag Is Nothing Then
                Me.mnuContainer.SubItems.Item("mnuAddContainer").Enabled = True
                Me.mnuContainer.SubItems.Item("mnuAddFolder").Enabled = False
                Me.mnuContainer.SubItems.Item("mnuRename").Enabled = False
            Else
                Me.mnuContainer.SubItems.Item("mnuAddContainer").Enabled = False
                Me.mnuContainer.SubItems.Item("mnuAddFolder").Enabled = True
                Me.mnuContainer.SubItems.Item("mnuRename").Enabled = True
            End If
        End If
    End Sub

    Private Sub lstCPM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Shows mnuView with the move and remove items visible; the placing items keep whatever state
    ''' the last lstNodeTypes_MouseDown or SetMenu gave them.
    ''' </summary>
    Private Sub lstContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstContainer.MouseDown
        Call ClosePopupMenus()
        If Not lstContainer.GetItemAt(e.X, e.Y) Is Nothing Then
            mnuView.SubItems.Item("mnuMoveTo").Visible = True
            mnuView.SubItems.Item("mnuRemoveFrom").Visible = True
            mnuView.PopupMenu(lstContainer.PointToScreen(e.Location))
        End If
    End Sub

    Private Sub lstStatus_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstStatus.MouseMove
    End Sub

    Private Sub lstNodeTypes_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstNodeTypes.MouseMove
    End Sub

    ''' <summary>
    ''' Swaps between the normal icons and a greyed copy when the list's Enabled state changes; each
    ''' disable builds a new greyed list through DisableImage.
    ''' </summary>
    Private Sub lstNodeTypes_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstNodeTypes.EnabledChanged
        If Me.lstNodeTypes.Enabled Then
            Me.lstNodeTypes.LargeImageList = m_imageNodeType
            Me.lstNodeTypes.BackColor = Color.FromArgb(255, 223, 237, 254)
            Me.lstNodeTypes.ForeColor = Control.DefaultForeColor
        Else
            Me.lstNodeTypes.BackColor = Control.DefaultBackColor
            Me.lstNodeTypes.ForeColor = Color.Gray
            Me.lstNodeTypes.LargeImageList = DisableImage(m_imageNodeType)
            Me.lstNodeTypes.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns a greyed 43x29 copy of in_imageList, or an empty list for Nothing. Each pixel
    ''' becomes the average of its red, green and blue, with alpha 220; (30, 60, 90) becomes alpha
    ''' 220 with all three channels 60. Black is the transparent colour of the result.
    ''' </summary>
    Private Function DisableImage(ByVal in_imageList As ImageList) As ImageList
        Dim anImageList As ImageList = New ImageList
        If in_imageList Is Nothing Then Return anImageList

        anImageList.ImageSize = New Size(43, 29)
        anImageList.ColorDepth = ColorDepth.Depth32Bit
        anImageList.TransparentColor = Color.Black
        For Each anImage As Image In in_imageList.Images
            Dim bitmap As Bitmap = New Bitmap(anImage)
            Dim i, j As Integer
            Dim aPixel As Color
            Dim newColor As Integer
            For j = 0 To bitmap.Size.Height - 1
                ' An exception while processing a row skips only the rest of that row; the next
                ' row goes on.
                Try
                    For i = 0 To bitmap.Size.Width - 1
                        aPixel = bitmap.GetPixel(i, j)
                        newColor = aPixel.R
                        newColor += aPixel.G
                        newColor += aPixel.B
                        ' The division gives a fraction that is rounded back to an Integer; 10 +
                        ' 20 + 31 = 61 becomes 20.
                        newColor /= 3
                        bitmap.SetPixel(i, j, Color.FromArgb(220, newColor, newColor, newColor))
                    Next
                Catch ex As Exception
                    i = 0
                End Try
            Next
            anImageList.Images.Add(CType(bitmap, Image))
        Next
        Return anImageList
    End Function

    ''' <summary>
    ''' Sets the list's tooltip to the hovered node's DisplayText, headed by its document's
    ''' DisplayName and a dashed line when the node has a legacy document; away from items the
    ''' tooltip is cleared.
    ''' </summary>
    Private Sub lstContainer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstContainer.MouseMove
        Dim item As ListViewItem = lstContainer.GetItemAt(e.X, e.Y)
        If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then
            Dim node As KNNode = CType(item.Tag, KNNode)
            Dim toolTipText As String
            If node.LegacyObject IsNot Nothing AndAlso node.LegacyObject.Document IsNot Nothing Then
                toolTipText = node.LegacyObject.Document.DisplayName + vbCrLf + "-----------" + vbCrLf + node.DisplayText
            Else
                toolTipText = node.DisplayText
            End If
            ToolTip1.SetToolTip(Me.lstContainer, toolTipText)
        Else
            ToolTip1.SetToolTip(Me.lstContainer, "")
        End If
    End Sub

#End Region

#Region " Handle Menu Clicks "


    ''' <summary>
    ''' These Click handlers raise the same events as DotNetBarManager1_ItemClick1, with the wait
    ''' cursor shown while the listeners run.
    ''' </summary>
    Private Sub mnuPlaceBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaceBlock.Click
        Me.Cursor = Cursors.WaitCursor
        RaiseEvent PlaceBlock(Me.CurrentView.SelectedItems(0).Tag)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuPlaceBlockAndLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaceBlockAndLink.Click
        Me.Cursor = Cursors.WaitCursor
        RaiseEvent PlaceBlockAndLink(Me.CurrentView.SelectedItems(0).Tag)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuPlaceBlockInComponent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaceBlockInComponent.Click
        Me.Cursor = Cursors.WaitCursor
        RaiseEvent PlaceBlockInComponent(Me.CurrentView.SelectedItems(0).Tag)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuPlaceBlockAndLinkInComponent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaceBlockAndLinkInComponent.Click
        Me.Cursor = Cursors.WaitCursor
        RaiseEvent PlaceBlockAndLinkInComponent(Me.CurrentView.SelectedItems(0).Tag)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuMoveTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveTo.Click
        Call MoveContainerContent()
    End Sub

    Private Sub mnuRemoveFrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveFrom.Click
        Call RemovMoveContainerContent()
    End Sub

    Private Sub mnuAddContainer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddContainer.Click
        AddContainer()
    End Sub

    Private Sub mnuAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddFolder.Click
        AddContainerFolder()
    End Sub

    Private Sub mnuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRename.Click
        RenameContainerFolder()
    End Sub

    ''' <summary>
    ''' Same refresh as the mnuRefresh case of the manager's handler: reload containers, then
    ''' rebuild the tree.
    ''' </summary>
    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        If m_project IsNot Nothing Then
            m_project.RefreshContainer()
            SetupContainer()
        End If
    End Sub

    ''' <summary>
    ''' Common-practice placing raises the ordinary PlaceBlock event with the selected Tag.
    ''' </summary>
    Private Sub mnuPlaceCommonPractice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaceCommonPractice.Click
        Me.Cursor = Cursors.WaitCursor
        RaiseEvent PlaceBlock(Me.CurrentView.SelectedItems(0).Tag)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Only toggles the wait cursor.
    ''' </summary>
    Private Sub mnuRefreshCPMFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshCPMFolder.Click
        Me.Cursor = Cursors.WaitCursor
        Me.Cursor = Cursors.Default
    End Sub

#End Region

    'The pupup menu must be closed when leaving the tool box.
    Private Sub OnLeaveToolBox(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Leave, lstNodeTypes.Leave, lstStatus.Leave, lstContainer.Leave, trvContainer.Leave
        ClosePopupMenus()
    End Sub

    'The pupup menu must be closed when changing the tool box panel.
    Private Sub OnToolBoxPanelChange(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.PanelChangingEventArgs) Handles ToolBox.PanelChanging
        ClosePopupMenus()
    End Sub
End Class
End Namespace
