Imports System.Drawing.Drawing2D
Imports DMDatabase
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class BlockFilterMk2
    Inherits System.Windows.Forms.UserControl

#Region "Interface"

#Region "Public Functions, Declarations and Properties"

    ''' <summary>
    ''' the current depth to display
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Depth() As Integer
        Get
            ' Depth is 0 while the control is not created yet, and Integer.MaxValue when its text
            ' does not parse (for example, empty), so an unreadable entry means no depth limit
            ' rather than depth 0.
            Dim DepthValue As Integer = 0
            If Not DepthFilter_NumericUpDown Is Nothing Then ' check if control has been initialized
                If Not Integer.TryParse(DepthFilter_NumericUpDown.Text, DepthValue) Then
                    DepthValue = Integer.MaxValue ' set to MaxValue if nothing reasonable has been defined 
                End If
            End If
            Return DepthValue
        End Get
    End Property

    ''' <summary>
    ''' the current display mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayMode() As BlockFilterMode
        Get
            Return m_displayMode
        End Get
    End Property

    ''' <summary>
    ''' the current Design Map
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DesignMap() As KNDesignMap
        Get
            Return Me.m_Designmap
        End Get
    End Property

    ''' <summary>
    ''' the defined relations
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property RelationEnabled(ByVal key As String) As Boolean
        Get
            ' The getter is False until a baseline exists. Keys are tree paths like "a\b",
            ' matching GetRelationNodeByPath.
            If m_lastAppliedRelation Is Nothing Then Return False
            Return m_lastAppliedRelation.ContainsKey(key)
        End Get
        Set(ByVal value As Boolean)
            ' ApplyCurrentRelations runs first and resets all check boxes to the last applied set,
            ' which discards unapplied edits in the tree. Setting the requested node before that
            ' reset would lose it.
            Dim rtn As TreeNode = GetRelationNodeByPath(key)
            If Not rtn Is Nothing Then

                ApplyCurrentRelations()

                rtn.Checked = value
                UpdateChecksInRelationsTreeByNode(rtn)

                ' The tree state after this change becomes the applied baseline, so
                ' HasRelationsChanged reports no pending change.
                m_lastAppliedRelation = GetCurrentEnabledRelations()
            End If
        End Set
    End Property

    ''' <summary>
    ''' set the applications for the Block filter 
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property AppList() As ArrayList
        Set(ByVal value As ArrayList)
            ' Clearing and disabling first means a null or empty list leaves the combo empty and
            ' disabled, and ApplyAppFilter then exits on the missing selection.
            AppFilter_ComboBox.Items.Clear()
            AppFilter_ComboBox.Enabled = False
            If Not (value Is Nothing) Then
                If value.Count > 0 Then
                    AppFilter_ComboBox.Enabled = True
                    AppFilter_ComboBox.Items.AddRange(value.ToArray())
                    ' Selecting the first entry raises SelectedIndexChanged, which refreshes the
                    ' button states.
                    AppFilter_ComboBox.SelectedIndex = 0
                End If
            End If
        End Set


    End Property

    ''' <summary>
    ''' Get/Set the project this controls knows about
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Project() As KNProject
        Get
            Return m_project
        End Get
        Set(ByVal value As KNProject)
            m_project = value
            ' Every assignment reloads the KDM filter, even when the same project is assigned
            ' again.
            LoadKDMFilter(False)
        End Set
    End Property

    ''' <summary>
    ''' depth of the KDM filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property KDMDepth() As Integer
        Get
            Dim result As Integer = 0
            ' The text is parsed instead of reading Value, and an unparseable entry reads as 0.
            If Not Integer.TryParse(BlockFilter_Associated_DepthUpDownControl.Text, result) Then result = 0
            Return result
        End Get
        Set(ByVal value As Integer)
            ' Negative values are clamped to 0. Values outside the control's Minimum/Maximum still
            ' make NumericUpDown.Value throw ArgumentOutOfRangeException.
            BlockFilter_Associated_DepthUpDownControl.Value = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>
    ''' get the currently selected KDMs
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property KDMFilter() As ArrayList
        Get
            Dim result As ArrayList = New ArrayList
            Dim item As System.Windows.Forms.ListViewItem
            ' The result is a new list of the checked items' Tag values, and it is empty when
            ' nothing is checked.
            For Each item In BlockFilter_Associated_ListView.CheckedItems
                result.Add(item.Tag)
            Next item
            Return result
        End Get
    End Property

    Private ReadOnly Property AllNodeIDs() As ArrayList
        Get
            ' The ID list is built once, on first read, from the map's nodes at that moment, and
            ' is reused after that.
            If m_allIDsList Is Nothing Then
                m_allIDsList = New ArrayList
                Dim node As KNDesignMapNode
                For Each node In DesignMap.Nodes
                    m_allIDsList.Add(node.ID)
                Next node
            End If
            Return m_allIDsList
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Hide button for Name Filter clicked, trigger hide action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NameFilter_HideButton_Click(sender As Object, e As EventArgs) Handles NameFilter_HideButton.Click
        ApplyNameFilter(False)
    End Sub

    ''' <summary>
    ''' Show button for Name Filter clicked, trigger display action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ButtonItemFNameShow_Click(sender As Object, e As EventArgs) Handles NameFilter_ShowButton.Click
        ApplyNameFilter(True)
    End Sub

    ''' <summary>
    ''' Apply the Design Map 'Name' filter 
    ''' </summary>
    ''' <param name="showMatching">True - show matching Blocks and select them; False - Hide matching Blocks</param>
    ''' <remarks></remarks>
    Private Sub ApplyNameFilter(ByVal showMatching As Boolean)

        ' Several patterns are separated by ";", so "a;b" tests each node against "a" and then
        ' "b".
        Dim filters As String() = NameFilter_TextBox.Text.Split(";"c)
        Dim filteredNodes As New ArrayList

        For Each node As KNDesignMapNode In DesignMap.Nodes
            For Each filterText As String In filters
                ' Nodes without a KNNode never match.
                If Not node.KNNode Is Nothing Then
                    If DoesTextMatchCriteria(node.KNNode.DisplayText, filterText) _
            OrElse DoesTextMatchCriteria(node.KNNode.ShortText, filterText) Then
                        filteredNodes.Add(node.ID)

                        ' Exit For stops after the first matching pattern, so a node's ID is added
                        ' at most once even if several patterns match.
                        Exit For
                    End If
                End If
            Next
        Next

        ' Show both shows and selects the matches. Hide only hides them. Non-matching blocks are
        ' left as they are in both cases.
        If showMatching Then
            RaiseEvent ShowBlocks(filteredNodes)
            RaiseEvent SelectBlocks(filteredNodes, True, False)
        Else
            RaiseEvent HideBlocks(filteredNodes, False)
        End If

    End Sub


    ''' <summary>
    ''' Name Filter Text value changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NameFilter_TextBox_TextChanged(sender As Object, e As EventArgs) Handles NameFilter_TextBox.TextChanged
        ' The buttons stay disabled while the text is empty, so a filter never runs without a
        ' pattern.
        Dim enabled As Boolean = NameFilter_TextBox.Text.Length > 0
        NameFilter_ShowButton.Enabled = enabled
        NameFilter_HideButton.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Name Filter bar expanded or collapsed, resize the Blocks control
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExplorerBarGroupItemFileNameFilter_ExpandChange(sender As Object, e As EventArgs)
        ResizeBlocksControl()
    End Sub

    ''' <summary>
    ''' Hide button for App Filter clicked, trigger hide action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AppFilter_HideButton_Click(sender As Object, e As EventArgs) Handles AppFilter_HideButton.Click
        ApplyAppFilter(False)
    End Sub

    ''' <summary>
    ''' Show button for App Filter clicked, trigger display action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AppFilter_ShowButton_Click(sender As Object, e As EventArgs) Handles AppFilter_ShowButton.Click
        ApplyAppFilter(True)
    End Sub

    ''' <summary>
    ''' Apply the Design Map application filter
    ''' </summary>
    ''' <param name="showMatching">True - always display Blocks; False - Hide Blocks</param>
    ''' <remarks></remarks>
    Private Sub ApplyAppFilter(ByVal showMatching As Boolean)
        ' With no selected application (empty list) there is nothing to filter against.
        If (AppFilter_ComboBox.SelectedItem Is Nothing) Then
            Exit Sub
        End If

        Dim filteredNodes As New ArrayList
        For Each dsmrec As KNDesignMapNode In DesignMap.Nodes
            ' Records without a legacy object are skipped.
            If dsmrec Is Nothing Or dsmrec.LegacyObject Is Nothing Then
                Continue For
            End If

            Dim appLinker As ApplicationLinker = g_applicationLinkers().GetApplicationLinker(dsmrec.LegacyObject.LegacyObjectType)
            ' A node whose legacy type has no linker never matches.
            If appLinker IsNot Nothing Then
                If appLinker.DoesApplicationApply(dsmrec.LegacyObject, AppFilter_ComboBox.SelectedItem) Then
                    filteredNodes.Add(dsmrec.ID)
                End If
            End If
        Next

        If showMatching Then
            RaiseEvent ShowBlocks(filteredNodes)
            RaiseEvent SelectBlocks(filteredNodes, True, False)
        Else
            RaiseEvent HideBlocks(filteredNodes, False)
        End If
    End Sub

    ''' <summary>
    ''' Application Filter bar expanded or collapsed, resize the Blocks control
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExplorerBarGroupItemAppFilter_ExpandChange(sender As Object, e As EventArgs)
        ResizeBlocksControl()
    End Sub

    ''' <summary>
    ''' A selection change re-evaluates which buttons are enabled.
    ''' </summary>
    Private Sub AppFilter_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AppFilter_ComboBox.SelectedIndexChanged
        EnableButtons()
    End Sub

    ''' <summary>
    ''' Show the selected Nesting depth
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DepthFilter_ApplyButton_Click(sender As Object, e As EventArgs) Handles DepthFilter_ApplyButton.Click
        RaiseEvent DepthChanged()
    End Sub

    ''' <summary>
    ''' Show All Depth toolbar button clicked, apply "0" depth requested
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DepthFilter_ShowAllButton_Click(sender As Object, e As EventArgs) Handles DepthFilter_ShowAllButton.Click
        ' Writing "0" to Text makes Depth read 0 before listeners handle DepthChanged.
        DepthFilter_NumericUpDown.Text = "0"
        RaiseEvent DepthChanged()
    End Sub

    ''' <summary>
    ''' Nesting filter expanded or collapsed - set Block control size
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExplorerBarGroupItemNestingFilter_ExpandChange(sender As Object, e As EventArgs)
        ResizeBlocksControl()
    End Sub

    ''' <summary>
    ''' depth value changed, store it to the registry
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DepthFilter_NumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles DepthFilter_NumericUpDown.ValueChanged
        ' Every value change is written to the user's registry at once. This handler assumes the
        ' sender is a NumericUpDown.
        Dim upDown As NumericUpDown = DirectCast(sender, NumericUpDown)
        DepthFilter_StoreDepth(CInt(upDown.Value))
    End Sub

    ''' <summary>
    ''' load the last used depth from the Registry 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DepthFilter_LoadInitialValue()
        If DepthFilter_NumericUpDown IsNot Nothing Then
            Dim DepthValue As Object
            Dim DSKey As RegistryKey
            ' CreateSubKey opens the key under HKEY_CURRENT_USER or creates it, so the first run
            ' does not fail on a missing key.
            DSKey = Registry.CurrentUser.CreateSubKey("Software\Bentley\ProjectWise Dependency Service")
            DepthValue = DSKey.GetValue("BlockFilterDepth")
            DSKey.Close()

            ' GetValue returns Nothing when the value was never stored; the control then keeps its
            ' designer default.
            If DepthValue IsNot Nothing Then
                DepthFilter_NumericUpDown.Text = DepthValue.ToString
            End If

        End If

    End Sub

    ''' <summary>
    ''' store the current depth value to the registry
    ''' </summary>
    ''' <param name="newValue"></param>
    ''' <remarks></remarks>
    Private Sub DepthFilter_StoreDepth(ByVal newValue As Integer)
        Dim DSKey As RegistryKey
        DSKey = Registry.CurrentUser.CreateSubKey("Software\Bentley\ProjectWise Dependency Service")
        ' An Integer value is stored as a DWORD.
        DSKey.SetValue("BlockFilterDepth", newValue)
        DSKey.Close()
    End Sub

    ''' <summary>
    ''' adds the currently defined relations to the history
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ApplyCurrentRelations()

        ' This resets the root and second-level check boxes to whether their path is in the last
        ' applied set. Deeper levels are not touched.
        If m_lastAppliedRelation Is Nothing Then m_lastAppliedRelation = New SortedList

        Dim rootNode As TreeNode

        For Each rootNode In Relations_TreeView.Nodes

            ' add parent node 
            rootNode.Checked = m_lastAppliedRelation.ContainsKey(GetRelationPathByNode(rootNode))

            ' add sub nodes
            Dim subNode As TreeNode
            For Each subNode In rootNode.Nodes
                subNode.Checked = m_lastAppliedRelation.ContainsKey(GetRelationPathByNode(subNode))
            Next subNode

        Next rootNode

        ' The tree now matches the applied set, so there is nothing to apply.
        Relations_ApplyButton.Enabled = False
    End Sub

    ''' <summary>
    ''' Initialize the "Look for" relationship filtering options.  Set from previous exit state OR set 
    ''' to default values
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadRelations()

        ' The design navigator mode has no relations tree to set up.
        If DisplayMode = BlockFilterMode.DesignNavigator Then Exit Sub


        ' Once the tree has been built, only the KDM children are added or removed, depending on
        ' the connection.
        If Relations_TreeView.Nodes.Count > 0 Then


            Dim client As KNClient = g_system.GetClient()
            Dim isConnnected As Boolean = False

            If client IsNot Nothing Then
                isConnnected = client.IsConnected
            End If

            If isConnnected Then

                Dim relTo_KDM As TreeNode = GetRelationNodeByPath(REFTO_KDM)
                ' Only the ref-to KDM node is checked for existence. The ref-by one is added and
                ' removed together with it, so both are present or both are absent.
                If relTo_KDM Is Nothing Then
                    Dim refTo As TreeNode = GetRelationNodeByPath(_REFTO)
                    refTo.Nodes.Add(_KDM, GetLocalizedString("RelationKDM"), _KDM).SelectedImageKey = _KDM
                    Dim refBy As TreeNode = GetRelationNodeByPath(_REFBY)
                    refBy.Nodes.Add(_KDM, GetLocalizedString("RelationKDM"), _KDM).SelectedImageKey = _KDM

                    ' A newly added KDM child takes its parent's checked state.
                    If refTo.Checked Then
                        GetRelationNodeByPath(REFTO_KDM).Checked = True
                    End If
                    If refBy.Checked Then
                        GetRelationNodeByPath(REFBY_KDM).Checked = True
                    End If

                End If
            Else
                Dim nodeMaster As TreeNode = GetRelationNodeByPath(REFTO_KDM)
                If nodeMaster IsNot Nothing Then
                    nodeMaster.Remove()
                End If
                nodeMaster = GetRelationNodeByPath(REFBY_KDM)
                If nodeMaster IsNot Nothing Then
                    nodeMaster.Remove()
                End If
            End If

            ' After the structural change, the current checks become the baseline, so Apply is
            ' disabled.
            m_lastAppliedRelation = GetCurrentEnabledRelations() ' set last selected to current active values
            UpdateApplyRelationsButtonStatus()

        Else


            ' First build: old images are dropped before the icons are reloaded.
            If Not Relations_TreeView.ImageList Is Nothing Then
                Relations_TreeView.ImageList.Images.Clear()
            End If

            Dim nodeTypes As KNNodeTypes
            nodeTypes = g_system.GetNodeTypes
            If Not nodeTypes Is Nothing Then
                AddRelationsIcon(nodeTypes, _MODEL)
                AddRelationsIcon(nodeTypes, _C3DPROJECT)
                AddRelationsIcon(nodeTypes, _MASTER)
                AddRelationsIcon(nodeTypes, _LINKSET)
                AddRelationsIcon(nodeTypes, _SET)
                AddRelationsIcon(nodeTypes, _KDM)
            End If

            ' AddRelationsIcon creates the ImageList only when at least one node type was found,
            ' so it is created here otherwise.
            If Relations_TreeView.ImageList Is Nothing Then
                Relations_TreeView.ImageList = New ImageList
                Relations_TreeView.ImageList.ImageSize = New System.Drawing.Size(16, 16)
                Relations_TreeView.ImageList.ColorDepth = ColorDepth.Depth32Bit
            End If
            Relations_TreeView.ImageList.Images.Add(_REFTO, LocalizedResourceManager.GetObject("arrow_left_green"))
            Relations_TreeView.ImageList.Images.Add(_REFBY, LocalizedResourceManager.GetObject("arrow_right_green"))
            Relations_TreeView.Nodes.Add(_MODEL, GetLocalizedString("RelationModels"), _MODEL).SelectedImageKey = _MODEL
            ' The C3D project node uses the master image.
            Relations_TreeView.Nodes.Add(_C3DPROJECT, GetLocalizedString("C3dProjects"), _MASTER).SelectedImageKey = _MASTER
            Dim refToNode As TreeNode = Relations_TreeView.Nodes.Add(_REFTO, GetLocalizedString("RelationRefTo"))
            Dim refByNode As TreeNode = Relations_TreeView.Nodes.Add(_REFBY, GetLocalizedString("RelationRefBy"))

            AddRelTreeSubNodes(refToNode)
            AddRelTreeSubNodes(refByNode)

            refToNode.ImageKey = _REFTO
            refToNode.SelectedImageKey = _REFTO
            refByNode.ImageKey = _REFBY
            refByNode.SelectedImageKey = _REFBY

            ' The default selection follows the ref-to master, link set, set and KDM relations.
            GetRelationNodeByPath(REFTO_MASTER).Checked = True
            GetRelationNodeByPath(REFTO_MASTER).Checked = True
            GetRelationNodeByPath(REFTO_LINKSET).Checked = True
            GetRelationNodeByPath(REFTO_SET).Checked = True
            GetRelationNodeByPath(REFTO_KDM).Checked = True

            UpdateChecksInRelationsTreeByNode(GetRelationNodeByPath(REFTO_MASTER))
            UpdateChecksInRelationsTreeByNode(GetRelationNodeByPath(REFBY_MASTER))

            GetRelationNodeByPath(_REFTO).Expand()

            m_lastAppliedRelation = GetCurrentEnabledRelations()
            UpdateApplyRelationsButtonStatus()

        End If


    End Sub

    ''' <summary>
    ''' adds icons to the relations tree
    ''' </summary>
    ''' <param name="nodeTypes"></param>
    ''' <param name="typeName"></param>
    ''' <remarks></remarks>
    Private Sub AddRelationsIcon(ByVal nodeTypes As KNNodeTypes, ByVal typeName As String)

        If nodeTypes Is Nothing Then Exit Sub

        ' The node type id is chosen by typeName. _MASTER and _C3DPROJECT share the same id and so
        ' get the same picture.
        Dim nodeTypeValue As String = ""
        Select Case typeName
            Case _MASTER
                nodeTypeValue = "100"
            Case _LINKSET
                nodeTypeValue = "101"
            Case _SET
                nodeTypeValue = "102"
            Case _KDM
                nodeTypeValue = "103"
            Case _MODEL
                nodeTypeValue = "104"
            Case _C3DPROJECT
                nodeTypeValue = "100"

        End Select

        Dim nodeType As KNNodeType
        nodeType = nodeTypes.GetNodeType(nodeTypeValue)
        If nodeType IsNot Nothing Then
            ' The ImageList is created on first use, at 16x16 pixels with 32-bit colour.
            If Relations_TreeView.ImageList Is Nothing Then
                Relations_TreeView.ImageList = New ImageList
                Dim defaultSize As Integer = 16
                Relations_TreeView.ImageList.ImageSize = New System.Drawing.Size(defaultSize, defaultSize)
                Relations_TreeView.ImageList.ColorDepth = ColorDepth.Depth32Bit
            End If
            ' if no image found then add an empty image to keep the tree structure
            If Relations_TreeView.ImageList.Images.Empty Then
                Dim bmp As New Bitmap(16, 16)
                Relations_TreeView.ImageList.Images.Add("Empty", bmp)
            End If
            If Not nodeType.BlockPicture Is Nothing Then
                ' The image is stored under typeName, which tree nodes use as their ImageKey.
                ' Types without a picture get no entry.
                Relations_TreeView.ImageList.Images.Add(typeName, nodeType.BlockPicture)
            End If
        End If

    End Sub

    ''' <summary>
    ''' adds the sub nodes to the relations tree
    ''' </summary>
    ''' <param name="trvNode"></param>
    ''' <remarks></remarks>
    Private Sub AddRelTreeSubNodes(ByVal trvNode As TreeNode)
        ' A parent node uses the blank image to stay aligned with image-bearing nodes. Callers may
        ' overwrite this key afterwards, as LoadRelations does.
        trvNode.ImageKey = "Empty"
        trvNode.SelectedImageKey = "Empty"
        Dim subNodes As TreeNodeCollection = trvNode.Nodes

        With subNodes
            ' The node Name is the path segment used by GetRelationNodeByPath, so localized
            ' captions never affect lookups.
            .Add(_MASTER, GetLocalizedString("RelationReference"), _MASTER).SelectedImageKey = _MASTER
            .Add(_LINKSET, GetLocalizedString("RelationLinkSet"), _LINKSET).SelectedImageKey = _LINKSET
            .Add(_SET, GetLocalizedString("RelationSet"), _SET).SelectedImageKey = _SET
            .Add(_KDM, GetLocalizedString("RelationKDM"), _KDM).SelectedImageKey = _KDM
        End With
    End Sub

    ''' <summary>
    ''' Enable the "Apply" button if the relations have changed
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateApplyRelationsButtonStatus()
        Relations_ApplyButton.Enabled = HasRelationsChanged()
    End Sub

    ''' <summary>
    ''' With no baseline, any checked relation counts as a change. Otherwise equal counts with every
    ''' current key present in the baseline means the sets are the same. Example: baseline {A,B} and
    ''' current {A,C} have 2 = 2, but C is missing, so the result is True.
    ''' </summary>
    Private Function HasRelationsChanged() As Boolean

        Dim enabledRelations As SortedList = GetCurrentEnabledRelations()
        If m_lastAppliedRelation Is Nothing Then
            Return (0 < enabledRelations.Count)
        Else
            If m_lastAppliedRelation.Count <> enabledRelations.Count Then
                Return True
            Else
                For Each key As String In enabledRelations.Keys
                    If Not m_lastAppliedRelation.ContainsKey(key) Then Return True
                Next
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' retrieve the node at the passed in path, the keys of each level separated by "\"
    ''' </summary>
    ''' <param name="key">path of the node to look for, starting at the root level (main tree)</param>
    ''' <returns>node that matches the path on successful call, otherwise, Nothing</returns>
    ''' <remarks></remarks>
    Private Function GetRelationNodeByPath(ByVal key As String) As TreeNode

        ' "a\b" looks for a root node named "a" and then for its child named "b". Matching uses
        ' Name, not Text.
        Dim keysToSearch() As String = key.Split("\"c)
        Dim trvNode As TreeNode = Nothing

        Dim trvNodes As TreeNodeCollection = Relations_TreeView.Nodes

        Dim currentKey As String = Nothing
        Dim subNode As TreeNode = Nothing

        For Each currentKey In keysToSearch
            If trvNodes Is Nothing Then
                trvNode = Nothing
                Exit For
            End If
            For Each subNode In trvNodes
                If subNode.Name = currentKey Then
                    trvNode = subNode
                    trvNodes = subNode.Nodes
                    Exit For
                Else
                    trvNode = Nothing
                End If
            Next
        Next

        Return trvNode

    End Function

#End Region


End Class
