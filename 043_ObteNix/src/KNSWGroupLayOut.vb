''' <summary>
''' Arranges the groups of an AddFlow diagram into columns and rows based on the links between them.
''' GetGroups collects every KNGGroup and sorts them so that a group whose nodes link into another
''' tends to come first. It then fills each group's LytInfo: LytArray holds the node order, LytDown
''' the side that links are stacked toward, and Pos the row offset. The first sorted group shares
''' its leaf nodes among the groups it feeds, and each later group places only the groups it links
''' to. LayOut reads only m_Groups and each Pos, so GetGroups must run before it.
''' </summary>
Public Class KNSWGroupLayOut
    Private m_Groups As New ArrayList
    ''' <summary>
    ''' Orders two groups by the first child node of x that has a link touching y. An outgoing link
    ''' into y puts x first (-1), an incoming link from y puts x after (1), and no such link gives
    ''' 0. Only x's children are scanned.
    ''' </summary>
    Public Class SortGroupClass : Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                        Implements IComparer.Compare
            Dim t1 As KNGGroup = x
            Dim t2 As KNGGroup = y
            For Each obj As Object In t1.Children
                If TypeOf obj Is KNGNode Then
                    Dim t3 As KNGNode = obj

                    For Each ln As KNGLink In t3.OutLinks
                        If ln.Dst.Group Is t2 Then
                            Return -1
                        End If
                    Next
                    For Each ln As KNGLink In t3.InLinks
                        If ln.Org.Group Is t2 Then
                            Return 1
                        End If
                    Next
                End If
            Next
            Return 0
        End Function
    End Class
    Public Sub GetGroups(ByVal in_addflow As Lassalle.Flow.AddFlow)
        Dim aryNotGrouped As New ArrayList
        Dim aryLinks As New ArrayList

        m_Groups.Clear()
        For Each nd As KNGNode In in_addflow.Nodes
            If TypeOf nd Is KNGGroup Then
                m_Groups.Add(nd)
            End If
        Next

        m_Groups.Sort(New SortGroupClass)

        'First group
        Dim g1 As KNGGroup = m_Groups(0)

        ' The first group is taken as m_Groups(0), which needs at least one group. Only the
        ' non-rigid outgoing links of its nodes are kept for cross-group placement.
        For Each item As Lassalle.Flow.Item In g1.Children
            If TypeOf item Is KNGNode Then
                Dim n1 As KNGNode = item

                For Each ln As KNGLink In n1.OutLinks
                    If Not ln.Rigid Then
                        aryNotGrouped.Add(ln)
                    End If
                Next
            End If
        Next
        'Collect links between other groups
        For i As Integer = 1 To m_Groups.Count - 1
            ' Splits the first group's links by destination group, in m_Groups' sorted order. A
            ' group that receives no link gets no list, so aryLinks can be shorter than m_Groups.
            Dim aryL As New ArrayList

            For Each ln As KNGLink In aryNotGrouped
                If ln.Dst.Group Is m_Groups(i) Then
                    aryL.Add(ln)
                End If
            Next
            If aryL.Count > 0 Then
                aryLinks.Add(aryL)
            End If
        Next

        Dim ace0 As ArrayList = g1.LytInfo.LytArray
        Dim LytDown As Boolean = True
        Dim ace00 As New ArrayList
        'Collect lowNodes
        For Each item As Lassalle.Flow.Item In g1.Children
            If TypeOf item Is KNGNode Then
                Dim n1 As KNGNode = item
                If n1.OutLinks.Count = 0 Then
                    ace00.Add(n1)
                End If
            End If
        Next

        'Count lowGroups
        Dim ValidCount00, LeftCount As Integer
        If aryLinks.Count > 1 Then
            ' VB's / divides in floating point and rounds on assignment to Integer. With 5 leaves
            ' and 3 link lists, 5 / 2 = 2.5 rounds to 2, and LeftCount = 5 - 2 * 2 = 1, so the
            ' first list takes one extra leaf.
            ValidCount00 = ace00.Count / (aryLinks.Count - 1)
            LeftCount = ace00.Count - ValidCount00 * (aryLinks.Count - 1)
        Else
            ValidCount00 = ace00.Count
        End If

        For Each ace As ArrayList In aryLinks
            Dim ln As KNGLink = ace(0)
            ' Target groups alternate sides, starting downward, so successive ones sit on opposite
            ' sides of the first group.
            ln.Dst.Group.LytInfo.LytDown = LytDown
            Dim ace2 As ArrayList = ln.Dst.Group.LytInfo.LytArray
            For Each ln2 As KNGLink In ace
                ' A destination is recorded only when its origin is new to the first group's
                ' array. Going down appends both; going up inserts both at the front.
                If Not ace0.Contains(ln2.Org) Then
                    If LytDown Then
                        ace0.Add(ln2.Org)
                        If Not ace2.Contains(ln2.Dst) Then
                            ace2.Add(ln2.Dst)
                        End If
                    Else
                        ace0.Insert(0, ln2.Org)
                        If Not ace2.Contains(ln2.Dst) Then
                            ace2.Insert(0, ln2.Dst)
                        End If
                    End If
                End If
            Next
            Dim ValidCount As Integer = Math.Min(ValidCount00, ace00.Count)
            If LeftCount > 0 Then
                ValidCount += 1
                LeftCount -= 1
            End If
            ' Leaves go on the side opposite the link origins just placed, taken from the front of
            ' ace00.
            For i As Integer = 0 To ValidCount - 1
                If LytDown Then
                    ace0.Insert(0, ace00.Item(0))
                Else
                    ace0.Add(ace00.Item(0))
                End If
                ace00.RemoveAt(0)
            Next

            LytDown = Not LytDown
        Next

        ' Leaves not yet handed out go at the end.
        For Each n As KNGNode In ace00
            ace0.Add(n)
        Next

        Dim bg As New ArrayList
        bg.Add(g1)
        For Each ace As ArrayList In aryLinks
            Dim ln As KNGLink = ace(0)
            LytDown = ln.Dst.Group.LytInfo.LytDown
            Dim ace2 As ArrayList = ln.Dst.Group.LytInfo.LytArray
            Dim cnt As Integer
            Dim cnt1 As Integer
            ' After this loop, cnt is the index of the first link's origin in ace0, or ace0.Count
            ' if the origin is absent.
            For cnt = 0 To ace0.Count - 1
                If ace0.Item(cnt) Is ln.Org Then
                    Exit For
                End If
            Next
            If LytDown Then
                ln.Dst.Group.LytInfo.Pos = g1.LytInfo.Pos + cnt
            Else
                ' Going up, cnt1 counts how far the target extends past the origin row. With 4
                ' children and the origin at index 1, cnt1 = 2, so every group placed so far (bg)
                ' moves down 2 rows and the target's own Pos is left as it was.
                cnt1 = ln.Dst.Group.Children.Count - cnt - 1
                If cnt1 > 0 Then
                    For Each g As KNGGroup In bg
                        g.LytInfo.Pos += cnt1
                    Next
                Else
                    ln.Dst.Group.LytInfo.Pos = g1.LytInfo.Pos - cnt1
                End If
            End If
            bg.Add(ln.Dst.Group)

        Next
        Dim cg As Integer = 0
        ' Each remaining group, in sorted order, places the later groups it links to, on the side
        ' already chosen for it.
        For i As Integer = 1 To m_Groups.Count - 1
            aryNotGrouped.Clear()
            g1 = m_Groups(i)
            LytDown = g1.LytInfo.LytDown
            ace0 = g1.LytInfo.LytArray
            cg = 0

            For Each item As Lassalle.Flow.Item In m_Groups(i).Children
                If TypeOf item Is KNGNode Then
                    Dim n1 As KNGNode = item

                    For Each ln As KNGLink In n1.OutLinks
                        If Not ln.Rigid Then
                            aryNotGrouped.Add(ln)
                        End If
                    Next
                End If
            Next
            'Collect links between other groups
            For j As Integer = i + 1 To m_Groups.Count - 1
                Dim g2 As KNGGroup = m_Groups(j)
                Dim ace2 As ArrayList = g2.LytInfo.LytArray
                ' A group already in bg keeps its position. Otherwise, the first link that adds
                ' one of its nodes sets its Pos.
                Dim first_g2 As Boolean = Not bg.Contains(g2)
                For Each ln As KNGLink In aryNotGrouped
                    If ln.Dst.Group Is g2 Then
                        If Not ace0.Contains(ln.Org) Then
                            If LytDown Then
                                ace0.Add(ln.Org)
                                cg = ace0.Count - 1
                            Else
                                ' Going up, cg keeps origins in link order from the front of the
                                ' array. Going down, cg becomes the index of the appended origin,
                                ' so g2's row follows that origin.
                                ace0.Insert(cg, ln.Org)
                                cg += 1
                            End If
                        End If
                        If Not ace2.Contains(ln.Dst) Then
                            ace2.Add(ln.Dst)
                            If first_g2 Then
                                bg.Add(g2)
                                first_g2 = False
                                g2.LytInfo.Pos = g1.LytInfo.Pos + cg
                            End If
                        End If
                    End If
                Next
            Next
            ' Child nodes with no cross-group link are appended, so each child node appears in the
            ' array once.
            For Each item As Lassalle.Flow.Item In g1.Children
                If TypeOf item Is KNGNode Then
                    Dim n1 As KNGNode = item

                    If Not g1.LytInfo.LytArray.Contains(n1) Then
                        g1.LytInfo.LytArray.Add(n1)
                    End If

                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Places groups in columns 160 apart by sorted order and in rows 140 apart by Pos, each with a
    ''' margin of 20. For example, the third group with Pos 3 lands at (340, 440). The 0 and 1 cases
    ''' equal Pos * 140.
    ''' </summary>
    Public Sub LayOut()
        Dim g As KNGGroup
        Dim l As Integer = 0
        For Each g In m_Groups
            Dim G_Pos_Org As Integer
            If g.LytInfo.Pos = 0 Then
                G_Pos_Org = 0
            ElseIf g.LytInfo.Pos = 1 Then
                G_Pos_Org = 140
            Else
                G_Pos_Org = g.LytInfo.Pos * 140
            End If
            g.ExpandedLocation = New PointF(20 + l * 160, 20 + G_Pos_Org)
            g.CollapseLocation = g.ExpandedLocation
            l += 1
        Next
    End Sub
End Class
