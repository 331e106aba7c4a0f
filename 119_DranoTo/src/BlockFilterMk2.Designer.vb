Partial Class BlockFilterMk2
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BlockFilterMk2))
        Me.ExplorerBarMain = New DevComponents.DotNetBar.ExplorerBar()
        Me.DepthFilter_NumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.BlockFilter_TabControl = New DevComponents.DotNetBar.TabControl()
        Me.BlockFilter_BlocksTabControlPanel = New DevComponents.DotNetBar.TabControlPanel()
        Me.BlockFilter_Blocks_Panel = New System.Windows.Forms.Panel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.BlockFilter_Blocks_ShowAllButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Blocks_HideAllButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Blocks_InvertVisibleButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.BlockFilter_Blocks_ShowHighlightedButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Blocks_HideHighlightedButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.BlockFilter_Blocks_AdvSearchButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_BlocksTabItem = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.BlockFilter_AssociatedTabControlPanel = New DevComponents.DotNetBar.TabControlPanel()
        Me.BlockFilter_Associated_ListView = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.BlockFilter_Associated_Panel = New System.Windows.Forms.Panel()
        Me.BlockFilter_Associated_DepthApplyButton = New DevComponents.DotNetBar.ButtonX()
        Me.BlockFilter_Associated_DepthLabel = New System.Windows.Forms.Label()
        Me.BlockFilter_Associated_SelectAllCheckBox = New System.Windows.Forms.CheckBox()
        Me.BlockFilter_Associated_DepthUpDownControl = New System.Windows.Forms.NumericUpDown()
        Me.BlockFilter_AssociatedTabItem = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.BlockFilter_CircularTabControlPanel = New DevComponents.DotNetBar.TabControlPanel()
        Me.BlockFilter_Circular_Panel = New System.Windows.Forms.Panel()
        Me.ToolStrip3 = New System.Windows.Forms.ToolStrip()
        Me.BlockFilter_Circle_ShowAllButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Circle_HideAllButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Circle_ShowHighlightedButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_Circle_HideHighlightedButton = New System.Windows.Forms.ToolStripButton()
        Me.BlockFilter_CircularTabItem = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.ExplorerBarGroupItemFileNameFilter = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.NameFilter_ButtonsContainer = New DevComponents.DotNetBar.ItemContainer()
        Me.NameFilter_HideButton = New DevComponents.DotNetBar.ButtonItem()
        Me.NameFilter_ShowButton = New DevComponents.DotNetBar.ButtonItem()
        Me.NameFilter_HideAllButton = New DevComponents.DotNetBar.ButtonItem()
        Me.NameFilter_ShowAllButton = New DevComponents.DotNetBar.ButtonItem()
        Me.ExplorerBarGroupItemAppFilter = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.AppFilter_ComboBox = New DevComponents.DotNetBar.ComboBoxItem()
        Me.AppFilter_ButtonsContainer = New DevComponents.DotNetBar.ItemContainer()
        Me.AppFilter_HideButton = New DevComponents.DotNetBar.ButtonItem()
        Me.AppFilter_ShowButton = New DevComponents.DotNetBar.ButtonItem()
        Me.AppFilter_HideAllButton = New DevComponents.DotNetBar.ButtonItem()
        Me.AppFilter_ShowAllButton = New DevComponents.DotNetBar.ButtonItem()
        Me.ExplorerBarGroupItemNestingFilter = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.DepthFilter_Container = New DevComponents.DotNetBar.ItemContainer()
        Me.Depth_ControlContainer = New DevComponents.DotNetBar.ControlContainerItem()
        Me.DepthFilter_ApplyButton = New DevComponents.DotNetBar.ButtonItem()
        Me.DepthFilter_ShowAllButton = New DevComponents.DotNetBar.ButtonItem()
        Me.ExplorerBarGroupItemRelations = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.Relations_Container = New DevComponents.DotNetBar.ItemContainer()
        Me.Relations_ApplyButton = New DevComponents.DotNetBar.ButtonItem()
        Me.Relations_ControlContainer = New DevComponents.DotNetBar.ControlContainerItem()
        Me.ExplorerBarGroupItemBlockFilter = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.BlockFilter_ControlContainer = New DevComponents.DotNetBar.ControlContainerItem()
        Me.NameFilter_ControlContainer = New DevComponents.DotNetBar.ControlContainerItem()
        Me.NameFilter_TextBox = New DevComponents.DotNetBar.Controls.TextBoxX()
        CType(Me.ExplorerBarMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ExplorerBarMain.SuspendLayout()
        CType(Me.DepthFilter_NumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BlockFilter_TabControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BlockFilter_TabControl.SuspendLayout()
        Me.BlockFilter_BlocksTabControlPanel.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.BlockFilter_AssociatedTabControlPanel.SuspendLayout()
        Me.BlockFilter_Associated_Panel.SuspendLayout()
        CType(Me.BlockFilter_Associated_DepthUpDownControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BlockFilter_CircularTabControlPanel.SuspendLayout()
        Me.ToolStrip3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ExplorerBarMain
        '
        Me.ExplorerBarMain.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.ExplorerBarMain.AllowUserCustomize = False
        Me.ExplorerBarMain.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarMain.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarMain.BackStyle.BackColor2 = System.Drawing.Color.Transparent
        Me.ExplorerBarMain.BackStyle.BackColorGradientAngle = 90
        Me.ExplorerBarMain.ColorScheme.PredefinedColorScheme = DevComponents.DotNetBar.ePredefinedColorScheme.SystemColors
        Me.ExplorerBarMain.Controls.Add(Me.DepthFilter_NumericUpDown)
        Me.ExplorerBarMain.Controls.Add(Me.BlockFilter_TabControl)
        Me.ExplorerBarMain.Controls.Add(Me.NameFilter_TextBox)
        Me.ExplorerBarMain.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExplorerBarMain.GroupImages = Nothing
        Me.ExplorerBarMain.Groups.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ExplorerBarGroupItemFileNameFilter, Me.ExplorerBarGroupItemAppFilter, Me.ExplorerBarGroupItemNestingFilter, Me.ExplorerBarGroupItemRelations, Me.ExplorerBarGroupItemBlockFilter})
        Me.ExplorerBarMain.GroupSpacing = 2
        Me.ExplorerBarMain.Images = Nothing
        Me.ExplorerBarMain.Location = New System.Drawing.Point(0, 0)
        Me.ExplorerBarMain.Name = "ExplorerBarMain"
        Me.ExplorerBarMain.Size = New System.Drawing.Size(269, 747)
        Me.ExplorerBarMain.TabIndex = 0
        Me.ExplorerBarMain.Text = "ExplorerBarMain"
        '
        'DepthFilter_NumericUpDown
        '
        Me.DepthFilter_NumericUpDown.Location = New System.Drawing.Point(10, 79)
        Me.DepthFilter_NumericUpDown.Name = "DepthFilter_NumericUpDown"
        Me.DepthFilter_NumericUpDown.Size = New System.Drawing.Size(120, 20)
        Me.DepthFilter_NumericUpDown.TabIndex = 10000
        '
        'BlockFilter_TabControl
        '
        Me.BlockFilter_TabControl.BackColor = System.Drawing.Color.Transparent
        Me.BlockFilter_TabControl.CanReorderTabs = True
        Me.BlockFilter_TabControl.ColorScheme.TabBackground = System.Drawing.Color.Transparent
        Me.BlockFilter_TabControl.ColorScheme.TabBackground2 = System.Drawing.Color.Transparent
        Me.BlockFilter_TabControl.ColorScheme.TabItemBackground = System.Drawing.SystemColors.Control
        Me.BlockFilter_TabControl.ColorScheme.TabItemBackground2 = System.Drawing.SystemColors.Control
        Me.BlockFilter_TabControl.ColorScheme.TabItemBorder = System.Drawing.Color.Gray
        Me.BlockFilter_TabControl.ColorScheme.TabItemBorderDark = System.Drawing.Color.Black
        Me.BlockFilter_TabControl.ColorScheme.TabItemHotBorder = System.Drawing.Color.Black
        Me.BlockFilter_TabControl.ColorScheme.TabItemHotBorderDark = System.Drawing.Color.Black
        Me.BlockFilter_TabControl.ColorScheme.TabItemHotBorderLight = System.Drawing.Color.Black
        Me.BlockFilter_TabControl.ColorScheme.TabItemHotText = System.Drawing.Color.Blue
        Me.BlockFilter_TabControl.ColorScheme.TabItemSelectedBackground = System.Drawing.Color.White
        Me.BlockFilter_TabControl.ColorScheme.TabItemSelectedBackground2 = System.Drawing.SystemColors.Control
        Me.BlockFilter_TabControl.ColorScheme.TabItemSelectedBorder = System.Drawing.Color.Black
        Me.BlockFilter_TabControl.ColorScheme.TabPanelBackground = System.Drawing.SystemColors.Control
        Me.BlockFilter_TabControl.ColorScheme.TabPanelBackground2 = System.Drawing.SystemColors.Control
        Me.BlockFilter_TabControl.ColorScheme.TabPanelBorder = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BlockFilter_TabControl.Controls.Add(Me.BlockFilter_BlocksTabControlPanel)
        Me.BlockFilter_TabControl.Controls.Add(Me.BlockFilter_AssociatedTabControlPanel)
        Me.BlockFilter_TabControl.Controls.Add(Me.BlockFilter_CircularTabControlPanel)
        Me.BlockFilter_TabControl.Location = New System.Drawing.Point(10, 176)
        Me.BlockFilter_TabControl.Name = "BlockFilter_TabControl"
        Me.BlockFilter_TabControl.SelectedTabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.BlockFilter_TabControl.SelectedTabIndex = 0
        Me.BlockFilter_TabControl.Size = New System.Drawing.Size(249, 227)
        Me.BlockFilter_TabControl.TabIndex = 10004
        Me.BlockFilter_TabControl.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox
        Me.BlockFilter_TabControl.Tabs.Add(Me.BlockFilter_BlocksTabItem)
        Me.BlockFilter_TabControl.Tabs.Add(Me.BlockFilter_CircularTabItem)
        Me.BlockFilter_TabControl.Tabs.Add(Me.BlockFilter_AssociatedTabItem)
        '
        'BlockFilter_BlocksTabControlPanel
        '
        Me.BlockFilter_BlocksTabControlPanel.AutoSize = True
        Me.BlockFilter_BlocksTabControlPanel.CanvasColor = System.Drawing.Color.Transparent
        Me.BlockFilter_BlocksTabControlPanel.Controls.Add(Me.BlockFilter_Blocks_Panel)
        Me.BlockFilter_BlocksTabControlPanel.Controls.Add(Me.ToolStrip1)
        Me.BlockFilter_BlocksTabControlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_BlocksTabControlPanel.Location = New System.Drawing.Point(0, 26)
        Me.BlockFilter_BlocksTabControlPanel.Name = "BlockFilter_BlocksTabControlPanel"
        Me.BlockFilter_BlocksTabControlPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.BlockFilter_BlocksTabControlPanel.Size = New System.Drawing.Size(249, 201)
        Me.BlockFilter_BlocksTabControlPanel.Style.BackColor1.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_BlocksTabControlPanel.Style.BackColor2.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_BlocksTabControlPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.BlockFilter_BlocksTabControlPanel.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BlockFilter_BlocksTabControlPanel.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Right) _
            Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.BlockFilter_BlocksTabControlPanel.Style.GradientAngle = 90
        Me.BlockFilter_BlocksTabControlPanel.TabIndex = 1
        Me.BlockFilter_BlocksTabControlPanel.TabItem = Me.BlockFilter_BlocksTabItem
        '
        'BlockFilter_Blocks_Panel
        '
        Me.BlockFilter_Blocks_Panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_Blocks_Panel.Location = New System.Drawing.Point(1, 26)
        Me.BlockFilter_Blocks_Panel.Name = "BlockFilter_Blocks_Panel"
        Me.BlockFilter_Blocks_Panel.Size = New System.Drawing.Size(247, 174)
        Me.BlockFilter_Blocks_Panel.TabIndex = 10008
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BlockFilter_Blocks_ShowAllButton, Me.BlockFilter_Blocks_HideAllButton, Me.BlockFilter_Blocks_InvertVisibleButton, Me.ToolStripSeparator1, Me.BlockFilter_Blocks_ShowHighlightedButton, Me.BlockFilter_Blocks_HideHighlightedButton, Me.ToolStripSeparator2, Me.BlockFilter_Blocks_AdvSearchButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(1, 1)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ToolStrip1.Size = New System.Drawing.Size(247, 25)
        Me.ToolStrip1.TabIndex = 10007
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'BlockFilter_Blocks_ShowAllButton
        '
        Me.BlockFilter_Blocks_ShowAllButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_ShowAllButton.Image = CType(resources.GetObject("BlockFilter_Blocks_ShowAllButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_ShowAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_ShowAllButton.Name = "BlockFilter_Blocks_ShowAllButton"
        Me.BlockFilter_Blocks_ShowAllButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_ShowAllButton.Text = "@ShowAll"
        '
        'BlockFilter_Blocks_HideAllButton
        '
        Me.BlockFilter_Blocks_HideAllButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_HideAllButton.Image = CType(resources.GetObject("BlockFilter_Blocks_HideAllButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_HideAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_HideAllButton.Name = "BlockFilter_Blocks_HideAllButton"
        Me.BlockFilter_Blocks_HideAllButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_HideAllButton.Text = "@hideAll"
        '
        'BlockFilter_Blocks_InvertVisibleButton
        '
        Me.BlockFilter_Blocks_InvertVisibleButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_InvertVisibleButton.Image = CType(resources.GetObject("BlockFilter_Blocks_InvertVisibleButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_InvertVisibleButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_InvertVisibleButton.Name = "BlockFilter_Blocks_InvertVisibleButton"
        Me.BlockFilter_Blocks_InvertVisibleButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_InvertVisibleButton.Text = "@InvertVisible"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'BlockFilter_Blocks_ShowHighlightedButton
        '
        Me.BlockFilter_Blocks_ShowHighlightedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_ShowHighlightedButton.Image = CType(resources.GetObject("BlockFilter_Blocks_ShowHighlightedButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_ShowHighlightedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_ShowHighlightedButton.Name = "BlockFilter_Blocks_ShowHighlightedButton"
        Me.BlockFilter_Blocks_ShowHighlightedButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_ShowHighlightedButton.Text = "@ShowHighlighted"
        '
        'BlockFilter_Blocks_HideHighlightedButton
        '
        Me.BlockFilter_Blocks_HideHighlightedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_HideHighlightedButton.Image = CType(resources.GetObject("BlockFilter_Blocks_HideHighlightedButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_HideHighlightedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_HideHighlightedButton.Name = "BlockFilter_Blocks_HideHighlightedButton"
        Me.BlockFilter_Blocks_HideHighlightedButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_HideHighlightedButton.Text = "@hideHighligted"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'BlockFilter_Blocks_AdvSearchButton
        '
        Me.BlockFilter_Blocks_AdvSearchButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Blocks_AdvSearchButton.Image = CType(resources.GetObject("BlockFilter_Blocks_AdvSearchButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Blocks_AdvSearchButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Blocks_AdvSearchButton.Name = "BlockFilter_Blocks_AdvSearchButton"
        Me.BlockFilter_Blocks_AdvSearchButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Blocks_AdvSearchButton.Text = "@Advanced Search"
        '
        'BlockFilter_BlocksTabItem
        '
        Me.BlockFilter_BlocksTabItem.AttachedControl = Me.BlockFilter_BlocksTabControlPanel
        Me.BlockFilter_BlocksTabItem.Name = "BlockFilter_BlocksTabItem"
        Me.BlockFilter_BlocksTabItem.Text = "@Blocks"
        '
        'BlockFilter_AssociatedTabControlPanel
        '
        Me.BlockFilter_AssociatedTabControlPanel.Controls.Add(Me.BlockFilter_Associated_ListView)
        Me.BlockFilter_AssociatedTabControlPanel.Controls.Add(Me.BlockFilter_Associated_Panel)
        Me.BlockFilter_AssociatedTabControlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_AssociatedTabControlPanel.Location = New System.Drawing.Point(0, 26)
        Me.BlockFilter_AssociatedTabControlPanel.Name = "BlockFilter_AssociatedTabControlPanel"
        Me.BlockFilter_AssociatedTabControlPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.BlockFilter_AssociatedTabControlPanel.Size = New System.Drawing.Size(249, 201)
        Me.BlockFilter_AssociatedTabControlPanel.Style.BackColor1.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_AssociatedTabControlPanel.Style.BackColor2.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_AssociatedTabControlPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.BlockFilter_AssociatedTabControlPanel.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BlockFilter_AssociatedTabControlPanel.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Right) _
            Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.BlockFilter_AssociatedTabControlPanel.Style.GradientAngle = 90
        Me.BlockFilter_AssociatedTabControlPanel.TabIndex = 2
        Me.BlockFilter_AssociatedTabControlPanel.TabItem = Me.BlockFilter_AssociatedTabItem
        '
        'BlockFilter_Associated_ListView
        '
        Me.BlockFilter_Associated_ListView.CheckBoxes = True
        Me.BlockFilter_Associated_ListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.BlockFilter_Associated_ListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_Associated_ListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.BlockFilter_Associated_ListView.Location = New System.Drawing.Point(1, 57)
        Me.BlockFilter_Associated_ListView.Name = "BlockFilter_Associated_ListView"
        Me.BlockFilter_Associated_ListView.Size = New System.Drawing.Size(247, 143)
        Me.BlockFilter_Associated_ListView.TabIndex = 10003
        Me.BlockFilter_Associated_ListView.UseCompatibleStateImageBehavior = False
        Me.BlockFilter_Associated_ListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Width = 282
        '
        'BlockFilter_Associated_Panel
        '
        Me.BlockFilter_Associated_Panel.BackColor = System.Drawing.Color.Transparent
        Me.BlockFilter_Associated_Panel.Controls.Add(Me.BlockFilter_Associated_DepthApplyButton)
        Me.BlockFilter_Associated_Panel.Controls.Add(Me.BlockFilter_Associated_DepthLabel)
        Me.BlockFilter_Associated_Panel.Controls.Add(Me.BlockFilter_Associated_SelectAllCheckBox)
        Me.BlockFilter_Associated_Panel.Controls.Add(Me.BlockFilter_Associated_DepthUpDownControl)
        Me.BlockFilter_Associated_Panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BlockFilter_Associated_Panel.Location = New System.Drawing.Point(1, 1)
        Me.BlockFilter_Associated_Panel.Name = "BlockFilter_Associated_Panel"
        Me.BlockFilter_Associated_Panel.Size = New System.Drawing.Size(247, 56)
        Me.BlockFilter_Associated_Panel.TabIndex = 10008
        '
        'BlockFilter_Associated_DepthApplyButton
        '
        Me.BlockFilter_Associated_DepthApplyButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.BlockFilter_Associated_DepthApplyButton.BackColor = System.Drawing.Color.Transparent
        Me.BlockFilter_Associated_DepthApplyButton.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.BlockFilter_Associated_DepthApplyButton.Image = CType(resources.GetObject("BlockFilter_Associated_DepthApplyButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Associated_DepthApplyButton.Location = New System.Drawing.Point(138, 3)
        Me.BlockFilter_Associated_DepthApplyButton.Name = "BlockFilter_Associated_DepthApplyButton"
        Me.BlockFilter_Associated_DepthApplyButton.Size = New System.Drawing.Size(24, 21)
        Me.BlockFilter_Associated_DepthApplyButton.TabIndex = 10011
        '
        'BlockFilter_Associated_DepthLabel
        '
        Me.BlockFilter_Associated_DepthLabel.AutoSize = True
        Me.BlockFilter_Associated_DepthLabel.BackColor = System.Drawing.Color.Transparent
        Me.BlockFilter_Associated_DepthLabel.Location = New System.Drawing.Point(9, 7)
        Me.BlockFilter_Associated_DepthLabel.Name = "BlockFilter_Associated_DepthLabel"
        Me.BlockFilter_Associated_DepthLabel.Size = New System.Drawing.Size(50, 13)
        Me.BlockFilter_Associated_DepthLabel.TabIndex = 10010
        Me.BlockFilter_Associated_DepthLabel.Text = "@Depth:"
        '
        'BlockFilter_Associated_SelectAllCheckBox
        '
        Me.BlockFilter_Associated_SelectAllCheckBox.AutoSize = True
        Me.BlockFilter_Associated_SelectAllCheckBox.BackColor = System.Drawing.Color.Transparent
        Me.BlockFilter_Associated_SelectAllCheckBox.Location = New System.Drawing.Point(5, 31)
        Me.BlockFilter_Associated_SelectAllCheckBox.Name = "BlockFilter_Associated_SelectAllCheckBox"
        Me.BlockFilter_Associated_SelectAllCheckBox.Size = New System.Drawing.Size(78, 17)
        Me.BlockFilter_Associated_SelectAllCheckBox.TabIndex = 10009
        Me.BlockFilter_Associated_SelectAllCheckBox.Text = "@SelectAll"
        Me.BlockFilter_Associated_SelectAllCheckBox.UseVisualStyleBackColor = False
        '
        'BlockFilter_Associated_DepthUpDownControl
        '
        Me.BlockFilter_Associated_DepthUpDownControl.Location = New System.Drawing.Point(63, 3)
        Me.BlockFilter_Associated_DepthUpDownControl.Name = "BlockFilter_Associated_DepthUpDownControl"
        Me.BlockFilter_Associated_DepthUpDownControl.Size = New System.Drawing.Size(69, 20)
        Me.BlockFilter_Associated_DepthUpDownControl.TabIndex = 10008
        '
        'BlockFilter_AssociatedTabItem
        '
        Me.BlockFilter_AssociatedTabItem.AttachedControl = Me.BlockFilter_AssociatedTabControlPanel
        Me.BlockFilter_AssociatedTabItem.Name = "BlockFilter_AssociatedTabItem"
        Me.BlockFilter_AssociatedTabItem.Text = "@Associated DependencyMaps"
        Me.BlockFilter_AssociatedTabItem.Visible = False
        '
        'BlockFilter_CircularTabControlPanel
        '
        Me.BlockFilter_CircularTabControlPanel.Controls.Add(Me.BlockFilter_Circular_Panel)
        Me.BlockFilter_CircularTabControlPanel.Controls.Add(Me.ToolStrip3)
        Me.BlockFilter_CircularTabControlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_CircularTabControlPanel.Location = New System.Drawing.Point(0, 26)
        Me.BlockFilter_CircularTabControlPanel.Name = "BlockFilter_CircularTabControlPanel"
        Me.BlockFilter_CircularTabControlPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.BlockFilter_CircularTabControlPanel.Size = New System.Drawing.Size(249, 201)
        Me.BlockFilter_CircularTabControlPanel.Style.BackColor1.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_CircularTabControlPanel.Style.BackColor2.Color = System.Drawing.SystemColors.Control
        Me.BlockFilter_CircularTabControlPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.BlockFilter_CircularTabControlPanel.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BlockFilter_CircularTabControlPanel.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Right) _
            Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.BlockFilter_CircularTabControlPanel.Style.GradientAngle = 90
        Me.BlockFilter_CircularTabControlPanel.TabIndex = 3
        Me.BlockFilter_CircularTabControlPanel.TabItem = Me.BlockFilter_CircularTabItem
        '
        'BlockFilter_Circular_Panel
        '
        Me.BlockFilter_Circular_Panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BlockFilter_Circular_Panel.Location = New System.Drawing.Point(1, 26)
        Me.BlockFilter_Circular_Panel.Name = "BlockFilter_Circular_Panel"
        Me.BlockFilter_Circular_Panel.Size = New System.Drawing.Size(247, 174)
        Me.BlockFilter_Circular_Panel.TabIndex = 10009
        '
        'ToolStrip3
        '
        Me.ToolStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BlockFilter_Circle_ShowAllButton, Me.BlockFilter_Circle_HideAllButton, Me.BlockFilter_Circle_ShowHighlightedButton, Me.BlockFilter_Circle_HideHighlightedButton})
        Me.ToolStrip3.Location = New System.Drawing.Point(1, 1)
        Me.ToolStrip3.Name = "ToolStrip3"
        Me.ToolStrip3.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ToolStrip3.Size = New System.Drawing.Size(247, 25)
        Me.ToolStrip3.TabIndex = 10008
        Me.ToolStrip3.Text = "ToolStrip3"
        '
        'BlockFilter_Circle_ShowAllButton
        '
        Me.BlockFilter_Circle_ShowAllButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Circle_ShowAllButton.Image = CType(resources.GetObject("BlockFilter_Circle_ShowAllButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Circle_ShowAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Circle_ShowAllButton.Name = "BlockFilter_Circle_ShowAllButton"
        Me.BlockFilter_Circle_ShowAllButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Circle_ShowAllButton.Text = "@ShowAll"
        '
        'BlockFilter_Circle_HideAllButton
        '
        Me.BlockFilter_Circle_HideAllButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Circle_HideAllButton.Image = CType(resources.GetObject("BlockFilter_Circle_HideAllButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Circle_HideAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Circle_HideAllButton.Name = "BlockFilter_Circle_HideAllButton"
        Me.BlockFilter_Circle_HideAllButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Circle_HideAllButton.Text = "@hideAll"
        '
        'BlockFilter_Circle_ShowHighlightedButton
        '
        Me.BlockFilter_Circle_ShowHighlightedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Circle_ShowHighlightedButton.Image = CType(resources.GetObject("BlockFilter_Circle_ShowHighlightedButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Circle_ShowHighlightedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Circle_ShowHighlightedButton.Name = "BlockFilter_Circle_ShowHighlightedButton"
        Me.BlockFilter_Circle_ShowHighlightedButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Circle_ShowHighlightedButton.Text = "@ShowHighlighted"
        '
        'BlockFilter_Circle_HideHighlightedButton
        '
        Me.BlockFilter_Circle_HideHighlightedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BlockFilter_Circle_HideHighlightedButton.Image = CType(resources.GetObject("BlockFilter_Circle_HideHighlightedButton.Image"), System.Drawing.Image)
        Me.BlockFilter_Circle_HideHighlightedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BlockFilter_Circle_HideHighlightedButton.Name = "BlockFilter_Circle_HideHighlightedButton"
        Me.BlockFilter_Circle_HideHighlightedButton.Size = New System.Drawing.Size(23, 22)
        Me.BlockFilter_Circle_HideHighlightedButton.Text = "@hideHighligted"
        '
        'BlockFilter_CircularTabItem
        '
        Me.BlockFilter_CircularTabItem.AttachedControl = Me.BlockFilter_CircularTabControlPanel
        Me.BlockFilter_CircularTabItem.Name = "BlockFilter_CircularTabItem"
        Me.BlockFilter_CircularTabItem.Text = "@CircularReferences"
        '
        'ExplorerBarGroupItemFileNameFilter
        '
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderBottomWidth = 1
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderLeftWidth = 1
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemFileNameFilter.BackStyle.BorderRightWidth = 1
        Me.ExplorerBarGroupItemFileNameFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarGroupItemFileNameFilter.ExpandBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.Expanded = True
        Me.ExplorerBarGroupItemFileNameFilter.ExpandForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(165, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.ExpandHotBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.ExpandHotForeColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.Name = "ExplorerBarGroupItemFileNameFilter"
        Me.ExplorerBarGroupItemFileNameFilter.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.NameFilter_ControlContainer, Me.NameFilter_ButtonsContainer})
        Me.ExplorerBarGroupItemFileNameFilter.Text = "@Name Filter"
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemFileNameFilter.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemFileNameFilter.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'NameFilter_ButtonsContainer
        '
        Me.NameFilter_ButtonsContainer.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.NameFilter_ButtonsContainer.Name = "NameFilter_ButtonsContainer"
        Me.NameFilter_ButtonsContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.NameFilter_HideButton, Me.NameFilter_ShowButton, Me.NameFilter_HideAllButton, Me.NameFilter_ShowAllButton})
        '
        'NameFilter_HideButton
        '
        Me.NameFilter_HideButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.NameFilter_HideButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.NameFilter_HideButton.Image = CType(resources.GetObject("NameFilter_HideButton.Image"), System.Drawing.Image)
        Me.NameFilter_HideButton.ImagePaddingHorizontal = 8
        Me.NameFilter_HideButton.Name = "NameFilter_HideButton"
        Me.NameFilter_HideButton.Text = "@Hide"
        '
        'NameFilter_ShowButton
        '
        Me.NameFilter_ShowButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.NameFilter_ShowButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.NameFilter_ShowButton.Image = CType(resources.GetObject("NameFilter_ShowButton.Image"), System.Drawing.Image)
        Me.NameFilter_ShowButton.ImagePaddingHorizontal = 8
        Me.NameFilter_ShowButton.Name = "NameFilter_ShowButton"
        Me.NameFilter_ShowButton.Text = "@Show"
        '
        'NameFilter_HideAllButton
        '
        Me.NameFilter_HideAllButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.NameFilter_HideAllButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.NameFilter_HideAllButton.Image = CType(resources.GetObject("NameFilter_HideAllButton.Image"), System.Drawing.Image)
        Me.NameFilter_HideAllButton.ImagePaddingHorizontal = 8
        Me.NameFilter_HideAllButton.Name = "NameFilter_HideAllButton"
        Me.NameFilter_HideAllButton.Text = "@Hide"
        '
        'NameFilter_ShowAllButton
        '
        Me.NameFilter_ShowAllButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.NameFilter_ShowAllButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.NameFilter_ShowAllButton.Image = CType(resources.GetObject("NameFilter_ShowAllButton.Image"), System.Drawing.Image)
        Me.NameFilter_ShowAllButton.ImagePaddingHorizontal = 8
        Me.NameFilter_ShowAllButton.Name = "NameFilter_ShowAllButton"
        Me.NameFilter_ShowAllButton.Text = "@Show"
        '
        'ExplorerBarGroupItemAppFilter
        '
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderBottomWidth = 1
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderLeftWidth = 1
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemAppFilter.BackStyle.BorderRightWidth = 1
        Me.ExplorerBarGroupItemAppFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarGroupItemAppFilter.ExpandBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.ExpandForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(165, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.ExpandHotBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.ExpandHotForeColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.Name = "ExplorerBarGroupItemAppFilter"
        Me.ExplorerBarGroupItemAppFilter.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.AppFilter_ComboBox, Me.AppFilter_ButtonsContainer})
        Me.ExplorerBarGroupItemAppFilter.Text = "@Application Filter"
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemAppFilter.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemAppFilter.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'AppFilter_ComboBox
        '
        Me.AppFilter_ComboBox.Caption = "ComboBoxItem1"
        Me.AppFilter_ComboBox.DropDownHeight = 106
        Me.AppFilter_ComboBox.Name = "AppFilter_ComboBox"
        '
        'AppFilter_ButtonsContainer
        '
        Me.AppFilter_ButtonsContainer.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.AppFilter_ButtonsContainer.Name = "AppFilter_ButtonsContainer"
        Me.AppFilter_ButtonsContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.AppFilter_HideButton, Me.AppFilter_ShowButton, Me.AppFilter_HideAllButton, Me.AppFilter_ShowAllButton})
        '
        'AppFilter_HideButton
        '
        Me.AppFilter_HideButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AppFilter_HideButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.AppFilter_HideButton.Image = CType(resources.GetObject("AppFilter_HideButton.Image"), System.Drawing.Image)
        Me.AppFilter_HideButton.ImagePaddingHorizontal = 8
        Me.AppFilter_HideButton.Name = "AppFilter_HideButton"
        Me.AppFilter_HideButton.Text = "@Hide"
        '
        'AppFilter_ShowButton
        '
        Me.AppFilter_ShowButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AppFilter_ShowButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.AppFilter_ShowButton.Image = CType(resources.GetObject("AppFilter_ShowButton.Image"), System.Drawing.Image)
        Me.AppFilter_ShowButton.ImagePaddingHorizontal = 8
        Me.AppFilter_ShowButton.Name = "AppFilter_ShowButton"
        Me.AppFilter_ShowButton.Text = "@Show"
        '
        'AppFilter_HideAllButton
        '
        Me.AppFilter_HideAllButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AppFilter_HideAllButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.AppFilter_HideAllButton.Image = CType(resources.GetObject("AppFilter_HideAllButton.Image"), System.Drawing.Image)
        Me.AppFilter_HideAllButton.ImagePaddingHorizontal = 8
        Me.AppFilter_HideAllButton.Name = "AppFilter_HideAllButton"
        Me.AppFilter_HideAllButton.Text = "@Hide"
        '
        'AppFilter_ShowAllButton
        '
        Me.AppFilter_ShowAllButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AppFilter_ShowAllButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.AppFilter_ShowAllButton.Image = CType(resources.GetObject("AppFilter_ShowAllButton.Image"), System.Drawing.Image)
        Me.AppFilter_ShowAllButton.ImagePaddingHorizontal = 8
        Me.AppFilter_ShowAllButton.Name = "AppFilter_ShowAllButton"
        Me.AppFilter_ShowAllButton.Text = "@Show"
        '
        'ExplorerBarGroupItemNestingFilter
        '
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderBottomWidth = 1
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderLeftWidth = 1
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemNestingFilter.BackStyle.BorderRightWidth = 1
        Me.ExplorerBarGroupItemNestingFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarGroupItemNestingFilter.ExpandBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.ExpandForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(165, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.ExpandHotBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.ExpandHotForeColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.Name = "ExplorerBarGroupItemNestingFilter"
        Me.ExplorerBarGroupItemNestingFilter.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.DepthFilter_Container})
        Me.ExplorerBarGroupItemNestingFilter.Text = "@Depth Filter"
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemNestingFilter.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemNestingFilter.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'DepthFilter_Container
        '
        Me.DepthFilter_Container.Name = "DepthFilter_Container"
        Me.DepthFilter_Container.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.Depth_ControlContainer, Me.DepthFilter_ApplyButton, Me.DepthFilter_ShowAllButton})
        '
        'Depth_ControlContainer
        '
        Me.Depth_ControlContainer.AllowItemResize = True
        Me.Depth_ControlContainer.Control = Me.DepthFilter_NumericUpDown
        Me.Depth_ControlContainer.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.Depth_ControlContainer.Name = "Depth_ControlContainer"
        Me.Depth_ControlContainer.Text = "ControlContainerItem1"
        '
        'DepthFilter_ApplyButton
        '
        Me.DepthFilter_ApplyButton.Image = CType(resources.GetObject("DepthFilter_ApplyButton.Image"), System.Drawing.Image)
        Me.DepthFilter_ApplyButton.ImagePaddingHorizontal = 8
        Me.DepthFilter_ApplyButton.ImageSmall = CType(resources.GetObject("DepthFilter_ApplyButton.ImageSmall"), System.Drawing.Image)
        Me.DepthFilter_ApplyButton.Name = "DepthFilter_ApplyButton"
        Me.DepthFilter_ApplyButton.Text = "@Apply"
        '
        'DepthFilter_ShowAllButton
        '
        Me.DepthFilter_ShowAllButton.Image = CType(resources.GetObject("DepthFilter_ShowAllButton.Image"), System.Drawing.Image)
        Me.DepthFilter_ShowAllButton.ImagePaddingHorizontal = 8
        Me.DepthFilter_ShowAllButton.Name = "DepthFilter_ShowAllButton"
        Me.DepthFilter_ShowAllButton.Text = "@Show All"
        '
        'ExplorerBarGroupItemRelations
        '
        Me.ExplorerBarGroupItemRelations.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderBottomWidth = 1
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderLeftWidth = 1
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemRelations.BackStyle.BorderRightWidth = 1
        Me.ExplorerBarGroupItemRelations.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarGroupItemRelations.ExpandBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.ExpandForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(165, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.ExpandHotBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.ExpandHotForeColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.Name = "ExplorerBarGroupItemRelations"
        Me.ExplorerBarGroupItemRelations.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.Relations_Container, Me.Relations_ControlContainer})
        Me.ExplorerBarGroupItemRelations.Text = "@Relations"
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemRelations.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.TitleStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemRelations.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemRelations.TitleStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemRelations.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemRelations.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemRelations.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'Relations_Container
        '
        Me.Relations_Container.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.Relations_Container.Name = "Relations_Container"
        Me.Relations_Container.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.Relations_ApplyButton})
        '
        'Relations_ApplyButton
        '
        Me.Relations_ApplyButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Relations_ApplyButton.HotForeColor = System.Drawing.SystemColors.ControlDark
        Me.Relations_ApplyButton.Image = CType(resources.GetObject("Relations_ApplyButton.Image"), System.Drawing.Image)
        Me.Relations_ApplyButton.ImagePaddingHorizontal = 8
        Me.Relations_ApplyButton.Name = "Relations_ApplyButton"
        Me.Relations_ApplyButton.Text = "@Apply"
        '
        'Relations_ControlContainer
        '
        Me.Relations_ControlContainer.AllowItemResize = True
        Me.Relations_ControlContainer.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.Relations_ControlContainer.Name = "Relations_ControlContainer"
        Me.Relations_ControlContainer.Text = "ControlContainerItem2"
        '
        'ExplorerBarGroupItemBlockFilter
        '
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BackColor = System.Drawing.Color.Transparent
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderBottomWidth = 1
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderLeftWidth = 1
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ExplorerBarGroupItemBlockFilter.BackStyle.BorderRightWidth = 1
        Me.ExplorerBarGroupItemBlockFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExplorerBarGroupItemBlockFilter.ExpandBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.Expanded = True
        Me.ExplorerBarGroupItemBlockFilter.ExpandForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(165, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.ExpandHotBorderColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(182, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.ExpandHotForeColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.Name = "ExplorerBarGroupItemBlockFilter"
        Me.ExplorerBarGroupItemBlockFilter.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.BlockFilter_ControlContainer})
        Me.ExplorerBarGroupItemBlockFilter.Text = "@BlockFilter"
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemBlockFilter.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.BackColor = System.Drawing.Color.White
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.CornerDiameter = 3
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.ExplorerBarGroupItemBlockFilter.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'BlockFilter_ControlContainer
        '
        Me.BlockFilter_ControlContainer.AllowItemResize = True
        Me.BlockFilter_ControlContainer.Control = Me.BlockFilter_TabControl
        Me.BlockFilter_ControlContainer.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.BlockFilter_ControlContainer.Name = "BlockFilter_ControlContainer"
        Me.BlockFilter_ControlContainer.Text = "ControlContainerItem3"
        '
        'NameFilter_ControlContainer
        '
        Me.NameFilter_ControlContainer.AllowItemResize = True
        Me.NameFilter_ControlContainer.Control = Me.NameFilter_TextBox
        Me.NameFilter_ControlContainer.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.NameFilter_ControlContainer.Name = "NameFilter_ControlContainer"
        '
        'NameFilter_TextBox
        '
        Me.NameFilter_TextBox.Border.Class = "TextBoxBorder"
        Me.NameFilter_TextBox.Location = New System.Drawing.Point(10, 29)
        Me.NameFilter_TextBox.Name = "NameFilter_TextBox"
        Me.NameFilter_TextBox.Size = New System.Drawing.Size(249, 20)
        Me.NameFilter_TextBox.TabIndex = 0
        '
        'BlockFilterMk2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.ExplorerBarMain)
        Me.Name = "BlockFilterMk2"
        Me.Size = New System.Drawing.Size(269, 747)
        CType(Me.ExplorerBarMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ExplorerBarMain.ResumeLayout(False)
        CType(Me.DepthFilter_NumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BlockFilter_TabControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BlockFilter_TabControl.ResumeLayout(False)
        Me.BlockFilter_TabControl.PerformLayout()
        Me.BlockFilter_BlocksTabControlPanel.ResumeLayout(False)
        Me.BlockFilter_BlocksTabControlPanel.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.BlockFilter_AssociatedTabControlPanel.ResumeLayout(False)
        Me.BlockFilter_Associated_Panel.ResumeLayout(False)
        Me.BlockFilter_Associated_Panel.PerformLayout()
        CType(Me.BlockFilter_Associated_DepthUpDownControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BlockFilter_CircularTabControlPanel.ResumeLayout(False)
        Me.BlockFilter_CircularTabControlPanel.PerformLayout()
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
