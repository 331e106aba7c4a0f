' Drives two floating aids over the main AddFlow1 diagram: a bird view (a scaled-down copy of the
' graph in aflBirdView, inside grpBirdView) and a tip that lists the structure of the link under
' the pointer. UpdateBirdView sizes the bird view and docks it to a corner. Clicking or dragging
' inside it moves m_birdViewFrame and scrolls AddFlow1 to match. Dragging the window itself goes
' through CalculatePosition, which records the corner and offsets (m_birdViewDock,
' m_birdViewDockX, m_birdViewDockY) that UpdateBirdView reads back later. For the tip,
' ShowListTable saves the link's look, highlights it and fills trvTip through SetListGLink and the
' recursive ConstructTip; Hidelisttable restores that look. The list-view handlers turn clicks,
' double-clicks and context-menu picks into selections or calls to the link's own commands, and
' share the m_IsSetting guard with the column-width code.
Imports DranoTo
Imports DranoTo.KNGroupLink
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Resources
Imports System.Windows.Forms
Imports Lassalle.Flow

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

#End Region


    ' Handle to let host know that user has selected

    ' Used to notify that the birdview is toggled

#Region "Public Properties"


#End Region

    ''' <summary>
    ''' Recomputes the bird view's size, zoom and docked position. It does nothing while
    ''' m_ShowBirdView is False, so it has to be called again after the view is turned back on.
    ''' </summary>
    Friend Sub UpdateBirdView()
        If m_ShowBirdView Then
            Dim graphSize As SizeF = GetGraphSize(True, False)
            ' Each extent is the larger of the graph and the visible control, so the miniature
            ' always covers at least the area the user can currently see.
            Dim fullGraphSize As Single = Math.Max(AddFlow1.Width, graphSize.Width)
            Dim fullGraphSizeV As Single = Math.Max(AddFlow1.Height, graphSize.Height)

            Dim birdViewH As Single, birdViewW As Single
            ' The longer side gets BIRD_VIEW_SIZE and the other side shrinks in proportion. A 2000
            ' by 1000 extent gives width BIRD_VIEW_SIZE and height half of it.
            If fullGraphSizeV > fullGraphSize Then
                birdViewW = ObteNix.BIRD_VIEW_SIZE * fullGraphSize / fullGraphSizeV
                birdViewH = ObteNix.BIRD_VIEW_SIZE
            Else
                birdViewW = ObteNix.BIRD_VIEW_SIZE
                birdViewH = ObteNix.BIRD_VIEW_SIZE * fullGraphSizeV / fullGraphSize
            End If
            ' dew and deh are the border the group box adds around the inner flow control; adding
            ' them back, plus 2, sizes the box around its content.
            Dim dew As Integer = grpBirdView.Width - aflBirdView.Width
            Dim deh As Integer = grpBirdView.Height - aflBirdView.Height

            ' BIRD_VIEW_MIN_SIZE only enlarges the box. The zoom below still uses the unclamped
            ' birdViewW and birdViewH, so a very thin graph draws smaller than its box.
            grpBirdView.Width = CInt(Math.Ceiling(Math.Max(ObteNix.BIRD_VIEW_MIN_SIZE, birdViewW) + dew) + 2)
            grpBirdView.Height = CInt(Math.Ceiling(Math.Max(ObteNix.BIRD_VIEW_MIN_SIZE, birdViewH) + deh) + 2)

            ' Both branches give the same factor, BIRD_VIEW_SIZE divided by the longer extent, so
            ' the miniature keeps the graph's aspect ratio.
            Dim zoomX As Single = birdViewW / fullGraphSize
            Dim zoomY As Single = birdViewH / fullGraphSizeV
            AdjustBirdViewFrameLocation()
            AdjustBirdViewFrameSize()
            aflBirdView.Zoom = New Lassalle.Flow.Zoom(zoomX, zoomY)

            Dim x As Integer = grpBirdView.Location.X
            Dim y As Integer = grpBirdView.Location.Y

            ' These stay 0 while a scroll bar is hidden. When a bar is shown, its width or height
            ' is subtracted so that a window docked right or bottom sits beside the bar and not
            ' under it.
            Dim vbarWidth As Integer
            Dim hbarHeight As Integer
            If AddFlow1.VerticalScroll.Visible Then
                vbarWidth = SystemInformation.VerticalScrollBarWidth
            End If
            If AddFlow1.HorizontalScroll.Visible Then
                hbarHeight = SystemInformation.HorizontalScrollBarHeight
            End If
            ' The dock offsets are distances from the chosen corner's two edges, and Case Else
            ' handles the upper-right corner. For example, with LowerRight, an 800 by 600 control,
            ' a 150 by 100 box, offsets 10 and 10 and no bars, the result is x = 640 and y = 490.
            Select Case m_birdViewDock
                Case ObteNix.BirdViewDockLocations.LowerLeft
                    x = m_birdViewDockX
                    y = AddFlow1.Height - grpBirdView.Size.Height - m_birdViewDockY - hbarHeight
                Case ObteNix.BirdViewDockLocations.LowerRight
                    x = AddFlow1.Width - grpBirdView.Size.Width - m_birdViewDockX - vbarWidth
                    y = AddFlow1.Height - grpBirdView.Size.Height - m_birdViewDockY - hbarHeight
                Case ObteNix.BirdViewDockLocations.UpperLeft
                    x = m_birdViewDockX
                    y = m_birdViewDockY
                Case Else
                    x = AddFlow1.Width - grpBirdView.Size.Width - m_birdViewDockX - vbarWidth
                    y = m_birdViewDockY
            End Select
            ' Clamping at zero keeps the window's top-left corner inside the control when the
            ' control is smaller than the box.
            MoveBirdViewWindow(Math.Max(x, 0), Math.Max(y, 0))

        End If
    End Sub

    ''' <summary>
    ''' A click centres the frame on the pointer. The frame's location in graph units is then
    ''' multiplied by the main view's zoom to get the scroll position in main-view pixels. The
    ''' moving flag lets MouseMove keep dragging the frame.
    ''' </summary>
    Private Sub aflBirdView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles aflBirdView.MouseDown
        If Not m_birdViewFrame Is Nothing Then
            MoveBirdViewTo(e.X, e.Y)
            AddFlow1.ScrollPosition = New Point(CInt(m_birdViewFrame.Location.X * AddFlow1.Zoom.X), CInt(m_birdViewFrame.Location.Y * AddFlow1.Zoom.Y))
            m_birdViewWindowIsMoving = True
        End If
    End Sub

    ''' <summary>
    ''' During a drag only the frame moves. Releasing the button applies the final frame position to
    ''' AddFlow1's scroll position once more.
    ''' </summary>
    Private Sub aflBirdView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles aflBirdView.MouseUp
        If Not m_birdViewFrame Is Nothing Then
            m_birdViewWindowIsMoving = False
            AddFlow1.ScrollPosition = New Point(CInt(m_birdViewFrame.Location.X * AddFlow1.Zoom.X), CInt(+m_birdViewFrame.Location.Y * AddFlow1.Zoom.Y))
            AdjustBirdViewFrameLocation()
        End If
    End Sub

    ''' <summary>
    ''' The frame follows the pointer only between MouseDown and MouseUp.
    ''' </summary>
    Private Sub aflBirdView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles aflBirdView.MouseMove
        If Not m_birdViewFrame Is Nothing Then
            If m_birdViewWindowIsMoving Then
                MoveBirdViewTo(e.X, e.Y)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Divides by the bird view's zoom to turn a bird-view pixel into graph units, then subtracts
    ''' half the frame so that the pointer lands at its centre. With zoom 0.1, a click at (50,30)
    ''' and a 400 by 300 frame, the result is (500-200, 300-150) = (300,150). Negative results are
    ''' clamped to 0.
    ''' </summary>
    Private Sub MoveBirdViewTo(ByVal x As Integer, ByVal y As Integer)
        Dim realX As Single = x / aflBirdView.Zoom.X - m_birdViewFrame.Size.Width / 2
        Dim realY As Single = y / aflBirdView.Zoom.Y - m_birdViewFrame.Size.Height / 2
        m_birdViewFrame.Location = New PointF(Math.Max(0, realX), Math.Max(0, realY))
    End Sub

    ''' <summary>
    ''' Closing sends the box behind other controls instead of disposing it. The event lets the host
    ''' update its own toggle.
    ''' </summary>
    Private Sub lblBVClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblBVClose.Click
        m_ShowBirdView = False
        grpBirdView.SendToBack()
        RaiseEvent BirdViewToggled(False)
    End Sub

    ''' <summary>
    ''' Cursor.Position is in screen coordinates and the location is in parent coordinates. Their
    ''' difference stays constant during a drag, so subtracting m_difX and m_difY later gives the
    ''' new window location. SplitContainer2 shares these handlers, so pressing on it also drags the
    ''' window.
    ''' </summary>
    Private Sub grpBirdView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpBirdView.MouseDown, SplitContainer2.MouseDown
        m_isWindowDragged = True
        m_lastPosition = Cursor.Position
        m_difX = m_lastPosition.X - grpBirdView.Location.X
        m_difY = m_lastPosition.Y - grpBirdView.Location.Y
        grpBirdView.Cursor = Cursors.Cross
    End Sub

    ''' <summary>
    ''' On release, CalculatePosition clamps the final location and records the dock corner, so
    ''' later calls to UpdateBirdView keep the window where it was dropped.
    ''' </summary>
    Private Sub grpBirdView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpBirdView.MouseUp, SplitContainer2.MouseUp
        m_isWindowDragged = False

        With Cursor.Position
            Dim curX As Integer = .X
            Dim curY As Integer = .Y
            CalculatePosition(curX, curY)
            MoveBirdViewWindow(curX, curY)
        End With

        grpBirdView.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The window moves only after the pointer travels more than m_dragThreshold on either axis.
    ''' MoveBirdViewWindow resets m_lastPosition, so each step is measured from the last applied
    ''' move.
    ''' </summary>
    Private Sub grpBirdView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpBirdView.MouseMove, SplitContainer2.MouseMove
        If m_isWindowDragged Then
            With Cursor.Position
                Dim curX As Integer = .X
                Dim curY As Integer = .Y
                If (Math.Abs(m_lastPosition.X - curX) > m_dragThreshold Or Math.Abs(m_lastPosition.Y - curY) > m_dragThreshold) Then
                    CalculatePosition(curX, curY)
                    MoveBirdViewWindow(curX, curY)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Converts a screen cursor position into a clamped window location, returned through the ByRef
    ''' arguments. It also stores which corner the window is nearest and the offsets from that
    ''' corner.
    ''' </summary>
    Private Sub CalculatePosition(ByRef x As Integer, ByRef y As Integer)
        Dim vbarWidth As Integer
        Dim hbarHeight As Integer
        If AddFlow1.VerticalScroll.Visible Then
            vbarWidth = SystemInformation.VerticalScrollBarWidth
        End If
        If AddFlow1.HorizontalScroll.Visible Then
            hbarHeight = SystemInformation.HorizontalScrollBarHeight
        End If


        ' Clamps the location so that the box stays within AddFlow1, less any visible scroll bar,
        ' and never goes below zero.
        Dim possibleLeftLeft As Integer = Math.Max(Math.Min(x - m_difX, AddFlow1.Width - grpBirdView.Size.Width - vbarWidth), 0)
        Dim possibleHigherTop As Integer = Math.Max(Math.Min(y - m_difY, AddFlow1.Height - grpBirdView.Size.Height - hbarHeight), 0)

        ' Starts at UpperLeft and adds 1 for the right half and 2 for the bottom half, giving the
        ' corner values that UpdateBirdView's Select Case expects.
        m_birdViewDock = BirdViewDockLocations.UpperLeft

        ' The test compares the box's left edge, not its centre, with the control's midpoint. With
        ' width 800, a 150-wide box, left 450 and no bar, 450 > 350 gives right-hand docking with
        ' offset 800-450-150 = 200. UpdateBirdView then rebuilds x as 800-150-200 = 450.
        If possibleLeftLeft > (AddFlow1.Width - possibleLeftLeft) Then
            m_birdViewDock += 1
            m_birdViewDockX = AddFlow1.Width - possibleLeftLeft - grpBirdView.Size.Width - vbarWidth
        Else
            m_birdViewDockX = possibleLeftLeft
        End If

        If possibleHigherTop > (AddFlow1.Height - possibleHigherTop) Then
            m_birdViewDock += 2
            m_birdViewDockY = AddFlow1.Height - possibleHigherTop - grpBirdView.Size.Height - hbarHeight
        Else
            m_birdViewDockY = possibleHigherTop
        End If

        x = possibleLeftLeft
        y = possibleHigherTop
    End Sub

    Private Sub MoveBirdViewWindow(ByVal newPosX As Integer, ByVal newPosY As Integer)
        MoveBirdViewWindow(New Point(newPosX, newPosY))
    End Sub

    ''' <summary>
    ''' Besides moving the box, this resets m_lastPosition, which the drag threshold in
    ''' grpBirdView_MouseMove measures from.
    ''' </summary>
    Private Sub MoveBirdViewWindow(ByVal newPos As Point)
        m_bvLocation = New Point(newPos.X, newPos.Y)
        grpBirdView.Location = m_bvLocation
        m_lastPosition = Cursor.Position
    End Sub

    ' Perform non-operand functions like select all
    Private Sub aflBirdView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles aflBirdView.KeyDown
        ' Any error raised inside KeyProcess is ignored and the handler simply returns.
        On Error Resume Next
        KeyProcess(e)
    End Sub

    ''' <summary>
    ''' The tip is rebuilt only when trvTip.Tag differs from AddFlow1.PointedItem. The comparison
    ''' uses the pointed item, not the item argument, so hovering over the same link again does
    ''' nothing.
    ''' </summary>
    Private Sub ShowListTable(ByVal item As Item)
        If Not trvTip.Tag Is AddFlow1.PointedItem Then

            Hidelisttable()
            If TypeOf item Is KNGNode Then

                'lets try no list for nodes at all

            ElseIf TypeOf item Is KNGLink Then
                Dim gLink As KNGLink = item

                ' The link's colour, width and text colour are saved before Highlight so that
                ' Hidelisttable can put them back.
                pLinkColor = gLink.DrawColor
                pLinkWidth = gLink.DrawWidth
                pLinkTextColor = gLink.TextColor

                m_Selection.Highlight(gLink)
                ' Sending the tip back, rebuilding it, positioning it and then bringing it to the
                ' front avoids showing stale contents at the new spot.
                ListHidden(True) ' hide the link table, just in case one was showing

                SetListGLink(gLink)
                SetListPositionAndSize()
                ListHidden(False)
                m_ListIsShowing = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved appearance only for a link that is not selected; a selected link keeps
    ''' its current look. Clearing Tag makes the next ShowListTable rebuild the tip even for the
    ''' same link.
    ''' </summary>
    Private Sub Hidelisttable()


        If TypeOf (trvTip.Tag) Is KNGLink Then
            Dim link As KNGLink = CType(trvTip.Tag, KNGLink)

            If Not link.Selected Then
                link.DrawColor = pLinkColor
                link.DrawWidth = pLinkWidth
                link.TextColor = pLinkTextColor
            End If
            trvTip.Tag = Nothing
        End If

        ListHidden(True)

        m_ListIsShowing = False
    End Sub

    ''' <summary>
    ''' Converts the screen mouse position into the parent's coordinates, with the same 50-pixel
    ''' vertical offset that SetListPositionAndSize uses, and tests it against the tip's bounds,
    ''' edges included.
    ''' </summary>
    Private Function IsOverListTip() As Boolean
        If trvTip Is Nothing Then
            Return False
        End If
        If Me.Parent Is Nothing Then Return False
        Dim mx As Integer = Control.MousePosition.X - Me.Parent.Location.X
        Dim my As Integer = Control.MousePosition.Y - Me.Parent.Location.Y - 50 'To real
        If mx >= trvTip.Location.X Then
            If mx <= trvTip.Location.X + trvTip.Size.Width Then
                If my >= trvTip.Location.Y Then
                    If my <= trvTip.Location.Y + trvTip.Size.Height Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Sub CreateNewList()
        ' m_IsSetting stops lvwlisttip_ColumnWidthChanged from saving widths while they are being
        ' applied one by one. Indices 0 to 4 match the five columns saved there and summed in
        ' SetListSize.
        m_IsSetting = True
        colStatus.Text = " " ' One space, too complicated
        colStatus.Width = KNSettings.DefListTooltipColWidth(0)
        ColType.Text = "Type"
        ColType.Width = KNSettings.DefListTooltipColWidth(1)
        colGroupA.Text = ""
        colGroupA.Width = KNSettings.DefListTooltipColWidth(2)
        colDirection.Text = "<->"
        colDirection.TextAlign = HorizontalAlignment.Center
        colDirection.Width = KNSettings.DefListTooltipColWidth(3)
        colGroupB.Text = ""
        colGroupB.Width = KNSettings.DefListTooltipColWidth(4)
        m_IsSetting = False
    End Sub
    ''' <summary>
    ''' Loads an icon from the Status folder under the path that KNSystem.GetEvsatorPath returns,
    ''' and returns Nothing when the file does not exist.
    ''' </summary>
    Protected Function GetBuildInImage(ByVal in_imageName As String) As System.Drawing.Bitmap
        On Error Resume Next
        Dim path As String
        path = KNSystem.GetEvsatorPath & "\icons\Status\" & in_imageName
        If System.IO.File.Exists((path)) Then
            Return New System.Drawing.Bitmap(path)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the tree for a link, recursing into group members, and returns their combined
    ''' direction. It starts as SameDirection, becomes BiDirection as soon as two members disagree, and stays SameDirection
    ''' for a group with no members.
    ''' </summary>
    Private Function ConstructTip(ByVal node As TreeNode, ByVal link As KNLink) As KNLink.GROUP_LINK_DIRECTION
        Dim ret As KNLink.GROUP_LINK_DIRECTION
        ret = KNLink.GROUP_LINK_DIRECTION.SameDirection
        If link Is Nothing Then Return ret
        ' Each endpoint is looked up in the shared node cache first. If it is not found there, the
        ' graphic node held in m_KNGItems supplies it.
        Dim fNode As KNNode = g_nodeCache.GetNode(link.FromNodeID, False, False)
        Dim tNode As KNNode = g_nodeCache.GetNode(link.ToNodeID, False, False)
        If fNode Is Nothing Then
            Dim gfnode As KNGNode = m_KNGItems.GetGNode(link.FromNodeID)
            If gfnode IsNot Nothing Then
                fNode = gfnode.KNNode
            End If
        End If
        If tNode Is Nothing Then
            Dim gtnode As KNGNode = m_KNGItems.GetGNode(link.ToNodeID)
            If gtnode IsNot Nothing Then
                tNode = gtnode.KNNode
            End If
        End If

        Dim enmTree As TreeNodeCollection
        ' The top-level call passes Nothing, so the link becomes a root row of trvTip; recursive
        ' calls add rows beneath their group row.
        If node Is Nothing Then
            enmTree = trvTip.Nodes
        Else
            enmTree = node.Nodes
        End If

        If link.IsGroupLink Then
            ' This text, built from node IDs, is only a placeholder. It is replaced after the
            ' loops once the combined direction is known.
            Dim trvGLink As TreeNode = enmTree.Add(link.FromNodeID & "->" & link.ToNodeID)
            trvGLink.Tag = link
            Dim kgl As KNGroupLink = CType(link.Tag, KNGroupLink)
            Dim sgl As KNGroupLink.KNGroupLinkItem
            Dim lgl As KNLink.GROUP_LINK_DIRECTION
            Dim firstOne As Boolean = True
            For Each sgl In kgl.FromToLinks
                ' A member without a Tag adds a plain text row and counts as SameDirection.
                If sgl.Tag Is Nothing Then
                    lgl = KNLink.GROUP_LINK_DIRECTION.SameDirection
                    trvGLink.Nodes.Add(sgl.FromName & "->" & sgl.ToName)
                Else
                    lgl = ConstructTip(trvGLink, CType(sgl.Tag, KNLink))
                End If

                If firstOne Then
                    ret = lgl
                    firstOne = False
                Else
                    If Not ret = lgl Then
                        ret = KNLink.GROUP_LINK_DIRECTION.BiDirection
                    End If
                End If

            Next

            For Each sgl In kgl.ToFromLinks
                If sgl.Tag Is Nothing Then
                    lgl = KNLink.GROUP_LINK_DIRECTION.SameDirection
                    trvGLink.Nodes.Add(sgl.FromName & "<-" & sgl.ToName)
                Else
                    lgl = ConstructTip(trvGLink, CType(sgl.Tag, KNLink))
                End If
                ' ToFrom members point the opposite way, so SameDirection and ReverseDirection swap while BiDirection is
                ' kept. One FromTo SameDirection plus one ToFrom SameDirection therefore gives BiDirection.
                If lgl = KNLink.GROUP_LINK_DIRECTION.SameDirection Then
                    lgl = KNLink.GROUP_LINK_DIRECTION.ReverseDirection
                ElseIf lgl = KNLink.GROUP_LINK_DIRECTION.ReverseDirection Then
                    lgl = KNLink.GROUP_LINK_DIRECTION.SameDirection
                End If

                If firstOne Then
                    ret = lgl
                    firstOne = False
                Else
                    If Not ret = lgl Then
                        ret = KNLink.GROUP_LINK_DIRECTION.BiDirection
                    End If
                End If

            Next

            ' For example, one FromTo member with SameDirection and one with ReverseDirection give
            ' BiDirection, and the row reads "from<->to" using the nodes' ShortText.
            Select Case ret
                Case KNLink.GROUP_LINK_DIRECTION.BiDirection
                    trvGLink.Text = fNode.ShortText & "<->" & tNode.ShortText
                Case KNLink.GROUP_LINK_DIRECTION.ReverseDirection
                    trvGLink.Text = fNode.ShortText & "<-" & tNode.ShortText
                Case KNLink.GROUP_LINK_DIRECTION.SameDirection
                    trvGLink.Text = fNode.ShortText & "->" & tNode.ShortText
            End Select
        Else

            ' A plain link always shows as from->to and returns SameDirection. Its Tag lets
            ' trvTip_AfterSelect select the link later.
            Dim trvLink As TreeNode = enmTree.Add(fNode.ShortText & "->" & tNode.ShortText)
            trvLink.Tag = link

        End If
        Return ret
    End Function
    Private Sub SetListGLink(ByVal value As KNGLink)
        If value Is Nothing Then Exit Sub
        ' Tag is set before the null check on KNLink, so the repeat check in ShowListTable still
        ' matches even when no rows were built.
        trvTip.Tag = value
        trvTip.Nodes.Clear()
        Try
            If value.KNLink Is Nothing Then Exit Sub
            ' Any exception during construction is swallowed, which can leave a partly built tree
            ' showing.
            ConstructTip(Nothing, value.KNLink)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Places the tip in form coordinates near the pointer. It prefers the right of the pointer,
    ''' then the left, then outside the form, and finally x = 10. For example, with the form at x
    ''' 100, a flow width of 800, a tip width of 300 and the mouse at 700, 1000 exceeds 900, so x
    ''' becomes 700-100-300 = 300.
    ''' </summary>
    Private Sub SetListPositionAndSize()
        Dim pmouse As Point = Control.MousePosition
        ' The parent must be a Form or a type derived from it. Otherwise the tip is not
        ' positioned.
        If TypeOf Me.Parent Is System.Windows.Forms.Form Then
            Dim pForm As Form = CType(Me.Parent, Form)
            On Error Resume Next
            If Not (trvTip Is Nothing) Then
                Dim FlowSize As Size = AddFlow1.Size
                Dim ttSize As Size = trvTip.Size
                Dim FormLocation As Point = pForm.Location
                Dim LocationX As Integer
                If pmouse.X + ttSize.Width <= FormLocation.X + FlowSize.Width Then
                    'In the right
                    LocationX = pmouse.X - FormLocation.X
                ElseIf pmouse.X - FormLocation.X - ttSize.Width >= 0 Then
                    'In the left
                    LocationX = pmouse.X - FormLocation.X - ttSize.Width
                ElseIf FormLocation.X - pForm.Size.Width - ttSize.Width > 0 Then
                    'Outside and on the left
                    LocationX = FormLocation.X - pForm.Size.Width - ttSize.Width
                Else
                    LocationX = 10
                End If

                Dim LocationY As Integer
                'Vertical location
                'just an attempt to cover the tool bar.  - Which doesn't show in the parent form
                Dim DabOffset = 50
                ' The same four-way choice is made vertically, with every test shifted up by
                ' DabOffset.
                If pmouse.Y - DabOffset + ttSize.Height <= FormLocation.Y + FlowSize.Height Then
                    'In the down
                    LocationY = pmouse.Y - DabOffset - FormLocation.Y
                ElseIf pmouse.Y - DabOffset - FormLocation.Y - ttSize.Height >= 0 Then
                    'In the top
                    LocationY = pmouse.Y - DabOffset - FormLocation.Y - ttSize.Height
                ElseIf (FormLocation.Y - DabOffset) - pForm.Size.Height - ttSize.Height > 0 Then
                    'Outside and on the top
                    LocationY = (FormLocation.Y - DabOffset) - pForm.Size.Height - ttSize.Height
                Else
                    LocationY = 0
                End If

                If LocationX < 0 Then LocationX = 0
                If LocationY < 0 Then LocationY = 0
                ' A floor of 16 keeps the top of the tip at least 16 pixels below the form's top
                ' edge.
                If LocationY < 16 Then
                    LocationY = 16
                End If

                trvTip.Location = New Point(LocationX, LocationY)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting trvTip to Nothing makes the Nothing checks in ListHidden, IsOverListTip and
    ''' SetListPositionAndSize skip the disposed tree.
    ''' </summary>
    Private Sub DisposSubControl()
        If Not trvTip Is Nothing Then
            trvTip.Visible = False
            trvTip.Dispose()
            trvTip = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The width is the sum of the five stored column widths plus 2. An argument of -1 keeps the
    ''' current height. Up to 10 rows take 23 + 14 per row, scaled by g_DpiX/96; for example, 4 rows
    ''' at 144 DPI give 118.5, which becomes 118. Larger counts get a fixed 163-pixel height,
    ''' scrolling and 24 extra pixels of width.
    ''' </summary>
    Private Sub SetListSize(ByVal in_count As Integer)
        Dim w As Integer
        w = 0
        m_IsSetting = True
        For i As Integer = 0 To 4
            ' set the column widths to current
            w = w + KNSettings.DefListTooltipColWidth(i)
        Next i

        Dim mult As Single = trvTip.Font.Size

        If in_count = -1 Then
            trvTip.Size = New Size(w + 2, trvTip.Height)
        ElseIf in_count <= 10 Then
            trvTip.Scrollable = False
            trvTip.Size = New Size(w + 2, (23 + 14 * in_count) * g_DpiX / 96)
        Else
            trvTip.Scrollable = True
            ' displays approx 11 items
            trvTip.Size = New Size(w + 19 + 5, 163 * g_DpiX / 96)
        End If
        m_IsSetting = False
    End Sub

    ''' <summary>
    ''' Hiding works through z-order rather than Visible: True sends the tip behind other controls
    ''' and False brings it to the front.
    ''' </summary>
    Private Sub ListHidden(ByVal Value As Boolean)
        On Error Resume Next

        If Not (trvTip Is Nothing) Then
            If Not Value Then
                trvTip.BringToFront()
            Else
                trvTip.SendToBack()
            End If
        End If
    End Sub

    Private Sub lvwlisttip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwListTip.Click
        On Error Resume Next
        ' Timer1 is stopped while the click is handled and restarted at the end.
        Timer1.Stop()
        If lvwListTip.SelectedItems.Count > 0 Then
            For Each l As Object In lvwListTip.SelectedItems
                If TypeOf l.Tag Is KNGLink Then
                    Dim gLink As KNGLink = l.Tag
                    If Not gLink.KNLink Is Nothing Then
                        ' A link whose KNLink has a Tag is selected as a link. Otherwise only its
                        ' from-node ID is selected.
                        If gLink.KNLink.Tag IsNot Nothing Then
                            m_Selection.SetSelection(gLink, True, False)
                        Else
                            Dim idlist As New ArrayList
                            idlist.Add(gLink.KNLink.FromNodeID)
                            m_Selection.SetSelection(idlist, True, False)
                        End If

                    End If
                ElseIf TypeOf l.Tag Is KNGroupLink.KNGroupLinkItem Then
                    Dim sgl As KNGroupLink.KNGroupLinkItem = CType(l.Tag, KNGroupLink.KNGroupLinkItem)
                    If Not sgl Is Nothing Then
                        RaiseEvent ListLinkSelected(sgl)
                    End If
                End If
            Next
        End If
        Timer1.Start()
    End Sub

    Private Sub lvwlisttip_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs) Handles lvwListTip.ColumnWidthChanged
        On Error Resume Next
        ' Setting a width inside this handler raises the event again. The m_IsSetting guard stops
        ' that re-entry and also ignores changes made by CreateNewList and SetListSize.
        If m_IsSetting Then Exit Sub
        m_IsSetting = True
        ' Widths are clamped to the range 10 to 400. Then all five are saved and the tip is
        ' resized with its height kept.
        If lvwListTip.Columns(e.ColumnIndex).Width < 10 Then
            lvwListTip.Columns(e.ColumnIndex).Width = 10
        ElseIf lvwListTip.Columns(e.ColumnIndex).Width > 400 Then
            lvwListTip.Columns(e.ColumnIndex).Width = 400
        End If

        ' save changes 
        KNSettings.DefListTooltipColWidth(0) = colStatus.Width
        KNSettings.DefListTooltipColWidth(1) = ColType.Width
        KNSettings.DefListTooltipColWidth(2) = colGroupA.Width
        KNSettings.DefListTooltipColWidth(3) = colDirection.Width
        KNSettings.DefListTooltipColWidth(4) = colGroupB.Width

        SetListSize(-1)
        m_IsSetting = False

    End Sub

    Private Sub lvwListTip_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwListTip.MouseEnter
        ' holdListView is True only while the pointer is inside the list.
        holdListView = True
    End Sub

    Private Sub lvwListTip_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwListTip.MouseLeave
        holdListView = False
    End Sub

    Private Sub lvwListTip_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwListTip.DoubleClick
        On Error Resume Next
        Timer1.Stop()
        Dim item As ListViewItem = lvwListTip.SelectedItems(0)
        If Not item Is Nothing Then
            ' The double-click goes to the underlying link's OnDoubleClick for a graphic link, or
            ' to the member's KNTagInterface for a group member row.
            If TypeOf item.Tag Is KNGLink Then
                Dim link As KNLink = CType(item.Tag, KNGLink).KNLink
                If Not link Is Nothing Then
                    link.OnDoubleClick()
                End If
            ElseIf TypeOf item.Tag Is KNGroupLink.KNGroupLinkItem Then
                With CType(item.Tag, KNGroupLink.KNGroupLinkItem)
                    Dim cv As KNTagInterface = CType(.Tag, KNTagInterface)
                    If Not cv Is Nothing Then
                        cv.OnDoubleClick()
                    End If
                End With
            End If
        End If
        Timer1.Start()
    End Sub

    Private Sub trvTip_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvTip.AfterSelect
        On Error Resume Next
        Timer1.Stop()
        ' Only rows that ConstructTip tagged with a KNLink react. Plain-text member rows have no
        ' Tag. The KNLink is mapped back to its graphic link through m_KNGItems before it is
        ' selected.
        If TypeOf e.Node.Tag Is KNLink Then
            m_Selection.SetSelection(m_KNGItems.GetGLink(CType(e.Node.Tag, KNLink)), True)
        End If
        Timer1.Start()
    End Sub

    Private Sub trvTip_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTip.MouseEnter
        holdListView = True
    End Sub

    Private Sub trvTip_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTip.MouseLeave
        holdListView = False
    End Sub

    Private Sub ListTipPopupMenu_Popup(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ListTipPopupMenu.Opening
        On Error Resume Next
        ' The menu is cleared and rebuilt each time it opens, so with no selection it opens empty.
        ListTipPopupMenu.Items.Clear()

        If lvwListTip.SelectedItems.Count = 0 Then Exit Sub
        Dim item As ListViewItem = lvwListTip.SelectedItems(0)
        If item Is Nothing Then Exit Sub
        If TypeOf item.Tag Is KNGLink Then
            Dim link As KNLink = CType(item.Tag, KNGLink).KNLink
            If link Is Nothing OrElse link.CustomCommands() Is Nothing OrElse link.CustomCommands().Count = 0 Then Exit Sub
            Dim v As ArrayList
            v = link.CustomCommands()
            ' Only the first element decides the list's form. ToolStripItems are added as they
            ' are; otherwise every element is read as a KNNameValue and wrapped in a KNGMenuItem
            ' whose Click goes to ListTipMenu_Click.
            If TypeOf v(0) Is ToolStripItem Then
                For Each tsi As ToolStripItem In v
                    ListTipPopupMenu.Items.Add(tsi)
                Next
            Else
                For Each nvpair As KNNameValue In v
                    Dim mnuItem As New KNGMenuItem(nvpair.Value, nvpair.Name)
                    AddHandler mnuItem.Click, AddressOf ListTipMenu_Click
                    ListTipPopupMenu.Items.Add(mnuItem)
                Next
            End If
        ElseIf TypeOf item.Tag Is KNGroupLink.KNGroupLinkItem Then
            With CType(item.Tag, KNGroupLink.KNGroupLinkItem)
                If TypeOf .Tag Is KNTagInterface Then
                    Dim sli As KNTagInterface = CType(.Tag, KNTagInterface)
                    ListTipPopupMenu.Items.Clear()
                    If Not sli Is Nothing Then
                        Dim v As ArrayList
                        v = sli.CustomCommands
                        If Not v Is Nothing Then
                            If v.Count > 0 Then
                                If TypeOf v(0) Is ToolStripItem Then
                                    For Each tsi As ToolStripItem In v
                                        ListTipPopupMenu.Items.Add(tsi)
                                    Next
                                Else
                                    For Each nvpair As KNNameValue In sli.CustomCommands
                                        Dim mnuItem As New KNGMenuItem(nvpair.Value, nvpair.Name)
                                        AddHandler mnuItem.Click, AddressOf ListTipMenu_Click
                                        ListTipPopupMenu.Items.Add(mnuItem)
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Finds the command whose Name equals the clicked item's text and calls DoCommand with the
    ''' item's Key. If two commands share a name, DoCommand runs once for each match.
    ''' </summary>
    Private Sub ListTipMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' for now just delegate this to the function
        Dim mnuItem As KNGMenuItem = CType(sender, KNGMenuItem)
        If mnuItem Is Nothing Then Exit Sub
        Dim item As ListViewItem = lvwListTip.SelectedItems(0)
        If Not item Is Nothing Then
            If TypeOf item.Tag Is KNGLink Then
                Dim link As KNLink = CType(item.Tag, KNGLink).KNLink
                If Not link Is Nothing AndAlso Not link.CustomCommands Is Nothing Then
                    For Each nvpair As KNNameValue In link.CustomCommands()
                        If nvpair.Name = mnuItem.Text Then
                            link.DoCommand(CType(mnuItem.Key, String))
                        End If
                    Next
                End If
            ElseIf TypeOf item.Tag Is KNGroupLink.KNGroupLinkItem Then
                With CType(item.Tag, KNGroupLink.KNGroupLinkItem)
                    Dim sli As KNTagInterface = CType(.Tag, KNTagInterface)
                    If Not sli Is Nothing Then
                        For Each nvpair As KNNameValue In sli.CustomCommands()
                            If nvpair.Name = mnuItem.Text Then
                                sli.DoCommand(CType(mnuItem.Key, String))
                            End If
                        Next
                    End If
                End With
            End If
        End If
    End Sub
End Class
