Imports System.Drawing
Imports System.IO
Imports DranoTo
Imports Xunit

''' <summary>
''' The design-map canvas over a connected DM client. Needs a display (xvfb-run), the native DMS
''' client stand-in (LD_LIBRARY_PATH=build/native) and MONO_IOMAP=all.
''' </summary>
Public Class ObteNixTests
    Implements IDisposable

    Private ReadOnly m_dataSource As String

    Public Sub New()
        Dim installDir As String = KNSystem.GetEvsatorPath()
        Directory.CreateDirectory(Path.Combine(installDir, "Linkers"))
        File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), True)
        m_dataSource = Path.Combine(Path.GetTempPath(), "obtenix-ds-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dataSource)
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_dataSource)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Nothing)
        Directory.Delete(m_dataSource, True)
    End Sub

    <Fact>
    Public Sub ZoomStepsInAndOutOnTheShownDesignMap()
        Dim sys As New KNSystem()
        sys.InitializeClient()
        Using graph As New Global.ObteNix.ObteNix()
            graph.SetupKNSystem(sys)
            graph.DesignMap = New KNDesignMap()
            graph.GraphMode = Global.ObteNix.EnumGraphMode.DesignMode
            graph.Show()
            Assert.Equal(1.0F, graph.ZoomRate)
            graph.Zoom(True)
            Assert.Equal(1.25F, graph.ZoomRate)
            graph.Zoom(False)
            Assert.Equal(1.0F, graph.ZoomRate)
            graph.Zoom(0.5F)
            Assert.Equal(0.5F, graph.ZoomRate)
        End Using
    End Sub

    <Fact>
    Public Sub ANewBlockPlacedOnADesignMapReadsBack()
        Directory.CreateDirectory(Path.Combine(m_dataSource, "Plant"))
        File.WriteAllText(Path.Combine(m_dataSource, "Plant", ".project"), "id=1" & vbLf & "name=Plant" & vbLf)
        Environment.SetEnvironmentVariable("DMS_USER", "anna")
        Dim sys As New KNSystem()
        sys.Repository = New PWUtil.PWRepository(sys)
        sys.CurrentUser = sys.Repository.GetCurrentUser()
        sys.InitializeClient()
        Dim project As KNProject = sys.Repository.GetProjectByID("1")
        Dim requirement As New DranoTo.NorteVo.NodeType With {.name = "Requirement", .allowedStatus = ""}
        Dim nodeType As KNNodeType = sys.GetClient().AddNodeType(requirement)
        Using graph As New Global.ObteNix.ObteNix()
            graph.SetupKNSystem(sys)
            graph.DesignMap = sys.GetClient().AddDesignMap(project.ID, "Pumps", Guid.NewGuid().ToString())
            graph.GraphMode = Global.ObteNix.EnumGraphMode.DesignMode
            graph.Show()
            Dim block As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            Assert.NotNull(block)
            Assert.NotNull(sys.GetNodeCache().GetNode(block.KNNode.ID, False, True))
        End Using
    End Sub

End Class
