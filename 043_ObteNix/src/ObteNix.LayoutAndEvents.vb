' Manages deleting, hiding, laying out and redrawing the items of the AddFlow1 diagram inside the
' ObteNix control, and keeps the diagram in step with design map and node cache events. Remove
' gathers a confirmation message from each item, shows one dialog, and then removes nodes and
' links through m_KNGItems and AddFlow1. The list m_EnforceInVisibleBlocks holds block IDs that
' stay hidden across redraws: EnforceHiddenSelectedBlocks adds to it, UnhideBlock removes from it,
' and both ApplyEnforceHiddenBlocks and RefreshView apply it again after each node's display
' status is reset. RefreshView resizes and redraws items in a fixed order and then runs the main
' layout. The main layout adds temporary links to expanded groups and removes them once positions
' are set.
Imports DranoTo.PublicShare
Imports System.ComponentModel
Imports DranoTo
Imports Lassalle.Flow
#If SmartBoard = False Then
Imports DevComponents.DotNetBar
#End If

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl



    ''' <summary>
    ''' Returns False without deleting anything if any item is view-only, if a node or link sits in
    ''' a component whose SafeToEdit is False, or if the user cancels the dialog. Otherwise it
    ''' removes the items, marks the map changed and returns True. The messages from all items are
    ''' joined into one list, so the user confirms the whole set once.
    ''' </summary>
    Friend Function Remove(ByVal in_DeleteSet As ArrayList) As Boolean
        Dim i As Integer
        Dim msg As ArrayList
        Dim DeleteMsg As New ArrayList

        Dim DeleteSet As New ArrayList
        ' The caller's list itself is walked from here on, and the ArrayList created just above is
        ' dropped.
        DeleteSet = in_DeleteSet

        For i = 0 To DeleteSet.Count - 1
            msg = Nothing
            ' The branches are tested in order, so an item matches only the first type test it
            ' passes. A ViewOnlyGroup fails the second test and falls through to the later
            ' plain-group check, which rejects it only when OnlyForView is set and never gives it
            ' a message.
            If TypeOf (DeleteSet(i)) Is KNGCommonPractices Then
                msg = DirectCast(DeleteSet(i), KNGCommonPractices).ConfrimDeleteMsg
            ElseIf TypeOf (DeleteSet(i)) Is KNGGroup And Not TypeOf (DeleteSet(i)) Is ViewOnlyGroup Then
                msg = DirectCast(DeleteSet(i), KNGGroup).ConfrimDeleteMsg
            ElseIf TypeOf (DeleteSet(i)) Is KNGComponent Then
                msg = DirectCast(DeleteSet(i), KNGComponent).ConfrimDeleteMsg
            ElseIf TypeOf (DeleteSet(i)) Is KNGGroup Then
                If DirectCast(DeleteSet(i), KNGGroup).OnlyForView Then
                    Return False
                End If
            ElseIf TypeOf (DeleteSet(i)) Is KNGLink Then
                Dim l As KNGLink = DirectCast(DeleteSet(i), KNGLink)


                If l.OnlyForView Then
                    Return False
                End If


                If TypeOf l.Group Is KNGComponent Then
                    If DirectCast(l.Group, KNGComponent).SafeToEdit = False Then
                        Return False
                    End If
                End If

                ' A link inside a selected group is deselected and adds no message of its own.
                If l.Group IsNot Nothing AndAlso l.Group.Selected Then
                    l.Selected = False
                Else
                    msg = l.ConfrimDeleteMsg
                End If
            ElseIf TypeOf (DeleteSet(i)) Is KNGNode Then

                Dim n As KNGNode = DirectCast(DeleteSet(i), KNGNode)

                If n.OnlyForView Then
                    Return False
                End If

                If n.CanDelete = False Then
                End If

                If TypeOf n.Group Is KNGComponent Then
                    If DirectCast(n.Group, KNGComponent).SafeToEdit = False Then
                        Return False
                    End If
                End If
                ' As with links, a node whose group is selected is deselected and its own message
                ' is left out.
                If n.Group IsNot Nothing AndAlso n.Group.Selected Then
                    n.Selected = False
                Else
                    msg = n.ConfrimDeleteMsg
                End If
            End If
            ' Items that set no message are still in DeleteSet and are still handled by the
            ' removal loop below.
            If Not msg Is Nothing Then
                DeleteMsg.AddRange(msg)
            End If
        Next

        Dim ConfirmDelete As New frmConfirmDelete()
        ConfirmDelete.DeleteMsg = DeleteMsg
        ConfirmDelete.ShowDialog()
        ' Confirmed is read before Dispose so that the answer survives the form.
        Dim confirmed As Boolean = ConfirmDelete.Confirmed
        ConfirmDelete.Dispose()
        If Not confirmed Then Return False


        Me.AddFlow1.SelectedItems.Clear()

        ' Groups are KNGNodes too, so they go through RemoveGNode here. Entries that are neither
        ' nodes nor links are not removed in this loop.
        For i = 0 To DeleteSet.Count - 1
            If TypeOf (DeleteSet(i)) Is KNGNode Then
                m_KNGItems.RemoveGNode(DirectCast(DeleteSet(i), KNGNode), True)
            ElseIf TypeOf (DeleteSet(i)) Is KNGLink Then
                m_KNGItems.RemoveGLink(DirectCast(DeleteSet(i), KNGLink), False, True)
            End If
        Next
        Me.AddFlow1.DeleteSel()
        m_Selection.SelectNone()
        ' After removal the map is flagged as changed, the control is refreshed, and grouped
        ' groups are laid out again in place, because False keeps their locations.
        DesignMapChanged = True

        Me.Refresh(False)
        RedrawGroupLayOut(False)
        Return True

    End Function
    ''' <summary>
    ''' Adds the ID of each selected KNDesignMapNode to the persistent hidden list, hides those
    ''' blocks, updates the bird view and raises HiddenBlocksChange with the whole list.
    ''' ArrayList.Add does not check for duplicates, so an ID can be listed twice.
    ''' </summary>
    Friend Sub EnforceHiddenSelectedBlocks()
        If Me.m_EnforceInVisibleBlocks Is Nothing Then
            m_EnforceInVisibleBlocks = New ArrayList
        End If
        Dim obj As Object

        For Each obj In Me.m_Selection.Items
            If TypeOf obj Is KNDesignMapNode Then
                m_EnforceInVisibleBlocks.Add(DirectCast(obj, KNDesignMapNode).ID)
            End If
        Next
        ApplyEnforceHiddenBlocks()
        SetBirdView()

        RaiseEvent HiddenBlocksChange(m_EnforceInVisibleBlocks)


    End Sub

    ''' <summary>
    ''' ArrayList.Remove takes out the first entry equal to nodeId and ignores an ID that is not
    ''' listed. This method raises no HiddenBlocksChange event.
    ''' </summary>
    Public Sub UnhideBlock(nodeId As String)
        If Me.m_EnforceInVisibleBlocks IsNot Nothing Then
            Me.m_EnforceInVisibleBlocks.Remove(nodeId)
            ApplyEnforceHiddenBlocks()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until a hidden list exists. Every node first has its display status reset with
    ''' SetDisPlayStatus, and then each listed node that is still visible is hidden and made
    ''' unselectable. Groups are hidden through their own lowercase hidden member. The node pass
    ''' must finish before the link pass, because a link's visibility depends on both of its ends.
    ''' </summary>
    Private Sub ApplyEnforceHiddenBlocks()
        Dim gNode As KNGNode
        Dim glink As KNGLink


        If m_EnforceInVisibleBlocks IsNot Nothing Then
            For Each gNode In AddFlow1.Nodes
                gNode.SetDisPlayStatus()

                If Not gNode.Hidden AndAlso m_EnforceInVisibleBlocks.Contains(gNode.ID) Then

                    If TypeOf (gNode) Is KNGGroup Then
                        DirectCast(gNode, KNGGroup).hidden = True
                    Else
                        gNode.Hidden = True
                    End If
                    gNode.Selectable = False
                End If
            Next
            For Each gNode In AddFlow1.Nodes
                For Each glink In gNode.Links
                    ' A link with either end hidden is hidden as well. The remaining links are
                    ' redrawn unless their status is Hidden or RigidLink.
                    If glink.Org.Hidden OrElse glink.Dst.Hidden Then
                        glink.Hidden = True
                        glink.Selectable = False
                    Else
                        If Not glink.DisplayStatus = KNGLink.EnumDisPlayStatus.Hidden And Not glink.DisplayStatus = KNGLink.EnumDisPlayStatus.RigidLink Then
                            glink.Draw()
                        End If

                    End If
                Next
            Next
            ' Nodes hidden above may have been selected, so the selection is adjusted and applied
            ' again.
            If m_Selection IsNot Nothing Then
                m_Selection.EnsureSomethingVisible(False)
                m_Selection.SetSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the clipboard has no ObteNix.ClipObject format. When it does, the
    ''' selection is cleared before the map is built from the stored XML.
    ''' </summary>
    Private Function GetClipBoarDesignMap() As KNDesignMap
        Dim data As IDataObject = Clipboard.GetDataObject()

        If (data.GetDataPresent("ObteNix.ClipObject")) Then
            m_Selection.SetSelection(New KNDesignMapNodes, True)
            Dim cliporcded As New KNDesignMap
            Dim xml As String = CStr(data.GetData("ObteNix.ClipObject"))

            cliporcded.XML = xml


            Return cliporcded

        End If
        Return Nothing
    End Function

    Private Sub m_Selection_SelectionChange() Handles m_Selection.SelectionChange
        ' Errors from SelectionChange subscribers are skipped, so the flag reset and the bird view
        ' update still run.
        On Error Resume Next
        RaiseEvent SelectionChange(m_Selection)
        AddFlow1.SetSelChangedFlag(False)
        SetBirdView()
    End Sub


    ''' <summary>
    ''' Sets m_working while it runs. Returns True only when the Try block reaches its end. After an
    ''' exception the result stays False, but the Finally block still restores the cursor, ends the
    ''' batch update and repaints.
    ''' </summary>
    Private Function RefreshView(in_closure As KNCustomziedFilter, ByVal in_IsUpdateByFilter As Boolean) As Boolean

        m_working = True
        Try
            Me.AddFlow1.BeginUpdate()
            Dim node As KNGNode
            ' Every node except KNGOpNode that differs from the default block size is resized to
            ' it. A group only gets a new CollapseSize and takes that size only while collapsed.
            ' For example, with an 80x40 default, an expanded 300x200 group keeps 300x200 and
            ' takes 80x40 the next time it collapses.
            Dim sz As SizeF = m_Settings.DefBlock.Normal.Size
            For Each node In AddFlow1.Nodes
                If TypeOf (node) Is KNGOpNode Then Continue For
                If node.Size.Width <> sz.Width OrElse node.Size.Height <> sz.Height Then
                    If TypeOf node Is KNGGroup Then
                        DirectCast(node, KNGGroup).CollapseSize = sz
                        If DirectCast(node, KNGGroup).IsCollapseed Then
                            DirectCast(node, KNGGroup).Size = DirectCast(node, KNGGroup).CollapseSize
                        End If
                    Else
                        node.Size = sz
                    End If
                End If
            Next

            Me.Cursor = Cursors.WaitCursor

            ' In impact analysis mode without a filter update, nodes are only redrawn. A filter
            ' update rebuilds the items from m_Filter and reloads them with the current
            ' orientation.
            If (m_GraphMode = EnumGraphMode.ImpactAnalysisMode And Not in_IsUpdateByFilter) Then

                If Me.AddFlow1.Nodes.Count > 0 Then
                    For Each node In AddFlow1.Nodes
                        node.Draw()
                    Next

                End If
            ElseIf in_IsUpdateByFilter Then

                ' The root's ID is saved before the rebuild, and m_Root is then looked up again by
                ' that ID in m_KNGItems. An empty string means there was no root.
                Dim rootid As String = ""
                If Me.m_Root IsNot Nothing Then
                    rootid = m_Root.ID
                End If

                m_closure = in_closure
                Me.ReBuildViewByFilter(Me.m_Filter)
                If Me.AddFlow1.Nodes.Count > 0 Then

                    Me.LoadView(Me.m_Orientation)
                    If rootid.Length > 0 Then
                        m_Root = m_KNGItems.GetGNode(rootid)
                    End If
                    For Each flitem As Lassalle.Flow.Item In Me.AddFlow1.Nodes
                        If TypeOf flitem Is ViewOnlyGroup Then
                            DirectCast(flitem, ViewOnlyGroup).LayOut()
                        End If

                    Next
                End If

            End If


            ' Items are drawn in three passes: plain nodes, then groups, then links. Each link is
            ' reached from its origin's OutLinks and again from its destination's InLinks.
            If Me.AddFlow1.Nodes.Count > 0 Then
                For Each node In AddFlow1.Nodes
                    If TypeOf (node) Is KNGGroup Then Continue For
                    node.Draw()
                Next
                'here should draw group again, because, it need location to set up image link
                For Each node In AddFlow1.Nodes
                    If TypeOf (node) Is KNGGroup Then
                        With DirectCast(node, KNGGroup)
                            .Draw()
                            .LayOut()
                        End With
                    End If
                Next
                For Each node In AddFlow1.Nodes


                    For Each l As KNGLink In node.OutLinks
                        l.Draw()
                    Next
                    For Each l As KNGLink In node.InLinks
                        l.Draw()
                    Next

                Next

                RedrawLayout()
                m_Selection.EnsureSomethingVisible(False)
                ' This repeats the hiding logic of ApplyEnforceHiddenBlocks and also deselects
                ' what it hides. Visible links are not redrawn here.
                If m_EnforceInVisibleBlocks IsNot Nothing Then
                    For Each gNode As KNGNode In AddFlow1.Nodes
                        gNode.SetDisPlayStatus()

                        If Not gNode.Hidden AndAlso m_EnforceInVisibleBlocks.Contains(gNode.ID) Then
                            If TypeOf (gNode) Is KNGGroup Then
                                With DirectCast(gNode, KNGGroup)
                                    .Selected = False
                                    .hidden = True
                                End With

                            Else
                                gNode.Selected = False
                                gNode.Hidden = True
                            End If
                            gNode.Selectable = False
                        End If
                    Next
                    For Each gNode As KNGNode In AddFlow1.Nodes
                        For Each glink As KNGLink In gNode.Links
                            If glink.Org.Hidden OrElse glink.Dst.Hidden Then
                                glink.Selected = False
                                glink.Hidden = True
                                glink.Selectable = False
                            End If
                        Next
                    Next
                End If

            End If
            SetBirdView()
            Me.Cursor = Cursors.Default
            RefreshView = True

        Catch ex As Exception
        Finally
            Me.Cursor = Cursors.Default

            Me.AddFlow1.EndUpdate()


            Me.AddFlow1.Refresh()
        End Try
        m_working = False

    End Function


    ''' <summary>
    ''' Returns the centre of the selected node. For example, location (100,50) and size 80x40 give
    ''' (140,70). A selected link, or no selection, gives (0,0).
    ''' </summary>
    Private Function GetSelectedCentre() As PointF
        If TypeOf Me.AddFlow1.SelectedItem Is KNGNode Then
            Dim gSelecedItem As KNGNode = Me.AddFlow1.SelectedItem
            Return New PointF(gSelecedItem.Location.X + gSelecedItem.Size.Width / 2, gSelecedItem.Location.Y + gSelecedItem.Size.Height / 2)


        End If
        Return New PointF(0, 0)

    End Function

    ''' <summary>
    ''' Uses m_Root when it is set. Otherwise, only when there is no m_Document, it uses the graphic
    ''' node for the design map's current node. In both cases a node whose group IsGrouped is
    ''' replaced by that group. Returns Nothing when no candidate is found.
    ''' </summary>
    Private Function GetRoot() As KNGNode
        If Me.m_Root IsNot Nothing Then
            'its group node 
            If Me.m_Root.Group Is Nothing Then
                Return Me.m_Root
            ElseIf Me.m_Root.Group.IsGrouped Then
                Return Me.m_Root.Group
            Else
                Return Me.m_Root

            End If
        ElseIf (m_Document Is Nothing AndAlso m_designMap IsNot Nothing) AndAlso m_designMap.CurrentNode IsNot Nothing Then
            Dim gNode As KNGNode = m_KNGItems.GetGNode(Me.DesignMap.CurrentNode.ID)
            If gNode IsNot Nothing Then
                If gNode.Group Is Nothing Then
                    Return gNode
                ElseIf gNode.Group.IsGrouped Then
                    Return gNode.Group
                Else
                    Return gNode
                End If

            End If

        End If

        Return Nothing
    End Function
    Private Sub ReLayOutMainFrame(Optional autoLayout As Boolean = False)


        ' Layout is skipped in manual edit mode unless autoLayout is True.
        If Not (Me.m_ManualEdit) Or autoLayout Then
            Dim templinks As New ArrayList

            Me.m_LayOut.Nodes = SetMainLayOutCollection(templinks)
            m_LayOut.Orientation = Me.m_Orientation
            Me.m_LayOut.Root = GetRoot()
            Me.m_LayOut.Config.DefBlock = Me.m_Settings.DefBlock
            Try

                ' Layout errors are caught, so the temporary links below are still removed. Those
                ' links only shape the positions and never stay in the diagram.
                Me.m_LayOut.LayOut(False)
            Catch ex As Exception

            End Try
            For Each l As KNGLink In templinks
                l.Remove()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each group's list position and size is updated, and only expanded groups are brought to the
    ''' front.
    ''' </summary>
    Private Sub BringExpandedAllGroupToFront()
        Dim gNode As KNGNode
        Dim gGroup As KNGGroup
        For Each gNode In AddFlow1.Nodes
            If TypeOf gNode Is KNGGroup Then
                gGroup = DirectCast(gNode, KNGGroup)

                If gGroup.IsExpanded Then
                    gGroup.BringToFront()
                End If
                gGroup.UpdateListPositionAndSize()
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs only when the diagram has nodes. The selection is applied again because layout moves
    ''' nodes.
    ''' </summary>
    Private Sub RedrawLayout()

        If AddFlow1.Nodes.Count > 0 Then
            Me.ReLayOutMainFrame()
            m_Selection.SetSelection()


        End If
    End Sub

    ''' <summary>
    ''' Lays out only grouped groups. With in_ResetLocation, a group first returns to
    ''' CollapseLocation, and that point also becomes its ExpandedLocation. Each group has its own
    ''' Try, so one failing group does not stop the rest.
    ''' </summary>
    Private Sub RedrawGroupLayOut(ByVal in_ResetLocation As Boolean)
        For Each wfgraph As Object In AddFlow1.Nodes
            Try
                If (TypeOf (wfgraph) Is KNGGroup) Then
                    Dim group As KNGGroup = DirectCast(wfgraph, KNGGroup)
                    If (group.IsGrouped) Then

                        If in_ResetLocation Then
                            group.Location = group.CollapseLocation
                            group.ExpandedLocation = group.Location
                        End If
                        group.LayOut(Me.m_Orientation)

                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' True when a non-rigid, non-hidden link of in_Node leads, through GetLinkedNode, to in_node2.
    ''' </summary>
    Private Function IsLinked(in_Node As KNGNode, in_node2 As KNGNode) As Boolean
        For Each l As KNGLink In in_Node.Links
            If (Not l.Rigid And Not l.Hidden) AndAlso in_Node.GetLinkedNode(l) Is in_node2 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds the node list handed to the layout and adds to in_ExtraLinks the temporary links the
    ''' caller must remove. First pass: for a non-rigid link with no Group where exactly one end has
    ''' a VisibleGroup and that group is expanded, a link is created from the outside end to the
    ''' group unless IsLinked already finds one. For example, A→B with B in expanded group G and no
    ''' A–G link adds A→G.
    ''' </summary>
    Private Function SetMainLayOutCollection(ByRef in_ExtraLinks As ArrayList) As ArrayList
        Dim res As New ArrayList
        Dim gNode As KNGNode
        Dim tempLinks As ArrayList
        Dim newGLiUG As KNGLink
        Dim TempLinksNotInCompoent As New ArrayList
        For Each gNode In AddFlow1.Nodes
            ' The links are copied first so that links created below do not change the collection
            ' being enumerated.
            TempLinksNotInCompoent.Clear()
            For Each l As KNGLink In gNode.Links

                If (Not l.Rigid) AndAlso l.Group Is Nothing Then
                    TempLinksNotInCompoent.Add(l)

                End If

            Next
            For Each l As KNGLink In TempLinksNotInCompoent

                If l.Org.VisibleGroup Is Nothing AndAlso Not l.Dst.VisibleGroup Is Nothing Then
                    If l.Dst.Group.IsExpanded Then

                        If IsLinked(l.Org, l.Dst.Group) = False Then
                            newGLiUG = m_KNGItems.AddNewGLink(l.Org, l.Dst.Group)
                            newGLiUG.Hidden = False
                            in_ExtraLinks.Add(newGLiUG)
                        End If

                    End If
                ElseIf l.Dst.VisibleGroup Is Nothing AndAlso Not l.Org.VisibleGroup Is Nothing Then
                    If l.Org.Group.IsExpanded Then
                        If IsLinked(l.Org.Group, l.Dst) = False Then
                            newGLiUG = m_KNGItems.AddNewGLink(l.Org.Group, l.Dst)
                            newGLiUG.Hidden = False
                            in_ExtraLinks.Add(newGLiUG)
                        End If
                    End If
                End If


            Next

        Next

        ' Second pass: each node with IsInLayOut has its LytInfo.GLinks refilled from its links
        ' that are also IsInLayOut, so temporary links made in the first pass can be included.
        For Each gNode In AddFlow1.Nodes

            If gNode.IsInLayOut Then
                tempLinks = gNode.LytInfo.GLinks
                tempLinks.Clear()

                For Each l As KNGLink In gNode.Links

                    If l.IsInLayOut Then
                        tempLinks.Add(l)
                    End If
                Next
                res.Add(gNode)
            End If

        Next

        Return res

    End Function
    Public Sub InvalidateAll()
        For Each Node As KNGNode In AddFlow1.Nodes
            Node.Refresh()
        Next
    End Sub
    Private Sub InitializeDranoToSystem()
        ' The shared DranoTo globals are created only once, by the first control that starts
        ' up. Later instances reuse them.
        If g_system Is Nothing Then
            g_system = New DranoTo.KNSystem
            g_nodeTypes = g_system.GetNodeTypes
            g_linkTypes = g_system.GetLinkTypes
            g_nodeCache = g_system.GetNodeCache
            g_statuses = g_system.GetStatuses
            g_projects = g_system.GetProjects
            g_Users = New KNUsers
        End If
        ' Settings are created here only when missing, and InitializeObteNixSystem replaces them
        ' anyway.
        If m_Settings Is Nothing Then
            Me.m_Settings = New KNSettings
        End If
        CompactMode = Me.m_CompactMode

        ' The instance shares the global node cache, which is why m_NodeCache_NodeUpdated fires
        ' for updates made anywhere through that cache.
        Me.m_NodeCache = g_nodeCache
        m_LayOut = New KNGLayOut
    End Sub

    Private Sub DisplayMessage(ByVal in_msgID As Long)


    End Sub
    Private Sub ClearMessage()

    End Sub

    Private Sub InitializeObteNixSystem()
        ' The screen DPI is read from a 1x1 bitmap's Graphics and stored in the shared g_DpiX and
        ' g_DpiY.
        Dim bm As New Bitmap(1, 1)
        Dim g As Graphics
        g = Graphics.FromImage(bm)
        g_DpiX = CInt(g.DpiX)
        g_DpiY = CInt(g.DpiY)
        g.Dispose()
        bm.Dispose()

        ' The settings are replaced here even if InitializeDranoToSystem already created them.
        Me.m_Settings = New KNSettings


        AddFlow1.DefNodeProp.Shape.Style = CType(31, Lassalle.Flow.ShapeStyle)

        Me.AddFlow1.DefNodeProp.Font = GetDefaultNodeFont()
        Me.AddFlow1.DefLinkProp.Font = GetDefaultLinkFont()


        ' The original background color is kept in m_DefBackColor.
        m_DefBackColor = AddFlow1.BackColor

        CreateNewList()

        Hidelisttable()

    End Sub


    Private Sub MnuObteNixContext_Popup(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuObteNixContext.Opening

        On Error Resume Next
        ' The mouse position is converted to diagram coordinates and stored before the early
        ' exits, so m_MouseLocation is set even when no menu content is prepared.
        Dim p1 As Point = Me.AddFlow1.PointToClient(Control.MousePosition)

        Me.m_MouseLocation = AddFlow1.PointFToAddFlow(New PointF(p1.X, p1.Y))
        If m_Selection Is Nothing Then
            Exit Sub
        End If
        If m_designMap Is Nothing Then
            Exit Sub
        End If
        ' A right-clicked item is selected when only a single node is selected or when it is a
        ' group, and the selection then centres on it. A click on empty space calls
        ' SetSelection(True).
        If Me.AddFlow1.PointedItem IsNot Nothing Then
            If m_Selection.IsOnlySingleNodeSelected Then
                Me.AddFlow1.PointedItem.Selected = True

            End If

            If TypeOf Me.AddFlow1.PointedItem Is KNGNode Then
                If TypeOf Me.AddFlow1.PointedItem Is KNGGroup Then
                    Me.AddFlow1.PointedItem.Selected = True
                End If
            End If
            SelectionAnalysis()
            m_Selection.SetSelection(Me.AddFlow1.PointedItem, False, True)
        Else
            m_Selection.SetSelection(True)
        End If
        ' The menu is rebuilt from m_MenuItems for the current selection, or emptied when there
        ' are no menu items.
        If Not m_MenuItems Is Nothing Then
            m_MenuItems.SetupPopupMenu(mnuObteNixContext, m_Selection)
        Else
            mnuObteNixContext.Items.Clear()
        End If


        ' When UseLinkerMenuForBlocks is set, a block whose KNNode carries a legacy object gets
        ' extra entries from the application linker registered for that object's type.
        If UseLinkerMenuForBlocks Then
            Dim obj As Object = Me.m_Selection.CurrentObject
            If TypeOf obj Is KNGNode Then
                Dim klg As KNGNode = obj

                Dim nod As KNNode = obj.KNNode

                If nod IsNot Nothing Then
                    Dim IObj As KNLegacyObject = nod.LegacyObject

                    If IObj IsNot Nothing Then
                        Dim lnker As ApplicationLinker = g_system.GetApplicationLinkers().GetApplicationLinker(IObj.LegacyObjectType)
                        If lnker IsNot Nothing Then

                            lnker.ExtendMenu(IObj, mnuObteNixContext)
                        End If
                    End If
                End If
            End If

        End If

        ' Cancel is reset before BeforeContextMenuShown is raised with the same args, so a
        ' subscriber can still cancel the menu.
        e.Cancel = False

        RaiseEvent BeforeContextMenuShown(mnuObteNixContext, m_Selection, e)


    End Sub

    Private Sub m_designMap_ChangePropagateStart() Handles m_designMap.ChangePropagateStart
        ' Records the start time in ticks and sets the in-progress flag, which ChangePropagateEnd
        ' clears.
        ltm = Now.Ticks
        m_ProgageStarted = True
    End Sub
    ''' <summary>
    ''' Finds the node by a linear scan of IDs. In OwnerDraw mode the node is only refreshed.
    ''' Otherwise its KN data is reloaded, it is fully redrawn, the selection is applied again if it
    ''' is selected, and the map is marked changed.
    ''' </summary>
    Private Sub m_designMap_AppearanceChanged(ByVal in_nodeID As String) Handles m_designMap.AppearanceChanged
        On Error Resume Next
        Dim n As KNGNode
        Dim gNode As KNGNode
        For Each n In AddFlow1.Nodes
            If n.ID = in_nodeID Then
                gNode = n
                Exit For
            End If
        Next
        If gNode IsNot Nothing Then

            If Not OwnerDraw Then
                gNode.RefreshKNnode()
                gNode.DrawAll()
                If gNode.Selected Then
                    m_Selection.SetSelection()
                End If
                m_DesignMapChanged = True
            Else


                gNode.Refresh()
            End If
        End If

    End Sub

    Private Sub m_designMap_ChangePropagateEnd(ByVal in_changedNodeIDs As System.Collections.ArrayList) Handles m_designMap.ChangePropagateEnd
        On Error Resume Next
        m_ProgageStarted = False
        Dim nodeID As String
        ' Each changed ID goes through the RevisionUpdated handler, followed by a single repaint
        ' of the whole diagram.
        For Each nodeID In in_changedNodeIDs
            m_designMap_RevisionUpdated(nodeID)
        Next
        Me.AddFlow1.Refresh()
        m_DesignMapChanged = True
    End Sub
    Private Sub m_designMap_RevisionUpdated(ByVal in_nodeID As String) Handles m_designMap.RevisionUpdated
        On Error Resume Next

        Dim gNode As KNGNode = m_KNGItems.GetGNode(in_nodeID)
        If gNode IsNot Nothing Then
            m_DesignMapChanged = True
            gNode.RefreshKNnode()
            gNode.DrawAll()
            If gNode.Selected Then
                m_Selection.SetSelection()
            End If
            ' For a node inside a component, the matching node in the component's own design map
            ' is updated too. beingEdit is True during that update, which makes
            ' m_NodeCache_NodeUpdated skip collapsing this component.
            If TypeOf (gNode.Group) Is KNGComponent Then

                On Error Resume Next
                Dim gcomp As KNGComponent = gNode.Group
                Dim n2 As KNDesignMapNode = gcomp.Component.GetDesignMap.Nodes.Item(gNode.ID)
                If n2 IsNot Nothing Then

                    gcomp.beingEdit = True
                    gcomp.Component.UpdateNode(n2)
                    gcomp.beingEdit = False
                End If


            End If
        End If


    End Sub

    Private Sub m_NodeCache_NodeUpdated(ByVal in_nodeID As String) Handles m_NodeCache.NodeUpdated
        On Error Resume Next

        If (Me.m_KNGItems Is Nothing) Then
            Return
        End If
        ' If the node is in the current design map: in view-only mode its revision is set to
        ' CurrentRevision without a redraw, and otherwise it is redrawn and an out-of-date
        ' component not being edited is collapsed. If it is not in the map, its revision is moved
        ' to LatestRevision and it is redrawn.
        Dim gNode As KNGNode = m_KNGItems.GetGNode(in_nodeID)
        If gNode IsNot Nothing Then
            gNode.RefreshKNnode()
            If m_designMap.Nodes.Item(in_nodeID) IsNot Nothing Then
                If m_GraphMode = EnumGraphMode.ViewOnlyMode Then
                    gNode.DesignMapNode.Revision = gNode.KNNode.CurrentRevision
                Else
                    gNode.DrawAll()
                    If TypeOf gNode Is KNGComponent Then
                        Dim c As KNGComponent = gNode
                        If Not c.beingEdit And Not c.UptoDate Then
                            c.Collapse()

                            Me.Refresh(False)
                        End If
                    End If

                    m_DesignMapChanged = True
                End If
            Else
                gNode.DesignMapNode.Revision = gNode.KNNode.LatestRevision
                gNode.DrawAll()
                m_DesignMapChanged = True
            End If
            If gNode.Selected Then
                m_Selection.SetSelection()
            End If
        End If


    End Sub

End Class
