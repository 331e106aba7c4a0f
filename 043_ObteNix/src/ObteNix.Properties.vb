' Exposes the public settings and commands of the ObteNix control, and maps most of them onto the
' AddFlow1 diagram canvas and a few shared fields. GraphMode is the central switch: it sets
' read-only state, grid, test flag and background colour, and LinkApplication and SetStatus enter
' their modes through it. Editing options (SetFreeStyle, ManualEdit, ChangeDisplaySetting)
' reconfigure the canvas and redraw every node and link. Persistence runs through Save, which
' records the design map status and the current view layout before saving the map. Export,
' statistics, cursor stacking, zoom/pan state and block placement also go through the same canvas
' and design map fields.
Option Explicit On

Imports System
Imports System.IO
Imports Lassalle.Flow

Imports DranoTo
Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl
#Region "Draw Window"

#End Region





#Region "DesignMap"


    ''' <summary>
    ''' Text shown in StatusLabel; the label is hidden whenever the stored message ends up empty.
    ''' </summary>
    Public Property StatusMessage() As String
        Get
            Return m_statusMessage
        End Get
        Set(ByVal Value As String)
            ' In test mode an empty message is replaced by the localized test-mode text, so the
            ' label stays visible while testing.
            If String.IsNullOrEmpty(Value) And m_TestMode Then
                m_statusMessage = GetLocalizedString("statusTestMode")
            Else
                m_statusMessage = Value
            End If

            If String.IsNullOrEmpty(m_statusMessage) Then
                Me.StatusLabel.Text = ""
                Me.StatusLabel.Visible = False
            Else
                Me.StatusLabel.Text = m_statusMessage
                Me.StatusLabel.Visible = True
                ' Update forces an immediate repaint, so the message appears even when the caller
                ' goes on to do long work on the UI thread.
                Me.StatusLabel.Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the modifier keys (Shift, Ctrl, Alt) held at the moment of the call; nothing is
    ''' cached.
    ''' </summary>
    Public ReadOnly Property AddFlowKey() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Control.ModifierKeys
        End Get
    End Property

    Public Property OwnerDraw() As Boolean
        Get
            Return Me.AddFlow1.OwnerDraw
        End Get
        Set(ByVal value As Boolean)
            Me.AddFlow1.OwnerDraw = value
        End Set
    End Property

    Public Property AutoHighlightSelection() As Boolean
        Get
            Return m_autoHighlighSelection
        End Get
        Set(ByVal value As Boolean)
            m_autoHighlighSelection = value
        End Set
    End Property
    Public Property ShowScrollBar() As Boolean
        Get
            Return Me.AddFlow1.AutoScroll
        End Get
        Set(ByVal value As Boolean)
            Me.AddFlow1.AutoScroll = value
        End Set
    End Property

    ''' <summary>
    ''' True when the drawn area would be too large. Example: a 10000 x 10000 graph at zoom 1 gives
    ''' 100,000,000, which is above 95,000,000, so the result is True; at zoom 0.9 on both axes it
    ''' gives 81,000,000, so the result is False.
    ''' </summary>
    Public ReadOnly Property IsOverPictureSize As Boolean
        Get
            Dim size = Me.GetGraphSize(True, False)

            Dim a As Single = size.Height * size.Width * Me.AddFlow1.Zoom.X * Me.AddFlow1.Zoom.Y
            If a > 95000000 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parameterized property holding the names of blocks that are forced hidden. The setter keeps
    ''' only names that exist among the design map nodes. With clearSelection False, the new names
    ''' are appended to the current list. The canvas refreshes only when Value is not Nothing, but
    ''' the selection is re-synced and both events fire in every case.
    ''' </summary>
    Public Property EnforceHiddenBlocks(Optional ByVal clearSelection As Boolean = True) As System.Collections.ArrayList
        Get
            Return m_EnforceInVisibleBlocks
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            If clearSelection Then
                m_EnforceInVisibleBlocks.Clear()
            End If
            If Value IsNot Nothing Then
                Dim scriptname As String
                For Each scriptname In Value
                    ' Names with no matching node are dropped without notice, so the list never
                    ' refers to a missing block.
                    If Me.m_designMap.Nodes(scriptname) IsNot Nothing Then
                        m_EnforceInVisibleBlocks.Add(scriptname)
                    End If
                Next
                Me.Refresh(False)
            End If

            Me.m_Selection.SetSelection()

            RaiseEvent HiddenBlocksChange(m_EnforceInVisibleBlocks)
            RaiseEvent SelectionChange(m_Selection)
        End Set
    End Property


    Public Property Closure() As KNCustomziedFilter
        Get
            Return Me.m_closure
        End Get
        Set(ByVal value As KNCustomziedFilter)
            m_closure = value
        End Set
    End Property
    Public Property GroupLayOut() As Boolean
        Get
            Return m_GroupLayOut
        End Get
        Set(ByVal value As Boolean)
            m_GroupLayOut = value
        End Set
    End Property


    Public Property CompactMode() As Boolean
        Get
            Return m_CompactMode
        End Get
        Set(ByVal value As Boolean)
            m_CompactMode = value
            ' Writes straight to the m_Settings field rather than the lazy Settings property, so
            ' m_Settings must already exist before this setter runs.
            Me.m_Settings.DefBlock.CompactMode = value
        End Set
    End Property

    Public Property DesignMap() As KNDesignMap
        Get
            Return m_designMap
        End Get
        Set(ByVal value As KNDesignMap)
            m_designMap = value
        End Set
    End Property

    ''' <summary>
    ''' Returns only the horizontal zoom factor; any separate vertical zoom is not reflected.
    ''' </summary>
    Public ReadOnly Property ZoomRate As Single
        Get
            Return Me.AddFlow1.Zoom.X
        End Get
    End Property

    ''' <summary>
    ''' Returns the linker only while the control waits for an application link; in any other mode
    ''' it returns Nothing, even if a linker is stored.
    ''' </summary>
    Public ReadOnly Property ApplicationLiner() As ApplicationLinker
        Get
            If m_GraphMode = EnumGraphMode.WaitForApplicationLinkerMode Then
                Return m_AppLinker
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Property IsFreeStyle As Boolean
        Get
            Return m_IsFreeStyle
        End Get
        Set(ByVal Value As Boolean)
            m_IsFreeStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' With Value True, nodes become movable, and resizable too unless moveOnly is set; handles and
    ''' link stretching are turned on. With Value False, the canvas is reset only if free style was
    ''' on, and node moving stays enabled. Both flags are stored in either case.
    ''' </summary>
    Public Sub SetFreeStyle(ByVal Value As Boolean, Optional moveOnly As Boolean = False)
        If Value Then
            If moveOnly = False Then
                Me.AddFlow1.DefNodeProp.XMoveable = True
                Me.AddFlow1.DefNodeProp.YMoveable = True
                Me.AddFlow1.DefNodeProp.XSizeable = True
                Me.AddFlow1.DefNodeProp.YSizeable = True
                Me.AddFlow1.CanSizeNode = True
                Me.AddFlow1.CursorSetting = Lassalle.Flow.CursorSetting.AutoCursor
            Else
                Me.AddFlow1.DefNodeProp.XMoveable = True
                Me.AddFlow1.DefNodeProp.YMoveable = True
                Me.AddFlow1.DefNodeProp.XSizeable = False
                Me.AddFlow1.DefNodeProp.YSizeable = False
                Me.AddFlow1.CanSizeNode = False
                Me.AddFlow1.CursorSetting = Lassalle.Flow.CursorSetting.AutoCursor
            End If

            Me.AddFlow1.SelectionHandleSize = Lassalle.Flow.HandleSize.Small
            Me.AddFlow1.CanStretchLink = True
            Me.AddFlow1.CanMoveNode = True
            Me.AddFlow1.DisplayHandles = True

            m_IsFreeStyle = Value
            m_freeStyleMoveOnly = moveOnly
        Else
            ' The guard stops a plain fixed-layout call from overwriting canvas settings that were
            ' never changed to free style.
            If m_IsFreeStyle Then
                Me.AddFlow1.DefNodeProp.XMoveable = False
                Me.AddFlow1.DefNodeProp.YMoveable = False

                Me.AddFlow1.DefNodeProp.XSizeable = False
                Me.AddFlow1.DefNodeProp.YSizeable = False

                Me.AddFlow1.SelectionHandleSize = Lassalle.Flow.HandleSize.Small

                Me.AddFlow1.CanSizeNode = False
                Me.AddFlow1.CanStretchLink = False
                Me.AddFlow1.CanMoveNode = True
                Me.AddFlow1.CursorSetting = Lassalle.Flow.CursorSetting.AutoCursor

                Me.AddFlow1.DisplayHandles = False
            End If
            m_IsFreeStyle = Value
            m_freeStyleMoveOnly = moveOnly
        End If
    End Sub

    Public Property ShowBirdView As Boolean
        Get
            Return m_ShowBirdView
        End Get
        Set(ByVal Value As Boolean)
            m_ShowBirdView = Value
        End Set
    End Property


    Public Property AllowLabelEdit As Boolean
        Get
            Return Me.AddFlow1.CanLabelEdit
        End Get
        Set(ByVal Value As Boolean)
            Me.AddFlow1.CanLabelEdit = Value
        End Set
    End Property

    ''' <summary>
    ''' True enables link stretching; False disables both drawing and stretching links. The setter
    ''' then refreshes every node's display status and redraws it. Each link is reached through the
    ''' in-links of its destination node, so it is drawn once per pass.
    ''' </summary>
    Public Property ManualEdit As Boolean
        Get
            Return m_ManualEdit
        End Get
        Set(ByVal Value As Boolean)
            m_ManualEdit = Value
            If m_ManualEdit Then
                Me.AddFlow1.CanStretchLink = True
            Else
                Me.AddFlow1.CanDrawLink = False
                Me.AddFlow1.CanStretchLink = False
            End If
            Dim node As KNGNode
            Dim link As KNGLink
            For Each node In AddFlow1.Nodes
                node.SetDisPlayStatus()
                For Each link In node.InLinks
                    If m_ManualEdit Then
                        ' In manual mode the stored bend points are discarded, so Draw re-routes
                        ' every incoming link from its end nodes.
                        link.Points.Clear()
                    End If
                    link.Draw()
                Next
            Next
        End Set
    End Property


    ''' <summary>
    ''' Name of the current view, or an empty string when there is none. The setter resolves the
    ''' name with GetView, which may yield Nothing, and then calls LoadView.
    ''' </summary>
    Public Property View As String
        Get
            If m_view Is Nothing Then
                Return ""
            Else
                Return m_view.Name
            End If

        End Get
        Set(ByVal Value As String)
            m_view = GetView(Value)
            LoadView()
        End Set
    End Property

    Public Property ShowToolTip() As Boolean
        Get
            Return m_showToolTipEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_showToolTipEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Attaches or detaches an application linker. The background colour is set after GraphMode
    ''' because the GraphMode setter resets the colour to the default; reversing the order would
    ''' lose the linker colour.
    ''' </summary>
    Public Sub LinkApplication(ByVal in_Linker As ApplicationLinker)
        m_AppLinker = in_Linker
        If m_AppLinker IsNot Nothing Then
            Me.GraphMode = EnumGraphMode.WaitForApplicationLinkerMode

            Me.AddFlow1.BackColor = m_AppLinker.GetBackgroundColor()
        Else
            Me.GraphMode = EnumGraphMode.DesignMode

            Me.AddFlow1.BackColor = m_DefBackColor
        End If
    End Sub
    ''' <summary>
    ''' Stores the status to apply and switches the control into the mode that waits to set it.
    ''' </summary>
    Public Sub SetStatus(ByVal in_setStatus As KNStatus)
        Me.GraphMode = EnumGraphMode.WaitForSetStatus
        m_Status = in_setStatus
    End Sub

    ''' <summary>
    ''' Loads a cursor from an embedded manifest resource of this assembly. Any failure, including a
    ''' missing resource, is swallowed and the function returns Nothing.
    ''' </summary>
    Private Function LoadCursor(ByVal resourceName As String) As System.Windows.Forms.Cursor
        Try
            Dim currentAsm As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(Me.GetType())
            Dim stream As System.IO.Stream = currentAsm.GetManifestResourceStream(resourceName)

            Return New System.Windows.Forms.Cursor(stream)
        Catch e As Exception

        End Try
    End Function

    ''' <summary>
    ''' Loaded once from localized resources on first read and cached afterwards.
    ''' </summary>
    Public ReadOnly Property MultiLinkText() As String
        Get
            If m_MultiLinkText Is Nothing Then
                m_MultiLinkText = GetLocalizedString("strLinks")
            End If
            Return m_MultiLinkText
        End Get
    End Property



    Public Property ShowLinkText() As Boolean
        Get
            Return m_ShowLinkText
        End Get
        Set(ByVal value As Boolean)
            m_ShowLinkText = value
        End Set
    End Property
    ''' <summary>
    ''' Exports the diagram as a metafile. The timer is stopped, the list table hidden, the grid
    ''' turned off, the scroll position reset to the origin and the selection cleared, so none of
    ''' these appear in the image. The grid, scroll position and timer are restored afterwards; the
    ''' cleared selection is not. in_forPrint changes only the last export flag.
    ''' </summary>
    Public Function ExportMetafile(Optional ByVal in_forPrint As Boolean = False) As System.Drawing.Imaging.Metafile
        Me.Timer1.Stop()
        Me.Hidelisttable()

        Dim draw As Boolean = Me.AddFlow1.Grid.Draw

        If draw Then
            Me.AddFlow1.Grid.Draw = False
        End If
        Dim pos As System.Drawing.Point = Me.AddFlow1.ScrollPosition
        Me.AddFlow1.ScrollPosition = New Point(0, 0)

        If Me.AddFlow1.SelectedItems.Count > 0 Then
            m_Selection.SelectNone()
        End If
        Dim meta As System.Drawing.Imaging.Metafile

        If in_forPrint Then
            meta = Me.AddFlow1.ExportMetafile(False, True, True, True, True)
        Else
            meta = Me.AddFlow1.ExportMetafile(False, True, True, True, False)
        End If

        If draw Then
            Me.AddFlow1.Grid.Draw = True
        End If

        Timer1.Start()
        Me.AddFlow1.ScrollPosition = pos

        Return meta
    End Function
    ''' <summary>
    ''' Clipboard variant: it hides the timer-driven overlays and the grid like ExportMetafile, but
    ''' keeps the scroll position and selection and passes a different set of export flags.
    ''' </summary>
    Public Function ExportMetafileForClipBoard() As System.Drawing.Imaging.Metafile
        Me.Timer1.Stop()
        Me.Hidelisttable()

        Dim draw As Boolean = Me.AddFlow1.Grid.Draw
        If draw Then
            Me.AddFlow1.Grid.Draw = False
        End If

        Dim meta As System.Drawing.Imaging.Metafile = Me.AddFlow1.ExportMetafile(True, True, False, False, False)

        If draw Then
            Me.AddFlow1.Grid.Draw = True
        End If
        Me.Timer1.Start()

        Return meta
    End Function

    ''' <summary>
    ''' Builds counts for the current design map and its view, and returns Nothing when no design
    ''' map is loaded. Document and project details become empty strings when missing.
    ''' </summary>
    Public ReadOnly Property Statistic() As DesignViewStatistic
        Get
            Dim result As New DesignViewStatistic

            If m_designMap Is Nothing Then
                Return Nothing
            End If

            result.Name = m_designMap.Name
            If m_designMap.Document Is Nothing Then
                result.Editor = ""
                result.CheckOutMachine = ""
                result.CreateTime = ""
            Else
                result.Editor = m_designMap.Document.Editor
                result.CheckOutMachine = m_designMap.Document.CheckOutMachine
                result.CreateTime = FormatTime(m_designMap.Document.CreateTime)
            End If

            If Me.m_designMap.Project Is Nothing Then
                result.ProjectPath = ""
            Else
                result.ProjectPath = Me.m_designMap.Project.DisplayName
            End If

            result.DMLinks = Me.m_designMap.Links.Count
            result.DMNodes = Me.m_designMap.Nodes.Count
            result.Filters = m_Filter


            Dim owner As KNGNode
            Dim link As KNGLink
            For Each owner In Me.AddFlow1.Nodes

                ' Each group counts as one view node. View-only groups are tallied under the
                ' "Filter DesignMap" category and as filtered-in; other groups are tallied by
                ' their node type. Links entering a group are not counted.
                If TypeOf owner Is KNGGroup Then
                    result.ViewNodes += 1
                    If TypeOf (owner) Is ViewOnlyGroup Then
                        result.CountOneNode("Filter DesignMap")
                        result.NodesFilterIn += 1
                    Else
                        If owner.DesignMapNode IsNot Nothing Then
                            If owner.KNNode IsNot Nothing Then
                                If owner.KNNode.NodeType IsNot Nothing Then
                                    result.CountOneNode(owner.KNNode.NodeType.DisplayName)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' A node shown several times shares a Brothers list, and only the first entry
                    ' is counted, so a node with three copies adds one to ViewNodes.
                    If (owner.Brothers IsNot Nothing) AndAlso owner.Brothers(0) Is owner Then
                        result.ViewNodes += 1
                        If owner.OnlyForView Then
                            result.NodesFilterIn += 1
                        ElseIf owner.BeenOwned Then
                            result.NodesOwned += 1
                        End If

                        If owner.DesignMapNode IsNot Nothing Then
                            If owner.KNNode IsNot Nothing Then
                                If owner.KNNode.NodeType IsNot Nothing Then
                                    result.CountOneNode(owner.KNNode.NodeType.DisplayName)
                                End If
                            End If
                        End If
                    End If
                    For Each link In owner.InLinks
                        ' Links that start at a group are skipped, and only links backed by a
                        ' KNLink are counted.
                        If link.Org.IsGroup = False Then
                            If link.KNLink IsNot Nothing Then
                                result.ViewLinks += 1
                                If link.OnlyForView Then
                                    result.LinksFilterIn += 1
                                End If

                                If link.KNLink IsNot Nothing Then
                                    If link.KNLink.LinkType IsNot Nothing Then
                                        result.CountOneLink(link.KNLink.LinkType.Name)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' in_time holds seconds since 1/1/1970, and "0" or an empty string gives "N/A". Example: "60"
    ''' times 10,000,000 ticks per second is 600,000,000 ticks, which gives 00:01:00 on 1/1/1970
    ''' before KNTime converts it to local time.
    ''' </summary>
    Private Function FormatTime(ByRef in_time As String) As String
        If in_time = "0" Or in_time = "" Then
            Return "N/A"
        Else
            Dim timer As New KNTime
            Return KNTime.GetLocalTime((CDate("1/1/1970 00:00:00")).Add(New TimeSpan(CLng(in_time) * 10000000)))
        End If
    End Function
    Public Property Filter() As KNDesignMapFilter
        Get
            Return m_Filter
        End Get
        Set(ByVal Value As KNDesignMapFilter)
            m_Filter = Value
        End Set
    End Property


    Public ReadOnly Property IsTesting() As Boolean
        Get
            Return m_TestMode
        End Get
    End Property
    ''' <summary>
    ''' The setter calls ChangeOrientation only when the value differs; it does not assign
    ''' m_Orientation itself.
    ''' </summary>
    Public Property Orientation() As KNDesignMapView.enumOrientation
        Get
            Return m_Orientation
        End Get
        Set(ByVal Value As KNDesignMapView.enumOrientation)
            If Value <> m_Orientation Then
                ChangeOrientation(m_Orientation, Value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Sets read-only state, grid and test flag for each mode. Modes not listed here leave
    ''' read-only state and grid as they were. The test flag is cleared first, so only impact
    ''' analysis and test mode end with it set.
    ''' </summary>
    Public Property GraphMode() As EnumGraphMode
        Get
            Return m_GraphMode
        End Get
        Set(ByVal Value As EnumGraphMode)
            m_TestMode = False

            Select Case Value
                Case EnumGraphMode.DesignMode
                    Me.AddFlow1.BackColor = m_DefBackColor

                    m_IsReadOnly = False
                    Me.ShowGrid = True

                Case EnumGraphMode.ImpactAnalysisMode
                    m_IsReadOnly = True

                    Me.ShowGrid = False
                    'in impact analysis mode -> readonly and grid = false
                    m_TestMode = True

                Case EnumGraphMode.TestMode
                    m_IsReadOnly = True
                    Me.ShowGrid = False
                    m_TestMode = True

                Case EnumGraphMode.ViewOnlyMode
                    m_IsReadOnly = True
                    Me.ShowGrid = False

                Case EnumGraphMode.ReadOnlyMode
                    m_IsReadOnly = True
                    Me.ShowGrid = False

                Case EnumGraphMode.OutlineMode
                    Me.ShowGrid = False
                    m_IsReadOnly = True
            End Select

            ' This runs after the Select, so it overrides the colour set by any case: OldLace in
            ' the test modes, the default colour otherwise.
            If m_TestMode Then
                Me.AddFlow1.BackColor = Color.OldLace
            Else
                Me.AddFlow1.BackColor = m_DefBackColor
            End If

            ' Reassigning the stored message re-applies the test-mode placeholder rule with the
            ' new test flag.
            Me.StatusMessage = m_statusMessage

            ' The refresh and the Modechange event happen only on an actual change; setting the
            ' same mode again still reapplies the settings above.
            If m_GraphMode <> Value Then
                Dim old As EnumGraphMode = m_GraphMode
                m_GraphMode = Value

                Me.AddFlow1.Refresh()

                RaiseEvent Modechange(old, m_GraphMode, Nothing)

            End If
        End Set
    End Property

    Public Property DesignMapChanged() As Boolean
        Get
            Return m_DesignMapChanged
        End Get
        Set(ByVal value As Boolean)
            ' Every assignment saves the map and raises DesignMapUpdate, even when the flag does
            ' not change.
            _setDesignMapChanged(value, True)
        End Set
    End Property

    Private Sub _setDesignMapChanged(ByVal value As Boolean, ByVal saveXML As Boolean)
        ' In read-only mode the flag is forced to False, whatever value was requested.
        If m_IsReadOnly Then
            m_DesignMapChanged = False
        ElseIf value <> m_DesignMapChanged Then
            m_DesignMapChanged = value
        End If

        If saveXML Then
            Save()
        End If

        RaiseEvent DesignMapUpdate(m_designMap)
    End Sub
    Public Property AllowGroup() As Boolean
        Get
            Return Me.m_AllowGroup
        End Get
        Set(ByVal Value As Boolean)
            Me.m_AllowGroup = Value
        End Set
    End Property

    Public Property AllowTest() As Boolean
        Get
            Return m_AllowTest
        End Get
        Set(ByVal Value As Boolean)
            m_AllowTest = Value
        End Set
    End Property

    ''' <summary>
    ''' Also stores the colour as the default, so later GraphMode changes restore this colour rather
    ''' than an older one.
    ''' </summary>
    Public Property BackColor() As System.Drawing.Color
        Get
            Return Me.AddFlow1.BackColor
        End Get
        Set(ByVal value As Color)
            m_DefBackColor = value
            Me.AddFlow1.BackColor = value
        End Set
    End Property


    Public Property ZoomRatio() As Single
        Get
            Return m_s_zoomRatio
        End Get
        Set(ByVal value As Single)
            m_s_zoomRatio = value
        End Set
    End Property
    Public Property MaximumZoomRatio() As Single
        Get
            Return m_s_maximumZoomRatio
        End Get
        Set(ByVal value As Single)
            m_s_maximumZoomRatio = value
        End Set
    End Property
    'Methods zoom

    Public ReadOnly Property IsOnPan() As Boolean
        Get
            Return m_onPan
        End Get
    End Property

    Public ReadOnly Property IsOnZoom() As Boolean
        Get
            ' True both during an active zoom gesture and while a zoom-in or zoom-out select mode
            ' is set.
            Return m_onZoom Or m_SelectMode = EnumSelectMode.SelectZoomIn Or m_SelectMode = EnumSelectMode.SelectZoomOut
        End Get
    End Property

    Public ReadOnly Property IsOnZoomWindow() As Boolean
        Get
            Return m_onZoomWindow Or m_SelectMode = EnumSelectMode.SelectZoomWindow
        End Get
    End Property

    ''' <summary>
    ''' Clears the gesture state. The cursor is popped only if a pan was active, which keeps the
    ''' cursor stack matched with the push made for the pan.
    ''' </summary>
    Private Sub CleanupZoomPan()
        m_ptFirstDown = Point.Empty
        m_ptMouseDown = Point.Empty
        m_ptMouseNow = Point.Empty

        If m_onPan = True Then
            m_onPan = False
            Me.ResetCursor()
        End If

        m_onZoom = False
        m_onZoomWindow = False
        m_mouseMoved = False

        Me.AddFlow1.Refresh()
    End Sub

    ''' <summary>
    ''' Only SelectNormal makes the canvas ignore mouse drags; every other mode, None included, maps
    ''' to ZoomWindow. Any gesture in progress is cancelled before listeners are told of the change.
    ''' </summary>
    Public Property SelectMode() As EnumSelectMode
        Get
            Return m_SelectMode
        End Get
        Set(ByVal Value As EnumSelectMode)
            m_SelectMode = Value

            Select Case value
                Case EnumSelectMode.SelectZoomWindow
                    Me.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.ZoomWindow

                Case EnumSelectMode.SelectNormal
                    Me.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.DoNothing

                Case EnumSelectMode.None
                    Me.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.ZoomWindow

                Case Else
                    Me.AddFlow1.MouseAction = Lassalle.Flow.MouseAction.ZoomWindow
            End Select

            CleanupZoomPan()

            RaiseEvent SelectModeChange(value)
        End Set
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return m_IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_IsReadOnly = Value
        End Set
    End Property

    Public WriteOnly Property ShowGrid() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                ' The grid spacing is 15 points converted to pixels; at 96 DPI that is 96*15/72 =
                ' 20 pixels on each axis.
                Me.AddFlow1.Grid.Size = New Size(CInt(g_DpiX * 15 / 72), CInt(g_DpiY * 15 / 72))
                Me.AddFlow1.Grid.Style = Lassalle.Flow.GridStyle.Dots
                Me.AddFlow1.Grid.Color = System.Drawing.Color.FromArgb(255, 230, 230, 230)
                Me.AddFlow1.Grid.Draw = True
            Else
                Me.AddFlow1.Grid.Draw = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the designer's property grid. The getter creates default settings on first
    ''' access, so it never returns Nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Settings() As KNSettings
        Get
            If m_Settings Is Nothing Then
                m_Settings = New KNSettings()
            End If

            Return m_Settings
        End Get
        Set(ByVal Value As KNSettings)
            m_Settings = Value
        End Set
    End Property


    Public ReadOnly Property Selection() As KNGSelection
        Get
            Return m_Selection
        End Get
    End Property

    ''' <summary>
    ''' Pushes the current cursor so ResetCursor can restore it; each call must be matched by one
    ''' ResetCursor.
    ''' </summary>
    Public Function SetNewCursor(ByVal newCursor As System.Windows.Forms.Cursor) As Object
        m_cursors.Push(Me.AddFlow1.Cursor)
        Me.AddFlow1.Cursor = newCursor
    End Function

    ''' <summary>
    ''' Restores the cursor saved by the last SetNewCursor; on an empty stack it does nothing.
    ''' </summary>
    Public Sub ResetCursor()
        If m_cursors.Count = 0 Then
            Exit Sub
        End If

        Dim oldCursor As Object = m_cursors.Pop()

        If oldCursor IsNot Nothing Then
            Me.AddFlow1.Cursor = DirectCast(oldCursor, System.Windows.Forms.Cursor)
        End If
    End Sub

    Public Sub HideBuildInMenuItem(ByVal in_ID As EnumMenu)
        m_MenuItems.RemoveMenu(in_ID)
    End Sub


    ''' <summary>
    ''' Applies a display setting to every block, with a default-named setting when none is given.
    ''' The control is hidden during the update and shown again at the end, so intermediate redraws
    ''' are not seen.
    ''' </summary>
    Public Sub ChangeDisplaySetting(ByVal in_setting As KNCustomizedDisplaySetting, ByVal manualLayout As Boolean)
        Me.Visible = False

        Dim defaultViewName As Object = GetLocalizedString("DefaultViewName")
        If in_setting Is Nothing Then
            in_setting = New KNCustomizedDisplaySetting()
            in_setting.Name = CStr(defaultViewName)
        End If
        m_Settings.DefBlockDisplayInfo = in_setting

        ' Automatic layout: leave free style, stop manual link editing, drop user sizes, then lay
        ' out again.
        If manualLayout = False Then
            'self layout
            Me.SetFreeStyle(False)
            Me.ManualEdit = False

            Dim block As KNGNode
            For Each block In Me.AddFlow1.Nodes
                block.UserResized = False
                block.Draw()
            Next

            Me.RedrawLayout()
        Else
            ' Manual layout keeps the move-only choice. Every block and the layout defaults get
            ' the setting's default size before RedrawLayout runs.
            Me.SetFreeStyle(False, m_freeStyleMoveOnly)
            Me.ManualEdit = False

            Dim block As KNGNode
            For Each block In Me.AddFlow1.Nodes
                block.UserResized = False
                block.Size = in_setting.DefaultSize
            Next

            Me.m_LayOut.Config.DefBlock.Normal.Size = in_setting.DefaultSize

            Me.RedrawLayout()
            Dim link As KNGLink
            For Each block In Me.AddFlow1.Nodes
                block.Draw()
                For Each link In block.OutLinks
                    ' Outgoing links with bend points (more than two points) are switched to the
                    ' line-segment style.
                    If link.Points.Count > 2 Then
                        link.Line.Style = lassalle.Flow.LineStyle.Lines
                    End If
                Next
            Next
            ' Turning manual edit back on clears each link's bend points and redraws it, per the
            ' ManualEdit setter.
            Me.ManualEdit = True
        End If


        Me.m_Selection.SetSelection()

        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Saves the current layout under a view name, creating the view if the name is new. The view
    ''' returned by KNGView.Save is added to the map only when new, so an existing name is updated
    ''' in place, not duplicated. The whole map is then saved.
    ''' </summary>
    Public Function SaveView(ByVal in_ViewName As String, Optional ByVal in_manualEdit As Boolean = True) As KNDesignMapView
        Dim graphView As New KNGView(Me)

        Dim view As KNDesignMapView = Me.GetView(in_ViewName)
        Dim isnew As Boolean = False
        If view Is Nothing Then
            view = New KNDesignMapView(Me.m_designMap)
            view.Name = in_ViewName
            isnew = True
        End If

        view = graphView.Save(view, in_manualEdit)
        If isnew Then
            m_designMap.Views.Add(view)
        End If

        Me.Save()

        Return view
    End Function


    ''' <summary>
    ''' Persists only when editable and a document is loaded. The map status becomes LocallyModified
    ''' if changed and Impacted otherwise, and the current view's layout is saved first. Returns
    ''' True in every case.
    ''' </summary>
    Public Function Save() As Boolean
        If Not m_IsReadOnly And Not m_Document Is Nothing Then
            If m_DesignMapChanged = True Then
                m_designMap.Status = KNDesignMap.LocalStatus.LocallyModified
            Else
                m_designMap.Status = KNDesignMap.LocalStatus.Impacted
            End If

            If Not m_view Is Nothing Then
                Dim graphView As New KNGView(Me)

                graphView.Save(m_view, m_ManualEdit)
            End If


            Me.m_designMap.Save()

            Return True
        Else

            Return True
        End If
    End Function
    ''' <summary>
    ''' Same steps as Save(), but the design map is saved under in_Name, and nothing is returned.
    ''' </summary>
    Public Sub Save(ByVal in_Name As String)
        If Not m_IsReadOnly And Not m_Document Is Nothing Then
            If m_DesignMapChanged = True Then
                m_designMap.Status = KNDesignMap.LocalStatus.LocallyModified
            Else
                m_designMap.Status = KNDesignMap.LocalStatus.Impacted
            End If

            If Not m_view Is Nothing Then
                Dim graphView As New KNGView(Me)

                graphView.Save(m_view, m_ManualEdit)
            End If

            Me.m_designMap.Save(in_Name)

        End If

    End Sub

    ''' <summary>
    ''' Group blocks are refused with a message, returning Nothing, when grouping is not allowed.
    ''' Component blocks save the map and show a progress message before placement, and the message
    ''' is cleared afterwards.
    ''' </summary>
    Public Function PlaceBlock(ByVal in_BlockType As KNNodeType, ByVal In_addtoGroup As Boolean, ByVal in_Location As System.Drawing.PointF) As KNGNode
        If in_BlockType.IsGroup And Not m_AllowGroup Then
            KNMsgBox(20125)
            Return Nothing
        End If

        If in_BlockType.IsComponent Then
            Me.Save(False)
            DisplayMessage(20121)
        End If

        Dim Node As KNGNode = m_PlaceBlock(in_BlockType, In_addtoGroup, in_Location)

        ClearMessage()

        Return Node
    End Function
    ''' <summary>
    ''' Looks up the block type by name, then applies the same checks as the type-based overload.
    ''' </summary>
    Public Function PlaceBlock(ByVal in_BlockTypeName As String, ByVal In_addtoGroup As Boolean, ByVal in_location As System.Drawing.PointF) As KNGNode
        Dim type As KNNodeType = g_nodeTypes.GetNodeTypeByName(in_BlockTypeName)
        Return PlaceBlock(type, In_addtoGroup, in_location)
    End Function
    ''' <summary>
    ''' Places an existing node object directly, without the group and component checks of the other
    ''' overloads.
    ''' </summary>
    Public Function PlaceBlock(ByVal in_BlockObject As KNNode, ByVal In_addtoGroup As Boolean, ByVal in_Location As System.Drawing.PointF) As KNGNode
        Return m_PlaceBlock(in_BlockObject, In_addtoGroup, in_Location)
    End Function

#End Region

End Class
