' Turns events from the AddFlow1 diagram into selection changes, zoom and pan gestures, node text
' edits, position updates and this control's own events. The handlers share member state across
' calls. KeyDown and KeyUp keep m_ControlOn in step with the Ctrl key. MouseDown records points
' and the m_onPan, m_onZoomWindow and m_mouseMoved flags, which MouseMove and MouseUp later read
' to finish a pan or zoom-window drag. A node click branches on m_GraphMode, so a pending linker
' or status mode is used up by a node click and then returns to design mode. A bird view mirrors
' the graph in a second diagram, using a frame node over a snapshot image.
Imports DranoTo
Imports DranoTo.PublicShare
Imports Lassalle.Flow
Partial Public Class ObteNix
    Inherits UserControl

    ''' <summary>
    ''' Handles a click in three ways: on empty space it clears the selection, on a KNGOpNode it
    ''' toggles expand or collapse and rebuilds the view, and on any other node it shows the
    ''' property page and runs the action for the current graph mode.
    ''' </summary>
    Private Sub AddFlow1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddFlow1.Click
        ' The selection is cleared only when Ctrl is not held, so a Ctrl-click on blank space
        ' keeps a multi-selection.
        If AddFlow1.PointedItem Is Nothing Then
            If Not m_Selection Is Nothing Then
                If Not m_ControlOn Then
                    m_Selection.SelectNone()
                End If
            End If
        ElseIf TypeOf AddFlow1.PointedItem Is KNGNode Then
            ' Any exception from the node branch is swallowed here; the Catch puts the background
            ' and cursor back if a linker operation was in progress.
            Try
                If TypeOf AddFlow1.PointedItem Is KNGOpNode Then
                    Dim op As KNGOpNode = AddFlow1.PointedItem
                    DisplayMessage(60001)
                    Dim nodeID As String = op.DesignMapNode.ID
                    ' The hidden-block list is cloned and emptied so the rebuild runs with no
                    ' enforced hidden blocks; the saved list is then restored, announced and
                    ' applied again.
                    Dim savedBlocks As ArrayList = m_EnforceInVisibleBlocks.Clone
                    m_EnforceInVisibleBlocks.Clear()
                    op.DesignMapNode.Extended = Not op.DesignMapNode.Extended
                    BuildExPandCollapseView()
                    m_EnforceInVisibleBlocks = savedBlocks
                    ' m_isSettingGroupsTree is True only while HiddenBlocksChange is being raised.
                    m_isSettingGroupsTree = True
                    RaiseEvent HiddenBlocksChange(m_EnforceInVisibleBlocks)
                    m_isSettingGroupsTree = False
                    If m_EnforceInVisibleBlocks.Count > 0 Then
                        ApplyEnforceHiddenBlocks()
                    End If
                    ClearMessage()
                    ' The node to select is found again by the ID saved before the rebuild, rather
                    ' than by reusing op.
                    Dim nodeForSelect As KNGNode = m_KNGItems.GetGNode(nodeID)
                    m_Selection.SetSelection(nodeForSelect)
                    If TypeOf nodeForSelect Is KNGGroup Then
                        Dim grp As KNGGroup = nodeForSelect
                        If Not grp.IsInView Then
                            grp.BringIntoView()
                        End If
                    Else
                        If Not nodeForSelect.IsInView Then
                            nodeForSelect.BringIntoView()
                        End If
                    End If
                Else
                    Dim knn As KNGNode = AddFlow1.PointedItem
                    ' Auxiliary nodes get no property page, no mode handling and no selection, but
                    ' ClickNode is still raised for them at the end.
                    If Not knn.IsAuxNode Then
                        DisplayPropertyPage(knn, False)
                        ' For a node that is not up to date, the handler stops right after showing
                        ' the property page, so no mode action runs and ClickNode is not raised.
                        If Not knn.UptoDate Then
                            Exit Sub
                        End If
                        Select Case m_GraphMode
                            Case EnumGraphMode.WaitForApplicationLinkerMode
                                ' A group, or a node that refuses m_AppLinker, gets a message and
                                ' the handler exits before the mode is reset, so linker mode stays
                                ' active for another click.
                                If TypeOf knn Is KNGGroup Or Not knn.CanAcceptLinker(m_AppLinker) Then
                                    KNMsgBox(20124)
                                    Exit Sub
                                End If
                                Me.Cursor = Cursors.WaitCursor
                                DisplayMessage(20120)
                                ' The property page is blanked first. If LoadFromApp fails, the
                                ' node is selected and scrolled into view. If it succeeds, the
                                ' page is cleared and shown again for the node, and the map is
                                ' flagged as changed.
                                If Not m_AppLinker Is Nothing Then
                                    RaiseEvent ShowPropertyPage(Nothing, False, False)
                                    m_AppLinker.SetProject(m_designMap.Project)
                                    If Not knn.LoadFromApp(m_AppLinker) Then
                                        m_Selection.SetSelection(knn)
                                        m_Selection.BringIntoView()
                                    Else
                                        RaiseEvent ShowPropertyPage(Nothing, False, False)
                                        RaiseEvent ShowPropertyPage(knn.DesignMapNode, False, False)
                                        DesignMapChanged = True
                                    End If
                                End If
                                ' The graph returns to design mode whether loading succeeded,
                                ' failed or m_AppLinker was Nothing.
                                GraphMode = EnumGraphMode.DesignMode
                                AddFlow1.BackColor = m_DefBackColor
                                ClearMessage()
                                Me.Cursor = Cursors.Default
                                Focus()
                            Case EnumGraphMode.WaitForSetStatus
                                ' The status is applied only if the node's type allows that status
                                ' ID. With no m_Status, nothing is applied, and in every case the
                                ' mode then goes back to design mode.
                                If Not m_Status Is Nothing Then
                                    If knn.KNNode.NodeType.IsStatusAllowed(m_Status.ID) Then
                                        knn.DesignMapNode.SetStaus(m_Status)

                                        RaiseEvent ShowPropertyPage(Nothing, False, False)
                                        RaiseEvent ShowPropertyPage(knn.DesignMapNode, False, False)
                                    Else
                                        KNMsgBox(20101)
                                    End If
                                End If
                                GraphMode = EnumGraphMode.DesignMode
                            Case Else
                                ' In normal modes the node is selected, passing Not m_ControlOn so
                                ' the call can tell a plain click from a Ctrl-click.
                                m_Selection.SetSelection(knn, Not m_ControlOn, False)
                        End Select

                    End If
                    RaiseEvent ClickNode(knn.DesignMapNode)
                End If
            Catch ex As Exception
                If m_GraphMode = EnumGraphMode.WaitForApplicationLinkerMode Then
                    GraphMode = EnumGraphMode.DesignMode
                    AddFlow1.BackColor = m_DefBackColor
                End If
                ClearMessage()
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends focus to the inner AddFlow1 diagram, whose key events this class handles.
    ''' </summary>
    Public Overloads Function Focus() As Boolean
        Return AddFlow1.Focus()
    End Function
    ''' <summary>
    ''' Handles both KeyDown and CommandKeyDown. Because of On Error Resume Next, a failure inside
    ''' KeyProcess still lets m_ControlOn be set.
    ''' </summary>
    Private Sub AddFlow1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles AddFlow1.KeyDown, AddFlow1.CommandKeyDown
        On Error Resume Next
        KeyProcess(e)
        If e.KeyCode = Keys.ControlKey Then
            m_ControlOn = True
        End If
    End Sub
    Private Sub AddFlow1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AddFlow1.MouseDown
        ' Both the press point and the current point start at the press location, so the first pan
        ' delta in MouseMove is measured from here.
        m_ptMouseDown = e.Location
        m_ptMouseNow = m_ptMouseDown
        ' A middle press starts panning with the pan cursor. If the mouse has not moved, panning
        ' stays on; a second middle press then sets m_mouseMoved so that its MouseUp ends the pan.
        If e.Button = MouseButtons.Middle Then
            If m_onPan Then
                m_mouseMoved = True
            Else
                m_onPan = True
                m_mouseMoved = False
                m_ptFirstDown = m_ptMouseDown
                SetNewCursor(m_s_panCursor)
            End If
        ElseIf e.Button = MouseButtons.Left Then
            Select Case m_SelectMode
                Case EnumSelectMode.SelectZoomIn
                    ' The X zoom is captured before zooming so AfterZoomView can report the old
                    ' and new ratios.
                    Dim beforeRatio As Single = AddFlow1.Zoom.X
                    MicrostationZoomIn(e.Location)
                    RaiseEvent AfterZoomView(Me, beforeRatio, AddFlow1.Zoom.X)
                Case EnumSelectMode.SelectZoomOut
                    Dim beforeRatio As Single = AddFlow1.Zoom.X
                    ' Zooming out divides by m_s_zoomRatio around the click point; for example, a
                    ' ratio of 2 gives a factor of 0.5.
                    Zoom(1 / m_s_zoomRatio, e.Location)
                    RaiseEvent AfterZoomView(Me, beforeRatio, AddFlow1.Zoom.X)
                Case EnumSelectMode.SelectZoomWindow
                    ' This amounts to "not manual edit, or nothing selected". In manual edit, a
                    ' left press while items are selected therefore never starts a zoom window.
                    If Not ManualEdit Or (ManualEdit And DirectCast(sender, Lassalle.Flow.AddFlow).SelectedItems.Count = 0) Then
                        ' This uses the same pattern as panning: the first press arms the window,
                        ' and a repeat press marks movement so MouseUp will apply it.
                        If m_onZoomWindow Then
                            m_mouseMoved = True

                        Else
                            m_onZoomWindow = True
                            m_mouseMoved = False
                            m_ptFirstDown = m_ptMouseDown
                        End If
                    End If
            End Select
        End If

        RaiseEvent ObteNixMouseDown(sender, e)
    End Sub
    ''' <summary>
    ''' Keeps a group and its own members from being selected together. Picking a group deselects
    ''' its children, and picking a node or link deselects its group. The group is then brought to
    ''' the front, followed by the item, so the item is drawn above its group.
    ''' </summary>
    Private Sub SelectionAnalysis()
        If TypeOf AddFlow1.PointedItem Is KNGNode Then
            If TypeOf AddFlow1.PointedItem Is KNGGroup Then
                Dim g As KNGGroup = AddFlow1.PointedItem
                For Each nn As Item In g.Children
                    nn.Selected = False
                Next
                ' The rest of the selection is cleared only when the group was not already
                ' selected, so clicking a selected group keeps the other selected items.
                If Not g.Selected Then
                    AddFlow1.SelectedItems.Clear()
                    g.Selected = True
                End If
                If Not g.IsInView Then
                    g.BringIntoView()
                End If
                g.BringToFront()
            Else
                Dim n As KNGNode = AddFlow1.PointedItem
                If Not (n.Group Is Nothing) Then n.Group.Selected = False
                If Not n.Selected Then
                    AddFlow1.SelectedItems.Clear()
                    n.Selected = True
                End If
                If Not (n.Group Is Nothing) Then
                    n.Group.BringToFront()
                End If
                n.BringToFront()

            End If
        ElseIf TypeOf AddFlow1.PointedItem Is KNGLink Then
            Dim L As KNGLink = AddFlow1.PointedItem
            If Not (L.Group Is Nothing) Then L.Group.Selected = False
            L.Selected = True
            If Not (L.Group Is Nothing) Then
                L.Group.BringToFront()
            End If
            L.BringToFront()
        End If
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets RatedZoomView run even if resyncing m_Selection fails.
    ''' </summary>
    Private Sub AddFlow1_AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.AfterSelect
        On Error Resume Next
        m_Selection.SetSelection()
        RatedZoomView()
    End Sub
    ''' <summary>
    ''' Gives zoom rates by a breadth-first walk out from the selected node. The selected node gets
    ''' 1, and each hop doubles the rate up to 8. For example, its neighbours get 2, theirs 4, and
    ''' everything further away 8. Nodes the walk never reaches also get 8.
    ''' </summary>
    Private Sub RatedZoomView()
        If m_ViewRatedZoom Then
            If TypeOf AddFlow1.SelectedItem Is KNGNode Then
                Dim selNode As KNGNode = AddFlow1.SelectedItem
                Dim zoomInList As ArrayList = New ArrayList
                Dim searchIndex As Integer = 0
                ' -1 marks a node or outgoing link as not yet visited.
                For Each nd As KNGNode In AddFlow1.Nodes
                    nd.ZoomRate = -1
                    For Each L As KNGLink In nd.OutLinks
                        L.zoomRate = -1
                    Next
                Next
                selNode.ZoomRate = 1
                zoomInList.Add(selNode)
                ' zoomInList grows while it is walked by index, so it works as a queue. A node is
                ' queued only once, because only nodes still at -1 are added, and they get a rate
                ' at once.
                While searchIndex < zoomInList.Count
                    sortZoomView(zoomInList, searchIndex)
                    searchIndex += 1
                End While
                For Each nd As KNGNode In AddFlow1.Nodes
                    If nd.ZoomRate = -1 Then
                        nd.ZoomRate = 8
                    End If
                    nd.Draw()
                    For Each L As KNGLink In nd.OutLinks
                        ' Links the walk never assigned, such as hidden links or links between
                        ' unreached nodes, take the selected node's rate, which is 1.
                        If L.zoomRate = -1 Then L.zoomRate = selNode.ZoomRate
                        L.Draw()
                    Next
                Next
                RedrawLayout()
                If Not selNode.VisibleGroup Is Nothing Then
                    Dim gp As KNGGroup = selNode.VisibleGroup
                    If gp.IsExpanded Then gp.Expand()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expands one queued node: each linked node still at -1 gets double this node's rate, or 8
    ''' once this node's rate is 4 or more, and is queued. Hidden links are skipped, so the walk
    ''' does not cross them.
    ''' </summary>
    Private Sub sortZoomView(ByVal in_list As ArrayList, ByVal in_index As Integer)
        Dim nd As KNGNode = in_list(in_index)
        Dim tempNode As KNGNode
        Dim L As KNGLink
        For Each L In nd.Links
            If Not L.Hidden Then
                tempNode = nd.GetLinkedNode(L)
                If tempNode.ZoomRate = -1 Then
                    If nd.zoomRate < 4 Then
                        tempNode.zoomRate = nd.zoomRate * 2
                    Else
                        tempNode.zoomRate = 8
                    End If
                    in_list.Add(tempNode)
                End If
                ' A link takes the rate of the node it was first reached from.
                If L.zoomRate = -1 Then L.zoomRate = nd.zoomRate
            End If
        Next
    End Sub
    ''' <summary>
    ''' Commits an in-place text edit. The text is trimmed. Text over 255 characters is rejected:
    ''' the node is redrawn and the edit cancelled. Otherwise the new text is put on a clone of
    ''' KNNode and passed to DesignMapNode.Update inside a GraphBeginUpdate and GraphEndUpdate pair,
    ''' and then the map is saved.
    ''' </summary>
    Private Sub AddFlow1_AfterEdit(ByVal sender As Object, ByVal e As Lassalle.Flow.AfterEditEventArgs) Handles AddFlow1.AfterEdit
        'save knNode text
        On Error Resume Next
        Dim g As KNGNode = e.Node
        Dim nd As DranoTo.KNNode
        Dim newText As String = Trim(e.Text)
        If Len(newText) > 255 Then
            KNMsgBox(20021)
            g.Draw()
            e.Cancel.Cancel = True
            Exit Sub
        End If
        ' The edit goes through a clone and DesignMapNode.Update rather than changing g.KNNode in
        ' place.
        nd = g.KNNode.Clone
        nd.ShortText = newText
        GraphBeginUpdate()
        g.DesignMapNode.Update(nd, True)
        m_Selection.SetSelection(True)
        GraphEndUpdate()
        ResetCursor()
        Save()
    End Sub
    Private Sub AddFlow1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AddFlow1.MouseUp
        On Error Resume Next
        m_ptMouseNow = e.Location
        If e.Button = MouseButtons.Middle Then
            If m_onPan And m_mouseMoved Then
                ResetCursor()
                m_onPan = False
            End If
        ElseIf e.Button = MouseButtons.Left Then
            ' When the diagram reports a changed selection and the item under the pointer ended up
            ' selected, SelectionAnalysis first settles the group and child selection; then
            ' m_Selection is resynced.
            If AddFlow1.IsSelChanged Then
                If Not AddFlow1.PointedItem Is Nothing Then
                    If AddFlow1.PointedItem.Selected Then
                        SelectionAnalysis()
                    End If
                End If
                m_Selection.SetSelection()
            End If
            If SelectMode = EnumSelectMode.SelectZoomWindow Then
                ' The window zoom is applied only if a drag was armed and the mouse moved. It uses
                ' the rectangle from the first press point to the release point.
                If m_onZoomWindow And m_mouseMoved Then
                    Dim beforeRatio As Single = AddFlow1.Zoom.X
                    Zoom(m_ptFirstDown, m_ptMouseNow)
                    RaiseEvent AfterZoomView(Me, beforeRatio, AddFlow1.Zoom.X)
                    m_onZoomWindow = False

                End If

            End If
        End If
        RaiseEvent ObteNixMouseUp(sender, e)
    End Sub
    ''' <summary>
    ''' Editing is allowed only in design mode, and never for an expanded group. A plain node must
    ''' be owned and not out of date. In design mode, the node is redrawn and its editor text is
    ''' seeded with ShortText, even when the edit is then cancelled.
    ''' </summary>
    Private Sub AddFlow1_BeforeEdit(ByVal sender As Object, ByVal e As Lassalle.Flow.BeforeEditEventArgs) Handles AddFlow1.BeforeEdit
        Dim cancel As Boolean = False
        Dim knn As KNGNode = e.Node
        If m_GraphMode = EnumGraphMode.DesignMode Then
            If knn.IsGroup Then
                If DirectCast(knn, KNGGroup).IsExpanded Then
                    cancel = True
                End If
            Else
                If Not knn.BeenOwned Then
                    cancel = True
                ElseIf knn.DesignMapNode.IsOutOfDate Then
                    cancel = True
                End If
            End If
            knn.Draw()
            If Not knn.KNNode Is Nothing Then
                If Not knn.KNNode.ShortText Is Nothing Then
                    knn.Text = knn.KNNode.ShortText
                End If
            End If
        Else
            cancel = True
        End If
        e.Cancel.Cancel = cancel
    End Sub
    ''' <summary>
    ''' Ignores anything but nodes. A node that is not up to date goes through ConfirmUpdate first.
    ''' DblClick is then raised, and the property page is cleared and reopened for the node.
    ''' </summary>
    Private Sub AddFlow1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.DoubleClick
        On Error Resume Next
        If AddFlow1.PointedItem Is Nothing Then
            Exit Sub
        Else
            If Not TypeOf AddFlow1.PointedItem Is KNGNode Then Exit Sub
        End If
        Dim n As KNGNode = AddFlow1.PointedItem
        If Not n.UptoDate Then
            ConfirmUpdate(n)
        End If
        RaiseEvent DblClick(n.DesignMapNode)
        DisplayPropertyPage(Nothing, True)
        DisplayPropertyPage(n, True)
    End Sub
    ''' <summary>
    ''' Moved groups and nodes first realign their list overlays. In free-style mode, the ID and
    ''' location of each moved item are collected and sent in AfterNodesMove. Otherwise, a moved
    ''' group's location is saved as its expanded location, and also as its collapsed location in
    ''' manual edit.
    ''' </summary>
    Private Sub AddFlow1_AfterMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.AfterMove
        On Error Resume Next
        Dim v As Item
        Dim g As KNGGroup
        For Each v In AddFlow1.SelectedItems
            If TypeOf v Is KNGGroup Then
                DirectCast(v, KNGGroup).UpdateListPositionAndSize()
            ElseIf TypeOf v Is KNGNode Then
                DirectCast(v, KNGNode).UpdateListPositionAndSize()
            End If
        Next
        If m_IsFreeStyle Then
            Dim nodeLocations As ArrayList = New ArrayList
            Dim nodeLocation As KNViewNodeInfo
            For Each v In AddFlow1.SelectedItems
                nodeLocation = New KNViewNodeInfo
                ' The ID starts empty, so selected items that are neither groups nor nodes, such
                ' as links, are left out of the list.
                nodeLocation.ID = ""
                If TypeOf v Is KNGGroup Then
                    nodeLocation.ID = DirectCast(v, KNGGroup).ID
                    nodeLocation.Location = DirectCast(v, KNGGroup).Location
                ElseIf TypeOf v Is KNGNode Then
                    nodeLocation.ID = DirectCast(v, KNGNode).ID
                    nodeLocation.Location = DirectCast(v, KNGNode).Location
                    ' The stored bend points of every link on a moved node are cleared.
                    For Each L As Lassalle.Flow.Link In CType(v, Lassalle.Flow.Node).Links
                        L.Points.Clear()
                    Next
                End If
                If nodeLocation.ID <> "" Then nodeLocations.Add(nodeLocation)
            Next
            RaiseEvent AfterNodesMove(nodeLocations)
        Else
            If TypeOf AddFlow1.PointedItem Is KNGGroup Then
                g = AddFlow1.PointedItem
                g.ExpandedLocation = g.Location
                If m_ManualEdit Then g.CollapseLocation = g.Location
            End If
            If TypeOf AddFlow1.SelectedItem Is KNGGroup Then
                g = AddFlow1.SelectedItem
                g.ExpandedLocation = g.Location
                If m_ManualEdit Then g.CollapseLocation = g.Location
            End If
        End If
        ' Every move marks the design map as changed and rebuilds the bird view.
        _setDesignMapChanged(True, False)
        SetBirdView()
    End Sub
    Private Sub AddFlow1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles AddFlow1.Scroll
        On Error Resume Next
        AdjustBirdViewFrameLocation()
    End Sub
    ''' <summary>
    ''' The frame is the visible area in graph units, which is the control size divided by the zoom.
    ''' For example, an 800-pixel width at zoom 2 gives a frame 400 wide.
    ''' </summary>
    Private Sub AdjustBirdViewFrameSize()
        If m_ShowBirdView Then
            m_birdViewFrame.Size = New SizeF(AddFlow1.Width / AddFlow1.Zoom.X, AddFlow1.Height / AddFlow1.Zoom.Y)
        End If
    End Sub
    ''' <summary>
    ''' Scroll offsets are turned into graph units the same way; for example, a scroll of 600 at
    ''' zoom 1.5 places the frame at 400.
    ''' </summary>
    Private Sub AdjustBirdViewFrameLocation()
        If m_ShowBirdView Then
            m_birdViewFrame.Location = New PointF(AddFlow1.ScrollPosition.X / AddFlow1.Zoom.X, AddFlow1.ScrollPosition.Y / AddFlow1.Zoom.Y)
        End If
    End Sub

    ''' <summary>
    ''' The list table is hidden before the resized item recomputes its list overlay. A resized
    ''' plain node is marked UserResized. Errors are swallowed, so UpdateBirdView always runs.
    ''' </summary>
    Private Sub AddFlow1_AfterResize(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.AfterResize
        If Not AddFlow1.SelectedItem Is Nothing Then
            Try
                Hidelisttable()
                If TypeOf AddFlow1.SelectedItem Is KNGGroup Then
                    DirectCast(AddFlow1.SelectedItem, KNGGroup).UpdateListPositionAndSize()
                ElseIf TypeOf AddFlow1.SelectedItem Is KNGNode Then
                    Dim n As KNGNode = AddFlow1.SelectedItem
                    n.UserResized = True
                    n.UpdateListPositionAndSize()
                End If
            Catch ex As Exception
            End Try
        End If
        UpdateBirdView()
    End Sub
    ''' <summary>
    ''' While panning, the view is shifted by the distance from the previous pointer point to the
    ''' current one. m_ptMouseNow is updated at the end, so the next move measures from here. In
    ''' zoom modes, each move refreshes the diagram.
    ''' </summary>
    Private Sub AddFlow1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AddFlow1.MouseMove
        On Error Resume Next
        Static lasttime As Long = Now.Ticks
        If m_onPan Then
            SetPanPosition(m_ptMouseNow, e.Location)
            m_mouseMoved = True
        Else
            Select Case m_SelectMode
                Case EnumSelectMode.SelectZoomIn
                    m_onZoom = True
                    AddFlow1.Refresh()
                Case EnumSelectMode.SelectZoomOut
                    m_onZoom = True
                    AddFlow1.Refresh()
                Case EnumSelectMode.SelectZoomWindow
                    m_mouseMoved = True
                    AddFlow1.Refresh()
            End Select
        End If
        m_ptMouseNow = e.Location
        ' ObteNixMouseMove is not raised while m_working is set.
        If m_working Then
            lasttime = Now.Ticks
        Else
            RaiseEvent ObteNixMouseMove(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' A wheel delta of zero or more zooms in by m_s_zoomRatio, and a negative delta zooms out,
    ''' both centred on the cursor.
    ''' </summary>
    Private Sub AddFlow1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AddFlow1.MouseWheel
        On Error Resume Next
        If e.Delta >= 0 Then
            Zoom(m_s_zoomRatio, e.Location)
        Else
            Zoom(1 / m_s_zoomRatio, e.Location)
        End If
        RaiseEvent ObteNixMouseWheel(sender, e)
    End Sub

    Private Sub AddFlow1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles AddFlow1.KeyUp
        If e.KeyCode = Keys.ControlKey Then
            m_ControlOn = False
        End If
    End Sub
    Private Sub AddFlow1_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.MouseEnter
        ' m_CanShowTooltip is True only while the pointer is over the diagram; MouseLeave clears
        ' it.
        m_CanShowTooltip = True
    End Sub
    Private Sub AddFlow1_SelectionChange(ByVal sender As Object, ByVal e As Lassalle.Flow.SelectionChangeArgs) Handles AddFlow1.SelectionChange

    End Sub
    Private Sub AddFlow1_StyleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.StyleChanged

    End Sub
    Private Sub AddFlow1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.MouseLeave
        On Error Resume Next
        ' The list table stays open when the pointer has left the diagram for the list tip itself.
        If Not IsOverListTip() Then Hidelisttable()
        m_CanShowTooltip = False
    End Sub
    Private Sub AddFlow1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddFlow1.Resize
        On Error Resume Next
        If m_ShowBirdView Then
            UpdateBirdView()
        End If
    End Sub

#Region "Bird View"
    ''' <summary>
    ''' Hiding only sends the bird-view panel to the back and leaves it Visible. Showing makes it
    ''' visible, rebuilds it through SetBirdView and brings it to the front. BirdViewToggled reports
    ''' the new state.
    ''' </summary>
    Public Sub ToggleBirdView()
        If m_ShowBirdView Then
            m_ShowBirdView = False
            grpBirdView.SendToBack()
        Else
            m_ShowBirdView = True
            grpBirdView.Visible = True
            SetBirdView()
            grpBirdView.BringToFront()
        End If
        RaiseEvent BirdViewToggled(m_ShowBirdView)
    End Sub
    ''' <summary>
    ''' A bird view is needed when the graph is more than three times the control's size in either
    ''' direction. For example, a graph 3000 wide in an 800-wide control gives 3.75, so the result
    ''' is True.
    ''' </summary>
    Public Function IsBirdViewNeeded() As Boolean
        Const s_zoomX As Object = 3
        Const s_zoomY As Object = 3
        Dim gSize As SizeF = GetGraphSize(True, False)
        If gSize.Width / AddFlow1.Size.Width > s_zoomX Then
            Return True
        ElseIf gSize.Height / AddFlow1.Size.Height > s_zoomY Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Delete, Ctrl+V, Ctrl+X and Ctrl+C act only when m_Selection allows the action, and Ctrl+A
    ''' selects everything. Each of these then raises SelectionChange, and Delete and paste also
    ''' refresh the control. Page keys scroll by the control height minus 10 pixels, so consecutive
    ''' pages overlap; for example, a height of 500 scrolls by 490.
    ''' </summary>
    Private Sub KeyProcess(ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Delete
                If Not m_Selection.CanDelete Then Exit Sub
                m_Selection.Remove()

                Me.Refresh(False)
                RaiseEvent SelectionChange(m_Selection)
            Case Keys.PageDown
                AddFlow1.ScrollPosition = Point.Add(AddFlow1.ScrollPosition, New Size(0, AddFlow1.Height - 10))
            Case Keys.PageUp
                AddFlow1.ScrollPosition = Point.Add(AddFlow1.ScrollPosition, New Size(0, -AddFlow1.Height + 10))
            Case Keys.F12
                ToggleBirdView()
            Case Keys.V
                If Not e.Control Then Exit Sub
                If Not m_Selection.CanPaste Then Exit Sub
                m_Selection.paste()
                Me.Refresh(False)
                RaiseEvent SelectionChange(m_Selection)
            Case Keys.C
                If Not e.Control Then Exit Sub
                If Not m_Selection.CanCopy Then Exit Sub
                m_Selection.Copy(True, False)
                RaiseEvent SelectionChange(m_Selection)
            Case Keys.X
                If Not e.Control Then Exit Sub
                If Not m_Selection.CanCut Then Exit Sub
                m_Selection.cut()
                RaiseEvent SelectionChange(m_Selection)
            Case Keys.A
                If Not e.Control Then Exit Sub
                m_Selection.SelectAll()
                RaiseEvent SelectionChange(m_Selection)
            Case Keys.U
                If e.Control Then m_Selection.SelectNone()
            Case Keys.W
        End Select
    End Sub
    ''' <summary>
    ''' Rebuilds the bird view from scratch. It clears the items, adds a movable frame node and lets
    ''' UpdateBirdView size it. The contour of AddFlow1 is then drawn into a bitmap sized to the
    ''' graph times the bird-view zoom, and that bitmap becomes the background.
    ''' </summary>
    Friend Sub SetBirdView()
        If m_ShowBirdView Then
            aflBirdView.Items.Clear()
            m_birdViewFrame = aflBirdView.Nodes.Add(0, 0, 0, 0)
            DirectCast(m_birdViewFrame, Item).DrawColor = Color.Blue
            m_birdViewFrame.DrawWidth = 2
            m_birdViewFrame.FillColor = Color.FromArgb(100, Color.LightBlue)
            m_birdViewFrame.XMoveable = True
            m_birdViewFrame.YMoveable = True
            ' With the items just cleared, the frame is the only item, so this puts it at the top
            ' of the z-order.
            CType(m_birdViewFrame, Item).ZOrder = aflBirdView.Items.Count - 1
            m_birdViewFrame.Shape.Style = CType(31, ShapeStyle)
            UpdateBirdView()
            Dim gSize As SizeF = GetGraphSize(True, False)
            Dim graphImage As Bitmap = New Bitmap(CInt(gSize.Width * aflBirdView.Zoom.X), CInt(gSize.Height * aflBirdView.Zoom.Y))
            Dim graphicsObj As Graphics = Graphics.FromImage(graphImage)
            AddFlow1.DrawContour(graphicsObj, aflBirdView.Zoom)
            graphicsObj.Dispose()
            ' The old background is disposed only after the new image is assigned, so the control
            ' never holds a disposed image.
            Dim oldImage As Image = aflBirdView.BackgroundImage
            aflBirdView.BackgroundImage = graphImage
            If Not oldImage Is Nothing Then oldImage.Dispose()
            aflBirdView.BackgroundImageLayout = ImageLayout.None
            aflBirdView.AutoScroll = False
            aflBirdView.Refresh()
            grpBirdView.BringToFront()
        End If
    End Sub

#End Region

End Class
