' Keeps the nodes placed on one design map as a list of KNDesignMapNode entries, each with an ID,
' revision, insert time and display data. Adds go through the node cache or the server client, and
' the dashboard project is notified when the owning map is a dashboard. Removals first detach the
' entry's in and out links from the map's link collection. Every stored entry is tied to the
' collection's DesignMap, so that property should be set before nodes are added through the Add
' overloads. Load and Save read and write the same nodes element, field by field in a fixed order.
Imports System.Drawing
Imports System.Collections
Imports System.Collections.Generic

<CLSCompliant(True)> _
Public Class KNDesignMapNodes
    Inherits CollectionBase
	Private m_designMap As KNDesignMap

	Public Property DesignMap() As KNDesignMap
		Get
			Return m_designMap
		End Get
		Set(ByVal value As KNDesignMap)
			' Passing the map on keeps every entry pointing at the same map as its collection,
			' including entries added earlier by AddReference, which does not set it.
			m_designMap = value
			Dim n As KNDesignMapNode
			For Each n In Me
				n.DesignMap = value
			Next
		End Set
	End Property

	Default Public ReadOnly Property Item(ByVal in_ID As String) As KNDesignMapNode
        Get
            Dim n As KNDesignMapNode
            ' A linear search that returns the first entry with a matching ID, or Nothing when
            ' none matches.
            For Each n In Me
                If n.ID = in_ID Then
                    Return n
                End If
            Next
            Return Nothing
        End Get
	End Property

	Default Public ReadOnly Property Item(ByVal index As Integer) As KNDesignMapNode
		Get
			Dim env As KNDesignMapNode = Nothing
			' A negative index gives Nothing, but an index at or past Count still throws from the
			' underlying list.
			If index >= 0 Then
				env = CType(List(index), KNDesignMapNode)
			End If
			Return env
		End Get
	End Property

	Friend Function GetFirstNCreatedNodes(ByVal n As Integer) As KNDesignMapNodes
		' With Count at zero this declares an empty array, so the sort does nothing.
		Dim nodeArray(Count - 1) As KNDesignMapNode
		Dim i As Integer

		For i = 0 To Count - 1
			nodeArray(i) = Me(i)
		Next i

		Dim compare As CompareInsertTime = New CompareInsertTime
		' Sorting by the comparer below puts the earliest inserted entries first; entries with
		' equal times may come out in any order.
		Array.Sort(nodeArray, compare)

		Dim ns As KNDesignMapNodes = New KNDesignMapNodes
		' n must not exceed Count. The same entry objects are shared with the new collection, not
		' cloned, because AddReference stores them as given.
		For i = 0 To n - 1
			ns.AddReference(nodeArray(i))
		Next
		ns.DesignMap = m_designMap

		Return ns
	End Function

	Private Class CompareInsertTime
		Implements IComparer

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
			' Ascending by InsertTime, so an earlier node compares as smaller.
			Return Date.Compare(CType(x, KNDesignMapNode).InsertTime, CType(y, KNDesignMapNode).InsertTime)
		End Function

	End Class

	Friend Function GetSnapShot(ByVal in_date As DateTime) As KNDesignMapNodes
        Dim DMNs As New KNDesignMapNodes
        Dim DMN As KNDesignMapNode
        For Each DMN In Me
            ' An entry is kept if it was inserted at or before in_date, or up to two seconds after
            ' it. For example, with in_date at 10:00:00, an entry inserted at 10:00:01.5 is kept,
            ' while one at 10:00:02 is not.
            If (DateTime.Compare(DMN.InsertTime, in_date) <= 0) Or (Math.Abs(DMN.InsertTime.Subtract(in_date).TotalSeconds) < 2) Then
                ' DMNs has no DesignMap, so Add stores a clone bound to no map, and it skips the
                ' database and dashboard steps.
                DMNs.Add(DMN)
            End If
        Next
        Return DMNs
    End Function

	Public Sub Remove(ByVal in_node As KNDesignMapNode)
		Dim node As KNNode = in_node.KNNode
        ' Only a node owned by this map has its assignment undone. If the legacy object cannot be
        ' cleared, the whole removal is abandoned.
        If node.OwnerID = m_designMap.ID Then
            If Not node.LegacyObject Is Nothing Then
                'undo assignment
                node.LegacyObject = Nothing
                If node.LegacyObject Is Nothing Then
                    node.CreateNewVersion(False, New ArrayList)
                Else
                    Exit Sub
                End If
            End If
        End If

        Dim linksClone As KNDesignMapLinks
        ' The loop walks a clone, so removing links from the map does not change the collection
        ' being enumerated.
        linksClone = in_node.InLinks.Clone
        For Each link As KNLink In linksClone
            If link.ToNodeID = in_node.ID Then
                m_designMap.Links.Remove(link, False)
            End If
        Next

        linksClone = in_node.OutLinks.Clone
        For Each link As KNLink In linksClone
            If link.FromNodeID = in_node.ID Then
                m_designMap.Links.Remove(link, False)
            End If
        Next

        ' This removes the stored entry found by ID, which may be a different object from in_node
        ' when it came from elsewhere.
        Call List.Remove(Item(in_node.ID))

        ' On a dashboard the underlying node is also dropped from the project.
        If m_designMap.IsDashBoard Then
            m_designMap.Project.RemoveNode(in_node.KNNode)
        End If
    End Sub

    Public Sub ReplaceNode(ByVal in_fromID As String, ByVal in_toID As String)
        Dim nd As KNDesignMapNode = Item(in_fromID)
        Dim toNode As KNDesignMapNode = Item(in_toID)
        ' Nothing happens unless the source is present and the target is not yet on the map.
        If nd Is Nothing Then Exit Sub
        If toNode Is Nothing Then
            ' The target is loaded by ID with its latest revision, not only its committed one.
            toNode = Item(Add(in_toID, False))
            If toNode Is Nothing Then Exit Sub
            's1
            Dim links As KNDesignMapLinks
            links = nd.InLinks
            For Each link As KNLink In links
                If link.ToNodeID = nd.ID Then
                    ' Each link touching the old node is copied with that end pointed at the new
                    ' node. This happens before Remove, which deletes the old node's own links.
                    Dim newLink As KNLink = link.Clone
                    newLink.ToNodeID = toNode.ID
                    m_designMap.Links.Add(newLink, False, False)
                End If
            Next

            's2
            links = nd.OutLinks
            For Each link As KNLink In links
                If link.FromNodeID = nd.ID Then
                    Dim newLink As KNLink = link.Clone
                    newLink.FromNodeID = toNode.ID
                    m_designMap.Links.Add(newLink, False, False)
                End If
            Next

            's3
            Call Remove(nd)
        End If
    End Sub

	Public Sub Remove(ByVal in_nodeID As String)
		Call Remove(Item(in_nodeID))
	End Sub

    Public Sub RemoveReference(ByVal in_node As KNDesignMapNode)
        ' Unlike Remove, this only drops the entry from the list and leaves links, the node's
        ' owner and the project alone.
        If List.Contains(in_node) Then
            Call List.Remove(in_node)
        End If
    End Sub

    Public Function Add(ByVal in_para As KNDesignMapNode) As Integer
        Dim pos As Integer = -1
		' A Nothing argument returns -1. An ID already present returns the index of the existing
		' entry, and nothing is stored.
		If Not in_para Is Nothing Then
			Dim p As KNDesignMapNode
			p = Item(in_para.ID)
			If p Is Nothing Then
				' The collection stores a clone bound to this map, never the caller's object.
				p = in_para.Clone()
				p.DesignMap = m_designMap
				pos = List.Add(p)

                If Not m_designMap Is Nothing Then
                    If Not in_para.KNNode Is Nothing Then
                        ' The node is registered with the database only for an ordinary saved map:
                        ' not a dashboard, viewer, component or test map, and not one with the
                        ' unassigned ID.
                        If Not m_designMap.IsDashBoard AndAlso Not m_designMap.IsDMViewer AndAlso Not m_designMap.IsComponent AndAlso Not m_designMap.TestMode AndAlso Not m_designMap.ID = KNSystem.UnassignedDBID Then
                            With in_para.KNNode
                                g_client().AddNodeToDBIfNotExists(m_designMap.ID, .ID)
                            End With
                        End If
                    End If
                End If
            Else
                pos = List.IndexOf(p)
			End If
            If Not m_designMap Is Nothing Then
                ' This runs for new and existing entries alike, so a dashboard project is told
                ' about the node either way.
                If m_designMap.IsDashBoard Then
                    m_designMap.Project.AddNode(in_para.KNNode)
                End If
            End If
		End If

		Add = pos

	End Function


    Public Function Add(ByVal in_nodeID As String, ByVal in_commitedOnly As Boolean) As Integer
        Dim pos As Integer = -1
        Dim newNode As KNNode
        ' Returns -1 when the cache has no node with this ID.
        newNode = g_nodeCache.GetNode(in_nodeID, in_commitedOnly, False)
        If Not newNode Is Nothing Then
            Dim p As KNDesignMapNode
            p = Item(in_nodeID)
            If p Is Nothing Then
                ' Committed-only loads take the node's current revision; otherwise its latest
                ' revision is used.
                p = New KNDesignMapNode(newNode.ID, IIf(in_commitedOnly, newNode.CurrentRevision, newNode.LatestRevision))
                p.DesignMap = m_designMap
                pos = List.Add(p)
            Else
                pos = List.IndexOf(p)
            End If

            ' m_designMap must be set here; this overload does not check it for Nothing.
            If m_designMap.IsDashBoard Then
                m_designMap.Project.AddNode(newNode)
            End If
        End If
        Add = pos
    End Function

    Public Function Add(ByVal in_nodeType As KNNodeType, Optional ByVal in_triggerEvent As Boolean = True) As Integer
        If in_nodeType Is Nothing Then Return -1

        Dim pos As Integer = -1
        Dim newNode As KNNode

        newNode = New KNNode
        newNode.NodeType = in_nodeType
        ' On a dashboard the project creates the node. Otherwise the server creates a design map
        ' node, and component types also get a component map of their own.
        If m_designMap.IsDashBoard Then
            newNode = m_designMap.Project.AddNode(newNode)
        Else
            Dim dmn As NorteVo.DesignMapNode
            dmn = g_client().AddNode(m_designMap.ID, in_nodeType.ID)
            If in_nodeType.IsComponent Then
                newNode = CreateComponentNode(dmn)
            Else
                newNode = g_nodeCache.GetNode(dmn.ID, False, False)
            End If
        End If

        If Not newNode Is Nothing Then
            If in_nodeType.IsPrimitive Then
                Call newNode.InsertDefaultParameters()
            End If
            Dim p As KNDesignMapNode
            p = New KNDesignMapNode(newNode.ID, newNode.LatestRevision)
            p.DesignMap = m_designMap
            ' The new entry becomes the map's current node before any OnCreate actions run.
            m_designMap.CurrentNode = p
            pos = List.Add(p)

            If in_triggerEvent Then
                ' When the node type has OnCreate actions, their answers are stored on the node, a
                ' new version is created, and the entry accepts that change.
                Dim actionIDs As ArrayList = g_actions().GetActionsForNode(newNode.NodeType.ID, "OnCreate")

                If Not actionIDs Is Nothing AndAlso actionIDs.Count > 0 Then
                    newNode.ActionAnswers = g_actions().GetActionAnswers(actionIDs, m_designMap, "", "")
                    newNode.CreateNewVersion(False, New ArrayList)
                    p.AcceptNodeChange()
                End If
            End If
        End If
        Add = pos
    End Function

	Public Function AddReference(ByVal in_para As KNDesignMapNode) As Integer
		Dim pos As Integer = -1
		Dim p As KNDesignMapNode
		p = Item(in_para.ID)
		If p Is Nothing Then
			' The given object is stored as is, without cloning and without setting its DesignMap.
			pos = List.Add(in_para)
		Else
			pos = List.IndexOf(p)
		End If
		AddReference = pos
	End Function

    Public Function AddNode(ByVal in_node As KNNode) As Integer
        Dim pos As Integer = -1
        If Not in_node Is Nothing Then
            If m_designMap.IsDashBoard Then
                in_node = m_designMap.Project.AddNode(in_node)
            End If
			' A node with the ID KNDB0 is created anew on the server with the same type and short
			' text, rather than being referenced.
			If in_node.ID = "KNDB0" Then
                Dim dmn As NorteVo.DesignMapNode
                dmn = g_client().AddNode(m_designMap.ID, in_node.NodeType.ID)
                dmn.shortText = in_node.ShortText
                Dim newNode As KNNode
                If in_node.NodeType.IsComponent Then
                    newNode = CreateComponentNode(dmn)
                Else
                    newNode = g_nodeCache.GetNode(dmn.ID, False, False)
                    If Not newNode Is Nothing Then
                        If in_node.NodeType.IsPrimitive OrElse in_node.NodeType.IsGroup Then
                            Dim nd As KNNode
                            ' Primitive and group nodes carry their content over from a copy made
                            ' with the server stub: legacy object, texts, RTF, action answers and
                            ' parameters.
                            nd = in_node.CloneWithStub(dmn)
                            If Not nd Is Nothing Then
                                newNode.LegacyObject = nd.LegacyObject
                                newNode.ShortText = nd.ShortText
                                newNode.DisplayText = nd.DisplayText
                                newNode.Rtf = nd.Rtf
                                newNode.ActionAnswers = in_node.ActionAnswers
                                newNode.Parameters = in_node.Parameters
                                ' The moved parameter collection is pointed back at its new owner
                                ' node.
                                newNode.Parameters.Node = newNode
                            End If
							If in_node.NodeType.IsPrimitive Then
								newNode.InsertDefaultParameters()
							End If
						End If
                    End If
                End If

                ' If the server node cannot be loaded or built, the result stays -1.
                If Not newNode Is Nothing Then
                    Dim p As KNDesignMapNode
                    p = New KNDesignMapNode(newNode.ID, newNode.LatestRevision)

                    p.DesignMap = m_designMap
                    pos = List.Add(p)
                End If
            Else
                ' a node created by KNNode.Edit
                Dim n As KNDesignMapNode
                n = Me(in_node.ID)
                If n Is Nothing Then
                    'in_node is not from the server
					Dim p As KNDesignMapNode
                    ' Nodes that are not yet on the map are referenced at their current revision
                    ' and registered with the database.
                    p = New KNDesignMapNode(in_node.ID, in_node.CurrentRevision)
					p.DesignMap = m_designMap
                    pos = List.Add(p)
                    With in_node
                        g_client().AddNodeToDBIfNotExists(m_designMap.ID, .ID)
                    End With
                Else
                    pos = List.IndexOf(n)
                End If
            End If
        End If
		AddNode = pos
	End Function


    Friend Sub CreateTestNode(ByVal in_OpenTestDocumentTable As Hashtable) 'in_OpenTestDocumentTable (DM,knnode,newknnode)
        Dim n As KNDesignMapNode
        For Each n In Me
            n.CreateTestNode(in_OpenTestDocumentTable)
        Next
    End Sub

    ''' <summary>
    ''' This is a depth-first search along out links from in_node that returns True once it reaches
    ''' in_nodeToCheck. Links to nodes not on this map are skipped. in_visited is shared by all
    ''' recursive calls and supplied by the caller, so each node is expanded at most once.
    ''' </summary>
    Friend Function IsNodeOnLinkedPath(ByVal in_nodeToCheck As KNDesignMapNode, ByVal in_node As KNDesignMapNode, ByVal in_visited As SortedList, Optional ByVal in_ignoreReverseNode As KNDesignMapNode = Nothing) As Boolean
        If in_node Is Nothing Then Return False
        If in_nodeToCheck Is Nothing Then Return False

        Dim link As KNLink
        For Each link In in_node.OutLinks
            Dim nd As KNDesignMapNode
            nd = Item(link.ToNodeID)
            If Not nd Is Nothing Then
                If nd.ID = in_nodeToCheck.ID Then
                    If in_ignoreReverseNode Is Nothing Then
                        'real ring A-----b-----A
                        Return True
                    ElseIf Not (link.FromNodeID = in_ignoreReverseNode.ID And link.ToNodeID = in_nodeToCheck.ID) Then
                        Return True
                    End If
                End If
                ' The target check comes before the visited check, so the target counts even if it
                ' was visited already.
                If Not in_visited.Contains(nd.ID) Then
                    in_visited.Add(nd.ID, nd)
                    If IsNodeOnLinkedPath(in_nodeToCheck, nd, in_visited, in_ignoreReverseNode) Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function


    Private Function CreateComponentNode(ByVal in_node As NorteVo.DesignMapNode) As KNNode
        Dim newNode As KNNode
        Dim cDM As KNDesignMap
        Dim para As KNParameter

        newNode = New KNNode
        ' Each component node gets a new component design map in the project, and the node finds
        ' it through its ComponentID parameter.
        cDM = m_designMap.Project.AddComponent()

        para = New KNParameter
        para.Name = "ComponentID"
        para.Value = cDM.ID

        newNode.Stub = in_node
        newNode.Parameters.Add(para)

        newNode.CreateNewVersion(False, New ArrayList)
        ' The version is committed, and the committed node from the cache is what gets returned.
        newNode = g_nodeCache.CommitNode(newNode.ID)

        CreateComponentNode = newNode
    End Function


	Friend Sub Load(ByVal reader As System.Xml.XmlTextReader)
		' insertTime is parsed with the en-US culture to match Save. suggestedLocation is parsed
		' with the current culture, as Save writes it.
		Dim format As Object = New System.Globalization.CultureInfo("en-US", False)
		If reader.Name = "nodes" Then
			If reader.IsEmptyElement Then
				reader.Skip()
			Else
				reader.ReadStartElement("nodes")
				Try
					' Any exception in the loop is passed on to the caller. Nodes read before it stay in the
					' list.
					While Not reader.EOF And reader.Name = "node"
						reader.ReadStartElement("node")
						If reader.IsEmptyElement Then
							' An empty node element ends the whole load at once, so any nodes
							' after it are not read.
							Exit Sub
						End If

						Dim nodeID As String
						reader.ReadStartElement("nodeID")
						If Not reader.IsEmptyElement Then
							nodeID = reader.ReadString()
						End If
						reader.ReadEndElement()

						Dim revision As String
						reader.ReadStartElement("revision")
						If Not reader.IsEmptyElement Then
							revision = reader.ReadString()
							reader.ReadEndElement()
						End If

						Dim p As KNDesignMapNode
						p = Item(nodeID)
						If p Is Nothing Then
                            p = New KNDesignMapNode(nodeID, CLng(revision))
                            p.DesignMap = m_designMap
                            List.Add(p)
                        Else
                            ' When an ID repeats, the existing entry is marked as duplicated, and
                            ' the optional fields below are applied to that entry.
                            p.Duplicated = True
                        End If

                        ' The optional fields are each tested once, in this order, so they must
                        ' appear in the file in the same order as Save writes them. A serialNo
                        ' element is read past and its value ignored.
                        If reader.Name = "serialNo" Then
                            reader.ReadStartElement("serialNo")
                            reader.Skip()
                            reader.ReadEndElement()
                        End If

                        If reader.Name = "appearance" Then
                            Dim pp As New KNNodeDisplayProperty(p)
                            pp.Load(reader)
                            p.DisplayProperty = pp
                        End If

                        If reader.Name = "insertTime" Then
                            If Not reader.IsEmptyElement Then
                                p.InsertTime = Date.Parse(reader.ReadString, format)
                                reader.ReadEndElement()
                            End If
                        End If

                        If reader.Name = "duplicate" Then
                            If Not reader.IsEmptyElement Then
                                p.Duplicated = Boolean.Parse(reader.ReadString)
                                reader.ReadEndElement()
                            End If
                        End If

                        If reader.Name = "autoUpdate" Then
                            If Not reader.IsEmptyElement Then
                                p.AutoUpdate = Boolean.Parse(reader.ReadString)
                                reader.ReadEndElement()
                            End If
                        End If

                        If reader.Name = "suggestedLocation" Then
                            If Not reader.IsEmptyElement Then
                                Try
                                    ' A badly formed location is ignored and the entry keeps its
                                    ' previous SuggestedLocation.
                                    Dim a() As String = reader.ReadString.Split(";"c)
                                    p.SuggestedLocation = New PointF(Single.Parse(a(0)), Single.Parse(a(1)))
                                Catch
                                End Try
                                reader.ReadEndElement()
                            End If
                        End If

                        reader.ReadEndElement()
                    End While
                Catch ex As Exception
                    Throw
                End Try

                reader.ReadEndElement()
            End If
        End If
    End Sub

    Friend Sub Save(ByVal writer As System.Xml.XmlTextWriter, ByRef partialSaveHash As SortedList, ByVal partialSave As Boolean)
        writer.WriteStartElement("nodes")

        Dim p As KNDesignMapNode
        Dim format As Object = New System.Globalization.CultureInfo("en-US", False)

        ' With partialSave on, the hash carries snapshots over from earlier saves, so entries no
        ' longer in the collection are still written.
        If partialSave = False Then partialSaveHash.Clear()
        For Each p In Me
            If Not partialSaveHash.ContainsKey(p.ID) Then
                Dim p2 As KNDesignMapNode
                ' Nodes that are new to the hash are snapshotted as clones. For nodes already
                ' there, only the Duplicated flag is refreshed, and the rest of the first snapshot
                ' is kept.
                p2 = p.Clone
                p2.Duplicated = p.Duplicated
                partialSaveHash.Add(p.ID, p2)
            Else
                CType(partialSaveHash(p.ID), KNDesignMapNode).Duplicated = p.Duplicated
            End If
        Next

        ' The SortedList yields its values in ID order, not in collection order.
        For Each p In partialSaveHash.Values
            writer.WriteStartElement("node")
            writer.WriteStartElement("nodeID")
            writer.WriteString(p.ID)
            writer.WriteEndElement()
            writer.WriteStartElement("revision")
            writer.WriteString(CStr(p.Revision))
            writer.WriteEndElement()
            ' The appearance element is written only for nodes with a customized display property,
            ' which Load treats as optional.
            If p.HasCustomizedDisplyProperty Then
                p.DisplayProperty.Save(writer)
            End If

            writer.WriteStartElement("insertTime")
            writer.WriteString(p.InsertTime.ToString(format))
            writer.WriteEndElement()
            writer.WriteStartElement("duplicate")
            writer.WriteString(p.Duplicated.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("autoUpdate")
            writer.WriteString(p.AutoUpdate.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("suggestedLocation")
            writer.WriteString(String.Format("{0};{1}", p.SuggestedLocation.X, p.SuggestedLocation.Y))
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next

        writer.WriteEndElement()
    End Sub

End Class
