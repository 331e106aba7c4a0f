' Keeps a graph group: a node on the diagram surface that holds child nodes and links, mirrors its
' membership into a design-map group, and draws itself either collapsed or expanded. Edits
' (AddNode, AddLink, RemoveNode, RemoveLink) change m_children and the design-map group together
' and set m_needLayOut. LayOut, Expand and Collapse then apply the current display state by
' positioning and sizing the group, running a KNGLayOut pass when one is pending, redrawing the
' children and re-mapping their links. Groups whose design-map group uses the Reconstruct style
' hand expand and collapse to that design-map group and resync the whole graph. An optional
' KNGOpNode follows the group's visibility and sits at its bottom-right corner while the group is
' collapsed.
Imports System.Runtime.InteropServices
Imports DranoTo
Imports Lassalle.Flow

''' <summary>
''' Sealed out of COM, and a KNGNode itself, so a group is drawn and linked like any other node
''' while also owning children.
''' </summary>
<ComVisible(False)> Public Class KNGGroup
    Inherits KNGNode

    ''' <summary>
    ''' Holds both KNGNode and KNGLink members; loops that only care about nodes filter by type.
    ''' </summary>
    Protected m_children As ArrayList = New ArrayList()
    Protected m_canExpand As Boolean = True
    Protected m_canUngroup As Boolean = True
    Protected m_canCollapse As Boolean = True
    Protected m_canRelease As Boolean = True
    Protected m_canEdit As Boolean = True
    Protected m_canAddChildren As Boolean = True
    Protected m_canRemoveChildren As Boolean = True
    ''' <summary>
    ''' Design-map group this graph group mirrors; when Nothing, edits change only the graph side.
    ''' </summary>
    Protected m_hasADesignMap As Boolean = False
    Protected m_nodeGroup As KNDesignMapNodeGroup

    ''' <summary>
    ''' Set by every edit and by orientation or root changes, and cleared only by m_LayOut after a
    ''' layout pass, so a pending layout survives until the next expand.
    ''' </summary>
    Protected m_needLayOut As Boolean = True
    Protected m_expandSize As SizeF
    ''' <summary>
    ''' Positions remembered separately for each display state, so switching state returns the group
    ''' to where it last stood in that state.
    ''' </summary>
    Protected m_collapseLocation As PointF
    Protected m_collapseSize As SizeF
    Protected m_expandedLocation As PointF
    Private m_orientation As KNDesignMapView.enumOrientation
    Protected m_beingEdit As Boolean = False
    Protected m_root As KNGNode
    Protected m_expandedWhenChange As Boolean = False
    Protected m_expandDisplay As KNNodeDisplayProperty
    Private m_OpNode As KNGOpNode
    ''' <summary>
    ''' Sealed override that passes straight to the base, so subclasses cannot change how the
    ''' group's position is stored.
    ''' </summary>
    Public NotOverridable Overrides Property Location As PointF
        Get
            Return MyBase.Location
        End Get
        Set(value As PointF)
            MyBase.Location = value
        End Set
    End Property
    Public Property ExpandSize As SizeF
        Get
            Return m_expandSize
        End Get
        Set(value As SizeF)
            m_expandSize = value
        End Set
    End Property
    Public ReadOnly Property OPNode As KNGOpNode
        Get
            Return m_OpNode
        End Get
    End Property

    Friend Property NeedLayOut As Boolean
        Get
            Return m_needLayOut
        End Get
        Set(value As Boolean)
            m_needLayOut = value
        End Set
    End Property

    Public Property Orientation As KNDesignMapView.enumOrientation
        Get
            Return m_orientation
        End Get
        Set(value As KNDesignMapView.enumOrientation)
            ' Only stores the value; nothing is re-laid out until LayOut or Expand runs.
            If value <> m_orientation Then
                m_orientation = value

            End If
        End Set
    End Property
    Public Property CollapseLocation As PointF
        Get
            ' PointF.IsEmpty is true at (0,0), so a group really placed at the origin is treated
            ' as having no remembered position and falls back to Location.
            If m_collapseLocation.IsEmpty Then
                Return Location
            Else
                Return m_collapseLocation
            End If
        End Get
        Set(value As PointF)
            m_collapseLocation = value
        End Set
    End Property
    Public Property ExpandedLocation As PointF
        Get
            If m_expandedLocation.IsEmpty Then
                Return Location
            Else
                Return m_expandedLocation
            End If
        End Get
        Set(value As PointF)
            m_expandedLocation = value
        End Set
    End Property
    Public Property NodeGroup As KNDesignMapNodeGroup
        Get
            Return m_nodeGroup
        End Get
        Set(value As KNDesignMapNodeGroup)
            m_nodeGroup = value
        End Set
    End Property
    Public Overridable Property Children As ArrayList
        Get
            Return m_children
        End Get
        Set(value As ArrayList)
            m_children = value
        End Set
    End Property
    Public Overridable ReadOnly Property IsExpanded As Boolean
        Get
            Return m_displayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup
        End Get
    End Property
    Public Overridable ReadOnly Property IsCollapseed As Boolean
        Get
            Return m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup
        End Get
    End Property
    Public Overridable ReadOnly Property IsGrouped As Boolean
        Get
            Return (m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup) Or (m_displayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup)
        End Get
    End Property
    ''' <summary>
    ''' Expanding is offered only while collapsed, whatever the stored flag says.
    ''' </summary>
    Public Overridable Property CanExpand As Boolean
        Get
            Return m_canExpand And IsCollapseed
        End Get
        Set(value As Boolean)
            m_canExpand = value
        End Set
    End Property
    ''' <summary>
    ''' Collapsing is offered only while expanded.
    ''' </summary>
    Public Overridable Property CanCollapse As Boolean
        Get
            Return m_canCollapse And IsExpanded
        End Get
        Set(value As Boolean)
            m_canCollapse = value
        End Set
    End Property
    Public Overridable Property CanEdit As Boolean
        Get
            Return m_canEdit
        End Get
        Set(value As Boolean)
            m_canEdit = value
        End Set
    End Property
    Public Overridable Property CanAddChild As Boolean
        Get
            Return m_canAddChildren
        End Get
        Set(value As Boolean)
            m_canAddChildren = value
        End Set
    End Property
    Public Overridable Property CanRemoveChildren As Boolean
        Get
            Return m_canRemoveChildren
        End Get
        Set(value As Boolean)
            m_canRemoveChildren = value
        End Set
    End Property
    ''' <summary>
    ''' Ungrouping is offered only while the group is collapsed or expanded.
    ''' </summary>
    Public Overridable Property CanUnGroup As Boolean
        Get
            Return m_canUngroup And IsGrouped
        End Get
        Set(value As Boolean)
            m_canUngroup = value
        End Set
    End Property
    ''' <summary>
    ''' Shares the ungroup flag, so a group barred from ungrouping also reports that it cannot be
    ''' grouped.
    ''' </summary>
    Public ReadOnly Property CanGroup As Boolean
        Get
            Return m_canUngroup And Not IsGrouped
        End Get
    End Property
#Region "Edit"
    ''' <summary>
    ''' Registers the node's design-map node with the design-map group unless it is already there,
    ''' then attaches it on the graph side. beingEdit stays True until LayOut() clears it.
    ''' </summary>
    Public Overridable Function AddNode(in_newNode As KNGNode) As Boolean
        m_beingEdit = True
        If Not (m_nodeGroup Is Nothing) AndAlso Not m_nodeGroup.HasNode(in_newNode.DesignMapNode) Then
            m_nodeGroup.AddNode(in_newNode.DesignMapNode)
        End If
        SetAsChild(in_newNode)
        m_needLayOut = True
        Return True

    End Function
    ''' <summary>
    ''' A node already present is left unchanged and still reports success. A new member gets this
    ''' group as its Group, restyles itself for its new parent, and receives a rigid link to the
    ''' group only while the group is grouped.
    ''' </summary>
    Public Overridable Function SetAsChild(in_childNode As KNGNode) As Boolean
        If m_children.Contains(in_childNode) Then
            Return True
        Else
            m_children.Add(in_childNode)
            in_childNode.Group = Me
            in_childNode.SetDisPlayStatus()
            If IsGrouped Then
                Call AddRigidLink(in_childNode)
            End If
            m_needLayOut = True
            Return True
        End If
    End Function
    ''' <summary>
    ''' Links are attached and redrawn at once, with no rigid link and no layout flag.
    ''' </summary>
    Public Overridable Function SetAsChild(in_childLink As KNGLink) As Boolean
        If m_children.Contains(in_childLink) Then
            Return True
        Else
            m_children.Add(in_childLink)
            in_childLink.Group = Me
            in_childLink.Draw()
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns False only for Nothing. A link with no KNLink is attached to the graph group only;
    ''' otherwise it is added to the design-map group when both end IDs are set and that group does
    ''' not already hold it.
    ''' </summary>
    Public Overridable Function AddLink(in_newLink As KNGLink) As Boolean
        If in_newLink Is Nothing Then Return False
        SetAsChild(in_newLink)

        If in_newLink.KNLink Is Nothing Then
            Return True
        Else
            If Not (m_nodeGroup Is Nothing) AndAlso Not (in_newLink.KNLink.FromNodeID Is Nothing Or in_newLink.KNLink.ToNodeID Is Nothing) AndAlso Not m_nodeGroup.HasLink(in_newLink.KNLink) Then
                m_nodeGroup.AddLink(in_newLink.KNLink)
            End If

            m_needLayOut = True
            Return True
        End If
    End Function
    ''' <summary>
    ''' Drops the rigid link first, while the group state still tells whether one exists, then
    ''' detaches the node on both sides.
    ''' </summary>
    Public Overridable Function RemoveNode(in_removeNode As KNGNode) As Boolean

        If IsGrouped Then
            RemoveRigidLink(in_removeNode)
        End If
        m_children.Remove(in_removeNode)
        If Not (m_nodeGroup Is Nothing) AndAlso Not (in_removeNode.DesignMapNode Is Nothing) Then
            m_nodeGroup.RemoveNode(in_removeNode.DesignMapNode)
        End If
        in_removeNode.Group = Nothing
        ' Of the node's links held by this group, only those whose far end lies outside the group
        ' are removed; links to nodes that remain members stay in the group.
        If Not (in_removeNode.InLinks Is Nothing) Then
            Dim l As KNGLink
            For Each l In in_removeNode.InLinks
                If (l.Org.Group IsNot Me) AndAlso m_children.Contains(l) Then
                    RemoveLink(l)
                End If
            Next
        End If
        If Not (in_removeNode.OutLinks Is Nothing) Then
            Dim l As KNGLink
            For Each l In in_removeNode.OutLinks
                If l.Dst.Group IsNot Me AndAlso m_children.Contains(l) Then
                    RemoveLink(l)
                End If
            Next
        End If
        m_needLayOut = True
        Return True
    End Function
    ''' <summary>
    ''' Removes the link from the graph group and, when there is one, from the design-map group,
    ''' then clears the link's Group.
    ''' </summary>
    Public Overridable Function RemoveLink(in_removeLink As KNGLink) As Boolean
        m_children.Remove(in_removeLink)
        If Not (m_nodeGroup Is Nothing) Then
            m_nodeGroup.RemoveLink(in_removeLink.KNLink)
        End If
        in_removeLink.Group = Nothing
        m_needLayOut = True
        Return True
    End Function
#End Region
#Region "LayOut"
    ''' <summary>
    ''' An empty group returns False without touching the orientation. Otherwise a layout is forced,
    ''' because the orientation change alone does not set the flag.
    ''' </summary>
    Public Function LayOut(in_Orientation As KNDesignMapView.enumOrientation) As Boolean
        If Children.Count = 0 Then Return False
        m_needLayOut = True
        m_orientation = in_Orientation
        Return LayOut()

    End Function
    ''' <summary>
    ''' Re-applies the current state through Expand or Collapse; an ungrouped group runs neither,
    ''' yet still reports True when it has children.
    ''' </summary>
    Public Function LayOut() As Boolean
        If Children.Count = 0 Then Return False
        If IsExpanded Then
            Call Expand()
        ElseIf IsCollapseed Then
            Call Collapse()
        End If
        m_beingEdit = False
        Return True
    End Function
    Public Function m_LayOut(in_Orientation As KNDesignMapView.enumOrientation) As Boolean
        ' Nothing is pending, so the cached arrangement is kept.
        If m_needLayOut = False Then Return True
        ' When the graph's GroupLayOut flag is set the KNGLayOut pass is skipped, but the pending
        ' flag is still cleared below.
        If Not m_ObteNix.GroupLayOut Then
            If m_needLayOut = False Then GoTo Last
            Dim displaynodes As ArrayList = SetLayOutCollection()
            m_orientation = in_Orientation

            Dim lt As New KNGLayOut
            With lt
                .Nodes = displaynodes
                .Orientation = in_Orientation
                .Root = m_root
                ' Children are arranged from the group's current Location, so callers must set the
                ' location before calling.
                .Origin = Location
                .Group = Me
                ' A 5-point margin converted to pixels by DPI/72; at 96 DPI that is 5 * 96 / 72,
                ' about 6.67 px on each axis.
                .Margin = New PointF(5 * g_DpiX / 72, 5 * g_DpiY / 72)
                .LayOut(False)
            End With
        End If


        m_needLayOut = False
Last:
        Return True
    End Function
    ''' <summary>
    ''' Builds the layout input: every child node, each with its LytInfo.GLinks rebuilt to hold only
    ''' the links that count for this group's layout. Link members are left out of the returned
    ''' list.
    ''' </summary>
    Private Function SetLayOutCollection() As ArrayList
        Dim displaynodes As ArrayList = New ArrayList()
        For Each child As Item In Children
            If TypeOf child Is KNGNode Then
                Dim dn As KNGNode = child
                Dim linky As ArrayList = dn.LytInfo.GLinks
                linky.Clear()
                Dim l As KNGLink
                For Each l In dn.Links
                    If l.IsInLayOut(Me) Then linky.Add(l)
                Next
                displaynodes.Add(dn)
            End If
        Next
        Return displaynodes
    End Function
    Public Overridable Function Expand() As Boolean
        If Children.Count > 0 Then
            ' Reconstruct-style groups are expanded by the design-map group, and the graph is then
            ' rebuilt from the design map instead of being changed here.
            If Not (m_nodeGroup Is Nothing) AndAlso m_nodeGroup.Style = KNDesignMapNodeGroup.GroupStyle.Reconstruct Then
                m_nodeGroup.Expand()
                m_ObteNix.SyncGraphWithDesignmap()
            Else
                ' Grouped sets the expanded status before calling back into Expand, so this call
                ' does not loop.
                If Not IsGrouped Then Call Grouped()
                m_displayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup

                ' The location is restored before layout because the layout origin is Location.
                Me.Location = ExpandedLocation
                m_needLayOut = True   'Always do layout
                m_LayOut(m_orientation)
                ' The expanded size is applied only after the layout pass, so anything the pass
                ' stores in ExpandSize is used.
                MyBase.Size = ExpandSize
                Draw()
                UpdateListPositionAndSize()
                ' Children are re-placed and links re-mapped only after the group has its final
                ' position and size.
                SetChildrenAndLinksStatus()
                BringToFront()

            End If
            ' Listeners hear of the change only when a design-map group exists, for both the local
            ' and the Reconstruct path.
            If Not m_nodeGroup Is Nothing Then m_ObteNix.NotifyGroupStatusChange(m_nodeGroup.ID, True)
        End If
        Return True
    End Function
    Public Overridable Function Collapse() As Boolean
        If Not (m_nodeGroup Is Nothing) AndAlso m_nodeGroup.Style = KNDesignMapNodeGroup.GroupStyle.Reconstruct Then
            m_nodeGroup.Collapse()
            m_ObteNix.SyncGraphWithDesignmap()
        Else
            If Not IsGrouped Then Call Grouped()
            ' Saves the expanded position before the status changes, so a later Expand returns the
            ' group to where it stood.
            If IsExpanded Then
                m_expandedLocation = Location
            End If
            m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup
            ' Size is set before location, and both before the children are moved, because
            ' collapsed children are placed at the group's Location.
            MyBase.Size = CollapseSize
            Me.Location = CollapseLocation
            UpdateListPositionAndSize()
            SetChildrenAndLinksStatus()
            Draw()
            BringToFront()
        End If

        If Not m_nodeGroup Is Nothing Then m_ObteNix.NotifyGroupStatusChange(m_nodeGroup.ID, False)

        Return True
    End Function
    ''' <summary>
    ''' Expanded: the group, every child on a surface and each visible link of every child node all
    ''' take the highest z index, Items.Count - 1 (19 on a surface with 20 items). Collapsed: the
    ''' base ordering is used, then the op node is raised so it stays above the group.
    ''' </summary>
    Public Overrides Sub BringToFront()
        If IsExpanded Then
            Dim maxZorder As Integer = AddFlow.Items.Count - 1
            ZOrder = maxZorder
            For Each item As Item In m_children
                If item.AddFlow IsNot Nothing Then
                    item.ZOrder = maxZorder
                End If
            Next
            For Each item As Item In m_children
                If TypeOf item Is KNGNode Then
                    Dim node As KNGNode = item
                    If Not (node.Links Is Nothing) Then
                        For Each l As KNGLink In node.Links
                            If Not l.Hidden Then l.ZOrder = maxZorder
                        Next
                    End If
                End If
            Next
        Else
            If IsCollapseed Then
                MyBase.BringToFront()
                If Not m_OpNode Is Nothing Then
                    m_OpNode.BringToFront()
                End If
            End If
        End If
    End Sub

    Public Property CollapseSize As SizeF
        Get
            Return m_collapseSize
        End Get
        Set(value As SizeF)
            m_collapseSize = value
        End Set
    End Property
    ''' <summary>
    ''' Two passes: every child node first drops its mapped links and redraws, with collapsed
    ''' children moved onto the group's location; only then are all of their links mapped again, so
    ''' each link is mapped after every child node is settled.
    ''' </summary>
    Friend Sub SetChildrenAndLinksStatus()
        Dim item As Item
        For Each item In m_children
            If TypeOf item Is KNGNode Then
                Dim node As KNGNode = item
                node.RemoveMapedLinks()
                If IsCollapseed Then
                    node.Location = Location
                End If
                node.Draw()
            End If

        Next
        For Each item In m_children
            If TypeOf item Is KNGNode Then
                Dim node As KNGNode = item
                For Each l As KNGLink In node.Links
                    l.MapLink()
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Hides the group and deselects it. A KNGComponent moves each child node out and then removes
    ''' itself; a plain group only drops the rigid links and restores its children's display.
    ''' </summary>
    Public Overridable Function UnGrouped() As Boolean
        m_displayStatus = KNGNode.EnumDisPlayStatus.UngroupedGroup
        Draw()
        MyBase.Selected = False
        Dim o As Object
        Dim l As New ArrayList
        Dim isComponent As Boolean = TypeOf Me Is KNGComponent
        For Each o In m_children
            If TypeOf o Is KNGNode Then
                Dim node As KNGNode = o
                ' Component nodes are collected first, so the loop over m_children ends before any
                ' node is moved out.
                If isComponent Then
                    l.Add(node)
                Else
                    RemoveRigidLink(node)
                End If

            End If
        Next
        If isComponent Then
            For Each node As KNGNode In l
                ' Stops at the first node that cannot be moved out, leaving the remaining nodes
                ' and the component in place.
                If Not m_ObteNix.m_KNGItems.MoveOutComponent(node, False, False) Then
                    Return False
                End If
            Next
            m_ObteNix.m_KNGItems.RemoveComponent(Me, False)
        Else
            SetChildrenAndLinksStatus()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Makes the group grouped and expanded: sets the status first, gives each child node a rigid
    ''' link, then lays out through Expand.
    ''' </summary>
    Public Overridable Function Grouped() As Boolean
        m_displayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup
        m_needLayOut = True
        Dim o As Object
        For Each o In m_children
            If TypeOf o Is KNGNode Then
                Dim node As KNGNode = o
                AddRigidLink(node)
            End If
        Next
        Call Expand()
        Return True
    End Function
    ''' <summary>
    ''' A rigid link from the group to the child, drawn at once; RemoveRigidLink finds these later
    ''' by their RigidLink display status.
    ''' </summary>
    Private Sub AddRigidLink(in_Node As KNGNode)
        Dim l As New KNGLink(Me, in_Node)
        l.Rigid = True
        l.Draw()
    End Sub

    Private Sub RemoveRigidLink(in_Node As KNGNode)
        If Not (in_Node.Links Is Nothing) Then
            For Each l As KNGLink In in_Node.Links
                If l.DisplayStatus = KNGLink.EnumDisPlayStatus.RigidLink Then
                    in_Node.InLinks.Remove(l)
                End If
            Next
        End If

    End Sub
#End Region
#Region "LinkAdmin"
    ''' <summary>
    ''' Finds a non-rigid link of this group that touches the node. When the node's visible group is
    ''' collapsed and is not this group, the search moves to that visible group's links and matches
    ''' links touching the visible group itself. A node hidden inside this group returns Nothing.
    ''' </summary>
    Public Function GetInLink(in_Node As KNGNode) As KNGLink
        If Links Is Nothing Then Return Nothing
        Dim l As KNGLink
        Dim ind As Integer
        If in_Node.VisibleGroup Is Nothing OrElse in_Node.VisibleGroup.IsExpanded Then
            For ind = 0 To Links.Count - 1
                l = Links.Item(ind)
                If Not (l.DisplayStatus = KNGLink.EnumDisPlayStatus.RigidLink) AndAlso (l.Org Is in_Node Or l.Dst Is in_Node) Then
                    Return l
                End If
            Next
            Return Nothing
        ElseIf in_Node.VisibleGroup Is Me Then
            Return Nothing
        Else
            For ind = 0 To in_Node.VisibleGroup.Links.Count - 1
                l = in_Node.VisibleGroup.Links.Item(ind)
                If Not (l.DisplayStatus = KNGLink.EnumDisPlayStatus.RigidLink) AndAlso (l.Org Is in_Node.VisibleGroup Or l.Dst Is in_Node.VisibleGroup) Then
                    Return l
                End If
            Next
            Return Nothing
        End If
    End Function
#End Region
#Region "properties"

    Public Property ExpandedWhenChange As Boolean
        Get
            Return m_expandedWhenChange
        End Get
        Set(value As Boolean)
            m_expandedWhenChange = value
        End Set
    End Property
    Public Property ExpandedDisplayProperty As KNNodeDisplayProperty
        Get
            Return m_expandDisplay
        End Get
        Set(value As KNNodeDisplayProperty)
            m_expandDisplay = value
        End Set
    End Property
    Property beingEdit As Boolean
        Get
            Return m_beingEdit
        End Get
        Set(value As Boolean)
            m_beingEdit = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the design-map group's root in step: the node's ID, or an empty string when cleared.
    ''' Either way a layout is flagged.
    ''' </summary>
    Public Overridable Property Root As KNGNode
        Get
            Return m_root
        End Get
        Set(value As KNGNode)
            If value Is Nothing Then
                m_root = Nothing

                If Not (m_nodeGroup Is Nothing) Then
                    m_nodeGroup.Root = ""
                End If
                m_needLayOut = True
                Return
            End If
            m_root = value
            If Not (m_nodeGroup Is Nothing) Then
                m_nodeGroup.Root = value.ID
            End If
            m_needLayOut = True
        End Set
    End Property

#End Region
#Region "Draw"
    ''' <summary>
    ''' Style settings for the group itself and for its children; Clone copies both halves through
    ''' KNGNode.Settings.Clone.
    ''' </summary>
    Public Class Settings
        Public Shared DefaultSettings As Settings = New Settings()
        Public GroupSetting As KNGNode.Settings
        Public ChildSetting As KNGNode.Settings
        Public Sub New()
            GroupSetting = New KNGNode.Settings()
            ChildSetting = New KNGNode.Settings()
        End Sub
        Public Function Clone() As Settings
            Return New Settings With {.GroupSetting = Me.GroupSetting.Clone, .ChildSetting = Me.ChildSetting.Clone}
        End Function
    End Class
#End Region
#Region "Class Functions"
    Private m_Config As Settings
    Public Property Config As Settings
        Get
            Return m_Config
        End Get
        Set(value As Settings)
            m_Config = value
        End Set
    End Property
    ''' <summary>
    ''' A bare group starts collapsed at the origin, and its collapsed size is taken from whatever
    ''' size the base constructor left.
    ''' </summary>
    Sub New(in_Graph As ObteNix)
        MyBase.New(in_Graph)
        Font = ObteNix.GetDefaultGroupFont()
        Location = New System.Drawing.PointF(0, 0)
        TextMargin = New Size(0, 0)
        m_collapseSize = MyBase.Size
        m_orientation = in_Graph.Orientation
        m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup
    End Sub
    Sub New(in_Graph As ObteNix, in_DesignmapNode As KNDesignMapNode)
        MyBase.New(in_Graph, in_DesignmapNode)
        Font = ObteNix.GetDefaultGroupFont()
        TextMargin = New Size(0, 0)
        m_collapseSize = MyBase.Size
        ' Capabilities come from the node type when it has one; collapsing is always allowed then,
        ' whatever the type says.
        Dim nodetype As KNNodeType = in_DesignmapNode.KNNode.NodeType
        If Not (nodetype Is Nothing) Then
            m_canExpand = nodetype.CanExpandGroup
            m_canUngroup = nodetype.CanUngroupGroup
            m_canCollapse = True
            m_canRelease = nodetype.CanReleaseGroup
            m_canEdit = nodetype.CanEditGroup
        End If
        m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup
        ' The op node is created and put on the graph's surface only when the display property
        ' allows extending; otherwise m_OpNode stays Nothing, and every op-node step in this class
        ' is skipped.
        If in_DesignmapNode.DisplayProperty.CanExtend Then
            m_OpNode = New KNGOpNode(in_Graph, in_DesignmapNode)
            in_Graph.AddFlow1.Nodes.Add(m_OpNode)
        End If
    End Sub
    ''' <summary>
    ''' Compares IDs of child nodes only; links never match.
    ''' </summary>
    Public Function Contains(in_ID As String) As Boolean
        Dim o As Object
        For Each o In Children
            If TypeOf o Is KNGNode AndAlso (DirectCast(o, KNGNode)).ID = in_ID Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function Contains(in_Node As KNGNode) As Boolean
        Return Contains(in_Node.ID)
    End Function
    ''' <summary>
    ''' Returns False when the group is not on a surface.
    ''' </summary>
    Friend Overrides Function Draw() As Boolean
        If AddFlow Is Nothing Then Return False
        Text = m_KNNode.ShortText
        SetToolTips()
        ImagePosition = ImagePosition.CenterBottom
        ' Collapsed faces are added to the surface's image list once, and later draws replace that
        ' image in place so ImageIndex stays stable; expanded groups show no image.
        If m_displayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup Then
            If ImageIndex < 0 Then
                ImageIndex = Me.AddFlow.Images.Add(Me.GetNodeFace)
            Else
                Me.AddFlow.Images.Item(ImageIndex).Image = Me.GetNodeFace
            End If
        Else
            ImageIndex = -1
        End If
        Dim prop As KNNodeDisplayProperty = DesignMapNode.DisplayProperty
        DrawColor = prop.BorderColor
        SetDisPlayStatus()

        ' The second argument to SetText is the text width: the group width less 33 px when the
        ' node type has a block picture, less 8 px otherwise, or less 18 px in compact mode.
        If Not m_ObteNix.CompactMode Then
            Alignment = Alignment.CenterTOP

            TextMargin = New Size(2, 0)
            ImagePosition = ImagePosition.LeftMiddle
            If Not m_KNNode.NodeType.BlockPicture Is Nothing Then
                SetText(3, Size.Width - 33)
            Else
                SetText(3, Size.Width - 8)
                Alignment = Alignment.CenterTOP
            End If
        Else
            DrawColor = System.Drawing.Color.Gray
            Alignment = Alignment.CenterMIDDLE
            ImagePosition = ImagePosition.CenterMiddle
            SetText(3, Size.Width - 18)
        End If
        Return True
    End Function
    Public Overrides Function SetDisPlayStatus() As KNGNode.EnumDisPlayStatus
        Dim nodetype As KNNodeType = m_KNNode.NodeType
        ' Collapsed groups can be moved only in manual edit mode; expanded groups can always be
        ' moved; ungrouped groups are hidden and cannot be selected.
        Select Case m_displayStatus
            Case KNGNode.EnumDisPlayStatus.CollapsedGroup
                hidden = False
                Selectable = True
                If nodetype.Shape >= 0 Then

                End If
                ' The shape style is set by its numeric value: 36 while collapsed and 31 while
                ' expanded.
                Shape.Style = CType(36, ShapeStyle)
                ' Without a background image the text gets a 32 px top margin and is centred.
                If m_designMapNode.DisplayProperty.Background Is Nothing Then
                    TextMargin = New Size(4, 32)
                    Alignment = Alignment.CenterMIDDLE
                Else
                    TextMargin = New Size(0, 0)
                    If m_ObteNix.CompactMode Then
                        Alignment = Alignment.LeftJustifyMIDDLE
                    Else
                        Alignment = Alignment.CenterTOP
                    End If
                End If


                Shadow.Style = ShadowStyle.None
                FillColor = Color.LightYellow
                If Not m_ObteNix.ManualEdit Then
                    XMoveable = False
                    YMoveable = False
                Else
                    XMoveable = True
                    YMoveable = True
                End If
            Case KNGNode.EnumDisPlayStatus.ExpandedGroup
                hidden = False
                Shape.Style = CType(31, ShapeStyle)
                Gradient = False
                FillColor = Color.LightYellow
                Selectable = True
                XMoveable = True
                YMoveable = True
                Alignment = Alignment.CenterTOP
                TextMargin = New Size(0, 0)
                Shadow.Style = ShadowStyle.RightBottom
                Shadow.Size = New Size(7, 7)
                Shadow.Color = Color.LightGray
            Case KNGNode.EnumDisPlayStatus.UngroupedGroup
                hidden = True
                Selectable = False

        End Select
        ' The op node follows the group: hidden with it, or else redrawn and moved back to the
        ' group's corner.
        If Not (m_OpNode Is Nothing) Then
            If hidden Then
                m_OpNode.Hidden = True
                Selectable = False
            Else
                m_OpNode.Draw()
                UpdateListPositionAndSize()
            End If
        End If
        Return m_displayStatus
    End Function
    ''' <summary>
    ''' Shadows the base Hidden so that showing or hiding the group also shows or hides the op node
    ''' and sets whether it can be selected.
    ''' </summary>
    Public Overloads Property hidden As Boolean
        Get
            Return MyBase.Hidden
        End Get
        Set(value As Boolean)
            MyBase.Hidden = value
            If Not (m_OpNode Is Nothing) Then
                If value Then
                    m_OpNode.Hidden = True
                    m_OpNode.Selectable = False
                Else
                    m_OpNode.Hidden = False
                    m_OpNode.Selectable = True
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' True when the group has children, or when any of its links carries a KNGroupLink holding at
    ''' least one link in either direction.
    ''' </summary>
    Private Function HaveContent() As Boolean
        If m_children.Count > 0 Then Return True
        For Each l As KNGLink In Links
            If TypeOf l.KNLink.Tag Is KNGroupLink Then
                Dim linky As KNGroupLink = DirectCast(l.KNLink.Tag, KNGroupLink)
                If linky.FromToLinks.Count + linky.ToFromLinks.Count > 0 Then Return True
            End If
        Next
        Return False
    End Function
    Public Sub DisposSubControl()
        If Not (m_OpNode Is Nothing) Then
            m_OpNode.Dispose()
            m_OpNode = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Children are cleared and the op node disposed before the base is disposed; the design-map
    ''' group is only dropped, not disposed.
    ''' </summary>
    Public Overrides Sub Dispose()
        m_children.Clear()
        DisposSubControl()
        m_nodeGroup = Nothing
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Linear search of the children by ID. When none matches, the root becomes Nothing; the
    ''' design-map group's root is not changed here, unlike the Root setter.
    ''' </summary>
    Public Function SetRoot(in_ID As String) As KNGNode
        For Each dn As KNGNode In m_children
            If dn.ID = in_ID Then
                m_root = dn
                Return m_root

            End If
        Next
        m_root = Nothing
        Return m_root

    End Function
    ''' <summary>
    ''' Mirrors a coordinate inside the full size; with width 100, X = 30 becomes 70.
    ''' </summary>
    Private Function ReverseLocation(in_Location As PointF, in_fullSize As SizeF, in_reverseX As Boolean, in_reverseY As Boolean) As PointF
        Dim x As Single = IIf(in_reverseX, in_fullSize.Width - in_Location.X, in_Location.X)
        Dim y As Single = IIf(in_reverseY, in_fullSize.Height - in_Location.Y, in_Location.Y)
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' With location (30,10) in size (100,50): 90 mirrors X and swaps the axes, giving (10,70); 180
    ''' only mirrors X, giving (70,10); 270 or -90 only swaps, giving (10,30).
    ''' </summary>
    Private Function RotateLocation(in_Location As PointF, in_fullSize As SizeF, in_direction As Integer) As PointF
        Select Case in_direction
            Case 90
                Dim p As PointF = ReverseLocation(in_Location, in_fullSize, True, False)
                Return New PointF(p.Y, p.X)

            Case 180 ' rotate 180 degree
                Return ReverseLocation(in_Location, in_fullSize, True, False)
            Case 270, -90
                Return New PointF(in_Location.Y, in_Location.X)
        End Select
    End Function
    ''' <summary>
    ''' Re-lays out the group in the new orientation through LayOut.
    ''' </summary>
    Public Sub ChangeOrientation(in_to As KNDesignMapView.enumOrientation, in_graphSize As SizeF)

        LayOut(in_to)


    End Sub
#End Region
#Region "Group Face"

    Protected Overrides Function GetNodeFace() As System.Drawing.Bitmap
        ' Any runtime error while drawing continues at the next statement, so a failed step leaves
        ' that part of the face undrawn instead of stopping the draw.
        On Error Resume Next
        ' Compact mode returns a face built by GetCompactNodeFace, with the background shrunk to a
        ' 24x24 thumbnail when there is one.
        If m_ObteNix.CompactMode Then
            SetText(2, Size.Width - 33)
            If m_designMapNode.DisplayProperty.Background Is Nothing Then
                Return GetCompactNodeFace(Nothing)
            Else
                Return GetCompactNodeFace(PublicShare.GetThumbnail(m_designMapNode.DisplayProperty.Background, New Size(24, 24)))
            End If
        End If
        Dim w As Int32 = Size.Width
        Dim h As Int32 = Size.Height
        Dim bmp As New Bitmap(w, h)
        ' An expanded group returns a blank bitmap of its own size.
        If m_displayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup Then Return bmp
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Dim img As Bitmap = m_designMapNode.DisplayProperty.Background
        If Not img Is Nothing Then
            If m_ObteNix.CompactMode Then
                g.DrawImage(img, New RectangleF(0, (h - 24) / 2, 24, 24))
            Else
                ' Background is centred across and sits 4 px above the bottom; with a 120x80 face
                ' and a 32x32 image it lands at (44,44).
                g.DrawImage(img, New RectangleF((w - img.Width) / 2, h - img.Height - 4, img.Width, img.Height))
            End If
        End If
        ' A group that is itself out of date shows only that marker, centred at the top, and the
        ' children are not checked.
        If Not UptoDate Then
            If bmpOutofDate IsNot Nothing Then
                g.DrawImage(bmpOutofDate, New RectangleF((w - bmpOutofDate.Width) / 2, 0, bmpOutofDate.Width, bmpOutofDate.Height))
            End If
        Else

            Dim m_voliate As Boolean = False
            Dim m_outofdate As Boolean = False

            ' Scans child nodes for two marks: out of date (the child is stale, or its
            ' legacy-backed design-map node is out of sync) and an unsatisfied condition. The scan
            ' stops once both are found.
            For i As Integer = 0 To Children.Count - 1
                If Not Children(i) Is Nothing Then
                    If TypeOf Children(i) Is KNGNode Then
                        Dim dn As KNGNode = Children(i)
                        If Not m_outofdate Then
                            If Not dn.UptoDate Then
                                m_outofdate = True
                            Else
                                If Not (dn.DesignMapNode Is Nothing) AndAlso Not (dn.DesignMapNode.LegacyObject Is Nothing) Then
                                    If dn.DesignMapNode.IsOutOfSync Then
                                        m_outofdate = True

                                    End If
                                End If
                            End If

                        End If
                        If Not m_voliate Then
                            If Not (dn.DesignMapNode Is Nothing) AndAlso Not dn.DesignMapNode.IsConditionSatisfied Then
                                m_voliate = True
                            End If
                        End If

                        If m_outofdate And m_voliate Then Exit For
                    End If
                End If
            Next
            Dim bmpinside As Bitmap
            ' Picks one of the three overlays for the combination found, or none.
            If m_outofdate And m_voliate Then
                bmpinside = bmpInsideVoliateOut
            ElseIf m_outofdate Then
                bmpinside = bmpInsideOutofdate
            ElseIf m_voliate Then
                bmpinside = bmpInsideVoliate
            Else
                bmpinside = Nothing
            End If
            If Not bmpinside Is Nothing Then
                g.DrawImage(bmpinside, 2, 2, bmpinside.Width, bmpinside.Height)

            End If
            Dim s As KNStatus = g_statuses.GetStatus(m_KNNode.Status)
            If Not s Is Nothing Then
                Dim img1 As System.Drawing.Image = s.BlockPicture
                If Not img1 Is Nothing Then
                    If s.PictureStatus = KNStatus.PictureStatusType.Node Then
                        Dim x As Integer
                        If bmpinside Is Nothing Then
                            x = 2
                        Else
                            ' The status picture sits to the right of the overlay with a 2 px gap;
                            ' a 16 px wide overlay puts it at x = 20.
                            x = bmpinside.Width + 4
                        End If
                        g.DrawImage(img1, x, 2, img1.Width, img1.Height)
                        ' Returning here skips the revision text, so a node-type status picture
                        ' and the revision label are never drawn together.
                        g.Dispose()
                        Return bmp
                    End If
                End If
            End If

        End If
        ' Revision text is drawn at the bottom-left, in dark gray for view-only nodes, with its
        ' measured size padded by one pixel.
        If Len(m_designMapNode.KNNode.LinkedDocRevision) > 0 Then
            Dim m_text As String = m_designMapNode.KNNode.LinkedDocRevision
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            Dim sz As SizeF = g.MeasureString(m_text, RevisionFont)
            Dim textSize As New Size(sz.Width + 1, sz.Height + 1)
            Dim c As System.Drawing.Color = System.Drawing.Color.Black
            If OnlyForView Then
                c = System.Drawing.Color.DarkGray
            End If
            Using revisionBrush As New SolidBrush(c)
                g.DrawString(m_text, RevisionFont, revisionBrush, 0, h - textSize.Height)
            End Using
        End If

        g.Dispose()
        Return bmp

    End Function
#End Region
#Region "node to group"
    ''' <summary>
    ''' Without an op node, records the current position as the remembered location for the current
    ''' state. With one, the op node is placed inside the bottom-right corner with a 2 px inset
    ''' while collapsed: a group at (100,50) of 80x40 with a 16x16 op node puts it at (162,72). The
    ''' op node is hidden while expanded, and remembered positions are not updated in this case.
    ''' </summary>
    Friend Overrides Sub UpdateListPositionAndSize()
        If m_OpNode Is Nothing Then
            If IsCollapseed Then
                CollapseLocation = Location
            Else
                ExpandedLocation = Location
            End If
        Else
            If IsCollapseed Then

                m_OpNode.Location = New PointF(Location.X + Size.Width - m_OpNode.Size.Width - 2, Location.Y + Size.Height - 2 - m_OpNode.Size.Height)
                m_OpNode.Selectable = True
                m_OpNode.Hidden = False
                m_OpNode.BringToFront()
            Else
                m_OpNode.Selectable = False
                m_OpNode.Hidden = True
            End If
        End If
    End Sub
#End Region
#Region "Remove"
    ''' <summary>
    ''' The op node is removed from the surface and released before the group itself is removed.
    ''' </summary>
    Public Sub Remove()
        If Not (m_OpNode Is Nothing) Then
            m_OpNode.Remove()
            m_OpNode = Nothing
        End If
        MyBase.Remove()
    End Sub

#End Region
End Class
