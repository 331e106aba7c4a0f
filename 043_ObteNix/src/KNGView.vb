Imports Lassalle.Flow

Public Class KNGView
    Private m_ObteNix As ObteNix
    Sub New(ByVal in_ObteNix As ObteNix)
        m_ObteNix = in_ObteNix
    End Sub

#Region " Save Selection "

    ''' <summary>
    ''' saves selection as new view
    ''' </summary>
    ''' <param name="in_Designmap"></param>
    ''' <param name="in_Offset">location of top-left selected node</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function SaveSelectionView(ByVal in_Designmap As DranoTo.KNDesignMap, ByVal in_Offset As System.Drawing.PointF) As DranoTo.KNDesignMapView
        Dim NewView As DranoTo.KNDesignMapView = New DranoTo.KNDesignMapView(in_Designmap)
        Dim GNode As KNGNode
        Dim Node As DranoTo.KNDesignMapNode
        Dim FlowItem As Lassalle.Flow.Item
        Dim Link As KNGLink

        ' Every copy adds another view with this name. Load by name picks the first view that
        ' matches.
        NewView.Name = "CopySelection"
        NewView.Orientation = m_ObteNix.Orientation
        NewView.Filter = m_ObteNix.Filter

        For Each Node In in_Designmap.Nodes

            'get root or first child selected
            GNode = GetGNode(Node.ID)
            ' If this copy is not selected, the first selected brother is used instead. If no
            ' brother is selected, the unselected node is still saved.
            If IsNothing(GNode) = False AndAlso GNode.Selected = False Then
                For Each Child As KNGNode In GNode.Brothers
                    If Child.Selected Then
                        GNode = Child
                        Exit For
                    End If
                Next
            End If

            If IsNothing(GNode) = False Then SaveNodeView(NewView, GNode, in_Offset)

        Next

        'selected links
        For Each FlowItem In m_ObteNix.AddFlow1.SelectedItems
            If TypeOf FlowItem Is KNGLink Then
                Link = CType(FlowItem, KNGLink)

                'links available in designmap
                If IsNothing(in_Designmap.Links(Link.Org.ID, Link.Dst.ID)) = False Then SaveLinkView(NewView, Link, in_Offset)
            End If
        Next

        'reset orientation is saved view
        NewView.Orientation = m_ObteNix.Orientation
        in_Designmap.Views.Add(NewView)
        ' LoadSelection reads DefaultView, so the paste side finds this copy through this
        ' assignment.
        in_Designmap.DefaultView = NewView

        Return NewView

    End Function

#End Region

#Region " Save "
    ''' <summary>
    ''' save displayed view
    ''' </summary>
    ''' <param name="in_View"></param>
    ''' <param name="in_ManualEdit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Save(ByVal in_View As DranoTo.KNDesignMapView, ByVal in_ManualEdit As Boolean) As DranoTo.KNDesignMapView

        ' Save overwrites the view. Old entries are dropped so only what is displayed now is
        ' recorded.
        in_View.Nodes.Clear()
        in_View.Links.Clear()
        in_View.Groups.Clear()
        in_View.ManualEdit = in_ManualEdit
        in_View.Orientation = m_ObteNix.Orientation
        in_View.Filter = m_ObteNix.Filter

        Dim GNode As KNGNode
        Dim Item As Lassalle.Flow.Item
        Dim Link As KNGLink

        'now get display status
        For Each Item In m_ObteNix.AddFlow1.Items

            'save each group
            If TypeOf Item Is KNGGroup Then
                SaveGroupView(in_View, CType(Item, KNGGroup))

            ElseIf TypeOf Item Is KNGNode Then

                GNode = CType(Item, KNGNode)
                ' Grouped nodes are not recorded as nodes here. Only nodes outside any group are
                ' saved individually.
                If GNode.Group Is Nothing Then
                    SaveNodeView(in_View, GNode)
                End If

            ElseIf TypeOf Item Is KNGLink Then

                Link = CType(Item, KNGLink)
                ' Links that belong to a group are not saved here either.
                If Link.Group Is Nothing Then
                    SaveLinkView(in_View, Link)
                End If
            End If


        Next

        'reset default view orientation
        in_View.Orientation = m_ObteNix.Orientation

        Return in_View

    End Function

    ''' <summary>
    ''' save node info for given view
    ''' </summary>
    ''' <param name="in_view"></param>
    ''' <param name="in_node"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveNodeView(ByVal in_view As DranoTo.KNDesignMapView, ByVal in_node As KNGNode) As DranoTo.KNViewNodeInfo
        Dim ViewNode As DranoTo.KNViewNodeInfo = New DranoTo.KNViewNodeInfo()

        ViewNode.Location = in_node.Location
        ViewNode.ID = in_node.ID
        in_view.Nodes.Add(ViewNode)
        Return ViewNode

    End Function

    ''' <summary>
    ''' save node in view, apply offset
    ''' </summary>
    ''' <param name="in_view"></param>
    ''' <param name="in_node"></param>
    ''' <param name="in_offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveNodeView(ByVal in_view As DranoTo.KNDesignMapView, ByVal in_node As KNGNode, ByVal in_offset As System.Drawing.PointF) As DranoTo.KNViewNodeInfo
        Dim ViewNode As DranoTo.KNViewNodeInfo = New DranoTo.KNViewNodeInfo()
        ' Stored positions are relative to the top-left selected node, and LoadSelection adds its
        ' own offset back. For example, a node at (150, 80) with offset (100, 50) is stored as
        ' (50, 30); pasting it with offset (400, 300) puts it at (450, 330).
        ViewNode.Location = New System.Drawing.PointF(in_node.Location.X - in_offset.X, in_node.Location.Y - in_offset.Y)
        ViewNode.ID = in_node.ID
        in_view.Nodes.Add(ViewNode)
        Return ViewNode
    End Function

    ''' <summary>
    ''' save group info in given view
    ''' </summary>
    ''' <param name="in_view"></param>
    ''' <param name="in_group"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveGroupView(ByVal in_view As DranoTo.KNDesignMapView, ByVal in_group As KNGGroup) As DranoTo.KNViewGroupInfo
        Dim ViewGroup As DranoTo.KNViewGroupInfo = New DranoTo.KNViewGroupInfo(in_view)

        'set current status
        If in_group.IsCollapseed Then
            ' The status is stored as localized text, and LoadViewGroup compares it with the same
            ' three strings. A value matching none of them leaves the group's location and display
            ' status as they were.
            ViewGroup.Status = PublicShare.GetLocalizedString("strCollapsed")
        ElseIf in_group.IsExpanded Then
            ViewGroup.Status = PublicShare.GetLocalizedString("strExpanded")
        ElseIf in_group.IsGrouped = False Then
            ViewGroup.Status = PublicShare.GetLocalizedString("strUngrouped")
        End If

        ViewGroup.ExpandedLocation = in_group.ExpandedLocation
        ViewGroup.CollapsedLocation = in_group.CollapseLocation

        ViewGroup.GroupID = in_group.ID

        ' The root is written only when the group has one. LoadViewGroup passes the saved value to
        ' GetGNode, and an ID that is not found there clears Root.
        If IsNothing(in_group.Root) = False Then ViewGroup.Root = in_group.Root.ID
        in_view.Groups.Add(ViewGroup)
        Return ViewGroup

    End Function

    ''' <summary>
    ''' save links
    ''' </summary>
    ''' <param name="in_view"></param>
    ''' <param name="in_Link"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveLinkView(ByVal in_view As DranoTo.KNDesignMapView, ByVal in_Link As KNGLink) As DranoTo.KNViewLinkInfo
        Dim ViewLink As DranoTo.KNViewLinkInfo = New DranoTo.KNViewLinkInfo()

        ViewLink.orgID = in_Link.Org.ID
        ViewLink.dstID = in_Link.Dst.ID

        If in_Link.Org.Group Is Nothing Then
            ViewLink.orgGroupID = ""
        Else
            ViewLink.orgGroupID = in_Link.Org.Group.ID
        End If

        If in_Link.Dst.Group Is Nothing Then
            ViewLink.dstGroupID = ""
        Else
            ViewLink.dstGroupID = in_Link.Dst.Group.ID
        End If

        'line style
        ViewLink.Style = in_Link.Line.Style.ToString()

        ViewLink.Points = New ArrayList
        ' Only interior points are kept, without the first and last. A straight link with 2 points
        ' stores an empty list, and a 4-point Bezier stores its 2 control points.
        For i As Integer = 1 To in_Link.Points.Count - 2
            ViewLink.Points.Add(in_Link.Points(i))
        Next

        in_view.Links.Add(ViewLink)
        Return ViewLink

    End Function

    ''' <summary>
    ''' save link in view, apply offset
    ''' </summary>
    ''' <param name="in_view"></param>
    ''' <param name="in_Link"></param>
    ''' <param name="in_offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveLinkView(ByVal in_view As DranoTo.KNDesignMapView, ByVal in_Link As KNGLink, ByVal in_offset As System.Drawing.PointF) As DranoTo.KNViewLinkInfo
        Dim ViewLink As DranoTo.KNViewLinkInfo = New DranoTo.KNViewLinkInfo()

        ViewLink.orgID = in_Link.Org.ID
        ViewLink.dstID = in_Link.Dst.ID

        If in_Link.Org.Group Is Nothing Then
            ViewLink.orgGroupID = ""
        Else
            ViewLink.orgGroupID = in_Link.Org.Group.ID
        End If

        If in_Link.Dst.Group Is Nothing Then
            ViewLink.dstGroupID = ""
        Else
            ViewLink.dstGroupID = in_Link.Dst.Group.ID
        End If

        'line style
        ViewLink.Style = in_Link.Line.Style.ToString()

        ViewLink.Points = New ArrayList
        For i As Integer = 1 To in_Link.Points.Count - 2
            ViewLink.Points.Add(New System.Drawing.PointF(in_Link.Points(i).X - in_offset.X, in_Link.Points(i).Y - in_offset.Y))
        Next

        in_view.Links.Add(ViewLink)
        Return ViewLink

    End Function
#End Region

    Friend Function Load(ByVal in_ViewName As String) As DranoTo.KNDesignMapView
        Dim View As DranoTo.KNDesignMapView

        ' Returns Nothing without loading when the name is the current view or no view has that
        ' name.
        If in_ViewName <> m_ObteNix.View Then
            For Each View In m_ObteNix.DesignMap.Views
                If View.Name = in_ViewName Then
                    Load(View)
                    Return View
                End If
            Next
        End If

        Return Nothing

    End Function

    Friend Function Load(ByVal in_View As DranoTo.KNDesignMapView, ByVal orientation As DranoTo.KNDesignMapView.enumOrientation) As DranoTo.KNDesignMapView

        'set manual edit property of viewonly graph to view
        m_ObteNix.ManualEdit = in_View.ManualEdit

        Dim ViewGroup As DranoTo.KNViewGroupInfo
        Dim ViewNode As DranoTo.KNViewNodeInfo
        Dim ViewLink As DranoTo.KNViewLinkInfo
        Dim Node As KNGNode

        ' Only a manual-edit view restores node positions. Otherwise only group states and link
        ' routes are applied.
        If m_ObteNix.ManualEdit Then

            'check for manual nodes
            For Each ViewNode In in_View.Nodes

                'only locations
                LoadViewNode(ViewNode)
            Next

            'check for manual groups
            For Each ViewGroup In in_View.Groups
                ' Nodes are loaded before links because LoadViewNode clears the points of every
                ' link on a moved node, and LoadViewLink then puts the saved route back.
                LoadViewGroup(ViewGroup)
            Next

            'check for Links, not loading link data here either
            For Each ViewLink In in_View.Links
                LoadViewLink(ViewLink)
            Next

            'show all
            For Each Node In m_ObteNix.AddFlow1.Nodes
                ' This runs after the groups are loaded, so every ViewOnlyGroup ends up expanded
                ' whatever status its group info held.
                If TypeOf Node Is ViewOnlyGroup Then
                    DirectCast(Node, ViewOnlyGroup).DisplayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup
                End If
            Next

        Else
            For Each ViewGroup In in_View.Groups
                LoadViewGroup(ViewGroup)
            Next

            'check for Links, not loading link data here
            For Each ViewLink In in_View.Links
                LoadViewLink(ViewLink)
            Next
        End If

        ' Orientation is applied last, after positions and routes are in place.
        m_ObteNix.Orientation = orientation

        Return in_View

    End Function

    Friend Function Load(ByVal in_View As DranoTo.KNDesignMapView) As DranoTo.KNDesignMapView
        Return Load(in_View, in_View.Orientation)
    End Function

#Region " Load selection "

    Friend Function LoadSelection(ByVal in_Designmap As DranoTo.KNDesignMap, ByVal in_offset As System.Drawing.PointF)
        LoadSelection(in_Designmap, in_offset, False)

    End Function

    ''' <summary>
    ''' loads view into existing graph
    ''' set all display status to 1 - don't want links appearing between hidden groups
    ''' </summary>
    ''' <param name="in_Designmap"></param>
    ''' <param name="in_offset">adjustment since top-left node no longer at 0,0</param>
    ''' <param name="skipLinks">option - to load nodes but not links.  Need in copy/paste tree scenarios</param>
    ''' <remarks></remarks>
    Friend Function LoadSelection(ByVal in_Designmap As DranoTo.KNDesignMap, ByVal in_offset As System.Drawing.PointF, ByVal skipLinks As Boolean)
        LoadSelection(in_Designmap, in_offset, skipLinks, Nothing)
    End Function

    ''' <summary>
    ''' loads view into existing graph
    ''' set all display status to 1 - don't want links appearing between hidden groups
    ''' </summary>
    ''' <param name="in_Designmap"></param>
    ''' <param name="in_offset">adjustment since top-left node no longer at 0,0</param>
    ''' <param name="skipLinks">option - to load nodes but not links.  Need in copy/paste tree scenarios</param>
    ''' <param name="idChanges">optional dictionary of node ID from/to, may happend in copy paste which reasigns nodes</param>
    ''' <remarks></remarks>
    Friend Function LoadSelection(ByVal in_Designmap As DranoTo.KNDesignMap, ByVal in_offset As System.Drawing.PointF, ByVal skipLinks As Boolean, ByVal idChanges As Dictionary(Of String, String))
        Dim View As DranoTo.KNDesignMapView = in_Designmap.DefaultView  'view currently only contains the selected nodes.
        If IsNothing(View) = False Then
            For Each ViewNode As DranoTo.KNViewNodeInfo In View.Nodes
                LoadViewNode(ViewNode, in_offset, idChanges)
            Next
            ' When skipLinks is True, only node positions are applied and link routes are left as
            ' they are.
            If skipLinks = False Then
                For Each ViewLink As DranoTo.KNViewLinkInfo In View.Links
                    LoadViewLink(ViewLink, in_offset, idChanges)
                Next
            End If
        End If

    End Function

#End Region

#Region " Load (common)"

    ''' <summary>
    ''' load node location, style
    ''' </summary>
    ''' <param name="in_viewInfo"></param>
    ''' <remarks></remarks>
    Private Function LoadViewNode(ByVal in_viewInfo As DranoTo.KNViewNodeInfo) As KNGNode
        Dim Node As KNGNode = GetGNode(in_viewInfo.ID)
        If IsNothing(Node) = False Then
            Node.Location = in_viewInfo.Location

            'moved from manual edit routine so position applies to Defauly Orientation and Expanded views
            Node.SetDisPlayStatus()

            'remove points, color changes apply during link points
            For Each FlowLink As Lassalle.Flow.Link In Node.Links
                FlowLink.Points.Clear()
            Next

            Return Node
        Else
            Return Nothing
        End If

    End Function

    Private Function LoadViewNode(ByVal in_viewInfo As DranoTo.KNViewNodeInfo, ByVal in_offset As System.Drawing.PointF, ByVal idChanges As Dictionary(Of String, String)) As KNGNode

        Dim ID As String = in_viewInfo.ID
        ' The view still holds the source IDs, so they are mapped to the renamed copies before
        ' lookup.
        If IsNothing(idChanges) = False AndAlso idChanges.ContainsKey(ID) Then ID = idChanges(ID)

        Dim Node As KNGNode = GetGNode(ID)
        If IsNothing(Node) Then Return Nothing

        'nodes reset in StartCopy.  find first Child selected and reset its location
        Dim BestNode As KNGNode
        ' Only a selected brother is moved. If none is selected, nothing moves and Nothing is
        ' returned.
        For Each ChildNode As KNGNode In Node.Brothers
            If ChildNode.Selected Then
                BestNode = ChildNode
                Exit For
            End If
        Next

        If IsNothing(BestNode) = False Then
            BestNode.Location = New PointF(in_viewInfo.Location.X + in_offset.X, in_viewInfo.Location.Y + in_offset.Y)

            'need to flag for manualedit
            BestNode.SetDisPlayStatus()

            'set collapsed location of a group
            If TypeOf (BestNode) Is KNGGroup Then
                Dim AGroup As KNGGroup = CType(BestNode, KNGGroup)
                ' Both stored locations are set to the pasted spot, so expanding or collapsing the
                ' group does not move it back to where the source was.
                AGroup.ExpandedLocation = AGroup.Location
                AGroup.CollapseLocation = AGroup.Location
            End If

            Return BestNode
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' load group location, aggregate settings, root
    ''' toggle display status?
    ''' </summary>
    ''' <param name="in_groupInfo"></param>
    ''' <remarks></remarks>
    Private Function LoadViewGroup(ByVal in_groupInfo As DranoTo.KNViewGroupInfo) As KNGGroup
        Dim node As KNGNode = GetGNode(in_groupInfo.GroupID)

        ' TypeOf is False for Nothing, so an unknown group ID returns Nothing here.
        If TypeOf (node) Is KNGGroup = False Then Return Nothing

        Dim Group As KNGGroup = CType(node, KNGGroup)
        If IsNothing(Group) Then
            Return Nothing
        Else
            Group.Root = GetGNode(in_groupInfo.Root, in_groupInfo.GroupID)

            Group.CollapseLocation = in_groupInfo.CollapsedLocation
            Group.ExpandedLocation = in_groupInfo.ExpandedLocation

            'display status
            Select Case in_groupInfo.Status
                Case PublicShare.GetLocalizedString("strExpanded")
                    Group.Location = in_groupInfo.ExpandedLocation
                    Group.DisplayStatus = KNGNode.EnumDisPlayStatus.ExpandedGroup
                Case PublicShare.GetLocalizedString("strCollapsed")
                    Group.Location = in_groupInfo.CollapsedLocation
                    Group.DisplayStatus = KNGNode.EnumDisPlayStatus.CollapsedGroup
                Case PublicShare.GetLocalizedString("strUngrouped")
                    Group.DisplayStatus = KNGNode.EnumDisPlayStatus.UngroupedGroup
            End Select

            Return Group
        End If

    End Function

    ''' <summary>
    ''' load link points and style from view info
    ''' </summary>
    ''' <param name="in_LinkInfo"></param>
    ''' <remarks></remarks>
    Private Function LoadViewLink(ByVal in_LinkInfo As DranoTo.KNViewLinkInfo) As KNGLink

        Dim GLink As KNGLink = GetGLink(in_LinkInfo.orgID, in_LinkInfo.orgGroupID, in_LinkInfo.dstID, in_LinkInfo.dstGroupID)
        If IsNothing(GLink) Then Return Nothing

        ' If Enum.Parse fails, the old line style stays and the points are still restored. Any
        ' failing statement below is skipped and Draw still runs.
        On Error Resume Next

        ' The match is case-sensitive, so it relies on the name written by ToString in
        ' SaveLinkView.
        GLink.Line.Style = CType([Enum].Parse(GetType(LineStyle), in_LinkInfo.Style, False), LineStyle)
        Dim Center As PointF

        If GLink.Line.Style = LineStyle.Bezier Then

            ' For a Bezier link, only the two control points are replaced and the end points stay.
            ' If either count differs, the existing route is kept unchanged.
            If GLink.Points.Count = 4 AndAlso in_LinkInfo.Points.Count = 2 Then
                GLink.Points(1) = CType(in_LinkInfo.Points(0), PointF)
                GLink.Points(2) = CType(in_LinkInfo.Points(1), PointF)
            End If
        Else
            GLink.Points.Clear()
            For Each Center In in_LinkInfo.Points
                GLink.Points.Add(Center)
            Next

        End If


        GLink.Draw()
        Return GLink

    End Function

    ''' <summary>
    ''' load link points and style from view info.  
    ''' offset is to position properly in copy selection
    ''' </summary>
    ''' <param name="in_LinkInfo"></param>
    ''' <param name="in_Offset"></param>
    ''' <remarks></remarks>
    Private Function LoadViewLink(ByVal in_LinkInfo As DranoTo.KNViewLinkInfo, ByVal in_Offset As PointF, ByVal idChanges As Dictionary(Of String, String)) As KNGLink

        Dim orgID As String = in_LinkInfo.orgID
        Dim orgGroupID As String = in_LinkInfo.orgGroupID
        Dim dstID As String = in_LinkInfo.dstID
        Dim dstGroupID As String = in_LinkInfo.dstGroupID

        If IsNothing(idChanges) = False Then
            If idChanges.ContainsKey(orgID) Then orgID = idChanges(orgID)
            ' Group IDs go through the same map because groups are found by node ID as well.
            If idChanges.ContainsKey(orgGroupID) Then orgGroupID = idChanges(orgGroupID)
            If idChanges.ContainsKey(dstID) Then dstID = idChanges(dstID)
            If idChanges.ContainsKey(dstGroupID) Then dstGroupID = idChanges(dstGroupID)
        End If

        Dim GLink As KNGLink = GetGLink(orgID, orgGroupID, dstID, dstGroupID)
        If IsNothing(GLink) Then Return Nothing

        On Error Resume Next

        GLink.Line.Style = CType([Enum].Parse(GetType(LineStyle), in_LinkInfo.Style, False), LineStyle)

        If GLink.Line.Style = LineStyle.Bezier Then
            If GLink.Points.Count = 4 AndAlso in_LinkInfo.Points.Count = 2 Then
                GLink.Points(1) = New PointF(in_LinkInfo.Points(0).X + in_Offset.X, in_LinkInfo.Points(0).Y + in_Offset.Y)
                GLink.Points(2) = New PointF(in_LinkInfo.Points(1).X + in_Offset.X, in_LinkInfo.Points(1).Y + in_Offset.Y)
            End If

        Else

            'don't just add, this leads to drastic errors, clear previous points
            GLink.Points.Clear()
            Dim point3 As PointF
            For Each point3 In in_LinkInfo.Points
                GLink.Points.Add(New PointF(point3.X + in_Offset.X, point3.Y + in_Offset.Y))
            Next

        End If

        GLink.Draw()
        Return GLink

    End Function

#End Region


    ''' <summary>
    ''' get node from GraphNode
    ''' </summary>
    ''' <param name="in_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGNode(ByVal in_ID As String) As KNGNode
        For Each Node As KNGNode In m_ObteNix.AddFlow1.Nodes
            If Node.ID = in_ID Then
                ' Returns the first entry of the matched node's Brothers, which may not be the
                ' matched item itself. Callers that need the selected copy scan Brothers again.
                Return CType(Node.Brothers(0), KNGNode)
            End If
        Next
        Debug.WriteLine("GetGNode - node not found: " & in_ID)
        Return Nothing
    End Function
    Public Function GetGNode(ByVal in_KNNode As DranoTo.KNNode, ByVal in_GroupNode As DranoTo.KNNode) As KNGNode
        Return GetGNode(in_KNNode.ID, in_GroupNode.ID)
    End Function
    ''' <summary>
    ''' This overload matches only a node inside a group with that ID. A node with no group never
    ''' matches, so GetGLink uses the one-argument overload for an empty group ID.
    ''' </summary>
    Public Function GetGNode(ByVal in_ID As String, ByVal in_GroupID As String) As KNGNode
        Dim ReturnNode As KNGNode = Nothing
        For Each Node As KNGNode In m_ObteNix.AddFlow1.Nodes
            If Node.ID = in_ID Then
                If IsNothing(Node.Group) = False Then
                    If Node.Group.ID = in_GroupID Then
                        ReturnNode = Node
                        Exit For
                    End If
                End If
            End If
        Next
        Return ReturnNode
    End Function


    ''' <summary>
    ''' get link from GraphLink
    ''' </summary>
    ''' <param name="fromId"></param>
    ''' <param name="toId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' links are in outlinks, in-links depreciated
    ''' </remarks>
    Public Function GetGLink(ByVal fromId As String, ByVal fromGroupID As String, ByVal toId As String, ByVal toGroupID As String) As KNGLink

        ' handle orgGroupID
        Dim o As KNGNode
        ' An empty group ID means the endpoint had no group when saved. Len also gives 0 for
        ' Nothing.
        If (Len(fromGroupID) = 0) Then
            o = GetGNode(fromId)
        Else
            o = GetGNode(fromId, fromGroupID)
        End If

        If IsNothing(o) Then Return Nothing

        ' Only outgoing links of the origin are searched. With an empty toGroupID, the first link
        ' whose destination has toId is returned.
        For Each l As KNGLink In o.OutLinks

            If l.Dst.ID = toId Then

                ' link found, handle groupid's
                If Len(toGroupID) = 0 Then
                    Return l
                Else

                    ' only return link if groups match
                    If Not IsNothing(l.Dst.Group) AndAlso (l.Dst.Group.ID = toGroupID) Then
                        Return l
                    End If
                End If
            End If
        Next

        ' no match found
        Return Nothing

    End Function

End Class
