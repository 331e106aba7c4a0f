' Builds a tree of node groups for layout by walking each block's inLeafs and outLeafs
' recursively. Each LinkedGroup collects its block, every node reached below it, and the in-layout
' nodes that its members link to but that lie outside it. After the child groups are built, a
' sibling that reaches into another sibling's members absorbs that sibling. As a result, each
' entry of Children is a set of siblings joined through shared nodes. The four IComparer classes
' order nodes or links by a node's layout ID, or nodes by their number of links, for any Sort call
' that takes an IComparer.
Option Strict On
Imports Lassalle.Flow
Imports ObteNix.DecisionNode
Imports ObteNix.StartNode
Imports ObteNix.TaskNode
Imports ObteNix.References
Imports DranoTo
Imports ObteNix.EndNode
Public Class LinkedGroup
    Public Roots As New ArrayList
    ''' <summary>
    ''' Receives the Children list itself at index 0 when there are children, so later changes to
    ''' Children show through it; a group without child groups leaves this empty.
    ''' </summary>
    Public ChildLevels As New ArrayList
    Public Children As New ArrayList
    Public width As Integer
    Public LytMap(,) As KNGNode
    ''' <summary>
    ''' Holds the block and, through the recursion, every node reached from it; the merge checks and
    ''' the link scan use it to tell inside nodes from outside ones.
    ''' </summary>
    Public Members As New ArrayList
    ''' <summary>
    ''' In-layout nodes linked to a member but not members here; an empty list makes the group a
    ''' leaf.
    ''' </summary>
    Public OutSideNodes As New ArrayList
    Public ReadOnly Property IsALeaf() As Boolean
        Get
            Return Me.OutSideNodes.Count = 0
        End Get
    End Property
    ''' <summary>
    ''' Builds the group rooted at in_BLock under in_Parents; the parent is skipped in the final
    ''' link scan, so the link back up never counts as an outside node.
    ''' </summary>
    Public Sub New(ByVal in_Parents As KNGNode, ByVal in_BLock As KNGNode)
        Dim l_Node, l_RelativeNodes As KNGNode
        Dim l_Link As KNGLink
        Dim l_LinkedGroup, Sibling As LinkedGroup
        Dim Siblings As New ArrayList
        in_BLock.LytInfo.LayOuted = True

        'CreateChildren
        Members.Add(in_BLock)
        Roots.Add(in_BLock)
        ' Each in-leaf and then each out-leaf becomes a child group by recursion, and its members
        ' are pulled into this Members so later checks see the whole subtree.
        For Each l_Node In in_BLock.LytInfo.inLeafs
            l_LinkedGroup = New LinkedGroup(in_BLock, l_Node)
            Members.AddRange(l_LinkedGroup.Members)
            Siblings.Add(l_LinkedGroup)
        Next l_Node
        For Each l_Node In in_BLock.LytInfo.outLeafs
            l_LinkedGroup = New LinkedGroup(in_BLock, l_Node)
            Members.AddRange(l_LinkedGroup.Members)
            Siblings.Add(l_LinkedGroup)
        Next l_Node
        Dim l_Index As Integer
        'Cleanup unites
        Dim l_Siblings As ArrayList = DirectCast(Siblings.Clone, ArrayList)
        For Each l_LinkedGroup In Siblings
            If l_Siblings.Contains(l_LinkedGroup) Then
                'checked, is now member
                l_Siblings.Remove(l_LinkedGroup)
                ' A leaf sibling has nothing outside to reconcile and goes into Children as it is.
                If Not l_LinkedGroup.IsALeaf Then
                    'check if some common roots
                    Dim l_Array As ArrayList = DirectCast(l_LinkedGroup.OutSideNodes.Clone, ArrayList)
                    l_Index = 0
                    ' An index loop is used because merges append new outside nodes to l_Array,
                    ' and those must be checked in the same pass; a For Each would throw on the
                    ' growing list.
                    Do While l_Index < l_Array.Count
                        l_Node = DirectCast(l_Array(l_Index), KNGNode)
                        ' A node outside this whole group's Members lies beyond the parent as
                        ' well, so it passes up as this group's outside node.
                        If Not Members.Contains(l_Node) Then
                            'if not added outsides nodes are child of another sibling
                            OutSideNodes.Add(l_Node)
                        Else
                            ' A member node still listed as outside this sibling belongs to
                            ' another sibling, which is merged in. Example: A lists n and B holds
                            ' n, so B's members, children and roots go into A, and B is never
                            ' placed on its own.
                            If l_LinkedGroup.OutSideNodes.Contains(l_Node) Then
                                'must find linked group to update
                                For Each Sibling In l_Siblings
                                    If Sibling.Members.Contains(l_Node) Then
                                        l_LinkedGroup.Members.AddRange(Sibling.Members)
                                        l_LinkedGroup.Children.AddRange(Sibling.Children)
                                        l_LinkedGroup.Roots.AddRange(Sibling.Roots)
                                        'Update OutSideNodes
                                        Dim l_Array2 As ArrayList = DirectCast(l_LinkedGroup.OutSideNodes.Clone, ArrayList)
                                        For Each l_RelativeNodes In l_Array2
                                            If Sibling.Members.Contains(l_RelativeNodes) Then
                                                l_LinkedGroup.OutSideNodes.Remove(l_RelativeNodes)
                                            End If
                                        Next l_RelativeNodes
                                        For Each l_RelativeNodes In Sibling.OutSideNodes
                                            ' Only outside nodes new to the merged group are
                                            ' added, and each also goes into l_Array so the Do
                                            ' loop checks it for a further merge.
                                            If Not l_LinkedGroup.Members.Contains(l_RelativeNodes) AndAlso Not l_LinkedGroup.OutSideNodes.Contains(l_RelativeNodes) Then
                                                l_LinkedGroup.OutSideNodes.Add(l_RelativeNodes)
                                                l_Array.Add(l_RelativeNodes)
                                            End If
                                        Next
                                        ' Removing from l_Siblings inside its own For Each works
                                        ' only because Exit For leaves at once; only the first
                                        ' pending sibling holding the node is merged.
                                        l_Siblings.Remove(Sibling)
                                        Exit For
                                    End If
                                Next Sibling
                            End If
                        End If
                        l_Index += 1
                    Loop
                End If

                'Create Set
                Me.Children.Add(l_LinkedGroup)
            End If
        Next l_LinkedGroup

        'We must take all element intersecting with BLock Parents
        For Each l_Link In in_BLock.Links
            ' Links outside the layout, and the link back to in_Parents, are ignored; any other
            ' node linked to the block that is neither a member nor already listed becomes an
            ' outside node.
            If l_Link.IsInLayOut Then
                l_Node = DirectCast(in_BLock.GetLinkedNode(l_Link), KNGNode)
                If l_Node IsNot in_Parents AndAlso l_Node.IsInLayOut Then
                    If Not (Me.Members.Contains(l_Node) Or Me.OutSideNodes.Contains(l_Node)) Then
                        Me.OutSideNodes.Add(l_Node)
                    End If
                End If
            End If
        Next l_Link
        If Me.Children.Count > 0 Then
            Me.ChildLevels.Insert(0, Me.Children)
        End If
    End Sub
    Public Sub Layout()
        Dim l_Node As KNGNode
        For Each l_Node In Me.Roots
        Next
    End Sub
    Private Function GetMinWidth() As Integer
        Dim l_index As Integer
        Dim l_groups As LinkedGroup
        For l_index = 0 To Me.Children.Count - 1
            l_groups = DirectCast(Me.Children(l_index), LinkedGroup)

        Next
    End Function


End Class
Public Class LayOutLevel
    Public LinkedGroups As ArrayList
    Public Sub New(ByVal in_list As ArrayList)
        Dim Group As LinkedGroup

        Me.LinkedGroups = in_list
        For Each Group In Me.LinkedGroups

        Next
    End Sub
End Class
Public Class SortNodesClass
    Implements IComparer
    ''' <summary>
    ''' Orders nodes ascending by LytInfo.ID; equal IDs compare as 0, so their relative order is
    ''' left to the sort.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim node0 As KNGNode = DirectCast(x, KNGNode)
        Dim node1 As KNGNode = DirectCast(y, KNGNode)
        If node0.LytInfo.ID < node1.LytInfo.ID Then
            Return -1
        ElseIf node0.LytInfo.ID > node1.LytInfo.ID Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
Public Class SortInLinksClass
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Same ordering as SortNodesClass, but for links, keyed on the ID of each link's Org node.
        Dim node0 As KNGNode = DirectCast(x, KNGLink).Org
        Dim node1 As KNGNode = DirectCast(y, KNGLink).Org
        If node0.LytInfo.ID < node1.LytInfo.ID Then
            Return -1
        ElseIf node0.LytInfo.ID > node1.LytInfo.ID Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
Public Class SortByLinksClass
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim node0 As KNGNode = DirectCast(x, KNGNode)
        Dim node1 As KNGNode = DirectCast(y, KNGNode)
        ' Fewer links sorts first: a node with 3 links against one with 5 gives -2.
        Return node0.Links.Count - node1.Links.Count
    End Function
End Class
Public Class SortOutLinksClass
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Orders links by the ID of their Dst node.
        Dim node0 As KNGNode = DirectCast(x, KNGLink).Dst
        Dim node1 As KNGNode = DirectCast(y, KNGLink).Dst
        If node0.LytInfo.ID < node1.LytInfo.ID Then
            Return -1
        ElseIf node0.LytInfo.ID > node1.LytInfo.ID Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
