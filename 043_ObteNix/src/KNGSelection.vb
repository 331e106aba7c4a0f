' Keeps a cached snapshot of what is selected in the ObteNix AddFlow diagram and turns it into
' command availability, clipboard data, highlight colours and scrolling. Every public or friend
' overload of SetSelection changes the live AddFlow selection and then ends in the parameterless
' SetSelection. That method rebuilds m_items and m_itemsHashTb from AddFlow1.SelectedItems. It
' then recomputes the m_Can* flags in UpdateStatus, repaints colours through Highlight, recomputes
' the node/group pair through GetNodeAndGroup, and raises SelectionChange only when the snapshot
' differs from the live selection. Copy serialises the snapshot into a KNDesignMap in three phases
' (nodes, groups, links) and places its XML on the clipboard under a private format key.
Imports DranoTo
Imports Lassalle.Flow

Public Class KNGSelection
    ''' <summary>
    ''' Taken from m_ObteNix.AddFlow1 in the constructor, so it refers to the same control that
    ''' other members reach through m_ObteNix.AddFlow1.
    ''' </summary>
    Private m_Addflow As AddFlow

    ''' <summary>
    ''' Snapshot of the selected links and non-auxiliary nodes, in the order AddFlow reports them.
    ''' Only the parameterless SetSelection rebuilds it; every other member reads it.
    ''' </summary>
    Private m_items As ArrayList
    ''' <summary>
    ''' Holds the same items as m_items as keys with Nothing values, so membership tests in
    ''' IsAlreadySelected and ShouldFireSelectionChangeEvent need no list scan. It must be cleared
    ''' and filled together with m_items.
    ''' </summary>
    Private m_itemsHashTb As Hashtable
    ''' <summary>
    ''' m_CanDelete, m_HaveGroup, m_CanCopy, m_CanCut and m_OutOfDate are written only by
    ''' UpdateStatus and go stale until the next SetSelection.
    ''' </summary>
    Private m_CanDelete As Boolean
    Private m_HaveGroup As Boolean
    Private m_CanCopy As Boolean
    Private m_CanCut As Boolean
  Private m_OutOfDate As Boolean
    Friend m_ObteNix As ObteNix
    ''' <summary>
    ''' m_pairNodes, m_pairGroup and m_IsPair are the outputs of GetNodeAndGroup, recomputed at the
    ''' end of each SetSelection. m_pairNodes stays Nothing until the first call.
    ''' </summary>
    Private m_pairNodes As ArrayList
    Private m_pairGroup As KNGGroup
    Private m_IsPair As Boolean
  Private m_isGroupPair As Boolean
    ''' <summary>
    ''' When True, this flag makes CanCopy, CanCut and CanPaste return False and forces the copy and
    ''' cut flags off at the end of UpdateStatus.
    ''' </summary>
    Private m_DisableCopyPaste As Boolean = False
    ''' <summary>
    ''' Each selection-changing method exits at once while this is True. The parameterless
    ''' SetSelection sets it back to False as its last step.
    ''' </summary>
    Private m_IsWorking As Boolean = False

    ''' <summary>
    ''' Requires a non-null ObteNix whose AddFlow1 is already created. The flags start False and the
    ''' pair fields stay empty until SetSelection first runs.
    ''' </summary>
    Sub New(ByVal in_obtenix As ObteNix)
        m_ObteNix = in_obtenix
        m_Addflow = m_ObteNix.AddFlow1
        m_items = New ArrayList
        m_itemsHashTb = New Hashtable
    End Sub
    Public ReadOnly Property CanDelete() As Boolean
        Get
            Return m_CanDelete
        End Get
    End Property
  Public ReadOnly Property OutOfDate() As Boolean
    Get
      Return m_OutOfDate
    End Get
  End Property
    ''' <summary>
    ''' True only when the snapshot is a node/group pair whose group is a KNGComponent and every
    ''' paired node is ungrouped, has at most one brother, and is not yet contained in the
    ''' component. For example, a free node whose ID the component lacks gives True, while a node
    ''' already sitting in any group gives False.
    ''' </summary>
    Public ReadOnly Property CanAssignToComponent() As Boolean
        Get
            ' Returning Nothing from a Boolean property yields False, so these early exits behave
            ' like the False returns below.
            If Not m_IsPair Then
                Return Nothing
            End If

            If (TypeOf m_pairGroup Is KNGComponent) = False Then
                Return Nothing
            End If
            Dim node As KNGNode

            ' The loop stops on the first node that fails a test; "Continue For" moves on only for
            ' a free node the component does not yet contain.
            For Each node In m_pairNodes
                If node.Brothers.Count > 1 Then
                    Return False
                End If

                If node.Group Is Nothing Then
                    If CType(m_pairGroup, KNGComponent).Contains(node.ID) Then
                        Return False
                    Else
                        Continue For
                    End If
                Else
                    Return False
                End If
            Next node
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Allows assignment only to a plain editable group, never a component. Each paired node must
    ''' be editable, have at most one brother, and not sit in a component; nodes already in another
    ''' plain group pass this check.
    ''' </summary>
    Public ReadOnly Property CanAssignToGroup() As Boolean
        Get
            Dim node As KNGNode
            If m_IsPair Then
                If TypeOf m_pairGroup Is KNGComponent Then
                    Return False
                End If
                If m_pairGroup.OnlyForView Then
                    Return False
                End If
                For Each node In m_pairNodes
                  If node.OnlyForView Then
                    Return False
                  End If

                    If node.Brothers.Count > 1 Then
                        Return False
                    End If

                    If TypeOf node.Group Is KNGComponent Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return False
            End If

        End Get
    End Property
    ''' <summary>
    ''' Uses two passes over the snapshot. The first pass rejects any group, grouped node or grouped
    ''' link and collects the free nodes; the second pass needs both ends of every selected link
    ''' among those nodes. For example, nodes A and B with link A-&gt;B give True, while A with link
    ''' A-&gt;C and C unselected gives False. An empty or links-only selection gives False because
    ''' listNode stays empty.
    ''' </summary>
    Public ReadOnly Property CanCreateNewGroup() As Boolean
        Get
            Dim item As Lassalle.Flow.Item, link As KNGLink
            Dim listNode As New ArrayList, node As KNGNode
            For Each item In m_items
                If TypeOf item Is KNGGroup Then
                    Return False
                ElseIf TypeOf item Is KNGNode Then
                    node = CType(item, KNGNode)
                    If Not node.Group Is Nothing Then
                        Return False
                    Else
                        listNode.Add(node)
                    End If
                ElseIf TypeOf item Is KNGLink Then
                    link = CType(item, KNGLink)
                    If Not link.Group Is Nothing Then
                        Return False
                    End If

                End If
            Next

            For Each item In m_items
                If TypeOf item Is KNGLink Then

                    link = CType(item, KNGLink)
                    If Not listNode.Contains(link.Org) Then
                        Return False
                    End If
                    If Not listNode.Contains(link.Dst) Then
                        Return False
                    End If
                End If
            Next

            Return (listNode.Count > 0)
        End Get
    End Property
    ''' <summary>
    ''' Splits the snapshot into exactly one group plus one or more nodes, and returns False for any
    ''' other shape. The outputs are reset first, so a failed call still leaves out_Nodes as a fresh
    ''' empty list and out_Group as Nothing. SetSelection stores the result in the pair fields.
    ''' </summary>
    Friend Function GetNodeAndGroup(ByRef out_Nodes As ArrayList, _
                                 ByRef out_Group As KNGGroup) As Boolean
        out_Nodes = New ArrayList
        Dim listLink As New ArrayList
        out_Group = Nothing
        ' A pair needs at least one group and one node.
        If m_items.Count < 2 Then
            Return False
        End If
        Dim group As KNGGroup = Nothing
        For Each item As Lassalle.Flow.Item In m_items
            ' Groups are also KNGNode items in AddFlow's node list, so the group test must come
            ' before the node test or a group would be counted as a node.
            If TypeOf item Is KNGGroup Then
                ' A second group makes the target ambiguous.
                If Not group Is Nothing Then
                    Return False
                End If
                group = CType(item, KNGGroup)
            ElseIf TypeOf item Is KNGNode Then
                out_Nodes.Add(item)
            Else
                ' Any item that is neither a group nor a node is treated as a link, and is later
                ' checked as a Link.
                listLink.Add(item)
            End If
        Next
        If group Is Nothing Then
            Return False
        End If
        If out_Nodes.Count = 0 Then
            Return False
        End If
        Dim flowLink As Link
        ' Every selected link must join two selected nodes. A link that leads outside the chosen
        ' nodes breaks the pair.
        For Each flowLink In listLink
            If Not out_Nodes.Contains(flowLink.Org) Then
                Return False
            End If
            If Not out_Nodes.Contains(flowLink.Dst) Then
                Return False
            End If
        Next

        Dim node2 As KNGNode
        ' If any node already belongs to the chosen group, the pair is refused, so assigning it
        ' again has nothing to do.
        For Each node2 In out_Nodes
            If node2.Group Is group Then
                Return False
            End If
        Next
        out_Group = group
        Return True
    End Function
    ''' <summary>
    ''' Succeeds only for exactly two items, one component and one node, in either order. m_items(0)
    ''' is tested first for being the component. The node must not itself be a group and must not
    ''' already belong to that component.
    ''' </summary>
    Friend Function GetNodeAndComponent(ByRef out_Node As KNGNode, _
                                  ByRef out_component As KNGComponent) As Boolean
        out_Node = Nothing
        out_component = Nothing
        If m_items.Count <> 2 Then
            Return False
        End If
        Dim component As KNGComponent
        Dim node As KNGNode
        If TypeOf m_items(0) Is KNGComponent Then
            ' m_items holds Object, so these assignments to typed locals rely on implicit
            ' conversion.
            component = m_items(0)
            If TypeOf m_items(1) Is KNGNode Then
                node = m_items(1)
            Else
                Return False
            End If
        ElseIf TypeOf m_items(1) Is KNGComponent Then
            component = m_items(1)
            If TypeOf m_items(0) Is KNGNode Then
                node = m_items(0)
            Else
                Return False
            End If
        Else
            Return False
        End If
        If node.IsGroup Then
            Return False
        End If
        If node.Group Is component Then
            Return False
        End If

        out_Node = node
        out_component = component
        Return True
    End Function
    ''' <summary>
    ''' Needs a component pair with exactly one node. The node must be free or inside some
    ''' component, and the result is True when the target component does not yet contain the node's
    ''' ID. For example, a node in component C1 paired with component C2 that lacks its ID gives
    ''' True.
    ''' </summary>
    Public ReadOnly Property CanDuplicateToComponent() As Boolean
        Get
            If Not m_IsPair Then
                Return False
            End If
            If TypeOf m_pairGroup Is KNGComponent = False Then
                Return False
            End If
            If m_pairNodes.Count <> 1 Then
                Return False
            End If
            Dim node As KNGNode = CType(m_pairNodes(0), KNGNode)
            If Not (node.Group Is Nothing) Then
                If TypeOf node.Group Is KNGComponent = False Then
                    Return False
                End If
            End If
            If Not CType(m_pairGroup, KNGComponent).Contains(node.ID) Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Needs a component pair with exactly one node, and is True when that node's group is not the
    ''' target component. Unlike CanDuplicateToComponent, the node's current group type does not
    ''' matter.
    ''' </summary>
    Public ReadOnly Property CanDecomposeToComponent() As Boolean
        Get

            If Not m_IsPair Then
                Return False
            End If
            If TypeOf m_pairGroup Is KNGComponent = False Then
                Return False
            End If
            If m_pairNodes.Count <> 1 Then
                Return False
            End If
            Dim node As KNGNode = CType(m_pairNodes(0), KNGNode)
            If Not node.Group Is m_pairGroup Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property HaveGroup() As Boolean
        Get
            Return m_HaveGroup
        End Get
    End Property
    ''' <summary>
    ''' Reads the live AddFlow selection rather than the cached m_CanCopy, so any non-empty
    ''' selection can be copied unless copy/paste is disabled.
    ''' </summary>
    Public ReadOnly Property CanCopy() As Boolean
        Get
            If m_DisableCopyPaste Then
                Return False
            End If
            If m_ObteNix.AddFlow1.SelectedItems.Count = 0 Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property CanPaste() As Boolean
        Get
            ' With Resume Next, a failing clipboard call leaves obj as Nothing. The failing Return
            ' is then skipped, and the property falls through to its default False.
            On Error Resume Next
            If m_DisableCopyPaste Then
                Return False
            End If
            Dim obj As IDataObject = Clipboard.GetDataObject()


            ' Uses the same format key that Copy writes, so only data placed by Copy counts as
            ' pasteable.
            Return obj.GetDataPresent("ObteNix.ClipObject")
        End Get
    End Property
    ''' <summary>
    ''' Returns True as soon as at least one live selected item is a KNGNode, whatever else is
    ''' selected. An empty selection gives False.
    ''' </summary>
    Public ReadOnly Property IsAllNodes() As Boolean
        Get
            Dim containsNonNodelink As Boolean = False
            Dim selItem As Lassalle.Flow.Item
            For Each selItem In m_ObteNix.AddFlow1.SelectedItems
                If TypeOf selItem Is KNGNode Then
                    containsNonNodelink = True
                End If
            Next
            If containsNonNodelink = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Scans the live selection and stops at the first node marked OnlyForView.
    ''' </summary>
    Public ReadOnly Property ContainsViewOnlyNodes() As Boolean
        Get
            Dim anItem As Lassalle.Flow.Item
            For Each anItem In m_ObteNix.AddFlow1.SelectedItems
                If TypeOf anItem Is KNGNode Then
                    If CType(anItem, KNGNode).OnlyForView Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' True when every live selected item is a node and all of them point at design-map nodes with
    ''' the same ID, meaning they are several drawings of one model node. A single node passes even
    ''' without a design-map node, because the comparison starts only with the second item.
    ''' </summary>
    Public ReadOnly Property IsOnlyDupNodeSelected() As Boolean
        Get
            If m_ObteNix.AddFlow1.SelectedItems.Count = 0 Then
                Return False
            End If
            Dim node1 As KNGNode = Nothing
            Dim item As Lassalle.Flow.Item

            For Each item In m_ObteNix.AddFlow1.SelectedItems
                If TypeOf item Is KNGNode = False Then
                    Return False
                End If
                Dim node As KNGNode = CType(item, KNGNode)
                If Not (node1 Is Nothing) Then
                    ' Both sides are tested for Nothing before the IDs are read. Once a second
                    ' node is involved, a missing design-map node on either side rejects the
                    ' selection.
                    If (node1.DesignMapNode Is Nothing) Or (node.DesignMapNode Is Nothing) Then
                        Return False
                    End If
                    If node1.DesignMapNode.ID <> node.DesignMapNode.ID Then
                        Return False
                    End If
                End If
                node1 = node
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any live selected node has a core KNNode with a non-null LegacyObject. Links
    ''' are ignored.
    ''' </summary>
    Public ReadOnly Property CanSearchForLinkedDocuments() As Boolean
        Get
            If m_ObteNix.AddFlow1.SelectedItems.Count = 0 Then
                Return False

            End If

            Dim item As Lassalle.Flow.Item
            For Each item In m_ObteNix.AddFlow1.SelectedItems
                If TypeOf item Is KNGNode Then
                    Dim theNode As DranoTo.KNNode = CType(item, KNGNode).KNNode
                    If Not (theNode Is Nothing) AndAlso _
                        (theNode.LegacyObject Is Nothing) = False Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Groups are nodes too, so a single selected group also returns True here.
    ''' </summary>
    Public ReadOnly Property IsOnlySingleNodeSelected() As Boolean
        Get
            If m_ObteNix.AddFlow1.SelectedItems.Count <> 1 Then
                Return False
            End If
            If TypeOf m_ObteNix.AddFlow1.SelectedItems(0) Is KNGNode Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only changes the field. The cached m_CanCopy and m_CanCut update at the next SetSelection,
    ''' but CanCopy, CanCut and CanPaste honour the new value at once.
    ''' </summary>
    Public WriteOnly Property DisableCopyPaste() As Boolean
        Set(ByVal Value As Boolean)
            m_DisableCopyPaste = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the value computed by UpdateStatus, with the disable switch checked again at read
    ''' time.
    ''' </summary>
    Public ReadOnly Property CanCut() As Boolean
        Get
            If m_DisableCopyPaste Then
                Return False
            End If
            Return m_CanCut
        End Get
    End Property


    ''' <summary>
    ''' Allows a new link only between exactly two selected plain nodes. Both must be editable,
    ''' non-group and up to date, and the design map must hold no link between them in either
    ''' direction.
    ''' </summary>
    Public ReadOnly Property CanAddLink() As Boolean
        Get
            If Not (m_items.Count = 2) Then
                Return False
            End If
            ' The And evaluates both type tests, which is harmless here because neither has side
            ' effects.
            If TypeOf m_items(0) Is KNGNode And TypeOf m_items(1) Is KNGNode Then
                Dim node1 As KNGNode = CType(m_items(0), KNGNode)
                Dim node2 As KNGNode = CType(m_items(1), KNGNode)

                If node1.OnlyForView Or node2.OnlyForView Then
                    Return False
                End If

                If node1.IsGroup Or node2.IsGroup Then
                    Return False
                End If

                ' The empty Then branch means "both are up to date, carry on"; any stale node
                ' rejects the link.
                If node1.UptoDate And node2.UptoDate Then
                Else
                    Return False
                End If

                ' DesignMap.Links is indexed by origin and destination ID, so both orders are
                ' checked; an existing reverse link also blocks a new one.
                If Not m_ObteNix.DesignMap.Links(node1.ID, node2.ID) Is Nothing Then
                    Return False
                End If
                If Not m_ObteNix.DesignMap.Links(node2.ID, node1.ID) Is Nothing Then
                    Return False
                End If
                Return True
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' A looser test than CanAddLink: it needs only two selected nodes, neither of which is a
    ''' group, and ignores view-only and stale state and existing links.
    ''' </summary>
    Friend ReadOnly Property CanLinkNodes() As Boolean
        Get
            If Not (m_items.Count = 2) Then
                Return False
            End If
            If Not (TypeOf m_items(0) Is KNGNode) Then
                Return False
            End If
            If Not (TypeOf m_items(1) Is KNGNode) Then
                Return False
            End If
            If TypeOf m_items(0) Is KNGGroup Then
                Return False
            End If
            If TypeOf m_items(1) Is KNGGroup Then
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Maps the snapshot to model objects: design-map nodes for graph nodes and KNLinks for graph
    ''' links. Items without a model object are skipped, so Count can be smaller than the selection.
    ''' A new list is built on each call.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Dim list As New ArrayList
            Dim index As Integer
            Dim node As KNGNode
            Dim link As KNGLink
            For index = 0 To m_items.Count - 1
                If TypeOf m_items(index) Is KNGNode Then
                    node = m_items(index)
                    If Not node.DesignMapNode Is Nothing Then
                        list.Add(node.DesignMapNode)
                    End If
                ElseIf TypeOf m_items(index) Is KNGLink Then
                    link = CType(m_items(index), KNGLink)
                    If Not link.KNLink Is Nothing Then
                        list.Add(link.KNLink)
                    End If
                End If
            Next
            Return list
        End Get
    End Property
    ''' <summary>
    ''' Returns the single selected item, Nothing when the selection is empty, or this selection
    ''' object when several items are selected.
    ''' </summary>
    Public ReadOnly Property CurrentObject() As Object
        Get
            If m_items.Count = 1 Then
                Return m_items(0)
            End If
            If m_items.Count = 0 Then
                Return Nothing
            End If
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' Builds an empty design map, fills it from the snapshot through GetSelectItems, and attaches
    ''' a picture of the selection when one can be exported. It then stamps the map ID and puts the
    ''' map XML on the clipboard. The method returns True on every path, so callers cannot detect a
    ''' failure from the result.
    ''' </summary>
    Public Function Copy(ByVal in_menuCopyOperation As Boolean, Optional ByVal in_forCPM As Boolean = False) As Boolean
        Dim designMap As New KNDesignMap
        Dim obj As New DataObject
        designMap.Nodes = New KNDesignMapNodes
        designMap.Links = New KNDesignMapLinks
        ' The arguments are passed in the order GetSelectItems declares them: CPM mode second,
        ' menu-copy mode third.
        GetSelectItems(designMap, in_forCPM, in_menuCopyOperation)
        ' Exporting the image is best effort; any exception is swallowed so the XML still reaches
        ' the clipboard.
        Try
            Dim copyImage As System.Drawing.Imaging.Metafile = m_ObteNix.ExportMetafileForClipBoard()
            If (copyImage Is Nothing) = False Then

                ' The metafile is converted to a bitmap before being attached with SetImage.
                Dim bitmapImage As New Bitmap(copyImage)
                If (bitmapImage Is Nothing) = False Then
                    obj.SetImage(bitmapImage)
                End If
            End If
        Catch ex As System.Exception

        End Try
        ' The map ID tells the paste side where the data came from. It is the viewer constant in
        ' the design-map viewer, or the repository root ID of the current project; if neither is
        ' available it stays unchanged.
        If m_ObteNix.DesignMap.IsDMViewer Then
            designMap.ID = PublicShare.ID_DM_VIEWER
        Else
            Dim curKNProject As KNProject = m_ObteNix.DesignMap.Project
            If curKNProject IsNot Nothing Then
                Dim projRootId As String = PublicShare.g_system.Repository.GetProjectRootID(curKNProject)
                If projRootId IsNot Nothing Then
                    designMap.ID = projRootId
                End If
                projRootId = Nothing
            End If

        End If
        obj.SetData("ObteNix.ClipObject", designMap.XML)
        ' With the second argument False, the clipboard data is not kept after this process exits.
        Clipboard.SetDataObject(obj, False)
        Return True
    End Function
    ''' <summary>
    ''' Deletion is allowed only when the cached CanDelete flag permits it. It then hands the live
    ''' snapshot list to ObteNix.Remove.
    ''' </summary>
    Public Function Remove() As Boolean
        If Not CanDelete Then
            Return False
        End If
        Return m_ObteNix.Remove(m_items)
    End Function
    ''' <summary>
    ''' Copy always returns True, so the outcome depends on Remove. If deletion is not allowed, the
    ''' clipboard has already been written but nothing is removed.
    ''' </summary>
    Public Function cut() As Boolean
        If Copy(True) Then
            Return Remove()
        End If
        Return False
    End Function
    Public Function paste() As Boolean
        Return m_ObteNix.Paste()
    End Function

    ''' <summary>
    ''' Returns the component-wise minimum of two points, which need not be either point. For
    ''' example, (5, 20) and (10, 3) give (5, 3).
    ''' </summary>
    Private Function GetMinLocation(ByVal in_location As PointF, _
                                    ByVal in_Location2 As PointF) As PointF
        Dim x As Single, y As Single
        If in_location.X > in_Location2.X Then
            x = in_Location2.X
        Else
            x = in_location.X

        End If
        If in_location.Y > in_Location2.Y Then
            y = in_Location2.Y
        Else
            y = in_location.Y

        End If
        Return New PointF(x, y)
    End Function
    ''' <summary>
    ''' Fills in_designmap in three phases: nodes, then node groups, then links. At the same time it
    ''' tracks the top-left corner of everything copied, which is saved as the offset at the end.
    ''' The function result is never assigned, so it returns False, and Copy ignores it.
    ''' </summary>
    Private Function GetSelectItems(ByVal in_designmap As DranoTo.KNDesignMap, _
                                    ByVal in_forCPM As Boolean, _
                                    ByVal forCopyOperation As Boolean) As Boolean
        Dim index As Integer = 0
        ' Starting at Single.MaxValue lets the first copied point become the minimum.
        Dim questLocation As New PointF(Single.MaxValue, Single.MaxValue)
        ' A clone is walked so that the children of collapsed groups can be appended without
        ' changing m_items. The While loop re-reads Count, so appended children are processed in
        ' the same pass.
        Dim clonedItems As ArrayList = CType(m_items.Clone, ArrayList)
        Dim groups As New ArrayList
        Dim group As KNGGroup
        While (index < clonedItems.Count)
            If TypeOf (clonedItems.Item(index)) Is KNGNode Then
                Dim graphNode As KNGNode = CType(clonedItems.Item(index), KNGNode)
                Dim coreNode As DranoTo.KNNode = graphNode.KNNode
                If Not coreNode Is Nothing Then
                    ' A primitive node is copied as itself unless it is shown inside a component
                    ' outside CPM mode. In that case the enclosing component is copied in its
                    ' place, and only if that component is grouped.
                    If (coreNode.NodeType.IsPrimitive) Then

                        If ((graphNode.VisibleGroup Is Nothing) Or _
                            (TypeOf graphNode.VisibleGroup Is KNGComponent = False) Or _
                            in_forCPM) Then
                            ' The ID check keeps a node out of the map twice. For example, two
                            ' members of the same component both resolve to that component but add
                            ' it only once.
                            If (in_designmap.Nodes(coreNode.ID) Is Nothing) Then
                                in_designmap.Nodes.Add(graphNode.DesignMapNode.Clone)
                                questLocation = GetMinLocation(questLocation, graphNode.Location)
                            End If

                        ElseIf TypeOf graphNode.VisibleGroup Is KNGComponent Then
                            ' The component is taken from Group, while the branch test above used
                            ' VisibleGroup.
                            Dim component As KNGComponent = CType(graphNode.Group, KNGComponent)
                            If Not (component Is Nothing Or Not component.IsGrouped) Then
                                If (in_designmap.Nodes(component.ID) Is Nothing) Then
                                    in_designmap.Nodes.Add(component.DesignMapNode.Clone)
                                    questLocation = GetMinLocation(questLocation, CType(component, KNGGroup).Location)
                                End If
                            End If
                        End If

                    ElseIf (TypeOf graphNode Is KNGComponent) Then
                        ' Outside CPM mode a selected component is copied as one node. In CPM mode
                        ' it is left out and only its primitive members are copied.
                        If in_forCPM = False Then
                            If in_designmap.Nodes(graphNode.ID) Is Nothing Then
                                in_designmap.Nodes.Add(graphNode.DesignMapNode.Clone)
                                questLocation = GetMinLocation(questLocation, graphNode.Location)
                            End If
                        End If
                    ElseIf forCopyOperation AndAlso TypeOf graphNode Is KNGGroup Then
                        Dim knGroup As KNGGroup = CType(graphNode, KNGGroup)
                        If in_forCPM = False Then
                            If in_designmap.Nodes(graphNode.ID) Is Nothing Then
                                in_designmap.Nodes.Add(graphNode.DesignMapNode.Clone)
                                questLocation = GetMinLocation(questLocation, graphNode.Location)
                                If knGroup.IsCollapseed Then
                                    clonedItems.AddRange(knGroup.Children)
                                End If
                            End If

                            ' Each group is remembered even when its node was already present.
                            ' Duplicate groups are filtered out in the next phase.
                            groups.Add(graphNode)
                        End If

                    End If
                End If
            End If
            index = index + 1
        End While


        ' For each copied group, a node group is built that refers only to members already in the
        ' map. Members that were not copied are left out silently.
        For Each group In groups

            If in_designmap.NodeGroups(group.ID) Is Nothing Then
                Dim nodeGroup As New DranoTo.KNDesignMapNodeGroup(in_designmap)
                nodeGroup.ID = group.ID
                For Each obj As Object In group.Children
                    If Not obj Is Nothing Then

                        If TypeOf obj Is KNGNode Then
                            Dim graphNode As KNGNode = CType(obj, KNGNode)
                            Dim designmapNode As DranoTo.KNDesignMapNode = in_designmap.Nodes(graphNode.ID)
                            If Not designmapNode Is Nothing Then
                                nodeGroup.AddNode(designmapNode)
                            End If
                        End If
                    End If
                Next
                in_designmap.NodeGroups.Add(nodeGroup)
            End If
        Next

        ' The link phase runs after all nodes are in place, so the endpoint checks below see the
        ' final node set.
        index = 0
        While (index <= clonedItems.Count - 1)
            Dim orgNodeId As String
            Dim dstNodeId As String

            If (TypeOf clonedItems(index) Is KNGLink) Then
                Dim graphLink As KNGLink = CType(clonedItems(index), KNGLink)
                ' Outside CPM mode an endpoint shown inside a component is replaced by the
                ' component's ID, matching the substitution made in the node phase.
                If in_forCPM = False And TypeOf graphLink.Org.VisibleGroup Is KNGComponent Then
                    orgNodeId = graphLink.Org.Group.ID
                Else
                    orgNodeId = graphLink.Org.ID
                End If
                If in_forCPM = False And TypeOf graphLink.Dst.VisibleGroup Is KNGComponent Then
                    dstNodeId = graphLink.Dst.Group.ID
                Else
                    dstNodeId = graphLink.Dst.ID
                End If
                ' A link is copied only when both resolved endpoints are present in the map. A
                ' link to an unselected node is therefore dropped.
                If Not (in_designmap.Nodes(orgNodeId) Is Nothing Or _
                    in_designmap.Nodes(dstNodeId) Is Nothing) Then
                    in_designmap.Links.Add(graphLink.KNLink, False, False)

                    ' The link's bend points also extend the minimum location, so a link drawn
                    ' left of or above its nodes moves the offset.
                    For Each linkPoint As Object In graphLink.Points
                        Dim p As Object = CType(linkPoint, PointF)
                        questLocation = GetMinLocation(questLocation, CType(p, PointF))

                    Next
                End If
            End If

            index = index + 1
        End While
        SaveCopyLocation(in_designmap, questLocation)
    End Function
    ''' <summary>
    ''' Hands the design map and the top-left offset to a new KNGView, which records the selection
    ''' layout. The function itself returns Nothing.
    ''' </summary>
    Private Function SaveCopyLocation(ByVal in_DesignMap As DranoTo.KNDesignMap, _
                                     ByVal in_offset As PointF) As KNGView
        Dim view As New KNGView(Me.m_ObteNix)
        view.SaveSelectionView(in_DesignMap, in_offset)
    End Function
    ''' <summary>
    ''' With Resume Next active, a failing statement is skipped and the loop carries on. A single ID
    ''' goes through the normal selection path and is scrolled into view. Several IDs are only
    ''' highlighted, not selected: each visible matching node is coloured red, together with any
    ''' visible outgoing link whose destination's design-map ID is also in the list.
    ''' </summary>
    Friend Sub HighLightLinkedSelection(ByVal in_NodeIDs As ArrayList, ByVal in_ClearFirst As Boolean)
    If in_ClearFirst Then
      m_Addflow.SelectedItems.Clear()
    End If
    ' The old highlight is cleared before colouring. Clearing the selection above does not repaint
    ' on its own.
    Me.ClearHighLight()
    On Error Resume Next
    If in_NodeIDs.Count = 1 Then
      SetSelection(in_NodeIDs(0))
      BringIntoView()
    Else
      Dim graphNode As KNGNode
      Dim graphLink As KNGLink, kngNode2 As KNGNode
      For Each kngID As String In in_NodeIDs
        ' The diagram is rescanned for every ID, so several drawings of one node ID are all
        ' coloured.
        For Each graphNode In m_ObteNix.AddFlow1.Nodes
          If graphNode.Hidden = False Then
            If graphNode.ID Is Nothing Then Continue For
            If kngID = graphNode.ID Then
              If graphNode.IsInView = False Then
                graphNode.BringIntoView()
              End If
              ' Uses the two-argument node overload, which also colours brothers red and duplicate
              ' links salmon.
              Me.Highlight(graphNode, False)
              For Each graphLink In graphNode.OutLinks
                If graphLink.Hidden = False Then
                  kngNode2 = graphLink.Dst
                  If in_NodeIDs.Contains(kngNode2.DesignMapNode.ID) Then
                    Me.Highlight(graphLink, False)
                  End If
                End If
              Next
            End If
          End If
        Next
      Next
    End If
  End Sub

    ''' <summary>
    ''' Deselects every group in the diagram, then rebuilds the snapshot. The function declares no
    ''' type and returns Nothing.
    ''' </summary>
    Public Function UnSelectGroups()
        If m_IsWorking Then
            Exit Function
        End If
        Dim graphNode As KNGNode
        For Each graphNode In m_ObteNix.AddFlow1.Nodes
            If TypeOf graphNode Is KNGGroup Then
                graphNode.Selected = False
            End If
        Next
        Me.SetSelection()
    End Function

    ''' <summary>
    ''' Optionally empties the live selection, then rebuilds the snapshot from whatever remains.
    ''' </summary>
    Friend Sub SetSelection(ByVal in_clear As Boolean)
        If m_IsWorking Then
            Exit Sub
        End If
        If in_clear Then
            m_Addflow.SelectedItems.Clear()
        End If
        Me.SetSelection()
    End Sub
    ''' <summary>
    ''' Does nothing when the item is already in the cached snapshot. Otherwise it makes the item
    ''' the only selection.
    ''' </summary>
    Public Sub SetSelection(ByVal in_item As Lassalle.Flow.Item)
        If IsAlreadySelected(in_item) Then
            Exit Sub
        End If
        Me.SetSelection(in_item, True)
    End Sub
    ''' <summary>
    ''' A null item only resyncs the snapshot. A node is routed through _setSelection so that links
    ''' between the selected nodes are selected with it. Any other item replaces the selection
    ''' outright; it is made selectable first so that setting Selected takes effect.
    ''' </summary>
    Friend Sub SetSelection(ByVal in_Item As Lassalle.Flow.Item, _
                            ByVal in_ClearFirst As Boolean, Optional ByVal forMenu As Boolean = False)
        If m_IsWorking Then
            Exit Sub
        End If
        If in_Item Is Nothing Then
            SetSelection()
            Exit Sub
        End If
        If TypeOf in_Item Is KNGNode Then
            Dim graphNode As KNGNode = CType(in_Item, KNGNode)
      ' For menu use, when nothing is selected or the selection is just the drawings of this same
      ' node ID, the selection is replaced by this one node and resynced.
      If forMenu Then
        If m_items.Count = 0 OrElse (Me.IsOnlyDupNodeSelected AndAlso CType(m_items(0), KNGNode).ID = graphNode.ID) Then
          m_items.Clear()
          m_ObteNix.AddFlow1.SelectedItems.Clear()
          in_Item.Selected = True
          Me.SetSelection()
          Exit Sub
        End If
      End If
            Dim hash As New Hashtable

            ' A selected node seeds the ID table. An unselected node has its links deselected, so
            ' any remaining selection comes only from nodes that are already selected.
            If graphNode.Selected Then
                hash.Add(graphNode.ID, Nothing)
            Else
                Dim link As KNGLink
                For Each link In graphNode.Links
                    link.Selected = False
                Next
            End If

            '  Unfortunately the "items" property returned only 
            '  includes selected nodes.
            '  any other selected items may not be included.
            '  We simply uses selected.
            Me._setSelection(hash, in_ClearFirst)

        Else
            m_Addflow.SelectedItems.Clear()
            in_Item.Selectable = True
            in_Item.Selected = True

        End If
        ' _setSelection already ran the resync. This second pass finds the snapshot equal to the
        ' live selection, so it does not raise SelectionChange again.
        Me.SetSelection()
    End Sub
    ''' <summary>
    ''' Selects diagram nodes by design-map ID. Duplicate IDs are collapsed, and every value is
    ''' Nothing, so all selectable links between the chosen nodes are selected too.
    ''' </summary>
    Public Sub SetSelection(ByVal in_Nodes As KNDesignMapNodes, ByVal in_ClearFirst As Boolean)
        If m_IsWorking Then
            Exit Sub
        End If
        Dim node As KNDesignMapNode
        Dim hash As New Hashtable
        For Each node In in_Nodes
            If Not (hash.Contains(node.ID)) Then
                hash.Add(node.ID, Nothing)
            End If
        Next
        _setSelection(hash, in_ClearFirst)
    End Sub
    ''' <summary>
    ''' hash maps each node ID to the ID of its predecessor, or to Nothing. Without clearing, the
    ''' IDs of already selected nodes are merged in. Each diagram node whose ID is in hash is
    ''' selected, and selectable links with both ends in hash are selected too. When a node has a
    ''' predecessor, only links between the predecessor and that node are taken. For example, IDs
    ''' [A, B, C, D] in circle mode select the links between A and B, B and C, C and D, and D and A,
    ''' but not a link from A to C.
    ''' </summary>
    Private Sub _setSelection(ByVal hash As Hashtable, ByVal in_ClearFirst As Boolean)

        Try
            If in_ClearFirst Then
                m_Addflow.SelectedItems.Clear()
            Else
                Dim flowItem As Item
                For Each flowItem In m_Addflow.SelectedItems
                    If TypeOf flowItem Is KNGNode Then
                        Dim graphNode As KNGNode = CType(flowItem, KNGNode)
                        ' IDs merged from the existing selection carry no predecessor, so their
                        ' links are not restricted.
                        If Not (hash.Contains(graphNode.ID)) Then
                            hash.Add(graphNode.ID, Nothing)
                        End If
                    End If
                Next
            End If
            Dim list As New SortedList
            If 0 < hash.Count Then
                Dim graphNode As KNGNode
                For Each graphNode In m_ObteNix.AddFlow1.Nodes
                    If (graphNode.ID Is Nothing) = False Then
                        Dim theStartID As String = Nothing
                        ' When hash holds exactly two IDs, each one is recorded in list, so a
                        ' later diagram node with the same ID is not selected again. The links of
                        ' that later node are still checked, with no predecessor.
                        If hash.ContainsKey(graphNode.ID) And Not list.Contains(graphNode.ID) Then
                            If 2 = hash.Count Then
                                'if the number of nodes selected is 2
                                'then circle will be marked
                                'eg. a->b->a
                                list.Add(graphNode.ID, Nothing)
                            End If
                            theStartID = CType(hash(graphNode.ID), String)
                            graphNode.Selectable = True
                            graphNode.Selected = True
                            ' With a single ID the scan stops at the first matching node, and none
                            ' of its links are selected.
                            If 1 = hash.Count Then
                                ' if there is only one node selected [theStartID   = Nothing]
                                ' then get out
                                Exit For
                            End If
                        End If
                        Dim aLink As KNGLink
                        ' This link check runs for every diagram node with an ID. Because both
                        ' ends must be in hash, only links between chosen nodes are ever selected.
                        For Each aLink In graphNode.Links
                            If aLink.Selectable Then

                                If hash.Contains(aLink.Org.ID) And hash.Contains(aLink.Dst.ID) Then
                                    If theStartID Is Nothing Then
                                        aLink.Selected = True

                                    ElseIf True = _
                                                 (aLink.Org.ID = theStartID AndAlso _
                                                  aLink.Dst.ID = graphNode.ID) Then
                                        aLink.Selected = True
                                    ElseIf True = _
                                                 (aLink.Dst.ID = theStartID AndAlso _
                                                  aLink.Org.ID = graphNode.ID) Then
                                        aLink.Selected = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Me.SetSelection()

    End Sub
    ''' <summary>
    ''' Does nothing when every ID is already selected, even if clearing was requested. In circle
    ''' mode each ID's predecessor is the previous list entry, and the first entry wraps to the
    ''' last; for [A, B, C] the table becomes A-&gt;C, B-&gt;A, C-&gt;B. When an ID repeats, its
    ''' first occurrence keeps its predecessor.
    ''' </summary>
    Public Sub SetSelection(ByVal in_nodeIDs As ArrayList, ByVal in_ClearFirst As Boolean, ByVal markOnlyCircle As Boolean)
        If m_IsWorking Then
            Exit Sub
        End If
        If IsAlreadySelected(in_nodeIDs) Then
            Exit Sub

        End If
        Dim Id As String, hash As New Hashtable
        ' hash will hold the a node id and its parent node id [serve as start of arrow]
        Dim index As Integer, startAt As String = Nothing
        For index = 0 To in_nodeIDs.Count - 1
            Id = CType(in_nodeIDs(index), String)
            If markOnlyCircle Then
                If index > 0 Then
                    startAt = CType(in_nodeIDs(index - 1), String)
                Else
                    startAt = CType(in_nodeIDs(in_nodeIDs.Count - 1), String)
                End If
            End If
            If Not hash.Contains(Id) Then
                hash.Add(Id, startAt)
            End If
        Next
        Me._setSelection(hash, in_ClearFirst)

    End Sub
    ''' <summary>
    ''' Replaces the selection with every diagram node that carries this ID, expanding their groups
    ''' where possible. It scrolls when such a node, or any of its links, is out of view, and
    ''' refreshes the bird view only if it scrolled.
    ''' </summary>
    Public Sub SetSelection(ByVal in_nodeID As String)
        If m_IsWorking Then
            Exit Sub
        End If
        If IsAlreadySelected(in_nodeID) Then
            Exit Sub

        End If
        m_Addflow.SelectedItems.Clear()
        Dim bringintoview As Boolean = False

        Dim node As KNGNode
        For Each node In m_ObteNix.AddFlow1.Nodes
            If in_nodeID = node.ID Then

                If Not (node.Group Is Nothing) Then
                    If node.Group.CanExpand Then
                        node.Group.Expand()
                    End If
                End If

                node.Selected = True

                If Not node.IsInView Then
                    node.BringIntoView()
                    bringintoview = True

                Else
                    '  Bring action node into view:
                    '   We need to check if any of my link is
                    '   in view if yes exit Sub
                    '   otherwise bring node into view

                    Dim link As KNGLink
                    For Each link In node.Links
                        If Not link.IsInView Then
                            node.BringIntoView()
                            bringintoview = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        Me.SetSelection()
        If bringintoview Then
            m_ObteNix.SetBirdView()
        End If
    End Sub
    ''' <summary>
    ''' Checks only the cached snapshot, which can lag behind the live selection until the next
    ''' resync.
    ''' </summary>
    Private Function IsAlreadySelected(ByVal in_item As Lassalle.Flow.Item) As Boolean
        Return (m_itemsHashTb.Contains(in_item))
    End Function
    ''' <summary>
    ''' Unlike the item overload, this checks the live AddFlow selection and compares node IDs.
    ''' </summary>
    Private Function IsAlreadySelected(ByVal in_NodeID As String) As Boolean
        For Each anItem As Lassalle.Flow.Item In m_ObteNix.AddFlow1.SelectedItems
            If TypeOf anItem Is KNGNode Then
                Dim node As KNGNode = CType(anItem, KNGNode)
                If in_NodeID = node.ID Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' True only when every ID is selected. An empty list counts as already selected.
    ''' </summary>
    Private Function IsAlreadySelected(ByVal in_nodeIDs As ArrayList) As Boolean
        Dim Id As String
        For Each Id In in_nodeIDs
            If Not IsAlreadySelected(Id) Then
                Return False
            End If
        Next
        Return True
    End Function
    Private Function IsAlreadySelected(ByVal in_nodes As KNDesignMapNodes) As Boolean
        Dim node As KNDesignMapNode
        For Each node In in_nodes
            If Not IsAlreadySelected(node.ID) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Event SelectionChange()
    ''' <summary>
    ''' Compares the live selection and the snapshot as sets in both directions, ignoring order. It
    ''' returns True when they differ. For example, snapshot {A} and live {A, B} differ. It must run
    ''' before the snapshot is cleared. Auxiliary nodes never enter the snapshot, so a live
    ''' selection that contains one always counts as changed.
    ''' </summary>
    Private Function ShouldFireSelectionChangeEvent() As Boolean
        Dim anItem As Lassalle.Flow.Item
        Dim fire As Boolean = True
        For Each anItem In m_ObteNix.AddFlow1.SelectedItems
            If m_itemsHashTb.Contains(anItem) = False Then
                fire = False
                Exit For
            End If
        Next
        If fire Then
            For Each anItem In m_items
                If Not (m_ObteNix.AddFlow1.SelectedItems.Contains(anItem)) Then
                    fire = False
                    Exit For
                End If
            Next
        End If

        Return (fire = False)

    End Function
    ''' <summary>
    ''' Rebuilds the snapshot from the live selection, keeping links and non-auxiliary nodes. The
    ''' later steps depend on this order: UpdateStatus and Highlight read the new snapshot, and
    ''' GetNodeAndGroup sets the pair fields before SelectionChange handlers can read them.
    ''' </summary>
    Friend Sub SetSelection()
        If m_IsWorking Then
            Exit Sub
        End If
        Dim fireevent As Boolean = Me.ShouldFireSelectionChangeEvent()
        m_items.Clear()
        m_itemsHashTb.Clear()
        For Each item As Lassalle.Flow.Item In m_ObteNix.AddFlow1.SelectedItems
            If TypeOf item Is KNGLink Then
                m_items.Add(item)
                m_itemsHashTb.Add(item, Nothing)
            ElseIf TypeOf item Is KNGNode Then
                If Not CType(item, KNGNode).IsAuxNode Then
                    m_items.Add(item)
                    m_itemsHashTb.Add(item, Nothing)
                End If
            End If

        Next
        ' Handles are shown only for a single selected link in manual-edit mode. Otherwise they
        ' are hidden, unless the diagram is in free-style mode.
        If m_ObteNix.ManualEdit AndAlso TypeOf m_Addflow.SelectedItem Is KNGLink Then
            m_Addflow.DisplayHandles = True
        Else
      If m_ObteNix.IsFreeStyle = False AndAlso m_Addflow.DisplayHandles Then
        m_Addflow.DisplayHandles = False
      End If
        End If
        Me.UpdateStatus()
        Me.Highlight()
        m_IsPair = Me.GetNodeAndGroup(m_pairNodes, m_pairGroup)
        If fireevent Then
            RaiseEvent SelectionChange()
        End If
        m_IsWorking = False
    End Sub

    ''' <summary>
    ''' Selects every visible node and every link attached to it, even a link whose other end is
    ''' hidden. If any node is hidden, the user is warned with message 40001.
    ''' </summary>
    Public Sub SelectAll()
        Dim node As KNGNode
        Dim containHiddenNode = False
        For Each node In m_ObteNix.AddFlow1.Nodes
            If node.Hidden = True Then
                containHiddenNode = True
            Else
                node.Selected = True
                Dim link As KNGLink
                For Each link In node.Links
                    link.Selected = True
                Next
            End If
        Next
        If containHiddenNode = True Then
            PublicShare.KNMsgBox(40001)
        End If
        Me.SetSelection()
        ' SetSelection has already highlighted, so this repeats the same highlight.
        Me.Highlight()
    End Sub
    ''' <summary>
    ''' Clears the live selection, and the resync then empties the snapshot.
    ''' </summary>
    Public Sub SelectNone()
        Me.SetSelection(True)
    End Sub
    ''' <summary>
    ''' Scrolls to the design map's automatic root, or to the group holding it, when that item is
    ''' visible. Without a visible root it does nothing if any visible node is already in view, and
    ''' otherwise scrolls to the first visible node.
    ''' </summary>
    Public Sub EnsureRootVisible()
        Dim graphNode As KNGNode
        Dim theRoot As KNGNode
        Dim anItem As KNGNode = Nothing

        Dim rootID As String

        If Not m_ObteNix.DesignMap Is Nothing Then

            rootID = m_ObteNix.DesignMap.AutomaticRoot
            For Each graphNode In m_ObteNix.AddFlow1.Nodes
                ' GoTo leaves the search at the first match. Without a design map, no search runs
                ' and anItem stays Nothing.
                If (graphNode.ID = rootID) Then
                    anItem = graphNode
                    GoTo found
                End If
            Next
        End If

found:
        If anItem Is Nothing Then
            theRoot = Nothing
        ElseIf anItem.Group Is Nothing Then
            If anItem.Hidden = False Then
                theRoot = anItem
            Else
                theRoot = Nothing
            End If
        Else
            If anItem.Group.Hidden = False Then
                theRoot = anItem.Group
            Else
                theRoot = Nothing
            End If
        End If
        Dim i As Integer, inView As Boolean = False

        If theRoot Is Nothing Then
            '  We need to bring at least something into view
            '  If something is already in view then we have no
            '  problem.
            For Each graphNode In m_ObteNix.AddFlow1.Nodes
                If inView = False Then
                    If graphNode.Hidden = False Then
                        If graphNode.IsInView = True Then
                            inView = True
                            Exit Sub
                        End If
                    End If
                End If
            Next
            If inView = False Then
                For i = 0 To m_ObteNix.AddFlow1.Nodes.Count - 1
                    If m_ObteNix.AddFlow1.Nodes(i).Hidden = False Then
                        CType(m_ObteNix.AddFlow1.Nodes(i), Lassalle.Flow.Item).BringIntoView()
                        Exit Sub
                    End If
                Next
            End If
            Exit Sub
        End If
        If Not theRoot.IsInView Then
            theRoot.BringIntoView()
        End If
    End Sub
    ''' <summary>
    ''' Returns early when a candidate node is already in view. A candidate is any visible node, or
    ''' with HighlightItemsOnly only a visible node drawn in Color.Red. Otherwise it tries the
    ''' selection, then the automatic root or its group, then the first candidate node.
    ''' </summary>
    Public Sub EnsureSomethingVisible( _
                        Optional ByVal HighlightItemsOnly As Boolean = False _
            )
        If m_ObteNix.AddFlow1.Nodes.Count = 0 Then
            Exit Sub
        End If

        Dim graphNode As KNGNode

        For Each graphNode In m_ObteNix.AddFlow1.Nodes
            If HighlightItemsOnly Then
                If graphNode.DrawColor = System.Drawing.Color.Red Then
                    If graphNode.Hidden = False Then

                        If graphNode.IsInView Then
                            Exit Sub
                        End If

                    End If
                End If
            Else
                If graphNode.Hidden = False Then

                    If graphNode.IsInView Then
                        Exit Sub
                    End If
                End If
            End If
        Next
        ' Items counts only selected items that have model objects, so a selection without them
        ' falls through to the root search.
        If Me.Items.Count > 0 Then
            BringIntoView()
            Exit Sub
        End If
        '  No item in view...


        Dim theRoot As KNGNode
        Dim anItem As KNGNode = Nothing
        Dim rootID As String

        If Not m_ObteNix.DesignMap Is Nothing Then

            rootID = m_ObteNix.DesignMap.AutomaticRoot
            For Each graphNode In m_ObteNix.AddFlow1.Nodes
                If (graphNode.ID = rootID) Then
                    anItem = graphNode
                    GoTo found
                End If
            Next
        End If

found:

        If anItem Is Nothing Then
            theRoot = Nothing
        ElseIf anItem.Group Is Nothing Then
            If anItem.Hidden = False Then
                theRoot = anItem
            Else
                theRoot = Nothing
            End If
        Else
            If anItem.Group.Hidden = False Then
                theRoot = anItem.Group
            Else
                theRoot = Nothing
            End If
        End If
        ' In highlight-only mode, a root that is not drawn red does not count.
        If Not theRoot Is Nothing Then
            If HighlightItemsOnly Then
                If theRoot.DrawColor <> System.Drawing.Color.Red Then
                    theRoot = Nothing
                End If
            End If
        End If

        Dim i As Integer
        If theRoot Is Nothing Then


            For i = 0 To m_ObteNix.AddFlow1.Nodes.Count - 1
                If HighlightItemsOnly Then
                    If m_ObteNix.AddFlow1.Nodes(i).DrawColor = System.Drawing.Color.Red Then
                        If m_ObteNix.AddFlow1.Nodes(i).Hidden = False Then
                            CType(m_ObteNix.AddFlow1.Nodes(i), Lassalle.Flow.Item).BringIntoView()
                            Exit Sub
                        End If
                    End If
                Else
                    If m_ObteNix.AddFlow1.Nodes(i).Hidden = False Then
                        CType(m_ObteNix.AddFlow1.Nodes(i), Lassalle.Flow.Item).BringIntoView()
                        Exit Sub
                    End If

                End If
            Next
            Exit Sub
        End If

        theRoot.BringIntoView()


    End Sub
    ''' <summary>
    ''' Recomputes the cached command flags from the snapshot. A single plain group can only be
    ''' deleted. A single node can be copied, and can be cut when it is deletable and not owned. A
    ''' single link can only be deleted. A multi-item selection starts fully enabled and is narrowed
    ''' item by item. The read-only and disable-copy gates at the end apply only to the paths that
    ''' reach them.
    ''' </summary>
    Private Sub UpdateStatus()
        ' In testing mode everything is switched off and the method exits early. m_HaveGroup keeps
        ' its previous value.
        If m_ObteNix.IsTesting Then
            m_CanCopy = False
            m_CanCut = False
            m_CanDelete = False
            m_OutOfDate = False

            Me.Highlight()
            Exit Sub
        End If
        Select Case m_items.Count
            Case 0
                m_CanCopy = False
                m_CanCut = False
                m_CanDelete = False
                m_OutOfDate = False
                m_HaveGroup = False
            Case 1
                If TypeOf m_items(0) Is KNGGroup AndAlso Not TypeOf m_items(0) Is KNGComponent Then
                    Dim group As KNGGroup = CType(m_items(0), KNGGroup)
                    m_CanCopy = False
                    m_CanCut = False
                    m_CanDelete = Not group.OnlyForView
                    m_OutOfDate = False
                    m_HaveGroup = True
                    Exit Select
                ElseIf TypeOf m_items(0) Is KNGNode Then
                    Dim node As KNGNode = CType(m_items(0), KNGNode)
                    m_CanCopy = True
                    m_CanDelete = Not node.OnlyForView
                    m_CanCut = m_CanDelete And Not node.BeenOwned
                    If node.DesignMapNode Is Nothing Then
                        m_OutOfDate = False
                    Else
                        m_OutOfDate = node.DesignMapNode.IsOutOfDate
                    End If
                    m_HaveGroup = False
                    Exit Select

                ElseIf TypeOf m_items(0) Is KNGLink Then
                    Dim link As KNGLink = CType(m_items(0), KNGLink)
                    m_CanCopy = False
                    m_CanCut = False
                    ' A link can be deleted only when it is editable and backed by a model link.
                    m_CanDelete = (Not link.OnlyForView And (link.KNLink Is Nothing) = False)
                    m_OutOfDate = False
                    m_HaveGroup = False
                    Exit Select
                End If
            Case Else
                Dim index As Integer
                Dim tryNote As Boolean = False
                m_HaveGroup = False

                m_CanCopy = True
                m_CanCut = True
                m_CanDelete = True
                ' Everything starts True, and each item can only switch flags off. A links-only
                ' selection keeps m_CanCopy and m_OutOfDate True.
                m_OutOfDate = True
                For index = 0 To m_items.Count - 1
                    ' Components also set m_HaveGroup. Only plain groups abort the whole
                    ' multi-item evaluation.
                    If TypeOf m_items(index) Is KNGGroup Then
                        m_HaveGroup = True
                    End If
                    If TypeOf m_items(index) Is KNGGroup AndAlso Not TypeOf m_items(index) Is KNGComponent Then
                        'Don't you dare to copy when groups include
                        'in the selection...
                        m_CanCopy = False
                        m_CanCut = False
                        m_CanDelete = False
                        m_OutOfDate = False
                        Exit Sub
                    End If
                    If TypeOf m_items(index) Is KNGNode Then
                        Dim node As KNGNode = CType(m_items(index), KNGNode)
                        ' A single stale node disables every command and marks the selection out
                        ' of date.
                        If Not node.UptoDate Then
                            m_CanCopy = False
                            m_CanCut = False
                            m_CanDelete = False
                            m_OutOfDate = True
                            Exit Sub
                        End If

                        ' Once any node is owned, cut stays off; the jump skips re-evaluating
                        ' later nodes.
                        If m_CanCut = False Then
                            'already set false
                            GoTo al
                        End If
                        m_CanCut = Not node.BeenOwned
al:
                        tryNote = True
                        If node.OnlyForView Then
                            m_CanDelete = False
                        End If
                    ElseIf TypeOf m_items(index) Is KNGLink Then
                        Dim link As KNGLink = CType(m_items(index), KNGLink)
                        If link.OnlyForView Or ((link.KNLink Is Nothing) = True) Then
                            m_CanDelete = False
                        End If
                    End If
                Next
                ' When nodes are present, copy is forced back on and staleness off. Cut further
                ' requires the whole selection to be deletable.
                If tryNote Then
                    '  Mean there is some nodes...

                    m_CanCopy = True
                    If (m_CanCut = True) Then
                        m_CanCut = m_CanDelete
                    End If
                    m_OutOfDate = False
                End If

        End Select

        ' Read-only mode removes delete and cut but leaves copy available.
        m_CanDelete = (m_CanDelete And Not m_ObteNix.IsReadOnly)
        m_CanCut = (m_CanCut And Not m_ObteNix.IsReadOnly)
        If m_DisableCopyPaste Then
            '  don't let the credential can have access to
            '  copy or cut...
            m_CanCopy = False
            m_CanCut = False
        End If

    End Sub
    ''' <summary>
    ''' Returns when any selected node is already in view. Otherwise it scrolls to the first
    ''' selected node. A selection made up only of links is never scrolled.
    ''' </summary>
    Public Sub BringIntoView()
        If m_ObteNix.AddFlow1.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Dim linkInView As Boolean = False
        Dim anItem As Lassalle.Flow.Item
        Dim isALink = False
        For Each anItem In m_ObteNix.AddFlow1.SelectedItems()
            If TypeOf anItem Is KNGNode Then
                If anItem.IsInView Then
                    Exit Sub
                End If
            Else
                isALink = True
                If anItem.IsInView Then
                    linkInView = True
                End If
            End If
        Next
        If linkInView And Not isALink Then
            Exit Sub
        End If
        For Each anItem In m_ObteNix.AddFlow1.SelectedItems()
            If TypeOf anItem Is KNGNode Then
                anItem.BringIntoView()
                Exit Sub
            End If
            If Not isALink Then
                anItem.BringIntoView()
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Goes through the IDs in order and scrolls to each matching node. It stops the whole method
    ''' as soon as a matching node is found already in view, so later IDs are not visited.
    ''' </summary>
    Public Sub BringIntoView(ByVal in_IDs As ArrayList)
        Dim ID As String
        Dim node As KNGNode

        For Each ID In in_IDs
            For Each node In m_ObteNix.AddFlow1.Nodes
                If node.ID = ID Then
                    If node.IsInView = True Then
                        Return
                    End If
                    node.BringIntoView()
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Collects every node or group whose drawing differs from its normal, non-highlighted style,
    ''' keyed by design-map ID and sorted by ID, with its current draw colour. The root is compared
    ''' with the black, width-2 style that ClearHighLight gives it. View-only nodes are compared
    ''' with dark grey. Selected nodes then overwrite their entries with Selected set True.
    ''' </summary>
    Public ReadOnly Property HighlightedNodes() As SortedList
        Get
            Dim highlighted As New SortedList
            Dim anItem As Lassalle.Flow.Item = Nothing

            For Each anItem In m_Addflow.Items
                If TypeOf anItem Is KNGGroup Then
                    Dim graphGroup As KNGGroup = CType(anItem, KNGGroup)
          If (graphGroup.DrawWidth <> graphGroup.DisplayProperty.BorderWidth) Or _
                    (anItem.DrawColor <> graphGroup.DisplayProperty.BorderColor) Or _
                    (anItem.TextColor <> graphGroup.DisplayProperty.TextColor) Then
            Dim ob As New DmWpfControls.SelectionItem
            ob.Selected = False
            ob.textColor = anItem.DrawColor
            If Not graphGroup.DesignMapNode Is Nothing Then
              ' Setting SortedList.Item adds the key or replaces an existing entry, so duplicate
              ' IDs keep the last value.
              highlighted.Item((graphGroup.DesignMapNode.ID)) = ob
            End If
          End If
                ElseIf TypeOf anItem Is KNGNode Then
                    Dim node As KNGNode = CType(anItem, KNGNode)
                    Dim ob As New DmWpfControls.SelectionItem
                    ob.Selected = False
                    ob.textColor = anItem.DrawColor

                    If m_ObteNix.m_Root Is anItem Then
                        If (m_ObteNix.m_Root.DrawWidth <> 2) Or _
                            (CType(m_ObteNix.m_Root, Lassalle.Flow.Item).DrawColor <> Color.Black) Then
                            If Not m_ObteNix.m_Root.DesignMapNode Is Nothing Then
                                highlighted.Item((m_ObteNix.m_Root.DesignMapNode.ID)) = ob
                            End If
                        End If
                    Else
                        If (node.DrawWidth <> node.DisplayProperty.BorderWidth) Or _
                            (node.OnlyForView And ((node.TextColor <> Color.DarkGray) Or _
                                (node.DrawColor <> Color.DarkGray))) Or _
                            (Not node.OnlyForView And _
                            ((node.TextColor <> node.DisplayProperty.TextColor) Or (node.DrawColor <> node.DisplayProperty.BorderColor))) Then
                            If Not node.DesignMapNode Is Nothing Then
                                highlighted.Item((node.DesignMapNode.ID)) = ob
                            End If
                        End If
                    End If
                End If
            Next

            Dim obj As Object = Nothing

            For Each obj In m_items
                If TypeOf obj Is KNGNode Then
                    Dim node As KNGNode = CType(obj, KNGNode)
                    If Not node.DesignMapNode Is Nothing Then
                        Dim ob As New DmWpfControls.SelectionItem
                        ob.Selected = True
                        ob.textColor = CType(node, Lassalle.Flow.Item).DrawColor
                        highlighted.Item(node.DesignMapNode.ID) = ob
                    End If
                End If
            Next
            Return highlighted
        End Get
    End Property
    ''' <summary>
    ''' Resets every item to its normal look. Groups use their display borders, shown grey in
    ''' compact mode. KNGOpNode items are left as they are. Nodes use their display colours, or dark
    ''' grey when view-only. Links are black and thick when broken, light grey when view-only, and
    ''' grey otherwise. Any exception ends the loop, so later items keep their colours.
    ''' </summary>
    Public Sub ClearHighLight()
        If m_IsWorking Then
            Exit Sub
        End If
        Dim anItem As Lassalle.Flow.Item

        Try
            For Each anItem In m_Addflow.Items
                If TypeOf anItem Is KNGGroup Then
                    Dim group As KNGGroup = CType(anItem, KNGGroup)
                    group.DrawWidth = group.DisplayProperty.BorderWidth
                    anItem.DrawColor = group.DisplayProperty.BorderColor
                    anItem.TextColor = group.DisplayProperty.TextColor
                    If m_ObteNix.CompactMode Then
                        anItem.DrawColor = Color.Gray
                    End If
                ElseIf TypeOf anItem Is KNGOpNode Then

                ElseIf TypeOf anItem Is KNGNode Then
                    Dim node As KNGNode = CType(anItem, KNGNode)
                    node.DrawWidth = node.DisplayProperty.BorderWidth
                    If node.OnlyForView Then
                        anItem.TextColor = Color.DarkGray
                        anItem.DrawColor = Color.DarkGray
                    Else
                        anItem.TextColor = node.DisplayProperty.TextColor
                        anItem.DrawColor = node.DisplayProperty.BorderColor
                    End If

                ElseIf TypeOf anItem Is KNGLink Then
                    Dim link As KNGLink = CType(anItem, KNGLink)
                    If link.IsBroken Then
                        anItem.DrawColor = Color.Black
                        link.DrawWidth = 2
                        anItem.TextColor = Color.Black
                    ElseIf link.OnlyForView Then
                        anItem.DrawColor = Color.LightGray
                        link.DrawWidth = m_Addflow.DefLinkProp.DrawWidth
                        anItem.TextColor = Color.LightGray
                    Else

                        anItem.DrawColor = Color.Gray
                        'Normal Link
                        link.DrawWidth = m_Addflow.DefLinkProp.DrawWidth
                        anItem.TextColor = Color.Gray
                        ' Normal links that carry map-link entries are redrawn after being
                        ' recoloured.
                        If link.MapLinkSet.Count > 0 Then
                            link.Draw()
                        End If

                    End If
                End If

                ' The root is forced to black with width 2 after its own reset. HighlightedNodes
                ' treats that style as not highlighted.
                If m_ObteNix.m_Root Is anItem Then
                    m_ObteNix.m_Root.DrawWidth = 2
                    m_ObteNix.m_Root.DrawColor = Color.Black
                End If

            Next

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Repaints from scratch. With auto-highlight on, a multi-item selection is coloured without
    ''' neighbours, while a single node or link is coloured along with its neighbours.
    ''' </summary>
    Private Sub Highlight()

        Me.ClearHighLight()

        If m_ObteNix.AutoHighlightSelection _
        AndAlso m_items.Count <> 0 Then
            If m_items.Count > 1 Then
                Me.Highlight(m_items)
            Else
                If TypeOf m_items(0) Is KNGNode Then
                    Dim aNode As KNGNode = CType(m_items(0), KNGNode)
                    Me.Highlight(aNode, True)
                ElseIf TypeOf m_items(0) Is KNGLink Then
                    Dim aLink As KNGLink = CType(m_items(0), KNGLink)
                    Me.Highlight(aLink, True)

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Colours a visible node opaque red.
    ''' </summary>
    Private Sub Highlight(ByVal in_Node As KNGNode)
        If in_Node.Hidden = False Then
            in_Node.HighLight(Color.FromArgb(255, 255, 0, 0), True)
        End If
    End Sub
    ''' <summary>
    ''' Colours the node's links and neighbours, then its brothers, in red. Brothers are coloured
    ''' last, so red overrides a neighbour colour on any brother. The link pass repeats once per
    ''' brother with the same result, and when Brothers is empty nothing at all is coloured.
    ''' Duplicate links and their far ends are always salmon. With in_Expand, links dotted at both
    ''' ends are teal. Other arrowed links are green when the far arrow is dotted and blue
    ''' otherwise, and links with no arrow at either end stay uncoloured.
    ''' </summary>
    Private Sub Highlight(ByVal in_Node As KNGNode, ByVal in_Expand As Boolean)
        Dim link As KNGLink
        For Each brother As KNGNode In in_Node.Brothers
            For Each link In in_Node.Links

                If link.Hidden = False Then
                    If link.IsDuplicateLink Then
                        'Highlight this link!
                        link.HighLight(Color.Salmon, True)
                        CType(in_Node.GetLinkedNode(link), KNGNode).HighLight(Color.Salmon, True)

                    ElseIf in_Expand Then
                        If (link.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.ARROW_WITH_DOT) AndAlso _
                            (link.ArrowDst.Style = Lassalle.Flow.ArrowStyle.ARROW_WITH_DOT) Then
                            link.HighLight(Color.FromArgb(255, 0, 128, 128), True)
                            If link.Org Is in_Node Then
                                link.Dst.HighLight(Color.FromArgb(255, 0, 128, 128), True, _
                                        Color.FromArgb(255, 0, 128, 128))
                            Else
                                link.Org.HighLight(Color.FromArgb(255, 0, 128, 128), True, _
                                        Color.FromArgb(255, 0, 128, 128))
                            End If
                        ElseIf Not (link.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.ARROW_NONE) OrElse _
                                 Not (link.ArrowDst.Style = Lassalle.Flow.ArrowStyle.ARROW_NONE) Then

                            If link.Org Is in_Node Then
                                '   Only look at the first item...
                                If link.ArrowDst.Style = Lassalle.Flow.ArrowStyle.ARROW_WITH_DOT Then
                                    link.HighLight(Color.FromArgb(255, 0, 255, 0), True)
                                    link.Dst.HighLight(Color.FromArgb(255, 0, 255, 0), True, _
                                     Color.FromArgb(255, 0, 255, 0))
                                Else
                                    link.HighLight(Color.FromArgb(255, 0, 0, 255), True)
                                    link.Dst.HighLight(Color.FromArgb(255, 0, 0, 255), True, _
                                                    Color.FromArgb(255, 0, 0, 255))
                                End If
                            ElseIf link.Dst Is in_Node Then
                                If link.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.ARROW_WITH_DOT Then
                                    link.HighLight(Color.FromArgb(255, 0, 255, 0), True)
                                    link.Org.HighLight(Color.FromArgb(255, 0, 255, 0), True, _
                                     Color.FromArgb(255, 0, 255, 0))
                                Else
                                    link.HighLight(Color.FromArgb(255, 0, 0, 255), True)
                                    link.Org.HighLight(Color.FromArgb(255, 0, 0, 255), True, _
                                                    Color.FromArgb(255, 0, 0, 255))
                                End If
                            Else
                                ' Here the node is neither end of the link, so the link is blue
                                ' and its destination is coloured.
                                link.HighLight(Color.FromArgb(255, 0, 0, 255), True)
                                If link.Dst Is in_Node Then
                                    link.Org.HighLight(Color.FromArgb(255, 0, 0, 255), True, _
                                            Color.FromArgb(255, 0, 0, 255))
                                Else
                                    link.Dst.HighLight(Color.FromArgb(255, 0, 0, 255), True, _
                                            Color.FromArgb(255, 0, 0, 255))
                                End If
                            End If
                        End If

                    End If
                End If

            Next link
        Next
        For Each item As KNGNode In in_Node.Brothers
            item.HighLight(Color.FromArgb(255, 255, 0, 0), True)
        Next
    End Sub
    ''' <summary>
    ''' Public single-link red highlight, applied only when the link is visible.
    ''' </summary>
    Public Sub Highlight(ByVal in_Link As KNGLink)
        If in_Link.Hidden = False Then
            in_Link.HighLight(Color.FromArgb(255, 255, 0, 0), True)
        End If
    End Sub
    ''' <summary>
    ''' Colours the link red. With in_Expand, its origin is coloured blue and its destination green,
    ''' so the direction can be seen.
    ''' </summary>
    Private Sub Highlight(ByVal in_Link As KNGLink, ByVal in_Expand As Boolean)
        If in_Link.Hidden = False Then
            in_Link.HighLight(Color.FromArgb(255, 255, 0, 0), True)
            If in_Expand Then
                in_Link.Org.HighLight(Color.FromArgb(255, 0, 0, 255), True, _
                                                Color.FromArgb(255, 0, 0, 255))
                in_Link.Dst.HighLight(Color.FromArgb(255, 0, 255, 0), True, _
                                                Color.FromArgb(255, 0, 255, 0))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Colours each link red and each node through the node overload without expansion, which means
    ''' brothers in red and duplicate links in salmon. Nodes backed by a core node are also gathered
    ''' into nodehash.
    ''' </summary>
    Private Sub Highlight(ByVal in_Selection As ArrayList)
        Dim anItem As Lassalle.Flow.Item
        Dim nodehash As New Hashtable(in_Selection.Count)
        For Each anItem In in_Selection
            If TypeOf anItem Is KNGLink Then
                Me.Highlight(CType(anItem, KNGLink), False)
            ElseIf TypeOf anItem Is KNGNode Then
                Dim aNode As KNGNode = CType(anItem, KNGNode)
                Me.Highlight(aNode, False)
                If aNode.KNNode Is Nothing Then
                Else
                    If Not nodehash.ContainsKey(aNode) Then
                        nodehash.Add(aNode, Nothing)
                    End If
                End If
            End If
        Next
    End Sub
End Class
