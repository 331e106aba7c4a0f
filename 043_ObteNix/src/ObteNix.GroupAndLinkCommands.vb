' Implements the group, component and link editing commands of the diagram control, along with
' showing linked documents and pasting from the clipboard. Most commands wrap their changes in
' GraphBeginUpdate and GraphEndUpdate, so each early return between the two calls GraphEndUpdate
' itself. Edits go through m_KNGItems, then the selection is reset through m_Selection and
' DesignMapChanged is set. When m_ManualEdit is False, the diagram is re-placed with RedrawLayout
' or Refresh(False); otherwise nodes keep their positions. Group expansion follows m_GroupLayOut,
' which picks between the group's own Expand and a fixed vertical stacking.
Imports System.Drawing.Drawing2D

Imports Lassalle.Flow.Action
Imports Lassalle.Flow
Imports DranoTo.DranoTo

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns Nothing when the name is empty or no "BlockGroup" node can be created. Otherwise it
    ''' names the new group, moves the selected nodes into it, lays it out and expands it. For
    ''' example, CreateNewGroup("") returns Nothing before anything is drawn.
    ''' </summary>
    Friend Function CreateNewGroup(ByVal in_Name As String) As KNGGroup
        Dim name As String = in_Name
        Dim group As KNGGroup

        If Len(name) = 0 Then Return Nothing

        group = CType(Me.m_KNGItems.AddNewGNode("BlockGroup"), KNGGroup)
        If group Is Nothing Then Return Nothing

        Dim groupNode As DranoTo.KNNode

        ' The name is set on a clone of KNNode, and the clone is then passed to
        ' DesignMapNode.Update rather than changing the group's KNNode directly.
        groupNode = group.KNNode.Clone

        groupNode.ShortText = name
        group.DesignMapNode.Update(groupNode, True)

        ' The group stays hidden while the selected nodes are moved into it, and is shown again
        ' just before layout.
        group.hidden = True

        Me.GraphBeginUpdate()

        'Determine what to put in the group...
        Dim itemList As New ArrayList

        ' The loop runs over a copy, so changes to SelectedItems while nodes are moved do not
        ' disturb it. Selected items that are not KNGNode, such as links, are skipped.
        itemList.AddRange(Me.AddFlow1.SelectedItems)

        For Each item As Lassalle.Flow.Item In itemList
            If TypeOf item Is KNGNode Then
                Me.m_KNGItems.MoveIntoGroup(CType(item, KNGNode), group)
            End If
        Next

        group.Orientation = m_Orientation

        group.hidden = False

        If Not Me.m_ManualEdit Then
            Me.RedrawLayout()
        End If

        ' Taking the location after layout means GroupLayoutExpandGroup later reopens the group at
        ' this spot.
        group.ExpandedLocation = group.Location

        group.Expand()

        Me.SetBirdView()

        Me.GraphEndUpdate()

        Return group

    End Function


    ''' <summary>
    ''' Gets the selected nodes and the target group, then moves each node into it. A component must
    ''' pass SafeToEdit, otherwise the node is silently left where it is. Returns True whenever the
    ''' selection supplied nodes and a group, even if no move succeeded. Returns the default False
    ''' otherwise.
    ''' </summary>
    Friend Function AssignToComponent() As Boolean
        Dim lix_nodes As System.Collections.ArrayList
        Dim lix_group As KNGGroup

        Me.GraphBeginUpdate()

        If Me.m_Selection.GetNodeAndGroup(lix_nodes, lix_group) Then
            Me.m_Selection.SelectNone()
            For Each node As KNGNode In lix_nodes
                ' A node with more than one entry in Brothers ends this command. The update is
                ' closed first, because the parameterless DuplicateToComponent opens its own
                ' update and duplicates instead of moving.
                If node.Brothers.Count > 1 Then
                    Me.GraphEndUpdate()
                    Return Me.DuplicateToComponent
                End If
                If TypeOf lix_group Is KNGComponent Then
                    Dim component As KNGComponent = CType(lix_group, KNGComponent)
                    If component.SafeToEdit Then
                        If Me.m_KNGItems.MoveIntoComponent(node, component) Then
                            component.LayOut()
                            ' SelectNone cleared the selection above, so the node just moved is
                            ' reselected here.
                            CType(node, Item).Selected = True
                        End If
                        Me.DesignMapChanged = True
                        If Not Me.m_ManualEdit Then Me.Refresh(False)
                    End If
                Else
                    If Me.m_KNGItems.MoveIntoGroup(node, lix_group) Then
                        lix_group.LayOut()
                    End If
                    Me.DesignMapChanged = True
                    If Not Me.m_ManualEdit Then Me.Refresh(False)
                End If
            Next
            AssignToComponent = True
        End If

        Me.GraphEndUpdate()

    End Function

    ''' <summary>
    ''' Moves the node out of its component or ordinary group. Returns False for a component that
    ''' fails SafeToEdit, or when the node's group is Nothing or a KNGCommonPractices. Otherwise
    ''' returns True, even if the move itself reported failure.
    ''' </summary>
    Friend Function DeleteFromComponent(ByVal in_Node As KNGNode) As Boolean

        Me.GraphBeginUpdate()
        Dim lix_group As KNGGroup

        ' The former group is kept here so it can still be laid out after the node has left it.
        lix_group = in_Node.Group
        If TypeOf in_Node.Group Is KNGComponent Then
            Dim component As KNGComponent = CType(in_Node.Group, KNGComponent)
            If Not component.SafeToEdit Then
                Me.GraphEndUpdate()
                Return False
            End If
            If Me.m_KNGItems.MoveOutComponent(in_Node, False, False) Then
                ' Links are mapped again only when the node is on a diagram.
                If in_Node.AddFlow IsNot Nothing Then in_Node.MapLinks()
                If Not Me.ManualEdit Then Me.Refresh(False)
                component.LayOut()
                Me.m_Selection.SetSelection()
                Me.DesignMapChanged = True
            End If
        ElseIf TypeOf in_Node.Group Is KNGGroup And Not TypeOf in_Node.Group Is KNGCommonPractices Then
            If Me.m_KNGItems.MoveOutGroup(in_Node, False) Then
                If in_Node.AddFlow IsNot Nothing Then in_Node.MapLinks()
                If Not Me.ManualEdit Then Me.Refresh(False)
                lix_group.LayOut()
                Me.m_Selection.SetSelection()
                Me.DesignMapChanged = True
            End If
        Else
            Me.GraphEndUpdate()
            Return False
        End If
        Me.GraphEndUpdate()
        Return True
    End Function

    ''' <summary>
    ''' Adds a new node of the same NodeType as the selected node to the selected component and
    ''' joins them with a "Decompose" link. It then selects both and opens in-place editing on the
    ''' new node. Returns False when the selection lacks a node and component, the component is
    ''' locked, or creating the node or link fails.
    ''' </summary>
    Friend Function DecomposeToComponent() As Boolean
        Dim node As KNGNode
        Dim link As KNGLink
        Dim newItem As KNGNode
        Dim component As KNGComponent

        If Me.m_Selection.GetNodeAndComponent(node, component) Then
            Me.GraphBeginUpdate()
            If Not component.SafeToEdit Then
                Me.GraphEndUpdate()
                AddFlow1.Cursor = Cursors.Default
                Return False
            End If

            newItem = Me.m_KNGItems.AddNewGNode(node.KNNode.NodeType)
            If newItem Is Nothing Then
                Me.GraphEndUpdate()

                Return False
            End If

            ' The new node stays hidden until it is drawn, after the component is expanded.
            newItem.Hidden = True

            'add new item
            component.AddNode(newItem)

            'Add link to the new item

            link = Me.m_KNGItems.AddNewGLink(node, newItem, "Decompose")
            ' If the link cannot be created, the new node has already been added to the component.
            ' It is drawn and left there, and the command reports False.
            If link Is Nothing Then
                newItem.Draw()
                Me.GraphEndUpdate()
                Return False
            End If

            component.Expand()
            newItem.Draw()

            Me.RedrawLayout()

            Me.AddFlow1.SelectedItems.Clear()
            newItem.Selected = True
            link.Selected = True
            Me.m_Selection.SetSelection()
            newItem.BringToFront()

            Me.GraphEndUpdate()

            ' Editing starts only after GraphEndUpdate, once the redrawn graph is visible.
            newItem.BeginEdit()

            Me.DesignMapChanged = True

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Copies the node with DuplicateNode and adds the copy to the group or component, then maps
    ''' its links. No update bracket, layout or refresh happens here; the caller supplies them. The
    ''' variable component is assigned only when in_Group is a KNGComponent, and it is used only
    ''' under the same test.
    ''' </summary>
    Friend Function DuplicateToComponent(ByVal in_Node As KNGNode, ByVal in_Group As KNGGroup) As Boolean
        Dim newItem As KNGNode
        Dim component As KNGComponent

        If TypeOf in_Group Is KNGComponent Then
            component = CType(in_Group, KNGComponent)
            If Not component.SafeToEdit Then
                Return False
            End If
        End If

        newItem = Me.m_KNGItems.DuplicateNode(in_Node, True)

        If newItem Is Nothing Then
            Return False
        End If

        If TypeOf in_Group Is KNGComponent Then
            'add new item
            component.AddNode(newItem)
        Else
            'add new item
            in_Group.AddNode(newItem)
        End If

        'Add links to the new item
        newItem.MapLinks()

        Return True

    End Function

    ''' <summary>
    ''' Always returns True and always sets DesignMapChanged, whether or not the selection gave a
    ''' node and component and whether the copy succeeded.
    ''' </summary>
    Friend Function DuplicateToComponent() As Boolean
        Me.GraphBeginUpdate()

        Dim node As KNGNode
        Dim component As KNGComponent

        If Me.m_Selection.GetNodeAndComponent(node, component) Then

            If Me.DuplicateToComponent(node, component) Then
                component.LayOut()
                If Not Me.m_ManualEdit Then Me.Refresh(False)
            End If
        End If

        Me.GraphEndUpdate()

        Me.DesignMapChanged = True

        Return True

    End Function

    ''' <summary>
    ''' A Nothing group is ignored. There is no update bracket, and Refresh(False) runs even in
    ''' manual edit mode.
    ''' </summary>
    Friend Sub ReleaseGroup(ByVal in_Group As KNGGroup)

        If in_Group Is Nothing Then Exit Sub

        Me.m_KNGItems.ReleaseGroup(in_Group)

        Me.Refresh(False)

        Me.DesignMapChanged = True

    End Sub

    ''' <summary>
    ''' With m_GroupLayOut set, children are stacked at fixed offsets by GroupLayoutExpandGroup;
    ''' otherwise the group expands itself.
    ''' </summary>
    Friend Sub Expand(ByVal in_Group As KNGGroup)
        Me.GraphBeginUpdate()

        If Me.m_GroupLayOut Then
            Me.GroupLayoutExpandGroup(in_Group)
        Else
            in_Group.Expand()
        End If

        Me.GraphEndUpdate()

        Me.SetBirdView()
    End Sub

    ''' <summary>
    ''' The collapsed group becomes the selection. Relayout happens only when neither manual edit
    ''' nor group layout is active.
    ''' </summary>
    Friend Sub Collapse(ByVal in_Group As KNGGroup)
        Me.GraphBeginUpdate()

        in_Group.Collapse()
        Me.m_Selection.SetSelection(in_Group)

        If Not Me.m_ManualEdit And Not Me.m_GroupLayOut Then
            Me.RedrawLayout()
        End If

        Me.GraphEndUpdate()

        Me.SetBirdView()
    End Sub

    ''' <summary>
    ''' In manual edit mode no refresh follows, so the group is expanded before it is ungrouped.
    ''' Otherwise Refresh(False) re-places the result.
    ''' </summary>
    Friend Sub UnGrouped(ByVal in_Group As KNGGroup)
        Me.GraphBeginUpdate()
        If Me.m_ManualEdit Then
            in_Group.Expand()
        End If
        in_Group.UnGrouped()
        Me.m_Selection.SelectNone()
        If Not Me.m_ManualEdit Then
            Me.Refresh(False)
        End If
        Me.GraphEndUpdate()

        Me.DesignMapChanged = True
    End Sub

    ''' <summary>
    ''' Unlike UnGrouped, this does not set DesignMapChanged.
    ''' </summary>
    Friend Sub Grouped(ByVal in_Group As KNGGroup)
        Me.GraphBeginUpdate()
        in_Group.Grouped()
        Me.Selection.SetSelection(in_Group)
        If Not Me.m_ManualEdit Then
            Me.Refresh(False)
        End If
        Me.GraphEndUpdate()
    End Sub

    ''' <summary>
    ''' Places the group at its ExpandedLocation and sizes it from a 5-point margin converted to
    ''' pixels. It stacks the nodes of LytInfo.LytArray one below another, 140 units apart, then
    ''' refreshes the status and drawing of children and links.
    ''' </summary>
    Private Sub GroupLayoutExpandGroup(ByVal in_group As KNGGroup)
        Dim relPoint As PointF

        in_group.DisplayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup

        'get the space between the group box border and the children nodes's boarder
        relPoint = New PointF(CSng(5 * PublicShare.g_DpiX / 72), CSng(5 * PublicShare.g_DpiY / 72))

        ' ExpandedLocation is recorded in CreateNewGroup, in CollapseAll when asked, and after a
        ' paste.
        in_group.Location = in_group.ExpandedLocation

        'set the graghic size big enough to display children

        If in_group.Children.Count > 0 Then
            ' At 96 DPI the margin is 5*96/72 = 6.67. With three children the size is 100+13.33 =
            ' 113 wide and 13.33+420-40+10 = 403 high. With no children it is 113 by 123. The
            ' height uses Children.Count, while the loop below walks LytArray.
            in_group.Size = New Size(CInt(100 + relPoint.X * 2), CInt(relPoint.Y * 2 + in_group.Children.Count * 140 - 40 + 10))
        Else
            in_group.Size = New Size(CInt(100 + relPoint.X * 2), CInt(relPoint.Y * 2 + 100 + 10))
        End If

        ' Child i goes to the group's X + margin and its Y + margin + i*140 + 10. At 96 DPI, child
        ' 2 lands 296.67 below the group's top.
        For childIndex As Integer = 0 To in_group.LytInfo.LytArray.Count - 1
            Dim node As KNGNode
            node = CType(in_group.LytInfo.LytArray.Item(childIndex), KNGNode)
            node.Location = New PointF(in_group.Location.X + relPoint.X,
                                       in_group.Location.Y + relPoint.Y + childIndex * 140 + 10)
            node.Draw()
        Next

        in_group.SetChildrenAndLinksStatus()
        in_group.Draw()
        in_group.BringToFront()
    End Sub


    ''' <summary>
    ''' Collapses every group whose DisplayStatus is not UngroupedGroup, applying the current
    ''' orientation first. When in_ResetExpandLocation is True, the location after collapsing
    ''' becomes the new ExpandedLocation. This uses a wait cursor instead of the graph update
    ''' bracket.
    ''' </summary>
    Friend Sub CollapseAll(Optional ByVal in_ResetExpandLocation As Boolean = False)

        Dim graphicsNode As Object

        Dim lix_group As KNGGroup
        Dim bHasGroup As Boolean = False

        Me.SetNewCursor(Cursors.WaitCursor)
        For Each graphicsNode In Me.AddFlow1.Nodes
            If TypeOf graphicsNode Is KNGGroup Then
                lix_group = CType(graphicsNode, KNGGroup)
                If lix_group.DisplayStatus <> KNGNode.EnumDisPlayStatus.UngroupedGroup Then
                    lix_group.Orientation = Me.m_Orientation
                    lix_group.Collapse()
                    If in_ResetExpandLocation Then
                        lix_group.ExpandedLocation = lix_group.Location
                    End If
                End If
                ' Ungrouped groups also count here, so even they trigger the relayout below.
                bHasGroup = True
            End If
        Next

        If bHasGroup And Not Me.m_ManualEdit And Not Me.m_GroupLayOut Then
            Me.RedrawLayout()
        End If

        Me.m_Selection.SelectNone()

        Me.SetBirdView()

        Me.ResetCursor()

    End Sub
    ''' <summary>
    ''' Expands every group that is not in UngroupedGroup status, using the same choice between the
    ''' two expand methods as Expand.
    ''' </summary>
    Friend Sub ExpandAll()

        Dim graphicsNode As Object
        Dim lix_group As KNGGroup

        Me.GraphBeginUpdate()
        For Each graphicsNode In Me.AddFlow1.Nodes
            If TypeOf graphicsNode Is KNGGroup Then
                lix_group = CType(graphicsNode, KNGGroup)
                If lix_group.DisplayStatus <> KNGNode.EnumDisPlayStatus.UngroupedGroup Then
                    If Not Me.m_GroupLayOut Then
                        lix_group.Expand()
                    Else
                        Me.GroupLayoutExpandGroup(lix_group)
                    End If
                End If
            End If
        Next

        Me.m_Selection.SelectNone()

        Me.GraphEndUpdate()

        Me.SetBirdView()

    End Sub
    ''' <summary>
    ''' Returns every group in UngroupedGroup status to the grouped state, then clears the
    ''' selection.
    ''' </summary>
    Friend Sub GroupAll()
        Dim graphicsNode As Object
        Dim lix_group As KNGGroup

        Me.GraphBeginUpdate()
        For Each graphicsNode In Me.AddFlow1.Nodes
            If TypeOf graphicsNode Is KNGGroup Then
                lix_group = CType(graphicsNode, KNGGroup)
                If lix_group.DisplayStatus = KNGNode.EnumDisPlayStatus.UngroupedGroup Then
                    lix_group.Grouped()
                End If
            End If
        Next

        Me.m_Selection.SelectNone()

        If Not Me.m_ManualEdit Then
            Me.Refresh(False)
        End If
        Me.GraphEndUpdate()

    End Sub
    ''' <summary>
    ''' The loop variable is typed KNGNode, so every item in AddFlow1.Nodes is expected to be a
    ''' KNGNode. Returns True at the first group that can expand, and False when none can or the
    ''' diagram is empty.
    ''' </summary>
    Friend Function CanExpandAll() As Boolean

        For Each graphicsNode As KNGNode In Me.AddFlow1.Nodes
            If (TypeOf graphicsNode Is KNGGroup) Then
                If CType(graphicsNode, KNGGroup).CanExpand Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same scan as CanExpandAll, testing CanCollapse.
    ''' </summary>
    Friend Function CanCollapseAll() As Boolean

        For Each graphicsNode As KNGNode In Me.AddFlow1.Nodes
            If (TypeOf graphicsNode Is KNGGroup) Then
                If CType(graphicsNode, KNGGroup).CanCollapse Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reloads the node from its design map node, redraws it with DrawAll and makes it the
    ''' selection. Always returns True.
    ''' </summary>
    Friend Function Sychronize(ByVal in_node As KNGNode) As Boolean

        in_node.DesignMapNode.Sychronize()
        in_node.DrawAll()
        in_node.Selected = True
        Me.m_Selection.SetSelection()
        Return True

    End Function

    ''' <summary>
    ''' Expects at least two selected items, both KNGNode. The first is the source and the second
    ''' the target. When the target sits in a component, the source is replaced by its first entry
    ''' in Brothers in that same component. For example, selecting A outside and B inside component
    ''' C, where A has a brother A' in C, links A' to B.
    ''' </summary>
    Friend Function LinkBlocks() As KNGLink
        Dim fromNode As KNGNode = CType(Me.AddFlow1.SelectedItems(0), KNGNode)
        Dim toNode As KNGNode = CType(Me.AddFlow1.SelectedItems(1), KNGNode)

        If toNode.Group IsNot Nothing AndAlso TypeOf toNode.Group Is KNGComponent Then
            For Each brotherNode As KNGNode In fromNode.Brothers
                If brotherNode.Group IsNot Nothing AndAlso brotherNode.Group Is toNode.Group Then
                    fromNode = brotherNode
                    Exit For
                End If
            Next
        End If

        Return Me.LinkBlocks(fromNode, toNode)

    End Function
    ''' <summary>
    ''' Returns Nothing without creating anything when the link already exists, which selects that
    ''' link instead. It also returns Nothing when neither direction passes the OnLinkedPathOf test,
    ''' or when a shared component is locked. Otherwise it creates the link and lets the user
    ''' confirm its type and direction, then returns the confirmed link.
    ''' </summary>
    Friend Function LinkBlocks(ByVal in_fromNode As KNGNode, ByVal in_toNode As KNGNode) As KNGLink
        Dim group As KNGGroup = Nothing
        Dim canForward As Boolean = True
        Dim canBackward As Boolean = True
        Dim NewLink As KNGLink

        NewLink = Me.m_KNGItems.GetGLink(in_fromNode.ID, in_toNode.ID, True)
        If NewLink IsNot Nothing Then
            Me.m_Selection.SetSelection(NewLink)
            Return Nothing
        End If

        'Check whether a cycle would be created by linking in_fromNode->in_toNode
        If in_fromNode.DesignMapNode.OnLinkedPathOf(in_toNode.DesignMapNode, False) Then
            canForward = False
        End If
        If in_toNode.DesignMapNode.OnLinkedPathOf(in_fromNode.DesignMapNode, False) Then
            canBackward = False
        End If

        If Not (canForward Or canBackward) Then
            PublicShare.KNMsgBox("CanNotCreateCycleLink")
            Return Nothing
        End If

        ' The group is recorded only when both ends share it, so that it can be laid out again
        ' after the link changes.
        If in_fromNode.Group IsNot Nothing And in_fromNode.Group Is in_toNode.Group Then
            group = in_fromNode.Group
            If TypeOf in_fromNode.Group Is KNGComponent Then
                Dim component As KNGComponent = CType(in_fromNode.Group, KNGComponent)
                If Not component.SafeToEdit Then
                    Return Nothing
                End If
            End If
        End If

        Me.GraphBeginUpdate()

        NewLink = Me.m_KNGItems.AddNewGLink(in_fromNode, in_toNode)

        ' From this point, every failure path saves before returning.
        If NewLink Is Nothing Then
            Me.GraphEndUpdate()
            Save()
            Return Nothing
        End If

        Me.m_Selection.SetSelection(NewLink)

        If Not Me.m_ManualEdit Then
            Me.RedrawLayout()
        End If

        Me.GraphEndUpdate()

        ' The picker can return a different link object, for example one in the reverse direction.
        ' Nothing means the temporary link was removed or the picker had no link.
        NewLink = Me.ConfirmLinkType(NewLink, canForward, canBackward)
        If NewLink Is Nothing Then
            If group IsNot Nothing Then
                group.LayOut()
            End If
            Save()
            Return Nothing
        End If

        NewLink.MapLink()
        If group IsNot Nothing Then
            group.LayOut()
        End If
        Me.m_Selection.SetSelection(NewLink)

        Save()

        Return NewLink
    End Function

    ''' <summary>
    ''' Does nothing unless the link reports CanSwithcDirection.
    ''' </summary>
    Friend Sub SwitchLinkDirection(ByVal in_Link As KNGLink)
        If in_Link.CanSwithcDirection Then
            Me.m_KNGItems.ReverseLink(in_Link)
            Me.DesignMapChanged = True
            Me.Refresh(False)
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens only when the link has attributes. The map is marked changed only when the
    ''' dialog returns OK, and the dialog is disposed in every case after it is created.
    ''' </summary>
    Friend Sub SetLinkAttributesDlg(ByVal in_Link As KNGLink)
        Dim dlgSelectLinkCustStatus As DranoTo.frmSelectLinkCustStatuses

        If in_Link.KNLink Is Nothing Then Exit Sub

        dlgSelectLinkCustStatus = New DranoTo.frmSelectLinkCustStatuses(in_Link.KNLink)
        If dlgSelectLinkCustStatus.HasAttributes AndAlso (DialogResult.OK = dlgSelectLinkCustStatus.ShowDialog) Then
            Me.DesignMapChanged = True
            Me.Refresh(False)
        End If
        dlgSelectLinkCustStatus.Dispose()

    End Sub

    Friend Sub ChangeLinkType(ByVal in_Link As KNGLink, ByVal in_type As String)
        Me.m_KNGItems.ChangeLinkType(in_Link, in_type)
    End Sub

    ''' <summary>
    ''' MidPoint gives the link's midpoint and direction in diagram coordinates, and PointFToDevice
    ''' turns them into control pixels. Two candidate spots are built, each offset 15 pixels from
    ''' the midpoint. For GoDown, a midpoint of (200,300) and a 150x100 form, the first spot is
    ''' (215,185) and the second (35,315), before conversion to screen.
    ''' </summary>
    Private Sub SetLinkFormLocation(ByVal set_Form As System.Windows.Forms.Form, ByVal in_Link As KNGLink)
        Dim x As Single
        Dim y As Single
        Dim direct As KNGLink.linkDirection
        Dim midX, midY As Integer

        in_Link.MidPoint(x, y, direct)

        Dim loc As PointF = AddFlow1.PointFToDevice(New PointF(x, y))
        x = loc.X
        y = loc.Y

        midX = CInt(x)
        midY = CInt(y)

        Dim formLocP1, formLocP2 As System.Drawing.Point

        ' For a direction outside these four cases, both points stay Point.Empty and the form is
        ' placed at screen (0,0).
        Select Case direct
            Case KNGLink.linkDirection.GoDown
                formLocP1 = Me.PointToScreen(New Point(midX + 15, midY - set_Form.Height - 15))
                formLocP2 = Me.PointToScreen(New Point(midX - set_Form.Width - 15, midY + 15))
            Case KNGLink.linkDirection.GoUp
                formLocP1 = Me.PointToScreen(New Point(midX - set_Form.Width - 15, midY - set_Form.Height - 15))
                formLocP2 = Me.PointToScreen(New Point(midX + 15, midY + 15))
            Case KNGLink.linkDirection.InColum
                formLocP1 = Me.PointToScreen(New Point(midX + 15, midY + 15))
                formLocP2 = Me.PointToScreen(New Point(midX - set_Form.Width - 15, midY + 15))
            Case KNGLink.linkDirection.InRow
                formLocP1 = Me.PointToScreen(New Point(midX + 15, midY + 15))
                formLocP2 = Me.PointToScreen(New Point(midX + 15, midY - set_Form.Height - 15))
        End Select

        Dim ScrBound As Rectangle

        ScrBound = Screen.PrimaryScreen.Bounds

        ' Only the first spot is tested against the primary screen. The second is used without
        ' checking.
        If formLocP1.X < 0 Or _
           formLocP1.Y < 0 Or _
           formLocP1.X + set_Form.Width > ScrBound.Right Or _
           formLocP1.Y + set_Form.Height > ScrBound.Bottom Then

            set_Form.Location = formLocP2

        Else
            set_Form.Location = formLocP1
        End If

    End Sub


    ''' <summary>
    ''' Shows the picker modally next to the highlighted temporary link. Returns Nothing when the
    ''' picker has no link, either before showing or after closing. In that case the temporary link
    ''' is removed, except when the picker had no link before showing. When both ends share a group,
    ''' the temporary link is swapped for the picker's link in that group. The design map's link
    ''' record is then updated or replaced.
    ''' </summary>
    Private Function ConfirmLinkType(ByVal newLink As KNGLink, ByVal in_canForward As Boolean, _
                                     ByVal in_canBackward As Boolean) As KNGLink
        Dim group As KNGGroup = Nothing

        Me.m_frmLinkTypePicker.SetLink(newLink, in_canForward, in_canBackward)
        newLink.HighLight(Color.Red, True)
        If Me.m_frmLinkTypePicker.Link IsNot Nothing Then

            newLink.BringIntoView()
            Me.SetLinkFormLocation(Me.m_frmLinkTypePicker, newLink)

            Me.m_frmLinkTypePicker.ShowDialog()

            ' The map is marked changed as soon as the dialog closes, including when the user
            ' cancels.
            Me.DesignMapChanged = True

            If newLink.Org.Group IsNot Nothing And newLink.Dst.Group Is newLink.Org.Group Then
                group = newLink.Org.Group
            End If

            If Me.m_frmLinkTypePicker.Link Is Nothing Then
                Me.m_KNGItems.RemoveGLink(newLink, False, False)
                Me.m_Selection.SetSelection()
                Me.Refresh(False)
                Return Nothing
            End If

            If Me.m_frmLinkTypePicker.Link.KNLink Is Nothing Then
                Me.m_KNGItems.RemoveGLink(newLink, False, False)
                Me.m_Selection.SetSelection()
                Me.Refresh(False)
                Return Nothing
            End If

            If group IsNot Nothing Then
                If TypeOf group Is KNGComponent Then
                    ' For a component, a failed RemoveLink or AddLink removes the temporary link
                    ' and returns Nothing. For other groups, the results of these calls are not
                    ' checked.
                    If Not CType(group, KNGComponent).RemoveLink(newLink) Then
                        Me.m_KNGItems.RemoveGLink(newLink, False, False)
                        Return Nothing
                    End If
                    If Not CType(group, KNGComponent).AddLink(Me.m_frmLinkTypePicker.Link) Then
                        Me.m_KNGItems.RemoveGLink(newLink, False, False)
                        Return Nothing
                    End If
                Else
                    group.RemoveLink(newLink)
                    group.AddLink(Me.m_frmLinkTypePicker.Link)
                End If
            End If

            ' For a new link A->B, a picker link that still starts at A keeps the same design map
            ' link and only gets the chosen type. A picker link starting at B means the user
            ' reversed it, so the A->B record is removed and the picker's B->A record is added.
            If newLink.KNLink.FromNodeID = Me.m_frmLinkTypePicker.Link.KNLink.FromNodeID Then
                Me.m_frmLinkTypePicker.Link.KNLink = Me.m_designMap.Links.UpdateLink(newLink.KNLink, Me.m_frmLinkTypePicker.Link.KNLink.LinkType)
                Return Me.m_frmLinkTypePicker.Link
            Else
                Me.m_designMap.Links.Remove(newLink.KNLink)
                Me.m_designMap.Links.Add(Me.m_frmLinkTypePicker.Link.KNLink, True)
                Return Me.m_frmLinkTypePicker.Link
            End If
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Collects the KNNode of each selected node that has a LegacyObject and hands the list to the
    ''' repository's search results display. Nothing happens when none qualify.
    ''' </summary>
    Friend Sub ShowLinkedDocumentsInSearchResults(ByVal showInNewWindow As Boolean)
        Dim legacyObjectCollectionToShow As ArrayList = New ArrayList()

        ' Gather up legacy documents from all selected nodes
        For Each lixItem As Lassalle.Flow.Item In Me.AddFlow1.SelectedItems
            If TypeOf lixItem Is KNGNode Then
                Dim node As KNGNode = DirectCast(lixItem, KNGNode)
                If node.KNNode Is Nothing Then Continue For
                If node.KNNode.LegacyObject Is Nothing Then Continue For
                legacyObjectCollectionToShow.Add(node.KNNode)
            End If
        Next

        ' If there are any documents to show...
        If legacyObjectCollectionToShow.Count Then

            ' Delete any previous serach results if we are not displaying new results in a new window
            If Not showInNewWindow Then
                ' The before and after events are raised only when the results reuse the existing
                ' window.
                RaiseEvent OnBeforeShowDocsInSearchResults(Me)
            End If

            PublicShare.g_system.Repository.DisplayDocumentsInSerachResults(legacyObjectCollectionToShow, showInNewWindow)

            ' Send out an event so other revelant controls know to refresh themselves
            If Not showInNewWindow Then
                RaiseEvent OnAfterShowDocsInSearchResults(Me)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Inserts the clipboard design map into this map. It returns False when the OnBeforePaste
    ''' handler vetoes or the map carries the viewer ID. It also returns False when the map's ID
    ''' differs from the target project's root ID, or when the user declines a link warning. In
    ''' every case except the veto, bHappy is cleared before returning.
    ''' </summary>
    Friend Function Paste() As Boolean
        Me.GraphBeginUpdate()

        Dim clipboardMap As DranoTo.KNDesignMap = Me.GetClipBoarDesignMap

        Me.m_Selection.SelectNone()

        Dim bHappy As Boolean = True

        Try

            ' With no clipboard map, the update closes and True is returned, so the Finally block
            ' still marks the map changed.
            If clipboardMap IsNot Nothing Then

                Dim allowPaste As Boolean = True
                RaiseEvent OnBeforePaste(Me, clipboardMap, allowPaste)

                ' A veto returns False but leaves bHappy True, so the Finally block still sets
                ' DesignMapChanged.
                If Not allowPaste Then
                    Me.GraphEndUpdate()
                    AddFlow1.Cursor = Cursors.Default
                    bHappy = True
                    Return False
                End If

                If (clipboardMap.ID = PublicShare.ID_DM_VIEWER) Then
                    Me.GraphEndUpdate()
                    AddFlow1.Cursor = Cursors.Default
                    bHappy = False
                    Return False
                End If

                Dim targetMapProject As DranoTo.KNProject

                Dim rootModelID As String = Nothing
                targetMapProject = Me.m_designMap.Project
                If targetMapProject IsNot Nothing Then
                    rootModelID = PublicShare.g_system.Repository.GetProjectRootID(targetMapProject)
                End If

                ' The root check runs only when the target map has a project and the repository
                ' reports a root ID for it.
                If rootModelID IsNot Nothing Then
                    If clipboardMap.ID <> rootModelID Then
                        PublicShare.KNMsgBox(20025L)
                        Me.GraphEndUpdate()
                        AddFlow1.Cursor = Cursors.Default
                        bHappy = False
                        Return False
                    End If
                End If


                ' A clipboard link counts as conflicting when a graphical link already joins the
                ' same node IDs. Otherwise it counts as transferring when its type has
                ' TransferParameter. The scan stops once both kinds are found, and each kind found
                ' brings up its own Yes/No question.
                If clipboardMap.Links.Count > 0 Then
                    Dim foundTransLinks As Boolean = False
                    Dim existedLinks As Boolean = False

                    For Each link As DranoTo.KNLink In clipboardMap.Links
                        If (Not Me.m_KNGItems.GetGLink(link.FromNodeID, link.ToNodeID, True) Is Nothing) Then
                            existedLinks = True
                        ElseIf link.LinkType.TransferParameter Then
                            foundTransLinks = True
                        End If
                        If foundTransLinks And existedLinks Then Exit For
                    Next

                    If foundTransLinks Then

                        Dim result As MsgBoxResult = PublicShare.KNMsgBox("MsgAskForPasteLinksTransf", MsgBoxStyle.YesNo)
                        If MsgBoxResult.No = result Then
                            Me.GraphEndUpdate()
                            AddFlow1.Cursor = Cursors.Default
                            bHappy = False
                            Return False
                        End If
                    End If

                    If existedLinks Then
                        Dim result As MsgBoxResult = PublicShare.KNMsgBox("MsgAskForPasteLinksConfl", MsgBoxStyle.YesNo)

                        If MsgBoxResult.No = result Then
                            Me.GraphEndUpdate()
                            AddFlow1.Cursor = Cursors.Default
                            bHappy = False
                            Return False
                        End If
                    End If
                End If

                ' The returned dictionary of node IDs is used only by the manual-edit branch, to
                ' place the pasted nodes.
                Dim nodesNewIDList As Dictionary(Of String, String) _
                        = Me.m_KNGItems.InsertDesignMap(clipboardMap, Me.m_Orientation, KNGItems.InsertLinkRule.NotTransParamOnly)

                If Not Me.m_ManualEdit Then
                    Me.RedrawGroupLayOut(False) 'Figure the node locations for Group Layout

                    ' Each pasted group is looked up by its clipboard node ID. Its laid-out
                    ' position becomes its ExpandedLocation, which matches what CreateNewGroup
                    ' does.
                    For Each designMapNode As DranoTo.KNDesignMapNode In clipboardMap.Nodes
                        Dim ignode As KNGNode = Me.m_KNGItems.GetGNode(designMapNode.ID)
                        If TypeOf ignode Is KNGGroup Then
                            Dim gGroup As KNGGroup = CType(ignode, KNGGroup)
                            gGroup.ExpandedLocation = gGroup.Location
                        End If
                    Next
                Else
                    ' In manual edit mode the pasted selection is positioned relative to the last
                    ' mouse location instead of by automatic layout.
                    Dim objKNGView As New KNGView(Me)
                    objKNGView.LoadSelection(clipboardMap, Me.m_MouseLocation, True, nodesNewIDList)
                End If

                Me.m_Selection.SetSelection()
                Me.m_Selection.BringIntoView()
                Me.Refresh(False)
            End If
            Me.GraphEndUpdate()
        Finally
            ' The Finally block runs on every return path inside the Try, so the value of bHappy
            ' at that moment decides whether the map is marked changed.
            If bHappy Then
                Me.DesignMapChanged = True
            End If
        End Try

        Return bHappy

    End Function

End Class
