Partial Public Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

    ''' <summary> 
    ''' Required method for Designer support - do not modify 
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KNNodePropertyPage))
        Me.tabLinkHistory = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel3 = New DevComponents.DotNetBar.TabControlPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnLinkHistoryRational = New System.Windows.Forms.Button()
        Me.lblLinkHistoryDirection = New System.Windows.Forms.Label()
        Me.lblLinkHistoryAction = New System.Windows.Forms.Label()
        Me.lblLinkHistoryDate = New System.Windows.Forms.Label()
        Me.lblLinkHistoryName = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.lstLinkHistory = New System.Windows.Forms.ListBox()
        Me.tabCurrent = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel1 = New DevComponents.DotNetBar.TabControlPanel()
        Me.m_btnOpenDoc = New DevComponents.DotNetBar.ButtonX()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.line3 = New System.Windows.Forms.Label()
        Me.line1 = New System.Windows.Forms.Label()
        Me.m_revisionValueLable = New System.Windows.Forms.Label()
        Me.m_revisionLabel = New System.Windows.Forms.Label()
        Me.m_breakLinkButton = New System.Windows.Forms.Button()
        Me.m_linkedToLabel = New System.Windows.Forms.Label()
        Me.m_nameTextBox = New System.Windows.Forms.TextBox()
        Me.m_nameLabel = New System.Windows.Forms.Label()
        Me.m_modeTimeValueLabel = New System.Windows.Forms.Label()
        Me.m_modTimeLabel = New System.Windows.Forms.Label()
        Me.m_modifiedByLabel = New System.Windows.Forms.Label()
        Me.m_modifiedByValueLabel = New System.Windows.Forms.Label()
        Me.m_acceptButton = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.m_discardButton = New System.Windows.Forms.Button()
        Me.m_rationaleLabel = New System.Windows.Forms.Label()
        Me.ExplorerBarNodeProperty = New DevComponents.DotNetBar.ExplorerBar()
        Me.m_conditionLabel = New System.Windows.Forms.Label()
        Me.m_conditionParamNameTextBox = New System.Windows.Forms.TextBox()
        Me.m_conditionNameLabel = New System.Windows.Forms.Label()
        Me.m_conditionDataGrid = New DranoTo.WorkaroundDataGrid()
        Me.groupContent = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.groupParameters = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.groupCustParams = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.groupCondition = New DevComponents.DotNetBar.ExplorerBarGroupItem()
        Me.chkAutoUpdate = New System.Windows.Forms.CheckBox()
        Me.grdParameter = New DranoTo.WorkaroundDataGrid()
        Me.grdCustParameter = New DranoTo.WorkaroundDataGrid()
        Me.txtContent = New System.Windows.Forms.RichTextBox()
        Me.tabProperties = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel2 = New DevComponents.DotNetBar.TabControlPanel()
        Me.txtHistoryDocument = New System.Windows.Forms.TextBox()
        Me.cboRatio = New System.Windows.Forms.ComboBox()
        Me.lblHistoryTime = New System.Windows.Forms.Label()
        Me.cboRevisions = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.knHistory = New DralaTo.DralaToControl()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnHistoryRationale = New System.Windows.Forms.Button()
        Me.tabHistory = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel4 = New DevComponents.DotNetBar.TabControlPanel()
        Me.panelRange = New System.Windows.Forms.Panel()
        Me.cboParameters = New System.Windows.Forms.ComboBox()
        Me.lblInsertParameter = New System.Windows.Forms.LinkLabel()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.txtExpression = New System.Windows.Forms.TextBox()
        Me.lblRemoveConditionalColor = New System.Windows.Forms.LinkLabel()
        Me.lblChangeConditionalColor = New System.Windows.Forms.LinkLabel()
        Me.lblNewConditionColor = New System.Windows.Forms.LinkLabel()
        Me.cmdResetDisplay = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.propDisplay = New System.Windows.Forms.PropertyGrid()
        Me.tabDisplay = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.ControlContainerItem1 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.ControlContainerItem2 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.ControlContainerItem3 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.ToolTipProperty = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuParameter = New System.Windows.Forms.ContextMenu()
        Me.mnuCondition = New System.Windows.Forms.ContextMenu()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.m_blockTypeValueLabel = New System.Windows.Forms.Label()
        Me.m_blockTypeLabel = New System.Windows.Forms.Label()
        Me.TabControlPanel3.SuspendLayout()
        Me.TabControlPanel1.SuspendLayout()
        CType(Me.ExplorerBarNodeProperty, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ExplorerBarNodeProperty.SuspendLayout()
        CType(Me.m_conditionDataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdParameter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdCustParameter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tabProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabProperties.SuspendLayout()
        Me.TabControlPanel2.SuspendLayout()
        Me.TabControlPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabLinkHistory
        '
        Me.tabLinkHistory.AttachedControl = Me.TabControlPanel3
        Me.tabLinkHistory.Name = "tabLinkHistory"
        Me.tabLinkHistory.Text = "LinkHistoryTabItem"
        '
        'TabControlPanel3
        '
        Me.TabControlPanel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.TabControlPanel3.Controls.Add(Me.Label2)
        Me.TabControlPanel3.Controls.Add(Me.btnLinkHistoryRational)
        Me.TabControlPanel3.Controls.Add(Me.lblLinkHistoryDirection)
        Me.TabControlPanel3.Controls.Add(Me.lblLinkHistoryAction)
        Me.TabControlPanel3.Controls.Add(Me.lblLinkHistoryDate)
        Me.TabControlPanel3.Controls.Add(Me.lblLinkHistoryName)
        Me.TabControlPanel3.Controls.Add(Me.Label24)
        Me.TabControlPanel3.Controls.Add(Me.Label23)
        Me.TabControlPanel3.Controls.Add(Me.Label22)
        Me.TabControlPanel3.Controls.Add(Me.Label21)
        Me.TabControlPanel3.Controls.Add(Me.lstLinkHistory)
        Me.TabControlPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TabControlPanel3.Name = "TabControlPanel3"
        Me.TabControlPanel3.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel3.Size = New System.Drawing.Size(326, 568)
        Me.TabControlPanel3.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(142, Byte), Integer), CType(CType(179, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.TabControlPanel3.Style.BackColor2.Color = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.TabControlPanel3.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel3.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(97, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.TabControlPanel3.Style.BorderSide = CType(13, DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel3.Style.GradientAngle = 180
        Me.TabControlPanel3.TabIndex = 3
        Me.TabControlPanel3.TabItem = Me.tabLinkHistory
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(8, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(312, 16)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "LinksLabel"
        '
        'btnLinkHistoryRational
        '
        Me.btnLinkHistoryRational.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnLinkHistoryRational.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnLinkHistoryRational.Location = New System.Drawing.Point(8, 344)
        Me.btnLinkHistoryRational.Name = "btnLinkHistoryRational"
        Me.btnLinkHistoryRational.Size = New System.Drawing.Size(312, 20)
        Me.btnLinkHistoryRational.TabIndex = 34
        Me.btnLinkHistoryRational.Text = "ShowRationaleButton"
        '
        'lblLinkHistoryDirection
        '
        Me.lblLinkHistoryDirection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkHistoryDirection.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkHistoryDirection.Location = New System.Drawing.Point(72, 312)
        Me.lblLinkHistoryDirection.Name = "lblLinkHistoryDirection"
        Me.lblLinkHistoryDirection.Size = New System.Drawing.Size(248, 16)
        Me.lblLinkHistoryDirection.TabIndex = 8
        '
        'lblLinkHistoryAction
        '
        Me.lblLinkHistoryAction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkHistoryAction.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkHistoryAction.Location = New System.Drawing.Point(72, 288)
        Me.lblLinkHistoryAction.Name = "lblLinkHistoryAction"
        Me.lblLinkHistoryAction.Size = New System.Drawing.Size(248, 16)
        Me.lblLinkHistoryAction.TabIndex = 7
        '
        'lblLinkHistoryDate
        '
        Me.lblLinkHistoryDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkHistoryDate.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkHistoryDate.Location = New System.Drawing.Point(72, 264)
        Me.lblLinkHistoryDate.Name = "lblLinkHistoryDate"
        Me.lblLinkHistoryDate.Size = New System.Drawing.Size(248, 16)
        Me.lblLinkHistoryDate.TabIndex = 6
        '
        'lblLinkHistoryName
        '
        Me.lblLinkHistoryName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkHistoryName.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkHistoryName.Location = New System.Drawing.Point(72, 240)
        Me.lblLinkHistoryName.Name = "lblLinkHistoryName"
        Me.lblLinkHistoryName.Size = New System.Drawing.Size(248, 16)
        Me.lblLinkHistoryName.TabIndex = 5
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.Color.Transparent
        Me.Label24.Location = New System.Drawing.Point(8, 312)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(58, 16)
        Me.Label24.TabIndex = 4
        Me.Label24.Text = "DirectionLabel"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.Color.Transparent
        Me.Label23.Location = New System.Drawing.Point(8, 288)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(58, 16)
        Me.Label23.TabIndex = 3
        Me.Label23.Text = "ActionLabel"
        '
        'Label22
        '
        Me.Label22.BackColor = System.Drawing.Color.Transparent
        Me.Label22.Location = New System.Drawing.Point(8, 264)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(58, 16)
        Me.Label22.TabIndex = 2
        Me.Label22.Text = "DateLabel"
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.Color.Transparent
        Me.Label21.Location = New System.Drawing.Point(8, 240)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(58, 16)
        Me.Label21.TabIndex = 1
        Me.Label21.Text = "NameLabel"
        '
        'lstLinkHistory
        '
        Me.lstLinkHistory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstLinkHistory.BackColor = System.Drawing.SystemColors.Control
        Me.lstLinkHistory.Location = New System.Drawing.Point(8, 32)
        Me.lstLinkHistory.Name = "lstLinkHistory"
        Me.lstLinkHistory.Size = New System.Drawing.Size(312, 173)
        Me.lstLinkHistory.TabIndex = 0
        '
        'tabCurrent
        '
        Me.tabCurrent.AttachedControl = Me.TabControlPanel1
        Me.tabCurrent.Name = "tabCurrent"
        Me.tabCurrent.Text = "CurrentTabItem"
        '
        'TabControlPanel1
        '
        Me.TabControlPanel1.Controls.Add(Me.m_blockTypeValueLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_blockTypeLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_btnOpenDoc)
        Me.TabControlPanel1.Controls.Add(Me.Label16)
        Me.TabControlPanel1.Controls.Add(Me.Label17)
        Me.TabControlPanel1.Controls.Add(Me.line3)
        Me.TabControlPanel1.Controls.Add(Me.line1)
        Me.TabControlPanel1.Controls.Add(Me.m_revisionValueLable)
        Me.TabControlPanel1.Controls.Add(Me.m_revisionLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_breakLinkButton)
        Me.TabControlPanel1.Controls.Add(Me.m_linkedToLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_nameTextBox)
        Me.TabControlPanel1.Controls.Add(Me.m_nameLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_modeTimeValueLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_modTimeLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_modifiedByLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_modifiedByValueLabel)
        Me.TabControlPanel1.Controls.Add(Me.m_acceptButton)
        Me.TabControlPanel1.Controls.Add(Me.m_discardButton)
        Me.TabControlPanel1.Controls.Add(Me.m_rationaleLabel)
        Me.TabControlPanel1.Controls.Add(Me.ExplorerBarNodeProperty)
        Me.TabControlPanel1.Controls.Add(Me.chkAutoUpdate)
        Me.TabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TabControlPanel1.Name = "TabControlPanel1"
        Me.TabControlPanel1.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel1.Size = New System.Drawing.Size(326, 568)
        Me.TabControlPanel1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.TabControlPanel1.Style.BackColor1.ColorSchemePart = CType(0, DevComponents.DotNetBar.eColorSchemePart)
        Me.TabControlPanel1.Style.BackColor2.ColorSchemePart = CType(1, DevComponents.DotNetBar.eColorSchemePart)
        Me.TabControlPanel1.Style.BackgroundImagePosition = CType(2, DevComponents.DotNetBar.eBackgroundImagePosition)
        Me.TabControlPanel1.Style.BorderColor.ColorSchemePart = CType(8, DevComponents.DotNetBar.eColorSchemePart)
        Me.TabControlPanel1.Style.ForeColor.ColorSchemePart = CType(40, DevComponents.DotNetBar.eColorSchemePart)
        Me.TabControlPanel1.Style.GradientAngle = 90
        Me.TabControlPanel1.TabIndex = 1
        Me.TabControlPanel1.TabItem = Me.tabCurrent
        Me.TabControlPanel1.UseCustomStyle = True
        '
        'm_btnOpenDoc
        '
        Me.m_btnOpenDoc.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.m_btnOpenDoc.BackColor = System.Drawing.Color.Transparent
        Me.m_btnOpenDoc.ColorTable = CType(8, DevComponents.DotNetBar.eButtonColor)
        Me.m_btnOpenDoc.Location = New System.Drawing.Point(112, 153)
        Me.m_btnOpenDoc.Name = "m_btnOpenDoc"
        Me.m_btnOpenDoc.Size = New System.Drawing.Size(18, 18)
        Me.m_btnOpenDoc.TabIndex = 49
        '
        'Label16
        '
        Me.Label16.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label16.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label16.Location = New System.Drawing.Point(8, 174)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(312, 1)
        Me.Label16.TabIndex = 47
        '
        'Label17
        '
        Me.Label17.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label17.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Label17.Location = New System.Drawing.Point(8, 175)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(312, 2)
        Me.Label17.TabIndex = 46
        '
        'line3
        '
        Me.line3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.line3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.line3.Location = New System.Drawing.Point(8, 47)
        Me.line3.Name = "line3"
        Me.line3.Size = New System.Drawing.Size(312, 1)
        Me.line3.TabIndex = 45
        '
        'line1
        '
        Me.line1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.line1.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.line1.Location = New System.Drawing.Point(8, 48)
        Me.line1.Name = "line1"
        Me.line1.Size = New System.Drawing.Size(312, 2)
        Me.line1.TabIndex = 44
        '
        'm_revisionValueLable
        '
        Me.m_revisionValueLable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_revisionValueLable.BackColor = System.Drawing.Color.Transparent
        Me.m_revisionValueLable.Location = New System.Drawing.Point(112, 52)
        Me.m_revisionValueLable.Name = "m_revisionValueLable"
        Me.m_revisionValueLable.Size = New System.Drawing.Size(220, 16)
        Me.m_revisionValueLable.TabIndex = 43
        Me.m_revisionValueLable.Text = "1.1"
        '
        'm_revisionLabel
        '
        Me.m_revisionLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_revisionLabel.Location = New System.Drawing.Point(8, 52)
        Me.m_revisionLabel.Name = "m_revisionLabel"
        Me.m_revisionLabel.Size = New System.Drawing.Size(90, 16)
        Me.m_revisionLabel.TabIndex = 42
        Me.m_revisionLabel.Text = "RevisionLabel"
        '
        'm_breakLinkButton
        '
        Me.m_breakLinkButton.BackColor = System.Drawing.SystemColors.Control
        Me.m_breakLinkButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.m_breakLinkButton.Location = New System.Drawing.Point(128, 152)
        Me.m_breakLinkButton.Name = "m_breakLinkButton"
        Me.m_breakLinkButton.Size = New System.Drawing.Size(90, 20)
        Me.m_breakLinkButton.TabIndex = 4
        Me.m_breakLinkButton.Text = "BreakLinkButton"
        Me.m_breakLinkButton.UseVisualStyleBackColor = False
        Me.m_breakLinkButton.Visible = False
        '
        'm_linkedToLabel
        '
        Me.m_linkedToLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_linkedToLabel.Location = New System.Drawing.Point(8, 152)
        Me.m_linkedToLabel.Name = "m_linkedToLabel"
        Me.m_linkedToLabel.Size = New System.Drawing.Size(90, 16)
        Me.m_linkedToLabel.TabIndex = 39
        Me.m_linkedToLabel.Text = "LinkedToLabel"
        '
        'm_nameTextBox
        '
        Me.m_nameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_nameTextBox.Location = New System.Drawing.Point(112, 130)
        Me.m_nameTextBox.MaxLength = 255
        Me.m_nameTextBox.Name = "m_nameTextBox"
        Me.m_nameTextBox.Size = New System.Drawing.Size(220, 20)
        Me.m_nameTextBox.TabIndex = 3
        '
        'm_nameLabel
        '
        Me.m_nameLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_nameLabel.Location = New System.Drawing.Point(8, 132)
        Me.m_nameLabel.Name = "m_nameLabel"
        Me.m_nameLabel.Size = New System.Drawing.Size(90, 16)
        Me.m_nameLabel.TabIndex = 37
        Me.m_nameLabel.Text = "NameLabel"
        '
        'm_modeTimeValueLabel
        '
        Me.m_modeTimeValueLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_modeTimeValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_modeTimeValueLabel.Location = New System.Drawing.Point(112, 92)
        Me.m_modeTimeValueLabel.Name = "m_modeTimeValueLabel"
        Me.m_modeTimeValueLabel.Size = New System.Drawing.Size(220, 16)
        Me.m_modeTimeValueLabel.TabIndex = 36
        Me.m_modeTimeValueLabel.Text = "01/12/05"
        '
        'm_modTimeLabel
        '
        Me.m_modTimeLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_modTimeLabel.Location = New System.Drawing.Point(8, 92)
        Me.m_modTimeLabel.Name = "m_modTimeLabel"
        Me.m_modTimeLabel.Size = New System.Drawing.Size(140, 16)
        Me.m_modTimeLabel.TabIndex = 35
        Me.m_modTimeLabel.Text = "ModifiedTimeLabel"
        '
        'm_modifiedByLabel
        '
        Me.m_modifiedByLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_modifiedByLabel.Location = New System.Drawing.Point(8, 112)
        Me.m_modifiedByLabel.Name = "m_modifiedByLabel"
        Me.m_modifiedByLabel.Size = New System.Drawing.Size(120, 16)
        Me.m_modifiedByLabel.TabIndex = 33
        Me.m_modifiedByLabel.Text = "ModifiedByLabel"
        '
        'm_modifiedByValueLabel
        '
        Me.m_modifiedByValueLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_modifiedByValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_modifiedByValueLabel.Location = New System.Drawing.Point(112, 112)
        Me.m_modifiedByValueLabel.Name = "m_modifiedByValueLabel"
        Me.m_modifiedByValueLabel.Size = New System.Drawing.Size(220, 16)
        Me.m_modifiedByValueLabel.TabIndex = 34
        Me.m_modifiedByValueLabel.Text = "alex"
        '
        'm_acceptButton
        '
        Me.m_acceptButton.BackColor = System.Drawing.SystemColors.Control
        Me.m_acceptButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.m_acceptButton.ForeColor = System.Drawing.Color.Transparent
        Me.m_acceptButton.ImageList = Me.ImageList1
        Me.m_acceptButton.Location = New System.Drawing.Point(8, 5)
        Me.m_acceptButton.Name = "m_acceptButton"
        Me.m_acceptButton.Size = New System.Drawing.Size(90, 20)
        Me.m_acceptButton.TabIndex = 1
        Me.m_acceptButton.Text = "AcceptButton"
        Me.m_acceptButton.UseVisualStyleBackColor = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.White
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        '
        'm_discardButton
        '
        Me.m_discardButton.BackColor = System.Drawing.SystemColors.Control
        Me.m_discardButton.Enabled = False
        Me.m_discardButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.m_discardButton.ForeColor = System.Drawing.Color.Transparent
        Me.m_discardButton.Location = New System.Drawing.Point(100, 5)
        Me.m_discardButton.Name = "m_discardButton"
        Me.m_discardButton.Size = New System.Drawing.Size(90, 20)
        Me.m_discardButton.TabIndex = 2
        Me.m_discardButton.Text = "DiscardButton"
        Me.m_discardButton.UseVisualStyleBackColor = False
        '
        'm_rationaleLabel
        '
        Me.m_rationaleLabel.AutoSize = True
        Me.m_rationaleLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_rationaleLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.m_rationaleLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.m_rationaleLabel.ForeColor = System.Drawing.SystemColors.InfoText
        Me.m_rationaleLabel.Location = New System.Drawing.Point(242, 8)
        Me.m_rationaleLabel.Name = "m_rationaleLabel"
        Me.m_rationaleLabel.Size = New System.Drawing.Size(78, 13)
        Me.m_rationaleLabel.TabIndex = 24
        Me.m_rationaleLabel.Text = "RationaleLabel"
        Me.m_rationaleLabel.Visible = False
        '
        'ExplorerBarNodeProperty
        '
        Me.ExplorerBarNodeProperty.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.ExplorerBarNodeProperty.AllowUserCustomize = False
        Me.ExplorerBarNodeProperty.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.ExplorerBarNodeProperty.AnimationEnabled = False
        Me.ExplorerBarNodeProperty.BackColor = System.Drawing.SystemColors.Control
        Me.ExplorerBarNodeProperty.BackStyle.BackColor2SchemePart = CType(1, DevComponents.DotNetBar.eColorSchemePart)
        Me.ExplorerBarNodeProperty.BackStyle.BackColorGradientAngle = 180
        Me.ExplorerBarNodeProperty.BackStyle.BackColorSchemePart = CType(0, DevComponents.DotNetBar.eColorSchemePart)
        Me.ExplorerBarNodeProperty.BackStyle.BackgroundImageAlpha = CType(0, Byte)
        Me.ExplorerBarNodeProperty.ContentMargin = 1
        Me.ExplorerBarNodeProperty.Controls.Add(Me.m_conditionLabel)
        Me.ExplorerBarNodeProperty.Controls.Add(Me.m_conditionParamNameTextBox)
        Me.ExplorerBarNodeProperty.Controls.Add(Me.m_conditionNameLabel)
        Me.ExplorerBarNodeProperty.Controls.Add(Me.m_conditionDataGrid)
        Me.ExplorerBarNodeProperty.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExplorerBarNodeProperty.GroupImages = Nothing
        Me.ExplorerBarNodeProperty.Groups.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.groupContent, Me.groupParameters, Me.groupCustParams, Me.groupCondition})
        Me.ExplorerBarNodeProperty.GroupSpacing = 2
        Me.ExplorerBarNodeProperty.Images = Nothing
        Me.ExplorerBarNodeProperty.Location = New System.Drawing.Point(8, 183)
        Me.ExplorerBarNodeProperty.Name = "ExplorerBarNodeProperty"
        Me.ExplorerBarNodeProperty.Size = New System.Drawing.Size(312, 369)
        Me.ExplorerBarNodeProperty.StockStyle = CType(0, DevComponents.DotNetBar.eExplorerBarStockStyle)
        Me.ExplorerBarNodeProperty.TabIndex = 30
        Me.ExplorerBarNodeProperty.Text = "ExplorerBar1"
        '
        'm_conditionLabel
        '
        Me.m_conditionLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_conditionLabel.Location = New System.Drawing.Point(8, 264)
        Me.m_conditionLabel.Name = "m_conditionLabel"
        Me.m_conditionLabel.Size = New System.Drawing.Size(72, 16)
        Me.m_conditionLabel.TabIndex = 3
        Me.m_conditionLabel.Text = "ConditionLabel"
        '
        'm_conditionParamNameTextBox
        '
        Me.m_conditionParamNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_conditionParamNameTextBox.Location = New System.Drawing.Point(72, 136)
        Me.m_conditionParamNameTextBox.Name = "m_conditionParamNameTextBox"
        Me.m_conditionParamNameTextBox.Size = New System.Drawing.Size(237, 20)
        Me.m_conditionParamNameTextBox.TabIndex = 2
        '
        'm_conditionNameLabel
        '
        Me.m_conditionNameLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_conditionNameLabel.Location = New System.Drawing.Point(8, 136)
        Me.m_conditionNameLabel.Name = "m_conditionNameLabel"
        Me.m_conditionNameLabel.Size = New System.Drawing.Size(64, 16)
        Me.m_conditionNameLabel.TabIndex = 1
        Me.m_conditionNameLabel.Text = "ConditionNameLabel"
        '
        'm_conditionDataGrid
        '
        Me.m_conditionDataGrid.AllowNavigation = False
        Me.m_conditionDataGrid.AllowSorting = False
        Me.m_conditionDataGrid.AlternatingBackColor = System.Drawing.Color.Lavender
        Me.m_conditionDataGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_conditionDataGrid.BackColor = System.Drawing.Color.WhiteSmoke
        Me.m_conditionDataGrid.BackgroundColor = System.Drawing.Color.LightGray
        Me.m_conditionDataGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.m_conditionDataGrid.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        Me.m_conditionDataGrid.CaptionFont = New System.Drawing.Font("Tahoma", 8.0!)
        Me.m_conditionDataGrid.CaptionForeColor = System.Drawing.Color.MidnightBlue
        Me.m_conditionDataGrid.CaptionVisible = False
        Me.m_conditionDataGrid.DataMember = ""
        Me.m_conditionDataGrid.FlatMode = True
        Me.m_conditionDataGrid.ForeColor = System.Drawing.Color.MidnightBlue
        Me.m_conditionDataGrid.GridLineColor = System.Drawing.Color.Gainsboro
        Me.m_conditionDataGrid.HeaderBackColor = System.Drawing.Color.MidnightBlue
        Me.m_conditionDataGrid.HeaderForeColor = System.Drawing.Color.WhiteSmoke
        Me.m_conditionDataGrid.LinkColor = System.Drawing.Color.Teal
        Me.m_conditionDataGrid.Location = New System.Drawing.Point(11, 176)
        Me.m_conditionDataGrid.Name = "m_conditionDataGrid"
        Me.m_conditionDataGrid.ParentRowsBackColor = System.Drawing.Color.Gainsboro
        Me.m_conditionDataGrid.ParentRowsForeColor = System.Drawing.Color.White
        Me.m_conditionDataGrid.ParentRowsVisible = False
        Me.m_conditionDataGrid.SelectionBackColor = System.Drawing.Color.CadetBlue
        Me.m_conditionDataGrid.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        Me.m_conditionDataGrid.Size = New System.Drawing.Size(298, 65)
        Me.m_conditionDataGrid.TabIndex = 0
        '
        'groupContent
        '
        Me.groupContent.BackStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupContent.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupContent.BackStyle.BorderBottomWidth = 1
        Me.groupContent.BackStyle.BorderColor = System.Drawing.Color.White
        Me.groupContent.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupContent.BackStyle.BorderLeftWidth = 1
        Me.groupContent.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupContent.BackStyle.BorderRightWidth = 1
        Me.groupContent.CanCustomize = False
        Me.groupContent.Cursor = System.Windows.Forms.Cursors.Default
        Me.groupContent.Expanded = True
        Me.groupContent.Name = "groupContent"
        Me.groupContent.StockStyle = CType(0, DevComponents.DotNetBar.eExplorerBarStockStyle)
        Me.groupContent.Text = "ContentExplorerBarItem"
        Me.groupContent.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.groupContent.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupContent.TitleHotStyle.CornerDiameter = 3
        Me.groupContent.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupContent.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupContent.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.groupContent.TitleStyle.BackColor = System.Drawing.Color.White
        Me.groupContent.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupContent.TitleStyle.CornerDiameter = 3
        Me.groupContent.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupContent.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupContent.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'groupParameters
        '
        Me.groupParameters.BackStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupParameters.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupParameters.BackStyle.BorderBottomWidth = 1
        Me.groupParameters.BackStyle.BorderColor = System.Drawing.Color.White
        Me.groupParameters.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupParameters.BackStyle.BorderLeftWidth = 1
        Me.groupParameters.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupParameters.BackStyle.BorderRightWidth = 1
        Me.groupParameters.CanCustomize = False
        Me.groupParameters.Cursor = System.Windows.Forms.Cursors.Default
        Me.groupParameters.Expanded = True
        Me.groupParameters.Name = "groupParameters"
        Me.groupParameters.StockStyle = CType(0, DevComponents.DotNetBar.eExplorerBarStockStyle)
        Me.groupParameters.Text = "ParametersExplorerBarItem"
        Me.groupParameters.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.groupParameters.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupParameters.TitleHotStyle.CornerDiameter = 3
        Me.groupParameters.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupParameters.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupParameters.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.groupParameters.TitleStyle.BackColor = System.Drawing.Color.White
        Me.groupParameters.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupParameters.TitleStyle.CornerDiameter = 3
        Me.groupParameters.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupParameters.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupParameters.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'groupCustParams
        '
        Me.groupCustParams.BackStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCustParams.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCustParams.BackStyle.BorderBottomWidth = 1
        Me.groupCustParams.BackStyle.BorderColor = System.Drawing.Color.White
        Me.groupCustParams.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCustParams.BackStyle.BorderLeftWidth = 1
        Me.groupCustParams.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCustParams.BackStyle.BorderRightWidth = 1
        Me.groupCustParams.Cursor = System.Windows.Forms.Cursors.Default
        Me.groupCustParams.Expanded = True
        Me.groupCustParams.Name = "groupCustParams"
        Me.groupCustParams.StockStyle = CType(0, DevComponents.DotNetBar.eExplorerBarStockStyle)
        Me.groupCustParams.Text = "CustomParametersExplorerBarItem"
        Me.groupCustParams.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.groupCustParams.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCustParams.TitleHotStyle.CornerDiameter = 3
        Me.groupCustParams.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCustParams.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCustParams.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.groupCustParams.TitleStyle.BackColor = System.Drawing.Color.White
        Me.groupCustParams.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCustParams.TitleStyle.CornerDiameter = 3
        Me.groupCustParams.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCustParams.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCustParams.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'groupCondition
        '
        Me.groupCondition.BackStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCondition.BackStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCondition.BackStyle.BorderBottomWidth = 1
        Me.groupCondition.BackStyle.BorderColor = System.Drawing.Color.White
        Me.groupCondition.BackStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCondition.BackStyle.BorderLeftWidth = 1
        Me.groupCondition.BackStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.groupCondition.BackStyle.BorderRightWidth = 1
        Me.groupCondition.CanCustomize = False
        Me.groupCondition.Cursor = System.Windows.Forms.Cursors.Default
        Me.groupCondition.Name = "groupCondition"
        Me.groupCondition.StockStyle = CType(0, DevComponents.DotNetBar.eExplorerBarStockStyle)
        Me.groupCondition.Text = "ConditionsExplorerBarItem"
        Me.groupCondition.TitleHotStyle.BackColor = System.Drawing.Color.White
        Me.groupCondition.TitleHotStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCondition.TitleHotStyle.CornerDiameter = 3
        Me.groupCondition.TitleHotStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCondition.TitleHotStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCondition.TitleHotStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(142, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.groupCondition.TitleStyle.BackColor = System.Drawing.Color.White
        Me.groupCondition.TitleStyle.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(199, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.groupCondition.TitleStyle.CornerDiameter = 3
        Me.groupCondition.TitleStyle.CornerTypeTopLeft = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCondition.TitleStyle.CornerTypeTopRight = DevComponents.DotNetBar.eCornerType.Rounded
        Me.groupCondition.TitleStyle.TextColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(198, Byte), Integer))
        '
        'chkAutoUpdate
        '
        Me.chkAutoUpdate.AutoSize = True
        Me.chkAutoUpdate.BackColor = System.Drawing.Color.Transparent
        Me.chkAutoUpdate.Location = New System.Drawing.Point(10, 29)
        Me.chkAutoUpdate.Name = "chkAutoUpdate"
        Me.chkAutoUpdate.Size = New System.Drawing.Size(93, 17)
        Me.chkAutoUpdate.TabIndex = 48
        Me.chkAutoUpdate.Text = "lblAutoUpdate"
        Me.chkAutoUpdate.UseVisualStyleBackColor = False
        '
        'grdParameter
        '
        Me.grdParameter.AllowNavigation = False
        Me.grdParameter.AlternatingBackColor = System.Drawing.Color.Lavender
        Me.grdParameter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdParameter.BackColor = System.Drawing.Color.WhiteSmoke
        Me.grdParameter.BackgroundColor = System.Drawing.Color.LightGray
        Me.grdParameter.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdParameter.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        Me.grdParameter.CaptionForeColor = System.Drawing.Color.MidnightBlue
        Me.grdParameter.CaptionVisible = False
        Me.grdParameter.DataMember = ""
        Me.grdParameter.FlatMode = True
        Me.grdParameter.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.grdParameter.ForeColor = System.Drawing.Color.MidnightBlue
        Me.grdParameter.GridLineColor = System.Drawing.Color.Gainsboro
        Me.grdParameter.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        Me.grdParameter.HeaderBackColor = System.Drawing.Color.MidnightBlue
        Me.grdParameter.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.grdParameter.HeaderForeColor = System.Drawing.Color.WhiteSmoke
        Me.grdParameter.LinkColor = System.Drawing.Color.Teal
        Me.grdParameter.Location = New System.Drawing.Point(48, 64)
        Me.grdParameter.Name = "grdParameter"
        Me.grdParameter.ParentRowsBackColor = System.Drawing.Color.Gainsboro
        Me.grdParameter.ParentRowsForeColor = System.Drawing.Color.MidnightBlue
        Me.grdParameter.ParentRowsVisible = False
        Me.grdParameter.PreferredRowHeight = 10
        Me.grdParameter.RowHeadersVisible = False
        Me.grdParameter.RowHeaderWidth = 50
        Me.grdParameter.SelectionBackColor = System.Drawing.Color.LightYellow
        Me.grdParameter.SelectionForeColor = System.Drawing.Color.LightSkyBlue
        Me.grdParameter.Size = New System.Drawing.Size(312, 90)
        Me.grdParameter.TabIndex = 25
        Me.grdParameter.Visible = False
        '
        'grdCustParameter
        '
        Me.grdCustParameter.AllowNavigation = False
        Me.grdCustParameter.AlternatingBackColor = System.Drawing.Color.Lavender
        Me.grdCustParameter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdCustParameter.BackColor = System.Drawing.Color.WhiteSmoke
        Me.grdCustParameter.BackgroundColor = System.Drawing.Color.LightGray
        Me.grdCustParameter.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdCustParameter.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        Me.grdCustParameter.CaptionForeColor = System.Drawing.Color.MidnightBlue
        Me.grdCustParameter.CaptionVisible = False
        Me.grdCustParameter.DataMember = ""
        Me.grdCustParameter.FlatMode = True
        Me.grdCustParameter.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.grdCustParameter.ForeColor = System.Drawing.Color.MidnightBlue
        Me.grdCustParameter.GridLineColor = System.Drawing.Color.Gainsboro
        Me.grdCustParameter.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        Me.grdCustParameter.HeaderBackColor = System.Drawing.Color.MidnightBlue
        Me.grdCustParameter.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.grdCustParameter.HeaderForeColor = System.Drawing.Color.WhiteSmoke
        Me.grdCustParameter.LinkColor = System.Drawing.Color.Teal
        Me.grdCustParameter.Location = New System.Drawing.Point(48, 64)
        Me.grdCustParameter.Name = "grdCustParameter"
        Me.grdCustParameter.ParentRowsBackColor = System.Drawing.Color.Gainsboro
        Me.grdCustParameter.ParentRowsForeColor = System.Drawing.Color.MidnightBlue
        Me.grdCustParameter.ParentRowsVisible = False
        Me.grdCustParameter.PreferredRowHeight = 10
        Me.grdCustParameter.RowHeadersVisible = False
        Me.grdCustParameter.RowHeaderWidth = 50
        Me.grdCustParameter.SelectionBackColor = System.Drawing.Color.LightYellow
        Me.grdCustParameter.SelectionForeColor = System.Drawing.Color.LightSkyBlue
        Me.grdCustParameter.Size = New System.Drawing.Size(312, 90)
        Me.grdCustParameter.TabIndex = 25
        Me.grdCustParameter.Visible = False
        '
        'txtContent
        '
        Me.txtContent.AcceptsTab = True
        Me.txtContent.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtContent.HideSelection = False
        Me.txtContent.Location = New System.Drawing.Point(24, 112)
        Me.txtContent.Name = "txtContent"
        Me.txtContent.Size = New System.Drawing.Size(312, 90)
        Me.txtContent.TabIndex = 23
        Me.txtContent.Text = ""
        '
        'tabProperties
        '
        Me.tabProperties.CanReorderTabs = False
        Me.tabProperties.Controls.Add(Me.TabControlPanel1)
        Me.tabProperties.Controls.Add(Me.TabControlPanel2)
        Me.tabProperties.Controls.Add(Me.TabControlPanel4)
        Me.tabProperties.Controls.Add(Me.TabControlPanel3)
        Me.tabProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabProperties.Location = New System.Drawing.Point(0, 0)
        Me.tabProperties.Name = "tabProperties"
        Me.tabProperties.SelectedTabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabProperties.SelectedTabIndex = 0
        Me.tabProperties.Size = New System.Drawing.Size(352, 568)
        Me.tabProperties.TabAlignment = DevComponents.DotNetBar.eTabStripAlignment.Bottom
        Me.tabProperties.TabIndex = 5
        Me.tabProperties.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox
        Me.tabProperties.Tabs.Add(Me.tabCurrent)
        Me.tabProperties.Tabs.Add(Me.tabHistory)
        Me.tabProperties.Tabs.Add(Me.tabLinkHistory)
        Me.tabProperties.Tabs.Add(Me.tabDisplay)
        '
        'TabControlPanel2
        '
        Me.TabControlPanel2.Controls.Add(Me.txtHistoryDocument)
        Me.TabControlPanel2.Controls.Add(Me.cboRatio)
        Me.TabControlPanel2.Controls.Add(Me.lblHistoryTime)
        Me.TabControlPanel2.Controls.Add(Me.cboRevisions)
        Me.TabControlPanel2.Controls.Add(Me.Label6)
        Me.TabControlPanel2.Controls.Add(Me.knHistory)
        Me.TabControlPanel2.Controls.Add(Me.Label5)
        Me.TabControlPanel2.Controls.Add(Me.Label20)
        Me.TabControlPanel2.Controls.Add(Me.Label10)
        Me.TabControlPanel2.Controls.Add(Me.btnHistoryRationale)
        Me.TabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TabControlPanel2.Name = "TabControlPanel2"
        Me.TabControlPanel2.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel2.Size = New System.Drawing.Size(326, 568)
        Me.TabControlPanel2.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(142, Byte), Integer), CType(CType(179, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.TabControlPanel2.Style.BackColor2.Color = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.TabControlPanel2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel2.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(97, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.TabControlPanel2.Style.BorderSide = CType(13, DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel2.Style.GradientAngle = 180
        Me.TabControlPanel2.TabIndex = 2
        Me.TabControlPanel2.TabItem = Me.tabHistory
        '
        'txtHistoryDocument
        '
        Me.txtHistoryDocument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHistoryDocument.BackColor = System.Drawing.SystemColors.Control
        Me.txtHistoryDocument.Location = New System.Drawing.Point(8, 451)
        Me.txtHistoryDocument.Name = "txtHistoryDocument"
        Me.txtHistoryDocument.ReadOnly = True
        Me.txtHistoryDocument.Size = New System.Drawing.Size(312, 20)
        Me.txtHistoryDocument.TabIndex = 34
        '
        'cboRatio
        '
        Me.cboRatio.Items.AddRange(New Object() {"40%", "60%", "80%", "100%", "120%", "150%", "180%"})
        Me.cboRatio.Location = New System.Drawing.Point(112, 53)
        Me.cboRatio.Name = "cboRatio"
        Me.cboRatio.Size = New System.Drawing.Size(88, 21)
        Me.cboRatio.TabIndex = 54
        Me.cboRatio.Text = "100%"
        '
        'lblHistoryTime
        '
        Me.lblHistoryTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHistoryTime.BackColor = System.Drawing.Color.Transparent
        Me.lblHistoryTime.Location = New System.Drawing.Point(112, 32)
        Me.lblHistoryTime.Name = "lblHistoryTime"
        Me.lblHistoryTime.Size = New System.Drawing.Size(152, 16)
        Me.lblHistoryTime.TabIndex = 37
        Me.lblHistoryTime.Text = "01/12/05"
        '
        'cboRevisions
        '
        Me.cboRevisions.BackColor = System.Drawing.SystemColors.Control
        Me.cboRevisions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRevisions.Location = New System.Drawing.Point(112, 8)
        Me.cboRevisions.Name = "cboRevisions"
        Me.cboRevisions.Size = New System.Drawing.Size(152, 21)
        Me.cboRevisions.TabIndex = 35
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Location = New System.Drawing.Point(8, 56)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(105, 16)
        Me.Label6.TabIndex = 53
        Me.Label6.Text = "ContentLabel"
        '
        'knHistory
        '
        Me.knHistory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.knHistory.BackColor = System.Drawing.SystemColors.Control
        Me.knHistory.BorderSpace = 0
        Me.knHistory.ControlSpace = 10
        Me.knHistory.FileTypeSelect = DralaTo.DralaToControl.fileType.TEXT
        Me.knHistory.FromText = resources.GetString("knHistory.FromText")
        Me.knHistory.FromVisible = True
        Me.knHistory.HighlightColor = System.Drawing.Color.Yellow
        Me.knHistory.IniSections = "Parameter"
        Me.knHistory.Location = New System.Drawing.Point(8, 80)
        Me.knHistory.Name = "knHistory"
        Me.knHistory.ScrollSync = False
        Me.knHistory.Size = New System.Drawing.Size(312, 344)
        Me.knHistory.TabIndex = 52
        Me.knHistory.ToText = resources.GetString("knHistory.ToText")
        Me.knHistory.ToVisible = False
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(8, 32)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(130, 16)
        Me.Label5.TabIndex = 39
        Me.Label5.Text = "ModifiedTimeLabel"
        '
        'Label20
        '
        Me.Label20.BackColor = System.Drawing.Color.Transparent
        Me.Label20.Location = New System.Drawing.Point(8, 8)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(105, 16)
        Me.Label20.TabIndex = 36
        Me.Label20.Text = "RevisionsLabel"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Location = New System.Drawing.Point(8, 432)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(100, 16)
        Me.Label10.TabIndex = 33
        Me.Label10.Text = "DocumentLabel"
        '
        'btnHistoryRationale
        '
        Me.btnHistoryRationale.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHistoryRationale.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnHistoryRationale.Location = New System.Drawing.Point(8, 480)
        Me.btnHistoryRationale.Name = "btnHistoryRationale"
        Me.btnHistoryRationale.Size = New System.Drawing.Size(312, 20)
        Me.btnHistoryRationale.TabIndex = 32
        Me.btnHistoryRationale.Text = "ShowRationaleButton"
        '
        'tabHistory
        '
        Me.tabHistory.AttachedControl = Me.TabControlPanel2
        Me.tabHistory.Name = "tabHistory"
        Me.tabHistory.Text = "HistoryTabItem"
        '
        'TabControlPanel4
        '
        Me.TabControlPanel4.Controls.Add(Me.panelRange)
        Me.TabControlPanel4.Controls.Add(Me.cboParameters)
        Me.TabControlPanel4.Controls.Add(Me.lblInsertParameter)
        Me.TabControlPanel4.Controls.Add(Me.Label29)
        Me.TabControlPanel4.Controls.Add(Me.Label28)
        Me.TabControlPanel4.Controls.Add(Me.txtExpression)
        Me.TabControlPanel4.Controls.Add(Me.lblRemoveConditionalColor)
        Me.TabControlPanel4.Controls.Add(Me.lblChangeConditionalColor)
        Me.TabControlPanel4.Controls.Add(Me.lblNewConditionColor)
        Me.TabControlPanel4.Controls.Add(Me.cmdResetDisplay)
        Me.TabControlPanel4.Controls.Add(Me.Label9)
        Me.TabControlPanel4.Controls.Add(Me.propDisplay)
        Me.TabControlPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel4.Location = New System.Drawing.Point(0, 0)
        Me.TabControlPanel4.Name = "TabControlPanel4"
        Me.TabControlPanel4.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel4.Size = New System.Drawing.Size(326, 568)
        Me.TabControlPanel4.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(142, Byte), Integer), CType(CType(179, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.TabControlPanel4.Style.BackColor2.Color = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.TabControlPanel4.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel4.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(97, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.TabControlPanel4.Style.BorderSide = CType(13, DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel4.Style.GradientAngle = 180
        Me.TabControlPanel4.TabIndex = 4
        Me.TabControlPanel4.TabItem = Me.tabDisplay
        '
        'panelRange
        '
        Me.panelRange.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelRange.Location = New System.Drawing.Point(8, 334)
        Me.panelRange.Name = "panelRange"
        Me.panelRange.Size = New System.Drawing.Size(312, 24)
        Me.panelRange.TabIndex = 13
        '
        'cboParameters
        '
        Me.cboParameters.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboParameters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboParameters.Location = New System.Drawing.Point(230, 362)
        Me.cboParameters.Name = "cboParameters"
        Me.cboParameters.Size = New System.Drawing.Size(90, 21)
        Me.cboParameters.TabIndex = 17
        '
        'lblInsertParameter
        '
        Me.lblInsertParameter.BackColor = System.Drawing.Color.Transparent
        Me.lblInsertParameter.Location = New System.Drawing.Point(118, 363)
        Me.lblInsertParameter.Name = "lblInsertParameter"
        Me.lblInsertParameter.Size = New System.Drawing.Size(128, 16)
        Me.lblInsertParameter.TabIndex = 16
        Me.lblInsertParameter.TabStop = True
        Me.lblInsertParameter.Text = "InsertParameterLabel"
        '
        'Label29
        '
        Me.Label29.BackColor = System.Drawing.Color.Transparent
        Me.Label29.Location = New System.Drawing.Point(8, 363)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(120, 16)
        Me.Label29.TabIndex = 15
        Me.Label29.Text = "OnExpressionLabel"
        '
        'Label28
        '
        Me.Label28.BackColor = System.Drawing.Color.Transparent
        Me.Label28.Location = New System.Drawing.Point(8, 314)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(130, 16)
        Me.Label28.TabIndex = 14
        Me.Label28.Text = "ConditionalColorLabel"
        '
        'txtExpression
        '
        Me.txtExpression.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtExpression.Location = New System.Drawing.Point(8, 386)
        Me.txtExpression.Multiline = True
        Me.txtExpression.Name = "txtExpression"
        Me.txtExpression.Size = New System.Drawing.Size(312, 80)
        Me.txtExpression.TabIndex = 12
        '
        'lblRemoveConditionalColor
        '
        Me.lblRemoveConditionalColor.AutoSize = True
        Me.lblRemoveConditionalColor.BackColor = System.Drawing.Color.Transparent
        Me.lblRemoveConditionalColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemoveConditionalColor.Location = New System.Drawing.Point(254, 314)
        Me.lblRemoveConditionalColor.Name = "lblRemoveConditionalColor"
        Me.lblRemoveConditionalColor.Size = New System.Drawing.Size(73, 13)
        Me.lblRemoveConditionalColor.TabIndex = 11
        Me.lblRemoveConditionalColor.TabStop = True
        Me.lblRemoveConditionalColor.Text = "RemoveLabel"
        '
        'lblChangeConditionalColor
        '
        Me.lblChangeConditionalColor.AutoSize = True
        Me.lblChangeConditionalColor.BackColor = System.Drawing.Color.Transparent
        Me.lblChangeConditionalColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangeConditionalColor.Location = New System.Drawing.Point(186, 314)
        Me.lblChangeConditionalColor.Name = "lblChangeConditionalColor"
        Me.lblChangeConditionalColor.Size = New System.Drawing.Size(84, 13)
        Me.lblChangeConditionalColor.TabIndex = 10
        Me.lblChangeConditionalColor.TabStop = True
        Me.lblChangeConditionalColor.Text = "ModifyLabel"
        '
        'lblNewConditionColor
        '
        Me.lblNewConditionColor.AutoSize = True
        Me.lblNewConditionColor.BackColor = System.Drawing.Color.Transparent
        Me.lblNewConditionColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewConditionColor.Location = New System.Drawing.Point(136, 314)
        Me.lblNewConditionColor.Name = "lblNewConditionColor"
        Me.lblNewConditionColor.Size = New System.Drawing.Size(65, 13)
        Me.lblNewConditionColor.TabIndex = 9
        Me.lblNewConditionColor.TabStop = True
        Me.lblNewConditionColor.Text = "NewLabel"
        '
        'cmdResetDisplay
        '
        Me.cmdResetDisplay.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdResetDisplay.Location = New System.Drawing.Point(152, 8)
        Me.cmdResetDisplay.Name = "cmdResetDisplay"
        Me.cmdResetDisplay.Size = New System.Drawing.Size(90, 20)
        Me.cmdResetDisplay.TabIndex = 6
        Me.cmdResetDisplay.Text = "ResetButton"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Location = New System.Drawing.Point(8, 10)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(138, 13)
        Me.Label9.TabIndex = 3
        Me.Label9.Text = "AppearancePropertiesLabel"
        '
        'propDisplay
        '
        Me.propDisplay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.propDisplay.HelpVisible = False
        Me.propDisplay.LineColor = System.Drawing.SystemColors.ScrollBar
        Me.propDisplay.Location = New System.Drawing.Point(8, 34)
        Me.propDisplay.Name = "propDisplay"
        Me.propDisplay.Size = New System.Drawing.Size(312, 264)
        Me.propDisplay.TabIndex = 2
        Me.propDisplay.ToolbarVisible = False
        Me.propDisplay.ViewBackColor = System.Drawing.Color.White
        Me.propDisplay.ViewForeColor = System.Drawing.Color.Black
        '
        'tabDisplay
        '
        Me.tabDisplay.AttachedControl = Me.TabControlPanel4
        Me.tabDisplay.Name = "tabDisplay"
        Me.tabDisplay.Text = "AppearanceTabItem"
        '
        'ImageList2
        '
        Me.ImageList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList2.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        '
        'ControlContainerItem1
        '
        Me.ControlContainerItem1.AllowItemResize = True
        Me.ControlContainerItem1.Control = Me.grdParameter
        Me.ControlContainerItem1.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.ControlContainerItem1.Name = "ControlContainerItem1"
        '
        'ControlContainerItem2
        '
        Me.ControlContainerItem2.AllowItemResize = True
        Me.ControlContainerItem2.Control = Me.txtContent
        Me.ControlContainerItem2.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.ControlContainerItem2.Name = "ControlContainerItem2"
        '
        'ControlContainerItem3
        '
        Me.ControlContainerItem3.AllowItemResize = True
        Me.ControlContainerItem3.Control = Me.grdCustParameter
        Me.ControlContainerItem3.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.ControlContainerItem3.Name = "ControlContainerItem3"
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Line2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Line2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Line2.Location = New System.Drawing.Point(0, 16)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(100, 2)
        Me.Line2.TabIndex = 44
        '
        'm_blockTypeValueLabel
        '
        Me.m_blockTypeValueLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_blockTypeValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_blockTypeValueLabel.Location = New System.Drawing.Point(112, 72)
        Me.m_blockTypeValueLabel.Name = "m_blockTypeValueLabel"
        Me.m_blockTypeValueLabel.Size = New System.Drawing.Size(220, 16)
        Me.m_blockTypeValueLabel.TabIndex = 51
        Me.m_blockTypeValueLabel.Text = "..."
        '
        'm_blockTypeLabel
        '
        Me.m_blockTypeLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_blockTypeLabel.Location = New System.Drawing.Point(8, 72)
        Me.m_blockTypeLabel.Name = "m_blockTypeLabel"
        Me.m_blockTypeLabel.Size = New System.Drawing.Size(90, 16)
        Me.m_blockTypeLabel.TabIndex = 50
        Me.m_blockTypeLabel.Text = "BlockTypeLabel"
        '
        'KNNodePropertyPage
        '
        Me.Controls.Add(Me.tabProperties)
        Me.Name = "KNNodePropertyPage"
        Me.Size = New System.Drawing.Size(352, 568)
        Me.TabControlPanel3.ResumeLayout(False)
        Me.TabControlPanel1.ResumeLayout(False)
        Me.TabControlPanel1.PerformLayout()
        CType(Me.ExplorerBarNodeProperty, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ExplorerBarNodeProperty.ResumeLayout(False)
        Me.ExplorerBarNodeProperty.PerformLayout()
        CType(Me.m_conditionDataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdParameter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdCustParameter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tabProperties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabProperties.ResumeLayout(False)
        Me.TabControlPanel2.ResumeLayout(False)
        Me.TabControlPanel2.PerformLayout()
        Me.TabControlPanel4.ResumeLayout(False)
        Me.TabControlPanel4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
