' Arranges a set of graph nodes into a two-dimensional grid and writes each node's grid indexes
' back as its level and position. A layout call picks start nodes with the root first, grows a
' spanning tree from each start node that no earlier tree has reached, lays each tree out
' bottom-up into a node matrix where children are packed beside their parent, and places the
' trees' matrices next to each other. The Nodes property must be assigned before any layout call,
' since it supplies the node list and clears the flags the tree builders use to give each node one
' parent. Per-node state such as child lists, parent and partial matrix lives in each node's
' LytInfo and is overwritten by every run.
#Region "Imports"

Imports System.Collections
Imports System.Runtime.InteropServices

Imports Lassalle.Flow
Imports DranoTo.KNDesignMapView
Imports System.Drawing

#End Region

''' <summary>
''' Every layout matrix is a KNGNode(,) whose index 0 in both dimensions is left empty, so a matrix
''' declared (0, 0) is an empty layout and one with upper bounds (r, c) holds r levels by c
''' positions. The first dimension is depth from a tree's root (written to Level) and the second is
''' the spread among siblings (written to Pos); empty cells are Nothing.
''' </summary>
Public Class KNGLytNodes

#Region "VariantDeclare"
    ''' <summary>
    ''' Nodes to lay out; also the membership test for neighbours found while building trees, so a
    ''' linked node outside this list is ignored unless its Group is in it.
    ''' </summary>
    Private m_LytNodes As ArrayList
    ''' <summary>
    ''' Optional start node; FindViewStartIndex moves it to the front so its tree is built first and
    ''' lands leftmost in the merged matrix.
    ''' </summary>
    Private m_root As KNGNode
    Dim m_Orientation As enumOrientation

#End Region

#Region "Property"

    ''' <summary>
    ''' Stored value only; the layout methods below pass Right to the node layout themselves and do
    ''' not read this property.
    ''' </summary>
    Public Property Orientation() As enumOrientation
        Get
            Return m_Orientation
        End Get
        Set(ByVal Value As enumOrientation)
            If Value <> m_Orientation Then
                m_Orientation = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Keeps the caller's list itself and clears LayOuted on every node and on each of its in and
    ''' out links. Assign it before each run: LayOut and LayOut2 leave the node flags set, so a
    ''' second run without reassigning finds every node already reached and returns the empty (0, 0)
    ''' matrix.
    ''' </summary>
    Public WriteOnly Property Nodes() As ArrayList
        Set(ByVal Value As ArrayList)
            Dim i As Long
            Dim j As Long
            Dim tmpNode As KNGNode
            m_LytNodes = Value
            For i = 0 To m_LytNodes.Count - 1
                tmpNode = CType(m_LytNodes.Item(i), KNGNode)
                tmpNode.LytInfo.LayOuted = False
                For j = 0 To tmpNode.OutLinks.Count - 1
                    CType(tmpNode.OutLinks.Item(j), KNGLink).LayOuted = False
                Next
                For j = 0 To tmpNode.InLinks.Count - 1
                    CType(tmpNode.InLinks.Item(j), KNGLink).LayOuted = False
                Next
            Next i
        End Set
    End Property
    ''' <summary>
    ''' Not checked against the Nodes list; FindViewStartIndex puts it at the front either way.
    ''' </summary>
    Public WriteOnly Property Root() As KNGNode
        Set(ByVal Value As KNGNode)
            m_root = Value
        End Set
    End Property
#End Region

#Region "Method"
    ''' <summary>
    ''' Depth-first counterpart of LayOut: DoCreateErgodicTree2 keeps each node's in-children and
    ''' out-children apart, so with in_expand the in-children of a node go to its left and the
    ''' out-children to its right.
    ''' </summary>
    Public Function LayOut2(Optional ByVal in_expand As Boolean = False) As KNGNode(,)
        Dim i As Long
        Dim tmpArray As ArrayList
        Dim tmpNode As KNGNode
        Dim tmpEd As enumOrientation
        tmpEd = enumOrientation.Right
        Dim rootMatrix(0, 0) As KNGNode
        ' An empty node list yields the empty (0, 0) matrix rather than Nothing.
        If m_LytNodes.Count = 0 Then
            LayOut2 = rootMatrix
            Exit Function
        End If
        tmpArray = FindViewStartIndex()
        If tmpArray.Count = 0 Then
            LayOut2 = rootMatrix
            Exit Function
        End If
        For i = 0 To tmpArray.Count - 1
            tmpNode = CType(tmpArray.Item(i), KNGNode)
            ' A start node already pulled into an earlier tree is skipped, so each connected group
            ' of listed nodes produces one tree and one block.
            If tmpNode.LytInfo.LayOuted = False Then
                DoCreateErgodicTree2(tmpNode)
                NodesLayOut(tmpNode, tmpEd, in_expand)
                ' Appends this tree's block after the earlier ones along the position dimension,
                ' aligned at level 1; the first merge with the (0, 0) start matrix simply takes
                ' the block over. The root's own map is then dropped because the block now lives
                ' in rootMatrix.
                rootMatrix = MatrixVMerge(rootMatrix, tmpNode.LytInfo.LytMap, False)
                tmpNode.LytInfo.LytMap = Nothing
            End If
        Next i
        ' Level and Pos depend on the final merged indexes, so they are written only after every
        ' tree has been placed.
        SetAllNodesLocation(rootMatrix)
        LayOut2 = rootMatrix
    End Function
    ''' <summary>
    ''' Breadth-first layout: CreateErgodicTree builds each tree level by level, so a node's parent
    ''' is the first node on a shortest path from the start node. Because DoCreateErgodicTree4
    ''' stores every child in inLeafs, in_expand here only chooses whether all children go left
    ''' (True) or right (False) of their parent.
    ''' </summary>
    Public Function LayOut(Optional ByVal in_expand As Boolean = False) As KNGNode(,)
        Dim i As Long
        Dim tmpArray As ArrayList
        Dim tmpNode As KNGNode
        Dim tmpEd As enumOrientation
        tmpEd = enumOrientation.Right
        Dim rootMatrix(0, 0) As KNGNode
        If m_LytNodes.Count = 0 Then
            LayOut = rootMatrix
            Exit Function
        End If
        tmpArray = FindViewStartIndex()
        If tmpArray.Count = 0 Then
            LayOut = rootMatrix
            Exit Function
        End If
        For i = 0 To tmpArray.Count - 1
            tmpNode = CType(tmpArray.Item(i), KNGNode)
            ' Nodes reached by an earlier tree are already flagged, so only the first listed node
            ' of each connected group starts a tree.
            If tmpNode.LytInfo.LayOuted = False Then
                CreateErgodicTree(tmpNode)
                NodesLayOut(tmpNode, tmpEd, in_expand)
                ' Same block merge as in LayOut2: trees sit side by side along the position
                ' dimension, the root's tree first.
                rootMatrix = MatrixVMerge(rootMatrix, tmpNode.LytInfo.LytMap, False)
                tmpNode.LytInfo.LytMap = Nothing
            End If
        Next i
        SetAllNodesLocation(rootMatrix)
        LayOut = rootMatrix
    End Function

    ''' <summary>
    ''' Returns the transpose of in_lytmap, so the cell at (level, pos) moves to (pos, level) and
    ''' index 0 stays empty in both dimensions; a map 2 levels by 3 positions becomes 3 by 2.
    ''' </summary>
    Private Function SwitchPosLevel(ByVal in_lytmap(,) As KNGNode) As KNGNode(,)
        Dim i As Long
        Dim j As Long
        Dim tmp_lytmap(UBound(in_lytmap, 2), UBound(in_lytmap, 1)) As KNGNode
        For i = 1 To UBound(in_lytmap, 2)
            For j = 1 To UBound(in_lytmap, 1)
                tmp_lytmap(i, j) = in_lytmap(j, i)
            Next
        Next i
        Return tmp_lytmap
    End Function
    ''' <summary>
    ''' Writes each occupied cell's first index to Level and its second to Pos; index 0 is skipped
    ''' because matrices keep it empty.
    ''' </summary>
    Private Sub SetAllNodesLocation(ByVal in_Map(,) As KNGNode)
        Dim i As Long
        Dim j As Long
        For i = 1 To UBound(in_Map, 1)
            For j = 1 To UBound(in_Map, 2)
                If Not in_Map(i, j) Is Nothing Then
                    in_Map(i, j).LytInfo.Level = i
                    in_Map(i, j).LytInfo.Pos = j
                End If
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Shallow copy of the node list with m_root moved to index 0. ArrayList.Remove does nothing
    ''' when the item is absent, so the root is inserted at the front even if it was not in the
    ''' list; working on the copy leaves the caller's list order untouched.
    ''' </summary>
    Private Function FindViewStartIndex() As ArrayList
        Dim tmp_lytmap As ArrayList
        tmp_lytmap = CType(m_LytNodes.Clone(), ArrayList)
        If m_root Is Nothing = False Then
            tmp_lytmap.Remove(m_root)
            tmp_lytmap.Insert(0, m_root)
        End If
        Return tmp_lytmap
    End Function
    ''' <summary>
    ''' Breadth-first walk using the list as a queue: index i is the next node to expand and
    ''' DoCreateErgodicTree4 appends each newly reached neighbour to the end, so the loop stops once
    ''' no expansion adds anything. Flagging the start node first keeps it from becoming a child of
    ''' its own descendants.
    ''' </summary>
    Private Sub CreateErgodicTree(ByVal in_StartNode As KNGNode)
        Dim tmp_ergodicNodes As ArrayList
        Dim i As Long
        Dim tmp_Node As KNGNode
        tmp_ergodicNodes = New ArrayList
        tmp_Node = in_StartNode
        i = 0
        tmp_ergodicNodes.Add(in_StartNode)
        in_StartNode.LytInfo.LayOuted = True
        Do
            tmp_Node = CType(tmp_ergodicNodes.Item(i), KNGNode)
            DoCreateErgodicTree4(tmp_ergodicNodes, tmp_Node)
            i += 1
        Loop While tmp_ergodicNodes.Count > i
        ' Only the queue is cleared; the tree itself stays in each node's LytInfo as Parents and
        ' child lists.
        tmp_ergodicNodes.Clear()
    End Sub
    ''' <summary>
    ''' Collects in_Node's neighbours that are not yet reached, makes them its children and queues
    ''' them, then merges all children into inLeafs in SortNodesClass order, reordered by
    ''' GetLinkedNoderCloser; outLeafs ends empty.
    ''' </summary>
    Private Sub DoCreateErgodicTree(ByVal in_ergodicNodes As ArrayList, ByVal in_Node As KNGNode)
        Dim i As Integer
        Dim tmpnode As KNGNode
        Dim tmp_Link As KNGLink
        Dim OutLeafs As ArrayList
        Dim InLeafs As ArrayList
        ' The child lists belong to the node's LytInfo and are reused between runs, which is why
        ' they are cleared before filling.
        OutLeafs = in_Node.LytInfo.outLeafs
        InLeafs = in_Node.LytInfo.inLeafs
        OutLeafs.Clear()
        InLeafs.Clear()
        For i = 0 To in_Node.LytInfo.GLinks.Count - 1
            tmp_Link = CType(in_Node.LytInfo.GLinks.Item(i), KNGLink)
            tmpnode = CType(in_Node.GetLinkedNode(tmp_Link), KNGNode)
            ' A neighbour outside the layout list is replaced by its Group when that group is
            ' listed; otherwise the link is skipped.
            If m_LytNodes.Contains(tmpnode) Then
                If tmpnode.LytInfo.LayOuted = False Then
                    ' The child counts as incoming when the link is a duplicate or the link's Org
                    ' is the child; every other link makes it an outgoing child.
                    If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                        InLeafs.Add(tmpnode)
                    Else
                        OutLeafs.Add(tmpnode)
                    End If
                    tmpnode.LytInfo.Parents = in_Node
                    in_ergodicNodes.Add(tmpnode)
                    ' Flagging on discovery rather than on expansion means a node reachable from
                    ' several nodes attaches to whichever reaches it first and is queued once.
                    tmpnode.LytInfo.LayOuted = True
                End If
            ElseIf Not tmpnode.Group Is Nothing Then
                If m_LytNodes.Contains(tmpnode.Group) Then
                    If tmpnode.Group.LytInfo.LayOuted = False Then
                        If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                            InLeafs.Add(tmpnode.Group)
                        Else
                            OutLeafs.Add(tmpnode.Group)
                        End If
                        tmpnode.Group.LytInfo.Parents = in_Node
                        tmpnode.Group.LytInfo.LayOuted = True
                        in_ergodicNodes.Add(tmpnode.Group)
                    End If
                End If
            End If
        Next i
        InLeafs.AddRange(OutLeafs)
        InLeafs.Sort(New SortNodesClass())
        GetLinkedNoderCloser(InLeafs)
        OutLeafs.Clear()
    End Sub

    ''' <summary>
    ''' Same neighbour collection as DoCreateErgodicTree, then in-children and out-children are
    ''' sorted separately and joined in-first, GetLinkGroups splits the joined list into runs
    ''' connected through outLeafs, runs of three or more pass through GetLinkedNoderGrouped, and
    ''' all runs are concatenated back into inLeafs.
    ''' </summary>
    Private Sub DoCreateErgodicTree3(ByVal in_ergodicNodes As ArrayList, ByVal in_Node As KNGNode)
        Dim i As Integer
        Dim tmpnode As KNGNode
        Dim tmp_Link As KNGLink
        Dim OutLeafs As ArrayList
        Dim InLeafs As ArrayList
        Dim tmparr As ArrayList
        Dim tmparr2() As KNGNode
        Dim tmplist As ArrayList
        Dim newmdimArray As ArrayList
        OutLeafs = in_Node.LytInfo.outLeafs
        InLeafs = in_Node.LytInfo.inLeafs
        OutLeafs.Clear()
        InLeafs.Clear()
        For i = 0 To in_Node.LytInfo.GLinks.Count - 1
            tmp_Link = CType(in_Node.LytInfo.GLinks.Item(i), KNGLink)
            tmpnode = CType(in_Node.GetLinkedNode(tmp_Link), KNGNode)
            If m_LytNodes.Contains(tmpnode) Then
                If tmpnode.LytInfo.LayOuted = False Then
                    If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                        InLeafs.Add(tmpnode)
                    Else
                        OutLeafs.Add(tmpnode)
                    End If
                    tmpnode.LytInfo.Parents = in_Node
                    in_ergodicNodes.Add(tmpnode)
                    tmpnode.LytInfo.LayOuted = True
                End If
            ElseIf Not tmpnode.Group Is Nothing Then
                If m_LytNodes.Contains(tmpnode.Group) Then
                    If tmpnode.Group.LytInfo.LayOuted = False Then
                        If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                            InLeafs.Add(tmpnode.Group)
                        Else
                            OutLeafs.Add(tmpnode.Group)
                        End If
                        tmpnode.Group.LytInfo.Parents = in_Node
                        tmpnode.Group.LytInfo.LayOuted = True
                        in_ergodicNodes.Add(tmpnode.Group)
                    End If
                End If
            End If
        Next i
        OutLeafs.Sort(New SortNodesClass())
        InLeafs.Sort(New SortNodesClass())
        ' The clone is consumed by GetLinkGroups, which removes nodes as it groups them; the loop
        ' below reuses the variable for each group.
        tmparr = CType(InLeafs.Clone(), ArrayList)
        tmparr.AddRange(OutLeafs)

        ReDim tmparr2(0)
        tmplist = New ArrayList
        newmdimArray = GetLinkGroups(tmparr)
        For Each tmparr In newmdimArray
            If tmparr.Count < 3 Then
                tmplist.AddRange(tmparr)
            Else
                Dim CArray(tmparr.Count - 1) As KNGNode
                Dim LeftArray() As KNGNode
                LeftArray = CType(tmparr.ToArray(GetType(KNGNode)), KNGNode())
                GetLinkedNoderGrouped(LeftArray, CArray, 0, Integer.MaxValue, tmparr2)
                tmplist.AddRange(tmparr2)
            End If
        Next


        InLeafs.Clear()
        OutLeafs.Clear()
        InLeafs.AddRange(tmplist)
    End Sub

    ''' <summary>
    ''' Neighbour collection as in DoCreateErgodicTree; the children are then sorted (in-children
    ''' first), split by GetLinkGroups2 into groups of siblings linked directly or through one other
    ''' node, groups of 50 or more are cut down by ReduceGroupSize, and the groups are written back
    ''' into inLeafs one after another. outLeafs ends empty, so every child is stored as an
    ''' in-child.
    ''' </summary>
    Private Sub DoCreateErgodicTree4(ByVal in_ergodicNodes As ArrayList, ByVal in_Node As KNGNode)
        Dim i As Integer
        Dim tmpnode As KNGNode
        Dim tmp_Link As KNGLink
        Dim OutLeafs As ArrayList
        Dim InLeafs As ArrayList
        Dim tmparr As ArrayList
        Dim tmpall As ArrayList
        Dim tmplist As ArrayList
        Dim newmdimArray As ArrayList
        Dim newmdimArray2 As ArrayList
        OutLeafs = in_Node.LytInfo.outLeafs
        InLeafs = in_Node.LytInfo.inLeafs
        OutLeafs.Clear()
        InLeafs.Clear()
        For i = 0 To in_Node.LytInfo.GLinks.Count - 1
            tmp_Link = CType(in_Node.LytInfo.GLinks.Item(i), KNGLink)
            tmpnode = CType(in_Node.GetLinkedNode(tmp_Link), KNGNode)
            If m_LytNodes.Contains(tmpnode) Then
                If tmpnode.LytInfo.LayOuted = False Then
                    If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                        InLeafs.Add(tmpnode)
                    Else
                        OutLeafs.Add(tmpnode)
                    End If
                    tmpnode.LytInfo.Parents = in_Node
                    in_ergodicNodes.Add(tmpnode)
                    tmpnode.LytInfo.LayOuted = True
                End If
            ElseIf Not tmpnode.Group Is Nothing Then
                If m_LytNodes.Contains(tmpnode.Group) Then
                    If tmpnode.Group.LytInfo.LayOuted = False Then
                        If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                            InLeafs.Add(tmpnode.Group)
                        Else
                            OutLeafs.Add(tmpnode.Group)
                        End If
                        tmpnode.Group.LytInfo.Parents = in_Node
                        tmpnode.Group.LytInfo.LayOuted = True
                        in_ergodicNodes.Add(tmpnode.Group)
                    End If
                End If
            End If
        Next i
        OutLeafs.Sort(New SortNodesClass())
        InLeafs.Sort(New SortNodesClass())
        tmparr = CType(InLeafs.Clone(), ArrayList)
        tmparr.AddRange(OutLeafs)

        tmplist = New ArrayList
        newmdimArray = GetLinkGroups2(tmparr, in_Node)
        tmpall = New ArrayList

        ' Example: groups of 4, 60 and 2 nodes become the 4, then the pieces ReduceGroupSize cuts
        ' from the 60, then the 2, in that order.
        For Each tmparr In newmdimArray
            If tmparr.Count < 50 Then
                tmpall.Add(tmparr)
            Else
                tmpall.AddRange(ReduceGroupSize(tmparr))
            End If

        Next
        Dim tmp_list2() As KNGNode

        For Each tmparr In tmpall
            ' Groups of one or two keep their order; larger ones go through GetLinkedNoderGrouped,
            ' which hands its result back through tmp_list2 by reference.
            If tmparr.Count < 3 Then
                tmplist.AddRange(tmparr)
            Else
                Dim CArray(tmparr.Count - 1) As KNGNode
                Dim LeftArray(tmparr.Count - 1) As KNGNode
                For i = 0 To tmparr.Count - 1
                    LeftArray(i) = CType(tmparr.Item(i), KNGNode)
                Next
                GetLinkedNoderGrouped(LeftArray, CArray, 0, Integer.MaxValue, tmp_list2)
                tmplist.AddRange(tmp_list2)
            End If
        Next

        ' The combined order left in inLeafs is the sibling order NodesLayOut later packs along
        ' the position dimension.
        InLeafs.Clear()
        OutLeafs.Clear()
        InLeafs.AddRange(tmplist)
    End Sub
    ''' <summary>
    ''' Partitions in_Array into groups: each pass takes the first remaining node and moves into its
    ''' group every remaining node reachable from it through outLeafs chains, leaving in_Array
    ''' empty. Example: [A, B, C] with B in A's outLeafs gives [[A, B], [C]].
    ''' </summary>
    Private Function GetLinkGroups(ByVal in_Array As ArrayList) As ArrayList
        Dim tmparr As ArrayList
        Dim newmdimArray As ArrayList
        Dim Tmpnode As KNGNode
        newmdimArray = New ArrayList
        While in_Array.Count > 0
            tmparr = New ArrayList
            Tmpnode = CType(in_Array.Item(0), KNGNode)
            tmparr.Add(Tmpnode)
            in_Array.Remove(Tmpnode)
            GetLinkNodes(in_Array, tmparr, Tmpnode)
            newmdimArray.Add(tmparr)
        End While
        Return newmdimArray
    End Function
    ''' <summary>
    ''' Same partitioning as GetLinkGroups, but membership comes from GetLinkNodes2, which follows
    ''' any link and never passes through in_root.
    ''' </summary>
    Private Function GetLinkGroups2(ByVal in_Array As ArrayList, ByVal in_root As KNGNode) As ArrayList
        Dim tmparr As ArrayList
        Dim newmdimArray As ArrayList
        Dim Tmpnode As KNGNode
        newmdimArray = New ArrayList
        While in_Array.Count > 0
            tmparr = New ArrayList
            Tmpnode = CType(in_Array.Item(0), KNGNode)
            tmparr.Add(Tmpnode)
            in_Array.Remove(Tmpnode)
            GetLinkNodes2(in_Array, tmparr, in_root, Tmpnode)
            newmdimArray.Add(tmparr)
        End While
        Return newmdimArray
    End Function
    ''' <summary>
    ''' Depth-first: each outLeafs child still in in_set is moved to in_RetSet and explored in turn;
    ''' removing it before recursing keeps a cycle from adding a node twice.
    ''' </summary>
    Private Sub GetLinkNodes(ByRef in_set As ArrayList, ByRef in_RetSet As ArrayList, ByVal in_node As KNGNode)
        Dim node_tmp As KNGNode
        For Each node_tmp In in_node.LytInfo.outLeafs
            If in_set.Contains(node_tmp) Then
                in_set.Remove(node_tmp)
                in_RetSet.Add(node_tmp)
                GetLinkNodes(in_set, in_RetSet, node_tmp)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Moves into in_RetSet each node of in_set linked to in_node directly or through one
    ''' intermediate node, recursing from every node moved. Example: siblings A and C both linked to
    ''' an outside node X land in one group, because the walk from A reaches X, finds it outside the
    ''' set and then scans X's links.
    ''' </summary>
    Private Sub GetLinkNodes2(ByRef in_set As ArrayList, ByRef in_RetSet As ArrayList, ByVal in_Root As KNGNode, ByVal in_node As KNGNode)
        Dim node_tmp As KNGNode
        Dim node_tmp2 As KNGNode
        Dim link_tmp As KNGLink
        Dim link_tmp2 As KNGLink
        For Each link_tmp In in_node.Links
            node_tmp = CType(in_node.GetLinkedNode(link_tmp), KNGNode)
            ' Skipping in_Root keeps the shared parent from acting as a bridge; otherwise every
            ' sibling linked to it would fall into one group.
            If node_tmp Is in_Root Then
                Continue For
            End If

            If in_set.Contains(node_tmp) Then
                in_set.Remove(node_tmp)
                in_RetSet.Add(node_tmp)
                GetLinkNodes2(in_set, in_RetSet, in_Root, node_tmp)
            Else
                For Each link_tmp2 In node_tmp.Links
                    node_tmp2 = CType(node_tmp.GetLinkedNode(link_tmp2), KNGNode)
                    If in_set.Contains(node_tmp2) Then
                        in_set.Remove(node_tmp2)
                        in_RetSet.Add(node_tmp2)
                        GetLinkNodes2(in_set, in_RetSet, in_Root, node_tmp2)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Depth-first tree builder used by LayOut2: each newly reached neighbour is flagged and
    ''' expanded at once, so a node's subtree is complete before its next sibling is examined and a
    ''' node attaches to the first path that reaches it rather than the shortest. Children keep
    ''' their in/out split, and each list is sorted by SortNodesClass and then reordered by
    ''' GetLinkedNoderCloser.
    ''' </summary>
    Private Sub DoCreateErgodicTree2(ByVal in_Node As KNGNode)
        Dim i As Integer
        Dim tmpnode As KNGNode
        Dim tmp_Link As KNGLink
        Dim OutLeafs As ArrayList
        Dim InLeafs As ArrayList
        OutLeafs = in_Node.LytInfo.outLeafs
        InLeafs = in_Node.LytInfo.inLeafs
        OutLeafs.Clear()
        InLeafs.Clear()

        OutLeafs.Clear()
        ' Flagging before the loop stops the recursion from returning to this node through a
        ' cycle.
        in_Node.LytInfo.LayOuted = True

        For i = 0 To in_Node.LytInfo.GLinks.Count - 1
            tmp_Link = CType(in_Node.LytInfo.GLinks.Item(i), KNGLink)
            tmpnode = CType(in_Node.GetLinkedNode(tmp_Link), KNGNode)
            If m_LytNodes.Contains(tmpnode) Then
                If tmpnode.LytInfo.LayOuted = False Then
                    If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                        InLeafs.Add(tmpnode)
                    Else
                        OutLeafs.Add(tmpnode)
                    End If
                    tmpnode.LytInfo.Parents = in_Node
                    tmpnode.LytInfo.LayOuted = True
                    DoCreateErgodicTree2(tmpnode)
                End If
            ElseIf Not tmpnode.Group Is Nothing Then
                If m_LytNodes.Contains(tmpnode.Group) Then
                    If tmpnode.Group.LytInfo.LayOuted = False Then
                        If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                            InLeafs.Add(tmpnode.Group)
                        Else
                            OutLeafs.Add(tmpnode.Group)
                        End If
                        tmpnode.Group.LytInfo.Parents = in_Node
                        tmpnode.Group.LytInfo.LayOuted = True
                        DoCreateErgodicTree2(tmpnode.Group)
                    End If
                End If
            End If
        Next i
        OutLeafs.Sort(New SortNodesClass())
        GetLinkedNoderCloser(OutLeafs)

        InLeafs.Sort(New SortNodesClass())
        GetLinkedNoderCloser(InLeafs)
    End Sub
    ''' <summary>
    ''' Reorders the list so each node is followed right away by the later nodes it links to
    ''' directly, otherwise keeping the incoming order; repeated entries collapse to their first
    ''' occurrence. Example: [A, B, C] with a link between A and C becomes [A, C, B]. Only the links
    ''' of the node being placed are checked, so C's own links do not pull further nodes up behind
    ''' it.
    ''' </summary>
    Private Sub GetLinkedNoderCloser(ByVal in_arraylist As ArrayList)
        Dim i As Integer
        Dim j As Integer
        Dim tmpnode As KNGNode
        Dim tmpnode2 As KNGNode
        Dim tmp_Link As KNGLink
        Dim tmp_Array As ArrayList
        tmp_Array = New ArrayList
        For i = 0 To in_arraylist.Count - 1
            tmpnode = CType(in_arraylist.Item(i), KNGNode)
            If tmp_Array.Contains(tmpnode) Then
                Continue For
            End If
            tmp_Array.Add(tmpnode)
            ' A node with no links cannot pull any later node forward.
            If tmpnode.Links.Count <= 0 Then
                Continue For
            End If
            For j = i + 1 To in_arraylist.Count - 1
                tmpnode2 = CType(in_arraylist.Item(j), KNGNode)
                For Each tmp_Link In tmpnode.Links
                    If tmpnode.GetLinkedNode(tmp_Link) Is tmpnode2 Then
                        ' This Continue For only moves on to tmpnode's next link.
                        If tmp_Array.Contains(tmpnode2) Then
                            Continue For
                        End If
                        tmp_Array.Add(tmpnode2)
                        Exit For
                    End If
                Next
            Next
        Next i
        in_arraylist.Clear()
        in_arraylist.AddRange(tmp_Array)
    End Sub
    ''' <summary>
    ''' Recursive fill of in_CArray: at depth in_Position each later index of in_left is tried in
    ''' turn, and a call whose position reaches the last index copies in_CArray to out_Array and
    ''' sets Out_minLength to 0. Any call made while Out_minLength is below the node count plus one
    ''' copies in_left to out_Array instead and returns, and every call after the first completed
    ''' fill takes that early return.
    ''' </summary>
    Private Sub GetLinkedNoderGrouped(ByVal in_left() As KNGNode, ByRef in_CArray() As KNGNode, ByVal in_Position As Integer, ByRef Out_minLength As Integer, ByRef out_Array() As KNGNode)
        Dim i As Integer
        Dim tmpInt As Integer
        tmpInt = UBound(in_left)
        If Out_minLength < tmpInt + 2 Then
            out_Array = CType(in_left.Clone, KNGNode())
            Exit Sub
        End If
        If in_Position = tmpInt Then
            in_CArray(tmpInt) = in_left(tmpInt)

            i = 0
            If i < Out_minLength Then
                out_Array = CType(in_CArray.Clone, KNGNode())
                Out_minLength = i
                Exit Sub
            End If
        Else
            For i = in_Position + 1 To tmpInt
                in_CArray(in_Position) = in_left(i)
                GetLinkedNoderGrouped(in_left, in_CArray, i, Out_minLength, out_Array)
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Sums, for each node in in_List, the index distance to each of its inLeafs found in the list;
    ''' a node at index 0 whose in-child sits at index 3 adds 3. The total is returned as soon as it
    ''' exceeds in_CminLength. Both loops run over indexes 0 to UBound(in_List) - 1.
    ''' </summary>
    Private Function GetGroupLineLength(ByVal in_List() As KNGNode, ByVal in_CminLength As Integer) As Integer
        Dim node_tmp1 As KNGNode
        Dim node_tmp2 As KNGNode
        Dim Reslut As Integer = 0
        For i As Integer = 0 To UBound(in_List) - 1
            node_tmp1 = CType(in_List.GetValue(i), KNGNode)
            For Each node_tmp2 In node_tmp1.LytInfo.inLeafs
                For j As Integer = 0 To UBound(in_List) - 1
                    If Not node_tmp2 Is in_List.GetValue(j) Then
                        Continue For
                    End If
                    Reslut += Math.Abs(i - j)
                    If Reslut <= in_CminLength Then
                        Exit For
                    Else
                        GetGroupLineLength = Reslut
                        Exit Function
                    End If
                Next j
            Next node_tmp2
        Next i
        Return Reslut
    End Function
    ''' <summary>
    ''' Post-order layout of the subtree under in_Node: every child's matrix is built first, the
    ''' children's matrices are packed side by side along the position dimension, and in_Node is
    ''' placed one level before them, centred on their block. The result goes to
    ''' in_Node.LytInfo.LytMap, which the parent's call then reads.
    ''' </summary>
    Private Sub NodesLayOut(ByVal in_Node As KNGNode, ByVal in_Orientation As enumOrientation, Optional ByVal in_expand As Boolean = False)
        Dim i As Long
        Dim tmpnode As KNGNode
        Dim LeftMaxtrix(0, 0) As KNGNode
        Dim RightMatrix(0, 0) As KNGNode
        Dim CMatrix(0, 0) As KNGNode
        Dim newMatrix(,) As KNGNode
        Dim DiffX As Integer
        Dim DiffY As Integer
        ' Children must have their own maps before the combining loops below read them.
        For i = 0 To in_Node.LytInfo.inLeafs.Count - 1
            NodesLayOut(CType(in_Node.LytInfo.inLeafs.Item(i), KNGNode), in_Orientation, in_expand)
        Next

        For i = 0 To in_Node.LytInfo.outLeafs.Count - 1
            NodesLayOut(CType(in_Node.LytInfo.outLeafs.Item(i), KNGNode), in_Orientation, in_expand)
        Next

        ' With in_expand, in-children go on the side opposite the orientation and out-children on
        ' its side; without it every child goes on the orientation's side. Left-side blocks use
        ' CompactMatrixHCombineR so subtrees of different depth line up at the level next to the
        ' parent; right-side blocks use CompactMatrixHCombineL for the same reason.
        For i = 0 To in_Node.LytInfo.inLeafs.Count - 1
            tmpnode = CType(in_Node.LytInfo.inLeafs.Item(i), KNGNode)
            If in_expand Then
                If in_Orientation = enumOrientation.Right Then
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                Else
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                End If
            Else
                If in_Orientation = enumOrientation.Right Then
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                Else
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                End If
            End If
        Next

        For i = 0 To in_Node.LytInfo.outLeafs.Count - 1
            tmpnode = CType(in_Node.LytInfo.outLeafs.Item(i), KNGNode)
            If in_expand Then
                If in_Orientation = enumOrientation.Right Then
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)

                Else
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                End If
            Else
                If in_Orientation = enumOrientation.Left Then
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                Else
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                End If
            End If
        Next

        ' The node becomes a one-cell matrix so CentreMatrixMerge can treat it like any other
        ' block.
        ReDim CMatrix(1, 1)
        CMatrix(1, 1) = in_Node

        If in_expand Then
            ' A block's middle position is (width + 1) / 2, converted to Long with
            ' round-half-to-even: width 5 gives 3, width 4 gives 2 (from 2.5), width 2 gives 2
            ' (from 1.5), and an empty block gives 0.
            in_Node.LytInfo.LytMap = CentreMatrixMerge(LeftMaxtrix, (UBound(LeftMaxtrix, 2) + 1) / 2, CMatrix, 1)
            in_Node.LytInfo.LytMap = CentreMatrixMerge(in_Node.LytInfo.LytMap, (UBound(in_Node.LytInfo.LytMap, 2) + 1) / 2, RightMatrix, (UBound(RightMatrix, 2) + 1) / 2)

        Else
            ' Example for Right with a child block 2 levels deep and 5 wide: the node gets cell
            ' (1, 3) and the block fills levels 2 to 3, so the map is 3 by 5. A leaf with an empty
            ' block gets a 1 by 1 map.
            If in_Orientation = enumOrientation.Left Then
                in_Node.LytInfo.LytMap = CentreMatrixMerge(LeftMaxtrix, (UBound(LeftMaxtrix, 2) + 1) / 2, CMatrix, 1)
            ElseIf in_Orientation = enumOrientation.Right Then
                in_Node.LytInfo.LytMap = CentreMatrixMerge(CMatrix, 1, RightMatrix, (UBound(RightMatrix, 2) + 1) / 2)
            End If
        End If
        ' LytInfo.Diff grows the map by |X| levels and |Y| positions; in each dimension a positive
        ' component is passed to CopyMatrixInto as the copy's start index and a zero or negative
        ' one passes 0.
        DiffX = Math.Abs(in_Node.LytInfo.Diff.X)
        DiffY = Math.Abs(in_Node.LytInfo.Diff.Y)
        If DiffX > 0 Or DiffY > 0 Then
            ReDim newMatrix(UBound(in_Node.LytInfo.LytMap, 1) + DiffX, UBound(in_Node.LytInfo.LytMap, 2) + DiffY)
            ' CopyMatrixInto writes into newMatrix itself, since an array argument refers to the
            ' same array, so the return value is not needed here.
            CopyMatrixInto(newMatrix, in_Node.LytInfo.LytMap, CInt(IIf(in_Node.LytInfo.Diff.X <= 0, 0, DiffX)), CInt(IIf(in_Node.LytInfo.Diff.Y <= 0, 0, DiffY)))
            in_Node.LytInfo.LytMap = newMatrix
        End If
        CMatrix = Nothing
        LeftMaxtrix = Nothing
        RightMatrix = Nothing
        newMatrix = Nothing
    End Sub


    ''' <summary>
    ''' Builds in_Node's map the same way as NodesLayOut, but its children are laid out through
    ''' NodesLayOut, so only the top node goes through this method.
    ''' </summary>
    Private Sub NodesLayOutBoth(ByVal in_Node As KNGNode, ByVal in_Orientation As enumOrientation, Optional ByVal in_expand As Boolean = False)
        Dim i As Long
        Dim tmpnode As KNGNode
        Dim LeftMaxtrix(0, 0) As KNGNode
        Dim RightMatrix(0, 0) As KNGNode
        Dim CMatrix(0, 0) As KNGNode
        Dim newMatrix(,) As KNGNode
        Dim DiffX As Integer
        Dim DiffY As Integer
        For i = 0 To in_Node.LytInfo.inLeafs.Count - 1
            NodesLayOut(CType(in_Node.LytInfo.inLeafs.Item(i), KNGNode), in_Orientation, in_expand)
        Next

        For i = 0 To in_Node.LytInfo.outLeafs.Count - 1
            NodesLayOut(CType(in_Node.LytInfo.outLeafs.Item(i), KNGNode), in_Orientation, in_expand)
        Next

        For i = 0 To in_Node.LytInfo.inLeafs.Count - 1
            tmpnode = CType(in_Node.LytInfo.inLeafs.Item(i), KNGNode)
            If in_expand Then
                If in_Orientation = enumOrientation.Right Then
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                Else
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                End If
            Else
                If in_Orientation = enumOrientation.Right Then
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                Else
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                End If
            End If
        Next

        For i = 0 To in_Node.LytInfo.outLeafs.Count - 1
            tmpnode = CType(in_Node.LytInfo.outLeafs.Item(i), KNGNode)
            If in_expand Then
                If in_Orientation = enumOrientation.Right Then
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)

                Else
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                End If
            Else
                If in_Orientation = enumOrientation.Left Then
                    LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmpnode.LytInfo.LytMap)
                Else
                    RightMatrix = CompactMatrixHCombineL(RightMatrix, tmpnode.LytInfo.LytMap)
                End If
            End If
        Next

        ReDim CMatrix(1, 1)
        CMatrix(1, 1) = in_Node

        If in_expand Then
            in_Node.LytInfo.LytMap = CentreMatrixMerge(LeftMaxtrix, (UBound(LeftMaxtrix, 2) + 1) / 2, CMatrix, 1)
            in_Node.LytInfo.LytMap = CentreMatrixMerge(in_Node.LytInfo.LytMap, (UBound(in_Node.LytInfo.LytMap, 2) + 1) / 2, RightMatrix, (UBound(RightMatrix, 2) + 1) / 2)

        Else
            If in_Orientation = enumOrientation.Left Then
                in_Node.LytInfo.LytMap = CentreMatrixMerge(LeftMaxtrix, (UBound(LeftMaxtrix, 2) + 1) / 2, CMatrix, 1)
            ElseIf in_Orientation = enumOrientation.Right Then
                in_Node.LytInfo.LytMap = CentreMatrixMerge(CMatrix, 1, RightMatrix, (UBound(RightMatrix, 2) + 1) / 2)
            End If
        End If
        DiffX = Math.Abs(in_Node.LytInfo.Diff.X)
        DiffY = Math.Abs(in_Node.LytInfo.Diff.Y)
        If DiffX > 0 Or DiffY > 0 Then
            ReDim newMatrix(UBound(in_Node.LytInfo.LytMap, 1) + DiffX, UBound(in_Node.LytInfo.LytMap, 2) + DiffY)
            CopyMatrixInto(newMatrix, in_Node.LytInfo.LytMap, CInt(IIf(in_Node.LytInfo.Diff.X <= 0, 0, DiffX)), CInt(IIf(in_Node.LytInfo.Diff.Y <= 0, 0, DiffY)))
            in_Node.LytInfo.LytMap = newMatrix
        End If
        CMatrix = Nothing
        LeftMaxtrix = Nothing
        RightMatrix = Nothing
        newMatrix = Nothing
    End Sub
    ''' <summary>
    ''' Places in_Merge2 after in_Merge1 along the position dimension: the result has the larger
    ''' level count and the sum of both position counts. in_R True aligns the shallower matrix to
    ''' the last level, False to level 1. Example: 3 by 4 then 2 by 2 gives 3 by 6, with the second
    ''' block in positions 5 to 6 on levels 1 to 2 when in_R is False.
    ''' </summary>
    Private Function MatrixVMerge(ByVal in_Merge1(,) As KNGNode, ByVal in_Merge2(,) As KNGNode, ByVal in_R As Boolean) As KNGNode(,)
        Dim RowCount As Single
        Dim maxCol As Single
        Dim j As Long
        Dim k As Long
        Dim m As Long
        Dim m2 As Long
        ' A Nothing side returns the other unchanged; an empty (0, 0) side adds no cells, so
        ' merging into the initial start matrix yields a copy of the block.
        If in_Merge1 Is Nothing Then
            Return in_Merge2
        End If
        If in_Merge2 Is Nothing Then
            Return in_Merge1
        End If
        Dim retMatrix(1, 1) As KNGNode
        RowCount = IIf(UBound(in_Merge1, 1) > UBound(in_Merge2, 1), UBound(in_Merge1, 1), UBound(in_Merge2, 1))
        maxCol = UBound(in_Merge1, 2) + UBound(in_Merge2, 2)
        ReDim retMatrix(RowCount, maxCol)
        m2 = 0
        If RowCount > UBound(in_Merge1, 1) Then

            m2 = IIf(in_R, RowCount - UBound(in_Merge1, 1), 0)
        End If
        For j = 1 To UBound(in_Merge1, 1)
            For k = 1 To UBound(in_Merge1, 2)
                retMatrix(j + m2, k) = in_Merge1(j, k)
            Next k
        Next j
        m = UBound(in_Merge1, 2)
        m2 = 0
        If RowCount > UBound(in_Merge2, 1) Then
            m2 = IIf(in_R, RowCount - UBound(in_Merge2, 1), 0)
        End If
        For j = 1 To UBound(in_Merge2, 1)
            For k = 1 To UBound(in_Merge2, 2)
                retMatrix(j + m2, k + m) = in_Merge2(j, k)
            Next k
        Next j
        Return retMatrix
    End Function
    ''' <summary>
    ''' Copies the non-Nothing cells of in_Matrix2 into in_Matrix1 so that cell (1, 1) lands at
    ''' (inCol, inRow); the target array itself is changed and also returned. Skipping Nothing cells
    ''' keeps empties from overwriting cells already placed when blocks overlap, and a cell past the
    ''' target's bounds raises IndexOutOfRangeException.
    ''' </summary>
    Private Function CopyMatrixInto(ByVal in_Matrix1(,) As KNGNode, ByVal in_Matrix2(,) As KNGNode, ByVal inCol As Long, ByVal inRow As Long) As KNGNode(,)
        Dim j As Long
        Dim k As Long
        Dim newMatrix As KNGNode(,)
        newMatrix = in_Matrix1
        For j = 1 To UBound(in_Matrix2, 1)
            For k = 1 To UBound(in_Matrix2, 2)
                If Not in_Matrix2(j, k) Is Nothing Then
                    newMatrix(j + inCol - 1, k + inRow - 1) = in_Matrix2(j, k)
                End If
            Next k
        Next j
        CopyMatrixInto = newMatrix
    End Function
    ''' <summary>
    ''' Joins two blocks along the level dimension, in_Matrix1's levels first, shifting the block
    ''' with the smaller anchor along the position dimension so that position in_Y1 of the first
    ''' lines up with in_Y2 of the second. Example: anchors 1 and 3 shift the first block by 2
    ''' positions and the second by none.
    ''' </summary>
    Private Function CentreMatrixMerge(ByVal in_Matrix1(,) As KNGNode, ByVal in_Y1 As Long, ByVal in_Matrix2(,) As KNGNode, ByVal in_Y2 As Long) As KNGNode(,)
        Dim Offset1 As Long
        Dim Offset2 As Long
        Dim maxCol As Long
        Dim maxRow As Long
        Dim newMatrix(,) As KNGNode
        If in_Matrix1 Is Nothing Then
            Return in_Matrix2
        End If
        If in_Matrix2 Is Nothing Then
            Return in_Matrix1
        End If
        Offset1 = IIf(in_Y1 > in_Y2, 0, in_Y2 - in_Y1)
        Offset2 = IIf(in_Y2 > in_Y1, 0, in_Y1 - in_Y2)
        ' maxCol sizes the level dimension and maxRow the position dimension of the joined matrix.
        maxCol = UBound(in_Matrix1, 1) + UBound(in_Matrix2, 1)
        maxRow = IIf(UBound(in_Matrix1, 2) + Offset1 > UBound(in_Matrix2, 2) + Offset2, _
                        UBound(in_Matrix1, 2) + Offset1, UBound(in_Matrix2, 2) + Offset2)
        ReDim newMatrix(maxCol, maxRow)
        newMatrix = CopyMatrixInto(newMatrix, in_Matrix1, 1, Offset1 + 1)
        Return CopyMatrixInto(newMatrix, in_Matrix2, (UBound(in_Matrix1, 1) + 1), Offset2 + 1)
    End Function
    ''' <summary>
    ''' Returns a copy grown by in_Cols levels and in_Rows positions; Right puts the old cells at
    ''' the high end of both dimensions, Left keeps them at the low end, and any other value copies
    ''' no cells. Example: a 2-level map grown by 1 level with Right has its cells on levels 2 and
    ''' 3.
    ''' </summary>
    Private Function ExtendMatrix(ByVal in_Matrix(,) As KNGNode, ByVal in_Cols As Long, ByVal in_Rows As Long, ByVal in_aligent As enumOrientation) As KNGNode(,)
        Dim newMatrix(,) As KNGNode
        Dim i As Long
        Dim j As Long
        ReDim newMatrix(UBound(in_Matrix, 1) + in_Cols, UBound(in_Matrix, 2) + in_Rows)
        Select Case in_aligent
            Case enumOrientation.Right
                For i = 1 To UBound(in_Matrix, 1)
                    For j = 1 To UBound(in_Matrix, 2)
                        newMatrix(in_Cols + i, in_Rows + j) = in_Matrix(i, j)
                    Next j
                Next i
            Case enumOrientation.Left
                For i = 1 To UBound(in_Matrix, 1)
                    For j = 1 To UBound(in_Matrix, 2)
                        newMatrix(i, j) = in_Matrix(i, j)
                    Next j
                Next i
        End Select
        Return newMatrix
    End Function
    ''' <summary>
    ''' Packs in_Matrix2 beside in_Matrix1 after giving both the same level count; the shallower one
    ''' is padded before its first level so the two last levels line up, which suits blocks left of
    ''' a parent, whose roots sit on their last level.
    ''' </summary>
    Private Function CompactMatrixHCombineR(ByVal in_Matrix1(,) As KNGNode, ByVal in_Matrix2(,) As KNGNode) As KNGNode(,)
        Dim newMatrix(,) As KNGNode
        Dim Tmp_Matrix1(,) As KNGNode
        Dim Tmp_Matrix2(,) As KNGNode
        Tmp_Matrix1 = in_Matrix1
        Tmp_Matrix2 = in_Matrix2
        ' A side with level bound 0 is empty, so the other side is returned unchanged.
        If UBound(in_Matrix1, 1) = 0 Then
            Return in_Matrix2
        ElseIf UBound(in_Matrix2, 1) = 0 Then
            Return in_Matrix1
        End If
        If UBound(in_Matrix1, 1) > UBound(in_Matrix2, 1) Then
            ReDim Tmp_Matrix2(UBound(in_Matrix1, 1), UBound(in_Matrix2, 2))
            Tmp_Matrix2 = ExtendMatrix(in_Matrix2, UBound(in_Matrix1, 1) - UBound(in_Matrix2, 1), 0, enumOrientation.Right)
        ElseIf UBound(in_Matrix1, 1) < UBound(in_Matrix2, 1) Then
            ReDim Tmp_Matrix1(UBound(in_Matrix2, 1), UBound(in_Matrix1, 2))
            Tmp_Matrix1 = ExtendMatrix(in_Matrix1, UBound(in_Matrix2, 1) - UBound(in_Matrix1, 1), 0, enumOrientation.Right)
        End If
        Return CompactMatrixHCombine(Tmp_Matrix1, Tmp_Matrix2)
    End Function
    ''' <summary>
    ''' Mirror of CompactMatrixHCombineR: the shallower block is padded after its last level so
    ''' level 1 of both lines up, as blocks right of a parent need. Only Nothing is tested here; an
    ''' empty (0, 0) side is padded to the other's level count with no positions, and the combined
    ''' result then holds the other's cells unchanged.
    ''' </summary>
    Private Function CompactMatrixHCombineL(ByVal in_Matrix1(,) As KNGNode, ByVal in_Matrix2(,) As KNGNode) As KNGNode(,)
        Dim newMatrix(,) As KNGNode
        Dim Tmp_Matrix1(,) As KNGNode
        Dim Tmp_Matrix2(,) As KNGNode
        Tmp_Matrix1 = in_Matrix1
        Tmp_Matrix2 = in_Matrix2
        If in_Matrix1 Is Nothing Then
            Return in_Matrix2
        ElseIf in_Matrix2 Is Nothing Then
            Return in_Matrix1
        End If
        If UBound(in_Matrix1, 1) > UBound(in_Matrix2, 1) Then
            ReDim Tmp_Matrix2(UBound(in_Matrix1, 1), UBound(in_Matrix2, 2))
            Tmp_Matrix2 = ExtendMatrix(in_Matrix2, UBound(in_Matrix1, 1) - UBound(in_Matrix2, 1), 0, enumOrientation.Left)
        ElseIf UBound(in_Matrix1, 1) < UBound(in_Matrix2, 1) Then
            ReDim Tmp_Matrix1(UBound(in_Matrix2, 1), UBound(in_Matrix1, 2))
            Tmp_Matrix1 = ExtendMatrix(in_Matrix1, UBound(in_Matrix2, 1) - UBound(in_Matrix1, 1), 0, enumOrientation.Left)
        End If
        Return CompactMatrixHCombine(Tmp_Matrix1, Tmp_Matrix2)
    End Function
    ''' <summary>
    ''' Packs in_Matrix2 to the right of in_Matrix1 along the position dimension, sliding it as far
    ''' left as it can go without any cell holding nodes from both, so sibling subtrees overlap
    ''' wherever their outlines leave room. Both must have the same level count; otherwise the
    ''' function returns Nothing.
    ''' </summary>
    Private Function CompactMatrixHCombine(ByVal in_Matrix1(,) As KNGNode, ByVal in_Matrix2(,) As KNGNode) As KNGNode(,)
        If UBound(in_Matrix1, 1) = UBound(in_Matrix2, 1) Then
            Dim newMatrix(,) As KNGNode
            Dim j As Long
            Dim k As Long
            Dim Offset As Long
            Dim EnmptyMatrix As Boolean
            ' When in_Matrix1 is at least as wide, j is the position where in_Matrix2's first
            ' column would sit; j walks down from the last position and stops at the first
            ' collision, so in_Matrix2 starts at j + 1, or at position 1 when nothing collides.
            ' Example: widths 3 and 2 with nodes on the same level at the touching edge collide at
            ' j = 3, so in_Matrix2 starts at 4 and the result is 5 wide.
            If UBound(in_Matrix1, 2) >= UBound(in_Matrix2, 2) Then
                For j = UBound(in_Matrix1, 2) To 1 Step -1
                    EnmptyMatrix = True
                    For k = 1 To UBound(in_Matrix1, 1)
                        For Offset = 1 To IIf(UBound(in_Matrix2, 2) <= (UBound(in_Matrix1, 2) - j + 1), UBound(in_Matrix2, 2), UBound(in_Matrix1, 2) - j + 1)
                            If Not in_Matrix1(k, j + Offset - 1) Is Nothing And Not in_Matrix2(k, Offset) Is Nothing Then
                                EnmptyMatrix = False
                                Exit For
                            End If
                        Next Offset
                        If EnmptyMatrix = False Then
                            Exit For
                        End If
                    Next k
                    If EnmptyMatrix = False Then
                        Exit For
                    End If
                Next j
                If j + UBound(in_Matrix2, 2) > UBound(in_Matrix1, 2) Then
                    ReDim newMatrix(UBound(in_Matrix1, 1), j + UBound(in_Matrix2, 2))
                Else
                    ReDim newMatrix(UBound(in_Matrix1, 1), UBound(in_Matrix1, 2))
                End If
                newMatrix = CopyMatrixInto(newMatrix, in_Matrix1, 1, 1)
                newMatrix = CopyMatrixInto(newMatrix, in_Matrix2, 1, j + 1)
            Else
                ' When in_Matrix2 is wider, j counts how many of its first columns overlap
                ' in_Matrix1's last columns; the first colliding j leaves j - 1 columns of
                ' overlap. Example: widths 2 and 4 colliding at j = 2 share one position, so
                ' in_Matrix2 starts at 2 and the result is 5 wide.
                For j = 1 To UBound(in_Matrix2, 2)
                    EnmptyMatrix = True
                    For k = 1 To UBound(in_Matrix1, 1)
                        For Offset = 1 To IIf(UBound(in_Matrix1, 2) <= j, UBound(in_Matrix1, 2), j)
                            If Not in_Matrix1(k, UBound(in_Matrix1, 2) - Offset + 1) Is Nothing And Not in_Matrix2(k, j - Offset + 1) Is Nothing Then
                                EnmptyMatrix = False
                                Exit For
                            End If
                        Next Offset
                        If EnmptyMatrix = False Then
                            Exit For
                        End If
                    Next k
                    If EnmptyMatrix = False Then
                        Exit For
                    End If
                Next j
                ' j - 1 above in_Matrix1's width means in_Matrix1 fits wholly over in_Matrix2's
                ' first j - 1 positions, so the result keeps in_Matrix2's width and in_Matrix1 is
                ' copied to end at position j - 1.
                If j - 1 > UBound(in_Matrix1, 2) Then
                    ReDim newMatrix(UBound(in_Matrix1, 1), UBound(in_Matrix2, 2))
                    newMatrix = CopyMatrixInto(newMatrix, in_Matrix2, 1, 1)
                    newMatrix = CopyMatrixInto(newMatrix, in_Matrix1, 1, j - UBound(in_Matrix1, 2))
                Else
                    ReDim newMatrix(UBound(in_Matrix1, 1), UBound(in_Matrix2, 2) + UBound(in_Matrix1, 2) - j + 1)
                    newMatrix = CopyMatrixInto(newMatrix, in_Matrix1, 1, 1)
                    newMatrix = CopyMatrixInto(newMatrix, in_Matrix2, 1, UBound(in_Matrix1, 2) - j + 2)
                End If
            End If

            Return newMatrix
        End If
    End Function
#End Region

    ''' <summary>
    ''' Same steps as DoCreateErgodicTree4: children sorted in-first, grouped by GetLinkGroups2,
    ''' groups of 50 or more cut down, larger groups passed through GetLinkedNoderGrouped, with the
    ''' result left in inLeafs and outLeafs empty.
    ''' </summary>
    Private Sub DoCreateErgodicTreeB(ByVal in_ergodicNodes As ArrayList, ByVal in_Node As KNGNode)
        Dim NewOutLeafs As New ArrayList
        Dim i As Integer
        Dim tmpnode As KNGNode
        Dim tmp_Link As KNGLink
        Dim OutLeafs As ArrayList
        Dim InLeafs As ArrayList
        OutLeafs = in_Node.LytInfo.outLeafs
        InLeafs = in_Node.LytInfo.inLeafs
        OutLeafs.Clear()
        InLeafs.Clear()
        NewOutLeafs.Clear()
        For i = 0 To in_Node.LytInfo.GLinks.Count - 1
            tmp_Link = CType(in_Node.LytInfo.GLinks.Item(i), KNGLink)
            tmpnode = CType(in_Node.GetLinkedNode(tmp_Link), KNGNode)
            If m_LytNodes.Contains(tmpnode) Then
                If tmpnode.LytInfo.LayOuted = False Then
                    If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                        InLeafs.Add(tmpnode)
                    Else
                        OutLeafs.Add(tmpnode)
                    End If
                    tmpnode.LytInfo.Parents = in_Node
                    in_ergodicNodes.Add(tmpnode)
                    tmpnode.LytInfo.LayOuted = True
                End If
            ElseIf Not tmpnode.Group Is Nothing Then
                If m_LytNodes.Contains(tmpnode.Group) Then
                    If tmpnode.Group.LytInfo.LayOuted = False Then
                        If tmp_Link.IsDuplicateLink Or tmp_Link.Org Is tmpnode Then
                            InLeafs.Add(tmpnode.Group)
                        Else
                            OutLeafs.Add(tmpnode.Group)
                        End If
                        tmpnode.Group.LytInfo.Parents = in_Node
                        tmpnode.Group.LytInfo.LayOuted = True
                        in_ergodicNodes.Add(tmpnode.Group)
                    End If
                End If
            End If
        Next i
        OutLeafs.Sort(New SortNodesClass())
        InLeafs.Sort(New SortNodesClass())

        Dim tmparr As ArrayList
        Dim tmpall As ArrayList
        Dim tmplist As ArrayList
        Dim newmdimArray As ArrayList
        tmparr = CType(InLeafs.Clone(), ArrayList)
        tmparr.AddRange(OutLeafs)

        tmplist = New ArrayList
        newmdimArray = GetLinkGroups2(tmparr, in_Node)
        tmpall = New ArrayList

        For Each tmparr In newmdimArray
            If tmparr.Count < 50 Then
                tmpall.Add(tmparr)
            Else
                tmpall.AddRange(ReduceGroupSize(tmparr))
            End If
        Next
        Dim tmp_list2() As KNGNode

        For Each tmparr In tmpall
            If tmparr.Count < 3 Then
                tmplist.AddRange(tmparr)
            Else
                Dim CArray(tmparr.Count - 1) As KNGNode
                Dim LeftArray() As KNGNode
                LeftArray = CType(tmparr.ToArray(GetType(KNGNode)), KNGNode())
                GetLinkedNoderGrouped(LeftArray, CArray, 0, Integer.MaxValue, tmp_list2)
                tmplist.AddRange(tmp_list2)
            End If
        Next


        InLeafs.Clear()
        OutLeafs.Clear()
        InLeafs.AddRange(tmplist)

    End Sub
    ''' <summary>
    ''' Splits a large group into pieces of linked nodes; a group of 30 or fewer comes back whole.
    ''' Otherwise, after sorting by SortByLinksClass, it repeatedly grows a piece from the first
    ''' remaining node, adding remaining nodes linked to nodes already in the piece, until the piece
    ''' holds more than 20 nodes or the input runs out. in_array is sorted and emptied along the
    ''' way.
    ''' </summary>
    Private Function ReduceGroupSize(ByVal in_array As ArrayList) As ArrayList
        Dim newList As New ArrayList
        Dim tmparray As ArrayList
        Dim tmpnode As KNGNode
        Dim tmpnode2 As KNGNode
        Dim tmp_link As KNGLink
        Dim tmp_index As Integer

        If in_array.Count <= 30 Then
            newList.Add(in_array)
            Return newList
        End If
        in_array.Sort(New SortByLinksClass())

        While in_array.Count > 30

            tmparray = New ArrayList
            tmp_index = -1
            ' tmp_index walks the piece like a queue; when it passes the end, no more remaining
            ' nodes are reachable from the piece and the next remaining node is added to it. A
            ' piece can pass 21 nodes, since all of one node's linked nodes are taken in a single
            ' step.
            While tmparray.Count <= 20 AndAlso in_array.Count > 0
                tmp_index += 1
                If tmp_index >= tmparray.Count Then
                    tmpnode = CType(in_array(0), KNGNode)
                    in_array.Remove(tmpnode)
                    tmparray.Add(tmpnode)
                End If
                tmpnode = CType(tmparray(tmp_index), KNGNode)
                If in_array.Count > 0 Then
                    For Each tmp_link In tmpnode.Links
                        tmpnode2 = CType(tmpnode.GetLinkedNode(tmp_link), KNGNode)
                        If in_array.Contains(tmpnode2) Then
                            tmparray.Add(tmpnode2)
                            in_array.Remove(tmpnode2)
                        End If
                    Next
                End If

            End While
            ' Once the leftover fits into 30 together with this piece, it is folded in, which also
            ' ends the outer loop.
            If tmparray.Count + in_array.Count <= 30 Then
                tmparray.AddRange(in_array)
                in_array.Clear()
            End If
            newList.Add(tmparray)
        End While

        ' Example: 45 nodes with a first piece of 21 leave 24; 21 + 24 exceeds 30, so the 24
        ' become a separate last piece.
        If in_array.Count > 0 Then
            newList.Add(in_array)
        End If
        Return newList

    End Function

    ''' <summary>
    ''' Same breadth-first walk as CreateErgodicTree, but each node is expanded by
    ''' DoCreateErgodicTree, which orders children by sort order and direct links instead of link
    ''' groups.
    ''' </summary>
    Private Sub CreateErgodicTreeB(ByVal in_StartNode As KNGNode)
        Dim tmp_ergodicNodes As ArrayList
        Dim i As Long
        Dim tmp_Node As KNGNode
        tmp_ergodicNodes = New ArrayList
        tmp_Node = in_StartNode
        i = 0
        tmp_ergodicNodes.Add(in_StartNode)
        in_StartNode.LytInfo.LayOuted = True
        Do
            tmp_Node = CType(tmp_ergodicNodes.Item(i), KNGNode)
            DoCreateErgodicTree(tmp_ergodicNodes, tmp_Node)
            i += 1
        Loop While tmp_ergodicNodes.Count > i
        tmp_ergodicNodes.Clear()
    End Sub
    ''' <summary>
    ''' Lays out in_Node's tree with its LinkedGroup children on alternating sides: groups at even
    ''' indexes are laid out facing left and stacked into the left block, odd ones face right into
    ''' the right block, then in_Node is centred between the two blocks. Each group's roots are laid
    ''' out with NodesLayOut and packed into that group's own LytMap first.
    ''' </summary>
    Private Sub NodesLayOutB(ByVal in_Node As KNGNode, ByVal in_Orientation As enumOrientation, Optional ByVal in_expand As Boolean = False)

        Dim i As Long
        Dim j As Integer
        Dim tmpnode As KNGNode
        Dim LeftMaxtrix(0, 0) As KNGNode
        Dim RightMatrix(0, 0) As KNGNode
        Dim CMatrix(0, 0) As KNGNode
        Dim tmp_group As LinkedGroup
        For j = 0 To in_Node.LytInfo.LinkedGroup.Children.Count - 1
            tmp_group = CType(in_Node.LytInfo.LinkedGroup.Children(j), LinkedGroup)
            ' Each group's map starts as the empty (0, 0) matrix, so the first root's map is taken
            ' over as is.
            tmp_group.LytMap = New KNGNode(0, 0) {}
            If j Mod 2 = 0 Then
                For i = 0 To tmp_group.Roots.Count - 1
                    tmpnode = CType(tmp_group.Roots(i), KNGNode)
                    NodesLayOut(tmpnode, enumOrientation.Left, in_expand)
                    tmp_group.LytMap = CompactMatrixHCombineR(tmp_group.LytMap, tmpnode.LytInfo.LytMap)
                Next
                LeftMaxtrix = CompactMatrixHCombineR(LeftMaxtrix, tmp_group.LytMap)
            Else
                For i = 0 To tmp_group.Roots.Count - 1
                    tmpnode = CType(tmp_group.Roots(i), KNGNode)
                    NodesLayOut(tmpnode, enumOrientation.Right, in_expand)
                    tmp_group.LytMap = CompactMatrixHCombineL(tmp_group.LytMap, tmpnode.LytInfo.LytMap)
                Next
                RightMatrix = CompactMatrixHCombineL(RightMatrix, tmp_group.LytMap)
            End If
        Next
        ReDim CMatrix(1, 1)
        CMatrix(1, 1) = in_Node
        ' Two centred merges: the left block with the node first, then that result, centred on its
        ' own middle, with the right block.
        in_Node.LytInfo.LytMap = CentreMatrixMerge(LeftMaxtrix, (UBound(LeftMaxtrix, 2) + 1) / 2, CMatrix, 1)
        in_Node.LytInfo.LytMap = CentreMatrixMerge(in_Node.LytInfo.LytMap, (UBound(in_Node.LytInfo.LytMap, 2) + 1) / 2, RightMatrix, (UBound(RightMatrix, 2) + 1) / 2)
        CMatrix = Nothing
        LeftMaxtrix = Nothing
        RightMatrix = Nothing
    End Sub
    ''' <summary>
    ''' Three passes: build breadth-first trees for all connected groups, clear LayOuted on every
    ''' listed node, then lay out each node still unflagged through NodesLayOutB, merging the blocks
    ''' side by side as LayOut does.
    ''' </summary>
    Public Function LayOutB(Optional ByVal in_expand As Boolean = False) As KNGNode(,)
        Dim i As Long
        Dim tmpArray As ArrayList

        Dim tmpNode As KNGNode
        Dim tmpEd As enumOrientation

        tmpEd = enumOrientation.Right

        Dim rootMatrix(0, 0) As KNGNode
        If m_LytNodes.Count = 0 Then
            Return rootMatrix
        End If
        tmpArray = FindViewStartIndex()
        If tmpArray.Count = 0 Then
            Return rootMatrix
        End If
        For i = 0 To tmpArray.Count - 1
            tmpNode = CType(tmpArray.Item(i), KNGNode)
            If tmpNode.LytInfo.LayOuted = False Then
                CreateErgodicTree(tmpNode)
            End If
        Next i
        ' Resets the flags the tree pass set so the layout pass can test them again; the parents
        ' and child lists built by the tree pass stay in each node's LytInfo.
        For i = 0 To tmpArray.Count - 1
            tmpNode = CType(tmpArray.Item(i), KNGNode)
            tmpNode.LytInfo.LayOuted = False
        Next
        For i = 0 To tmpArray.Count - 1
            tmpNode = CType(tmpArray.Item(i), KNGNode)
            If tmpNode.LytInfo.LayOuted = False Then
                ' A new LinkedGroup is attached before NodesLayOutB reads its Children.
                tmpNode.LytInfo.LinkedGroup = New LinkedGroup(Nothing, tmpNode)
                NodesLayOutB(tmpNode, tmpEd, False)
                rootMatrix = MatrixVMerge(rootMatrix, tmpNode.LytInfo.LytMap, False)
                tmpNode.LytInfo.LytMap = Nothing
            End If
        Next i
        SetAllNodesLocation(rootMatrix)
        Return rootMatrix
    End Function

End Class
