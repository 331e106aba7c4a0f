Namespace Tool
Partial Class KNToolBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Alternitive", 0)
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Argument", 1)
        Dim ListViewItem3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("CADBlock", 2)
        Dim ListViewItem4 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Component", 4)
        Dim ListViewItem5 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Constraint", 5)
        Dim ListViewItem6 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Issue", 6)
        Dim ListViewItem7 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Knowledge", 7)
        Dim ListViewItem8 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Note", 8)
        Dim ListViewItem9 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Parameter", 9)
        Dim ListViewItem10 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Physics", 10)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KNToolBox))
        Me.ToolBox = New DevComponents.DotNetBar.NavigationPane()
        Me.paneGeneral = New DevComponents.DotNetBar.NavigationPanePanel()
        Me.lstNodeTypes = New System.Windows.Forms.ListView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnGeneral = New DevComponents.DotNetBar.ButtonItem()
        Me.NavigationPanePanel1 = New DevComponents.DotNetBar.NavigationPanePanel()
        Me.lstStatus = New System.Windows.Forms.ListView()
        Me.btnStatus = New DevComponents.DotNetBar.ButtonItem()
        Me.NavigationPanePanel3 = New DevComponents.DotNetBar.NavigationPanePanel()
        Me.lstContainer = New System.Windows.Forms.ListView()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.trvContainer = New System.Windows.Forms.TreeView()
        Me.btnContainer = New DevComponents.DotNetBar.ButtonItem()
        Me.DotNetBarManager1 = New DevComponents.DotNetBar.DotNetBarManager(Me.components)
        Me.barBottomDockSite = New DevComponents.DotNetBar.DockSite()
        Me.barLeftDockSite = New DevComponents.DotNetBar.DockSite()
        Me.barRightDockSite = New DevComponents.DotNetBar.DockSite()
        Me.DockSite4 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite1 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite2 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite3 = New DevComponents.DotNetBar.DockSite()
        Me.barTopDockSite = New DevComponents.DotNetBar.DockSite()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ContextMenuBar1 = New DevComponents.DotNetBar.ContextMenuBar()
        Me.mnuContainer = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuAddContainer = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuAddFolder = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuRename = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuRefresh = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuView = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuPlaceBlock = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuPlaceBlockAndLink = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuPlaceBlockInComponent = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuPlaceBlockAndLinkInComponent = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuMoveTo = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuRemoveFrom = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuCommonPractice = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuPlaceCommonPractice = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuStatus = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuClickStatus = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuCPMFolder = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuRefreshCPMFolder = New DevComponents.DotNetBar.ButtonItem()
        Me.ToolBox.SuspendLayout()
        Me.paneGeneral.SuspendLayout()
        Me.NavigationPanePanel1.SuspendLayout()
        Me.NavigationPanePanel3.SuspendLayout()
        CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolBox
        '
        Me.ToolBox.Controls.Add(Me.NavigationPanePanel3)
        Me.ToolBox.Controls.Add(Me.NavigationPanePanel1)
        Me.ToolBox.Controls.Add(Me.paneGeneral)
        Me.ToolBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolBox.Images = Me.ImageList1
        Me.ToolBox.ItemPaddingBottom = 2
        Me.ToolBox.ItemPaddingTop = 2
        Me.ToolBox.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnGeneral, Me.btnStatus, Me.btnContainer})
        Me.ToolBox.Location = New System.Drawing.Point(0, 0)
        Me.ToolBox.Name = "ToolBox"
        Me.ToolBox.NavigationBarHeight = 67
        Me.ToolBox.Padding = New System.Windows.Forms.Padding(1)
        Me.ToolBox.Size = New System.Drawing.Size(208, 376)
        Me.ToolBox.TabIndex = 0
        '
        '
        '
        Me.ToolBox.TitlePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ToolBox.TitlePanel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolBox.TitlePanel.Location = New System.Drawing.Point(1, 1)
        Me.ToolBox.TitlePanel.Name = "panelEx1"
        Me.ToolBox.TitlePanel.Size = New System.Drawing.Size(206, 24)
        Me.ToolBox.TitlePanel.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ToolBox.TitlePanel.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.ToolBox.TitlePanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.ToolBox.TitlePanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ToolBox.TitlePanel.Style.BorderSide = DevComponents.DotNetBar.eBorderSide.Bottom
        Me.ToolBox.TitlePanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.ToolBox.TitlePanel.Style.GradientAngle = 90
        Me.ToolBox.TitlePanel.Style.MarginLeft = 4
        Me.ToolBox.TitlePanel.TabIndex = 0
        Me.ToolBox.TitlePanel.Text = "Container"
        '
        'paneGeneral
        '
        Me.paneGeneral.Controls.Add(Me.lstNodeTypes)
        Me.paneGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.paneGeneral.Location = New System.Drawing.Point(1, 1)
        Me.paneGeneral.Name = "paneGeneral"
        Me.paneGeneral.Padding = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.paneGeneral.ParentItem = Me.btnGeneral
        Me.paneGeneral.Size = New System.Drawing.Size(206, 374)
        '
        '
        '
        Me.paneGeneral.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.paneGeneral.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.paneGeneral.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        Me.paneGeneral.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
        Me.paneGeneral.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.paneGeneral.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.paneGeneral.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.paneGeneral.Style.GradientAngle = 90
        Me.paneGeneral.TabIndex = 2
        '
        'lstNodeTypes
        '
        Me.lstNodeTypes.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.lstNodeTypes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstNodeTypes.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1, ListViewItem2, ListViewItem3, ListViewItem4, ListViewItem5, ListViewItem6, ListViewItem7, ListViewItem8, ListViewItem9, ListViewItem10})
        Me.lstNodeTypes.LargeImageList = Me.ImageList1
        Me.lstNodeTypes.Location = New System.Drawing.Point(1, 1)
        Me.lstNodeTypes.MultiSelect = False
        Me.lstNodeTypes.Name = "lstNodeTypes"
        Me.lstNodeTypes.Size = New System.Drawing.Size(204, 373)
        Me.lstNodeTypes.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstNodeTypes.TabIndex = 0
        Me.lstNodeTypes.UseCompatibleStateImageBehavior = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Empty
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        Me.ImageList1.Images.SetKeyName(4, "")
        Me.ImageList1.Images.SetKeyName(5, "")
        Me.ImageList1.Images.SetKeyName(6, "")
        Me.ImageList1.Images.SetKeyName(7, "")
        Me.ImageList1.Images.SetKeyName(8, "")
        Me.ImageList1.Images.SetKeyName(9, "")
        Me.ImageList1.Images.SetKeyName(10, "")
        Me.ImageList1.Images.SetKeyName(11, "")
        '
        'btnGeneral
        '
        Me.btnGeneral.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btnGeneral.DisabledImage = CType(resources.GetObject("btnGeneral.DisabledImage"), System.Drawing.Image)
        Me.btnGeneral.Image = CType(resources.GetObject("btnGeneral.Image"), System.Drawing.Image)
        Me.btnGeneral.ImagePaddingHorizontal = 8
        Me.btnGeneral.Name = "btnGeneral"
        Me.btnGeneral.OptionGroup = "navBar"
        Me.btnGeneral.Text = "DesignBlock"
        '
        'NavigationPanePanel1
        '
        Me.NavigationPanePanel1.Controls.Add(Me.lstStatus)
        Me.NavigationPanePanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NavigationPanePanel1.Location = New System.Drawing.Point(1, 1)
        Me.NavigationPanePanel1.Name = "NavigationPanePanel1"
        Me.NavigationPanePanel1.Padding = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.NavigationPanePanel1.ParentItem = Me.btnStatus
        Me.NavigationPanePanel1.Size = New System.Drawing.Size(206, 307)
        '
        '
        '
        Me.NavigationPanePanel1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.NavigationPanePanel1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.NavigationPanePanel1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        Me.NavigationPanePanel1.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
        Me.NavigationPanePanel1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.NavigationPanePanel1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.NavigationPanePanel1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.NavigationPanePanel1.Style.GradientAngle = 90
        Me.NavigationPanePanel1.TabIndex = 3
        '
        'lstStatus
        '
        Me.lstStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.lstStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstStatus.Location = New System.Drawing.Point(1, 1)
        Me.lstStatus.MultiSelect = False
        Me.lstStatus.Name = "lstStatus"
        Me.lstStatus.Size = New System.Drawing.Size(204, 306)
        Me.lstStatus.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstStatus.TabIndex = 0
        Me.lstStatus.UseCompatibleStateImageBehavior = False
        '
        'btnStatus
        '
        Me.btnStatus.DisabledImage = CType(resources.GetObject("btnStatus.DisabledImage"), System.Drawing.Image)
        Me.btnStatus.Image = CType(resources.GetObject("btnStatus.Image"), System.Drawing.Image)
        Me.btnStatus.ImageFixedSize = New System.Drawing.Size(16, 16)
        Me.btnStatus.ImagePaddingHorizontal = 8
        Me.btnStatus.Name = "btnStatus"
        Me.btnStatus.OptionGroup = "navBar"
        Me.btnStatus.Text = "Status"
        '
        'NavigationPanePanel3
        '
        Me.NavigationPanePanel3.Controls.Add(Me.lstContainer)
        Me.NavigationPanePanel3.Controls.Add(Me.Splitter2)
        Me.NavigationPanePanel3.Controls.Add(Me.trvContainer)
        Me.NavigationPanePanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NavigationPanePanel3.Location = New System.Drawing.Point(1, 25)
        Me.NavigationPanePanel3.Name = "NavigationPanePanel3"
        Me.NavigationPanePanel3.Padding = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.NavigationPanePanel3.ParentItem = Me.btnContainer
        Me.NavigationPanePanel3.Size = New System.Drawing.Size(206, 283)
        '
        '
        '
        Me.NavigationPanePanel3.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.NavigationPanePanel3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.NavigationPanePanel3.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        Me.NavigationPanePanel3.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
        Me.NavigationPanePanel3.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.NavigationPanePanel3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.NavigationPanePanel3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.NavigationPanePanel3.Style.GradientAngle = 90
        Me.NavigationPanePanel3.TabIndex = 5
        '
        'lstContainer
        '
        Me.lstContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.lstContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContainer.Location = New System.Drawing.Point(1, 208)
        Me.lstContainer.Name = "lstContainer"
        Me.lstContainer.Size = New System.Drawing.Size(204, 75)
        Me.lstContainer.TabIndex = 2
        Me.lstContainer.UseCompatibleStateImageBehavior = False
        Me.lstContainer.View = System.Windows.Forms.View.SmallIcon
        '
        'Splitter2
        '
        Me.Splitter2.BackColor = System.Drawing.SystemColors.Control
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter2.Location = New System.Drawing.Point(1, 200)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(204, 8)
        Me.Splitter2.TabIndex = 1
        Me.Splitter2.TabStop = False
        '
        'trvContainer
        '
        Me.trvContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.ContextMenuBar1.SetContextMenuEx(Me.trvContainer, Me.mnuContainer)
        Me.trvContainer.Dock = System.Windows.Forms.DockStyle.Top
        Me.trvContainer.Location = New System.Drawing.Point(1, 1)
        Me.trvContainer.Name = "trvContainer"
        Me.trvContainer.Size = New System.Drawing.Size(204, 199)
        Me.trvContainer.TabIndex = 0
        '
        'btnContainer
        '
        Me.btnContainer.Checked = True
        Me.btnContainer.DisabledImage = CType(resources.GetObject("btnContainer.DisabledImage"), System.Drawing.Image)
        Me.btnContainer.Image = CType(resources.GetObject("btnContainer.Image"), System.Drawing.Image)
        Me.btnContainer.ImageFixedSize = New System.Drawing.Size(16, 16)
        Me.btnContainer.ImagePaddingHorizontal = 8
        Me.btnContainer.Name = "btnContainer"
        Me.btnContainer.OptionGroup = "navBar"
        Me.btnContainer.Text = "Container"
        '
        'DotNetBarManager1
        '
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.F1)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlC)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlA)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlV)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlX)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlZ)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Del)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Ins)
        Me.DotNetBarManager1.BottomDockSite = Me.barBottomDockSite
        Me.DotNetBarManager1.DefinitionName = ""
        Me.DotNetBarManager1.LeftDockSite = Me.barLeftDockSite
        Me.DotNetBarManager1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
        Me.DotNetBarManager1.ParentForm = Nothing
        Me.DotNetBarManager1.RightDockSite = Me.barRightDockSite
        Me.DotNetBarManager1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.DotNetBarManager1.ToolbarBottomDockSite = Me.DockSite4
        Me.DotNetBarManager1.ToolbarLeftDockSite = Me.DockSite1
        Me.DotNetBarManager1.ToolbarRightDockSite = Me.DockSite2
        Me.DotNetBarManager1.ToolbarTopDockSite = Me.DockSite3
        Me.DotNetBarManager1.TopDockSite = Me.barTopDockSite
        '
        'barBottomDockSite
        '
        Me.barBottomDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.barBottomDockSite.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barBottomDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.barBottomDockSite.Location = New System.Drawing.Point(0, 376)
        Me.barBottomDockSite.Name = "barBottomDockSite"
        Me.barBottomDockSite.Size = New System.Drawing.Size(208, 0)
        Me.barBottomDockSite.TabIndex = 4
        Me.barBottomDockSite.TabStop = False
        '
        'barLeftDockSite
        '
        Me.barLeftDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.barLeftDockSite.Dock = System.Windows.Forms.DockStyle.Left
        Me.barLeftDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.barLeftDockSite.Location = New System.Drawing.Point(0, 0)
        Me.barLeftDockSite.Name = "barLeftDockSite"
        Me.barLeftDockSite.Size = New System.Drawing.Size(0, 376)
        Me.barLeftDockSite.TabIndex = 1
        Me.barLeftDockSite.TabStop = False
        '
        'barRightDockSite
        '
        Me.barRightDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.barRightDockSite.Dock = System.Windows.Forms.DockStyle.Right
        Me.barRightDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.barRightDockSite.Location = New System.Drawing.Point(208, 0)
        Me.barRightDockSite.Name = "barRightDockSite"
        Me.barRightDockSite.Size = New System.Drawing.Size(0, 376)
        Me.barRightDockSite.TabIndex = 2
        Me.barRightDockSite.TabStop = False
        '
        'DockSite4
        '
        Me.DockSite4.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DockSite4.Location = New System.Drawing.Point(0, 376)
        Me.DockSite4.Name = "DockSite4"
        Me.DockSite4.Size = New System.Drawing.Size(208, 0)
        Me.DockSite4.TabIndex = 8
        Me.DockSite4.TabStop = False
        '
        'DockSite1
        '
        Me.DockSite1.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite1.Dock = System.Windows.Forms.DockStyle.Left
        Me.DockSite1.Location = New System.Drawing.Point(0, 0)
        Me.DockSite1.Name = "DockSite1"
        Me.DockSite1.Size = New System.Drawing.Size(0, 376)
        Me.DockSite1.TabIndex = 5
        Me.DockSite1.TabStop = False
        '
        'DockSite2
        '
        Me.DockSite2.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite2.Dock = System.Windows.Forms.DockStyle.Right
        Me.DockSite2.Location = New System.Drawing.Point(208, 0)
        Me.DockSite2.Name = "DockSite2"
        Me.DockSite2.Size = New System.Drawing.Size(0, 376)
        Me.DockSite2.TabIndex = 6
        Me.DockSite2.TabStop = False
        '
        'DockSite3
        '
        Me.DockSite3.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite3.Dock = System.Windows.Forms.DockStyle.Top
        Me.DockSite3.Location = New System.Drawing.Point(0, 0)
        Me.DockSite3.Name = "DockSite3"
        Me.DockSite3.Size = New System.Drawing.Size(208, 0)
        Me.DockSite3.TabIndex = 7
        Me.DockSite3.TabStop = False
        '
        'barTopDockSite
        '
        Me.barTopDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.barTopDockSite.Dock = System.Windows.Forms.DockStyle.Top
        Me.barTopDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.barTopDockSite.Location = New System.Drawing.Point(0, 0)
        Me.barTopDockSite.Name = "barTopDockSite"
        Me.barTopDockSite.Size = New System.Drawing.Size(208, 0)
        Me.barTopDockSite.TabIndex = 3
        Me.barTopDockSite.TabStop = False
        '
        'ContextMenuBar1
        '
        Me.ContextMenuBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuView, Me.mnuContainer, Me.mnuCommonPractice, Me.mnuStatus, Me.mnuCPMFolder})
        Me.ContextMenuBar1.Location = New System.Drawing.Point(0, 0)
        Me.ContextMenuBar1.Name = "ContextMenuBar1"
        Me.ContextMenuBar1.Size = New System.Drawing.Size(150, 69)
        Me.ContextMenuBar1.Stretch = True
        Me.ContextMenuBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.ContextMenuBar1.TabIndex = 9
        Me.ContextMenuBar1.TabStop = False
        '
        'mnuContainer
        '
        Me.mnuContainer.AutoExpandOnClick = True
        Me.mnuContainer.GlobalName = "mnuContainer"
        Me.mnuContainer.ImagePaddingHorizontal = 8
        Me.mnuContainer.Name = "mnuContainer"
        Me.mnuContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuAddContainer, Me.mnuAddFolder, Me.mnuRename, Me.mnuRefresh})
        Me.mnuContainer.Text = "container"
        Me.mnuContainer.Visible = False
        '
        'mnuAddContainer
        '
        Me.mnuAddContainer.GlobalName = "mnuAddContainer"
        Me.mnuAddContainer.ImagePaddingHorizontal = 8
        Me.mnuAddContainer.Name = "mnuAddContainer"
        Me.mnuAddContainer.Text = "Add Container..."
        '
        'mnuAddFolder
        '
        Me.mnuAddFolder.GlobalName = "mnuAddFolder"
        Me.mnuAddFolder.ImagePaddingHorizontal = 8
        Me.mnuAddFolder.Name = "mnuAddFolder"
        Me.mnuAddFolder.Text = "Add Folder"
        '
        'mnuRename
        '
        Me.mnuRename.BeginGroup = True
        Me.mnuRename.GlobalName = "mnuRename"
        Me.mnuRename.ImagePaddingHorizontal = 8
        Me.mnuRename.Name = "mnuRename"
        Me.mnuRename.Text = "Rename"
        '
        'mnuRefresh
        '
        Me.mnuRefresh.GlobalName = "mnuRefresh"
        Me.mnuRefresh.ImagePaddingHorizontal = 8
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Text = "Refresh"
        '
        'mnuView
        '
        Me.mnuView.AutoExpandOnClick = True
        Me.mnuView.GlobalName = "mnuView"
        Me.mnuView.ImagePaddingHorizontal = 8
        Me.mnuView.Name = "mnuView"
        Me.mnuView.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuPlaceBlock, Me.mnuPlaceBlockAndLink, Me.mnuPlaceBlockInComponent, Me.mnuPlaceBlockAndLinkInComponent, Me.mnuMoveTo, Me.mnuRemoveFrom})
        Me.mnuView.Text = "View"
        Me.mnuView.Visible = False
        '
        'mnuPlaceBlock
        '
        Me.mnuPlaceBlock.GlobalName = "mnuPlaceBlock"
        Me.mnuPlaceBlock.ImagePaddingHorizontal = 8
        Me.mnuPlaceBlock.Name = "mnuPlaceBlock"
        Me.mnuPlaceBlock.Text = "Place"
        '
        'mnuPlaceBlockAndLink
        '
        Me.mnuPlaceBlockAndLink.GlobalName = "mnuPlaceBlockAndLink"
        Me.mnuPlaceBlockAndLink.ImagePaddingHorizontal = 8
        Me.mnuPlaceBlockAndLink.Name = "mnuPlaceBlockAndLink"
        Me.mnuPlaceBlockAndLink.Text = "Link"
        '
        'mnuPlaceBlockInComponent
        '
        Me.mnuPlaceBlockInComponent.GlobalName = "mnuPlaceBlockInComponent"
        Me.mnuPlaceBlockInComponent.ImagePaddingHorizontal = 8
        Me.mnuPlaceBlockInComponent.Name = "mnuPlaceBlockInComponent"
        Me.mnuPlaceBlockInComponent.Text = "Add to Component"
        '
        'mnuPlaceBlockAndLinkInComponent
        '
        Me.mnuPlaceBlockAndLinkInComponent.GlobalName = "mnuPlaceBlockAndLinkInComponent"
        Me.mnuPlaceBlockAndLinkInComponent.ImagePaddingHorizontal = 8
        Me.mnuPlaceBlockAndLinkInComponent.Name = "mnuPlaceBlockAndLinkInComponent"
        Me.mnuPlaceBlockAndLinkInComponent.Text = "Link DesignBlock in Component"
        '
        'mnuMoveTo
        '
        Me.mnuMoveTo.BeginGroup = True
        Me.mnuMoveTo.GlobalName = "mnuMoveTo"
        Me.mnuMoveTo.ImagePaddingHorizontal = 8
        Me.mnuMoveTo.Name = "mnuMoveTo"
        Me.mnuMoveTo.Text = "Move To..."
        '
        'mnuRemoveFrom
        '
        Me.mnuRemoveFrom.GlobalName = "mnuRemoveFrom"
        Me.mnuRemoveFrom.ImagePaddingHorizontal = 8
        Me.mnuRemoveFrom.Name = "mnuRemoveFrom"
        Me.mnuRemoveFrom.Text = "Remove"
        '
        'mnuCommonPractice
        '
        Me.mnuCommonPractice.AutoExpandOnClick = True
        Me.mnuCommonPractice.GlobalName = "mnuCommonPractice"
        Me.mnuCommonPractice.ImagePaddingHorizontal = 8
        Me.mnuCommonPractice.Name = "mnuCommonPractice"
        Me.mnuCommonPractice.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuPlaceCommonPractice})
        Me.mnuCommonPractice.Text = "CPM"
        Me.mnuCommonPractice.Visible = False
        '
        'mnuPlaceCommonPractice
        '
        Me.mnuPlaceCommonPractice.GlobalName = "mnuPlaceCommonPractice"
        Me.mnuPlaceCommonPractice.ImagePaddingHorizontal = 8
        Me.mnuPlaceCommonPractice.Name = "mnuPlaceCommonPractice"
        Me.mnuPlaceCommonPractice.Text = "Place Common Practice"
        '
        'mnuStatus
        '
        Me.mnuStatus.AutoExpandOnClick = True
        Me.mnuStatus.GlobalName = "mnuStatus"
        Me.mnuStatus.ImagePaddingHorizontal = 8
        Me.mnuStatus.Name = "mnuStatus"
        Me.mnuStatus.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuClickStatus})
        Me.mnuStatus.Text = "Status"
        Me.mnuStatus.Visible = False
        '
        'mnuClickStatus
        '
        Me.mnuClickStatus.GlobalName = "mnuClickStatus"
        Me.mnuClickStatus.ImagePaddingHorizontal = 8
        Me.mnuClickStatus.Name = "mnuClickStatus"
        Me.mnuClickStatus.Text = "Click a block on a design map to put this status on"
        '
        'mnuCPMFolder
        '
        Me.mnuCPMFolder.AutoExpandOnClick = True
        Me.mnuCPMFolder.GlobalName = "mnuCPMFolder"
        Me.mnuCPMFolder.ImagePaddingHorizontal = 8
        Me.mnuCPMFolder.Name = "mnuCPMFolder"
        Me.mnuCPMFolder.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuRefreshCPMFolder})
        Me.mnuCPMFolder.Text = "CPMFolder"
        Me.mnuCPMFolder.Visible = False
        '
        'mnuRefreshCPMFolder
        '
        Me.mnuRefreshCPMFolder.GlobalName = "mnuRefreshCPMFolder"
        Me.mnuRefreshCPMFolder.ImagePaddingHorizontal = 8
        Me.mnuRefreshCPMFolder.Name = "mnuRefreshCPMFolder"
        Me.mnuRefreshCPMFolder.Text = "Refresh"
        '
        'KNToolBox
        '
        Me.Controls.Add(Me.ContextMenuBar1)
        Me.Controls.Add(Me.ToolBox)
        Me.Controls.Add(Me.barLeftDockSite)
        Me.Controls.Add(Me.barRightDockSite)
        Me.Controls.Add(Me.barTopDockSite)
        Me.Controls.Add(Me.barBottomDockSite)
        Me.Controls.Add(Me.DockSite1)
        Me.Controls.Add(Me.DockSite2)
        Me.Controls.Add(Me.DockSite3)
        Me.Controls.Add(Me.DockSite4)
        Me.Name = "KNToolBox"
        Me.Size = New System.Drawing.Size(208, 376)
        Me.ToolBox.ResumeLayout(False)
        Me.paneGeneral.ResumeLayout(False)
        Me.NavigationPanePanel1.ResumeLayout(False)
        Me.NavigationPanePanel3.ResumeLayout(False)
        CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ToolBox As DevComponents.DotNetBar.NavigationPane
    Friend WithEvents btnGeneral As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents paneGeneral As DevComponents.DotNetBar.NavigationPanePanel
    Friend WithEvents lstNodeTypes As System.Windows.Forms.ListView
    Friend WithEvents btnStatus As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents NavigationPanePanel1 As DevComponents.DotNetBar.NavigationPanePanel
    Friend WithEvents lstStatus As System.Windows.Forms.ListView
    Friend WithEvents btnContainer As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents NavigationPanePanel3 As DevComponents.DotNetBar.NavigationPanePanel
    Friend WithEvents trvContainer As System.Windows.Forms.TreeView
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents lstContainer As System.Windows.Forms.ListView
    Friend WithEvents DotNetBarManager1 As DevComponents.DotNetBar.DotNetBarManager
    Friend WithEvents barLeftDockSite As DevComponents.DotNetBar.DockSite
    Friend WithEvents barRightDockSite As DevComponents.DotNetBar.DockSite
    Friend WithEvents barTopDockSite As DevComponents.DotNetBar.DockSite
    Friend WithEvents barBottomDockSite As DevComponents.DotNetBar.DockSite
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents DockSite4 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite1 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite2 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite3 As DevComponents.DotNetBar.DockSite
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar
    Friend WithEvents mnuView As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuPlaceBlock As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuPlaceBlockAndLink As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuPlaceBlockInComponent As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuPlaceBlockAndLinkInComponent As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuMoveTo As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuRemoveFrom As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuContainer As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuAddContainer As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuAddFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuRename As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuRefresh As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuCommonPractice As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuPlaceCommonPractice As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuStatus As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuClickStatus As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuCPMFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuRefreshCPMFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
End Namespace
