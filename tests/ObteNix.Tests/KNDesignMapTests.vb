Imports System.IO
Imports DranoTo
Imports Xunit

' A design map copied into another, as the designer pane and the graph's paste do, over the connected DM client of
' ObteNixTests' data source.
Partial Public Class ObteNixTests

    <Fact>
    Public Sub ACopiedComponentBlockKeepsItsParameters()
        Directory.CreateDirectory(Path.Combine(m_dataSource, "Plant"))
        File.WriteAllText(Path.Combine(m_dataSource, "Plant", ".project"), "id=1" & vbLf & "name=Plant" & vbLf)
        Environment.SetEnvironmentVariable("DMS_USER", "anna")
        Dim sys As New KNSystem()
        sys.Repository = New PWUtil.PWRepository(sys)
        sys.CurrentUser = sys.Repository.GetCurrentUser()
        sys.InitializeClient()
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

End Class
