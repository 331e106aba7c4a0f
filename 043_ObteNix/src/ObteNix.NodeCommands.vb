' Holds the node-level commands of the design-map editor: placing a new block linked from the
' selected one, moving or opening the maps that own or contain a node, building a new map from the
' selection, impact highlighting and filtered impact views, container registration, bringing
' out-of-date nodes and components up to date, parameter import and group assignment. Each command
' works on the shared model (m_designMap), the drawn graph (AddFlow1), the bridge between them
' (m_KNGItems) and m_Selection, and it keeps graph and model changes in step. Edits are wrapped in
' GraphBeginUpdate/GraphEndUpdate and set DesignMapChanged. Results that the host must show are
' handed out through the Open, OpenTestView, ShowPropertyPage and SelectionChange events.
Imports DranoTo

Imports Lassalle.Flow

Partial Public Class ObteNix
        Inherits System.Windows.Forms.UserControl

#Region "Private/Friend Function"

    ''' <summary>
    ''' Creates a block from in_blockObject and links it from the selected node (org). It joins
    ''' org's group when asked to or when that group is editable, then places the block and asks the
    ''' user to confirm the link type before editing starts. Returns False if the block cannot be
    ''' created or the group refuses the node or the link. Each of those exits first calls
    ''' GraphEndUpdate to close the update bracket opened below.
    ''' </summary>
    Private Function m_PlaceBlockAndLink(ByVal in_blockObject As Object, ByVal In_addtoGroup As Boolean) As Boolean
        GraphBeginUpdate()
        ' The selected item is taken as a KNGNode. It is the source of the new link and the anchor
        ' for manual placement.
        Dim org As KNGNode = AddFlow1.SelectedItem

        '新增Block
        Dim newblock As KNGNode = m_KNGItems.AddNewGNode(in_blockObject)

        '新增Link
        Dim link As KNGLink

        ' A plain group that accepts children and is editable overrides a False argument, so the
        ' new block joins its parent's group. Components never trigger this override; a block goes
        ' into a component only when the caller passed True.
        If org.Group IsNot Nothing Then
            Dim thorg As KNGGroup = org.Group
            If Not TypeOf (thorg) Is KNGComponent Then
                If thorg IsNot Nothing Then
                    If thorg.CanAddChild And thorg.CanEdit Then
                        In_addtoGroup = True
                    End If
                End If
            End If
        End If
        If newblock Is Nothing Then
            GraphEndUpdate()
            Return False
        End If
        newblock.Draw()
        If In_addtoGroup Then
            ' The component test comes first because a KNGComponent is also accepted where a
            ' KNGGroup is expected (see the TypeOf check above), so the KNGGroup branch would
            ' otherwise catch it.
            If TypeOf org.Group Is KNGComponent Then
                Dim thorg As KNGComponent = org.Group
                ' If the component refuses the node, the block is taken out of both the model and
                ' the graph so the two stay consistent.
                If thorg.AddNode(newblock) = False Then
                    m_designMap.Nodes.Remove(newblock.DesignMapNode)
                    Me.AddFlow1.Nodes.Remove(newblock)
                    GraphEndUpdate()
                    Return False
                End If
                newblock.MapLinks()
                thorg.LayOut()
            ElseIf TypeOf org.Group Is KNGGroup Then
                Dim thorg As KNGGroup = org.Group
                If thorg.AddNode(newblock) = False Then
                    m_designMap.Nodes.Remove(newblock.DesignMapNode)
                    Me.AddFlow1.Nodes.Remove(newblock)
                    GraphEndUpdate()

                    Return False
                End If
                newblock.MapLinks()
                thorg.LayOut()
            End If
        End If
        ' The link is created only after group membership is settled, so it can be added to the
        ' same group below.
        link = m_KNGItems.AddNewGLink(org, newblock)
        ' If the group refuses the link, everything is rolled back: the model link, then the graph
        ' link, then the block. After that the layout is redrawn.
        If In_addtoGroup Then
            If TypeOf org.Group Is KNGComponent Then
                Dim thorg As KNGComponent = org.Group
                If thorg.AddLink(link) Then
                    thorg.LayOut()
                Else
                    If link.KNLink IsNot Nothing Then
                        m_designMap.Links.Remove(link.KNLink, False)
                    End If
                    link.Remove()
                    m_designMap.Nodes.Remove(newblock.DesignMapNode)
                    Me.AddFlow1.Nodes.Remove(newblock)
                    RedrawLayout()
                    GraphEndUpdate()

                    Return False
                End If
            ElseIf TypeOf org.Group Is KNGGroup Then
                Dim thorg As KNGGroup = org.Group
                If thorg.AddLink(link) Then
                    thorg.LayOut()
                Else
                    If link.KNLink IsNot Nothing Then
                        m_designMap.Links.Remove(link.KNLink, False)
                    End If
                    link.Remove()
                    m_designMap.Nodes.Remove(newblock.DesignMapNode)
                    Me.AddFlow1.Nodes.Remove(newblock)
                    RedrawLayout()
                    GraphEndUpdate()
                    Return False
                End If
            End If
        End If

        ' From here to the end of the method, errors in bringing items into view, positioning,
        ' layout or link confirmation are skipped and execution continues.
        On Error Resume Next

        newblock.BringIntoView()
        link.BringIntoView()
        newblock.BringToFront()
        link.BringToFront()
        ' In manual edit mode the block is placed beside org by arithmetic. Otherwise the
        ' automatic layout positions it.
        If m_ManualEdit Then
            Select Case m_Orientation
                Case KNDesignMapView.enumOrientation.Up, KNDesignMapView.enumOrientation.Down
                    ' For vertical orientation the block goes to the right of org,
                    ' BlocksDistance.Width away, and is stepped down by Lines2Block.Height for
                    ' each outgoing link beyond the first. Example: org at (100,50), width 80,
                    ' BlocksDistance.Width 40, Lines2Block.Height 30, and 3 out-links including
                    ' the new one give (220, 110).
                    newblock.Location = New System.Drawing.PointF(org.Location.X + org.Size.Width + CType(m_LayOut.Config.CurrentSetting.BlocksDistance.Width, Single), org.Location.Y + (m_LayOut.Config.CurrentSetting.Lines2Block.Height * (org.OutLinks.Count - 1)))
                Case KNDesignMapView.enumOrientation.Left, KNDesignMapView.enumOrientation.Right
                    ' Horizontal orientation mirrors the rule above: the block goes below org by
                    ' BlocksDistance.Height and is stepped right by Lines2Block.Width for each
                    ' extra out-link.
                    newblock.Location = New System.Drawing.PointF(org.Location.X + (m_LayOut.Config.CurrentSetting.Lines2Block.Width * (org.OutLinks.Count - 1)), org.Location.Y + org.Size.Height + CType(m_LayOut.Config.CurrentSetting.BlocksDistance.Height, Single))
            End Select
        Else
            RedrawLayout()
        End If
        m_Selection.SetSelection(link)
        GraphEndUpdate()

        ' Confirmation runs after the update bracket is closed, so the user sees the placed link.
        ' A Nothing result removes the new block, but the method still returns True.
        link = Me.ConfirmLinkType(link, True, True)
        If link Is Nothing Then
            m_designMap.Nodes.Remove(newblock.DesignMapNode)
            Me.AddFlow1.Nodes.Remove(newblock)
            RedrawLayout()
        Else
            link.Draw()
            newblock.Draw()
            m_Selection.SetSelection(newblock)
            RedrawLayout()
            newblock.BringToFront()
            newblock.BeginEdit()
        End If
        ' The map is marked changed on both confirmation outcomes, because the graph was edited
        ' either way.
        DesignMapChanged = True
        Return True
    End Function
    ''' <summary>
    ''' The user picks a map containing the node, and the node's ownership is moved to that map's
    ''' ID. Returns False without changes if no map is chosen.
    ''' </summary>
    Friend Function TransferOwnerShip(ByVal in_Gnode As KNGNode) As Boolean
        Dim mapOwner As DranoTo.KNDesignMap = New DranoTo.KNDialogue().SelectContainingMap(in_Gnode.KNNode, m_designMap, True)
        If mapOwner IsNot Nothing Then
            in_Gnode.DesignMapNode.TransferOwner(mapOwner.ID)
            in_Gnode.Draw()
            DesignMapChanged = True
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lets the user pick a map that contains the node, refreshes its document to the latest
    ''' version, and raises Open with the map ID and node ID so the host can show that node.
    ''' </summary>
    Friend Sub OpenAssociatedDM(ByVal in_Gnode As KNGNode)
        If in_Gnode Is Nothing Then
            Return
        End If
        Dim m As DranoTo.KNDesignMap = New DranoTo.KNDialogue().SelectContainingMap(in_Gnode.KNNode, m_designMap, True)
        If m IsNot Nothing Then
            If m.Document IsNot Nothing Then
                m.Document.GetLatestVersion(True)
            End If
            RaiseEvent Open(m.ID, in_Gnode.ID)
        End If
    End Sub
    ''' <summary>
    ''' Opens the map that owns the node. A ViewOnlyGroup carries its owner map ID itself; any other
    ''' node uses its KNNode's OwnerID. Nothing happens when the owner is the project's system map.
    ''' </summary>
    Friend Sub OpenOwner(ByVal in_Gnode As KNGNode)
        If in_Gnode Is Nothing Then Return
        Dim mapOwnerID As String
        If TypeOf in_Gnode Is ViewOnlyGroup Then
            mapOwnerID = CType(in_Gnode, ViewOnlyGroup).OwnerKDMId
        Else
            If in_Gnode.KNNode.OwnerID = m_designMap.Project.GetSystemMapID Then Return
            mapOwnerID = in_Gnode.KNNode.OwnerID
        End If

        ' The owner's document is found through the global project list and refreshed before the
        ' map is resolved from it, so the opened map reflects the latest version.
        Dim ownDoc As KNDocument = g_system.GetProjects.GetDesignMapDocument(mapOwnerID)
        ownDoc.GetLatestVersion(True)
        Dim m As DranoTo.KNDesignMap = ownDoc.Project.GetDesignMap(ownDoc)

        If m IsNot Nothing Then
            RaiseEvent Open(m.ID, in_Gnode.ID)
        End If
    End Sub

    ''' <summary>
    ''' Creates a new map, named after the current node's text or a default name, and copies the
    ''' selected nodes and links into it. A selected component is expanded: a node group with the
    ''' component's ID is created and filled with the nodes and links of the component's own design
    ''' map. The new map is saved and opened.
    ''' </summary>
    Friend Sub CreateNewDesignmap()
        Dim newDialogue As New DranoTo.KNDialogue
        Dim mapName As String = "DesignMapName"
        If TypeOf m_Selection.CurrentObject Is KNGNode Then
            mapName = CType(m_Selection.CurrentObject, KNGNode).Text
        End If
        Dim newMap As DranoTo.KNDesignMap = newDialogue.CreateDesignMap(m_designMap.Project, mapName)
        If newMap IsNot Nothing Then
            ' Items that are neither nodes nor links are ignored.
            For i As Integer = 0 To AddFlow1.SelectedItems.Count - 1
                If TypeOf AddFlow1.SelectedItems(i) Is KNGNode Then
                    Dim newNode As KNGNode = CType(AddFlow1.SelectedItems(i), KNGNode)
                    newMap.Nodes.Add(newNode.DesignMapNode)
                    If TypeOf newNode Is KNGComponent Then
                        ' The group reuses the component's ID, so the component and its group in
                        ' the new map share one identity.
                        Dim newGroup As New KNDesignMapNodeGroup(newMap)
                        Dim nCom As KNGComponent = CType(newNode, KNGComponent)
                        newGroup.ID = nCom.ID
                        newMap.NodeGroups.Add(newGroup)
                        For Each n As DranoTo.KNDesignMapNode In nCom.Component.GetDesignMap.Nodes
                            ' Add returns the index, and the group receives the instance as stored
                            ' in newMap.
                            Dim nIndex As Integer = newMap.Nodes.Add(n)
                            newGroup.AddNode(newMap.Nodes(nIndex))
                        Next
                        For Each l As DranoTo.KNLink In nCom.Component.GetDesignMap.Links
                            newMap.Links.Add(l, False, False)
                            newGroup.AddLink(l)
                        Next

                    End If

                ElseIf TypeOf AddFlow1.SelectedItems(i) Is KNGLink Then
                    Dim newLink As KNGLink = CType(AddFlow1.SelectedItems(i), KNGLink)
                    newMap.Links.Add(newLink.KNLink, True, False)
                End If
            Next
            ' Locally modified before saving; Open gets an empty node ID, so no block is focused.
            newMap.Status = DranoTo.KNDesignMap.LocalStatus.LocallyModified
            newMap.Save()
            RaiseEvent Open(newMap.ID, "")
        End If

    End Sub

    ''' <summary>
    ''' The current map is saved without prompting before the legacy object is passed to the
    ''' application linker registered for its type. Nodes without a legacy object, or types without
    ''' a linker, do nothing after the save.
    ''' </summary>
    Friend Sub OpenSource(ByVal in_Node As DranoTo.KNDesignMapNode)
        If in_Node Is Nothing Then Return
        Save(False)
        If in_Node.LegacyObject IsNot Nothing Then
            Dim app As DranoTo.ApplicationLinker = g_system.GetApplicationLinkers.GetApplicationLinker(in_Node.LegacyObject.LegacyObjectType)
            If app IsNot Nothing Then
                app.ShowObject(in_Node.LegacyObject)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks a temporary snapshot of the graph for the nodes and links that affect in_Node. Those
    ''' items are highlighted opaque blue and the node itself red. The selection is cleared first,
    ''' and SelectionChange is raised afterwards so listeners see the empty selection. Result items
    ''' with no graph counterpart are skipped.
    ''' </summary>
    Friend Sub HighlightWhoAffectsMe(ByVal in_Node As KNGNode)

        Dim nodes As New DranoTo.KNDesignMapNodes
        Dim links As New DranoTo.KNDesignMapLinks
        ' in_Node.ID is always found here, because GetDesignView adds the design-map node of every
        ' graph node.
        GetDesignView.Nodes(in_Node.ID).Affecting(nodes, links)
        m_Selection.SelectNone()
        Dim node As KNGNode
        Dim link As KNGLink
        For Each n As DranoTo.KNDesignMapNode In nodes
            node = m_KNGItems.GetGNode(n.ID)
            If node IsNot Nothing Then
                node.HighLight(Color.FromArgb(255, 0, 0, 255), True, Color.FromArgb(255, 0, 0, 255))
            End If
        Next
        For Each l As DranoTo.KNLink In links
            link = m_KNGItems.GetGLink(l)
            If link IsNot Nothing Then
                link.HighLight(Color.FromArgb(255, 0, 0, 255), True)
            End If
        Next
        in_Node.HighLight(Color.Red, True, Color.Red)
        RaiseEvent SelectionChange(m_Selection)
    End Sub

    ''' <summary>
    ''' Builds an unsaved map from what the graph currently shows: every node's design-map node, and
    ''' the links found on each node, except rigid links and links touching a group. The dependency
    ''' queries therefore run over node-to-node links only. The viewer flag is copied because
    ''' Links.Add receives it.
    ''' </summary>
    Private Function GetDesignView() As DranoTo.KNDesignMap
        Dim newMap As New DranoTo.KNDesignMap
        newMap.IsDMViewer = m_designMap.IsDMViewer
        For Each gn As KNGNode In AddFlow1.Nodes
            newMap.Nodes.Add(gn.DesignMapNode)
        Next

        For Each gn As KNGNode In AddFlow1.Nodes
            For Each l As KNGLink In gn.Links
                If Not (l.Rigid Or l.Org.IsGroup Or l.Dst.IsGroup) Then
                    newMap.Links.Add(l.KNLink, False, newMap.IsDMViewer)
                End If
            Next
        Next
        Return newMap
    End Function

    ''' <summary>
    ''' Mirrors HighlightWhoAffectsMe, but queries what in_Node affects and highlights the result
    ''' opaque green.
    ''' </summary>
    Friend Sub HighlightWhoIAffect(ByVal in_Node As KNGNode)
        Dim nodes As New DranoTo.KNDesignMapNodes
        Dim links As New DranoTo.KNDesignMapLinks
        GetDesignView.Nodes(in_Node.ID).Affected(nodes, links)
        m_Selection.SelectNone()
        Dim node As KNGNode
        Dim link As KNGLink
        For Each n As DranoTo.KNDesignMapNode In nodes
            node = m_KNGItems.GetGNode(n.ID)
            If node IsNot Nothing Then
                node.HighLight(Color.FromArgb(255, 0, 255, 0), True, Color.FromArgb(255, 0, 255, 0))
            End If
        Next
        For Each l As DranoTo.KNLink In links
            link = m_KNGItems.GetGLink(l)
            If link IsNot Nothing Then
                link.HighLight(Color.FromArgb(255, 0, 255, 0), True)
            End If
        Next

        in_Node.HighLight(Color.Red, True, Color.Red)
        RaiseEvent SelectionChange(m_Selection)
    End Sub

    ''' <summary>
    ''' Unlike the highlight variants, this runs the affecting filter over the full saved model.
    ''' CurrentNode is set before Filter because the filter receives only the map. The result keeps
    ''' the source map's ID, is rooted at the node, gets a localized name and is switched into test
    ''' mode before the host opens it for impact analysis.
    ''' </summary>
    Friend Sub ShowWhoAffectsMe(ByVal in_Node As KNGNode)
        Dim newFilter As New DranoTo.KNFilterAffecting
        m_designMap.CurrentNode = in_Node.DesignMapNode
        Dim resultMap As DranoTo.KNDesignMap = newFilter.Filter(m_designMap, 0, True)
        resultMap.ID = m_designMap.ID
        resultMap.AutomaticRoot = in_Node.ID
        resultMap.Name = String.Format(PublicShare.GetLocalizedString("strBlocksAffecting"), in_Node.Text)
        resultMap.StartTestMode()

        RaiseEvent OpenTestView(resultMap, in_Node.ID, EnumGraphMode.ImpactAnalysisMode, Nothing, m_Orientation)

    End Sub

    ''' <summary>
    ''' Same sequence as ShowWhoAffectsMe, using the affected filter and its own localized title.
    ''' </summary>
    Friend Sub ShowWhoIAffect(ByVal in_Node As KNGNode)
        Dim newFilter As New DranoTo.KNFilterAffected
        m_designMap.CurrentNode = in_Node.DesignMapNode
        Dim resultMap As DranoTo.KNDesignMap = newFilter.Filter(m_designMap, 0, True)
        resultMap.ID = m_designMap.ID
        resultMap.AutomaticRoot = in_Node.ID
        resultMap.Name = String.Format(PublicShare.GetLocalizedString("strBlocksAffected"), in_Node.Text)
        resultMap.StartTestMode()

        RaiseEvent OpenTestView(resultMap, in_Node.ID, EnumGraphMode.ImpactAnalysisMode, Nothing, m_Orientation)

    End Sub

    ''' <summary>
    ''' Uses the registered filter with this name, or a new one if none is registered. The analysis
    ''' runs only when the user confirms the filter dialog. The result map is prepared exactly as in
    ''' ShowWhoAffectsMe, with the filter's name placed in the title.
    ''' </summary>
    Friend Sub ShowCustomelizedAnalysis(ByVal in_Node As KNGNode, ByVal in_Name As String)
        Dim newFilter As DranoTo.KNCustomziedFilter = g_system.GetFilters.GetFilter(in_Name)
        If newFilter Is Nothing Then
            newFilter = New DranoTo.KNCustomziedFilter(in_Name)
        End If
        If newFilter IsNot Nothing AndAlso newFilter.ShowDialog(False) Then
            m_designMap.CurrentNode = in_Node.DesignMapNode
            Dim resultMap As DranoTo.KNDesignMap = newFilter.Filter(m_designMap, 0, True)
            resultMap.ID = m_designMap.ID
            resultMap.AutomaticRoot = in_Node.ID
            resultMap.Name = String.Format(PublicShare.GetLocalizedString("strFilterAnalysis"), newFilter.Name, in_Node.Text)
            resultMap.StartTestMode()
            RaiseEvent OpenTestView(resultMap, in_Node.ID, EnumGraphMode.ImpactAnalysisMode, Nothing, m_Orientation)
        End If
    End Sub

    ''' <summary>
    ''' Adds the node as an entry in a container folder chosen by the user. It requires a node with
    ''' a design-map node, a KNNode, non-empty short text and a revision of at least 1; otherwise it
    ''' returns silently.
    ''' </summary>
    Friend Sub AddToContainer(ByVal in_Node As KNGNode)
        Dim newd As New DranoTo.KNDialogue
        If in_Node Is Nothing OrElse in_Node.DesignMapNode Is Nothing OrElse in_Node.KNNode Is Nothing OrElse in_Node.KNNode.ShortText = "" OrElse in_Node.DesignMapNode.Revision < 1 Then Return
        Dim container As KNContainer
        Dim parentNode As KNContainerTreeNode
        Dim selectMap As String
        newd.SelectContainerFolder(m_designMap.Project, container, parentNode, selectMap)
        ' A cancelled or incomplete folder choice leaves container or parentNode empty, and
        ' nothing is added.
        If container Is Nothing Or parentNode Is Nothing Then Return
        ' An existing entry under the same parent with the same design-node ID or the same name
        ' shows message 20112 and stops, so no duplicate entries are created.
        For Each tn As KNContainerTreeNode In container.GetNodes(selectMap, parentNode.ID)
            If tn.DesignNodeID = in_Node.ID Or tn.Name = in_Node.KNNode.ShortText Then
                PublicShare.KNMsgBox(20112)
                Return
            End If
        Next
        Dim newTreeNode As New DranoTo.KNContainerTreeNode
        newTreeNode.DesignNodeID = in_Node.ID
        newTreeNode.Name = in_Node.KNNode.ShortText
        newTreeNode.ParentID = parentNode.ID
        container.AddTreeNode(newTreeNode)

    End Sub

    ''' <summary>
    ''' Splitting is delegated to m_KNGItems, followed by a full refresh. The result is always True.
    ''' </summary>
    Friend Function SplitNode(ByVal in_Gnode As KNGNode) As Boolean
        m_KNGItems.SplitNode(in_Gnode)
        Refresh(False)
        DesignMapChanged = True
        Return True
    End Function

    ''' <summary>
    ''' Acts only on nodes that are not up to date, and only in an editable map. A component is
    ''' resynchronised through UpdateComponent. Other nodes go through the update dialog, whose
    ''' result decides the follow-up.
    ''' </summary>
    Private Function ConfirmUpdate(ByVal in_confirmNode As KNGNode) As Boolean

        If in_confirmNode Is Nothing Then Return False
        If in_confirmNode.UptoDate Then Return False
        If m_IsReadOnly Then Return False

        ' Computed before the dialog runs, so it reflects the node's text as it was before the
        ' update.
        Dim isReplacedByNode As Boolean = (in_confirmNode.KNNode.ShortText.ToLower.StartsWith("replaced by"))
        SetNewCursor(Cursors.WaitCursor)
        If TypeOf in_confirmNode Is KNGComponent Then
            UpdateComponent(in_confirmNode)
            Refresh(False)
            PublicShare.KNMsgBox(20110)
        Else
            ' Approval is offered only when the map is editable and the map allows approval.
            Dim ur As frmUpdateBlock.enumUpdateResult = in_confirmNode.Update(Not m_IsReadOnly And m_designMap.CanApprove, m_AllowTest)
            Select Case ur
                Case frmUpdateBlock.enumUpdateResult.Accept
                    ' An accepted node whose text starts with "replaced by" changes the graph's
                    ' structure, so the whole graph is resynchronised instead of opening the
                    ' property page.
                    If Not isReplacedByNode Then
                        RaiseEvent ShowPropertyPage(in_confirmNode.DesignMapNode, Not m_IsReadOnly, False)

                    Else
                        SyncGraphWithDesignmap()
                    End If
                Case frmUpdateBlock.enumUpdateResult.TestImpact
                    ' For TestImpact the live map is left untouched: a clone in test mode gets the
                    ' node's content replaced by a test node built with the clone's TestKey. The
                    ' change is accepted there and the clone is opened as a test view.
                    Dim oldNode As DranoTo.KNNode = m_designMap.Nodes(in_confirmNode.ID).KNNode
                    Dim newDesign As DranoTo.KNDesignMap = m_designMap.Clone
                    newDesign.Name = String.Format(PublicShare.GetLocalizedString("ImpactTestName"), in_confirmNode.Text, m_designMap.Name)
                    newDesign.StartTestMode()
                    Dim newNode As DranoTo.KNDesignMapNode = newDesign.Nodes(in_confirmNode.ID)
                    newNode.Update(oldNode.CreateTestNode(newDesign.TestKey), False)
                    newNode.AcceptNodeChange()
                    RaiseEvent OpenTestView(newDesign, in_confirmNode.ID, EnumGraphMode.TestMode, Nothing, m_Orientation)


            End Select
        End If

        ResetCursor()
    End Function

    ''' <summary>
    ''' Brings a component's graph contents into line with its current design map (cd) in three
    ''' passes: remove children that cd no longer has, add cd's nodes that are missing, then
    ''' reconcile links. Returns False with no changes when the map is read-only or its document
    ''' cannot be modified.
    ''' </summary>
    Private Function UpdateComponent(ByVal in_Component As KNGComponent) As Boolean
        If m_IsReadOnly Then Return False
        If m_Document Is Nothing OrElse Not m_Document.CanModify Then Return False
        in_Component.DesignMapNode.AcceptNodeChange()
        in_Component.Component.Refresh()
        Dim cd As KNDesignMap = in_Component.Component.GetDesignMap
        Dim removenode As New ArrayList
        Dim RemoveLinks As New ArrayList
        ' Stale children are collected into lists first and removed afterwards, so the Children
        ' collection is not changed while it is being enumerated.
        For Each n As Object In in_Component.Children
            If TypeOf n Is KNGNode Then
                Dim GBlock As KNGNode = n
                If cd.Nodes(GBlock.ID) Is Nothing Then
                    removenode.Add(GBlock)
                End If
            ElseIf TypeOf n Is KNGLink Then
                Dim GLink As KNGLink = n
                If cd.Links(GLink.KNLink.FromNodeID, GLink.KNLink.ToNodeID) Is Nothing Then
                    RemoveLinks.Add(GLink)
                End If
            End If
        Next

        ' Links are removed before nodes, so no graph link is left pointing at a removed node.
        For Each l As KNGLink In RemoveLinks
            l.RemoveMapedLink()
            in_Component.RemoveLink(l)
            m_designMap.Links.Remove(l.KNLink, False)
            l.Remove()
        Next
        For Each g As KNGNode In removenode
            g.RemoveMapedLinks()

            ' A node with more than one brother, or one owned by this map, is only moved out of
            ' the component and stays in the graph. Any other node is also deleted from the model
            ' and the graph.
            If g.Brothers.Count > 1 Or (g.DesignMapNode IsNot Nothing AndAlso g.DesignMapNode.KNNode IsNot Nothing AndAlso g.DesignMapNode.KNNode.OwnerID = m_designMap.ID) Then
                m_KNGItems.MoveOutGroup(g, False)
            Else
                m_KNGItems.MoveOutGroup(g, False)
                m_designMap.Nodes.Remove(g.DesignMapNode)
                g.Remove()
            End If
        Next

        'Add Nodes and links
        For Each n As DranoTo.KNDesignMapNode In cd.Nodes
            ' For a missing node: with no graph node at all, a new one is created. A graph node
            ' not present in this map gets a new design-map node and stops being view-only. A node
            ' that is duplicated or already in another group is duplicated into the component.
            ' Otherwise the existing node is moved in.
            If Not in_Component.Contains(n.ID) Then
                Dim existNode As KNGNode = m_KNGItems.GetGNode(n.ID)
                If existNode Is Nothing Then
                    Dim newNode As KNGNode = m_KNGItems.AddNewGNode(n.KNNode)
                    m_KNGItems.MoveIntoComponent(newNode, in_Component)
                Else
                    If m_designMap.Nodes(n.ID) Is Nothing Then
                        Dim newDMN As DranoTo.KNDesignMapNode = m_KNGItems.AddNewDesignMapNode(n.KNNode)
                        existNode.DesignMapNode = newDMN
                        existNode.OnlyForView = False
                        existNode.Draw()
                        m_KNGItems.MoveIntoComponent(existNode, in_Component)
                    Else
                        If existNode.DesignMapNode.Duplicated Or existNode.Group IsNot Nothing Then
                            Dim newNode As KNGNode = m_KNGItems.DuplicateNode(existNode, True)
                            m_KNGItems.MoveIntoComponent(newNode, in_Component)
                        Else
                            m_KNGItems.MoveIntoComponent(existNode, in_Component)
                        End If
                    End If
                End If
            End If
        Next

        'Add links
        Dim newLinks As DranoTo.KNDesignMapLinks = cd.Links.Clone
        For Each l As DranoTo.KNLink In cd.Links
            ' Links whose ends are not both in cd are skipped, because they cannot be drawn inside
            ' the component.
            If Not (cd.Nodes(l.FromNodeID) Is Nothing Or cd.Nodes(l.ToNodeID) Is Nothing) Then
                Dim existLink As KNGLink = m_KNGItems.GetGLink(l.FromNodeID, l.ToNodeID, True)
                If existLink Is Nothing Then
                    m_KNGItems.AddExistKNLink(l)
                    Dim newLink As KNGLink = m_KNGItems.BuildGLink(l, in_Component)
                    in_Component.AddLink(newLink)
                    newLink.MapLink()
                Else
                    Dim el As DranoTo.KNLink = existLink.KNLink
                    ' A matching link that belongs elsewhere triggers a warning, unless it was
                    ' view-only. It is detached from its origin's out-links and rebuilt inside the
                    ' component; a model link is added only if the map has none for that pair.
                    If Not existLink.Group Is in_Component Then

                        If Not existLink.OnlyForView Then PublicShare.KNMsgBox("str20123", existLink.Org.Text, existLink.Dst.Text)

                        existLink.RemoveMapedLink()
                        existLink.OnlyForView = False
                        existLink.Org.OutLinks.Remove(existLink)

                        If m_designMap.Links(l.FromNodeID, l.ToNodeID) Is Nothing Then
                            m_KNGItems.AddExistKNLink(l)
                        End If
                        existLink = m_KNGItems.BuildGLink(l, in_Component)
                        If existLink IsNot Nothing Then
                            in_Component.AddLink(existLink)
                            existLink.MapLink()
                        End If
                    Else
                        ' A link already in the component is replaced only when its type name or
                        ' either end differs from cd's link.
                        If Not (el.LinkType.Name = l.LinkType.Name And el.FromNodeID = l.FromNodeID And el.ToNodeID = l.ToNodeID) Then
                            existLink.RemoveMapedLink()
                            m_KNGItems.RemoveGLink(existLink, True, False)
                            m_KNGItems.AddExistKNLink(l)
                            Dim newLink As KNGLink = m_KNGItems.BuildGLink(l, in_Component)
                            in_Component.AddLink(newLink)
                            newLink.MapLink()
                        End If
                    End If
                End If

            End If

        Next

        ' Layout and expansion run once, after all three passes, so the component is arranged
        ' around its final contents.
        in_Component.LayOut()
        in_Component.Expand()
        Return True
    End Function

    Friend Sub ImportParameter(ByVal in_node As KNGNode)
        in_node.DesignMapNode.ImportParameter()
        DesignMapChanged = True
    End Sub


    ''' <summary>
    ''' Works only for node types that both use and parse text. The user confirms parameters derived
    ''' from the display text; they are set on a clone, which is written back through Update.
    ''' </summary>
    Friend Sub ImportParameterFromText(ByVal in_node As KNGNode)
        Dim p As DranoTo.KNParameters
        Dim newd As New DranoTo.KNDialogue
        If in_node.KNNode.NodeType.UseText AndAlso in_node.KNNode.NodeType.ParseText Then
            Dim tn As DranoTo.KNNode = in_node.KNNode.Clone
            p = newd.ConfirmParameters(in_node.KNNode.Parameters, "", in_node.KNNode.DisplayText)
            tn.Parameters = p
            in_node.DesignMapNode.Update(tn, True)
            DesignMapChanged = True
        End If
    End Sub

    ''' <summary>
    ''' The type is looked up by name, and the node is selected again after the change.
    ''' </summary>
    Friend Sub ChangeNodeType(ByVal in_node As KNGNode, ByVal in_type As String)
        in_node.DesignMapNode.SetNodeType(g_nodeTypes.GetNodeTypeByName(in_type))
        m_Selection.SetSelection(in_node)
    End Sub

    ''' <summary>
    ''' Moves the selected nodes into the group chosen with them. A node with more than one brother
    ''' is first duplicated through DuplicateToComponent. Returns True if at least one move
    ''' succeeded and False otherwise, but DesignMapChanged is set for every node whether or not the
    ''' move succeeded.
    ''' </summary>
    Friend Function AssignToGroup() As Boolean
        GraphBeginUpdate()
        Dim nodes As ArrayList
        Dim group As KNGGroup

        If m_Selection.GetNodeAndGroup(nodes, group) Then
            For Each n As KNGNode In nodes
                If n.Brothers.Count > 1 Then
                    DuplicateToComponent(n, group)
                End If
                If m_KNGItems.MoveIntoGroup(n, group) Then
                    AssignToGroup = True
                    group.LayOut()
                    m_Selection.SetSelection(n)
                End If

                DesignMapChanged = True

            Next
        End If

        ' In manual edit mode the full refresh is skipped so hand-placed positions are kept.
        If Not m_ManualEdit Then
            Refresh(False)
        End If
        GraphEndUpdate()
    End Function

    Friend Function CreateNewGroup() As KNGGroup
        ' Prompts for the name with InputBox. A cancelled prompt returns an empty string, which is
        ' passed on to the overload as is.
        Return CreateNewGroup(InputBox(PublicShare.GetLocalizedString("strEnterNewGroupName"), PublicShare.GetLocalizedString("str10000"), PublicShare.GetLocalizedString("strDefNewGroupName")))
    End Function

#End Region

#Region "EVENT"
#End Region

End Class
