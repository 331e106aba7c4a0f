Imports Xunit

''' <summary>
''' Group layout: one column a group, the groups that the first group links to on the rows of their origins. Needs a
''' display (xvfb-run).
''' </summary>
Public Class KNSWGroupLayOutTests

    ''' <summary>
    ''' Lays out the first group, with a block that links to nothing, and one group of one block for each of the
    ''' first group's links; returns each linked group's Y.
    ''' </summary>
    Private Function LayOutLinkedGroups(ByVal links As Integer) As List(Of Single)
        Using graph As New Global.ObteNix.ObteNix()
            Dim flow As Lassalle.Flow.AddFlow = CType(graph.Controls.Find("AddFlow1", True)(0), Lassalle.Flow.AddFlow)
            Dim first As New Global.ObteNix.KNGGroup(graph)
            flow.Nodes.Add(first)
            Dim lowNode As New Global.ObteNix.KNGNode(graph)
            flow.Nodes.Add(lowNode)
            first.AddNode(lowNode)
            Dim linked As New List(Of Global.ObteNix.KNGGroup)
            For i As Integer = 1 To links
                Dim origin As New Global.ObteNix.KNGNode(graph)
                Dim target As New Global.ObteNix.KNGNode(graph)
                Dim group As New Global.ObteNix.KNGGroup(graph)
                flow.Nodes.Add(origin)
                flow.Nodes.Add(target)
                flow.Nodes.Add(group)
                first.AddNode(origin)
                group.AddNode(target)
                Dim link As New Global.ObteNix.KNGLink(origin, target)
                linked.Add(group)
            Next
            Dim layout As New Global.ObteNix.KNSWGroupLayOut()
            layout.GetGroups(flow)
            layout.LayOut()
            Assert.Equal(20.0F, first.ExpandedLocation.Y)
            Dim ys As List(Of Single) = linked.Select(Function(g) g.ExpandedLocation.Y).ToList()
            ys.Sort()
            Return ys
        End Using
    End Function

    <Fact>
    Public Sub EachLinkedGroupGoesOnItsOriginsRow()
        ' the first group's rows: the block that links to nothing, then the origin
        Assert.Equal({160.0F}, LayOutLinkedGroups(1))
        ' the second origin goes above them, and its group of one block on row 0
        Assert.Equal({20.0F, 300.0F}, LayOutLinkedGroups(2))
    End Sub

End Class
