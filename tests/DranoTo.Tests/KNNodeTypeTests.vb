Imports DranoTo
Imports Xunit

Public Class KNNodeTypeTests

    <Fact>
    Public Sub AGroupThatNoLongerExpandsKeepsItsOtherActions()
        Dim nodeType As New KNNodeType()
        nodeType.CanExpandGroup = True
        nodeType.CanUngroupGroup = True
        nodeType.CanEditGroup = True

        ' Clearing expand and ungroup must leave the type a group that can still be edited, so
        ' each flag is checked on its own.
        nodeType.CanExpandGroup = False
        nodeType.CanUngroupGroup = False

        Assert.True(nodeType.IsGroup)
        Assert.False(nodeType.CanExpandGroup)
        Assert.False(nodeType.CanUngroupGroup)
        Assert.True(nodeType.CanEditGroup)
    End Sub

End Class
