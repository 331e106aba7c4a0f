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

End Class
