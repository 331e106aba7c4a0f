' Builds and maintains the diagram on the AddFlow1 canvas from the control's design map
' (m_designMap), and handles placing blocks, pasting design maps from the clipboard, syncing the
' graph with the map, zooming and loading saved views. Show is the main rebuild: it creates a
' fresh KNGItems, builds graph nodes and links from the map, and then either runs the group layout
' or restores or creates a default view before drawing everything. Canvas edits are wrapped in
' GraphBeginUpdate and GraphEndUpdate, which share the tb flag, so each begin must be paired with
' one end. m_working stays true while a rebuild is running, and edits such as placing, pasting or
' re-rooting set DesignMapChanged.
Imports DranoTo
Imports System.Drawing.Printing
Imports Lassalle.Flow
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

#Region "fields"

#End Region

#Region "public method"
    ''' <summary>
    ''' Refreshes the CPM tree and finds the CPM for the tree node, then creates a common-practice
    ''' group block for it through m_KNGItems. In manual edit the block goes to the requested spot;
    ''' otherwise RedrawLayout positions it. The canvas update bracket closes before the block is
    ''' oriented, expanded and selected.
    ''' </summary>
    Public Function PlaceBlock(ByVal in_CPMTreeNode As DranoTo.KNCPMTreeNode, ByVal in_location As System.Drawing.PointF) As KNGNode
        DisplayMessage(20122)
        GraphBeginUpdate()
        Save(False)
        PublicShare.g_system.GetCPMTree()
        Dim l_cpm As DranoTo.KNCPM = DranoTo.KNCPMTree.GetCPM(in_CPMTreeNode)
        Dim l_CP As KNGCommonPractices = m_KNGItems.newCP(l_cpm)
        If m_ManualEdit Then
            ' This test is true only when both coordinates are zero, and then the last mouse
            ' position is used. For example (0,0) places the block at the mouse, (-1,50) goes to
            ' the next branch, and (120,80) is used as given.
            If in_location.X = in_location.Y And in_location.X = 0 Then
                l_CP.Location = m_MouseLocation
            ElseIf in_location.X = -1 Then
                ' Stacks the block below the existing graph at the layout's left margin. For
                ' example, a graph 400 high with a BlocksDistance height of 40 gives Y = 440.
                l_CP.Location = New PointF(m_LayOut.Margin.X, GetGraphSize(False, True).Height + m_LayOut.Config.CurrentSetting.BlocksDistance.Height)
            Else
                l_CP.Location = in_location
            End If
        Else
            RedrawLayout()
        End If

        ' Both the collapsed and the expanded positions start at the placed location.
        l_CP.CollapseLocation = l_CP.Location
        l_CP.ExpandedLocation = l_CP.Location
        GraphEndUpdate()

        ' The orientation is set before Expand, so the new block expands using the control's
        ' current orientation.
        l_CP.Orientation = m_Orientation
        l_CP.Expand()
        ClearMessage()

        m_Selection.SetSelection(l_CP)
        m_Selection.BringIntoView()
        DesignMapChanged = True
        Return l_CP
    End Function

    ''' <summary>
    ''' Place a block into graph
    ''' </summary>
    ''' <param name="in_BlockType">Block Type</param>
    ''' <param name="In_addtoGroup">indicate the new node should be "covered" by current CP</param>
    Public Function PlaceBlockAndLink(ByVal in_BlockType As DranoTo.KNNodeType, ByVal In_addtoGroup As Boolean) As Boolean
        ' The three overloads only forward to m_PlaceBlockAndLink. They differ in whether the
        ' block is named by a type enum, a type name string or an existing node object.
        Return m_PlaceBlockAndLink(in_BlockType, In_addtoGroup)

    End Function
    Public Function PlaceBlockAndLink(ByVal in_BlockTypeName As String, ByVal In_addtoGroup As Boolean) As Boolean
        Return m_PlaceBlockAndLink(in_BlockTypeName, In_addtoGroup)

    End Function
    Public Function PlaceBlockAndLink(ByVal in_BlockObject As DranoTo.KNNode, ByVal In_addtoGroup As Boolean) As Boolean
        Return m_PlaceBlockAndLink(in_BlockObject, In_addtoGroup)
    End Function

    ''' <summary>
    ''' Wrappers that delegate graph item creation to the shared KNGItems builder.
    ''' </summary>
    Public Function AddGNode(ByVal in_DesignmapNode As DranoTo.KNDesignMapNode) As KNGNode
        Return m_KNGItems.BuildGNode(in_DesignmapNode)

    End Function
    Public Function AddGLink(ByVal in_link As DranoTo.KNLink, ByVal in_group As KNGGroup) As KNGLink
        Return m_KNGItems.BuildGLink(in_link, in_group)
    End Function

    ''' <summary>
    ''' Reads a design map that was stored on the clipboard as XML under the "ObteNix.ClipObject"
    ''' format. It loads the XML into a new KNDesignMap and duplicates its content into the current
    ''' graph. If the format is absent, nothing changes.
    ''' </summary>
    Public Sub PasteSpecial()

        Dim l_myiData As IDataObject
        Dim l_DM As DranoTo.KNDesignMap
        l_myiData = Clipboard.GetDataObject()

        If (l_myiData.GetDataPresent("ObteNix.ClipObject")) Then
            Dim l_xml As String
            l_DM = New DranoTo.KNDesignMap
            l_xml = l_myiData.GetData("ObteNix.ClipObject")
            l_DM.XML = l_xml
            ' The duplication follows the current ManualEdit setting.
            m_KNGItems.DuplicateInDesignMap(l_DM, ManualEdit)

            ' The selection is cleared before relayout, so no pre-paste item stays selected.
            m_Selection.SelectNone()
            RedrawLayout()
            DesignMapChanged = True
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the whole canvas from m_designMap. Outline mode delegates to BuildOutLineView. The
    ''' normal mode recreates all graph items, attaches sublinks, lays out, draws and starts Timer1.
    ''' Any exception is swallowed after m_working is reset.
    ''' </summary>
    Public Sub Show(Optional ByVal in_resetMenu As Boolean = False, Optional ByVal autoLayout As Boolean = False)
        Dim l_link As DranoTo.KNLink
        Dim l_cp As KNGGroup
        Dim l_Glink As KNGLink
        Dim l_GNode As KNGNode

        If Not m_designMap Is Nothing Then
            Try

                If m_Selection Is Nothing Then
                    m_Selection = New KNGSelection(Me)
                End If

                If m_GraphMode = EnumGraphMode.OutlineMode Then
                    Me.BuildOutLineView()
                Else
                    ' m_working marks the rebuild in progress and is cleared on both the normal
                    ' and the exception path.
                    m_working = True

                    grpBirdView.SendToBack()
                    m_Document = m_designMap.Document
                    ' A new KNGItems replaces any earlier one, so graph items from a previous map
                    ' are not reused.
                    m_KNGItems = New KNGItems(Me)

                    ' Menu items are kept across rebuilds unless a reset is requested or none
                    ' exist yet.
                    If in_resetMenu Or m_MenuItems Is Nothing Then
                        m_MenuItems = New KNGMenuItems(Me)
                    End If

                    m_KNGItems.BuildDesignMap()
                    m_Root = Nothing

                    If Not m_designMap.AutomaticRoot Is Nothing Then
                        m_Root = m_KNGItems.GetGNode(m_designMap.AutomaticRoot)
                    End If

                    ' For each map link that carries sublinks, the matching graph link gets its
                    ' endpoint labels set to the nodes' ShortText. Each sublink is then attached
                    ' to it as a child link.
                    For Each l_link In m_designMap.Links
                        If Not l_link.SubLinks Is Nothing Then

                            l_Glink = m_KNGItems.GetGLink(l_link.FromNodeID, l_link.ToNodeID, False)

                            If Not l_Glink Is Nothing Then

                                l_Glink.Org.Text = l_Glink.Org.KNNode.ShortText
                                l_Glink.Dst.Text = l_Glink.Dst.KNNode.ShortText

                                For Each sublink As DranoTo.KNLink In l_link.SubLinks
                                    Dim fLoop As KNGNode = l_Glink.Org
                                    Dim tLoop As KNGNode = l_Glink.Dst
                                    ' Orients each child by the sublink's own source. For example,
                                    ' with graph link A→B and a sublink from B, the child runs
                                    ' B→A.
                                    If l_Glink.Org.ID <> sublink.FromNodeID Then
                                        fLoop = l_Glink.Dst
                                        tLoop = l_Glink.Org
                                    End If
                                    Dim newlink As New KNGLink(fLoop, tLoop)
                                    newlink.KNLink = sublink
                                    ' The tag and text read "From -> link type name -> To" using
                                    ' short node texts.
                                    newlink.Tag = fLoop.KNNode.ShortText + " -> " + sublink.LinkType.Name + " -> " + tLoop.KNNode.ShortText
                                    newlink.Text = newlink.Tag
                                    ' NeverShow children are skipped by SyncGraphWithDesignmap, so
                                    ' a sync does not remove them.
                                    newlink.DisplayStatus = KNGLink.EnumDisPlayStatus.NeverShow
                                    l_Glink.AddGLink(newlink)
                                Next

                            End If
                        End If

                    Next

                    ' In group layout mode, KNSWGroupLayOut gathers the groups from the canvas and
                    ' lays them out. Every group is then expanded, and afterwards every node is
                    ' drawn.
                    If m_GroupLayOut Then
                        Dim L1 As New KNSWGroupLayOut
                        L1.GetGroups(AddFlow1)
                        L1.LayOut()

                        For Each l_GNode In AddFlow1.Nodes
                            If TypeOf l_GNode Is KNGGroup Then
                                GroupLayoutExpandGroup(l_GNode)
                            End If
                        Next

                        For Each l_GNode In AddFlow1.Nodes
                            l_GNode.Draw()
                        Next
                    Else

                        ' For nodes inside a group, their links that have no group are mapped.
                        For Each l_GNode In AddFlow1.Nodes
                            If Not l_GNode.Group Is Nothing Then
                                For Each l_Glink In l_GNode.Links
                                    If l_Glink.Group Is Nothing Then
                                        l_Glink.MapLink()
                                    End If
                                Next
                            End If
                        Next

                        ' The first stored view becomes the default when none is set. m_view is
                        ' assigned only after the relayout.
                        If m_designMap.Views.Count > 0 Then 'show me the main view
                            If m_designMap.DefaultView Is Nothing Then
                                m_designMap.DefaultView = m_designMap.Views.Item(0)
                            End If
                            ReLayOutMainFrame(autoLayout)
                            m_view = m_designMap.DefaultView
                        Else
                            ' When the map has no views, layout is forced out of manual edit. A
                            ' view with a localized default name is saved and loaded, but only
                            ' when the map has a document. Failures here are ignored.
                            m_ManualEdit = False
                            Try
                                ReLayOutMainFrame(False)
                                RedrawGroupLayOut(True)
                                If Not m_designMap.Document Is Nothing Then
                                    Dim V1 As Object = PublicShare.GetLocalizedString("DefaultViewName")
                                    Me.SaveView(V1, False)
                                    Me.View = V1
                                    LoadView()
                                End If

                            Catch ex1 As Exception
                            End Try
                        End If

                        For Each l_GNode In AddFlow1.Nodes
                            l_GNode.Draw()
                        Next

                        ' Groups are redrawn after the plain nodes and brought to front, using the
                        ' control's current orientation, and their list position and size are
                        ' updated.
                        For Each l_GNode In AddFlow1.Nodes
                            If TypeOf l_GNode Is KNGGroup Then
                                l_cp = l_GNode
                                l_cp.Orientation = Orientation
                                l_cp.Draw()
                                l_cp.UpdateListPositionAndSize()
                                l_cp.BringToFront()
                            End If
                        Next

                        ' The root and every node returned by its Brothers are drawn with width 2.
                        If Not m_Root Is Nothing Then
                            For Each l_GNode In m_Root.Brothers
                                l_GNode.DrawWidth = 2
                            Next
                        End If

                        ' The changed flag follows the map's own LocallyModified status instead of
                        ' the drawing work done above.
                        m_DesignMapChanged = (m_designMap.Status = DranoTo.KNDesignMap.LocalStatus.LocallyModified)
                        SetBirdView()

                        ' The timer is started only on the non-group-layout path.
                        Me.Timer1.Start()
                    End If

                    m_working = False
                End If

                ' AddGroupTree runs after both the outline and the normal build.
                m_designMap.AddGroupTree()
            Catch ex1 As Exception
                m_working = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reconciles the canvas with m_designMap. Graph nodes and links whose map counterpart is gone
    ''' are removed, surviving ones are unhidden, and map nodes and links without graph items are
    ''' built. Finally the layout is redrawn.
    ''' </summary>
    Public Sub SyncGraphWithDesignmap()
        Dim l_Glink As KNGLink
        Dim l_gnode As KNGNode
        Dim l_Dstnode As DranoTo.KNDesignMapNode
        Dim l_list As New ArrayList
        Dim l_Linklist As New ArrayList
        Dim ht As New Hashtable
        Dim arl As New ArrayList
        ' Stale items are only collected during this scan and removed afterwards, so the canvas
        ' collections are not changed while being enumerated.
        For Each l_gnode In AddFlow1.Nodes
            ' ViewOnlyGroup nodes are neither checked nor removed, and their links are not
            ' examined.
            If Not TypeOf l_gnode Is ViewOnlyGroup Then
                If m_designMap.Nodes.Item(l_gnode.ID) Is Nothing Then
                    l_list.Add(l_gnode)
                Else
                    l_gnode.Hidden = False
                End If

                For Each l_Glink In l_gnode.Links
                    ' Rigid links are stale when either endpoint node is missing from the map.
                    ' Other links are stale when the map has no link between their endpoints.
                    ' NeverShow links are left untouched.
                    If KNGLink.EnumDisPlayStatus.RigidLink = l_Glink.DisplayStatus Then
                        If (m_designMap.Nodes.Item(l_Glink.Org.ID) Is Nothing Or m_designMap.Nodes.Item(l_Glink.Dst.ID) Is Nothing) Then
                            l_Linklist.Add(l_Glink)
                        End If
                    Else
                        If Not KNGLink.EnumDisPlayStatus.NeverShow = l_Glink.DisplayStatus Then
                            If m_designMap.Links.Item(l_Glink.Org.ID, l_Glink.Dst.ID) Is Nothing Then
                                l_Linklist.Add(l_Glink)
                            Else
                                l_Glink.Hidden = False
                            End If
                        End If
                    End If
                Next


            End If
        Next
        ' Links are disposed and removed before nodes, and each item is disposed before it is
        ' removed from the canvas.
        For Each l_Glink In l_Linklist
            l_Glink.Dispose()
            l_Glink.Remove()
        Next
        For Each l_gnode In l_list
            l_gnode.Dispose()
            l_gnode.Remove()
        Next
        l_Linklist.Clear()
        l_list.Clear()
        ' Map nodes without a graph node are gathered first and then built at the map's suggested
        ' location.
        For Each l_Dstnode In m_designMap.Nodes
            If m_KNGItems.GetGNode(l_Dstnode.ID) Is Nothing Then
                arl.Add(l_Dstnode)
            End If
        Next

        For Each l_Dstnode In arl
            l_gnode = m_KNGItems.BuildGNode(l_Dstnode)
            l_gnode.Location = l_Dstnode.SuggestedLocation
            l_gnode.Draw()
        Next

        For Each dsnew As DranoTo.KNLink In m_designMap.Links
            If m_KNGItems.GetGLink(dsnew.FromNodeID, dsnew.ToNodeID, True) Is Nothing Then
                ' BuildGLink can return Nothing, and such links are skipped without drawing.
                l_Glink = m_KNGItems.BuildGLink(dsnew)
                If Not l_Glink Is Nothing Then
                    l_Glink.Draw()
                End If
            End If
        Next
        RedrawLayout()
    End Sub
    ''' <summary>
    ''' Without a closure the view refreshes unfiltered, and in_updateFilter is ignored.
    ''' </summary>
    Public Function Refresh(Optional ByVal in_updateFilter As Boolean = False) As Boolean
        If m_closure Is Nothing Then
            Return RefreshView(Nothing, False)
        Else
            Return RefreshView(m_closure, in_updateFilter)
        End If
    End Function

    ''' <summary>
    ''' Disposes and drops the design map, then empties the canvas items and images and restores the
    ''' default background. It also replaces the selection and resets the bird view before
    ''' reinitialising the DranoTo system.
    ''' </summary>
    Public Function ClearGraph()

        If Not m_designMap Is Nothing Then
            m_designMap.Dispose()
            m_designMap = Nothing

        End If

        Hidelisttable()
        m_Root = Nothing

        AddFlow1.Items.Clear()
        AddFlow1.BackColor = m_DefBackColor

        Me.m_Selection = New KNGSelection(Me)

        AddFlow1.Images.Clear()

        AddFlow1.Refresh()

        SetBirdView()
        InitializeDranoToSystem()
    End Function

    ''' <summary>
    ''' Stores the system in the shared PublicShare globals and caches its node types, link types,
    ''' node cache, statuses and projects. PlaceBlock calls PublicShare.g_system, so the system has
    ''' to be set up first.
    ''' </summary>
    Public Sub SetupKNSystem(ByVal in_sys As DranoTo.KNSystem)
        PublicShare.g_system = in_sys
        PublicShare.g_nodeTypes = PublicShare.g_system.GetNodeTypes()
        PublicShare.g_linkTypes = PublicShare.g_system.GetLinkTypes()
        PublicShare.g_nodeCache = PublicShare.g_system.GetNodeCache()
        PublicShare.g_statuses = PublicShare.g_system.GetStatuses()
        PublicShare.g_projects = PublicShare.g_system.GetProjects()
        PublicShare.g_Users = New DranoTo.KNUsers

    End Sub

    ''' <summary>
    ''' A rate of 0 means fit to the canvas. Explicit rates are kept within 0.01 and 6 unless
    ''' zooming for print. Afterwards the canvas is refreshed and the bird view is updated.
    ''' </summary>
    Public Sub Zoom(ByVal in_ZoomRate As Single, Optional ByVal in_UseOrgSizeWhenFit As Boolean = False, Optional ByVal in_ZoomforPrint As Boolean = False)
        Dim l_zoom As Zoom
        Dim l_rate_x As Single
        Dim l_rate_y As Single

        If in_ZoomRate = 0 Then
            Dim l_size As SizeF = Me.GetGraphSize(True, False)
            AddFlow1.ScrollPosition = New Point(0, 0)
            ' The fit-original-size option uses 100% when the canvas is larger than the graph in
            ' both directions, and 75% otherwise.
            If in_UseOrgSizeWhenFit Then
                If AddFlow1.Size.Height > l_size.Height And AddFlow1.Size.Width > l_size.Width Then
                    Zoom(1)
                Else
                    Zoom(0.75F)

                End If
            Else
                Dim l_rate As Single


                ' The smaller of the two ratios limits the fit. For example, a canvas of 800×600
                ' and a graph of 1600×600 give ratios of 1 and 0.5, so width decides. With
                ' ScrollbarsDisplayMode 0 that gives (800−25)/1600 ≈ 0.484.
                l_rate_y = AddFlow1.Size.Height / l_size.Height
                l_rate_x = AddFlow1.Size.Width / l_size.Width

                If l_rate_y > l_rate_x Then
                    If AddFlow1.ScrollbarsDisplayMode = 0 Then
                        l_rate = (AddFlow1.Size.Width - 25) / l_size.Width
                    Else
                        l_rate = AddFlow1.Size.Width / l_size.Width
                    End If
                Else
                    If AddFlow1.ScrollbarsDisplayMode = 0 Then
                        l_rate = (AddFlow1.Size.Height - 25) / l_size.Height
                    Else
                        l_rate = AddFlow1.Size.Height / l_size.Height
                    End If
                End If

                ' The fitted rate has a floor of 0.01, except when zooming for print.
                If l_rate < 0.01 Then
                    If Not in_ZoomforPrint Then
                        l_rate = 0.01
                    End If
                End If

                l_zoom = New Zoom(l_rate, l_rate)
            End If
        Else
            If in_ZoomRate < 0.01 Then
                If Not in_ZoomforPrint Then
                    in_ZoomRate = 0.01
                End If
            End If

            If Not in_ZoomforPrint Then
                If in_ZoomRate > 6 Then
                    in_ZoomRate = 6
                End If
            End If


            l_zoom = New Zoom(in_ZoomRate, in_ZoomRate)

        End If

        ' A fit zoom scrolls back to the top-left. An explicit zoom centres on the selection when
        ' there is one. Otherwise it zooms and makes sure something stays visible.
        If in_ZoomRate = 0 Then
            AddFlow1.Zoom = l_zoom
            AddFlow1.ScrollPosition = New Point(0, 0)
        Else
            Dim F As PointF = GetSelectedCentre()
            If F.IsEmpty Then
                AddFlow1.Zoom = l_zoom
                m_Selection.EnsureSomethingVisible(False)
            Else
                AddFlow1.ZoomPoint(F, l_zoom)
            End If

        End If
        AddFlow1.Refresh()

        UpdateBirdView()

    End Sub

    ''' <summary>
    ''' Returns the design map node under the pointer, or Nothing when the pointed item is not a
    ''' graph node.
    ''' </summary>
    Public Function GetPointedNode() As DranoTo.KNDesignMapNode
        Dim out_node As DranoTo.KNDesignMapNode = Nothing
        If TypeOf Me.AddFlow1.PointedItem Is KNGNode Then
            out_node = CType(AddFlow1.PointedItem, KNGNode).DesignMapNode
        End If
        Return out_node
    End Function
    Public Function GetPointedGNode() As KNGNode
        Dim out_node As KNGNode = Nothing
        If TypeOf Me.AddFlow1.PointedItem Is KNGNode Then
            out_node = CType(AddFlow1.PointedItem, KNGNode)
        End If
        Return out_node
    End Function

    ''' <summary>
    ''' True expands the group and false collapses it. An unknown ID does nothing.
    ''' </summary>
    Public Sub OperateGroup(ByVal in_groupID As String, ByVal in_status As Boolean)
        Dim l_group As KNGGroup
        l_group = Me.m_KNGItems.GetGNode(in_groupID)
        If Not l_group Is Nothing Then
            If in_status Then
                l_group.Expand()
            Else
                l_group.Collapse()
            End If

        End If
    End Sub

#End Region

#Region "private function"
    ''' <summary>
    ''' Builds the read-only outline display. Menus and items are recreated and the document
    ''' reference is cleared. Only the root gets a heavier outline. Every node is locked against
    ''' moving in both directions. The canvas is cleared even when there is no map.
    ''' </summary>
    Private Function BuildOutLineView() As Boolean
        If m_Selection Is Nothing Then
            m_Selection = New KNGSelection(Me)
        End If

        Dim l_KNGNode As KNGNode
        GraphBeginUpdate()
        AddFlow1.Items.Clear()
        If Not m_designMap Is Nothing Then
            AddFlow1.BackColor = m_DefBackColor
            m_MenuItems = New KNGMenuItems(Me)
            m_KNGItems = New KNGItems(Me)
            m_Document = Nothing
            m_KNGItems.BuildOutLineMap()
            If Not m_designMap.AutomaticRoot Is Nothing Then
                m_Root = m_KNGItems.GetGNode(m_designMap.AutomaticRoot)
                If Not m_Root Is Nothing Then
                    m_Root.DrawWidth = 2
                End If
            End If
            RedrawLayout()
            m_DesignMapChanged = False
        End If

        For Each l_KNGNode In AddFlow1.Nodes
            l_KNGNode.XMoveable = False
            l_KNGNode.YMoveable = False
        Next
        GraphEndUpdate()
        Return True
    End Function
    ''' <summary>
    ''' tb records an open update bracket. A second begin only shows a warning and returns, so the
    ''' first GraphEndUpdate closes the bracket.
    ''' </summary>
    Private Sub GraphBeginUpdate()
        If tb Then
            PublicShare.KNMsgBox("invalidGraphStateWarning1")
            Exit Sub
        End If
        SetNewCursor(Cursors.WaitCursor)
        AddFlow1.BeginUpdate()
        Me.tb = True
    End Sub

    ''' <summary>
    ''' An end without a begin only warns. tb is cleared even when EndUpdate fails, so the next
    ''' begin is not blocked.
    ''' </summary>
    Private Sub GraphEndUpdate()
        If Not tb Then
            PublicShare.KNMsgBox("invalidGraphStateWarning2")
            Exit Sub
        End If

        Try
            AddFlow1.EndUpdate()
            ResetCursor()
        Catch ex As Exception
            PublicShare.KNMsgBox("invalidGraphStateWarning3")
        End Try

        tb = False
    End Sub

    ''' <summary>
    ''' Finds the view's group entry whose GroupID matches the node's group. Returns Nothing for a
    ''' null node, an ungrouped node or no match.
    ''' </summary>
    Private Function GetMyViewGroup(ByVal in_view As KNDesignMapView, ByVal in_Node As KNGNode) As DranoTo.KNViewGroupInfo
        Dim lv As KNViewGroupInfo
        If Not IsNothing(in_Node) Then
            If Not in_Node.Group Is Nothing Then
                For Each lv In in_view.Groups
                    If lv.GroupID = in_Node.Group.ID Then
                        Return lv
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' A Nothing name returns the first view that is not in manual edit. Otherwise the first view
    ''' with that exact name is returned. Returns Nothing when there is no map or no match.
    ''' </summary>
    Public Function GetView(ByVal in_name As String) As KNDesignMapView
        Dim out_view As DranoTo.KNDesignMapView

        If m_designMap Is Nothing Then Return Nothing

        For Each out_view In m_designMap.Views
            If in_name Is Nothing Then
                If Not out_view.ManualEdit Then
                    Return out_view
                End If
            Else
                If out_view.Name = in_name Then
                    Return out_view
                End If

            End If

        Next


        Return Nothing
    End Function
    Private Function LoadView() As Boolean
        Return LoadView(0)
    End Function

    ''' <summary>
    ''' The integer orientation is applied only when it is a defined value of enumOrientation.
    ''' Otherwise the view loads without an explicit orientation. The loaded view then becomes the
    ''' map's default view and sets manual edit and free style.
    ''' </summary>
    Private Function LoadView(ByVal orientation As Integer) As Boolean
        If Not m_view Is Nothing Then

            Dim l_ViewLoad As KNGView

            l_ViewLoad = New KNGView(Me)

            If [Enum].IsDefined(GetType(KNDesignMapView.enumOrientation), orientation) Then
                Me.m_Orientation = CType([Enum].ToObject(GetType(KNDesignMapView.enumOrientation), orientation), KNDesignMapView.enumOrientation)
                l_ViewLoad.Load(m_view, Me.m_Orientation)
            Else
                l_ViewLoad.Load(m_view)

            End If


            Me.m_view = m_view
            Me.m_designMap.DefaultView = Me.m_view
            Me.ManualEdit = m_view.ManualEdit
            Me.SetFreeStyle(m_view.ManualEdit, True)
        End If

    End Function

    ''' <summary>
    ''' Returns False for a null node or one that is already the automatic root. Otherwise it stores
    ''' the node's ID on the map, refreshes the view and selects the new root.
    ''' </summary>
    Friend Function SetRoot(ByVal in_Node As KNGNode) As Boolean
        If in_Node Is Nothing Then Return False
        If in_Node.ID = m_designMap.AutomaticRoot Then Return False
        m_designMap.AutomaticRoot = in_Node.ID
        m_Root = in_Node
        Me.Refresh()
        m_Selection.SetSelection(m_Root)
        DesignMapChanged = True
        Return True
    End Function

    ''' <summary>
    ''' The enforced-invisible list is swapped for an empty one while each group changes
    ''' orientation, then restored and reapplied. The graph size is measured once and passed to
    ''' every group.
    ''' </summary>
    Private Sub ChangeOrientation(ByVal in_from As DranoTo.KNDesignMapView.enumOrientation, ByVal in_to As DranoTo.KNDesignMapView.enumOrientation)

        m_Orientation = in_to
        m_working = True

        Me.CompactMode = m_CompactMode

        If Not (m_designMap Is Nothing) Then
            Dim l_hide As ArrayList = m_EnforceInVisibleBlocks
            Dim l_gpn As KNGNode
            m_EnforceInVisibleBlocks = New ArrayList
            Dim l_size As SizeF = Me.GetGraphSize(True, False)
            For Each l_gpn In AddFlow1.Nodes
                If TypeOf l_gpn Is KNGGroup Then
                    CType(l_gpn, KNGGroup).ChangeOrientation(in_to, l_size)
                End If
            Next

            m_EnforceInVisibleBlocks = l_hide

            ApplyEnforceHiddenBlocks()
            Me.Refresh()

            If Not m_Selection Is Nothing Then
                m_Selection.SetSelection()
            End If
        End If

        m_working = False

    End Sub

    ''' <summary>
    ''' Returns False for a null node, an ungrouped node, or a node that is already its group's
    ''' root. Only that group is laid out again before refresh and selection.
    ''' </summary>
    Friend Function SetGroupRoot(ByVal in_Node As KNGNode) As Boolean
        If in_Node Is Nothing Then Return False
        If in_Node.Group Is Nothing Then Return False
        Dim l_Group As KNGGroup
        l_Group = in_Node.Group
        If l_Group.Root Is Nothing = False Then
            If in_Node.ID = l_Group.Root.ID Then Return False
        End If

        l_Group.Root = in_Node
        l_Group.LayOut()
        Me.Refresh()
        m_Selection.SetSelection(in_Node)
        DesignMapChanged = True
        Return True

    End Function
    ''' <summary>
    ''' Marks the map changed and forwards the expand or collapse to listeners of GroupStatusChange.
    ''' </summary>
    Friend Sub NotifyGroupStatusChange(ByVal in_groupID As String, ByVal in_statusExpand As Boolean)
        Me.DesignMapChanged = True
        RaiseEvent GroupStatusChange(in_groupID, in_statusExpand)
    End Sub

    ''' <summary>
    ''' Filters the map through m_closure and builds the filtered display. All mapped links are
    ''' removed in one pass before any are remapped in a second pass. A Nothing filter does nothing.
    ''' </summary>
    Private Function ReBuildViewByFilter(ByVal in_filter As DranoTo.KNDesignMapFilter) As Boolean
        If Not in_filter Is Nothing Then
            Dim l_DM As DranoTo.KNDesignMap = m_closure.FilterWithMaps(m_designMap, in_filter, True, Nothing)

            Me.Cursor = Cursors.WaitCursor
            BuildDesignMapFilterView(l_DM)
            Dim l_node As KNGNode

            For Each l_node In AddFlow1.Nodes
                l_node.RemoveMapedLinks()
            Next
            For Each l_node In AddFlow1.Nodes
                l_node.MapLinks()
            Next
            Me.Cursor = Cursors.Default
        End If


    End Function
#End Region


End Class
