Imports System.Windows.Forms
Imports DranoTo
Imports Xunit

Public Class BlockFilterMk2Tests

    <Fact>
    Public Sub AShiftRangeFromAGroupToItsFirstChildHoldsBoth()
        Dim tree As New TreeView()
        tree.Nodes.Add("A").Tag = "A"
        Dim group As TreeNode = tree.Nodes.Add("B")
        group.Tag = "B"
        group.Nodes.Add("b0").Tag = "b0"
        group.Nodes.Add("b1").Tag = "b1"

        Using filter As New BlockFilterMk2()
            Dim hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' SelectBlockNodesInRange is not public, so it is called through reflection, with the
            ' group as the start node and its first child as the end node.
            Dim range As ArrayList = CType(GetType(BlockFilterMk2).GetMethod("SelectBlockNodesInRange", hidden).Invoke(filter, {group, group.Nodes(0)}), ArrayList)

            ' The result holds node Tags in tree order: group B, then b0. Neither b1 nor the
            ' sibling A is included.
            Assert.Equal(New Object() {"B", "b0"}, range.ToArray())
        End Using
    End Sub

End Class
