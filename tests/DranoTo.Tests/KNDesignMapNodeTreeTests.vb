Imports System.IO
Imports System.Xml
Imports DranoTo
Imports Xunit

Public Class KNDesignMapNodeTreeTests

    ''' <summary>
    ''' Builds a visible folder for one design node under the given parent ID. Its own ID is left
    ''' for the tree to assign.
    ''' </summary>
    Private Shared Function Folder(ByVal parentID As String, ByVal designNodeID As String, ByVal name As String) As KNContainerTreeNode
        Dim folderNode As New KNContainerTreeNode()
        folderNode.ParentID = parentID
        folderNode.DesignNodeID = designNodeID
        folderNode.Name = name
        folderNode.Visible = True
        Return folderNode
    End Function

    <Fact>
    Public Sub FoldersAreUpdatedAndRemovedByTheirDesignNode()
        Dim tree As New KNDesignMapNodeTree("Groups", True)
        Dim pump As KNContainerTreeNode = tree.AddTreeNode(Folder("others", "N1", "Pump"))
        Dim valve As KNContainerTreeNode = tree.AddTreeNode(Folder("others", "N2", "Valve"))

        Dim moved As KNContainerTreeNode = Folder("", "N1", "Pump")
        ' The update is matched by the ID the tree gave the added folder.
        moved.ID = pump.ID
        Assert.Same(pump, tree.UpdateTreeNode(moved))
        ' With an empty parent, the ID becomes the design node ID alone, N1. Under parent others
        ' it was others.N1 (see the load test below).
        Assert.Equal("N1", pump.ID)

        Assert.True(tree.RemoveTreeNode(valve))
        ' After Valve is removed, only Pump is left.
        Assert.Equal(1, tree.GetFolderTree().Count)
    End Sub

    <Fact>
    Public Sub TreesLoadBackAfterAnEmptyOne()
        Dim full As New KNDesignMapNodeTree("Pumps", False)
        full.AddTreeNode(Folder("others", "N1", "Pump P-101"))
        Dim text As New StringWriter()
        Using writer As New XmlTextWriter(text)
            writer.WriteStartElement("designMapNodeTrees")
            ' The empty tree is written first, so loading it must consume its whole element and
            ' leave the reader on the next tree.
            Call New KNDesignMapNodeTree("Empty", True).Save(writer)
            full.Save(writer)
            writer.WriteEndElement()
        End Using

        Dim reader As New XmlTextReader(New StringReader(text.ToString()))
        reader.MoveToContent()
        reader.ReadStartElement("designMapNodeTrees")
        Dim loadedEmpty As New KNDesignMapNodeTree()
        Assert.True(loadedEmpty.Load(reader))
        Assert.Equal(0, loadedEmpty.GetFolderTree().Count)
        Dim loaded As New KNDesignMapNodeTree()
        Assert.True(loaded.Load(reader))
        Assert.Equal("Pumps", loaded.Name)
        ' The loaded folder keeps the composed ID: parent others plus design node N1 gives
        ' others.N1.
        Assert.Equal("others.N1", CType(loaded.GetFolderTree()(0), KNContainerTreeNode).ID)
    End Sub

End Class
