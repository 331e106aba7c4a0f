Imports DranoTo
Imports Xunit

''' <summary>
''' The tool box of block types, statuses and containers. Needs a display (xvfb-run).
''' </summary>
Public Class KNToolBoxTests

    <Fact>
    Public Sub AToolBoxThatForbidsComponentsCannotPlaceThem()
        Using toolBox As New Tool.KNToolBox()
            toolBox.CreateControl()
            toolBox.SetMenu(True, True, False)
            Assert.False(toolBox.CanPlaceComponent)
        End Using
    End Sub

End Class
