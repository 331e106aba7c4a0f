		'<summary>
		'Contains a group of KNDesignMapNode objects and links
		'</summary>
<CLSCompliant(True)> Public Class KNDesignMapNodeGroup
		'Root thing data
		Public ID As String
		Public Status As String
        Public Root As String
        Public Enum GroupStyle
            HideNodes = 1
            Reconstruct = 2
        End Enum
        ''' <summary>
        ''' Node references that belong to the group, looked up by node ID. AddNode keeps at most
        ''' one node per ID.
        ''' </summary>
        Private m_nodes As KNDesignMapNodes
		''' <summary>
		''' Link references that belong to the group, looked up by their from/to node pair. AddLink
		''' keeps at most one link per pair.
		''' </summary>
		Private m_links As KNDesignMapLinks
		''' <summary>
		''' The map that LoadNodes and LoadLinks resolve IDs against, and that Collapse and Expand
		''' move nodes and links out of and back into.
		''' </summary>
		Private m_designMap As KNDesignMap
		''' <summary>
		''' New groups start as HideNodes. The Style property only reads and writes this field.
		''' </summary>
		Private m_groupStyle As GroupStyle = GroupStyle.HideNodes

		Public Property DesignMap() As KNDesignMap
			Get
				Return m_designMap
			End Get
			Set(ByVal Value As KNDesignMap)
				' Setting the map to Nothing empties this group's node and link lists. Setting any
				' other map keeps the current references.
				m_designMap = Value
				If m_designMap Is Nothing Then
					m_nodes.Clear()
					m_links.Clear()
				End If
			End Set
		End Property

		Public Sub Clear()
			m_nodes.Clear()
			m_links.Clear()
		End Sub

		Public ReadOnly Property Nodes() As KNDesignMapNodes
			Get
				' Builds a new collection on each call, so adding to or removing from the result
				' leaves m_nodes unchanged. Collapse relies on this when it walks the group while
				' removing the same nodes from the map.
				Dim result As New KNDesignMapNodes
				Dim node As KNDesignMapNode

				For Each node In m_nodes
					result.AddReference(node)
				Next
				Return result
			End Get
		End Property
		''' <summary>
		''' Same approach as Nodes: a fresh KNDesignMapLinks is filled on each call, so callers
		''' cannot change m_links through it.
		''' </summary>
		Public ReadOnly Property Links() As KNDesignMapLinks
			Get
				Dim result As New KNDesignMapLinks
				Dim link As KNLink

				For Each link In m_links
					result.AddReference(link)
				Next
				Return result
			End Get
		End Property


        Public Property Style() As GroupStyle
            Get

                Return m_groupStyle

            End Get
            Set(ByVal value As GroupStyle)

                m_groupStyle = value

            End Set
        End Property


        Public Sub AddNode(ByVal in_designMapNode As KNDesignMapNode)
			' A Nothing node is ignored. A node whose ID is already present is also ignored, so
			' the first object added for an ID is the one kept.
			If Not in_designMapNode Is Nothing Then
				If m_nodes.Item(in_designMapNode.ID) Is Nothing Then
					m_nodes.AddReference(in_designMapNode)
				End If
			End If
		End Sub
		Public Sub RemoveNode(ByVal in_designMapNode As KNDesignMapNode)
			' Links that touch the removed node stay in m_links.
			Call m_nodes.RemoveReference(in_designMapNode)
		End Sub
		Public Function HasNode(ByVal in_designMapNode As KNDesignMapNode) As Boolean
			' Membership is tested by ID, not object identity, so a different object with the same
			' ID counts as present.
			Return Not (m_nodes.Item(in_designMapNode.ID) Is Nothing)
		End Function

		Public Sub AddLink(ByVal in_link As KNLink)
			If Not in_link Is Nothing Then
				' Duplicates are judged by direction-sensitive from/to pair. For example, A→B and
				' B→A can both be held, but a second A→B is dropped.
				If m_links.Item(in_link.FromNodeID, in_link.ToNodeID) Is Nothing Then
					m_links.AddReference(in_link)
				End If
			End If
		End Sub
		Public Sub RemoveLink(ByVal in_link As KNLink)
            Call m_links.Remove(in_link, False)
		End Sub
		Public Function HasLink(ByVal in_link As KNLink) As Boolean
			Return Not (m_links.Item(in_link.FromNodeID, in_link.ToNodeID) Is Nothing)
		End Function

		''' <summary>
		''' Returns False and changes nothing if no node with in_oldID is in the group or the new
		''' node is Nothing. Otherwise it swaps the node and renames that ID in every link endpoint.
		''' If a node with the new ID is already present, AddNode keeps that one, but the old node
		''' is still removed and the links are still renamed.
		''' </summary>
		Public Function ReplaceNode(ByVal in_oldID As String, ByVal in_designMapNode As KNDesignMapNode) As Boolean
            Dim oldNode As KNDesignMapNode = m_nodes.Item(in_oldID)

            If Not oldNode Is Nothing And Not in_designMapNode Is Nothing Then
				Call RemoveNode(oldNode)
				Call AddNode(in_designMapNode)

				Call m_links.ReplaceID(in_oldID, in_designMapNode.ID)
				Return True
            End If
            Return False
        End Function

		''' <summary>
		''' Both collections are created here, so the other members can use m_nodes and m_links
		''' without checking for Nothing.
		''' </summary>
		Public Sub New(ByVal in_dm As KNDesignMap)
			m_designMap = in_dm
			m_nodes = New KNDesignMapNodes
			m_links = New KNDesignMapLinks
		End Sub

		''' <summary>
		''' Expects the reader on a &lt;group&gt; element and otherwise reads nothing. The child
		''' order nodeID, optional root, optional status, nodes, links must match Save. An empty
		''' &lt;group/&gt; is skipped, and ID stays Nothing.
		''' </summary>
		Friend Sub Load(ByVal reader As Xml.XmlTextReader)
			If reader.Name = "group" Then
				If reader.IsEmptyElement Then
					reader.Skip()
				Else
					reader.ReadStartElement("group")

					'** Changed to <nodeID>key.value
					reader.ReadStartElement("nodeID")
					' The group ID also serves as the node ID that Collapse and Expand look up in
					' the map for the node standing in for the whole group.
					ID = reader.ReadString()
					reader.ReadEndElement()

					' Any exception while reading root is swallowed and loading carries on. An
					' empty element here is skipped, so Root keeps its prior value (Nothing for a
					' new group).
					Try
						If reader.IsEmptyElement Then
							reader.Skip()
						Else
							reader.ReadStartElement("root")
							Root = reader.ReadString()
							reader.ReadEndElement()
						End If
					Catch ex As Exception
					End Try
					Try
						' Status is only read past: its content is skipped and the field is not
						' set.
						If reader.Name = "status" Then
							reader.ReadStartElement("status")
							reader.Skip()
							reader.ReadEndElement()
						End If
					Catch ex As Exception
					End Try
					' Nodes must be read before links, matching Save. Each loader does nothing
					' unless the reader is on its own element name.
					Call LoadNodes(reader)
					Call LoadLinks(reader)

					reader.ReadEndElement()
				End If
			End If
		End Sub
		''' <summary>
		''' Writes group, nodeID, root, nodes and links in the order Load reads them. No status
		''' element is written.
		''' </summary>
		Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
			'** Changed to <nodeID>key.value
			writer.WriteStartElement("group")
			writer.WriteStartElement("nodeID")
			writer.WriteString(ID)
			writer.WriteEndElement()
			writer.WriteStartElement("root")
			writer.WriteString(Root)
			writer.WriteEndElement()

			Call SaveNodes(writer)
			Call SaveLinks(writer)
			writer.WriteEndElement()
		End Sub
		''' <summary>
		''' Each &lt;node&gt; is resolved by its nodeID against m_designMap.Nodes. The optional
		''' revision and serialNo children are read only to move past them, and their values are
		''' discarded.
		''' </summary>
		Private Sub LoadNodes(ByVal reader As Xml.XmlTextReader)
			If reader.Name = "nodes" Then
				If reader.IsEmptyElement Then
					reader.Skip()
				Else
					Dim nodeID As String
					Dim designMapNode As KNDesignMapNode

					reader.ReadStartElement("nodes")
					' An exception ends the node list early and is passed on to the caller.
					Try
						While Not reader.EOF And reader.Name = "node"
							reader.ReadStartElement("node")
							If Not reader.IsEmptyElement Then
								reader.ReadStartElement("nodeID")
								If Not reader.IsEmptyElement Then
									nodeID = reader.ReadString
								End If
								reader.ReadEndElement()

								' m_designMap must be set and its nodes already loaded. An ID not
								' found in the map is dropped silently, and a Nothing map throws,
								' which ends the list through the rethrow below.
								designMapNode = m_designMap.Nodes.Item(nodeID)
								If designMapNode IsNot Nothing Then
									' This adds straight to m_nodes, so AddNode's duplicate-ID
									' check is not applied during loading.
									m_nodes.AddReference(designMapNode)
								End If

								If reader.Name = "revision" Then
									reader.ReadStartElement("revision")
									If Not reader.IsEmptyElement Then
										reader.ReadString()
										reader.ReadEndElement()
									End If
								End If
								If reader.Name = "serialNo" Then
									reader.ReadStartElement("serialNo")
									If Not reader.IsEmptyElement Then
										reader.Skip()
										reader.ReadEndElement()
									End If
								End If
								reader.ReadEndElement()
							End If
						End While
					Catch ex As Exception
						Throw
					End Try

					reader.ReadEndElement()
				End If
			End If
		End Sub
		''' <summary>
		''' Only node IDs are written. For an empty group, XmlTextWriter emits &lt;nodes /&gt;,
		''' which LoadNodes then skips as an empty element.
		''' </summary>
		Private Sub SaveNodes(ByVal writer As Xml.XmlTextWriter)
			writer.WriteStartElement("nodes")
			Dim node As KNDesignMapNode
			For Each node In m_nodes
				writer.WriteStartElement("node")
				writer.WriteStartElement("nodeID")
				writer.WriteString(node.ID)
				writer.WriteEndElement()
				writer.WriteEndElement()
			Next
			writer.WriteEndElement()
		End Sub

		''' <summary>
		''' Only the from/to IDs are written, not the link type or Tag. On load each link is matched
		''' again against the map's links by that pair.
		''' </summary>
		Private Sub SaveLinks(ByVal writer As Xml.XmlTextWriter)
			writer.WriteStartElement("links")
			Dim link As KNLink

			For Each link In m_links
				writer.WriteStartElement("link")
				writer.WriteStartElement("fromID")
				writer.WriteString(link.FromNodeID)
				writer.WriteEndElement()
				writer.WriteStartElement("toID")
				writer.WriteString(link.ToNodeID)
				writer.WriteEndElement()
				writer.WriteEndElement()
			Next
			writer.WriteEndElement()
		End Sub
		Private Sub LoadLinks(ByVal reader As Xml.XmlTextReader)
			If reader.Name = "links" Then
				If reader.IsEmptyElement Then
					reader.Skip()
				Else
					Dim fromNodeID As String
					Dim toNodeID As String
					Dim link As KNLink

					reader.ReadStartElement("links")
					' A link is kept only if m_designMap.Links has one for this from/to pair. An
					' exception ends the list and is passed on to the caller.
					Try
						While Not reader.EOF And reader.Name = "link"
							reader.ReadStartElement("link")
							' fromID must come before toID. ReadStartElement throws if the order
							' differs, and that exception ends the list.
							reader.ReadStartElement("fromID")
							fromNodeID = reader.ReadString
							reader.ReadEndElement()
							reader.ReadStartElement("toID")
							toNodeID = reader.ReadString
							reader.ReadEndElement()
							reader.ReadEndElement()

							' The link lookup uses the same from/to key as AddLink, so the map's
							' links must already be loaded.
							link = m_designMap.Links.Item(fromNodeID, toNodeID)
							If Not link Is Nothing Then
								m_links.AddReference(link)
							End If
						End While
					Catch ex As Exception
						Throw
					End Try

					reader.ReadEndElement()
				End If
			End If
		End Sub

        ''' <summary>
        ''' Pairs a link with a side flag while ReconstructLink and AddParentLink rebuild links on
        ''' expansion. m_left records which end of the link faced the expanding node when it was
        ''' collected.
        ''' </summary>
        Private Class KNLinkBool
            Public m_link As KNLink = Nothing
            Public m_left As Boolean

            Public Sub New(ByVal link As KNLink, ByVal left As Boolean)

                m_link = link
                m_left = left

            End Sub

        End Class

        ''' <summary>
        ''' Replaces the group's nodes in the map with one node whose ID is the group ID. It
        ''' proceeds only if no such node is in the map yet and the node cache returns one. Links
        ''' among members are moved into a new group stored in that node's Tag. Links to each
        ''' outside node are folded into one link from the group node to that outside node.
        ''' </summary>
        Public Sub Collapse()

            Dim iNode As KNDesignMapNode = m_designMap.Nodes(ID)

            If iNode Is Nothing Then

                Dim newNode As KNNode = Startup.g_system.GetNodeCache().GetNode(ID, False, False)

                If Not newNode Is Nothing Then

                    ' AddNode returns the index of the new entry. The design-map node at that
                    ' index is the one that receives the group.
                    Dim index As Integer = m_designMap.Nodes.AddNode(newNode)

                    iNode = m_designMap.Nodes(index)

                    If Not iNode Is Nothing Then

                        Dim ng As New KNDesignMapNodeGroup(m_designMap)

                        Dim ngL As New Generic.Dictionary(Of String, Generic.List(Of KNLink))
                        Dim ngR As New Generic.Dictionary(Of String, Generic.List(Of KNLink))
                        Dim ngN As New Generic.List(Of KNLink)

                        ' Sorts each member's links: those with both ends in the group go to ngN.
                        ' Outside neighbours are bucketed by ID, in ngL for incoming links and ngR
                        ' for outgoing ones. For example, with members A and B and links A→X, X→B
                        ' and Y→A, the buckets become ngR={X:[A→X]} and ngL={X:[X→B], Y:[Y→A]}.
                        For Each node As KNDesignMapNode In Nodes

                            For Each link As KNLink In node.InLinks

                                If Not m_nodes(link.FromNodeID) Is Nothing Then

                                    ngN.Add(link)

                                Else

                                    Dim nls As Generic.List(Of KNLink) = Nothing
                                    ngL.TryGetValue(link.FromNodeID, nls)
                                    If nls Is Nothing Then
                                        nls = New Generic.List(Of KNLink)
                                        ngL.Add(link.FromNodeID, nls)
                                    End If
                                    nls.Add(link)

                                End If

                            Next

                            For Each link As KNLink In node.OutLinks

                                If Not m_nodes(link.ToNodeID) Is Nothing Then

                                    ngN.Add(link)

                                Else

                                    Dim nls As Generic.List(Of KNLink) = Nothing
                                    ngR.TryGetValue(link.ToNodeID, nls)
                                    If nls Is Nothing Then
                                        nls = New Generic.List(Of KNLink)
                                        ngR.Add(link.ToNodeID, nls)
                                    End If
                                    nls.Add(link)

                                End If

                            Next

                            ng.AddNode(node)
                            ' ngN keeps growing across members, and each internal link is seen
                            ' twice, as an out-link and as an in-link. AddLink's pair check keeps
                            ' each one only once in ng.
                            For Each link As KNLink In ngN
                                ng.AddLink(link)
                            Next

                            m_designMap.Nodes.Remove(node)

                        Next

                        ' The Tag receives the new group ng, not Me. Collapse leaves Me's own
                        ' lists unchanged, and Expand later reads those lists.
                        iNode.Tag = ng
                        Dim sNL As KNLink
                        ' An outside node reached in both directions gets one link, and its ngL
                        ' entry is removed so the next loop does not repeat it. In the example, X
                        ' gets one group→X link holding [A→X] as from-to and [X→B] as to-from.
                        For Each kvp As Generic.KeyValuePair(Of String, Generic.List(Of KNLink)) In ngR
                            Dim key As String = kvp.Key
                            Dim fromToLinks As Generic.List(Of KNLink) = kvp.Value
                            Dim toFromLinks As Generic.List(Of KNLink) = Nothing
                            If ngL.TryGetValue(key, toFromLinks) Then
                                ngL.Remove(key)
                            End If
                            CreateGroupLink(sNL, key, fromToLinks, toFromLinks)
                            m_designMap.Links.Add(sNL, False, False)
                        Next
                        ' What is left in ngL are outside nodes that only link into the group,
                        ' such as Y with [Y→A]. Their group links carry only to-from items.
                        For Each kvp As Generic.KeyValuePair(Of String, Generic.List(Of KNLink)) In ngL
                            Dim key As String = kvp.Key
                            Dim toFromLinks As Generic.List(Of KNLink) = kvp.Value
                            CreateGroupLink(sNL, key, Nothing, toFromLinks)
                            m_designMap.Links.Add(sNL, False, False)
                        Next

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' The new link always runs from the group ID to the outside node, whatever the direction
        ''' of the links it stands for. Direction is kept by which list each item is in.
        ''' ReconstructLink later reads each item's Tag back as the original KNLink.
        ''' </summary>
        Private Sub CreateGroupLink(ByRef link As KNLink, ByVal toNodeID As String, ByVal fromToLinks As Generic.List(Of KNLink), ByVal toFromLinks As Generic.List(Of KNLink))

            link = New KNLink
            link.FromNodeID = ID
            link.ToNodeID = toNodeID

            Dim gLinkData As New KNGroupLink
            If Not fromToLinks Is Nothing Then
                For Each l As KNLink In fromToLinks
                    Dim gLink As New KNGroupLink.KNGroupLinkItem(l.FromNodeID, l.ToNodeID, Nothing, Nothing, l, link.LinkType)
                    gLinkData.FromToLinks.Add(gLink)
                Next
            End If
            If Not toFromLinks Is Nothing Then
                For Each l As KNLink In toFromLinks
                    Dim gLink As New KNGroupLink.KNGroupLinkItem(l.FromNodeID, l.ToNodeID, Nothing, Nothing, l, link.LinkType)
                    gLinkData.ToFromLinks.Add(gLink)
                Next
            End If
            link.Tag = gLinkData

        End Sub

        ''' <summary>
        ''' Reverses Collapse only if the group node is in the map. It re-adds Me's nodes and links,
        ''' rebuilds links from the group node's tagged links, and removes the group node last,
        ''' after its links have been read.
        ''' </summary>
        Public Sub Expand()

            Dim iNode As KNDesignMapNode = m_designMap.Nodes(ID)

            If Not iNode Is Nothing Then

                For Each node As KNDesignMapNode In m_nodes
                    m_designMap.Nodes.Add(node)
                Next
                For Each link As KNLink In m_links
                    m_designMap.Links.Add(link, False, False)
                Next
                ' On in-links the group node is on the To side, so left is False and the far end
                ' is FromNodeID. Out-links below use left True and ToNodeID.
                For Each link As KNLink In iNode.InLinks
                    ' Only links carrying a Tag are rebuilt by these two loops.
                    If Not link.Tag Is Nothing Then
                        Dim gLink As KNGroupLink = CType(link.Tag, KNGroupLink)
                        Dim subLinks As Generic.List(Of KNLinkBool) = Nothing
                        ReconstructLink(subLinks, iNode.ID, link.FromNodeID, False, link)
                        For Each kln As KNLinkBool In subLinks
                            m_designMap.Links.Add(kln.m_link, False, False)
                        Next
                    End If
                Next
                For Each link As KNLink In iNode.OutLinks
                    If Not link.Tag Is Nothing Then
                        Dim gLink As KNGroupLink = CType(link.Tag, KNGroupLink)
                        Dim subLinks As Generic.List(Of KNLinkBool) = Nothing
                        ReconstructLink(subLinks, iNode.ID, link.ToNodeID, True, link)
                        For Each kln As KNLinkBool In subLinks
                            m_designMap.Links.Add(kln.m_link, False, False)
                        Next
                    End If
                Next

                m_designMap.Nodes.Remove(iNode)

            End If

        End Sub

        ''' <summary>
        ''' Turns one link into the plain or regrouped links it stands for, returned in subLinks.
        ''' nodeId is the node being expanded, and oneId is the far end that the results must attach
        ''' to.
        ''' </summary>
        Private Sub ReconstructLink(ByRef subLinks As Generic.List(Of KNLinkBool), ByVal nodeId As String, ByVal oneId As String, ByVal left As Boolean, ByVal link As KNLink)

            subLinks = New Generic.List(Of KNLinkBool)

            ' Base case: if the link does not touch nodeId on the expected side, it is an ordinary
            ' link. It is returned as is, flagged with the side it was reached from.
            If left Then
                If link.FromNodeID <> nodeId Then
                    subLinks.Add(New KNLinkBool(link, True))
                    Exit Sub
                End If
            Else
                If link.ToNodeID <> nodeId Then
                    subLinks.Add(New KNLinkBool(link, False))
                    Exit Sub
                End If
            End If

            ' Recursive case: each stored original link is unpacked and then attached to oneId by
            ' AddParentLink. This nesting lets a group link that contains other group links be
            ' undone level by level.
            Dim gLink As KNGroupLink = CType(link.Tag, KNGroupLink)
            For Each ilink As KNGroupLink.KNGroupLinkItem In gLink.FromToLinks
                Dim sLinks As Generic.List(Of KNLinkBool) = Nothing
                Dim innerLink As KNLink = CType(ilink.Tag, KNLink)
                ReconstructLink(sLinks, nodeId, innerLink.FromNodeID, left, innerLink)
                AddParentLink(subLinks, oneId, left, sLinks)
            Next
            For Each ilink As KNGroupLink.KNGroupLinkItem In gLink.ToFromLinks
                Dim sLinks As Generic.List(Of KNLinkBool) = Nothing
                Dim innerLink As KNLink = CType(ilink.Tag, KNLink)
                ' To-from items run opposite to the group link, so the side flag is flipped for
                ' them. In the example, X→B is reached with left False, its ToNodeID B is not the
                ' group ID, and it comes back flagged False.
                ReconstructLink(sLinks, nodeId, innerLink.ToNodeID, Not left, innerLink)
                AddParentLink(subLinks, oneId, left, sLinks)
            Next

        End Sub

        ''' <summary>
        ''' Adds each rebuilt link to newLinks. A link that already ends at oneId on the matching
        ''' side is added unchanged. Any other link is folded into a synthetic KNLink between its
        ''' inner endpoint and oneId, shared through FindLink so each pair gets one. The original is
        ''' then recorded as an item in that link's KNGroupLink.
        ''' </summary>
        Private Sub AddParentLink(ByVal newLinks As Generic.List(Of KNLinkBool), ByVal oneId As String, ByVal left As Boolean, ByVal links As Generic.List(Of KNLinkBool))

            For Each link As KNLinkBool In links
                If link.m_left Then
                    If left Then 'link.m_left and left
                        ' Case m_left and left: A→X with oneId X ends at oneId and is kept. If it
                        ' ends elsewhere, it is filed under from-to of a new or found link from A
                        ' to oneId.
                        If oneId = link.m_link.ToNodeID Then
                            newLinks.Add(link)
                        Else
                            Dim nullLink As KNLinkBool = FindLink(newLinks, link.m_link.FromNodeID, oneId)
                            Dim grpLink As KNGroupLink = Nothing
                            If nullLink Is Nothing Then
                                Dim newLink As New KNLink
                                newLink.FromNodeID = link.m_link.FromNodeID
                                newLink.ToNodeID = oneId
                                newLink.LinkType = link.m_link.LinkType
                                grpLink = New KNGroupLink
                                newLink.Tag = grpLink
                                nullLink = New KNLinkBool(newLink, True)
                                newLinks.Add(nullLink)
                            Else
                                grpLink = CType(nullLink.m_link.Tag, KNGroupLink)
                            End If
                            Dim newLinkItem As New KNGroupLink.KNGroupLinkItem(link.m_link.FromNodeID, link.m_link.ToNodeID, Nothing, Nothing, link.m_link, link.m_link.LinkType)
                            grpLink.FromToLinks.Add(newLinkItem)
                        End If
                    Else 'link.m_left and Not left
                        ' Case m_left and not left: a link not ending at oneId is filed under
                        ' to-from of a link from oneId to its FromNodeID.
                        If oneId = link.m_link.ToNodeID Then
                            newLinks.Add(link)
                        Else
                            Dim nullLink As KNLinkBool = FindLink(newLinks, oneId, link.m_link.FromNodeID)
                            Dim grpLink As KNGroupLink = Nothing
                            If nullLink Is Nothing Then
                                Dim newLink As New KNLink
                                newLink.FromNodeID = oneId
                                newLink.ToNodeID = link.m_link.FromNodeID
                                newLink.LinkType = link.m_link.LinkType
                                grpLink = New KNGroupLink
                                newLink.Tag = grpLink
                                nullLink = New KNLinkBool(newLink, False)
                                newLinks.Add(nullLink)
                            Else
                                grpLink = CType(nullLink.m_link.Tag, KNGroupLink)
                            End If
                            Dim newLinkItem As New KNGroupLink.KNGroupLinkItem(link.m_link.FromNodeID, link.m_link.ToNodeID, Nothing, Nothing, link.m_link, link.m_link.LinkType)
                            grpLink.ToFromLinks.Add(newLinkItem)
                        End If
                    End If
                Else
                    If left Then 'Not link.m_left and left
                        ' Case not m_left and left: X→B with oneId X starts at oneId and is kept.
                        ' Otherwise it is filed under to-from of a link from its ToNodeID to
                        ' oneId.
                        If oneId = link.m_link.FromNodeID Then
                            newLinks.Add(link)
                        Else
                            Dim nullLink As KNLinkBool = FindLink(newLinks, link.m_link.ToNodeID, oneId)
                            Dim grpLink As KNGroupLink = Nothing
                            If nullLink Is Nothing Then
                                Dim newLink As New KNLink
                                newLink.FromNodeID = link.m_link.ToNodeID
                                newLink.ToNodeID = oneId
                                newLink.LinkType = link.m_link.LinkType
                                grpLink = New KNGroupLink
                                newLink.Tag = grpLink
                                nullLink = New KNLinkBool(newLink, False)
                                newLinks.Add(nullLink)
                            Else
                                grpLink = CType(nullLink.m_link.Tag, KNGroupLink)
                            End If
                            Dim newLinkItem As New KNGroupLink.KNGroupLinkItem(link.m_link.FromNodeID, link.m_link.ToNodeID, Nothing, Nothing, link.m_link, link.m_link.LinkType)
                            grpLink.ToFromLinks.Add(newLinkItem)
                            ' The shared link's flag is set to False whenever a not-m_left item is
                            ' merged into it, including one found by FindLink.
                            nullLink.m_left = False
                        End If
                    Else 'Not link.m_left and Not left
                        ' Case not m_left and not left: a link not starting at oneId is filed
                        ' under from-to of a link from oneId to its ToNodeID.
                        If oneId = link.m_link.FromNodeID Then
                            newLinks.Add(link)
                        Else
                            Dim nullLink As KNLinkBool = FindLink(newLinks, oneId, link.m_link.ToNodeID)
                            Dim grpLink As KNGroupLink = Nothing
                            If nullLink Is Nothing Then
                                Dim newLink As New KNLink
                                newLink.FromNodeID = oneId
                                newLink.ToNodeID = link.m_link.ToNodeID
                                newLink.LinkType = link.m_link.LinkType
                                grpLink = New KNGroupLink
                                newLink.Tag = grpLink
                                nullLink = New KNLinkBool(newLink, True)
                                newLinks.Add(nullLink)
                            Else
                                grpLink = CType(nullLink.m_link.Tag, KNGroupLink)
                            End If
                            Dim newLinkItem As New KNGroupLink.KNGroupLinkItem(link.m_link.FromNodeID, link.m_link.ToNodeID, Nothing, Nothing, link.m_link, link.m_link.LinkType)
                            grpLink.FromToLinks.Add(newLinkItem)
                            nullLink.m_left = False
                        End If
                    End If
                End If

            Next

        End Sub

        ''' <summary>
        ''' Linear search for the first entry with exactly this from and to. It is
        ''' direction-sensitive and returns Nothing when there is no match.
        ''' </summary>
        Private Function FindLink(ByVal newLinks As Generic.List(Of KNLinkBool), ByVal fromId As String, ByVal toId As String) As KNLinkBool

            For Each link As KNLinkBool In newLinks
                If link.m_link.FromNodeID = fromId And link.m_link.ToNodeID = toId Then
                    Return link
                End If
            Next
            Return Nothing

        End Function

    End Class

	'<summary>
	'Contains a list of KNDesignMapNodeGroup objects
	'</summary>
<CLSCompliant(True)> Public Class KNDesignMapNodeGroups
        Inherits CollectionBase

        ''' <summary>
        ''' Handed to every group that Load creates, so it must be set before Load runs.
        ''' </summary>
        Private m_designMap As KNDesignMap

        Public Property DesignMap() As KNDesignMap
            Get
                Return m_designMap
            End Get
            Set(ByVal Value As KNDesignMap)
                ' Passes the map on to every held group. Setting Nothing therefore empties each
                ' group's nodes and links through the group's own setter.
                m_designMap = Value
                Dim nodeGroup As KNDesignMapNodeGroup
                For Each nodeGroup In Me
                    nodeGroup.DesignMap = Value
                Next
            End Set
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As KNDesignMapNodeGroup
            Get
                Return CType(List(index), KNDesignMapNodeGroup)
            End Get
        End Property
        ''' <summary>
        ''' Linear search that returns the first group with a matching ID, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal in_id As String) As KNDesignMapNodeGroup
            Get
                Dim nodeGroup As KNDesignMapNodeGroup

                For Each nodeGroup In Me
                    If nodeGroup.ID = in_id Then
                        Return nodeGroup
                    End If
                Next
                Return Nothing
            End Get
        End Property
		''' <summary>
		''' Collects the groups containing a node with the same ID as in_designMapNode. The result
		''' holds the same group objects and takes its map from the node, not from this collection.
		''' </summary>
		Public ReadOnly Property NodeGroups(ByVal in_designMapNode As KNDesignMapNode) As KNDesignMapNodeGroups
			Get
				Dim result As KNDesignMapNodeGroups
				Dim nodeGroup As KNDesignMapNodeGroup

				result = New KNDesignMapNodeGroups(in_designMapNode.DesignMap)
				For Each nodeGroup In Me
					If nodeGroup.HasNode(in_designMapNode) Then
						result.Add(nodeGroup)
					End If
				Next

				Return result
			End Get
		End Property
		''' <summary>
		''' Group IDs are kept unique. If a group with the same ID exists, that group is returned
		''' and in_group is not added. List.Add returns the new index, which is used to return the
		''' stored group.
		''' </summary>
		Public Function Add(ByRef in_group As KNDesignMapNodeGroup) As KNDesignMapNodeGroup
			Dim nodeGroup As KNDesignMapNodeGroup

			If Not in_group Is Nothing Then
				nodeGroup = Item(in_group.ID)
				If nodeGroup Is Nothing Then
					nodeGroup = Item(List.Add(in_group))
				End If
				Return nodeGroup
			End If

			Return Nothing
		End Function
		Public Function Remove(ByVal in_group As KNDesignMapNodeGroup) As Boolean
			Dim nodeGroup As KNDesignMapNodeGroup

			If Not in_group Is Nothing Then
				' The group removed is the one found by ID, which may be a different object than
				' in_group.
				nodeGroup = Item(in_group.ID)
				If Not nodeGroup Is Nothing Then
					Call List.Remove(nodeGroup)
					Return True
				End If
			End If

			Return False
		End Function

		''' <summary>
		''' Reads consecutive &lt;group&gt; elements. Any exception, including those rethrown by
		''' LoadNodes and LoadLinks, is swallowed and ends the list. The group that failed is not
		''' added, and earlier groups are kept. Groups go through List.Add directly, so Add's ID
		''' check is not applied.
		''' </summary>
		Friend Sub Load(ByVal reader As Xml.XmlTextReader)
			If reader.Name = "groups" Then
				If reader.IsEmptyElement Then
					reader.Skip()
				Else
					Dim nodeGroup As KNDesignMapNodeGroup

					reader.ReadStartElement("groups")
					Try
						While Not reader.EOF And reader.Name = "group"
							nodeGroup = New KNDesignMapNodeGroup(m_designMap)

							Call nodeGroup.Load(reader)

							List.Add(nodeGroup)
						End While
					Catch ex As Exception
					End Try
					reader.ReadEndElement()
				End If
			End If
		End Sub

		''' <summary>
		''' Writes groups in list order, each through the group's own Save, inside one
		''' &lt;groups&gt; element for Load to read back.
		''' </summary>
		Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
			Dim nodeGroup As KNDesignMapNodeGroup

			writer.WriteStartElement("groups")
			For Each nodeGroup In Me
				Call nodeGroup.Save(writer)
			Next
			writer.WriteEndElement()
		End Sub

		Public Sub New(ByVal in_dm As KNDesignMap)
			m_designMap = in_dm
        End Sub

    End Class
