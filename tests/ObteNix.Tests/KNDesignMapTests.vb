Imports DranoTo
Imports Xunit

' A design map copied into another, as the designer pane and the graph's paste do, over the connected DM client of
' ObteNixTests' data source.
Partial Public Class ObteNixTests

    <Fact>
    Public Sub ACopiedComponentBlockKeepsItsParameters()
        Dim sys As New KNSystem()
        ConnectToPlant(sys)
        Dim project As KNProject = sys.Repository.GetProjectByID("1")
        Dim client As KNClient = sys.GetClient()
        Dim component As KNNodeType = client.AddNodeType(New DranoTo.NorteVo.NodeType With {.name = "Pump", .allowedStatus = "", .feature = 395})
        ' The block types of this data source, not those an earlier test's left in the process
        sys.GetNodeTypes().Reload()
        Dim source As KNDesignMap = client.AddDesignMap(project.ID, "Pumps", Guid.NewGuid().ToString())
        Dim pump As KNDesignMapNode = source.Nodes(source.Nodes.Add(component, False))
        Dim flow As New KNParameter()
        flow.ID = "KNDB0"
        flow.Name = "Flow"
        flow.Value = "50"
        pump.KNNode.Parameters.Add(flow)

        Dim target As KNDesignMap = client.AddDesignMap(project.ID, "Plant", Guid.NewGuid().ToString())
        Dim copy As KNDesignMapNodeGroup = target.AddDesignMap(source, False, Nothing, False)
        Dim copied As KNNode = DirectCast(Assert.Single(copy.Nodes), KNDesignMapNode).KNNode
        Assert.Equal("50", copied.Parameters.OfType(Of KNParameter)().Single(Function(p) p.Name = "Flow").Value)
    End Sub

    ' Two blocks with the same parameter, one with a value: the CPM setup lists it once, under Keep, and OK keeps it
    <Fact>
    Public Sub TheCPMSetupListsAParameterOfTwoBlocksOnceAndOKKeepsItsValue()
        Dim sys As New KNSystem()
        ConnectToPlant(sys)
        Dim client As KNClient = sys.GetClient()
        Dim pumpType As KNNodeType = client.AddNodeType(New DranoTo.NorteVo.NodeType With {.name = "Pump", .allowedStatus = ""})
        Dim map As KNDesignMap = client.AddDesignMap(sys.Repository.GetProjectByID("1").ID, "Pumps", Guid.NewGuid().ToString())
        ' the parameter stored for the first block, taken by the second without a value
        Dim pump As KNNode = map.Nodes(map.Nodes.Add(pumpType, False)).KNNode
        Dim flowID As String = pump.Parameters(pump.Parameters.Add(New KNParameter() With {.ID = "KNDB0", .Name = "Flow", .Value = "50"})).ID
        map.Nodes(map.Nodes.Add(pumpType, False)).KNNode.Parameters.Add(New KNParameter() With {.ID = flowID, .Name = "Flow", .Value = ""})
        Using setup As New Global.ObteNix.frmCPMSetup()
            setup.Designmap = map
            setup.Show()
            Assert.Equal(1, CType(setup.Controls.Find("lstKeepValue", True)(0), System.Windows.Forms.ListBox).Items.Count)
            Assert.Empty(CType(setup.Controls.Find("lstPromptValue", True)(0), System.Windows.Forms.ListBox).Items)
            CType(setup.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
            Assert.Equal(MsgBoxResult.Ok, setup.Result)
        End Using
        Assert.Equal("50", pump.Parameters(flowID).Value)
    End Sub

End Class
