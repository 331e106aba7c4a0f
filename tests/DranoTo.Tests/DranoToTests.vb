Imports System.IO
Imports DranoTo
Imports Xunit

' KNClientTests point the process's DMS_DATASOURCE at a folder of their own, and Mono's test host crashed now and
' then when the classes loaded their assemblies side by side: one test at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class KNConditionTests

    <Fact>
    Public Sub ConditionIsEvaluatedWithTheParameterValues()
        Assert.True(New KNCondition("$1 > 3 And $1 < 10", ParamList("1", "Width", "5")).IsSatisfied())
        Assert.False(New KNCondition("$1 > 3 And $1 < 10", ParamList("1", "Width", "12")).IsSatisfied())
    End Sub

    <Fact>
    Public Sub TextValuesCompareAsText()
        Assert.True(New KNCondition("$1 = ""open""", ParamList("1", "Width", "open")).IsSatisfied())
        Assert.False(New KNCondition("$1 = ""open""", ParamList("1", "Width", "closed")).IsSatisfied())
    End Sub

End Class

Public Class KNUnitsTests

    <Fact>
    Public Sub ConvertsBetweenUnitsOfOneClass()
        Dim units As New KNUnits()
        Assert.Equal("1000", units.Convert("1", "m", "mm"))
        Assert.Equal("", units.Convert("1", "m", "kg"))
    End Sub

End Class

''' <summary>
''' The DM client over the DM database of the active datasource. Needs the native DMS client
''' stand-in (LD_LIBRARY_PATH=build/native) and MONO_IOMAP=all for the client's backslash paths.
''' </summary>
Public Class KNClientTests
    Implements IDisposable

    Private ReadOnly m_dataSource As String

    Public Sub New()
        ' The client connects only where the application linker is installed beside DranoTo.
        Dim installDir As String = KNSystem.GetEvsatorPath()
        Directory.CreateDirectory(Path.Combine(installDir, "Linkers"))
        File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), True)
        m_dataSource = Path.Combine(Path.GetTempPath(), "dranoto-ds-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dataSource)
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_dataSource)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Nothing)
        Directory.Delete(m_dataSource, True)
    End Sub

    <Fact>
    Public Sub StoresAndListsNodeStatuses()
        Dim client As New KNClient()
        client.Initilize()
        Assert.True(client.IsConnected)

        Dim status As New KNStatus()
        status.DisplayName = "Approved-" & Guid.NewGuid().ToString("N")
        Dim added As KNStatus = client.AddNodeStatus(status)
        Assert.NotNull(added)

        Dim found As KNStatus = Array.Find(client.GetNodeStatuses(), Function(s) s.DisplayName = status.DisplayName)
        Assert.NotNull(found)
        Assert.Equal(added.ID, found.ID)
        Assert.False(client.IsNodeStatusUsed(found.ID))
        Assert.True(client.RemoveNodeStatus(found.ID))
        Assert.Null(Array.Find(client.GetNodeStatuses(), Function(s) s.DisplayName = status.DisplayName))
    End Sub

    <Fact>
    Public Sub WithoutADataSourceTheClientIsNotConnected()
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_dataSource, "missing"))
        Dim client As New KNClient()
        client.Initilize()
        Assert.False(client.IsConnected)
        Assert.Null(client.GetNodeStatuses())
    End Sub

    <Fact>
    Public Sub AffectedNodesFollowTheLinksToTheGivenDepth()
        Dim client As New KNClient()
        client.Initilize()
        ' Three nodes in a chain A -> B -> C on one map, written as the DM database holds them.
        Dim db As New ObbeRix.DMDatabase()
        Dim map As New ObbeRix.DesignMapItem()
        map.Type = ObbeRix.DesignMapType.DesignMap
        db.InsertDesignMap(map)
        Dim ids(2) As String
        For i As Integer = 0 To 2
            Dim node As New ObbeRix.DesignNodeItem()
            node.MasterMapID = map.ID
            db.InsertDesignNode(node)
            Dim mapNode As New ObbeRix.DesignMapNodeItem()
            mapNode.DesignMapID = map.ID
            mapNode.NodeID = node.ID
            db.InsertDesignMapNode(mapNode)
            ids(i) = node.ID.ToString()
        Next
        For i As Integer = 0 To 1
            Dim link As New ObbeRix.DesignMapLinkItem()
            link.DesignMapID = map.ID
            link.FromNodeID = CInt(ids(i))
            link.ToNodeID = CInt(ids(i + 1))
            db.InsertDesignMapLink(link)
        Next

        Dim start() As String = {ids(0)}
        Assert.Equal(1, client.GetAffected(start, 1, Nothing).Links.Count)
        Assert.Equal(2, client.GetAffected(start, -1, Nothing).Links.Count)
        Dim last() As String = {ids(2)}
        Assert.Equal(0, client.GetAffected(last, -1, Nothing).Links.Count)
        Assert.Equal(2, client.GetAffecting(last, -1, Nothing).Links.Count)
    End Sub

End Class
