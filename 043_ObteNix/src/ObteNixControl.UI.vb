' Hosts an AddFlow diagram inside a user control and drives its hover tips, drag-and-drop, owner
' drawing, zooming and panning. A timer counts ticks while the pointer rests on a link to show a
' list table, and counts ticks away from the shown item to hide it again. DragEnter stores the
' repository's drag item count, which DragOver and the drop path then rely on. Zoom requests
' either step around the selection, scale around a point within clamped limits, or fit a dragged
' rectangle through CreateRatioRect and GetZoomCenter. Paint reads m_ptMouseDown, m_ptMouseNow and
' the m_onZoom flags to draw a translucent preview of the area about to be zoomed.
Option Strict Off
Option Explicit On

Imports Lassalle.Flow
Imports DranoTo.KNConst
Imports DranoTo.KNAttributeConst
Imports DranoTo
Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

    '--- Variables for Selection

#Region "Variables for Sub Zoom"
#End Region

#Region " Variables for getting Zoom Keyboard input "
#End Region

#Region "Variables for Rect Zoom"
#End Region

#Region " Variables for supporting drag and drop"
#End Region

    ''' <summary>
    ''' Acts as a hover delay driven by two Static locals that keep their values between ticks. When
    ''' no item is held in trvTip.Tag, ticks count toward showing the table for a link. Otherwise
    ''' ticks count toward hiding it. In both directions Counter starts at -1 and fires at 9, so ten
    ''' further ticks are needed after the counting starts.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Any failing statement is skipped and the tick carries on, so an error partway through
        ' can leave preNode and Counter partly updated.
        On Error Resume Next
        Static preNode As Lassalle.Flow.Item
        Static Counter As Integer = -1
        ' Resetting both statics here means a hover that starts after tips are re-enabled is timed
        ' from zero.
        If Not m_CanShowTooltip Or Not m_showToolTipEnabled Then
            Counter = -1
            preNode = Nothing
            Exit Sub
        End If
        Dim maxCount As Integer = 9
        If m_working Or m_isSettingGroupsTree Or holdListView Then
            preNode = Nothing
            Counter = -1
            Exit Sub
        End If
        If trvTip.Tag Is Nothing Then
            If TypeOf AddFlow1.PointedItem Is KNGLink Then
                ' The first tick over a new link only records it with Counter at -1. Each
                ' following tick on that same link raises Counter (0, 1, … 9), and the tenth one
                ' shows the table.
                If AddFlow1.PointedItem Is preNode Then
                    Counter = Counter + 1
                    If Counter >= maxCount Then
                        ShowListTable(preNode)
                        Counter = -1
                    End If
                Else
                    preNode = AddFlow1.PointedItem
                    Counter = -1
                End If
            Else
                preNode = Nothing
                Counter = -1
            End If
        Else
            ' While the pointer stays on the item the table belongs to, the hide countdown keeps
            ' restarting.
            If AddFlow1.PointedItem Is trvTip.Tag Then
                Counter = -1
                preNode = AddFlow1.PointedItem
            Else
                ' Every tick off the tagged item counts, even if the pointer moves across
                ' different items in between. Ten such ticks hide the table.
                Counter = Counter + 1
                preNode = AddFlow1.PointedItem
                If Counter >= maxCount Then
                    Counter = -1
                    Hidelisttable()
                End If
            End If
        End If

    End Sub

    Private Sub ObteNix_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        UpdateBirdView()
        ' A maximum height of 0 leaves the height unconstrained, so only the label's width is
        ' capped to the control's width.
        StatusLabel.MaximumSize = New Size(Me.Width, 0)
    End Sub

    Private Sub ObteNix_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Errors are skipped so that a failing Dispose does not stop the remaining references from
        ' being cleared.
        On Error Resume Next
        If m_MenuItems IsNot Nothing Then
            m_MenuItems.Dispose()
        End If
        m_MenuItems = Nothing
        m_NodeCache = Nothing
        If m_designMap IsNot Nothing Then
            m_designMap.Dispose()
        End If
        m_designMap = Nothing
        m_Selection = Nothing
        m_Document = Nothing
        m_Project = Nothing
        m_AppLinker = Nothing
        m_KNGItems = Nothing
        m_Filter = Nothing
        m_LayOut = Nothing
    End Sub

    Private Sub AddFlow1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles AddFlow1.DragDrop
        Dim tmpnode As KNNode = Nothing
        Dim pt As System.Drawing.Point = AddFlow1.PointToClient(New Point(e.X, e.Y))
        ' Screen coordinates become client coordinates, the scroll offset is added, and the sum is
        ' divided by the zoom to get diagram coordinates. For example, scroll 100, client X 50 and
        ' zoom 2 give (100+50)/2 = 75.
        Dim realX As Integer = (AddFlow1.ScrollPosition.X + pt.X) / AddFlow1.Zoom.X
        Dim realY As Integer = (AddFlow1.ScrollPosition.Y + pt.Y) / AddFlow1.Zoom.Y
        Dim ptDevice As New System.Drawing.Point(realX, realY)
        Dim hitItem As Lassalle.Flow.Item = AddFlow1.GetItemAt(ptDevice)

        If TypeOf hitItem Is KNGNode Then
            tmpnode = CType(hitItem, KNGNode).KNNode
        End If
        ' tmpnode is Nothing when the drop lands on empty space, a link or a non-KNGNode item.
        RaiseEvent DragDrop(e, tmpnode)

    End Sub

    ''' <summary>
    ''' Counts are reset on each enter, so DragOver judges only the current drag. Drops are taken
    ''' only in design mode.
    ''' </summary>
    Private Sub AddFlow1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles AddFlow1.DragEnter
        ' The counts are cleared before the mode test, so outside design mode DragOver also sees 0
        ' and keeps refusing the drop.
        m_dragCNT = 0
        m_dragKDM = False
        If m_GraphMode <> EnumGraphMode.DesignMode Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        ' The count fetched here is reused by every DragOver of this drag, so the repository is
        ' only asked once per enter.
        m_dragCNT = PublicShare.g_system.Repository.GetDragNDropItemCount(m_dragKDM)
        If 0 < m_dragCNT Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Dropping on empty space is always allowed once something is being dragged. Dropping onto a
    ''' node is allowed only for a single item with m_dragKDM False, onto a non-group node whose
    ''' KNNode belongs to the current design map. The empty-space test comes first, so several items
    ''' can still be dropped onto the background.
    ''' </summary>
    Private Sub AddFlow1_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles AddFlow1.DragOver
        If m_dragCNT = 0 Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        Dim targetNode As KNGNode = Nothing
        Dim ptClient As Point = AddFlow1.PointToClient(New Point(e.X, e.Y))
        ' Uses the same screen-to-diagram conversion as AddFlow1_DragDrop, so the node judged here
        ' is the one the drop will report.
        Dim realPoint As New Point(CInt((AddFlow1.ScrollPosition.X + ptClient.X) / AddFlow1.Zoom.X), CInt((AddFlow1.ScrollPosition.Y + ptClient.Y) / AddFlow1.Zoom.Y))
        Dim hitItem As Lassalle.Flow.Item = AddFlow1.GetItemAt(realPoint)
        If TypeOf hitItem Is KNGNode Then
            targetNode = CType(hitItem, KNGNode)
        End If
        If targetNode Is Nothing Then
            e.Effect = DragDropEffects.Copy
            Exit Sub
        End If
        If 1 < m_dragCNT Or m_dragKDM Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        If targetNode.KNNode Is Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        If targetNode.IsGroup Or Not (targetNode.KNNode.OwnerID = DesignMap.ID) Then
            e.Effect = DragDropEffects.None
        Else
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub AddFlow1_NodeOwnerDraw(ByVal sender As Object, ByVal e As Lassalle.Flow.NodeOwnerDrawEventArgs) Handles AddFlow1.NodeOwnerDraw
        ' The CType fails if AddFlow hands over a node that is not a KNGNode. Subscribers draw on
        ' e.Graphics before Flags is set.
        RaiseEvent DrawNode(New NodeOwnerDrawEventArgs(CType(e.Node, KNGNode), e.Graphics))
        e.Flags = NodeDrawFlags.None
        Exit Sub
    End Sub

    Private Sub AddFlow1_LinkOwnerDraw(ByVal sender As Object, ByVal e As Lassalle.Flow.LinkOwnerDrawEventArgs) Handles AddFlow1.LinkOwnerDraw
    End Sub

    ''' <summary>
    ''' Steps the zoom down by 4/5 or up by 5/4. The limits are checked against the zoom before the
    ''' step, so from 5.9 a zoom in still proceeds to 7.375, while from 6.1 it is refused with a
    ''' message.
    ''' </summary>
    Public Sub Zoom(ByVal in_zoomIn As Boolean)
        Dim newZoom As Lassalle.Flow.Zoom
        If Not in_zoomIn Then
            If AddFlow1.Zoom.X < 0.01 Then
                'the designmap can't be smaller than 1
                PublicShare.KNMsgBox(20009)
                Exit Sub
            Else
                newZoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * 4 / 5, AddFlow1.Zoom.Y * 4 / 5)
            End If
        Else
            If AddFlow1.Zoom.X > 6 Then
                'the designmap can not be bigger than 6.
                PublicShare.KNMsgBox(20010)
                Exit Sub
            Else
                newZoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * 5 / 4, AddFlow1.Zoom.Y * 5 / 4)
            End If
        End If


        ' An empty centre (0,0) is treated as having no selection. In that case the zoom is set
        ' directly and the selection is scrolled into view; otherwise ZoomPoint zooms around the
        ' selection's centre.
        Dim oCentre As PointF = GetSelectedCentre()
        If oCentre.IsEmpty Then
            AddFlow1.Zoom = newZoom
            m_Selection.EnsureSomethingVisible(False)
        Else
            AddFlow1.ZoomPoint(oCentre, newZoom)
        End If
        AddFlow1.Refresh()
        UpdateBirdView()
    End Sub

    ''' <summary>
    ''' Scales the zoom by in_zoom around pointf, clamped to the range 1/m_s_maximumZoomRatio to
    ''' m_s_maximumZoomRatio. When clamping applies, Y is forced equal to X.
    ''' </summary>
    Private Sub Zoom(ByVal in_zoom As Single, ByVal pointf As PointF)
        Dim newZoom As Lassalle.Flow.Zoom
        newZoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * in_zoom, AddFlow1.Zoom.Y * in_zoom)
        'Check to see if global maximum zoom buttons have been hit.
        If newZoom.X > m_s_maximumZoomRatio Then
            newZoom.X = m_s_maximumZoomRatio
            newZoom.Y = newZoom.X
        ElseIf newZoom.X < (1.0 / m_s_maximumZoomRatio) Then
            newZoom.X = 1.0 / m_s_maximumZoomRatio
            newZoom.Y = newZoom.X
        End If

        ' At a limit the clamped zoom equals the current one, so nothing is scrolled or repainted.
        If AddFlow1.Zoom.X = newZoom.X And AddFlow1.Zoom.Y = newZoom.Y Then Exit Sub

        ' This must run before the new zoom is applied, because CalcAddFlowScrollPosition reads
        ' AddFlow1.Zoom as the old zoom.
        Dim pt As PointF = CalcAddFlowScrollPosition(newZoom, pointf)
        AddFlow1.Zoom = newZoom
        ' The scroll is set to the origin before pt is converted, so PointFToDevice works under
        ' the new zoom from a zero scroll position.
        AddFlow1.ScrollPosition = New System.Drawing.Point
        AddFlow1.ScrollPosition = Point.Round(AddFlow1.PointFToDevice(pt))

        UpdateBirdView()

        AddFlow1.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the point inside rect at fraction t = (rect.Left - client.Left) / (client.Width -
    ''' rect.Width) of its width, and likewise for its height. Zooming by client.Width / rect.Width
    ''' around that point brings rect's left edge onto the client's left edge. For example, with a
    ''' client of 0..1000 and a rect at 250 of width 500, t is 0.5 and the point is 500.
    ''' </summary>
    Private Function GetZoomCenter(ByVal rect As RectangleF) As PointF
        Dim rectClient As RectangleF = AddFlow1.ClientRectangle
        Dim newCenterX As Single = rect.Left + rect.Width / 2
        Dim newCenterY As Single = rect.Top + rect.Height / 2

        ' The guard keeps the divisor positive. A rect as wide as the client or wider simply uses
        ' its own centre.
        If rect.Width < rectClient.Width Then
            newCenterX = newCenterX + (rect.Width * (rect.Left - rectClient.Left) / (rectClient.Width - rect.Width) - rect.Width / 2)
        End If

        If rect.Height < rectClient.Height Then
            newCenterY = newCenterY + (rect.Height * (rect.Top - rectClient.Top) / (rectClient.Height - rect.Height) - rect.Height / 2)
        End If

        Return New PointF(newCenterX, newCenterY)
    End Function

    Private Sub Zoom(ByVal pointStart As PointF, ByVal pointEnd As PointF)
        ' enlarge the client rect
        Dim rect As RectangleF = CreateRatioRect(pointStart, pointEnd, AddFlow1.ClientRectangle)

        ' An empty or degenerate drag gives width 0, which would otherwise divide by zero in the
        ' factor below.
        If rect.Width <= 0 Then Exit Sub

        Zoom(AddFlow1.Size.Width / rect.Width, GetZoomCenter(rect))
    End Sub

    ''' <summary>
    ''' Returns the world top-left that will centre zoomPos after zooming. The new visible size is
    ''' the current world size times old/new zoom. For example, 1000 world units wide and zoom 1 to
    ''' 2 give a half width of 250, so a centre at 600 yields a left edge of 350 and a view of
    ''' 350..850.
    ''' </summary>
    Private Function MicrostationZoomInCalcAddFlowScrollPosition(ByVal newZoom As Lassalle.Flow.Zoom, ByVal zoomPos As PointF) As PointF
        ' Get zoom cahnge coeff for X and Y
        Dim xf As Single = AddFlow1.Zoom.X / newZoom.X
        Dim yf As Single = AddFlow1.Zoom.Y / newZoom.Y

        ' Transform centre to map coordinate
        Dim centreP As PointF = AddFlow1.PointFToAddFlow(zoomPos)

        ' Get rectangle sizes in map coordinate
        Dim rect As RectangleF = AddFlow1.GetClientRectangleFInWorldCoordinates()

        ' Calculating current half width and height
        Dim hWidth As Single = rect.Width * xf / 2.0
        Dim hHeight As Single = rect.Height * yf / 2.0

        Return New PointF(centreP.X - hWidth, centreP.Y - hHeight)
    End Function

    ''' <summary>
    ''' Steps by m_s_zoomRatio with the same clamp and no-change exit as Zoom(Single, PointF). It
    ''' recentres on the clicked point but does not update the bird view.
    ''' </summary>
    Private Sub MicrostationZoomIn(ByVal pointAF As PointF)
        Dim newZoom As Lassalle.Flow.Zoom
        newZoom = New Lassalle.Flow.Zoom(AddFlow1.Zoom.X * m_s_zoomRatio, AddFlow1.Zoom.Y * m_s_zoomRatio)

        'Check to see if global maximum zoom buttons have been hit.
        If newZoom.X > m_s_maximumZoomRatio Then
            newZoom.X = m_s_maximumZoomRatio
            newZoom.Y = newZoom.X
        ElseIf newZoom.X < (1.0 / m_s_maximumZoomRatio) Then
            newZoom.X = 1.0 / m_s_maximumZoomRatio
            newZoom.Y = newZoom.X
        End If

        If AddFlow1.Zoom.X = newZoom.X And AddFlow1.Zoom.Y = newZoom.Y Then Exit Sub

        Dim ptf As PointF = MicrostationZoomInCalcAddFlowScrollPosition(newZoom, pointAF)
        AddFlow1.Zoom = newZoom
        AddFlow1.ScrollPosition = New System.Drawing.Point

        AddFlow1.ScrollPosition = Point.Round(AddFlow1.PointFToDevice(ptf))

        AddFlow1.Refresh()
    End Sub


    ''' <summary>
    ''' Keeps zoomPos at the same screen place. The new left is centre + (oldLeft - centre) *
    ''' old/new. For example, left 0, centre 400 and zoom 1 to 2 give a left of 200, so 400 sits at
    ''' (400-200)*2 = 400 px both before and after.
    ''' </summary>
    Private Function CalcAddFlowScrollPosition(ByVal newZoom As Lassalle.Flow.Zoom, ByVal zoomPos As PointF) As PointF
        ' Get zoom cahnge coeff for X and Y
        Dim xf As Single = AddFlow1.Zoom.X / newZoom.X
        Dim yf As Single = AddFlow1.Zoom.Y / newZoom.Y

        ' Transform centre to map coordinate
        Dim centreP As PointF = AddFlow1.PointFToAddFlow(zoomPos)
        Dim diffX As Single
        Dim diffY As Single
        Dim rect As RectangleF = AddFlow1.GetClientRectangleFInWorldCoordinates()

        diffX = (rect.Left - centreP.X) * xf
        diffY = (rect.Top - centreP.Y) * yf


        Return New PointF(centreP.X + diffX, centreP.Y + diffY)
    End Function

    Private Sub SetPanPosition(ByVal oldPos As PointF, ByVal newPos As PointF)

        Dim xCoord As Integer, yCoord As Integer
        ' Adding old minus new makes the content follow the cursor: dragging from 100 to 130
        ' lowers the scroll by 30.
        xCoord = CInt(AddFlow1.ScrollPosition.X + oldPos.X - newPos.X)
        yCoord = CInt(AddFlow1.ScrollPosition.Y + oldPos.Y - newPos.Y)
        AddFlow1.ScrollPosition = New System.Drawing.Point(xCoord, yCoord)
        AdjustBirdViewFrameLocation()
    End Sub


    ''' <summary>
    ''' Orders the two corners, clips them to sizeRatio, then grows the relatively smaller side
    ''' around its middle so the result has sizeRatio's aspect ratio. For example, with bounds
    ''' 800x400 and a drag of 100..300 by 100..150, the ratios are 0.25 and 0.125. The target height
    ''' is therefore 0.25*400 = 100, so y is widened by 25 each way to 75..175. The growth happens
    ''' after clipping, so the result can reach past the bounds.
    ''' </summary>
    Private Function CreateRatioRect(ByVal pointStart As PointF, ByVal pointEnd As PointF, ByVal sizeRatio As RectangleF) As RectangleF
        If sizeRatio.Width <= 0 Or sizeRatio.Height <= 0 Then Return RectangleF.Empty
        Dim x1 As Single, x2 As Single
        Dim y1 As Single, y2 As Single

        If pointStart.X < pointEnd.X Then
            x1 = pointStart.X
            x2 = pointEnd.X
        Else
            x1 = pointEnd.X
            x2 = pointStart.X
        End If

        If pointStart.Y < pointEnd.Y Then
            y1 = pointStart.Y
            y2 = pointEnd.Y
        Else
            y1 = pointEnd.Y
            y2 = pointStart.Y
        End If

        If x1 < sizeRatio.Left Then x1 = sizeRatio.Left
        If y1 < sizeRatio.Top Then y1 = sizeRatio.Top
        If x2 > sizeRatio.Right Then x2 = sizeRatio.Right
        If y2 > sizeRatio.Bottom Then y2 = sizeRatio.Bottom

        Dim newWidth As Single = x2 - x1
        Dim newHeight As Single = y2 - y1

        Dim ratio1 As Single = newWidth / sizeRatio.Width
        Dim ratio2 As Single = newHeight / sizeRatio.Height

        Dim addon As Single
        If ratio1 > ratio2 Then
            ' Despite its name, newWidth holds the target height in this branch.
            newWidth = ratio1 * sizeRatio.Height
            addon = (newWidth - newHeight) / 2
            y1 -= addon
            y2 += addon
        Else
            newHeight = ratio2 * sizeRatio.Width
            addon = (newHeight - newWidth) / 2
            x1 -= addon
            x2 += addon
        End If

        Return New RectangleF(x1, y1, x2 - x1, y2 - y1)
    End Function


    Private Sub PaintTransparentRect(ByVal rect As RectangleF, ByRef gf As Graphics)
        Dim baseColor As Color = Me.BackColor
        ' Alpha 150 of 255 lets the diagram show through the control's back colour.
        Dim fillColor As Color = Color.FromArgb(150, baseColor.R, baseColor.G, baseColor.B)
        Dim outlineColor As Color = Color.Black
        Using fillBrush As New SolidBrush(fillColor)
            gf.FillRectangle(fillBrush, rect)
        End Using
        Using outlinePen As New Pen(outlineColor)
            gf.DrawRectangle(outlinePen, rect.Left, rect.Top, rect.Width, rect.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Gives the world area that MicrostationZoomIn would show, which is the visible world size
    ''' divided by m_s_zoomRatio and centred on pointAF. Paint draws it as the preview.
    ''' </summary>
    Private Function DefaultZoomArea(ByVal pointAF As PointF) As RectangleF
        Dim rect As RectangleF = AddFlow1.GetClientRectangleFInWorldCoordinates()
        Dim ratio As Single = m_s_zoomRatio
        Dim width As Single = rect.Width / ratio
        Dim height As Single = rect.Height / ratio

        Return New RectangleF(pointAF.X - width / 2.0, pointAF.Y - height / 2.0, width, height)
    End Function


    Private Function RectFToAddFlow(ByVal rectFDevice As RectangleF) As RectangleF
        Dim ptLeftTop As PointF = AddFlow1.PointFToAddFlow(rectFDevice.Location)
        Dim ptRightBottom As PointF = AddFlow1.PointFToAddFlow(New PointF(rectFDevice.Right, rectFDevice.Bottom))
        ' FromLTRB is built from the two converted corners, so the size follows the zoom in use.
        Return RectangleF.FromLTRB(ptLeftTop.X, ptLeftTop.Y, ptRightBottom.X, ptRightBottom.Y)
    End Function

    ''' <summary>
    ''' Draws the zoom preview only while a zoom gesture flag is set and the select mode matches it.
    ''' In zoom-in mode it follows the cursor; in zoom-window mode it spans the drag, reshaped to
    ''' the client's aspect ratio.
    ''' </summary>
    Private Sub AddFlow1_Paint(sender As Object, e As PaintEventArgs) Handles AddFlow1.Paint
        Dim ptDeviceDown As PointF = AddFlow1.PointFToAddFlow(m_ptMouseDown)
        Dim ptDeviceNow As PointF = AddFlow1.PointFToAddFlow(m_ptMouseNow)
        Dim rectF As RectangleF
        If m_onZoom Then
            Select Case m_SelectMode
                Case EnumSelectMode.SelectZoomIn
                    rectF = DefaultZoomArea(ptDeviceNow)
                    PaintTransparentRect(rectF, e.Graphics)
            End Select
        ElseIf m_onZoomWindow Then
            Select Case m_SelectMode
                Case EnumSelectMode.SelectZoomWindow
                    rectF = RectFToAddFlow(CreateRatioRect(m_ptMouseDown, m_ptMouseNow, AddFlow1.ClientRectangle))
                    PaintTransparentRect(rectF, e.Graphics)
            End Select
        End If
    End Sub

    <Flags()>
    Private Enum BirdViewDockLocations As Integer
        UpperLeft = 0
        UpperRight = 1
        LowerLeft = 2
        LowerRight = 3
    End Enum

    ''' <summary>
    ''' Signatures for the control's events. The ByRef parameters in DragDropEventHandler and
    ''' OnBeforePasteEventHandler let a handler hand a value back to the code that raised the event.
    ''' </summary>
    Public Delegate Sub AfterEndTestViewEventHandler(ByVal sender As Object, ByVal in_designMap As DranoTo.KNDesignMap, ByVal in_currentNodeId As String, ByVal in_mode As EnumGraphMode)
    Public Delegate Sub AfterNodesMoveEventHandler(ByVal movedNodes As System.Collections.ArrayList)
    Public Delegate Sub AfterZoomViewEventHandler(ByVal sender As Object, ByVal oldZoomRatio As Single, ByVal newZoomRatio As Single)
    Public Delegate Sub BeforeContextMenuShownEventHandler(ByVal in_menu As System.Windows.Forms.ContextMenuStrip, ByVal in_selection As KNGSelection, ByVal e As System.ComponentModel.CancelEventArgs)
    Public Delegate Sub BirdViewToggledEventHandler(ByVal birdViewVisible As Boolean)
    Public Delegate Sub ClickNodeEventHandler(ByVal in_designmaNode As DranoTo.KNDesignMapNode)
    Public Delegate Sub DblClickEventHandler(ByVal in_designmaNode As DranoTo.KNDesignMapNode)
    Public Delegate Sub DesignMapUpdateEventHandler(ByVal in_currentDesignmap As DranoTo.KNDesignMap)
    Public Delegate Sub DragDropEventHandler(ByVal e As System.Windows.Forms.DragEventArgs, ByRef out_node As DranoTo.KNNode)
    Public Delegate Sub DrawNodeEventHandler(ByVal e As NodeOwnerDrawEventArgs)
    Public Delegate Sub GroupStatusChangeEventHandler(ByVal in_groupID As String, ByVal in_statusExpand As Boolean)
    Public Delegate Sub HiddenBlocksChangeEventHandler(ByVal blocks As System.Collections.ArrayList)
    Public Delegate Sub ObteNixMouseDownEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Delegate Sub ObteNixMouseMoveEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Delegate Sub ObteNixMouseUpEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Delegate Sub ObteNixMouseWheelEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Delegate Sub ListLinkSelectedEventHandler(ByVal in_linkInfo As DranoTo.KNGroupLink.KNGroupLinkItem)
    Public Delegate Sub ModechangeEventHandler(ByVal in_oldMode As EnumGraphMode, ByVal in_newMode As EnumGraphMode, ByVal in_argument As Object)
    Public Delegate Sub OnAfterShowDocsInSearchResultsEventHandler(ByVal sender As Object)
    Public Delegate Sub OnBeforePasteEventHandler(ByVal sender As Object, ByVal in_fromDesignMap As DranoTo.KNDesignMap, ByRef out_continueDefault As Boolean)
    Public Delegate Sub OnBeforeShowDocsInSearchResultsEventHandler(ByVal sender As Object)
    Public Delegate Sub OpenEventHandler(ByVal in_designMapID As String, ByVal in_nodeId As String)
    Public Delegate Sub OpenTestViewEventHandler(ByVal in_designMap As DranoTo.KNDesignMap, ByVal in_currentNodeId As String, ByVal in_mode As EnumGraphMode, ByVal view As DranoTo.KNDesignMapView, ByVal orientation As DranoTo.KNDesignMapView.enumOrientation)
    Public Delegate Sub SelectModeChangeEventHandler(ByVal in_selectMode As EnumSelectMode)
    Public Delegate Sub SelectionChangeEventHandler(ByVal in_currrentSelection As KNGSelection)
    Public Delegate Sub ShowPropertyPageEventHandler(ByVal in_designNode As DranoTo.KNDesignMapNode, ByVal in_isReadOnly As Boolean, ByVal in_forcePopUp As Boolean)
End Class
