' Keeps the flow-chart control in step with the design-map model and handles test mode, layout
' geometry and block placement. BuildExPandCollapseView compares the drawn nodes and links with
' m_designMap. It removes stale items, builds missing ones and fills groups, then maps links, sets
' display status and draws. BuildDesignMapFilterView lays a second map over the graph as view-only
' items, one ViewOnlyGroup per owner. It uses GetGraphSize to place new groups below the existing
' content. StartTestView, EndTestView and DestroyTestDocuments pass cloned maps to event handlers
' and clean up test files, while m_PlaceBlock adds one new block inside a
' GraphBeginUpdate/GraphEndUpdate pair.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports DralaTo.TextDifferencing
Imports Lassalle.Flow
Imports DranoTo
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.Win32


Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

#End Region

#Region " Variable Declarations "

#End Region

    ''' <summary>
    ''' The steps run in a fixed order: remove stale items, build missing nodes and links, fill
    ''' groups, then map links, set display status and draw, once every item exists. The result
    ''' comes from Refresh(False); if anything in the Try throws, the function returns its default
    ''' value False.
    ''' </summary>
    Friend Function BuildExPandCollapseView() As Boolean
        Dim lNode As KNGNode, currentLink As KNGLink
        Dim currentNode As KNGNode, currentConnector As KNGLink
        Dim kNDesignMapNode As KNDesignMapNode

        ' Items are collected first and deleted after the scan, so the Nodes and InLinks
        ' collections are not changed while they are being enumerated.
        Dim willremovedNodes As New ArrayList
        Dim willremovedLinks As New ArrayList

        Dim NewGroups As ArrayList
        Dim NewLinks As ArrayList

        m_working = True

        Try
            Call Hidelisttable()
            NewGroups = New ArrayList()
            ' Mapped links are cleared before the comparison and rebuilt by MapLinks near the end,
            ' once all nodes and links exist again.
            For Each currentNode In AddFlow1.Nodes
                currentNode.RemoveMapedLinks()
            Next
            For Each currentNode In AddFlow1.Nodes
                ' Auxiliary nodes are skipped, so neither they nor their incoming links are
                ' removed by this pass.
                If currentNode.IsAuxNode = False Then
                    If m_designMap.Nodes().Item(currentNode.ID) Is Nothing Then
                        willremovedNodes.Add(currentNode)
                    End If
                    ' Only in-links are checked, so each link whose destination is not auxiliary
                    ' is examined once, from its destination node.
                    For Each currentLink In currentNode.InLinks
                        ' A link is kept when the design map has a link with the same origin and
                        ' destination IDs.
                        If m_designMap.Links().Item(currentLink.Org.ID, currentLink.Dst.ID) Is Nothing Then
                            'NOT TO DELETE LINK BUT VIEW ONLY LINK SINCE 1.5.2.0
                            If currentLink.Rigid = False Then
                                willremovedLinks.Add(currentLink)
                            End If
                        End If
                    Next
                End If
            Next
            ' Queued links are removed before the queued nodes, so no queued link is left pointing
            ' at a node that has already been removed.
            For Each currentConnector In willremovedLinks
                currentConnector.Dispose()
                currentConnector.Remove()
            Next
            For Each currentNode In willremovedNodes
                ' Groups are removed through KNGGroup.Remove, without the Dispose call used for
                ' plain nodes.
                If TypeOf (currentNode) Is KNGGroup Then
                    CType(currentNode, KNGGroup).Remove()
                Else
                    currentNode.Dispose()
                    currentNode.Remove()
                End If
            Next
            willremovedLinks.Clear()
            willremovedNodes.Clear()
            'Create new group
            For Each kNDesignMapNode In m_designMap.Nodes
                ' A node is built only for a map entry that has no graph node yet; newly built
                ' groups are remembered so they alone can be collapsed at the end.
                If m_KNGItems.GetGNode(kNDesignMapNode.ID) Is Nothing Then
                    lNode = m_KNGItems.BuildGNode(kNDesignMapNode)
                    If TypeOf lNode Is KNGGroup Then
                        NewGroups.Add(lNode)
                    End If
                End If
            Next
            For Each aLink As KNLink In m_designMap.Links
                ' The first pass over map links builds and draws only links that GetGLink cannot
                ' find by origin and destination ID; BuildGLink may return Nothing, and then
                ' nothing is drawn.
                If m_KNGItems.GetGLink(aLink.FromNodeID, aLink.ToNodeID, True) Is Nothing Then
                    currentConnector = m_KNGItems.BuildGLink(aLink)
                    If currentConnector IsNot Nothing Then
                        currentConnector.Draw()
                    End If
                End If
            Next
            NewLinks = New ArrayList
            For Each aGroup As KNDesignMapNodeGroup In m_designMap.NodeGroups
                ' A map group without a graph group is skipped along with all of its members and
                ' links.
                Dim g As KNGGroup = CType(m_KNGItems.GetGNode(aGroup.ID), KNGGroup)
                If g IsNot Nothing Then
                    For Each kNDesignMapNode In aGroup.Nodes
                        currentNode = m_KNGItems.GetGNode(kNDesignMapNode.ID)
                        Dim cNode As KNGNode
                        If currentNode IsNot Nothing Then
                            ' A member flagged Duplicated is placed in the group as a copy made by
                            ' DuplicateNode, not as the shared node.
                            If kNDesignMapNode.Duplicated Then
                                cNode = m_KNGItems.DuplicateNode(currentNode, False)
                            Else
                                cNode = currentNode
                            End If

                        End If
                        If cNode IsNot Nothing Then
                            g.SetAsChild(cNode)
                            ' The member whose ID equals the map group's Root becomes the graph
                            ' group's Root.
                            If cNode.ID = aGroup.Root Then
                                g.Root = cNode
                            End If
                        End If
                        ' In VB a local declared in a loop body keeps its value between
                        ' iterations; resetting it here stops a member with no graph node from
                        ' re-adding the previous member.
                        cNode = Nothing
                    Next

                    For Each groupLink As KNLink In aGroup.Links
                        ' Group links are built with the group passed in and attached to it as
                        ' children.
                        currentConnector = m_KNGItems.BuildGLink(groupLink, g)
                        If currentConnector IsNot Nothing Then
                            g.SetAsChild(currentConnector)
                        End If
                    Next
                End If
            Next


            For Each aLink As KNLink In m_designMap.Links
                ' Self-links, where the from and to ID are the same, are skipped. Links built here
                ' are drawn by the out-link drawing loop below.
                If aLink.FromNodeID <> aLink.ToNodeID Then
                    If m_KNGItems.GetGLink(aLink) Is Nothing Then
                        currentConnector = m_KNGItems.BuildGLink(aLink)
                    End If
                End If
            Next
            ' Only groups created in this call are collapsed; existing groups keep their current
            ' state.
            For Each g As KNGGroup In NewGroups
                g.Collapse()
            Next
            ' Links are mapped for every node before any display status is set, and status is set
            ' for all nodes before any link is drawn.
            For Each currentNode In AddFlow1.Nodes
                currentNode.MapLinks()
            Next
            For Each currentNode In AddFlow1.Nodes
                currentNode.SetDisPlayStatus()
            Next
            For Each currentNode In AddFlow1.Nodes
                ' Each link is drawn once, through the out-links of its origin node.
                For Each currentLink In currentNode.OutLinks
                    currentLink.Draw()
                Next
            Next
            m_Root = Nothing
            ' m_Root is set only when the map names an automatic root and a graph node exists for
            ' it; its Brothers are then drawn with width 2.
            If m_designMap.AutomaticRoot IsNot Nothing Then
                m_Root = m_KNGItems.GetGNode(m_designMap.AutomaticRoot)
                If m_Root IsNot Nothing Then
                    For Each lNode In m_Root.Brothers
                        lNode.DrawWidth = 2
                    Next
                End If
            End If
            BuildExPandCollapseView = Refresh(False)
        Catch ex As Exception

        End Try
        ' This line is outside the Try, so m_working is cleared whether or not an exception
        ' occurred.
        m_working = False
    End Function

    ''' <summary>
    ''' Returns False only when in_DesignMap is Nothing and True otherwise. Only items flagged
    ''' OnlyForView are removed or regrouped here, so the nodes and links of the map that is being
    ''' edited stay where they are.
    ''' </summary>
    Friend Function BuildDesignMapFilterView(ByVal in_DesignMap As KNDesignMap) As Boolean
        Dim currentNode As KNGNode, currentConnector As KNGLink
        Dim currentLink As KNGLink
        Dim kNDesignMapNode As KNDesignMapNode
        Dim groupID As String

        Dim willremovedNodes As New ArrayList
        Dim willremovedLinks As New ArrayList

        Dim viewonlygroups As Hashtable
        Dim willAddviewonlygroups As ArrayList
        Dim vpgroup As ViewOnlyGroup
        Dim aLinkID As String
        Dim aLink As KNLink
        Dim graphsize As SizeF

        If in_DesignMap Is Nothing Then
            Return False
        End If
        ' viewonlygroups maps a key "KNGDM_" plus owner ID to its group; willAddviewonlygroups
        ' holds groups created in this call, which alone get a new location at the end.
        viewonlygroups = New Hashtable
        willAddviewonlygroups = New ArrayList()
        'Remove unnessacery Nodes, links, groups
        For Each currentNode In AddFlow1.Nodes
            ' Existing view-only groups are emptied and reused, and nodes are detached from them,
            ' so group membership is rebuilt from scratch below.
            If TypeOf currentNode Is ViewOnlyGroup Then
                vpgroup = CType(currentNode, ViewOnlyGroup)
                vpgroup.Links.Clear()
                vpgroup.Children.Clear()
                ' Each existing view-only group needs its own GroupID, since Hashtable.Add raises
                ' an exception on a repeated key.
                viewonlygroups.Add(vpgroup.GroupID, vpgroup)
            Else
                If TypeOf (currentNode.Group) Is ViewOnlyGroup Then
                    currentNode.Group = Nothing
                End If
                If currentNode.OnlyForView = True And
                    in_DesignMap.Nodes().Item(currentNode.ID) Is Nothing Then
                    willremovedNodes.Add(currentNode)
                End If
                ' A link can be reached from both of its ends through Links, so the Contains check
                ' keeps it from being queued twice.
                For Each currentLink In currentNode.Links
                    If currentLink.OnlyForView = True And
                        in_DesignMap.Links().Item(currentLink.Org.ID, currentLink.Dst.ID) Is Nothing AndAlso
                        willremovedLinks.Contains(currentLink) = False Then
                        willremovedLinks.Add(currentLink)
                    End If
                Next
            End If
        Next
        'remove unnessary links
        For Each currentConnector In willremovedLinks
            ' Links are removed before nodes, as in BuildExPandCollapseView.
            currentConnector.Dispose()
            currentConnector.Remove()
        Next
        'remove unnessary nodes
        For Each currentNode In willremovedNodes
            currentNode.Dispose()
            currentNode.Remove()
        Next
        willremovedNodes.Clear()
        willremovedLinks.Clear()

        'Add New Groups
        Dim newviewonlygroup As ViewOnlyGroup
        Dim currentindex As Integer = 0
        For Each kNDesignMapNode In in_DesignMap.Nodes
            ' The group key is built from the owner ID; for example, owner "P7" gives "KNGDM_P7",
            ' matching the GroupID of an existing group.
            groupID = "KNGDM_" & kNDesignMapNode.KNNode.OwnerID
            newviewonlygroup = CType(viewonlygroups(groupID), ViewOnlyGroup)
            If newviewonlygroup Is Nothing Then
                Dim projectID As String
                Dim projectName As String
                projectID = Nothing
                projectName = Nothing
                ' When GetDesignMapInfo returns Nothing, the group is created with both project
                ' values left as Nothing.
                Dim aMap As KNDesignMap = KNProjects.GetDesignMapInfo(kNDesignMapNode.KNNode.OwnerID)
                If aMap IsNot Nothing Then
                    projectName = aMap.ID
                    projectID = aMap.Name
                End If
                newviewonlygroup = m_KNGItems.NewViewOnlyGroup(projectID, groupID, projectName)
                ' If NewViewOnlyGroup returns Nothing, no key is stored, and nodes of that owner
                ' stay outside any group in the pass below.
                If newviewonlygroup IsNot Nothing Then
                    newviewonlygroup.Orientation = m_Orientation
                    viewonlygroups.Add(groupID, newviewonlygroup)
                    willAddviewonlygroups.Add(newviewonlygroup)
                End If
            End If
            ' Only nodes missing from the graph are built and flagged OnlyForView; a node already
            ' present keeps its current flag.
            If m_KNGItems.GetGNode(kNDesignMapNode.ID) Is Nothing Then
                Dim lNode As KNGNode = m_KNGItems.BuildGNode(kNDesignMapNode)
                lNode.OnlyForView = True
                lNode.Draw()
            End If
        Next
        'Add New links
        For Each aLink In in_DesignMap.Links
            ' Links follow the same rule: only those missing from the graph are built, flagged
            ' view-only and drawn.
            If m_KNGItems.GetGLink(aLink.FromNodeID, aLink.ToNodeID, True) Is Nothing Then
                currentConnector = m_KNGItems.BuildGLink(aLink)
                If currentConnector IsNot Nothing Then
                    currentConnector.OnlyForView = True
                    currentConnector.Draw()
                End If
            End If
        Next
        'Add all new nodes to the right viewonly groups
        For Each currentNode In AddFlow1.Nodes
            ' Every view-only node, new or kept from an earlier call, is placed again in the group
            ' of its owner, because membership was cleared at the start.
            If currentNode.OnlyForView AndAlso currentNode.IsGroup = False Then
                groupID = "KNGDM_" & currentNode.KNNode.OwnerID
                vpgroup = CType(viewonlygroups(groupID), ViewOnlyGroup)
                If vpgroup IsNot Nothing Then
                    vpgroup.AddNode(currentNode)
                End If
            End If
        Next
        'Add all new links to the right viewonly groups
        For Each currentNode In AddFlow1.Nodes
            If currentNode.OnlyForView AndAlso currentNode.IsGroup = False Then
                'Outlinks must be ok, inlinks can come from other apps
                For Each currentLink In currentNode.OutLinks
                    If currentLink.OnlyForView Then
                        ' A link joins a group only when both of its ends sit in the same
                        ' view-only group; links between groups stay outside.
                        If TypeOf (currentLink.Org.Group) Is ViewOnlyGroup And currentLink.Org.Group Is currentLink.Dst.Group Then
                            vpgroup = CType(currentLink.Org.Group, ViewOnlyGroup)
                            If vpgroup IsNot Nothing Then vpgroup.AddLink(currentLink)
                        End If
                    End If
                Next
            End If
        Next
        'remove all empty groups
        For Each vpgroup In viewonlygroups.Values
            ' Groups left without children are removed. This covers reused groups whose nodes were
            ' all removed, and new groups whose only node was already in the graph without the
            ' view-only flag.
            If vpgroup.Children.Count = 0 Then
                willremovedNodes.Add(vpgroup)
            End If
        Next
        For Each expandcollaspegroup As ViewOnlyGroup In willremovedNodes
            willAddviewonlygroups.Remove(expandcollaspegroup)
            viewonlygroups.Remove(expandcollaspegroup.ID)
            expandcollaspegroup.Remove()
        Next
        ' Height is measured without view-only items and with collapsed group sizes, so new groups
        ' land below the content of the map being edited.
        graphsize = GetGraphSize(False, True)
        Dim currentXY As Integer = 0
        For Each vpgroup In viewonlygroups.Values
            If willAddviewonlygroups.Contains(vpgroup) = True Then
                ' New groups form one row. With origin 0, margin 20, node width 100 and block
                ' distance 50, the third new group (index 2) gets x = 20 + 150 × 2 = 320, and y =
                ' graph height + block distance height.
                CType(vpgroup, KNGGroup).Location = New PointF(m_LayOut.Config.Origin.X + m_LayOut.Config.Margin.X + (KNGNode.Settings.DefaultSettings.Normal.Size.Width + m_LayOut.Config.CurrentSetting.BlocksDistance.Width) * currentXY, graphsize.Height + m_LayOut.Config.CurrentSetting.BlocksDistance.Height)
                currentXY += 1
                ' Both stored locations are set to the placed point before Expand, so the group
                ' opens there; reused groups are laid out again in place instead.
                vpgroup.ExpandedLocation = CType(vpgroup, KNGGroup).Location
                vpgroup.CollapseLocation = CType(vpgroup, KNGGroup).Location
                vpgroup.Expand()
            Else
                vpgroup.LayOut()
            End If
        Next
        Return True
    End Function

    Friend Sub StartTestView()
        Dim Result As MsgBoxResult

        ' With unsaved changes in design mode, Yes commits the map, No goes on without saving and
        ' Cancel stops; in any other mode no question is asked.
        If m_DesignMapChanged = True AndAlso m_GraphMode = EnumGraphMode.DesignMode Then
            Result = PublicShare.KNMsgBox("SaveMapBeforeTestMode", MsgBoxStyle.YesNoCancel)
            If Result = MsgBoxResult.Yes Then
                m_designMap.Commit()
            Else
                If Result = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If
        End If
        ' Test mode is started on a clone, renamed with the localized "TestDMName" format applied
        ' to the current name, and handed to OpenTestView with the current view and orientation.
        Dim aNewDesignMap As KNDesignMap = m_designMap.Clone()

        aNewDesignMap.Name = String.Format(PublicShare.GetLocalizedString("TestDMName"), m_designMap.Name)
        aNewDesignMap.StartTestMode()


        RaiseEvent OpenTestView(aNewDesignMap, "", EnumGraphMode.TestMode, m_view, m_Orientation)
    End Sub

    Friend Sub ShowStatistics()
        ' Using disposes the dialog once ShowDialog returns.
        Using aForm As New frmStatistic()
            aForm.ViewStatistic = Statistic
            aForm.ShowDialog()
        End Using
    End Sub


    Friend Sub EndTestView()
        Dim aClonedDesignMap As KNDesignMap

        ' A clone of the current map is raised with the current graph mode.
        aClonedDesignMap = m_designMap.Clone()
        RaiseEvent AfterEndTestView(Me, aClonedDesignMap, "", Me.GraphMode)
    End Sub

    ''' <summary>
    ''' Does nothing outside test mode. Open test documents are closed through the application
    ''' linker for their type, then each test document file of the map's nodes is deleted, and last
    ''' their folders.
    ''' </summary>
    Private Sub DestroyTestDocuments()
        Dim aLegacyObject As KNLegacyObject

        Dim aRemoveFolder As New ArrayList
        If m_TestMode = False Then Exit Sub

        ' With On Error Resume Next, a failing close or delete skips to the next statement, so one
        ' locked file does not stop the rest.
        On Error Resume Next
        If m_designMap.OpenTestDocumentTable IsNot Nothing Then
            For Each aLegacyObject In m_designMap.OpenTestDocumentTable.Values
                Dim aLinker As ApplicationLinker
                aLinker = PublicShare.g_system.GetApplicationLinkers().GetApplicationLinker(aLegacyObject.LegacyObjectType)
                If aLinker IsNot Nothing Then
                    Call aLinker.CloseObject(aLegacyObject)
                End If
            Next
        End If
        m_designMap.OpenTestDocumentTable = Nothing
        For Each currentNode As KNDesignMapNode In m_designMap.Nodes
            ' A node counts only when it has a node, a legacy object in test mode and a document
            ' marked as a test document.
            If currentNode.KNNode Is Nothing Then Continue For
            If currentNode.KNNode.LegacyObject Is Nothing Then Continue For
            If currentNode.KNNode.LegacyObject.IsTestMode = False Then Continue For
            If currentNode.KNNode.LegacyObject.Document Is Nothing Then Continue For
            If currentNode.KNNode.LegacyObject.Document.IsTestDocument = False Then Continue For
            ' Folder paths are upper-cased before Contains, so folders whose paths differ only by
            ' letter case are recorded once.
            Dim aPath As Object = currentNode.KNNode.LegacyObject.Document.GetLocalPathWithoutName().ToUpper()
            If aRemoveFolder.Contains(aPath) = False Then
                aRemoveFolder.Add(aPath)
            End If
            aPath = currentNode.KNNode.LegacyObject.Document.GetLocalPath()
            If System.IO.File.Exists(aPath) Then
                System.IO.File.Delete(aPath)
            End If
        Next

        ' Folders are deleted only after all files, and recursively, which also removes any other
        ' files inside them.
        For Each aFolder As String In aRemoveFolder
            If System.IO.Directory.Exists(aFolder) Then
                System.IO.Directory.Delete(aFolder, True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the largest right and bottom edge of all items plus the layout origin, starting from
    ''' 0. An empty graph therefore yields just the origin, and negative coordinates cannot lower
    ''' the result.
    ''' </summary>
    Protected Function GetGraphSize(ByVal in_IncludeExpandedGroup As Boolean, ByVal in_NotIncludeViewOnlyNodes As Boolean) As SizeF
        Dim MaxY As Single = 0, MaxX As Single = 0
        For Each item As Lassalle.Flow.Item In AddFlow1.Items
            ' Groups are tested before plain nodes, so a group is measured by its collapsed box
            ' rather than by the plain node branch.
            If TypeOf (item) Is KNGGroup Then
                Dim aGroup As KNGGroup = CType(item, KNGGroup)
                ' "(flag And OnlyForView) = False" skips an item only when view-only exclusion is
                ' asked for and the item is view-only.
                If (in_NotIncludeViewOnlyNodes And aGroup.OnlyForView) = False Then
                    If (aGroup.CollapseLocation.X + aGroup.CollapseSize.Width) > MaxX Then
                        MaxX = aGroup.CollapseLocation.X + aGroup.CollapseSize.Width
                    End If
                    If (aGroup.CollapseLocation.Y + aGroup.CollapseSize.Height) > MaxY Then
                        MaxY = aGroup.CollapseLocation.Y + aGroup.CollapseSize.Height
                    End If
                    ' An expanded group's full box counts only when in_IncludeExpandedGroup is
                    ' True; otherwise only its collapsed box counts.
                    If aGroup.DisplayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup And in_IncludeExpandedGroup = True Then
                        If aGroup.Location.X + aGroup.Size.Width > MaxX Then
                            MaxX = aGroup.Location.X + aGroup.Size.Width
                        End If
                        If aGroup.Location.Y + aGroup.Size.Height > MaxY Then
                            MaxY = aGroup.Location.Y + aGroup.Size.Height
                        End If
                    End If
                End If
            ElseIf TypeOf (item) Is KNGNode Then
                Dim aNode As KNGNode = CType(item, KNGNode)
                If (in_NotIncludeViewOnlyNodes And aNode.OnlyForView) = False Then
                    If aNode.Location.X + aNode.Size.Width > MaxX Then
                        MaxX = aNode.Location.X + aNode.Size.Width
                    End If
                    If aNode.Location.Y + aNode.Size.Height > MaxY Then
                        MaxY = aNode.Location.Y + aNode.Size.Height
                    End If
                End If
            ElseIf TypeOf (item) Is KNGLink Then
                Dim aLink As KNGLink = CType(item, KNGLink)
                If (in_NotIncludeViewOnlyNodes And aLink.OnlyForView) = False Then
                    ' Only inner bend points count, from index 1 to Count - 2, so a straight link
                    ' with two points adds nothing.
                    For index As Integer = 1 To aLink.Points.Count - 2
                        If aLink.Points.Item(index).X > MaxX Then
                            MaxX = aLink.Points.Item(index).X
                        End If
                        If aLink.Points.Item(index).Y > MaxY Then
                            MaxY = aLink.Points.Item(index).Y
                        End If
                    Next
                End If
            End If
        Next
        ' Example: items reaching x 700 and y 400 with origin (10, 10) give a size of 710 by 410.
        Return New SizeF(MaxX + m_LayOut.Origin.X, MaxY + m_LayOut.Origin.Y)
    End Function
    Private Sub RotationGraph()
        Dim item As KNGNode, currentLink As KNGLink
        Dim index As Integer
        Dim graphsize As SizeF
        ' The size is measured once, before anything moves, so every item is mirrored against the
        ' same width.
        graphsize = GetGraphSize(False, False)
        For Each item In AddFlow1.Nodes
            ' Each node is mirrored left to right with its width passed, so the whole box is mirrored.
            ' For example, with a graph width of 800, X 100 and width 80 becomes 620.
            item.Location = GetLRFPosition(graphsize, item.Location, item.Size.Width)
            For Each currentLink In item.OutLinks
                ' Only the inner bend points of out-links are mirrored here; link end points are
                ' not set in this method.
                For index = 1 To currentLink.Points.Count - 2
                    currentLink.Points.Item(index) = GetLRFPosition(graphsize, currentLink.Points.Item(index))
                Next
            Next
        Next
    End Sub

    Public Function GetLRFPosition(ByVal in_size As SizeF, ByVal in_Loc As PointF, Optional ByVal mWidth As Single = 0.0!) As PointF
        ' Passing the item width mirrors the box's far edge, so a box keeps its width and lands at
        ' the mirrored side.
        Return New PointF(in_size.Width - in_Loc.X - mWidth, in_Loc.Y)
    End Function

    Public Function GetUDFPosition(ByVal in_size As SizeF, ByVal in_Loc As PointF, Optional ByVal mHeight As Single = 0.0!) As PointF
        ' Vertical mirror: with a height of 600, y 50 and a box height of 40, y becomes 510.
        Return New PointF(in_Loc.X, in_size.Height - in_Loc.Y - mHeight)
    End Function

    Public Function GetUDLRFPosition(ByVal in_size As SizeF, ByVal in_Loc As PointF, Optional ByVal mWidth As Single = 0.0!, Optional ByVal mHeight As Single = 0.0!) As PointF
        ' Mirrors both axes at once, using the same rules as the two single-axis helpers.
        Return New PointF(in_size.Width - in_Loc.X - mWidth, in_size.Height - in_Loc.Y - mHeight)
    End Function

    Friend Sub DisplayPropertyPage(ByVal currentNode As KNGNode, ByVal in_Popup As Boolean)
        If currentNode Is Nothing Then
            ' With no node, the page is shown for Nothing in read-only mode.
            RaiseEvent ShowPropertyPage(Nothing, True, in_Popup)
            Return
        End If
        RaiseEvent ShowPropertyPage(currentNode.DesignMapNode, NodeReadOnly(currentNode), in_Popup)
    End Sub

    Private Function NodeReadOnly(ByVal in_Node As KNGNode) As Boolean
        ' The order matters: test mode makes every node editable even in a read-only control;
        ' otherwise a read-only control, a view-only node or a node that is not owned makes the
        ' page read-only.
        If m_TestMode Then
            Return False
        ElseIf m_IsReadOnly Then
            Return True
        ElseIf in_Node.OnlyForView Then
            Return True
        ElseIf in_Node.BeenOwned = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the new node, or Nothing when creation fails or the target group refuses it. Every
    ''' exit goes through PlaceDone, so GraphEndUpdate always runs after GraphBeginUpdate.
    ''' </summary>
    Private Function m_PlaceBlock(ByVal in_BlockObject As Object, ByVal In_addtoGroup As Boolean, ByVal in_location As PointF) As KNGNode
        Dim aNode As KNGNode

        Call GraphBeginUpdate()

        If In_addtoGroup = True Then
            If TypeOf (m_Selection.CurrentObject) Is KNGComponent Then
                Dim aGroupNode As KNGComponent = CType(m_Selection.CurrentObject, KNGComponent)
                ' When the selected component is not safe to edit, no node is created at all.
                If aGroupNode.SafeToEdit() = False Then
                    aNode = Nothing
                    GoTo PlaceDone
                End If
            End If
        End If
        aNode = m_KNGItems.AddNewGNode(in_BlockObject)
        If aNode Is Nothing Then
        Else
            ' The node stays hidden while it is grouped and positioned, and is shown only once its
            ' final location is set.
            aNode.Hidden = True
            If aNode.IsGroup Then
                Dim aGNode As KNGGroup = CType(aNode, KNGGroup)
                aGNode.Orientation = m_Orientation
            End If
            ' A new group is never added into the selected group; it stays at the top level.
            If In_addtoGroup And aNode.IsGroup = False Then
                If TypeOf (m_Selection.CurrentObject) Is KNGComponent Then
                    Dim aGroupNode As KNGComponent = CType(m_Selection.CurrentObject, KNGComponent)
                    ' If the group refuses the node, it is taken out of both the map and the
                    ' control again, and Nothing is returned.
                    If aGroupNode.AddNode(aNode) = False Then
                        m_designMap.Nodes().Remove(aNode.DesignMapNode)
                        AddFlow1.Nodes().Remove(aNode)
                        aNode = Nothing
                        GoTo PlaceDone
                    End If
                    aGroupNode.Expand()
                ElseIf TypeOf (m_Selection.CurrentObject) Is KNGGroup Then
                    Dim aGroupNode As KNGGroup = CType(m_Selection.CurrentObject, KNGGroup)
                    If aGroupNode.AddNode(aNode) = False Then
                        m_designMap.Nodes().Remove(aNode.DesignMapNode)
                        AddFlow1.Nodes().Remove(aNode)
                        aNode = Nothing
                        GoTo PlaceDone
                    End If
                    aGroupNode.Expand()
                End If
            End If
            If In_addtoGroup = False Then
                If m_ManualEdit = True Then
                    ' In manual edit, (0, 0) means the last mouse location. X = -1 means the left
                    ' margin, below all content that is not view-only. Any other point is used as
                    ' given. Without manual edit, RedrawLayout places the node.
                    If in_location.X = in_location.Y And in_location.X = 0 Then
                        aNode.Location() = m_MouseLocation
                    ElseIf in_location.X = -1 Then
                        aNode.Location() = New PointF(m_LayOut.Config.Margin.X + m_LayOut.Config.Origin.X, GetGraphSize(False, True).Height + m_LayOut.Config.CurrentSetting.BlocksDistance.Height)
                    Else
                        aNode.Location() = in_location
                    End If
                Else
                    RedrawLayout()
                End If
            End If

            If aNode.IsGroup Then
                ' A new group gets both stored locations at its placed point, then starts
                ' collapsed.
                CType(aNode, KNGGroup).ExpandedLocation = aNode.Location
                CType(aNode, KNGGroup).CollapseLocation = aNode.Location
                CType(aNode, KNGGroup).Collapse()
            End If
            aNode.Hidden = False
            aNode.Draw()
            Call m_Selection.SetSelection(aNode)
            Call m_Selection.BringIntoView()
            DesignMapChanged = True

        End If
PlaceDone:
        Call GraphEndUpdate()
        AddFlow1.Cursor = Cursors.Default
        ' Errors after GraphEndUpdate, such as a failing BeginEdit, are ignored, and the node is
        ' still returned.
        On Error Resume Next
        If aNode IsNot Nothing Then
            aNode.BeginEdit()
        End If
        Return aNode
    End Function

End Class
