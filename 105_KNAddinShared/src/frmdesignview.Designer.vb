Imports System.Windows.Forms

Partial Class frmDesignView
#Region "Windows Form Designer generated code "
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If

		If m_addinDoc IsNot Nothing Then
			m_addinDoc.CloseEIMViewer(True)
		End If

		MyBase.Dispose(disposing)
	End Sub
	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDesignView))
		Me.ImageList3 = New System.Windows.Forms.ImageList(Me.components)
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.cmdClose = New System.Windows.Forms.Button
		Me.PanelRequirement = New DevComponents.DotNetBar.PanelEx
		Me.lstRequirement = New System.Windows.Forms.ListView
		Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
		Me.mnuRequirementRename = New System.Windows.Forms.ContextMenu
		Me.mnuRename = New System.Windows.Forms.MenuItem
		Me.Label1 = New System.Windows.Forms.Label
		Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
		Me.ContextMenuBar1 = New DevComponents.DotNetBar.ContextMenuBar
		Me.mnuRequirement = New DevComponents.DotNetBar.ButtonItem
		Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem
		Me.DotNetBarManager1 = New DevComponents.DotNetBar.DotNetBarManager(Me.components)
		Me.barBottomDockSite = New DevComponents.DotNetBar.DockSite
		Me.barLeftDockSite = New DevComponents.DotNetBar.DockSite
		Me.barRightDockSite = New DevComponents.DotNetBar.DockSite
		Me.Bar2 = New DevComponents.DotNetBar.Bar
		Me.PanelDockContainer1 = New DevComponents.DotNetBar.PanelDockContainer
		Me.PanelDockContainer2 = New DevComponents.DotNetBar.PanelDockContainer
		Me.DockContainerItem2 = New DevComponents.DotNetBar.DockContainerItem
		Me.DockContainerItem3 = New DevComponents.DotNetBar.DockContainerItem
		Me.DockSite4 = New DevComponents.DotNetBar.DockSite
		Me.DockSite1 = New DevComponents.DotNetBar.DockSite
		Me.DockSite2 = New DevComponents.DotNetBar.DockSite
		Me.DockSite3 = New DevComponents.DotNetBar.DockSite
		Me.bar1 = New DevComponents.DotNetBar.Bar
		Me.btnZoomIn = New DevComponents.DotNetBar.ButtonItem
		Me.btnZoomOut = New DevComponents.DotNetBar.ButtonItem
		Me.btnFitInWindow = New DevComponents.DotNetBar.ButtonItem
		Me.btnActualSize = New DevComponents.DotNetBar.ButtonItem
		Me.btnBirdView = New DevComponents.DotNetBar.ButtonItem
		Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem
		Me.btnLeft = New DevComponents.DotNetBar.ButtonItem
		Me.btnRight = New DevComponents.DotNetBar.ButtonItem
		Me.btnUp = New DevComponents.DotNetBar.ButtonItem
		Me.btnDown = New DevComponents.DotNetBar.ButtonItem
		Me.btnRefresh = New DevComponents.DotNetBar.ButtonItem
		Me.barTopDockSite = New DevComponents.DotNetBar.DockSite
		Me.ExpandableSplitter1 = New DevComponents.DotNetBar.ExpandableSplitter
		Me.DockContainerItem1 = New DevComponents.DotNetBar.DockContainerItem
		Me.dockContainerItem4 = New DevComponents.DotNetBar.DockContainerItem
		Me.PanelRequirement.SuspendLayout()
		Me.PanelEx1.SuspendLayout()
		CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.barRightDockSite.SuspendLayout()
		CType(Me.Bar2, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Bar2.SuspendLayout()
		Me.DockSite3.SuspendLayout()
		CType(Me.bar1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'ImageList3
		'
		Me.ImageList3.ImageStream = CType(resources.GetObject("ImageList3.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.ImageList3.TransparentColor = System.Drawing.Color.Magenta
		Me.ImageList3.Images.SetKeyName(0, "")
		Me.ImageList3.Images.SetKeyName(1, "")
		Me.ImageList3.Images.SetKeyName(2, "")
		Me.ImageList3.Images.SetKeyName(3, "")
		Me.ImageList3.Images.SetKeyName(4, "")
		Me.ImageList3.Images.SetKeyName(5, "")
		Me.ImageList3.Images.SetKeyName(6, "")
		Me.ImageList3.Images.SetKeyName(7, "")
		Me.ImageList3.Images.SetKeyName(8, "")
		Me.ImageList3.Images.SetKeyName(9, "")
		Me.ImageList3.Images.SetKeyName(10, "")
		'
		'cmdClose
		'
		Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
		Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdClose.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdClose.Location = New System.Drawing.Point(576, 656)
		Me.cmdClose.Name = "cmdClose"
		Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdClose.Size = New System.Drawing.Size(71, 30)
		Me.cmdClose.TabIndex = 15
		Me.cmdClose.Text = "Close"
		Me.cmdClose.UseVisualStyleBackColor = False
		Me.cmdClose.Visible = False
		'
		'PanelRequirement
		'
		Me.PanelRequirement.Controls.Add(Me.lstRequirement)
		Me.PanelRequirement.Controls.Add(Me.Label1)
		Me.PanelRequirement.Dock = System.Windows.Forms.DockStyle.Left
		Me.PanelRequirement.Location = New System.Drawing.Point(0, 25)
		Me.PanelRequirement.Name = "PanelRequirement"
		Me.PanelRequirement.Padding = New System.Windows.Forms.Padding(4)
		Me.PanelRequirement.Size = New System.Drawing.Size(136, 573)
		'
		'
		'
		Me.PanelRequirement.Style.Alignment = System.Drawing.StringAlignment.Center
		Me.PanelRequirement.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.PanelRequirement.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
		Me.PanelRequirement.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
		Me.PanelRequirement.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
		Me.PanelRequirement.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.PanelRequirement.Style.GradientAngle = 90
		Me.PanelRequirement.TabIndex = 26
		'
		'lstRequirement
		'
		Me.lstRequirement.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
		Me.lstRequirement.ContextMenu = Me.mnuRequirementRename
		Me.lstRequirement.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lstRequirement.FullRowSelect = True
		Me.lstRequirement.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
		Me.lstRequirement.HideSelection = False
		Me.lstRequirement.LabelWrap = False
		Me.lstRequirement.Location = New System.Drawing.Point(4, 18)
		Me.lstRequirement.MultiSelect = False
		Me.lstRequirement.Name = "lstRequirement"
		Me.lstRequirement.Size = New System.Drawing.Size(128, 551)
		Me.lstRequirement.TabIndex = 33
		Me.lstRequirement.UseCompatibleStateImageBehavior = False
		Me.lstRequirement.View = System.Windows.Forms.View.Details
		'
		'ColumnHeader1
		'
		Me.ColumnHeader1.Text = "Requirement"
		Me.ColumnHeader1.Width = 260
		'
		'mnuRequirementRename
		'
		Me.mnuRequirementRename.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuRename})
		'
		'mnuRename
		'
		Me.mnuRename.Index = 0
		Me.mnuRename.Text = "Rename"
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.BackColor = System.Drawing.Color.Transparent
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
		Me.Label1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(4, 4)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(42, 14)
		Me.Label1.TabIndex = 27
		Me.Label1.Text = "Blocks:"
		'
		'PanelEx1
		'
		Me.PanelEx1.Controls.Add(Me.ContextMenuBar1)
		Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.PanelEx1.Location = New System.Drawing.Point(136, 25)
		Me.PanelEx1.Name = "PanelEx1"
		Me.PanelEx1.Size = New System.Drawing.Size(438, 573)
		'
		'
		'
		Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
		Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
		Me.PanelEx1.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
		Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
		Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.PanelEx1.Style.GradientAngle = 90
		Me.PanelEx1.TabIndex = 30
		Me.PanelEx1.Text = "PanelEx1"
		'
		'ContextMenuBar1
		'
		Me.ContextMenuBar1.DockSide = DevComponents.DotNetBar.eDockSide.Document
		Me.ContextMenuBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuRequirement})
		Me.ContextMenuBar1.Location = New System.Drawing.Point(39, 48)
		Me.ContextMenuBar1.Name = "ContextMenuBar1"
		Me.ContextMenuBar1.Size = New System.Drawing.Size(150, 25)
		Me.ContextMenuBar1.Stretch = True
		Me.ContextMenuBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
		Me.ContextMenuBar1.TabIndex = 40
		Me.ContextMenuBar1.TabStop = False
		'
		'mnuRequirement
		'
		Me.mnuRequirement.AutoExpandOnClick = True
		Me.mnuRequirement.GlobalName = "mnuRequirement"
		Me.mnuRequirement.ImagePaddingHorizontal = 8
		Me.mnuRequirement.Name = "mnuRequirement"
		Me.mnuRequirement.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem1})
		Me.mnuRequirement.Text = "Requirement"
		Me.mnuRequirement.Visible = False
		'
		'ButtonItem1
		'
		Me.ButtonItem1.GlobalName = "mnuRequirementRename"
		Me.ButtonItem1.ImagePaddingHorizontal = 8
		Me.ButtonItem1.Name = "ButtonItem1"
		Me.ButtonItem1.Text = "Rename"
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
		Me.DotNetBarManager1.Images = Me.ImageList3
		Me.DotNetBarManager1.LeftDockSite = Me.barLeftDockSite
		Me.DotNetBarManager1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
		Me.DotNetBarManager1.ParentForm = Me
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
		Me.barBottomDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer
		Me.barBottomDockSite.Location = New System.Drawing.Point(0, 598)
		Me.barBottomDockSite.Name = "barBottomDockSite"
		Me.barBottomDockSite.Size = New System.Drawing.Size(848, 0)
		Me.barBottomDockSite.TabIndex = 34
		Me.barBottomDockSite.TabStop = False
		'
		'barLeftDockSite
		'
		Me.barLeftDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.barLeftDockSite.Dock = System.Windows.Forms.DockStyle.Left
		Me.barLeftDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer
		Me.barLeftDockSite.Location = New System.Drawing.Point(0, 25)
		Me.barLeftDockSite.Name = "barLeftDockSite"
		Me.barLeftDockSite.Size = New System.Drawing.Size(0, 573)
		Me.barLeftDockSite.TabIndex = 31
		Me.barLeftDockSite.TabStop = False
		'
		'barRightDockSite
		'
		Me.barRightDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.barRightDockSite.Controls.Add(Me.Bar2)
		Me.barRightDockSite.Dock = System.Windows.Forms.DockStyle.Right
		Me.barRightDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer(New DevComponents.DotNetBar.DocumentBaseContainer() {New DevComponents.DotNetBar.DocumentBarContainer(Me.Bar2, 271, 573)}, DevComponents.DotNetBar.eOrientation.Horizontal)
		Me.barRightDockSite.Location = New System.Drawing.Point(574, 25)
		Me.barRightDockSite.Name = "barRightDockSite"
		Me.barRightDockSite.Size = New System.Drawing.Size(274, 573)
		Me.barRightDockSite.TabIndex = 32
		Me.barRightDockSite.TabStop = False
		'
		'Bar2
		'
		Me.Bar2.AccessibleDescription = "DotNetBar Bar (Bar2)"
		Me.Bar2.AccessibleName = "DotNetBar Bar"
		Me.Bar2.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
		Me.Bar2.AutoSyncBarCaption = True
		Me.Bar2.CloseSingleTab = True
		Me.Bar2.Controls.Add(Me.PanelDockContainer1)
		Me.Bar2.Controls.Add(Me.PanelDockContainer2)
		Me.Bar2.DockTabAlignment = DevComponents.DotNetBar.eTabStripAlignment.Top
		Me.Bar2.GrabHandleStyle = DevComponents.DotNetBar.eGrabHandleStyle.Caption
		Me.Bar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.DockContainerItem2, Me.DockContainerItem3})
		Me.Bar2.LayoutType = DevComponents.DotNetBar.eLayoutType.DockContainer
		Me.Bar2.Location = New System.Drawing.Point(3, 0)
		Me.Bar2.Name = "Bar2"
		Me.Bar2.SelectedDockTab = 0
		Me.Bar2.Size = New System.Drawing.Size(271, 573)
		Me.Bar2.Stretch = True
		Me.Bar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
		Me.Bar2.TabIndex = 0
		Me.Bar2.TabStop = False
		Me.Bar2.Text = "Properties"
		'
		'PanelDockContainer1
		'
		Me.PanelDockContainer1.Location = New System.Drawing.Point(3, 48)
		Me.PanelDockContainer1.Name = "PanelDockContainer1"
		Me.PanelDockContainer1.Size = New System.Drawing.Size(265, 522)
		'
		'
		'
		Me.PanelDockContainer1.Style.Alignment = System.Drawing.StringAlignment.Center
		Me.PanelDockContainer1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.PanelDockContainer1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
		Me.PanelDockContainer1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
		Me.PanelDockContainer1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.PanelDockContainer1.Style.GradientAngle = 90
		Me.PanelDockContainer1.TabIndex = 0
		'
		'PanelDockContainer2
		'
		Me.PanelDockContainer2.Location = New System.Drawing.Point(3, 48)
		Me.PanelDockContainer2.Name = "PanelDockContainer2"
		Me.PanelDockContainer2.Size = New System.Drawing.Size(265, 522)
		'
		'
		'
		Me.PanelDockContainer2.Style.Alignment = System.Drawing.StringAlignment.Center
		Me.PanelDockContainer2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.PanelDockContainer2.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
		Me.PanelDockContainer2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
		Me.PanelDockContainer2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.PanelDockContainer2.Style.GradientAngle = 90
		Me.PanelDockContainer2.TabIndex = 2
		'
		'DockContainerItem2
		'
		Me.DockContainerItem2.Control = Me.PanelDockContainer1
		Me.DockContainerItem2.Name = "DockContainerItem2"
		Me.DockContainerItem2.Text = "Properties"
		'
		'DockContainerItem3
		'
		Me.DockContainerItem3.Control = Me.PanelDockContainer2
		Me.DockContainerItem3.Name = "DockContainerItem3"
		Me.DockContainerItem3.Text = "Block Filter"
		'
		'DockSite4
		'
		Me.DockSite4.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite4.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.DockSite4.Location = New System.Drawing.Point(0, 598)
		Me.DockSite4.Name = "DockSite4"
		Me.DockSite4.Size = New System.Drawing.Size(848, 0)
		Me.DockSite4.TabIndex = 39
		Me.DockSite4.TabStop = False
		'
		'DockSite1
		'
		Me.DockSite1.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite1.Dock = System.Windows.Forms.DockStyle.Left
		Me.DockSite1.Location = New System.Drawing.Point(0, 25)
		Me.DockSite1.Name = "DockSite1"
		Me.DockSite1.Size = New System.Drawing.Size(0, 573)
		Me.DockSite1.TabIndex = 36
		Me.DockSite1.TabStop = False
		'
		'DockSite2
		'
		Me.DockSite2.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite2.Dock = System.Windows.Forms.DockStyle.Right
		Me.DockSite2.Location = New System.Drawing.Point(848, 25)
		Me.DockSite2.Name = "DockSite2"
		Me.DockSite2.Size = New System.Drawing.Size(0, 573)
		Me.DockSite2.TabIndex = 37
		Me.DockSite2.TabStop = False
		'
		'DockSite3
		'
		Me.DockSite3.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite3.Controls.Add(Me.bar1)
		Me.DockSite3.Dock = System.Windows.Forms.DockStyle.Top
		Me.DockSite3.Location = New System.Drawing.Point(0, 0)
		Me.DockSite3.Name = "DockSite3"
		Me.DockSite3.Size = New System.Drawing.Size(848, 25)
		Me.DockSite3.TabIndex = 38
		Me.DockSite3.TabStop = False
		'
		'bar1
		'
		Me.bar1.AccessibleDescription = "My Bar (bar1)"
		Me.bar1.AccessibleName = "My Bar"
		Me.bar1.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
		Me.bar1.DockSide = DevComponents.DotNetBar.eDockSide.Top
		Me.bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnZoomIn, Me.btnZoomOut, Me.btnFitInWindow, Me.btnActualSize, Me.btnBirdView, Me.LabelItem1, Me.btnLeft, Me.btnRight, Me.btnUp, Me.btnDown, Me.btnRefresh})
		Me.bar1.Location = New System.Drawing.Point(0, 0)
		Me.bar1.Name = "bar1"
		Me.bar1.Size = New System.Drawing.Size(254, 25)
		Me.bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
		Me.bar1.TabIndex = 0
		Me.bar1.TabStop = False
		Me.bar1.Text = "My Bar"
		'
		'btnZoomIn
		'
		Me.btnZoomIn.GlobalName = "btnZoomIn"
		Me.btnZoomIn.ImageIndex = 4
		Me.btnZoomIn.ImagePaddingHorizontal = 8
		Me.btnZoomIn.Name = "btnZoomIn"
		Me.btnZoomIn.Text = "ZoomIn"
		Me.btnZoomIn.Tooltip = "Zoom In"
		'
		'btnZoomOut
		'
		Me.btnZoomOut.GlobalName = "btnZoomOut"
		Me.btnZoomOut.ImageIndex = 5
		Me.btnZoomOut.ImagePaddingHorizontal = 8
		Me.btnZoomOut.Name = "btnZoomOut"
		Me.btnZoomOut.Text = "ZoomOut"
		Me.btnZoomOut.Tooltip = "Zoom Out"
		'
		'btnFitInWindow
		'
		Me.btnFitInWindow.GlobalName = "btnFitInWindow"
		Me.btnFitInWindow.ImageIndex = 8
		Me.btnFitInWindow.ImagePaddingHorizontal = 8
		Me.btnFitInWindow.Name = "btnFitInWindow"
		Me.btnFitInWindow.Text = "FitInWindow"
		Me.btnFitInWindow.Tooltip = "Fit in Window"
		'
		'btnActualSize
		'
		Me.btnActualSize.GlobalName = "btnActualSize"
		Me.btnActualSize.ImageIndex = 6
		Me.btnActualSize.ImagePaddingHorizontal = 8
		Me.btnActualSize.Name = "btnActualSize"
		Me.btnActualSize.Text = "ActualSize"
		Me.btnActualSize.Tooltip = "Actual Size"
		'
		'btnBirdView
		'
		Me.btnBirdView.GlobalName = "btnBirdView"
		Me.btnBirdView.ImageIndex = 10
		Me.btnBirdView.ImagePaddingHorizontal = 8
		Me.btnBirdView.Name = "btnBirdView"
		Me.btnBirdView.Text = "Bird View"
		Me.btnBirdView.Tooltip = "Bird View"
		'
		'LabelItem1
		'
		Me.LabelItem1.BorderType = DevComponents.DotNetBar.eBorderType.SingleLine
		Me.LabelItem1.DividerStyle = True
		Me.LabelItem1.GlobalName = "LabelItem1"
		Me.LabelItem1.Name = "LabelItem1"
		Me.LabelItem1.SingleLineColor = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(97, Byte), Integer), CType(CType(156, Byte), Integer))
		Me.LabelItem1.Visible = False
		'
		'btnLeft
		'
		Me.btnLeft.BeginGroup = True
		Me.btnLeft.GlobalName = "btnLeft"
		Me.btnLeft.ImageIndex = 0
		Me.btnLeft.ImagePaddingHorizontal = 8
		Me.btnLeft.Name = "btnLeft"
		Me.btnLeft.Text = "Left"
		Me.btnLeft.Tooltip = "Display Root at Left"
		'
		'btnRight
		'
		Me.btnRight.GlobalName = "btnRight"
		Me.btnRight.ImageIndex = 1
		Me.btnRight.ImagePaddingHorizontal = 8
		Me.btnRight.Name = "btnRight"
		Me.btnRight.Text = "Right"
		Me.btnRight.Tooltip = "Display Root at Right"
		'
		'btnUp
		'
		Me.btnUp.GlobalName = "btnUp"
		Me.btnUp.ImageIndex = 3
		Me.btnUp.ImagePaddingHorizontal = 8
		Me.btnUp.Name = "btnUp"
		Me.btnUp.Text = "Up"
		Me.btnUp.Tooltip = "Display Root at Top"
		'
		'btnDown
		'
		Me.btnDown.GlobalName = "btnDown"
		Me.btnDown.ImageIndex = 2
		Me.btnDown.ImagePaddingHorizontal = 8
		Me.btnDown.Name = "btnDown"
		Me.btnDown.Text = "Down"
		Me.btnDown.Tooltip = "Display Root at Bottom"
		'
		'btnRefresh
		'
		Me.btnRefresh.BeginGroup = True
		Me.btnRefresh.GlobalName = "btnRefresh"
		Me.btnRefresh.ImageIndex = 7
		Me.btnRefresh.ImagePaddingHorizontal = 8
		Me.btnRefresh.Name = "btnRefresh"
		Me.btnRefresh.Text = "Refresh"
		Me.btnRefresh.Tooltip = "Refresh"
		'
		'barTopDockSite
		'
		Me.barTopDockSite.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.barTopDockSite.Dock = System.Windows.Forms.DockStyle.Top
		Me.barTopDockSite.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer
		Me.barTopDockSite.Location = New System.Drawing.Point(0, 25)
		Me.barTopDockSite.Name = "barTopDockSite"
		Me.barTopDockSite.Size = New System.Drawing.Size(848, 0)
		Me.barTopDockSite.TabIndex = 33
		Me.barTopDockSite.TabStop = False
		'
		'ExpandableSplitter1
		'
		Me.ExpandableSplitter1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(150, Byte), Integer))
		Me.ExpandableSplitter1.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
		Me.ExpandableSplitter1.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
		Me.ExpandableSplitter1.ExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(150, Byte), Integer))
		Me.ExpandableSplitter1.ExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
		Me.ExpandableSplitter1.ExpandLineColor = System.Drawing.SystemColors.ControlText
		Me.ExpandableSplitter1.ExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.ExpandableSplitter1.GripDarkColor = System.Drawing.SystemColors.ControlText
		Me.ExpandableSplitter1.GripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.ExpandableSplitter1.GripLightColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
		Me.ExpandableSplitter1.GripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.ExpandableSplitter1.HotBackColor = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(75, Byte), Integer))
		Me.ExpandableSplitter1.HotBackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(139, Byte), Integer))
		Me.ExpandableSplitter1.HotBackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground2
		Me.ExpandableSplitter1.HotBackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
		Me.ExpandableSplitter1.HotExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(150, Byte), Integer))
		Me.ExpandableSplitter1.HotExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
		Me.ExpandableSplitter1.HotExpandLineColor = System.Drawing.SystemColors.ControlText
		Me.ExpandableSplitter1.HotExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
		Me.ExpandableSplitter1.HotGripDarkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(150, Byte), Integer))
		Me.ExpandableSplitter1.HotGripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
		Me.ExpandableSplitter1.HotGripLightColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
		Me.ExpandableSplitter1.HotGripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
		Me.ExpandableSplitter1.Location = New System.Drawing.Point(136, 25)
		Me.ExpandableSplitter1.Name = "ExpandableSplitter1"
		Me.ExpandableSplitter1.Size = New System.Drawing.Size(8, 573)
		Me.ExpandableSplitter1.TabIndex = 35
		Me.ExpandableSplitter1.TabStop = False
		'
		'DockContainerItem1
		'
		Me.DockContainerItem1.Name = "DockContainerItem1"
		Me.DockContainerItem1.Text = "DockContainerItem1"
		'
		'dockContainerItem4
		'
		Me.dockContainerItem4.Name = "dockContainerItem4"
		Me.dockContainerItem4.Text = "Block Filter"
		'
		'frmDesignView
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(848, 598)
		Me.Controls.Add(Me.ExpandableSplitter1)
		Me.Controls.Add(Me.PanelEx1)
		Me.Controls.Add(Me.PanelRequirement)
		Me.Controls.Add(Me.cmdClose)
		Me.Controls.Add(Me.barLeftDockSite)
		Me.Controls.Add(Me.barRightDockSite)
		Me.Controls.Add(Me.barTopDockSite)
		Me.Controls.Add(Me.barBottomDockSite)
		Me.Controls.Add(Me.DockSite1)
		Me.Controls.Add(Me.DockSite2)
		Me.Controls.Add(Me.DockSite3)
		Me.Controls.Add(Me.DockSite4)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "frmDesignView"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Bentley Dependency Service Navigator"
		Me.PanelRequirement.ResumeLayout(False)
		Me.PanelRequirement.PerformLayout()
		Me.PanelEx1.ResumeLayout(False)
		CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.barRightDockSite.ResumeLayout(False)
		CType(Me.Bar2, System.ComponentModel.ISupportInitialize).EndInit()
		Me.Bar2.ResumeLayout(False)
		Me.DockSite3.ResumeLayout(False)
		CType(Me.bar1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents ImageList3 As System.Windows.Forms.ImageList
	Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Friend WithEvents PanelRequirement As DevComponents.DotNetBar.PanelEx
	Public WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
	Friend WithEvents ObteNix1 As ObteNix.ObteNix
	Friend WithEvents DotNetBarManager1 As DevComponents.DotNetBar.DotNetBarManager
	Friend WithEvents barLeftDockSite As DevComponents.DotNetBar.DockSite
	Friend WithEvents barRightDockSite As DevComponents.DotNetBar.DockSite
	Friend WithEvents barTopDockSite As DevComponents.DotNetBar.DockSite
	Friend WithEvents barBottomDockSite As DevComponents.DotNetBar.DockSite
	Friend WithEvents ExpandableSplitter1 As DevComponents.DotNetBar.ExpandableSplitter
	Friend WithEvents lstRequirement As System.Windows.Forms.ListView
	Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
	Friend WithEvents mnuRename As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRequirementRename As System.Windows.Forms.ContextMenu
	Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar
	Friend WithEvents mnuRequirement As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem1 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents DockSite1 As DevComponents.DotNetBar.DockSite
	Friend WithEvents DockSite2 As DevComponents.DotNetBar.DockSite
	Friend WithEvents DockSite3 As DevComponents.DotNetBar.DockSite
	Friend WithEvents bar1 As DevComponents.DotNetBar.Bar
	Friend WithEvents btnZoomIn As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnZoomOut As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnBirdView As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnFitInWindow As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnActualSize As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
	Friend WithEvents btnLeft As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnRight As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnUp As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnDown As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnRefresh As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents Bar2 As DevComponents.DotNetBar.Bar
	Friend WithEvents DockContainerItem1 As DevComponents.DotNetBar.DockContainerItem
	Private WithEvents dockContainerItem4 As DevComponents.DotNetBar.DockContainerItem
	Friend WithEvents PanelDockContainer2 As DevComponents.DotNetBar.PanelDockContainer
	Private WithEvents blockFilter1 As DmWpfControls.BlockFilterTabControl
	Friend WithEvents PanelDockContainer1 As DevComponents.DotNetBar.PanelDockContainer
	Friend WithEvents KnNodePropertyPage1 As DmWpfControls.PropertyTabControl
	Friend WithEvents DockContainerItem2 As DevComponents.DotNetBar.DockContainerItem
	Friend WithEvents DockContainerItem3 As DevComponents.DotNetBar.DockContainerItem
	Friend WithEvents DockSite4 As DevComponents.DotNetBar.DockSite
    Private WithEvents PropertyPanelHost As System.Windows.Forms.Integration.ElementHost
    Private WithEvents BlockFilterPanelHost As System.Windows.Forms.Integration.ElementHost
#End Region
End Class
