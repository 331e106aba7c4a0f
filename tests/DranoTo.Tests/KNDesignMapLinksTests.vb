Imports DranoTo
Imports Xunit

Public Class KNDesignMapLinksTests

    <Fact>
    Public Sub ALinkIsFoundByItsNewEndAfterTheNodeIsReplaced()
        Dim group As New KNDesignMapNodeGroup(Nothing)
        group.AddNode(New KNDesignMapNode("1", 1))
        group.AddNode(New KNDesignMapNode("2", 1))
        Dim link As New KNLink()
        link.FromNodeID = "1"
        link.ToNodeID = "2"
        group.AddLink(link)

        ' Replacing node 1 with node 7 must rewrite the link's FromNodeID in place, and the group
        ' must still find the link through its new end.
        Assert.True(group.ReplaceNode("1", New KNDesignMapNode("7", 1)))
        Assert.Equal("7", link.FromNodeID)
        Assert.True(group.HasLink(link))
    End Sub

End Class
