' Mirrors a DranoTo design map (its nodes, node groups and links) as nodes and links on a Lassalle
' AddFlow diagram, and keeps the two in step while the diagram is edited. The Build methods wrap
' entries that already exist in the design map. The AddNew methods first add the entry to the
' design map and then build the graph object, and the Insert, Move, Split, Reverse and Remove
' methods change group membership, duplicates and links in both places. Two pieces of state are
' shared by all of them: the AddFlow Nodes collection and the graph's DesignMap. Every lookup by
' ID is a linear scan of the AddFlow nodes that returns the first brother of the match, so a
' design-map entry, and for group types its node group, must exist before the graph object that
' wraps it is built.
Imports Lassalle.Flow

Public Class KNGItems
    ''' <summary>
    ''' The graph's AddFlow control, captured once in the constructor. Every graph node built here
    ''' is added to its Nodes collection, and GetGNode and GetGLink search only that collection.
    ''' </summary>
    Private m_Addflow As AddFlow
    ''' <summary>
    ''' The owning graph. It supplies DesignMap, Orientation and ManualEdit, and nearly every method
    ''' dereferences its DesignMap.
    ''' </summary>
    Private m_Graph As ObteNix

    Public Sub New(ByVal in_graph As ObteNix)
        Me.m_Graph = in_graph
        Me.m_Addflow = in_graph.AddFlow1
    End Sub
    ''' <summary>
    ''' Builds a group that exists only on the canvas. No design-map node or node group is created,
    ''' and the graph's current orientation is copied at creation time. OnlyForView is set after the
    ''' node is added to AddFlow; AddNewGLink and the Move methods test that flag when they later
    ''' register such nodes in the design map.
    ''' </summary>
    Friend Function NewViewOnlyGroup(ByVal in_Name As String, in_GroupID As String, in_associatedDesignMapId As String) As ViewOnlyGroup
        Dim LytNode As New ViewOnlyGroup(Me.m_Graph)

        LytNode.Name = in_Name
        LytNode.OwnerKDMId = in_associatedDesignMapId
        LytNode.Orientation = m_Graph.Orientation
        LytNode.GroupID = in_GroupID
        Me.m_Addflow.Nodes.Add(LytNode)
        LytNode.OnlyForView = True
        Return LytNode
    End Function
    ''' <summary>
    ''' Rebuilds the whole canvas from the design map in three passes. The first pass builds one
    ''' undrawn graph node per design-map node. The second pass fills each group node with its
    ''' members, duplicating members flagged Duplicated, and sets the group's root and internal
    ''' links. The third pass adds the remaining links. Returns False only when DesignMap or its
    ''' Nodes is Nothing; after that point the result is True.
    ''' </summary>
    Public Function BuildDesignMap() As Boolean
        Dim KNDMNode As DranoTo.KNDesignMapNode
        Dim KNDMLink As DranoTo.KNLink
        Dim KNDMGroup As DranoTo.KNDesignMapNodeGroup
        Dim GNode As KNGNode
        Dim sortedList As New ArrayList
        Dim GBnode As KNGGroup
        Dim GDMNode As KNGNode
        Dim GLink As KNGLink
        Dim e As IEnumerator


        If Me.m_Graph.DesignMap Is Nothing Then Return False
        If Me.m_Graph.DesignMap.Nodes Is Nothing Then Return False

        ' From here on a failing statement is skipped and execution goes on, so one bad node,
        ' group or link does not stop the rebuild.
        On Error Resume Next
        ' The canvas is emptied first, so the lookups in the later passes only find nodes built by
        ' the first pass.
        Me.m_Addflow.Nodes.Clear()
        e = Me.m_Graph.DesignMap.Nodes.GetEnumerator
        While e.MoveNext
            KNDMNode = e.Current
            ' Components and common practices are tested before the general group case, so a type
            ' that reports more than one of these flags gets the most specific builder. BuildGNode
            ' uses the same order.
            If KNDMNode.KNNode.NodeType.IsComponent Then
                BuildComponentGroupNode(KNDMNode, False)
            ElseIf KNDMNode.KNNode.NodeType.IsCommonPractice Then
                BuildCPGroupNode(KNDMNode, False)
            ElseIf KNDMNode.KNNode.NodeType.IsGroup Then
                BuildGroupNode(KNDMNode, False)
            Else
                BuildPrimitiveNode(KNDMNode, False)
            End If
        End While

        Dim bGroups As New ArrayList
        Dim e1 As IEnumerator
        Dim e2 As IEnumerator
        e = Me.m_Graph.DesignMap.NodeGroups.GetEnumerator
        While e.MoveNext
            KNDMGroup = e.Current
            ' A node group carries the same ID as the design-map node that owns it, so the group's
            ' graph node from the first pass is found by that ID.
            GBnode = CType(Me.GetGNode(KNDMGroup.ID), KNGGroup)
            If GBnode IsNot Nothing Then
                sortedList.Add(GBnode)
                Dim tmpgnode As KNGNode
                e1 = KNDMGroup.Nodes.GetEnumerator
                While e1.MoveNext
                    KNDMNode = e1.Current
                    GDMNode = Nothing
                    tmpgnode = Me.GetGNode(KNDMNode.ID)
                    If tmpgnode IsNot Nothing Then
                        ' A member flagged Duplicated gets a fresh copy, made through
                        ' DuplicateNode without drawing, so the group holds its own brother and
                        ' the first brother stays outside.
                        If KNDMNode.Duplicated Then
                            GDMNode = DuplicateNode(tmpgnode, False)
                        Else
                            GDMNode = tmpgnode
                        End If
                    End If

                    If GDMNode IsNot Nothing Then
                        GBnode.SetAsChild(GDMNode)
                        ' The group's Root becomes the member whose ID equals the node group's
                        ' Root ID; if no member matches, Root is left as it was.
                        If GDMNode.ID = KNDMGroup.Root Then
                            GBnode.Root = GDMNode
                        End If
                    End If

                    GDMNode = Nothing
                End While

                e2 = KNDMGroup.Links.GetEnumerator

                While e2.MoveNext
                    KNDMLink = e2.Current
                    ' Passing the group makes BuildGLink resolve both ends to the copies that sit
                    ' in this group, not to the first brothers elsewhere on the canvas.
                    GLink = Me.BuildGLink(KNDMLink, GBnode)
                    If GLink IsNot Nothing Then
                        GBnode.SetAsChild(GLink)
                    End If
                End While

            End If
        End While

        e = Me.m_Graph.DesignMap.Links.GetEnumerator

        While e.MoveNext
            KNDMLink = e.Current
            ' Links whose two ends are the same node get no graph link.
            If KNDMLink.FromNodeID <> KNDMLink.ToNodeID Then
                ' A link already built inside a group in the second pass is found here, so it is
                ' not built a second time at the top level.
                If Me.GetGLink(KNDMLink) Is Nothing Then
                    GLink = Me.BuildGLink(KNDMLink)
                End If
            End If
        End While
        Return True
    End Function


    ''' <summary>
    ''' Builds an outline view that contains only the group-type nodes. Each group is collapsed and
    ''' locked, and the design-map links are condensed into one visible link between the two groups
    ''' that hold their ends. The canvas is not cleared first. DesignMap itself must be set; only a
    ''' missing Nodes collection gives False.
    ''' </summary>
    Public Function BuildOutLineMap() As Boolean
        Dim sortedList As New ArrayList
        Dim KNDMNode As DranoTo.KNDesignMapNode
        Dim KNDMLink As DranoTo.KNLink
        Dim GNode As KNGNode
        Dim GAnode As KNGGroup
        Dim e As IEnumerator

        If Me.m_Graph.DesignMap.Nodes Is Nothing Then Return False

        ' Errors from here on are skipped, so a failing group or link is passed over and the
        ' result is still True.
        On Error Resume Next
        e = Me.m_Graph.DesignMap.Nodes.GetEnumerator
        While e.MoveNext
            KNDMNode = e.Current
            If KNDMNode.KNNode.NodeType.IsGroup Then
                GAnode = BuildGNode(KNDMNode)
                ' Outline groups stay collapsed: they cannot be expanded and cannot be dragged on
                ' either axis.
                GAnode.Collapse()
                GAnode.CanExpand = False
                GAnode.XMoveable = False
                GAnode.YMoveable = False
                ' The part of the node's ID before the first dot is passed to GetIDSerial. For
                ' example, "A.B" gives "A"; an ID without a dot is passed whole.
                Dim tmps As String = KNDMNode.KNNode.ID
                Dim tmpMultiID As String() = tmps.Split(".".ToCharArray)
                GAnode.LytInfo.ID = GetIDSerial(tmpMultiID(0))
            End If
        End While

        e = Me.m_Graph.DesignMap.Links.GetEnumerator
        While e.MoveNext
            KNDMLink = e.Current
            ' Links that join two nodes of one group, or whose ends are not in any group, add
            ' nothing here.
            Me.AddOutLineLink(KNDMLink)
        End While

        Return True
    End Function
    ''' <summary>
    ''' Condenses one design-map link into the outline. The visible, selectable link between the two
    ''' end groups is reused or created, and a hidden child link that carries in_Link is hung under
    ''' it through AddGLink. Returns that visible link. Returns Nothing for a self-loop, a missing
    ''' design map, an end absent from the design map, an end in no group, or two ends in the same
    ''' group.
    ''' </summary>
    Private Function AddOutLineLink(ByVal in_Link As DranoTo.KNLink) As KNGLink
        Dim GNode As KNGNode
        Dim GTNode As KNGNode
        Dim orgNodeId As String = in_Link.FromNodeID
        Dim dstNodeId As String = in_Link.ToNodeID
        Dim fromGpId As String = ""
        Dim toGpId As String = ""

        If orgNodeId = dstNodeId Then
            Return Nothing
        End If

        If Me.m_Graph.DesignMap Is Nothing Then
            Return Nothing
        End If

        Dim fromKnNode As DranoTo.KNDesignMapNode = Me.m_Graph.DesignMap.Nodes(orgNodeId)
        Dim toKnNode As DranoTo.KNDesignMapNode = Me.m_Graph.DesignMap.Nodes(dstNodeId)

        If fromKnNode Is Nothing Or toKnNode Is Nothing Then
            Return Nothing
        End If

        fromGpId = ""
        toGpId = ""
        For Each knGp As DranoTo.KNDesignMapNodeGroup In Me.m_Graph.DesignMap.NodeGroups
            ' Each end keeps the ID of the first group found to hold it, and the search stops
            ' once both ends have a group.
            If Len(fromGpId) = 0 AndAlso knGp.HasNode(fromKnNode) Then
                fromGpId = knGp.ID
            End If
            If Len(toGpId) = 0 AndAlso knGp.HasNode(toKnNode) Then
                toGpId = knGp.ID
            End If

            If Len(fromGpId) > 0 AndAlso Len(toGpId) > 0 Then
                Exit For
            End If
        Next

        ' Example: a source in group G1 and a target in G2 go on; if both ends are in G1, the
        ' result is Nothing.
        If Len(fromGpId) > 0 AndAlso Len(toGpId) > 0 AndAlso fromGpId <> toGpId Then
            GNode = Me.GetGNode(fromGpId)
            GTNode = Me.GetGNode(toGpId)

            Dim tmpLink As KNGLink
            Dim returnLink As KNGLink = Nothing

            ' Only a selectable link can be taken. The hidden per-link children are never
            ' selectable, so each pair of groups keeps at most the first visible link this loop
            ' finds.
            For Each tmpLink In GNode.Links
                If tmpLink.Selectable AndAlso GNode.GetLinkedNode(tmpLink) Is GTNode Then
                    returnLink = tmpLink
                    Exit For
                End If
            Next

            If returnLink Is Nothing Then
                ' The summary link is built without a KNLink; only its hidden children carry
                ' design-map links.
                returnLink = Me.AddNewGLink(GNode, GTNode)
                returnLink.Selectable = True
                returnLink.Hidden = False
            End If

            ' One hidden child per design-map link. Its tag and text are the short text of the
            ' link's source node.
            tmpLink = Me.AddNewGLink(GNode, GTNode)
            tmpLink.KNLink = in_Link
            tmpLink.Draw()
            tmpLink.Tag = Me.m_Graph.DesignMap.Nodes(in_Link.FromNodeID).KNNode.ShortText
            tmpLink.Text = CStr(tmpLink.Tag)
            ' Hiding the child and making it unselectable keeps only the summary link visible and
            ' clickable, and keeps the child out of the reuse search above.
            tmpLink.Selectable = False
            tmpLink.Hidden = True


            returnLink.AddGLink(tmpLink)
            Return returnLink
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Splits a node in two and places the new node in front of the original. Every
    ''' design-map-backed incoming link is moved to the new node, and the new node is linked to the
    ''' original. Example: A→X and B→X become A→X', B→X' and X'→X. Returns Nothing when the node
    ''' type has ParseText set, when Split returns Nothing, when the graph node cannot be built, or
    ''' when the split did not create the link from the new node to the original.
    ''' </summary>
    Public Function SplitNode(ByVal in_Node As KNGNode) As KNGNode
        Dim n As DranoTo.KNDesignMapNode
        Dim gLink As KNGLink
        Dim newNode As KNGNode
        Dim i As IEnumerator

        If in_Node.KNNode.NodeType.ParseText Then
            Return Nothing
        End If

        n = in_Node.DesignMapNode.Split()
        If n Is Nothing Then
            Return Nothing
        End If

        newNode = Me.BuildGNode(n)
        If newNode Is Nothing Then
            Return Nothing
        End If

        ' Makes sure the chaining link exists before anything is rewired. The final step reads
        ' that same link from the design-map links.
        If newNode.DesignMapNode.OutLinks(newNode.ID, in_Node.ID) Is Nothing Then
            Return Nothing
        End If

        Dim l As New ArrayList
        i = in_Node.InLinks.GetEnumerator
        While i.MoveNext()
            gLink = i.Current
            ' Only links backed by a design-map link are moved; links without a KNLink stay on the
            ' original node.
            If gLink.KNLink IsNot Nothing Then
                gLink.RemoveMapedLink()
                ' A link that already comes from the new node is not rewired, since that would
                ' join the new node to itself.
                If gLink.Org.ID <> newNode.ID Then
                    ' The old links are collected and removed after the loop, so InLinks is not
                    ' changed while it is being enumerated.
                    l.Add(gLink)
                    ' This overload only creates a link when the KNLink's FromNodeID and ToNodeID
                    ' equal the IDs of the two given nodes.
                    BuildGLink(gLink.KNLink, gLink.Org, newNode).MapLink()
                End If
            End If
        End While

        i = l.GetEnumerator
        While i.MoveNext
            gLink = i.Current
            gLink.Remove()
        End While

        Me.BuildGLink(m_Graph.DesignMap.Links(newNode.ID, in_Node.ID), newNode, in_Node).Draw()

        Return newNode

    End Function
    ''' <summary>
    ''' Pastes another design map into this one and selects what it adds. Nodes come first, then the
    ''' members of new components and groups, then links filtered by in_linkRule. Components and
    ''' groups take in_Orientation. Returns a map from each source group's KNNode ID to the ID of
    ''' the design-map node created for its copy, so callers can translate references.
    ''' </summary>
    Public Function InsertDesignMap(ByVal in_DesignMap As DranoTo.KNDesignMap, ByVal in_Orientation As DranoTo.KNDesignMapView.enumOrientation, Optional in_linkRule As InsertLinkRule = InsertLinkRule.All) As Dictionary(Of String, String)
        Dim l As New ArrayList
        Dim m As New Dictionary(Of String, String)
        Dim Ndm As DranoTo.KNDesignMapNode
        Dim Gns As KNGNode
        Dim KndmLink As DranoTo.KNLink
        Dim GLink As KNGLink
        Dim GsComp As KNGComponent
        ' Group nodes wait here until every node is placed. A SortedList without a comparer orders
        ' its keys through IComparable, so the group objects must support that comparison once
        ' more than one is added.
        Dim NosGrp As SortedList
        Dim e As IEnumerator

        NosGrp = New SortedList


        e = in_DesignMap.Nodes.GetEnumerator

        While e.MoveNext()

            Ndm = e.Current
            Dim gnodeFromTNode As Boolean = False

            ' Group types that are not components always get a new copy, even when a node with the
            ' same ID is already on the canvas, so a pasted group never merges into an existing
            ' one.
            If Ndm.KNNode IsNot Nothing AndAlso Ndm.KNNode.NodeType IsNot Nothing _
                AndAlso Ndm.KNNode.NodeType.IsGroup AndAlso Not Ndm.KNNode.NodeType.IsComponent Then
                Gns = Nothing
                gnodeFromTNode = True
            Else
                Gns = Me.GetGNode(Ndm.ID)
            End If

            If Gns Is Nothing Then
                If gnodeFromTNode Then
                    Dim tmpKnNode As DranoTo.KNNode = Ndm.KNNode.Clone
                    If tmpKnNode IsNot Nothing Then
                        ' ResetID gives the clone its own identity. The old-to-new pair is then
                        ' recorded in the returned map.
                        tmpKnNode.ResetID()
                        Dim tmpNodeGroup As DranoTo.KNDesignMapNode = Me.AddNewDesignMapNode(tmpKnNode)
                        If tmpNodeGroup IsNot Nothing Then
                            Gns = Me.BuildGNode(tmpNodeGroup)
                        End If
                        m(Ndm.KNNode.ID) = tmpNodeGroup.ID
                    End If
                Else
                    ' AddNewGNode returns Nothing when the ID is already in the design map; the
                    ' Continue below then skips the node, including the drawing-style step.
                    Gns = Me.AddNewGNode(Ndm)
                End If

                If Gns Is Nothing Then Continue While

                Gns.Selected = True
                If TypeOf Gns Is KNGComponent Then
                    l.Add(Gns)
                ElseIf TypeOf Gns Is KNGGroup Then
                    ' The value is the source map's ID, so InsertGroup can read that group's
                    ' members from the source node group.
                    NosGrp(Gns) = Ndm.ID
                End If
            Else

                ' A node already on the canvas but not in the design map, that is, a view-only
                ' node, is registered and becomes a normal node.
                If Me.m_Graph.DesignMap.Nodes(Ndm.ID) Is Nothing Then
                    Me.AddNewDesignMapNode(Gns.DesignMapNode)
                    Gns.OnlyForView = False
                End If

            End If
            ' In manual-edit mode each inserted node's links drop their stored bend points.
            Gns.SetDrawingStyle(Me.m_Graph.ManualEdit)
            If Me.m_Graph.ManualEdit Then
                Dim tmpe As IEnumerator
                tmpe = Gns.Links.GetEnumerator
                While tmpe.MoveNext
                    GLink = tmpe.Current
                    GLink.Points.Clear()
                End While
            End If


        End While
        ' Components are filled only after all pasted nodes exist, so InsertComponent finds
        ' members that the first loop already placed.
        e = l.GetEnumerator
        While e.MoveNext()
            GsComp = e.Current
            InsertComponent(GsComp)
            GsComp.Selected = True
            GsComp.Orientation = in_Orientation

        End While


        Dim objKey As KNGGroup
        e = NosGrp.Keys.GetEnumerator


        While e.MoveNext
            objKey = e.Current
            InsertGroup(objKey, CStr(NosGrp(objKey)), in_DesignMap)
            objKey.Selectable = True
            objKey.Orientation = in_Orientation

        End While

        ' With NoLinks, only nodes and group members are inserted.
        If in_linkRule = InsertLinkRule.NoLinks Then Return m

        e = in_DesignMap.Links.GetEnumerator
        While e.MoveNext
            KndmLink = e.Current
            ' NotTransParamOnly skips links whose type has TransferParameter set; All keeps every
            ' link. Both sides of this And are always evaluated.
            If Not (InsertLinkRule.NotTransParamOnly = in_linkRule And KndmLink.LinkType.TransferParameter) Then
                ' A graph link in either direction between the two IDs counts as present.
                GLink = Me.GetGLink(KndmLink.FromNodeID, KndmLink.ToNodeID, True)
                If GLink Is Nothing Then
                    GLink = Me.AddNewGLink(KndmLink)
                    If GLink IsNot Nothing Then
                        GLink.Selected = True
                        GLink.KNLink.CustomStatuses = KndmLink.CustomStatuses
                    End If
                Else
                    ' The graph link exists, but the design map has no link in either direction. A
                    ' new design-map link is created in the source's direction and type and
                    ' attached to the existing graph link. If either direction already exists, the
                    ' graph link is left unchanged.
                    If Me.m_Graph.DesignMap.Links(KndmLink.FromNodeID, KndmLink.ToNodeID) Is Nothing AndAlso
                            Me.m_Graph.DesignMap.Links(KndmLink.ToNodeID, KndmLink.FromNodeID) Is Nothing Then
                        Dim tmpNewKnLink As DranoTo.KNLink = Me.AddKNLink(KndmLink.FromNodeID, KndmLink.ToNodeID, KndmLink.LinkType, False)
                        If tmpNewKnLink IsNot Nothing Then
                            GLink.KNLink = tmpNewKnLink
                            GLink.KNLink.CustomStatuses = KndmLink.CustomStatuses
                        End If
                    End If
                End If

                If GLink IsNot Nothing AndAlso Me.m_Graph.ManualEdit Then
                    GLink.Points.Clear()
                End If

            End If
        End While

        Return m
    End Function


    ''' <summary>
    ''' Refreshes a component and loads its own design map into the canvas. Every member node is
    ''' moved into the component graph node, and each internal link is rebuilt as a component link.
    ''' The component's root is set from the map's AutomaticRoot. Always returns True.
    ''' </summary>
    Public Function InsertComponent(ByVal in_GComponent As KNGComponent) As Boolean
        Dim GNode As KNGNode
        Dim DMNode As DranoTo.KNDesignMapNode
        Dim DMlink As DranoTo.KNLink
        Dim gLink As KNGLink
        Dim gdmNode As DranoTo.KNDesignMapNode

        in_GComponent.Component.Refresh()
        Dim comDesignMap As DranoTo.KNDesignMap = in_GComponent.Component.GetDesignMap
        in_GComponent.NodeGroup.Root = comDesignMap.AutomaticRoot
        Dim e As IEnumerator

        e = comDesignMap.Nodes.GetEnumerator
        While e.MoveNext
            DMNode = e.Current
            GNode = Me.GetGNode(DMNode.ID)
            ' A member that is not on the canvas yet is created from its KNNode and moved in.
            If GNode Is Nothing Then
                GNode = Me.AddNewGNode(DMNode.KNNode)
                Me.MoveIntoComponent(GNode, in_GComponent)
            Else
                ' The member is on the canvas but not in the design map: it is registered, redrawn
                ' and moved in.
                If Me.m_Graph.DesignMap.Nodes(DMNode.ID) Is Nothing Then
                    gdmNode = Me.AddNewDesignMapNode(DMNode.KNNode)
                    GNode.DesignMapNode = gdmNode
                    GNode.OnlyForView = False
                    GNode.Draw()
                    Me.MoveIntoComponent(GNode, in_GComponent)
                ElseIf GNode.DesignMapNode.Duplicated Or GNode.Group IsNot Nothing Then
                    GNode = DuplicateNode(GNode)
                    Me.MoveIntoComponent(GNode, in_GComponent)
                Else
                    Me.MoveIntoComponent(GNode, in_GComponent)
                End If

            End If

            If GNode.ID = comDesignMap.AutomaticRoot Then
                in_GComponent.Root = GNode
            End If
        End While

        e = comDesignMap.Links.GetEnumerator
        While e.MoveNext
            DMlink = e.Current
            ' Links with an end outside the component's own map are ignored.
            If comDesignMap.Nodes(DMlink.FromNodeID) Is Nothing Or comDesignMap.Nodes(DMlink.ToNodeID) Is Nothing Then
                Continue While
            End If

            ' An existing graph link between the two IDs is found in either direction.
            gLink = Me.GetGLink(DMlink.FromNodeID, DMlink.ToNodeID, True)
            If gLink Is Nothing Then
                Me.AddExistKNLink(DMlink)
                gLink = Me.BuildGLink(DMlink, in_GComponent)
                in_GComponent.AddLink(gLink)
            Else
                Dim tmpKNLink As DranoTo.KNLink = gLink.KNLink
                ' Same type and same direction: the existing link is taken into the component. Its
                ' mapping is dropped, it stops being view-only, it is detached from its source's
                ' OutLinks, and a component link is built for the component's KNLink.
                If tmpKNLink.LinkType.Name = DMlink.LinkType.Name And tmpKNLink.FromNodeID = DMlink.FromNodeID And tmpKNLink.ToNodeID = DMlink.ToNodeID Then
                    gLink.RemoveMapedLink()
                    gLink.OnlyForView = False
                    gLink.Org.OutLinks.Remove(gLink)
                    If Me.m_Graph.DesignMap.Links(DMlink.FromNodeID, DMlink.ToNodeID) Is Nothing Then
                        Me.AddExistKNLink(DMlink)
                    End If
                    gLink = Me.BuildGLink(DMlink, in_GComponent)
                    in_GComponent.AddLink(gLink)
                    gLink.MapLink()
                Else
                    ' Different type or direction: the old link is removed and replaced by the
                    ' component's link. Message "str20123", naming both end texts, is shown only
                    ' when the old link was not view-only.
                    If Not gLink.OnlyForView Then
                        KNMsgBox("str20123", New Object() {gLink.Org.Text, gLink.Dst.Text})
                    End If
                    Me.RemoveGLink(gLink, False, False)
                    Me.AddExistKNLink(DMlink)
                    gLink = Me.BuildGLink(DMlink, in_GComponent)
                    in_GComponent.AddLink(gLink)
                    gLink.MapLink()
                End If
            End If

        End While
        Return True
    End Function


    ''' <summary>
    ''' Fills a new group with the members of the matching group in the source map. A member moves
    ''' only if it is on the canvas, not already in a group, and has at most one copy. The group is
    ''' laid out only when at least one member moved.
    ''' </summary>
    Private Sub InsertGroup(ByVal in_newGGroup As KNGGroup, ByVal in_oldGroupID As String, ByVal in_oldDesignMap As DranoTo.KNDesignMap)
        Dim KNDMNodeGroup As DranoTo.KNDesignMapNodeGroup
        Dim GNode As DranoTo.KNDesignMapNode
        Dim KnGNode As KNGNode
        Dim e As IEnumerator

        KNDMNodeGroup = in_oldDesignMap.NodeGroups(in_oldGroupID)
        If KNDMNodeGroup Is Nothing Then Exit Sub

        Dim needToLayout As Boolean = False
        e = KNDMNodeGroup.Nodes.GetEnumerator
        While e.MoveNext
            GNode = e.Current
            KnGNode = Me.GetGNode(GNode.ID)
            If KnGNode Is Nothing Then Continue While
            If KnGNode.Group Is Nothing Then
                ' Nodes with more than one brother stay where they are.
                If KnGNode.Brothers Is Nothing OrElse KnGNode.Brothers.Count <= 1 Then
                    If MoveIntoGroup(KnGNode, in_newGGroup) Then
                        needToLayout = True
                    End If
                End If
            End If

        End While
        If needToLayout = True Then
            in_newGGroup.LayOut()
        End If

    End Sub

    ''' <summary>
    ''' Puts a node into a component. It unmaps the node's links, registers the node if it is
    ''' view-only, and adds it to the component. Each incoming or outgoing link whose other end is
    ''' already in the component is rebuilt as a component link, with its KNLink added to the design
    ''' map if missing. Finally the node's links are remapped. Returns True.
    ''' </summary>
    Public Function MoveIntoComponent(ByVal in_Node As KNGNode, ByVal in_Comp As KNGComponent) As Boolean
        Dim GLink As KNGLink
        Dim GSLink As KNGLink
        Dim KnSLink As DranoTo.KNLink
        Dim PreKnLink As DranoTo.KNLink

        in_Node.RemoveMapedLinks()
        If Me.m_Graph.DesignMap.Nodes(in_Node.ID) Is Nothing Then
            Dim node_ID As Integer = Me.m_Graph.DesignMap.Nodes.Add(in_Node.DesignMapNode)
            in_Node.DesignMapNode = Me.m_Graph.DesignMap.Nodes(node_ID)
            in_Node.OnlyForView = False
            in_Node.DrawAll()
        End If
        in_Comp.AddNode(in_Node)


        Dim e As IEnumerator = in_Node.InLinks.GetEnumerator
        While e.MoveNext
            GLink = e.Current
            PreKnLink = GLink.KNLink
            If GLink IsNot Nothing Then
                If GLink.Org.Group IsNot Nothing Then
                    If GLink.Org.Group.ID Is in_Comp.ID Then
                        GLink.RemoveMapedLink()
                        If PreKnLink IsNot Nothing Then
                            If Me.m_Graph.DesignMap.Links(PreKnLink.FromNodeID, PreKnLink.ToNodeID) Is Nothing Then
                                ' Links.Add returns the link as stored, and that object is used
                                ' for the new component link.
                                PreKnLink = Me.m_Graph.DesignMap.Links.Add(PreKnLink, False, False)
                            End If
                            GSLink = Me.BuildGLink(PreKnLink, in_Comp)
                            in_Comp.AddLink(GSLink)
                        End If
                    End If
                End If
            End If
        End While

        e = in_Node.OutLinks.GetEnumerator
        While e.MoveNext
            GLink = e.Current
            PreKnLink = GLink.KNLink
            If GLink IsNot Nothing Then
                If GLink.Dst.Group IsNot Nothing Then
                    If GLink.Dst.Group.ID Is in_Comp.ID Then
                        GLink.RemoveMapedLink()
                        If PreKnLink IsNot Nothing Then
                            If Me.m_Graph.DesignMap.Links(PreKnLink.FromNodeID, PreKnLink.ToNodeID) Is Nothing Then
                                PreKnLink = Me.m_Graph.DesignMap.Links.Add(PreKnLink, False, False)
                            End If
                            GSLink = Me.BuildGLink(PreKnLink, in_Comp)
                            in_Comp.AddLink(GSLink)
                        End If
                    End If
                End If
            End If
        End While
        ' Only the remapping is covered here; if it fails, the error is ignored and True is still
        ' returned.
        On Error Resume Next
        in_Node.MapLinks()
        Return True
    End Function
    ''' <summary>
    ''' Runs the same steps as MoveIntoComponent for an ordinary group; the two methods are kept in
    ''' parallel, so a change to one usually belongs in the other.
    ''' </summary>
    Public Function MoveIntoGroup(ByVal in_Node As KNGNode, ByVal in_GRoup As KNGGroup) As Boolean
        Dim GLink As KNGLink
        Dim GSLink As KNGLink
        Dim KnSLink As DranoTo.KNLink
        Dim PreKnLink As DranoTo.KNLink
        Dim node_ID As Integer

        in_Node.RemoveMapedLinks()
        If Me.m_Graph.DesignMap.Nodes(in_Node.ID) Is Nothing Then
            node_ID = Me.m_Graph.DesignMap.Nodes.Add(in_Node.DesignMapNode)
            in_Node.DesignMapNode = Me.m_Graph.DesignMap.Nodes(node_ID)
            in_Node.OnlyForView = False
            in_Node.DrawAll()
        End If
        in_GRoup.AddNode(in_Node)

        Dim e As IEnumerator = in_Node.InLinks.GetEnumerator
        While e.MoveNext
            GLink = e.Current
            PreKnLink = GLink.KNLink
            If GLink IsNot Nothing Then
                If GLink.Org.Group IsNot Nothing Then
                    If GLink.Org.Group.ID Is in_GRoup.ID Then
                        GLink.RemoveMapedLink()
                        If PreKnLink IsNot Nothing Then
                            If Me.m_Graph.DesignMap.Links(PreKnLink.FromNodeID, PreKnLink.ToNodeID) Is Nothing Then
                                PreKnLink = Me.m_Graph.DesignMap.Links.Add(PreKnLink, False, False)
                            End If
                            GSLink = Me.BuildGLink(PreKnLink, in_GRoup)
                            in_GRoup.AddLink(GSLink)
                        End If
                    End If
                End If
            End If
        End While

        e = in_Node.OutLinks.GetEnumerator
        While e.MoveNext
            GLink = e.Current
            PreKnLink = GLink.KNLink
            If GLink IsNot Nothing Then
                If GLink.Dst.Group IsNot Nothing Then
                    If GLink.Dst.Group.ID Is in_GRoup.ID Then
                        GLink.RemoveMapedLink()
                        If PreKnLink IsNot Nothing Then
                            If Me.m_Graph.DesignMap.Links(PreKnLink.FromNodeID, PreKnLink.ToNodeID) Is Nothing Then
                                PreKnLink = Me.m_Graph.DesignMap.Links.Add(PreKnLink, False, False)
                            End If
                            GSLink = Me.BuildGLink(PreKnLink, in_GRoup)
                            in_GRoup.AddLink(GSLink)
                        End If
                    End If
                End If
            End If
        End While
        On Error Resume Next
        in_Node.MapLinks()
        Return True

    End Function

    ''' <summary>
    ''' Takes a node out of its group. Returns False for a Nothing node, or for a node with no
    ''' group; in that case the node's links are still unmapped first. When the node has other
    ''' copies and the group is a component, its links are rebuilt between first brothers, this copy
    ''' is deleted, and the first brother is remapped. The display status and mapping of the node
    ''' are refreshed last.
    ''' </summary>
    Public Function MoveOutGroup(ByVal in_Node As KNGNode, ByVal in_SelectDelOnly As Boolean) As Boolean
        Dim GGroup As KNGGroup
        Dim Gb As KNGNode

        If in_Node Is Nothing Then Return False
        GGroup = in_Node.Group
        in_Node.RemoveMapedLinks()

        If GGroup Is Nothing Then Return False

        If TypeOf GGroup Is KNGComponent Then
            CType(GGroup, KNGComponent).RemoveNode(in_Node)
        Else
            GGroup.RemoveNode(in_Node)
        End If

        If in_Node.Brothers.Count > 1 And TypeOf GGroup Is KNGComponent Then
            Gb = in_Node.Brothers(0)
            Dim e As IEnumerator
            ' Works on a copy of Links, because the loop detaches links from their sources.
            e = New ArrayList(in_Node.Links).GetEnumerator
            While e.MoveNext
                Dim tmpLink As KNGLink = e.Current
                If tmpLink.Group Is GGroup Then
                    If TypeOf GGroup Is KNGComponent Then
                        CType(GGroup, KNGComponent).RemoveLink(tmpLink)
                    Else
                        GGroup.RemoveLink(tmpLink)
                    End If
                End If
                ' After detaching, BuildGLink with no group resolves both ends to first brothers
                ' and reuses a link already joining them, or builds a new one.
                tmpLink.Org.OutLinks.Remove(tmpLink)
                If tmpLink.KNLink IsNot Nothing Then
                    Dim tmpo As KNGLink
                    tmpo = Me.BuildGLink(tmpLink.KNLink)
                End If

            End While

            RemovePrimitiveNode(in_Node, True, in_SelectDelOnly)
            Gb.MapLinks()
        End If

        in_Node.SetDisPlayStatus()

        in_Node.MapLinks()

        Return True

    End Function
    ''' <summary>
    ''' Takes a node out of its component and returns False unless the node's group is a
    ''' KNGComponent. When in_KeepInComponent is True, the component keeps the node and its links in
    ''' its own membership and only the canvas placement changes. A node with copies has its links
    ''' rebuilt and mapped between first brothers, and the copy is deleted. A single copy is simply
    ''' ungrouped and remapped.
    ''' </summary>
    Public Function MoveOutComponent(ByVal in_Node As KNGNode, ByVal in_KeepInComponent As Boolean, ByVal in_SelectDelOnly As Boolean) As Boolean
        Dim GLink As KNGLink
        Dim GComp As KNGComponent
        Dim ObjGnode As KNGNode

        If in_Node Is Nothing Then Return False
        GComp = in_Node.Group
        If GComp Is Nothing Then Return False
        If Not TypeOf GComp Is KNGComponent Then Return False


        in_Node.RemoveMapedLinks()
        If Not in_KeepInComponent Then GComp.RemoveNode(in_Node)

        If in_Node.Brothers.Count > 1 Then
            ObjGnode = in_Node.Brothers(0)
            Dim e As IEnumerator
            e = New ArrayList(in_Node.Links).GetEnumerator
            Dim newKnGLink As KNGLink
            While e.MoveNext
                Dim tmpLink As KNGLink = e.Current
                If tmpLink.Group Is GComp AndAlso Not in_KeepInComponent Then
                    GComp.RemoveLink(tmpLink)
                End If
                tmpLink.Org.OutLinks.Remove(tmpLink)
                If tmpLink.KNLink IsNot Nothing Then
                    newKnGLink = Me.BuildGLink(tmpLink.KNLink)
                    ' Unlike MoveOutGroup, the rebuilt links are mapped at once.
                    If newKnGLink IsNot Nothing Then newKnGLink.MapLink()
                End If
            End While

            RemovePrimitiveNodewithLink(in_Node, in_KeepInComponent, in_SelectDelOnly)
            ObjGnode.MapLinks()
        Else
            Dim e As IEnumerator
            e = in_Node.Links.GetEnumerator
            While e.MoveNext
                Dim tmpLink As KNGLink = e.Current
                If tmpLink.Group Is GComp AndAlso Not in_KeepInComponent Then
                    GComp.RemoveLink(tmpLink)
                End If
            End While
            ' The node leaves the component on the canvas even when in_KeepInComponent is True.
            in_Node.Group = Nothing
            in_Node.SetDisPlayStatus()
            in_Node.MapLinks()
        End If

        ' The component's root is cleared only when the node really leaves the component.
        If Not in_KeepInComponent AndAlso GComp.Root IsNot Nothing Then
            If GComp.Root.ID = in_Node.ID Then
                GComp.Root = Nothing
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Adds a copy of another design map through AddDesignMap and builds graph nodes for the
    ''' returned node group's nodes, then graph links for its links. Each built node takes the
    ''' drawing style for manualEdit.
    ''' </summary>
    Public Sub DuplicateInDesignMap(ByVal in_DesignMap As DranoTo.KNDesignMap, manualEdit As Boolean)
        Dim m As DranoTo.KNDesignMapNodeGroup
        Dim Ndm As DranoTo.KNDesignMapNode
        Dim Kndm As DranoTo.KNLink
        Dim N As KNGNode
        Dim e As IEnumerator

        m = Me.m_Graph.DesignMap.AddDesignMap(in_DesignMap, False, Nothing, False)


        e = m.Nodes.GetEnumerator
        While e.MoveNext
            Ndm = e.Current
            N = Me.BuildGNode(Ndm)
            If N IsNot Nothing Then N.SetDrawingStyle(manualEdit)

        End While


        e = m.Links.GetEnumerator
        While e.MoveNext
            Kndm = e.Current
            Me.BuildGLink(Kndm)
        End While
    End Sub


    ''' <summary>
    ''' Creates a common-practice group from in_CPM. The group node is created hidden and renamed to
    ''' the CPM's name. The CPM is then added to the design map, and one graph node per member is
    ''' built and added to the group with the root set, followed by the group's links. The group is
    ''' unhidden only after it is filled.
    ''' </summary>
    Public Function newCP(ByVal in_CPM As DranoTo.KNCPM) As KNGCommonPractices
        Dim returnKngCP As KNGCommonPractices
        Dim gnode As KNGNode
        Dim gslink As KNGLink

        Dim KNDMNode As DranoTo.KNDesignMapNode
        Dim KNDMLink As DranoTo.KNLink
        Dim KNDMGroup As DranoTo.KNDesignMapNodeGroup
        Dim e As IEnumerator

        returnKngCP = Me.AddnewCPGroupNode()
        returnKngCP.hidden = True
        ' The name is changed on a clone and applied through Update, not by editing the node's
        ' live KNNode.
        Dim KnNode As DranoTo.KNNode = returnKngCP.KNNode.Clone

        KnNode.ShortText = in_CPM.Name
        returnKngCP.DesignMapNode.Update(KnNode, True)
        returnKngCP.hidden = True
        Dim ggroup As DranoTo.KNDesignMapNodeGroup = returnKngCP.NodeGroup
        Dim DesignMap As DranoTo.KNDesignMap = in_CPM.GetDesignMap

        e = DesignMap.Nodes.GetEnumerator
        While e.MoveNext
            KNDMNode = e.Current
            Dim tmpnode As DranoTo.KNNode = KNDMNode.KNNode

        End While

        KNDMGroup = m_Graph.DesignMap.AddCPM(in_CPM)
        e = KNDMGroup.Nodes.GetEnumerator
        While e.MoveNext
            KNDMNode = e.Current
            gnode = BuildGNode(KNDMNode)
            returnKngCP.AddNode(gnode)
            If gnode.ID = KNDMGroup.Root Then
                returnKngCP.Root = gnode
            End If
        End While


        e = KNDMGroup.Links.GetEnumerator
        While e.MoveNext
            KNDMLink = e.Current
            ' BuildGLink without a group resolves the ends to first brothers.
            returnKngCP.AddLink(BuildGLink(KNDMLink))
        End While

        returnKngCP.hidden = False


        Return returnKngCP
    End Function

    ''' <summary>
    ''' Dissolves a group. It expands the group if collapsed, removes every member node and then
    ''' every member link, clears the children, gives each former member its own display status and
    ''' mapping, and finally removes the group node itself.
    ''' </summary>
    Public Sub ReleaseGroup(ByVal in_Group As KNGGroup)
        Dim ObjNode As Object
        Dim childrenCopy As ArrayList
        If in_Group.IsCollapseed Then
            ' The collapsed location is kept as ExpandedLocation before expanding.
            in_Group.ExpandedLocation = in_Group.Location
            in_Group.Expand()
        End If

        ' A copy is iterated, because RemoveNode and RemoveLink change Children.
        childrenCopy = CType(in_Group.Children.Clone, ArrayList)

        Dim e As IEnumerator = childrenCopy.GetEnumerator
        While e.MoveNext
            ObjNode = e.Current
            If TypeOf ObjNode Is KNGNode Then
                DirectCast(ObjNode, KNGNode).RemoveMapedLinks()
                in_Group.RemoveNode(ObjNode)
            End If
        End While

        ' Links are released only after all nodes have left the group.
        e = childrenCopy.GetEnumerator
        While e.MoveNext
            ObjNode = e.Current
            If TypeOf ObjNode Is KNGLink Then in_Group.RemoveLink(ObjNode)
        End While
        in_Group.Children.Clear()

        e = childrenCopy.GetEnumerator
        While e.MoveNext
            Dim tmpNode As KNGNode
            ObjNode = e.Current
            If TypeOf ObjNode Is KNGNode Then
                tmpNode = ObjNode
                tmpNode.SetDisPlayStatus()
                tmpNode.MapLinks()

            End If
        End While
        RemovePrimitiveNode(in_Group, False, False)
    End Sub


    ''' <summary>
    ''' Creates the design-map link and its graph link from the KNLink's end IDs and type.
    ''' </summary>
    Public Function AddNewGLink(ByVal in_KNLink As DranoTo.KNLink) As KNGLink
        Return Me.AddNewGLink(in_KNLink.FromNodeID, in_KNLink.ToNodeID, in_KNLink.LinkType)
    End Function
    ''' <summary>
    ''' Both IDs must be on the canvas; ends are resolved to first brothers. A view-only end is
    ''' registered in the design map first. The new design-map link is added without a dialog.
    ''' </summary>
    Public Function AddNewGLink(ByVal in_orgId As String, in_dstId As String, ByVal in_Linktype As DranoTo.KNLinkType) As KNGLink
        Dim KNBlink As New DranoTo.KNLink
        Dim bN As KNGNode
        Dim eN As KNGNode

        bN = Me.GetGNode(in_orgId)
        eN = Me.GetGNode(in_dstId)

        ' The node's DesignMapNode is replaced by the stored entry, so it refers to the registered
        ' node.
        If bN.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(bN.DesignMapNode)
            bN.DesignMapNode = m_Graph.DesignMap.Nodes(in_orgId)
            bN.OnlyForView = False
            bN.DrawAll()
        End If
        If eN.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(eN.DesignMapNode)
            eN.DesignMapNode = m_Graph.DesignMap.Nodes(eN.ID)
            eN.OnlyForView = False
            eN.DrawAll()
        End If

        KNBlink = Me.AddKNLink(in_orgId, in_dstId, in_Linktype, False)
        Dim Tmpo As KNGLink = BuildGLink(KNBlink, bN, eN)
        Tmpo.KNLink = KNBlink

        Return Tmpo
    End Function

    ''' <summary>
    ''' Builds a graph-only link with no KNLink; the outline summary links are built this way. When
    ''' both ends share a group, the link becomes a child of that group and the group is laid out
    ''' again.
    ''' </summary>
    Public Function AddNewGLink(ByVal in_org As KNGNode, ByVal in_dst As KNGNode) As KNGLink
        Dim tmpo As KNGLink

        If in_org.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(in_org.DesignMapNode)
            in_org.DesignMapNode = m_Graph.DesignMap.Nodes(in_org.ID)
            in_org.OnlyForView = False
            in_org.DrawAll()
        End If
        If in_dst.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(in_dst.DesignMapNode)
            in_dst.DesignMapNode = m_Graph.DesignMap.Nodes(in_dst.ID)
            in_dst.OnlyForView = False
            in_dst.DrawAll()
        End If

        tmpo = New KNGLink(in_org, in_dst)
        tmpo.KNLink = Nothing
        ' Both ends must be in the same group, and that group must not be Nothing.
        If in_org.Group IsNot Nothing And in_org.Group Is in_dst.Group Then
            Dim in_Group As KNGGroup = in_org.Group
            in_Group.SetAsChild(tmpo)
            in_Group.LayOut()
        End If

        tmpo.MapLink()
        Return tmpo
    End Function
    ''' <summary>
    ''' Looks the type up by name and returns Nothing for an unknown name.
    ''' </summary>
    Public Function AddNewGLink(ByVal in_org As KNGNode, ByVal in_dst As KNGNode, ByVal in_LinkTypeName As String) As KNGLink
        Dim kntype As DranoTo.KNLinkType
        kntype = g_system.GetLinkTypes().Item(in_LinkTypeName)
        If kntype Is Nothing Then
            Return Nothing
        Else
            Return AddNewGLink(in_org, in_dst, kntype)
        End If
    End Function
    ''' <summary>
    ''' Differs from the ID overload in that the design-map link is added with its dialog enabled.
    ''' </summary>
    Public Function AddNewGLink(ByVal in_org As KNGNode, ByVal in_dst As KNGNode, ByVal in_LinkType As DranoTo.KNLinkType) As KNGLink
        Dim tmpo As DranoTo.KNLink


        If in_org.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(in_org.DesignMapNode)
            in_org.DesignMapNode = m_Graph.DesignMap.Nodes(in_org.ID)
            in_org.OnlyForView = False
            in_org.DrawAll()
        End If
        If in_dst.OnlyForView Then
            m_Graph.DesignMap.Nodes.Add(in_dst.DesignMapNode)
            in_dst.DesignMapNode = m_Graph.DesignMap.Nodes(in_dst.ID)
            in_dst.OnlyForView = False
            in_dst.DrawAll()
        End If


        Dim GLink As New KNGLink(in_org, in_dst)

        tmpo = Me.AddKNLink(in_org.ID, in_dst.ID, in_LinkType, True)
        GLink.KNLink = tmpo
        If in_org.Group IsNot Nothing And in_org.Group Is in_dst.Group Then
            Dim in_Group As KNGGroup = in_org.Group
            in_Group.SetAsChild(GLink)
            in_Group.LayOut()
        End If


        GLink.MapLink()
        Return GLink
    End Function
    ''' <summary>
    ''' Removes a link from the canvas and from the design map. Returns False without change when
    ''' either end is a group node or the link is rigid. A link already off the canvas gives True at
    ''' once.
    ''' </summary>
    Public Function RemoveGLink(ByVal in_Link As KNGLink, ByVal in_KeepInComponent As Boolean, ByVal in_SelectDelOnly As Boolean) As Boolean
        If in_Link.Org.IsGroup Or in_Link.Dst.IsGroup Then Return False
        If in_Link.Rigid Then Return False

        ' Errors from here on are skipped, so past the checks above the result is True.
        On Error Resume Next

        If in_Link.AddFlow Is Nothing Then Return True

        in_Link.RemoveMapedLink()
        If Me.m_Graph.DesignMap IsNot Nothing And in_Link.KNLink IsNot Nothing Then
            If in_Link.Group IsNot Nothing Then
                If TypeOf in_Link.Group Is KNGComponent Then
                    ' For a component link the flag decides which removal is used. Without keep,
                    ' the component drops the link and the design map gets False. With keep, only
                    ' the group membership is dropped and the design map gets True.
                    If Not in_KeepInComponent Then
                        CType(in_Link.Group, KNGComponent).RemoveLink(in_Link)
                        Me.m_Graph.DesignMap.Links.Remove(in_Link.KNLink, False)
                    Else
                        in_Link.Group.RemoveLink(in_Link)
                        Me.m_Graph.DesignMap.Links.Remove(in_Link.KNLink, True)
                    End If
                Else
                    in_Link.Group.RemoveLink(in_Link)
                    Me.m_Graph.DesignMap.Links.Remove(in_Link.KNLink, False)
                End If

            Else
                Me.m_Graph.DesignMap.Links.Remove(in_Link.KNLink, False)
            End If

        End If


        ' In select-only mode the link stays on the canvas and is selected; otherwise it is
        ' detached from its source's OutLinks.
        If in_SelectDelOnly Then
            in_Link.Selected = True
        Else
            in_Link.Org.OutLinks.Remove(in_Link)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reverses a link on the canvas and in the design map. Returns False when there is no KNLink
    ''' or design map, when the component is not safe to edit (message 50001 with the editor and
    ''' component text), when the reversal would form a cycle, or when the component refuses to drop
    ''' the old link. Each late failure flips the graph link back and remaps it.
    ''' </summary>
    Public Function ReverseLink(ByVal in_Link As KNGLink) As Boolean
        Dim oldkNlink As DranoTo.KNLink
        Dim newknLink As DranoTo.KNLink
        Dim KC As KNGComponent

        oldkNlink = in_Link.KNLink
        KC = Nothing

        If oldkNlink Is Nothing Or Me.m_Graph.DesignMap Is Nothing Then
            Return False
        End If

        If TypeOf in_Link.Group Is KNGComponent Then
            KC = in_Link.Group
            If Not KC.Component.SafeToEdit Then
                KNMsgBox(50001, New Object() {KC.Component.Editor, KC.Text})
                Return False
            End If
        End If

        ' The graph link is reversed first, so Org and Dst already name the new direction when
        ' OnLinkedPathOf checks for a cycle.
        in_Link.RemoveMapedLink()
        in_Link.Reverse()
        ' A clone with swapped end IDs replaces the old KNLink everywhere; the old link object
        ' itself is not altered.
        newknLink = oldkNlink.Clone
        newknLink.ToNodeID = oldkNlink.FromNodeID
        newknLink.FromNodeID = oldkNlink.ToNodeID
        If in_Link.Org.DesignMapNode.OnLinkedPathOf(in_Link.Dst.DesignMapNode, True) Then
            KNMsgBox("CanNotCreateCycleLink")
            in_Link.Reverse()
            in_Link.MapLink()
            Return False
        End If

        If KC IsNot Nothing Then
            ' beingEdit stays True only while the component and its node group are changed, and it
            ' is reset on both the failure path and the success path.
            in_Link.Group.beingEdit = True
            If Not KC.Component.RemoveLink(oldkNlink) Then
                in_Link.Group.beingEdit = False
                in_Link.Reverse()
                in_Link.MapLink()
                Return False
            End If

            KC.NodeGroup.RemoveLink(oldkNlink)
            KC.Component.AddLink(newknLink)
            KC.NodeGroup.AddLink(newknLink)
            in_Link.Group.beingEdit = False
            KC.LayOut()
        ElseIf TypeOf in_Link.Group Is KNGGroup Then
            in_Link.Group.beingEdit = True
            in_Link.Group.NodeGroup.RemoveLink(oldkNlink)
            in_Link.Group.NodeGroup.AddLink(newknLink)
            in_Link.Group.beingEdit = False
            in_Link.Group.LayOut()

        End If
        Me.m_Graph.DesignMap.Links.Remove(oldkNlink, False)
        Me.m_Graph.DesignMap.Links.Add(newknLink, True, False)
        in_Link.KNLink = newknLink
        in_Link.MapLink()
        Return True
    End Function
    ''' <summary>
    ''' Changes a link's type to the named one. Returns False for an unknown name, a Nothing link,
    ''' no design map, no KNLink, a component that is not safe to edit, a link with no current type,
    ''' the same type name, or a change that ConfirmChangeType declines. On success the design map
    ''' and component copies are updated, the link text becomes the type name, and the link is
    ''' remapped.
    ''' </summary>
    Public Function ChangeLinkType(ByVal in_link As KNGLink, ByVal in_TypeName As String) As Boolean
        Dim tmpKnlinkType As DranoTo.KNLinkType
        Dim mKNGComponent As KNGComponent = Nothing

        tmpKnlinkType = g_linkTypes.Item(in_TypeName)

        If in_link Is Nothing Then
            Return False
        End If

        If tmpKnlinkType Is Nothing Then
            Return False
        End If

        If Me.m_Graph.DesignMap Is Nothing Then
            Return False
        End If

        If in_link.KNLink Is Nothing Then
            Return False
        End If

        If TypeOf in_link.Group Is KNGComponent Then
            mKNGComponent = in_link.Group
            If Not mKNGComponent.Component.SafeToEdit Then
                KNMsgBox(50001, New Object() {mKNGComponent.Component.Editor, mKNGComponent.Text})
                Return False
            End If
        End If

        If in_link.KNLink.LinkType Is Nothing Then Return False
        If tmpKnlinkType.Name = in_link.KNLink.LinkType.Name Then Return False

        If in_link.ConfirmChangeType(tmpKnlinkType) Then
            in_link.RemoveMapedLink()

            Me.m_Graph.DesignMap.Links.UpdateLink(in_link.KNLink, tmpKnlinkType)

            If mKNGComponent IsNot Nothing Then
                mKNGComponent.beingEdit = True
                mKNGComponent.Component.UpdateLink(in_link.KNLink, tmpKnlinkType)
                mKNGComponent.beingEdit = False
            End If
            in_link.Text = in_TypeName
            in_link.MapLink()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Dispatches on the runtime type of the argument. A String goes to the type-name overload, not
    ''' to the node-ID one. Any other type gives Nothing.
    ''' </summary>
    Public Function AddNewGNode(ByVal in_BlockObject As Object) As KNGNode
        If TypeOf in_BlockObject Is DranoTo.KNNodeType Then
            Return Me.AddNewGNode(CType(in_BlockObject, DranoTo.KNNodeType))
        ElseIf TypeOf in_BlockObject Is String Then
            Return Me.AddNewGNode(CStr(in_BlockObject))
        ElseIf TypeOf in_BlockObject Is DranoTo.KNDesignMapNode Then
            Return Me.AddNewGNode(CType(in_BlockObject, DranoTo.KNDesignMapNode))
        ElseIf TypeOf in_BlockObject Is DranoTo.KNNode Then

            Return Me.AddNewGNode(CType(in_BlockObject, DranoTo.KNNode))

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A type with none of the component, common-practice, group or primitive flags gives the
    ''' function's default, Nothing.
    ''' </summary>
    Public Function AddNewGNode(ByVal in_Blocktype As DranoTo.KNNodeType) As KNGNode
        If in_Blocktype Is Nothing Then
            Return Nothing
        End If
        If in_Blocktype.IsComponent Then
            Return Me.AddnewComponentGroupNode(in_Blocktype)
        ElseIf in_Blocktype.IsCommonPractice Then
            Return Me.AddnewCPGroupNode()
        ElseIf in_Blocktype.IsGroup Then
            Return Me.AddNewGroupNode(in_Blocktype)
        ElseIf in_Blocktype.IsPrimitive Then
            Return Me.AddNewPrimitiveGNode(in_Blocktype)

        End If
    End Function

    Private Function AddNewPrimitiveGNode(in_blocktype As DranoTo.KNNodeType) As KNGNode
        Dim m_Nodedm As DranoTo.KNDesignMapNode

        m_Nodedm = Me.AddNewDesignMapNode(in_blocktype)
        Return BuildGNode(m_Nodedm)


    End Function
    ''' <summary>
    ''' An unknown name gives a Nothing type, which the type overload turns into Nothing.
    ''' </summary>
    Public Function AddNewGNode(ByVal in_typeName As String) As KNGNode
        Dim tmpnodeType As DranoTo.KNNodeType
        tmpnodeType = g_nodeTypes.GetNodeTypeByName(in_typeName)

        Return Me.AddNewGNode(tmpnodeType)
    End Function
    ''' <summary>
    ''' Returns Nothing when the ID is already in the design map. The node is read from g_nodeCache;
    ''' component types become component group nodes, and every other type is added by ID.
    ''' </summary>
    Public Function AddNewGNode(ByVal in_KNNodeID As String, in_commitedOnly As Boolean) As KNGNode
        If Me.m_Graph.DesignMap.Nodes(in_KNNodeID) IsNot Nothing Then
            Return Nothing
        End If

        Dim KNNode As DranoTo.KNNode
        Dim KndmNode As DranoTo.KNDesignMapNode

        KNNode = g_nodeCache.GetNode(in_KNNodeID, True, False)
        If KNNode.NodeType.IsComponent Then
            Return Me.AddExistComponentGroupNode(KNNode)
        Else
            KndmNode = Me.AddNewDesignMapNode(in_KNNodeID, in_commitedOnly)
            Return BuildGNode(KndmNode)
        End If

    End Function

    Public Function AddNewGNode(ByVal in_KNNode As DranoTo.KNNode) As KNGNode
        If Me.m_Graph.DesignMap.Nodes(in_KNNode.ID) IsNot Nothing Then
            Return Nothing
        End If

        Dim KndmNode As DranoTo.KNDesignMapNode
        If in_KNNode.NodeType.IsComponent Then
            Return Me.AddExistComponentGroupNode(in_KNNode)
        Else
            KndmNode = Me.AddNewDesignMapNode(in_KNNode)
            Return BuildGNode(KndmNode)
        End If
    End Function

    Public Function AddNewGNode(ByVal in_DesignNode As DranoTo.KNDesignMapNode) As KNGNode
        If Me.m_Graph.DesignMap.Nodes(in_DesignNode.ID) IsNot Nothing Then
            Return Nothing
        End If
        Dim DNode As DranoTo.KNDesignMapNode

        If in_DesignNode.KNNode.NodeType.IsComponent Then
            Return Me.AddExistComponentGroupNode(in_DesignNode)
        Else
            DNode = Me.AddNewDesignMapNode(in_DesignNode)
            Return BuildGNode(DNode)
        End If
    End Function

    ''' <summary>
    ''' Makes another copy (brother) of a node and links it to the node it was copied from. Group
    ''' nodes give Nothing. If the node is the only copy and sits in a component, an anchor copy
    ''' outside the component is made first and linked to it. Example: X alone in component C gives
    ''' X in C, anchor X' linked to X, and a new X'' linked to X'. The node is then flagged
    ''' Duplicated.
    ''' </summary>
    Public Function DuplicateNode(ByVal in_Gnode As KNGNode, Optional in_drawIt As Boolean = True) As KNGNode
        Dim Obrother As KNGNode
        Dim NewNode As KNGNode

        If in_Gnode.IsGroup Then Return Nothing

        If in_Gnode.Brothers.Count = 1 And TypeOf in_Gnode.Group Is KNGComponent Then
            Obrother = in_Gnode.Clone
            Obrother.Group = Nothing
            Me.m_Addflow.Nodes.Add(Obrother)
            If in_drawIt Then Obrother.DrawAll()
            PublicShare.AddDuplicateLink(Obrother, in_Gnode).MapLink()
            ' The anchor is placed first in its Brothers list, and GetGNode returns Brothers(0)
            ' for any copy with that ID.
            If Not Obrother.Brothers.Contains(Obrother) Then
                Obrother.Brothers.Insert(0, Obrother)
            End If

        Else
            Obrother = in_Gnode.Brothers(0)
        End If

        NewNode = Obrother.Clone
        Me.m_Addflow.Nodes.Add(NewNode)
        NewNode.Location = Obrother.Location
        Dim GLink As KNGLink
        GLink = PublicShare.AddDuplicateLink(Obrother, NewNode)
        ' BuildDesignMap passes False here, so its copies are created undrawn.
        If in_drawIt Then NewNode.Draw()

        GLink.MapLink()
        in_Gnode.DesignMapNode.Duplicated = True

        Return NewNode
    End Function

    Private Function AddnewCPGroupNode() As KNGCommonPractices
        Dim NewCP As DranoTo.KNDesignMapNode

        ' Uses the node type named "Common Practice" and returns Nothing if no such type exists.
        NewCP = Me.AddNewDesignMapNode("Common Practice")
        If NewCP Is Nothing Then Return Nothing

        Return Me.BuildCPGroupNode(NewCP)

    End Function


    Private Function AddNewGroupNode(ByVal in_NodeType As DranoTo.KNNodeType) As KNGGroup
        Dim NodeGroup As DranoTo.KNDesignMapNode

        NodeGroup = Me.AddNewDesignMapNode(in_NodeType)
        If NodeGroup Is Nothing Then Return Nothing

        Return Me.BuildGroupNode(NodeGroup)
    End Function
    Private Function AddnewComponentGroupNode(ByVal in_Blocktype As DranoTo.KNNodeType) As KNGComponent
        Dim m_BlockCp As DranoTo.KNDesignMapNode

        m_BlockCp = Me.AddNewDesignMapNode(in_Blocktype)
        If m_BlockCp Is Nothing Then Return Nothing

        ' A new component takes its node type's display name as its short text.
        m_BlockCp.KNNode.ShortText = in_Blocktype.DisplayName

        Return Me.BuildComponentGroupNode(m_BlockCp)

    End Function
    Private Function AddExistComponentGroupNode(ByVal in_KNNode As DranoTo.KNNode) As KNGComponent
        Dim m_BlockCp As DranoTo.KNDesignMapNode

        m_BlockCp = Me.AddNewDesignMapNode(in_KNNode)
        If m_BlockCp Is Nothing Then Return Nothing

        Return BuildComponentGroupNode(m_BlockCp)

    End Function
    Private Function AddExistComponentGroupNode(ByVal in_DesignNode As DranoTo.KNDesignMapNode) As KNGComponent
        Dim m_BlockCp As DranoTo.KNDesignMapNode

        m_BlockCp = Me.AddNewDesignMapNode(in_DesignNode)
        If m_BlockCp Is Nothing Then Return Nothing

        Return BuildComponentGroupNode(m_BlockCp)
    End Function

    ''' <summary>
    ''' Components and groups go to their own removal. A plain node with more than two brothers
    ''' outside a component is refused with message 60006. For example, three copies are refused and
    ''' two are removed.
    ''' </summary>
    Public Function RemoveGNode(ByVal in_Node As KNGNode, ByVal in_SelectDelOnly As Boolean) As Boolean
        If TypeOf in_Node Is KNGComponent Then
            Return Me.RemoveComponent(in_Node, in_SelectDelOnly)
        ElseIf TypeOf in_Node Is KNGGroup Then
            Return Me.RemoveGroup(in_Node, in_SelectDelOnly)
        End If
        If in_Node.Brothers.Count > 2 And Not TypeOf in_Node.Group Is KNGComponent Then
            KNMsgBox(60006)
            Return False
        Else
            Return Me.RemovePrimitiveNode(in_Node, False, in_SelectDelOnly)
        End If
    End Function
    ''' <summary>
    ''' Components and view-only groups are refused. Each member node is removed in turn, and the
    ''' first failure returns False, leaving the members removed before it gone. The group node
    ''' itself is removed last.
    ''' </summary>
    Public Function RemoveGroup(ByVal in_CP As KNGGroup, ByVal in_SelectDelOnly As Boolean) As Boolean
        If (TypeOf in_CP Is KNGComponent Or TypeOf in_CP Is ViewOnlyGroup) Then Return False


        Dim KNode As KNGNode
        Dim i As Integer
        Dim childnode As ArrayList

        childnode = CType(in_CP.Children.Clone, ArrayList)
        For i = 0 To childnode.Count - 1
            If TypeOf childnode(i) Is KNGNode Then
                KNode = childnode(i)

                KNode.RemoveMapedLinks()

                If Not Me.RemovePrimitiveNode(KNode, False, in_SelectDelOnly) Then
                    Return False
                End If
            End If
        Next
        childnode.Clear()
        childnode = Nothing
        Return Me.RemovePrimitiveNode(in_CP, False, in_SelectDelOnly)
    End Function

    ''' <summary>
    ''' Before the component node is removed, each member that is owned, or linked to a node in
    ''' another group, is moved out while staying in the component's membership. The other members
    ''' are deleted while kept in the component. The results for the members are not checked.
    ''' </summary>
    Public Function RemoveComponent(ByVal in_Comp As KNGComponent, ByVal in_SelectDelOnly As Boolean) As Boolean
        Dim KNode As KNGNode
        Dim i As Integer
        Dim childnode As ArrayList

        childnode = CType(in_Comp.Children.Clone, ArrayList)
        For i = 0 To childnode.Count - 1
            If TypeOf childnode(i) Is KNGNode Then
                KNode = childnode(i)

                If KNode.BeenOwned Then
                    Me.MoveOutComponent(KNode, True, in_SelectDelOnly)
                Else
                    If IsLinkOut(KNode) Then
                        Me.MoveOutComponent(KNode, True, in_SelectDelOnly)
                    Else
                        Me.RemovePrimitiveNode(childnode(i), True, in_SelectDelOnly)
                    End If
                End If

            End If
        Next


        Return Me.RemovePrimitiveNode(in_Comp, False, in_SelectDelOnly)
    End Function

    ''' <summary>
    ''' True when any link leads to a non-group node whose group differs from this node's group,
    ''' including a node in no group. A node that is itself ungrouped gives False.
    ''' </summary>
    Private Function IsLinkOut(ByVal in_Node As KNGNode) As Boolean
        Dim OBlink As KNGLink
        Dim GNode As KNGNode
        Dim e As IEnumerator

        If in_Node.Group Is Nothing Then Return False

        e = in_Node.Links.GetEnumerator
        While e.MoveNext
            OBlink = e.Current
            GNode = in_Node.GetLinkedNode(OBlink)
            If Not GNode.IsGroup Then
                If GNode.Group IsNot in_Node.Group Then
                    Return True
                End If
            End If
        End While

        Return False
    End Function

    ''' <summary>
    ''' Counts the other design maps that contain the node, leaving out component maps, the
    ''' project's system map and the current map. Not owned gives 0. Example: containing maps of
    ''' current, M2 and one component map count 1. If the lookup fails, the array stays empty,
    ''' UBound raises, and the jump to L0 returns 0.
    ''' </summary>
    Private Function KNNodeDMs(ByVal in_Node As KNGNode) As Integer
        Dim i As Integer
        Dim objarray As DranoTo.KNDesignMap()
        Dim Nodems As ArrayList

        If Not in_Node.BeenOwned Then Return 0

        Nodems = New ArrayList
        On Error Resume Next
        objarray = in_Node.KNNode.GetContainingDesignMaps(False)
        ' From here any error jumps to L0 and returns the count gathered so far.
        On Error GoTo L0
        For i = 0 To UBound(objarray)
            If Me.m_Graph.DesignMap Is Nothing Then
                If Not objarray(i).IsComponent Then
                    Nodems.Add(objarray(i))
                End If
            Else
                If Not objarray(i).IsComponent _
                    And objarray(i).ID <> Me.m_Graph.DesignMap.Project.GetSystemMapID Then
                    If Me.m_Graph.DesignMap.ID <> objarray(i).ID Then
                        Nodems.Add(objarray(i))
                    End If
                End If
            End If

        Next

L0:
        Return Nodems.Count
    End Function

    ''' <summary>
    ''' A node still used by other design maps is not deleted. In a component it is only moved out,
    ''' which returns True. A non-group node that is the last copy is refused with message 21101.
    ''' Everything else is removed together with its links.
    ''' </summary>
    Public Function RemovePrimitiveNode(ByVal in_Node As KNGNode, ByVal in_KeepInComponent As Boolean, ByVal in_SelectDelOnly As Boolean) As Boolean

        in_Node.RemoveMapedLinks()

        If Me.KNNodeDMs(in_Node) > 0 Then
            If TypeOf in_Node.Group Is KNGComponent Then
                Me.MoveOutComponent(in_Node, in_KeepInComponent, in_SelectDelOnly)
                Return True
            ElseIf Not TypeOf in_Node Is KNGGroup Then
                If in_Node.Brothers.Count = 1 Then
                    KNMsgBox(21101)
                    Return False
                End If
            End If
        End If

        Return RemovePrimitiveNodewithLink(in_Node, in_KeepInComponent, in_SelectDelOnly)

    End Function
    ''' <summary>
    ''' Removes a node with its links. Links go first through RemoveGLink; its result is not
    ''' checked, so group-end or rigid links stay. The node then leaves its group, clearing Root if
    ''' it was the root. The design-map node goes only with the last copy. A group node also loses
    ''' its node group. Select-only mode leaves selectable nodes on the canvas, selected.
    ''' </summary>
    Public Function RemovePrimitiveNodewithLink(ByVal in_Node As KNGNode, ByVal in_KeepINComponent As Boolean, ByVal in_SelectDelOnly As Boolean) As Boolean
        Dim GLink As KNGLink
        Dim LinkSnapshot As New ArrayList

        ' Links are snapshotted because RemoveGLink changes the node's link collections.
        If in_Node.Links IsNot Nothing Then LinkSnapshot.AddRange(in_Node.Links)
        Dim i As IEnumerator
        i = LinkSnapshot.GetEnumerator()
        While i.MoveNext
            GLink = i.Current
            Me.RemoveGLink(GLink, in_KeepINComponent, in_SelectDelOnly)
        End While

        If in_Node.Group IsNot Nothing Then
            If TypeOf in_Node.Group Is KNGComponent Then
                If Not in_KeepINComponent Then
                    With CType(in_Node.Group, KNGComponent)
                        If .Root IsNot Nothing Then
                            If .Root.ID = in_Node.ID Then
                                .Root = Nothing
                            End If
                        End If
                        .RemoveNode(in_Node)
                    End With
                End If
            Else
                With in_Node.Group
                    If .Root IsNot Nothing Then
                        If .Root.ID = in_Node.ID Then
                            .Root = Nothing
                        End If
                    End If
                    in_Node.Group.RemoveNode(in_Node)
                End With

            End If
        End If
        ' Example: with brothers [X, X'], removing X' leaves [X] and clears Duplicated, and the
        ' design-map node stays.
        If in_Node.Brothers.Count = 1 Then
            Me.RemoveDesignMapNode(in_Node.DesignMapNode)
        Else
            in_Node.Brothers.Remove(in_Node)
            If in_Node.Brothers.Count = 1 Then in_Node.DesignMapNode.Duplicated = False

        End If

        If in_Node.IsGroup Then
            Me.m_Graph.DesignMap.NodeGroups.Remove(DirectCast(in_Node, KNGGroup).NodeGroup)
        End If
        ' Unselectable nodes are always taken off the canvas, even in select-only mode.
        If in_SelectDelOnly And in_Node.Selectable Then
            in_Node.Selected = True

        Else
            Me.m_Addflow.Nodes.Remove(in_Node)

        End If

        Return True

    End Function

    ''' <summary>
    ''' Scans the canvas and, for the first node with the ID, returns its first brother, so every
    ''' copy resolves to the same node. Returns Nothing when no node matches.
    ''' </summary>
    Public Function GetGNode(ByVal in_ID As String) As KNGNode
        Dim TempGnode As KNGNode
        Dim e As IEnumerator

        e = Me.m_Addflow.Nodes.GetEnumerator
        While e.MoveNext()
            TempGnode = e.Current
            If TempGnode.ID = in_ID Then
                Return TempGnode.Brothers(0)
            End If
        End While
        Return Nothing
    End Function
    Public Function GetGNode(ByVal in_KNNode As DranoTo.KNNode) As KNGNode
        Return Me.GetGNode(in_KNNode.ID)

    End Function

    Public Function GetGNode(ByVal in_KNNode As DranoTo.KNNode, ByVal in_GroupNode As DranoTo.KNNode) As KNGNode
        Return Me.GetGNode(in_KNNode.ID, in_GroupNode.ID)
    End Function
    ''' <summary>
    ''' Returns the copy itself, not its first brother, and only when its group has the given ID;
    ''' ungrouped copies never match.
    ''' </summary>
    Public Function GetGNode(ByVal in_ID As String, ByVal in_GroupID As String) As KNGNode
        Dim TempGnode As KNGNode
        Dim cahchedNode As KNGNode = Nothing
        Dim e As IEnumerator

        e = Me.m_Addflow.Nodes.GetEnumerator
        While e.MoveNext()
            TempGnode = e.Current
            If TempGnode.ID = in_ID Then
                If TempGnode.Group IsNot Nothing Then
                    If TempGnode.Group.ID = in_GroupID Then
                        cahchedNode = TempGnode
                        Exit While
                    End If
                End If

            End If
        End While

        Return cahchedNode
    End Function

    ''' <summary>
    ''' Checks every node with fromId, so every copy is searched, for an outgoing link to toId. With
    ''' in_noDIrection set it also accepts an incoming link from toId. The first match is returned.
    ''' </summary>
    Public Function GetGLink(ByVal fromId As String, toId As String, Optional in_noDIrection As Boolean = False) As KNGLink
        Dim TempGnode As KNGNode
        Dim TempGlink As KNGLink
        Dim e As IEnumerator
        Dim e2 As IEnumerator
        e = Me.m_Addflow.Nodes.GetEnumerator
        While e.MoveNext()
            TempGnode = e.Current
            If TempGnode.ID = fromId Then
                e2 = TempGnode.OutLinks.GetEnumerator
                While e2.MoveNext()
                    TempGlink = e2.Current
                    If TempGlink.Dst.ID = toId Then
                        Return TempGlink
                    End If
                End While

                If in_noDIrection Then
                    e2 = TempGnode.InLinks.GetEnumerator
                    While e2.MoveNext()
                        TempGlink = e2.Current
                        If TempGlink.Org.ID = toId Then Return TempGlink

                    End While
                End If
            End If
        End While
        Return Nothing
    End Function

    Public Function GetGLink(ByVal in_KNLink As DranoTo.KNLink) As KNGLink
        Return Me.GetGLink(in_KNLink.FromNodeID, in_KNLink.ToNodeID)
    End Function

    ''' <summary>
    ''' Any exception while building gives Nothing. Primitive nodes are built without drawing.
    ''' </summary>
    Friend Function BuildGNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode) As KNGNode
        Try
            If in_DesignmapNode.KNNode.NodeType.IsComponent Then
                Return Me.BuildComponentGroupNode(in_DesignmapNode)
            ElseIf in_DesignmapNode.KNNode.NodeType.IsCommonPractice Then
                Return Me.BuildCPGroupNode(in_DesignmapNode)
            ElseIf in_DesignmapNode.KNNode.NodeType.IsGroup Then
                Return Me.BuildGroupNode(in_DesignmapNode)
            Else
                Return Me.BuildPrimitiveNode(in_DesignmapNode, False)
            End If
        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The node group with the same ID should already exist (AddDesignMapGroup creates it),
    ''' otherwise NodeGroup stays Nothing.
    ''' </summary>
    Private Function BuildGroupNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode, Optional in_drawIt As Boolean = True) As KNGGroup
        If in_DesignmapNode Is Nothing Then Return Nothing
        If Not in_DesignmapNode.KNNode.NodeType.IsGroup Then Return Nothing

        Dim TmpGruop As New KNGGroup(Me.m_Graph, in_DesignmapNode)
        TmpGruop.NodeGroup = Me.m_Graph.DesignMap.NodeGroups(in_DesignmapNode.ID)

        Me.m_Addflow.Nodes.Add(TmpGruop)

        If in_drawIt Then TmpGruop.Draw()

        Return TmpGruop
    End Function

    Private Function BuildCPGroupNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode, Optional in_drawIt As Boolean = True) As KNGCommonPractices
        If in_DesignmapNode Is Nothing Then Return Nothing
        If Not in_DesignmapNode.KNNode.NodeType.IsCommonPractice Then
            Return Nothing
        Else
            Dim TmpCP As New KNGCommonPractices(Me.m_Graph, in_DesignmapNode)
            TmpCP.NodeGroup = Me.m_Graph.DesignMap.NodeGroups(in_DesignmapNode.ID)
            Me.m_Addflow.Nodes.Add(TmpCP)

            If in_drawIt Then TmpCP.Draw()

            Return TmpCP
        End If
    End Function

    ''' <summary>
    ''' Builds only when the design map knows a component with this ID.
    ''' </summary>
    Private Function BuildComponentGroupNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode, Optional in_drawIt As Boolean = True) As KNGComponent
        If in_DesignmapNode Is Nothing Then Return Nothing
        If Not in_DesignmapNode.KNNode.NodeType.IsComponent Then Return Nothing

        If Me.m_Graph.DesignMap.GetComponent(in_DesignmapNode.ID) IsNot Nothing Then

            Dim TmpComp As New KNGComponent(Me.m_Graph, in_DesignmapNode)
            TmpComp.NodeGroup = Me.m_Graph.DesignMap.NodeGroups(in_DesignmapNode.ID)
            Me.m_Addflow.Nodes.Add(TmpComp)

            If in_drawIt Then TmpComp.Draw()

            Return TmpComp
        Else
            Return Nothing
        End If
    End Function
    Private Function BuildPrimitiveNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode, Optional in_drawIt As Boolean = False) As KNGNode
        Dim TmpNode As New KNGNode(Me.m_Graph, in_DesignmapNode)
        Me.m_Addflow.Nodes.Add(TmpNode)
        If in_drawIt Then TmpNode.Draw()
        Return TmpNode
    End Function

    Friend Overloads Function BuildGLink(ByVal in_KNLink As DranoTo.KNLink) As KNGLink
        Return Me.BuildGLink(in_KNLink, CType(Nothing, KNGGroup))
    End Function
    ''' <summary>
    ''' Resolves the ends to first brothers, or to the copies inside in_Group. If a link already
    ''' joins them, in either direction, it is redrawn and returned without changing its KNLink.
    ''' Otherwise a new link is built and drawn, and its bend points are then cleared.
    ''' </summary>
    Public Overloads Function BuildGLink(ByVal in_KNLink As DranoTo.KNLink, ByVal in_Group As KNGGroup) As KNGLink
        Dim tmpLink As KNGLink
        Dim OrgNode As KNGNode
        Dim DstNode As KNGNode
        Dim e As IEnumerator
        If in_Group Is Nothing Then
            OrgNode = Me.GetGNode(in_KNLink.FromNodeID)
            DstNode = Me.GetGNode(in_KNLink.ToNodeID)
        Else
            OrgNode = Me.GetGNode(in_KNLink.FromNodeID, in_Group.ID)
            DstNode = Me.GetGNode(in_KNLink.ToNodeID, in_Group.ID)
        End If


        If OrgNode Is Nothing Or DstNode Is Nothing Then Return Nothing

        e = OrgNode.Links.GetEnumerator
        While e.MoveNext
            tmpLink = e.Current
            If OrgNode.GetLinkedNode(tmpLink) Is DstNode Then
                tmpLink.Draw()
                Return tmpLink
            End If
        End While

        Dim GLink As KNGLink
        GLink = Me.BuildGLink(in_KNLink, OrgNode, DstNode)
        If GLink Is Nothing Then Return Nothing
        GLink.KNLink = in_KNLink
        GLink.Draw()
        GLink.Points.Clear()
        Return GLink
    End Function


    ''' <summary>
    ''' Direction must match: for a KNLink A→B, passing B and A gives Nothing.
    ''' </summary>
    Private Overloads Function BuildGLink(ByVal in_KNLink As DranoTo.KNLink, ByVal fromGNode As KNGNode, ByVal toGNode As KNGNode) As KNGLink
        If fromGNode Is Nothing Or toGNode Is Nothing Then Return Nothing
        If in_KNLink Is Nothing Then Return Nothing

        If (fromGNode.ID = in_KNLink.FromNodeID And toGNode.ID = in_KNLink.ToNodeID) Then
            Dim TmpGlink As KNGLink
            TmpGlink = New KNGLink(fromGNode, toGNode)

            TmpGlink.KNLink = in_KNLink
            TmpGlink.Draw()
            Return TmpGlink
        End If
        Return Nothing

    End Function
    Private Function AddNewDesignMapNode(ByVal in_Blocktype As DranoTo.KNNodeType) As DranoTo.KNDesignMapNode
        Dim NodeID As Integer
        NodeID = Me.m_Graph.DesignMap.Nodes.Add(in_Blocktype, True)
        Dim m_DesignMapNode As DranoTo.KNDesignMapNode
        m_DesignMapNode = Me.m_Graph.DesignMap.Nodes(NodeID)
        ' A count of 1 means the map was empty before this add, so the first node becomes the
        ' automatic root; the other overloads repeat this rule.
        If Me.m_Graph.DesignMap.Nodes.Count = 1 Then
            Me.m_Graph.DesignMap.AutomaticRoot = m_DesignMapNode.ID
        End If
        AddDesignMapGroup(m_DesignMapNode)

        Return m_DesignMapNode
    End Function

    Private Function AddNewDesignMapNode(ByVal in_typeName As String) As DranoTo.KNDesignMapNode
        Dim tmpnodeType As DranoTo.KNNodeType
        tmpnodeType = g_nodeTypes.GetNodeTypeByName(in_typeName)
        If tmpnodeType Is Nothing Then Return Nothing
        Return Me.AddNewDesignMapNode(tmpnodeType)
    End Function
    ''' <summary>
    ''' Returns Nothing when the ID is already in the design map.
    ''' </summary>
    Private Function AddNewDesignMapNode(ByVal in_KNNodeID As String, in_commitedOnly As Boolean) As DranoTo.KNDesignMapNode
        Dim NodeID As Integer
        Dim m_DesignMapNode As DranoTo.KNDesignMapNode

        If Me.m_Graph.DesignMap.Nodes(in_KNNodeID) Is Nothing Then
            NodeID = Me.m_Graph.DesignMap.Nodes.Add(in_KNNodeID, in_commitedOnly)

            m_DesignMapNode = Me.m_Graph.DesignMap.Nodes(NodeID)
            If Me.m_Graph.DesignMap.Nodes.Count = 1 Then
                Me.m_Graph.DesignMap.AutomaticRoot = m_DesignMapNode.ID
            End If
            AddDesignMapGroup(m_DesignMapNode)
            Return m_DesignMapNode
        Else
            Return Nothing
        End If
    End Function

    Friend Function AddNewDesignMapNode(ByVal in_KNNode As DranoTo.KNNode) As DranoTo.KNDesignMapNode
        Dim NodeID As Integer
        Dim m_DesignMapNode As DranoTo.KNDesignMapNode
        If Me.m_Graph.DesignMap.Nodes(in_KNNode.ID) Is Nothing Then
            NodeID = Me.m_Graph.DesignMap.Nodes.AddNode(in_KNNode)
            m_DesignMapNode = Me.m_Graph.DesignMap.Nodes(NodeID)
            If Me.m_Graph.DesignMap.Nodes.Count = 1 Then
                Me.m_Graph.DesignMap.AutomaticRoot = m_DesignMapNode.ID
            End If
            AddDesignMapGroup(m_DesignMapNode)
            Return m_DesignMapNode
        Else
            Return Nothing
        End If
    End Function

    Friend Function AddNewDesignMapNode(ByVal in_DesignNode As DranoTo.KNDesignMapNode) As DranoTo.KNDesignMapNode
        Dim NodeID As Integer
        Dim m_DesignMapNode As DranoTo.KNDesignMapNode
        If (Me.m_Graph.DesignMap.Nodes(in_DesignNode.ID) Is Nothing) Then
            NodeID = Me.m_Graph.DesignMap.Nodes.Add(in_DesignNode)
            m_DesignMapNode = Me.m_Graph.DesignMap.Nodes(NodeID)
            If Me.m_Graph.DesignMap.Nodes.Count = 1 Then
                Me.m_Graph.DesignMap.AutomaticRoot = m_DesignMapNode.ID
            End If
            AddDesignMapGroup(m_DesignMapNode)
            Return m_DesignMapNode
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Creates a node group with the node's ID for group types, but only when none exists yet. It
    ''' returns the new group, and Nothing when a group already exists or the type is not a group.
    ''' </summary>
    Private Function AddDesignMapGroup(ByVal m_GroupNode As DranoTo.KNDesignMapNode) As DranoTo.KNDesignMapNodeGroup
        Dim NodeGroup As DranoTo.KNDesignMapNodeGroup
        If m_GroupNode.KNNode.NodeType.IsGroup Then
            If Me.m_Graph.DesignMap.NodeGroups(m_GroupNode.ID) Is Nothing Then
                NodeGroup = New DranoTo.KNDesignMapNodeGroup(Me.m_Graph.DesignMap)
                NodeGroup.ID = m_GroupNode.ID
                Me.m_Graph.DesignMap.NodeGroups.Add(NodeGroup)
                Return NodeGroup
            End If
        Else
            Return Nothing

        End If


    End Function

    Public Function AddKNLink(ByVal in_fromID As String, ByVal in_toID As String, ByVal in_LinkType As DranoTo.KNLinkType, Optional ByVal in_showDialog As Boolean = False) As DranoTo.KNLink
        Dim TmpKNLink As New DranoTo.KNLink
        TmpKNLink.FromNodeID = in_fromID
        TmpKNLink.ToNodeID = in_toID
        TmpKNLink.LinkType = in_LinkType

        ' Returns whatever Links.Add returns, not necessarily the object built above.
        Return Me.m_Graph.DesignMap.Links.Add(TmpKNLink, in_showDialog, False)
    End Function


    Public Function AddKNLink(ByVal in_fromID As String, ByVal in_toID As String, ByVal in_LinkType As String) As DranoTo.KNLink
        Dim tmpKnLinkType As DranoTo.KNLinkType
        tmpKnLinkType = g_system.GetLinkTypes()(in_LinkType)
        If tmpKnLinkType Is Nothing Then Return Nothing
        Return Me.AddKNLink(in_fromID, in_toID, tmpKnLinkType, False)
    End Function
    ''' <summary>
    ''' Links.Add's result is ignored and the argument is returned.
    ''' </summary>
    Public Function AddExistKNLink(ByVal in_knlink As DranoTo.KNLink) As DranoTo.KNLink
        Me.m_Graph.DesignMap.Links.Add(in_knlink, False, False)
        Return in_knlink
    End Function
    Private Function RemoveDesignMapGroup(ByVal in_RootID As String) As Boolean
        Dim NodeGroup As DranoTo.KNDesignMapNodeGroup
        NodeGroup = Me.m_Graph.DesignMap.NodeGroups(in_RootID)
        If NodeGroup IsNot Nothing Then
            Return Me.m_Graph.DesignMap.NodeGroups.Remove(NodeGroup)
        Else
            Return False
        End If

    End Function
    Private Function RemoveDesignMapNode(ByVal in_DesignNode As DranoTo.KNDesignMapNode) As Boolean
        If in_DesignNode Is Nothing Then Return False
        ' Only component and common-practice node groups are removed here; other group nodes lose
        ' theirs in RemovePrimitiveNodewithLink. Returns True for any non-Nothing argument.
        If in_DesignNode.KNNode.NodeType.IsComponent Or in_DesignNode.KNNode.NodeType.IsCommonPractice Then
            Me.RemoveDesignMapGroup(in_DesignNode.ID)
        End If
        If Me.m_Graph.DesignMap.Nodes(in_DesignNode.ID) IsNot Nothing Then
            Me.m_Graph.DesignMap.Nodes.Remove(in_DesignNode)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Link filter for InsertDesignMap: no links, every link, or only links whose type lacks
    ''' TransferParameter.
    ''' </summary>
    Public Enum InsertLinkRule
        NoLinks = 0
        All = 1
        NotTransParamOnly = 2
    End Enum

End Class
