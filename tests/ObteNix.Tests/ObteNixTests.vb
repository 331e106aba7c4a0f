Imports System.Drawing
Imports System.IO
Imports DranoTo
Imports Xunit

' The canvas's tests share the process's DMS_DATASOURCE and Windows Forms, and Mono's test host crashed now and
' then when the classes ran side by side: one test at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The design-map canvas over a connected DM client. Needs a display (xvfb-run), the native DMS
''' client stand-in (LD_LIBRARY_PATH=build/native) and MONO_IOMAP=all.
''' </summary>
Public Class ObteNixTests
    Implements IDisposable

    Private ReadOnly m_dataSource As String
    Private ReadOnly m_user As New System.Windows.Forms.Timer With {.Interval = 50}
    ' What the control's message boxes asked; the user answers them Cancel.
    Private m_asked As String = ""

    Public Sub New()
        Dim installDir As String = KNSystem.GetEvsatorPath()
        Directory.CreateDirectory(Path.Combine(installDir, "Linkers"))
        File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), True)
        m_dataSource = Path.Combine(Path.GetTempPath(), "obtenix-ds-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dataSource)
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_dataSource)
        ' The user takes the link type that the picker offers for a new link.
        AddHandler m_user.Tick, Sub()
                                    For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                        If f.GetType().Name = "frmLinkTypePicker" AndAlso f.Visible Then
                                            CType(f.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                            Exit For
                                        End If
                                        ' Mono's message box keeps its text in a field of its own
                                        Dim text As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                        If text IsNot Nothing AndAlso f.Visible Then
                                            m_asked &= CStr(text.GetValue(f))
                                            f.DialogResult = System.Windows.Forms.DialogResult.Cancel
                                            Exit For
                                        End If
                                    Next
                                End Sub
        m_user.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_user.Dispose()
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

    ''' <summary>
    ''' Connects the system to the data source, which holds project Plant (ID 1), as user anna.
    ''' </summary>
    Private Sub ConnectToPlant(ByVal sys As KNSystem)
        Directory.CreateDirectory(Path.Combine(m_dataSource, "Plant"))
        File.WriteAllText(Path.Combine(m_dataSource, "Plant", ".project"), "id=1" & vbLf & "name=Plant" & vbLf)
        Environment.SetEnvironmentVariable("DMS_USER", "anna")
        sys.Repository = New PWUtil.PWRepository(sys)
        sys.CurrentUser = sys.Repository.GetCurrentUser()
        sys.InitializeClient()
    End Sub

    ''' <summary>
    ''' Shows a new design map of project Plant in the graph, on the system, as user anna; returns its block type.
    ''' </summary>
    Private Function ShowNewDesignMap(ByVal graph As Global.ObteNix.ObteNix, ByVal sys As KNSystem) As KNNodeType
        ConnectToPlant(sys)
        Dim project As KNProject = sys.Repository.GetProjectByID("1")
        Dim requirement As New DranoTo.NorteVo.NodeType With {.name = "Requirement", .allowedStatus = ""}
        Dim nodeType As KNNodeType = sys.GetClient().AddNodeType(requirement)
        graph.SetupKNSystem(sys)
        graph.DesignMap = sys.GetClient().AddDesignMap(project.ID, "Pumps", Guid.NewGuid().ToString())
        graph.GraphMode = Global.ObteNix.EnumGraphMode.DesignMode
        graph.Show()
        Return nodeType
    End Function

    <Fact>
    Public Sub ANewBlockPlacedOnADesignMapReadsBack()
        Dim sys As New KNSystem()
        Using graph As New Global.ObteNix.ObteNix()
            Dim block As Global.ObteNix.KNGNode = graph.PlaceBlock(ShowNewDesignMap(graph, sys), False, New PointF(10, 10))
            Assert.NotNull(block)
            Assert.NotNull(sys.GetNodeCache().GetNode(block.KNNode.ID, False, True))
        End Using
    End Sub

    ' A click on a block's expand/collapse button rebuilds the graph and tells whether the rebuild went through.
    <Fact>
    Public Sub TheExpandCollapseRebuildOfAMapWithABlockReportsSuccess()
        Using graph As New Global.ObteNix.ObteNix()
            graph.PlaceBlock(ShowNewDesignMap(graph, New KNSystem()), False, New PointF(10, 10))
            Dim rebuild As Reflection.MethodInfo = GetType(Global.ObteNix.ObteNix).GetMethod("BuildExPandCollapseView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.True(CBool(rebuild.Invoke(graph, Nothing)))
        End Using
    End Sub

    ' The four arrow buttons of the designer pane (082) set these orientations on its graph. The pane itself holds
    ' WPF tabs and cannot be made under Mono.
    <Fact>
    Public Sub TheDesignerPanesFourDirectionsLayAMapOutEachItsOwnWay()
        Using graph As New Global.ObteNix.ObteNix()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, New KNSystem())
            Dim pump As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            pump.Selected = True
            graph.PlaceBlockAndLink(nodeType, False)
            Dim valve As Global.ObteNix.KNGNode = CType(graph.Controls.Find("AddFlow1", True)(0), Lassalle.Flow.AddFlow).Nodes(1)
            Dim layouts As String = ""
            For Each direction In {KNDesignMapView.enumOrientation.Up, KNDesignMapView.enumOrientation.Down, KNDesignMapView.enumOrientation.Left, KNDesignMapView.enumOrientation.Right}
                graph.Orientation = direction
                layouts &= direction.ToString() & " " & Math.Sign(Math.Round(valve.Location.X - pump.Location.X)) & "," & Math.Sign(Math.Round(valve.Location.Y - pump.Location.Y)) & "; "
            Next
            ' turned by 0, 180, 90 and 270 degrees
            Assert.Equal("Up -1,0; Down 1,0; Left 0,-1; Right 0,1; ", layouts)
        End Using
    End Sub

    <Fact>
    Public Sub InManualEditABlockPlacedAndLinkedGoesBesideItsOrigin()
        Using graph As New Global.ObteNix.ObteNix()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, New KNSystem())
            graph.ManualEdit = True
            Dim pump As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(200, 200))
            Dim flow As Lassalle.Flow.AddFlow = CType(graph.Controls.Find("AddFlow1", True)(0), Lassalle.Flow.AddFlow)
            ' laid out horizontally (Up), the new block goes right of its origin, on its row
            pump.Selected = True
            Assert.True(graph.PlaceBlockAndLink(nodeType, False))
            Dim valve As Global.ObteNix.KNGNode = flow.Nodes(1)
            Assert.True(valve.Location.X > pump.Location.X + pump.Size.Width)
            Assert.Equal(pump.Location.Y, valve.Location.Y)
            ' laid out vertically (Left), below it
            graph.Orientation = KNDesignMapView.enumOrientation.Left
            pump.Selected = True
            graph.PlaceBlockAndLink(nodeType, False)
            Dim filter As Global.ObteNix.KNGNode = flow.Nodes(2)
            Assert.True(filter.Location.Y > pump.Location.Y + pump.Size.Height)
            Assert.True(filter.Location.X >= pump.Location.X)
        End Using
    End Sub

    ' The designer pane (082) opens a map for editing in DesignMode and one read-only in ViewOnlyMode.
    <Fact>
    Public Sub AMapOpenedForEditingIsEditableWithItsGridAndAChangeThenATestAsksToSave()
        Using graph As New Global.ObteNix.ObteNix()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, New KNSystem())
            Dim flow As Lassalle.Flow.AddFlow = CType(graph.Controls.Find("AddFlow1", True)(0), Lassalle.Flow.AddFlow)
            Assert.False(graph.IsReadOnly)
            Assert.True(flow.Grid.Draw)
            graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            Assert.True(graph.DesignMapChanged)
            ' the popup's Start test, on the blank canvas
            graph.AllowTest = True
            graph.Selection.SelectNone()
            Dim popup As New System.Windows.Forms.ContextMenuStrip()
            Call New Global.ObteNix.KNGMenuItems(graph).SetupPopupMenu(popup, graph.Selection)
            popup.Items.OfType(Of Global.ObteNix.KNGMenuItem)().First(Function(i) i.Key = Global.ObteNix.EnumMenu.startTestMode).PerformClick()
            Assert.Equal("Save the design map before the test?", m_asked)
            graph.GraphMode = Global.ObteNix.EnumGraphMode.ViewOnlyMode
            Assert.True(graph.IsReadOnly)
            Assert.False(flow.Grid.Draw)
        End Using
    End Sub

    ' A group link stands for the links between the members of two groups: its arrows show their directions.
    <Fact>
    Public Sub AGroupLinksArrowsShowItsLinksDirections()
        Using graph As New Global.ObteNix.ObteNix()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, New KNSystem())
            Dim pump As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            pump.Selected = True
            graph.PlaceBlockAndLink(nodeType, False)
            Dim link As Global.ObteNix.KNGLink = CType(pump.OutLinks(0), Global.ObteNix.KNGLink)
            Dim arrows As String = ""
            For Each directions As String In {"FromTo FromTo", "ToFrom ToFrom", "FromTo ToFrom"}
                Dim group As New KNGroupLink()
                For Each direction As String In directions.Split(" "c)
                    Dim item As New KNGroupLink.KNGroupLinkItem("Pump", "Valve", Nothing, Nothing, Nothing, link.KNLink.LinkType)
                    If direction = "FromTo" Then group.FromToLinks.Add(item) Else group.ToFromLinks.Add(item)
                Next
                link.KNLink.Tag = group
                link.Draw()
                arrows &= link.ArrowOrg.Style.ToString() & "/" & link.ArrowDst.Style.ToString() & "; "
            Next
            Assert.Equal("DoubleTriangle/None; None/DoubleTriangle; DoubleTriangle/DoubleTriangle; ", arrows)
        End Using
    End Sub

    ' A block and its link: the selection on the map, a row of the link's tip, the block's context menu.
    <Fact>
    Public Sub TheLinkTipsRowSelectsItsLinkAndTheBlocksMenuKeepsTheLinkSelected()
        Using graph As New Global.ObteNix.ObteNix()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, New KNSystem())
            Dim pump As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            pump.Selected = True
            graph.PlaceBlockAndLink(nodeType, False)
            Dim link As Global.ObteNix.KNGLink = CType(pump.OutLinks(0), Global.ObteNix.KNGLink)
            graph.Selection.SelectNone()
            Dim hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' the tip that hovering the link shows; its row picked
            GetType(Global.ObteNix.ObteNix).GetMethod("SetListGLink", hidden).Invoke(graph, {link})
            Dim tip As System.Windows.Forms.TreeView = CType(graph.Controls.Find("trvTip", True)(0), System.Windows.Forms.TreeView)
            tip.SelectedNode = tip.Nodes(0)
            Assert.Same(link, graph.Selection.CurrentObject)
            ' the context menu on the block, selected beside the link
            pump.Selected = True
            GetType(Global.ObteNix.KNGSelection).GetMethod("SetSelection", hidden, Nothing, {GetType(Lassalle.Flow.Item), GetType(Boolean), GetType(Boolean)}, Nothing).Invoke(graph.Selection, {pump, False, True})
            Assert.Equal(2, graph.Selection.Items.Count)
        End Using
    End Sub

    ' A group selected, then nothing or a link alone: no group is selected any more.
    <Fact>
    Public Sub AfterAGroupNeitherNoSelectionNorALinkHasAGroup()
        Using graph As New Global.ObteNix.ObteNix()
            Dim sys As New KNSystem()
            Dim nodeType As KNNodeType = ShowNewDesignMap(graph, sys)
            sys.GetNodeTypes().Add(sys.GetClient().AddNodeType(New DranoTo.NorteVo.NodeType With {.name = "BlockGroup", .allowedStatus = "", .feature = 128}), True)
            Dim pump As Global.ObteNix.KNGNode = graph.PlaceBlock(nodeType, False, New PointF(10, 10))
            pump.Selected = True
            graph.PlaceBlockAndLink(nodeType, False)
            Dim link As Global.ObteNix.KNGLink = CType(pump.OutLinks(0), Global.ObteNix.KNGLink)
            graph.Selection.SelectNone()
            Dim group As Global.ObteNix.KNGGroup = CType(GetType(Global.ObteNix.ObteNix).GetMethod("CreateNewGroup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {GetType(String)}, Nothing).Invoke(graph, {"Pumps"}), Global.ObteNix.KNGGroup)
            group.Selected = True
            graph.Selection.SetSelection(group)
            Assert.True(graph.Selection.HaveGroup)
            graph.Selection.SelectNone()
            Assert.False(graph.Selection.HaveGroup)
            group.Selected = True
            graph.Selection.SetSelection(group)
            graph.Selection.SetSelection(link)
            Assert.Same(link, graph.Selection.CurrentObject)
            Assert.False(graph.Selection.HaveGroup)
        End Using
    End Sub

End Class
